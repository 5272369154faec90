Imports System.Data.SqlClient
Imports System.Security.AccessControl
Imports System.IO
Imports System.Threading
Imports TalteVio.nsZBRPrinter
Imports System.Diagnostics
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports PdfPrintingNet
Imports NAudio.Wave
Imports NAudio.CoreAudioApi
Imports HidLibrary
Imports System.Linq

''' <summary>
''' Runs file, printing, sound, card-encoding, event-log and HID commands for a parent object and
''' reports through that parent's logging calls. One ProcessCmd overload reads a parameter table
''' (EXPORT, IMPORT); the other reads an array of parameter rows and returns a status string.
''' </summary>
Public Class Documents
    Implements IDisposable
    ''' <summary>
    ''' One Process object is reused for every shell-launched document in OpenDoc. WithEvents lets
    ''' ShellExecute_Exited handle its Exited event.
    ''' </summary>
    Private WithEvents ShellExecute As Process = New Process()
    Private eventHandled As Boolean
    Private NewThread As Documents
    Public BundleGrp As String
    ''' <summary>
    ''' Untyped, so every call on it is late-bound. The parent must offer LogitMsg(level, text) and
    ''' LogItMsg(level, code, exception); level 1 is used for errors and level 3 for routine
    ''' messages.
    ''' </summary>
    Friend MainClassObj
    Public Event Exited As EventHandler
    ''' <summary>
    ''' FileNamePath and Fn are instance fields and keep their values between ProcessCmd calls, so a
    ''' command whose rows lack the pOrder 1 or 2 row reuses the previous name or folder.
    ''' </summary>
    Private FileNamePath As String = ""
    Private Fn As String = Nothing
    Private HID As HidDevice  ' Declare this somewhere in your class to maintain the object scope 
    ''' <summary>
    ''' Logs at once, so the parent must be non-null and expose LogitMsg when the object is built.
    ''' </summary>
    Public Sub New(ByVal iParentObj)
        MainClassObj = iParentObj
        MainClassObj.LogitMsg(3, "New Document Class Created")

    End Sub

    ''' <summary>
    ''' Table-driven overload. It takes only the rows whose Identifier equals CmdIdentifier, sorted
    ''' by pOrder, so the name, folder and option rows are read before the row that performs the
    ''' export or import.
    ''' </summary>
    Public Function ProcessCmd(ByVal Cmd As String, ByVal CmdIdentifier As Integer, ByVal ParamsTable As DataTable)
        Dim ts As DateTime = Now
        Dim deleteAfterImport As Boolean = False
        Select Case Cmd.ToUpper
            Case "EXPORT"
                Dim dr As DataRowView
                ' The filter is built by appending the integer, so Identifier must be a numeric
                ' column. Only current (not deleted) rows are visited.
                Dim rv As New DataView(ParamsTable, "Identifier = " & CmdIdentifier, "pOrder ASC", DataViewRowState.CurrentRows)

                For Each dr In rv
                    If dr.Item("pOrder") = 1 Then
                        Fn = dr.Item("VarChar").ToString
                        ' Keeps only the text after the last backslash, e.g. "C:\in\report.txt"
                        ' becomes "report.txt". A name with no backslash is kept as it is.
                        Dim split As Array = Fn.Split("\")
                        Fn = split(split.GetUpperBound(0))
                    ElseIf dr.Item("pOrder") = 2 Then
                        ' The folder has environment variables expanded by ReplaceEnviromentVars.
                        ' A backslash is inserted before the name each time it is used, so the
                        ' folder is expected without a trailing one.
                        FileNamePath = ReplaceEnviromentVars(dr.Item("VarChar"))
                    ElseIf dr.Item("pOrder") = 3 Then
                        If Not IsDBNull(dr.Item("VarDateTime")) Then
                            ' ts starts as Now, so a DBNull date row leaves the export stamped
                            ' with the call time.
                            ts = dr.Item("VarDateTime")
                        End If
                    ElseIf dr.Item("pOrder") = 4 Then
                        Try
                            ' An existing file is never overwritten. It is only logged when it is
                            ' locked; an unlocked existing file is skipped without a message.
                            If File.Exists(FileNamePath & "\" & Fn) Then
                                If IsFileOpen(FileNamePath & "\" & Fn) Then
                                    MainClassObj.LogitMsg(3, "Files, File *NOT* Exported " & FileNamePath & "\" & Fn)
                                End If
                            Else
                                If Not IsDBNull(dr.Item("VarBlob")) Then
                                    Dim bytdata As Byte() = dr.Item("VarBlob")
                                    ' Runs only when the target is absent, so WriteAllBytes always
                                    ' creates a new file here.
                                    File.WriteAllBytes(FileNamePath & "\" & Fn, bytdata)
                                    If File.Exists(FileNamePath & "\" & Fn) Then
                                        'Set File Date/Time equal to the transaction Date
                                        File.SetCreationTime(FileNamePath & "\" & Fn, ts)
                                        MainClassObj.LogitMsg(3, "Files, File Exported " & FileNamePath & "\" & Fn)
                                    Else
                                        MainClassObj.LogitMsg(3, "Files, File *NOT* Exported " & FileNamePath & "\" & Fn)
                                    End If
                                Else
                                    MainClassObj.LogitMsg(3, "VarBlob isDbNull, Files, File *NOT* Exported " & FileNamePath & "\" & Fn)
                                End If
                            End If
                        Catch ex As Exception
                            ' A failure is logged per row and the loop continues, so later rows
                            ' are still processed.
                            MainClassObj.LogItMsg(1, "4-0001", ex)
                        End Try
                    End If
                Next
                ' EXPORT always returns Nothing; success or failure shows only in the log.
                Return Nothing
            Case "IMPORT"
                Dim dr As DataRowView
                Dim rv As New DataView(ParamsTable, "Identifier = " & CmdIdentifier, "pOrder ASC", DataViewRowState.CurrentRows)
                Dim blobResult As BlobInfo

                For Each dr In rv
                    If dr.Item("pOrder") = 1 Then
                        Fn = dr.Item("VarChar").ToString
                        Dim split As Array = Fn.Split("\")
                        Fn = split(split.GetUpperBound(0))
                    ElseIf dr.Item("pOrder") = 2 Then
                        FileNamePath = ReplaceEnviromentVars(dr.Item("VarChar"))
                    ElseIf dr.Item("pOrder") = 3 Then
                        ' Case-insensitive. Any text other than TRUE or YES, including an empty
                        ' string, leaves deleteAfterImport False.
                        If dr.Item("VarChar").ToUpper = "TRUE" Or dr.Item("VarChar").ToUpper = "YES" Then
                            deleteAfterImport = True
                        End If
                    ElseIf dr.Item("pOrder") = 4 Then
                        If Not IsDBNull(dr.Item("VarDateTime")) Then
                            ts = dr.Item("VarDateTime")
                        End If
                    ElseIf dr.Item("pOrder") = 5 Then
                        Try
                            blobResult = New BlobInfo
                            If File.Exists(FileNamePath & "\" & Fn) Then
                                Dim i As Int16
                                ' Checks the lock up to 51 times at 100 ms intervals, about 5.1 s.
                                ' It then reads whether or not the file is still locked; a
                                ' remaining lock makes ReadAllBytes throw into the Catch below.
                                For i = 0 To 50
                                    If IsFileOpen(FileNamePath & "\" & Fn) Then
                                        System.Threading.Thread.Sleep(100)
                                    Else
                                        Exit For
                                    End If
                                Next
                                ' Writes the file content back into the caller's row, so
                                ' ParamsTable holds the blob after the call as well as the
                                ' returned BlobInfo.
                                dr.Item("VarBlob") = File.ReadAllBytes(FileNamePath & "\" & Fn)
                                MainClassObj.LogitMsg(3, "Files, File Imported " & FileNamePath & "\" & Fn)
                                blobResult.Blob = dr.Item("VarBlob")
                                blobResult.PathFileName = FileNamePath & "\" & Fn
                                ' Deletion runs on its own thread so the return is not delayed
                                ' while another process still holds the file.
                                If deleteAfterImport Then
                                    Dim t As New System.Threading.Thread(AddressOf DelThread)
                                    t.Start(FileNamePath & "\" & Fn)
                                End If
                                ' Returns on the first action row that finds the file, so later
                                ' rows for this identifier are not processed.
                                Return blobResult
                            Else
                                MainClassObj.LogitMsg(3, "Files, File *NOT* Imported " & FileNamePath & "\" & Fn)
                            End If
                        Catch ex As Exception
                            MainClassObj.LogItMsg(1, "4-0002", ex)
                        End Try
                    End If
                Next
                ' Reached when the file was missing or the read failed; the outcome is only in the
                ' log.
                Return Nothing
            Case Else
                ' Only this overload returns this text. The array overload returns an empty string
                ' for a command it does not know.
                Return "Unknown Command"
        End Select

    End Function

    ''' <summary>
    ''' Polls every 100 ms until no other handle blocks exclusive access, then deletes. IsFileOpen
    ''' returns False for a missing file, so the loop also ends if the file disappears, and
    ''' File.Delete does not throw for a missing file.
    ''' </summary>
    Public Sub DelThread(ByVal Filename As String)
        While IsFileOpen(Filename)
            System.Threading.Thread.Sleep(100)
        End While
        File.Delete(Filename)
    End Sub

    ''' <summary>
    ''' Array overload. Params(0) is always resolved to a printer name first, whatever the command.
    ''' Result starts empty, so an unmatched command or a case that only logs its exception returns
    ''' "".
    ''' </summary>
    Public Function ProcessCmd(ByVal Cmd As String, ByVal Params As DataRow()) As Object
        Dim Result As String = ""
        Dim Prt As String = ""

        Dim oPrintSettings As New PrinterSettings
        Dim PrinterName As String
        Try
            ' DBNull, empty text or "<DEFAULT PRINTER>" (any case) select the system default
            ' printer.
            If IsDBNull(Params(0).Item("VarChar")) Then
                Prt = oPrintSettings.PrinterName
            ElseIf Params(0).Item("VarChar") = "" Or Params(0).Item("VarChar").ToUpper = "<DEFAULT PRINTER>" Then
                Prt = oPrintSettings.PrinterName
            Else
                Prt = Trim(Params(0).Item("VarChar"))
                'Make sure Correct Cap/Small Letters are used since print driver is case sensative.
                For Each PrinterName In PrinterSettings.InstalledPrinters
                    ' Replaces the requested name with the installed printer's exact casing, e.g.
                    ' "hp laser" becomes "HP Laser". If nothing matches, the trimmed input is
                    ' kept.
                    If PrinterName.ToUpper = Prt.ToUpper Then Prt = PrinterName
                Next
            End If
        Catch exerr As Exception
            ' Any failure here, such as an empty Params array, returns the exception text before
            ' any command runs.
            Result = exerr.Message & vbCrLf & exerr.Source & vbCrLf & exerr.StackTrace
            Return Result
        End Try

        Select Case Cmd.ToUpper
            Case "PLAYSND"
                ' SoundSyncObj is Shared, so only one thread in any instance can start or replace
                ' playback at a time. The previous player is stopped and disposed before a new one
                ' is made.
                SyncLock SoundSyncObj
                    Dim BytData As Byte() = Nothing
                    Try
                        'Try to stop existing sound
                        If Not IsNothing(WaveOut) Then
                            WaveOut.Stop()
                            WaveOut.Dispose()
                        End If
                        ' WasapiOut in shared mode, without event-driven sync, with 300 ms
                        ' latency.
                        WaveOut = New WasapiOut(AudioClientShareMode.Shared, False, 300)
                        ' The blob must hold WAV data for WaveFileReader. A DBNull blob gives
                        ' "Error".
                        If Not IsDBNull(Params(0).Item("VarBlob")) Then
                            BytData = Params(0).Item("VarBlob")
                            Dim memStream As MemoryStream = New MemoryStream(BytData)
                            Dim reader As WaveFileReader

                            Try
                                reader = New WaveFileReader(memStream)
                                If Not IsNothing(reader) Then
                                    Try
                                        ' A failure in Init or Play gives a fixed retry message; a
                                        ' failure while building the reader gives the full
                                        ' exception text.
                                        WaveOut.Init(reader)
                                        WaveOut.Play()
                                        Result = "OK"
                                    Catch exer As Exception
                                        Result = "Error, Unable to Play Sound File, Please Try Again."
                                    End Try
                                End If
                            Catch ex As Exception
                                Result = ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace
                            End Try

                        Else
                            Result = "Error"
                        End If
                    Catch ex2 As Exception
                        Result = ex2.Message & vbCrLf & ex2.Source & vbCrLf & ex2.StackTrace

                    End Try
                End SyncLock
            Case "PLAYSNDFILE"
                SyncLock SoundSyncObj
                    Try
                        'Try to stop existing sound
                        If Not IsNothing(WaveOut) Then
                            WaveOut.Stop()
                            WaveOut.Dispose()
                        End If

                        WaveOut = New WasapiOut(AudioClientShareMode.Shared, False, 300)

                        Dim reader As AudioFileReader
                        ' Params(0) holds a file path here, although the same value was already
                        ' put through the printer lookup above.
                        reader = New AudioFileReader(Params(0).Item("VarChar"))
                        WaveOut.Init(reader)
                        ' Play returns at once, so the reader is disposed from the PlaybackStopped
                        ' handler rather than here.
                        AddHandler WaveOut.PlaybackStopped, Sub(sender, e) reader.Dispose()
                        WaveOut.Play()
                        Result = "OK"

                    Catch ex2 As Exception
                        Result = ex2.Message & vbCrLf & ex2.Source & vbCrLf & ex2.StackTrace

                    End Try
                End SyncLock
            Case "PAUSE"
                Try
                    ' The value is in seconds, e.g. "3" blocks the calling thread for 3000 ms.
                    ' Non-numeric text returns the exception text.
                    Thread.Sleep(CInt(Params(0).Item("VarChar")) * 1000)
                    Result = "OK"
                Catch ex As Exception
                    Result = ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace
                End Try

            Case "PRINT"
                Try
                    ' Params(1) holds the document path; Params(0) was resolved above as the
                    ' target printer.
                    Dim fileName As String = GetLongFilename(ReplaceEnviromentVars(Params(1).Item("VarChar")))
                    Dim scale As String = ""
                    ' The scale is an optional fourth row, defaulting to "Shrink". OpenDoc also
                    ' maps unknown values to Shrink.
                    If Params.Length >= 4 Then
                        scale = Params(3)("VarChar")
                    Else
                        scale = "Shrink"
                    End If
                    Result = OpenDoc(fileName, Prt, "printto", scale)
                    If Result = "OK" Then
                        MainClassObj.LogitMsg(3, "Files, File Printed " & fileName & " TO Printer " & Prt)
                    Else
                        MainClassObj.LogitMsg(1, "Print, " & Result & " " & "Printer " & Prt)
                    End If
                Catch ex As Exception
                    Result = ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace
                End Try

            Case "OPEN"
                Try
                    ' Params(0) is the document path here. The printer resolved from it above is
                    ' not used.
                    Result = OpenDoc(ReplaceEnviromentVars(Params(0).Item("VarChar")), "", "open", "")
                    If Result = "OK" Then
                        MainClassObj.LogitMsg(3, "Files, File Opened " & ReplaceEnviromentVars(Params(0).Item("VarChar")))
                    Else
                        MainClassObj.LogitMsg(1, "Open, " & Result)
                    End If
                Catch ex As Exception
                    Result = ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace
                End Try

            Case "DELETE"
                Try
                    ' File.Delete does not throw for a missing file, so a path that does not exist
                    ' still ends in "OK".
                    File.Delete(ReplaceEnviromentVars(Params(0).Item("VarChar")))
                    If Not File.Exists(ReplaceEnviromentVars(Params(0).Item("VarChar"))) Then
                        MainClassObj.LogitMsg(3, "Files, File Deleted " & ReplaceEnviromentVars(Params(0).Item("VarChar")))
                        Result = "OK"
                    Else
                        MainClassObj.LogitMsg(3, "Files, File *NOT* Deleted " & ReplaceEnviromentVars(Params(0).Item("VarChar")))
                        Result = "Delete, Error"
                    End If
                Catch ex As Exception
                    Result = ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace
                End Try
            Case "RAWPRINT"
                ' PrintingSyncObj is Shared and is also taken by ZEBRA and OpenDoc, so raw output,
                ' card encoding and document printing never interleave across instances.
                SyncLock PrintingSyncObj
                    Try
                        'rawprint using OpenPrint, SendStringToPrinter, ClosePrint
                        Dim RawPrinter As NativeMethods = New NativeMethods(MainClassObj)
                        RawPrinter.OpenPrint(Prt)
                        ' Tokens are decimal character codes, each sent as its own write, e.g.
                        ' "65,66,,67" sends A, B and C. Empty tokens are skipped.
                        Dim Tokens As String() = Params(1).Item("VarChar").Split(",")
                        For Each tkn As String In Tokens
                            If tkn <> "" Then RawPrinter.SendStringToPrinter(Prt, Chr(tkn))
                        Next
                        RawPrinter.ClosePrint()
                        Result = "OK"
                    Catch ex As Exception
                        Result = ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace
                    End Try
                End SyncLock
            Case "ZEBRA"
                SyncLock PrintingSyncObj
                    Try
                        Dim Zbr As New ZBRPrinter
                        Dim Msg As String = ""
                        Dim lErr As Integer
                        Zbr.Open(System.Text.Encoding.ASCII.GetBytes(Prt), lErr)
                        ' Two Back characters are appended so the split always yields at least
                        ' three elements, e.g. "T1" gives {"T1","",""}. Input with all three
                        ' tracks gives five elements, of which only the first three are used.
                        Dim Tracks As String() = (Params(1).Item("VarChar") & ControlChars.Back & ControlChars.Back).Split(ControlChars.Back)
                        If Not IsNothing(Tracks) Then
                            Dim trnum As Int16
                            ' Builds a bit mask, bit 0 for track 1, bit 1 for track 2, bit 2 for
                            ' track 3. Tracks 1 and 3 alone give 5.
                            If Tracks(0) <> "" Then trnum = 1
                            If Tracks(1) <> "" Then trnum = trnum Or 2
                            If Tracks(2) <> "" Then trnum = trnum Or 4
                            Result = ""
                            Msg = ""
                            ' All track data is upper-cased before encoding. Any message returned
                            ' by WriteMag marks the job as failed.
                            Zbr.WriteMag(trnum, Tracks(0).ToUpper, Tracks(1).ToUpper, Tracks(2).ToUpper, Msg)
                            If Msg <> "" Then Result = "Error Mag Encoding: " & Msg
                            Zbr.Close(lErr)
                            ' A close code other than 1 is treated as failure and replaces any
                            ' encoding message in Result.
                            If lErr <> 1 Then Result = "Error Closing Printer: " & lErr
                            If Result = "" Then Result = "OK"
                        Else
                            Result = "Error, Tracks=Nothing"
                        End If
                    Catch ex As Exception
                        Result = ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace
                    End Try
                End SyncLock
            Case "IDP"
                Dim retVal As Int32
                Dim DevHdl As Int32
                Dim DevName As String = Nothing
                Dim DeviceList As SmartComm2.SMART_PRINTER_LIST
                Dim Cnt As Int32
                Dim pHDevice As IntPtr
                Dim pDevName As IntPtr
                Dim Track1Buffer As String = ""
                Dim Track2Buffer As String = ""
                Dim Track3Buffer As String = ""
                Dim Track1BufferPtr As IntPtr
                Dim Track2BufferPtr As IntPtr
                Dim Track3BufferPtr As IntPtr
                Try
                    '--- 1 ---[[ Get Device List and Set Device Name ]]--- 
                    Dim pDeviceList As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(SmartComm2.SMART_PRINTER_LIST)))
                    retVal = SmartComm2.SmartComm_GetDeviceList2(pDeviceList)
                    DeviceList = CType(Marshal.PtrToStructure(pDeviceList, GetType(SmartComm2.SMART_PRINTER_LIST)), SmartComm2.SMART_PRINTER_LIST)
                    Marshal.FreeHGlobal(pDeviceList)
                    ' Picks the first device whose description starts with Params(0),
                    ' case-insensitively, through Like with a trailing "*". If none matches,
                    ' DevName keeps the last description read, or Nothing when the list is empty.
                    For Cnt = 0 To DeviceList.n - 1
                        DevName = New String(DeviceList.item(Cnt).desc)
                        If DevName.ToUpper Like (Params(0).Item("VarChar") & "*").ToUpper Then
                            Exit For
                        End If
                    Next
                    '--- 2 ---[[ Open Device ]]--- 
                    pHDevice = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(Integer)))
                    pDevName = Marshal.StringToHGlobalUni(DevName)
                    ' The handle is read from unmanaged memory only on success. Otherwise DevHdl
                    ' stays 0, which later skips SBSEnd and CloseDevice.
                    retVal = SmartComm2.SmartDCL_OpenDevice2(pHDevice, pDevName, SmartComm2.BaudRate.Auto, SmartComm2.DataBits.Auto)

                    If retVal = 0 Then
                        DevHdl = Marshal.ReadInt32(pHDevice)
                    End If
                    Marshal.FreeHGlobal(pHDevice)
                    Marshal.FreeHGlobal(pDevName)

                    '--- 3 ---[[ SBS Start ]]--- 
                    If retVal = 0 Then retVal = SmartComm2.SmartComm_SBSStart(DevHdl)

                    '--- 4 ---[[ Set Card In ]]--- 
                    If retVal = 0 Then retVal = SmartComm2.SmartComm_CardIn(DevHdl)
                    ' When CardIn returns this code, the code clears it and moves the card to the
                    ' read/write position instead; the Move result becomes the new status.
                    If retVal = &H80000009 Then
                        retVal = 0
                        retVal = SmartComm2.SmartComm_Move(DevHdl, SmartComm2.MovePosition.CardFeedToReadWritePosition)
                    End If

                    ' Tracks are separated by Back characters. Fewer than three parts leave the
                    ' remaining buffers empty.
                    Dim Tracks As String() = Params(1).Item("VarChar").Split(ControlChars.Back)
                    If Not IsNothing(Tracks) Then
                        If Tracks.Length >= 1 Then Track1Buffer = Tracks(0)
                        If Tracks.Length >= 2 Then Track2Buffer = Tracks(1)
                        If Tracks.Length >= 3 Then Track3Buffer = Tracks(2)

                        Track1BufferPtr = Marshal.StringToHGlobalAnsi(Track1Buffer)
                        Track2BufferPtr = Marshal.StringToHGlobalAnsi(Track2Buffer)
                        Track3BufferPtr = Marshal.StringToHGlobalAnsi(Track3Buffer)

                        '--- 4 ---[[ Set Write Data 76+37+104 bytes ]]--- 
                        If retVal = 0 Then retVal = SmartComm2.SmartComm_MagSetAllBuffer(DevHdl, 1, Track1BufferPtr, Marshal.PtrToStringAnsi(Track1BufferPtr).Length, 1, Track2BufferPtr, Marshal.PtrToStringAnsi(Track2BufferPtr).Length, 1, Track3BufferPtr, Marshal.PtrToStringAnsi(Track3BufferPtr).Length)
                        Marshal.FreeHGlobal(Track1BufferPtr)
                        Marshal.FreeHGlobal(Track2BufferPtr)
                        Marshal.FreeHGlobal(Track3BufferPtr)

                        '--- 5 ---[[ Mag WRITE  ]]--- 
                        If retVal = 0 Then retVal = SmartComm2.SmartComm_MagWriteAction(DevHdl, SmartComm2.mOption.JisType2, -1)

                        '--- 6 ---[[ Mag READ ]]--- 
                        Dim TrackBuffer1 As IntPtr = Marshal.AllocHGlobal(76)
                        Dim TrackBuffer2 As IntPtr = Marshal.AllocHGlobal(37)
                        Dim TrackBuffer3 As IntPtr = Marshal.AllocHGlobal(104)
                        Dim BytesRead1 As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(Integer)))
                        Dim BytesRead2 As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(Integer)))
                        Dim BytesRead3 As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(Integer)))
                        Marshal.WriteInt32(BytesRead1, 76)
                        Marshal.WriteInt32(BytesRead2, 37)
                        Marshal.WriteInt32(BytesRead3, 104)
                        If retVal = 0 Then retVal = SmartComm2.SmartComm_MagReadAction(DevHdl, SmartComm2.mOption.JisType2)
                        If retVal = 0 Then
                            retVal = SmartComm2.SmartComm_MagGetAllBuffer(DevHdl, 1, TrackBuffer1, BytesRead1, 1, TrackBuffer2, BytesRead2, 1, TrackBuffer3, BytesRead3)
                        End If
                        If retVal = 0 Then
                            Dim readT1 As String = Marshal.PtrToStringAnsi(TrackBuffer1)
                            Dim readT2 As String = Marshal.PtrToStringAnsi(TrackBuffer2)
                            Dim readT3 As String = Marshal.PtrToStringAnsi(TrackBuffer3)
                            Dim lenT1 As Int32 = Marshal.ReadInt32(BytesRead1)
                            Dim lenT2 As Int32 = Marshal.ReadInt32(BytesRead2)
                            Dim lenT3 As Int32 = Marshal.ReadInt32(BytesRead3)
                        End If
                        Marshal.FreeHGlobal(TrackBuffer1)
                        Marshal.FreeHGlobal(TrackBuffer2)
                        Marshal.FreeHGlobal(TrackBuffer3)
                        Marshal.FreeHGlobal(BytesRead1)
                        Marshal.FreeHGlobal(BytesRead2)
                        Marshal.FreeHGlobal(BytesRead3)

                        ' SBSEnd and CloseDevice run whenever a handle was obtained, even after a
                        ' failure. Their codes replace retVal only if no earlier error occurred,
                        ' so the first error is the one reported.
                        If DevHdl <> 0 Then
                            Dim ret2 As Int32 = SmartComm2.SmartComm_SBSEnd(DevHdl)
                            If retVal = 0 Then retVal = ret2
                        End If

                        '--- 99 ---[[ Close Device ]]--- 
                        If DevHdl <> 0 Then
                            Dim ret2 As Int32 = SmartComm2.SmartDCL_CloseDevice(DevHdl)
                            If retVal = 0 Then retVal = ret2
                        End If

                        ' The error is reported as a hexadecimal status code.
                        If retVal = 0 Then Result = "OK" Else Result = "Error: " & Hex(retVal)

                    Else
                        Result = "Error, Tracks=Nothing"
                    End If
                Catch ex As Exception
                    ' Exceptions are only logged, so Result stays "".
                    MainClassObj.LogItMsg(1, "4-0011", ex)
                End Try
            Case "GETEVENTLOG"
                Try
                    ' Params rows give the centre time, the tolerance in seconds and the output
                    ' base name, each converted implicitly from text.
                    Dim EventPeriod As DateTime = Params(0).Item("VarChar")
                    Dim EventPeriodTimeSpan As Integer = Params(1).Item("VarChar")
                    Dim sourceActivityLog As String = Params(2).Item("VarChar")
                    Dim eventLogData As String
                    Dim eventLogTime As DateTime

                    ' Each source suffix has its own Try, so a failure reading one log does not
                    ' stop the other.
                    For Each s In New String() {"WelneMex", "CalneFen"}
                        Try
                        Dim log As System.Diagnostics.EventLog = New System.Diagnostics.EventLog()

                        log.Source = "JALDANIX" & s
                        ' Finds the log that holds this source on the local machine (".").
                        log.Log = System.Diagnostics.EventLog.LogNameFromSourceName(log.Source, ".")

                        ' Writes %TEMP%\<base>.<suffix>.log, replacing any earlier file of that
                        ' name on every call.
                        Using sw As StreamWriter = New StreamWriter(ReplaceEnviromentVars("%TEMP%\" & sourceActivityLog & "." & s & ".log"))
                            For Each en In log.Entries()
                                ' Only entries from the same source whose message contains "[" are
                                ' parsed.
                                If en.Source = log.Source AndAlso en.Message.split("[").length > 1 Then
                                    eventLogData = en.Message.split("[")(1).split("]")(0)
                                    ' Reorders the bracketed stamp, e.g. "P1/P2/P3@T-rest" becomes
                                    ' "P2/P3/P1 T". The next line then converts it to a date using
                                    ' the current culture.
                                    eventLogData = eventLogData.Split("/")(1) & "/" & eventLogData.Split("@")(0).Split("/")(2) & "/" & eventLogData.Split("/")(0) & " " & eventLogData.Split("@")(1).Split("-")(0)
                                    eventLogTime = eventLogData
                                    ' Keeps an entry when it lies within the tolerance either
                                    ' side, e.g. a tolerance of 60 keeps entries up to one minute
                                    ' before or after the centre time.
                                    If Math.Abs(DateDiff(DateInterval.Second, eventLogTime, EventPeriod)) <= EventPeriodTimeSpan Then
                                        sw.WriteLine(en.Message)
                                    End If
                                End If
                            Next
                        End Using
                        log.Close()
                        Catch ex As Exception
                            MainClassObj.LogItMsg(1, "4-0010", ex)
                        End Try
                    Next
                Catch ex As Exception
                    MainClassObj.LogItMsg(1, "4-0010", ex)
                End Try
            Case "HID-FINDANDOPEN"
                Try
                    ' Params(0) and Params(1) are passed to HidDevices.Enumerate as the vendor and
                    ' product IDs. The first match is kept in the HID field so that later
                    ' HID-WRITE and HID-CLOSE calls use it.
                    HID = HidDevices.Enumerate(Params(0).Item("VarChar"), Params(1).Item("VarChar")).FirstOrDefault

                    If IsNothing(HID) Then
                        Result = "Device Not Found"
                    Else
                        HID.OpenDevice()
                        If HID.IsConnected Then
                            Result = "OK"
                        Else
                            Result = "Error"
                        End If
                    End If
                Catch ex As Exception
                    MainClassObj.LogItMsg(1, "4-0012", ex)
                End Try
            Case "HID-CLOSE"
                Try
                    ' If no device was opened, HID is Nothing and this call throws. The exception
                    ' is logged and an empty Result is returned.
                    HID.CloseDevice()
                    HID.Dispose()
                    HID = Nothing
                    Result = "OK"
                Catch ex As Exception
                    MainClassObj.LogItMsg(1, "4-0013", ex)
                End Try
            Case "HID-WRITE"
                Try
                    If Not IsNothing(HID) Then
                        ' ASCII encoding turns any non-ASCII character into "?". The write is
                        ' attempted only while the device reports itself connected.
                        Dim CommandBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(Params(0).Item("VarChar"))
                        If HID.IsConnected AndAlso HID.Write(CommandBytes) Then
                            Result = "OK"
                        Else
                            Result = "Error"
                        End If
                    Else
                        Result = "Device Not Found/Connected/Open"
                    End If
                Catch ex As Exception
                    MainClassObj.LogItMsg(1, "4-0014", ex)
                End Try
        End Select

        Return Result

    End Function
    ''' <summary>
    ''' Treats a file as open when an exclusive read open fails with a sharing or lock error. A
    ''' missing file counts as not open.
    ''' </summary>
    Private Function IsFileOpen(ByVal FileName As String) As Boolean
        Try
            If File.Exists(FileName) Then
                Dim thisfile As New IO.FileInfo(FileName)
                thisfile.Open(System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.None).Close()
            End If
            Return False
        Catch ex As Exception
            ' Other failures, such as denied access (not an IOException), return False, so callers
            ' go on as if the file were free.
            If (TypeOf ex Is IOException) AndAlso IsFileLocked(ex) Then
                Return True
            End If

            Return False
        End Try
    End Function

    Private Shared Function IsFileLocked(ByVal exception As Exception) As Boolean
        ' Keeps the low 16 bits of the HRESULT, the Win32 error code; e.g. 0x80070020 gives 32.
        ' Codes 32 and 33 are the Win32 sharing- and lock-violation errors.
        Dim errorCode As Integer = Runtime.InteropServices.Marshal.GetHRForException(exception) And ((1 << 16) - 1)
        Return errorCode = 32 OrElse errorCode = 33
    End Function

    ''' <summary>
    ''' These locks and the three fields below are Shared, so every instance shares the printer
    ''' engine, its last status and the sound player.
    ''' </summary>
    Private Shared ReadOnly PrintingSyncObj As Object = New Object
    Private Shared ReadOnly SoundSyncObj As Object = New Object
    ''' <summary>
    ''' In ProcessCmd a local String named Prt hides this field. In OpenDoc, Prt refers to this
    ''' shared PdfPrint object, so its settings persist between prints.
    ''' </summary>
    Private Shared Prt As New PdfPrintingNet.PdfPrint("Sample Licensee Company", "YOUR-PDFPRINTING-LICENSE-KEY")
    ''' <summary>
    ''' Holds the last PdfPrint status. ProcessCmd's local Result string hides it.
    ''' </summary>
    Private Shared Result As PdfPrint.Status = PdfPrint.Status.NotSet
    ''' <summary>
    ''' Starting a sound in any instance stops a sound started by another.
    ''' </summary>
    Private Shared WaveOut As WasapiOut = Nothing

    ''' <summary>
    ''' Returns "OK" or a message. It waits for the file to be free, then, under PrintingSyncObj,
    ''' prints a PDF with the PdfPrint engine or hands any other case to the shell.
    ''' </summary>
    Public Function OpenDoc(ByVal fileName As String, ByVal DocPrinter As String, ByVal OpenDocVerb As String, ByVal Scale As String) As String
        Dim Arguments As String = ""

        Dim dtLogTime As DateTime = Now
        eventHandled = False
        'Lets Make Sure the File is not still being used/updated
        Try
            ' An empty name returns at once. Otherwise the lock is polled every 500 ms and the
            ' call gives up after about 10 s. An exception during the check is only logged, and
            ' the code goes on to the open.
            If fileName <> "" Then
                Do While IsFileOpen(fileName)
                    MainClassObj.LogitMsg(3, "Waiting For File To Become Available: " & fileName)
                    System.Threading.Thread.Sleep(500)
                    If Now.Subtract(dtLogTime).TotalSeconds > 10 Then
                        MainClassObj.LogitMsg(1, "File Cannot Be Opened")
                        Return "File Cannot Be Opened"
                    End If
                Loop
            Else
                Return "File Not Found..."
            End If
        Catch ex As Exception
            MainClassObj.LogitMsg(1, "Error Testing File Access")
        End Try
        SyncLock PrintingSyncObj
            Try
                If File.Exists(fileName) Then
                    ' Only printto on a .pdf file (any case) uses the PdfPrint engine. Every other
                    ' verb and file type goes to the shell branch.
                    If OpenDocVerb.ToUpper = "PRINTTO" And fileName.ToUpper Like "*.PDF" Then
                        '1.3888888888888888 * 1/72 inch values / (25.4 * 100) mm default

                        Dim CurrPS, NewPS As New Drawing.Printing.PaperSize
                        Dim paperRatio As Double
                        Dim height As Int16
                        Dim width As Int16
                        Dim line As String
                        Dim streamRead As New StreamReader(fileName)
                        Dim MediaBoxFound As Boolean = False
                        ' The orientation is saved because Prt is shared; it is restored right
                        ' after Print so the next job starts from the same setting.
                        Dim wasLandscape As Boolean = Prt.IsLandscape
                        Using streamRead
                        ' Reads the PDF as text lines until one contains /MediaBox. If its numbers
                        ' are not on that line, MediaBoxFound lets the following line be parsed,
                        ' and after that the scan stops. E.g. "/MediaBox [0 0 612 792]" gives
                        ' paper {"0","0","612","792"}.
                        While streamRead.Peek() >= 0
                            line = streamRead.ReadLine()
                            If line Like "*/MediaBox*" Or MediaBoxFound Then
                                If line.IndexOf("/MediaBox") >= 0 Then line = line.Substring(line.IndexOf("/MediaBox"))
                                If line.Split("[").Length >= 2 Then
                                    Dim paper As String() = Trim(line.Split("[")(1).Split("]")(0)).Split(" ")
                                    ' Converts PDF points (1/72 inch) to the hundredths of an inch
                                    ' used by PaperSize, a factor of 100/72, so 612 x 792 points
                                    ' becomes 850 x 1100.
                                    width = CShort(paper(2) * 1.38888888888888889)
                                    height = CShort(paper(3) * 1.38888888888888889)
                                    Exit While
                                End If
                                If MediaBoxFound Then Exit While
                                MediaBoxFound = True
                            End If
                        End While
                        End Using

                        Dim oDefaultPrintSettings As New Drawing.Printing.PrinterSettings
                        Dim targetRatio, closestRatio As Double
                        Dim closestPaper As PaperSize = Nothing

                        oDefaultPrintSettings.PrinterName = DocPrinter
                        Dim defaultpaper As Drawing.Printing.PaperSize = oDefaultPrintSettings.DefaultPageSettings.PaperSize
                        Prt.PrinterName = DocPrinter
                        'Set Printer Paper Type
                        If width = 0 Or height = 0 Then
                            Prt.PaperSize = defaultpaper
                        ElseIf height = 1100 And width = 850 Then
                            Dim StandardPaper As New Drawing.Printing.PaperSize
                            StandardPaper.Width = width
                            StandardPaper.Height = height
                            Prt.PaperSize = StandardPaper
                            MainClassObj.LogitMsg(3, "Using Standard 8.5x11 paper Size")
                        ElseIf width = 283 Then
                            Dim Paper80 As New Drawing.Printing.PaperSize
                            Paper80.Width = width
                            Paper80.Height = height
                            Prt.PaperSize = Paper80
                            MainClassObj.LogitMsg(3, "Using Custom Rcpt Size")
                        ElseIf width > height Then
                            targetRatio = width / height
                            For Each printerPaper As PaperSize In oDefaultPrintSettings.PaperSizes
                                paperRatio = printerPaper.Height / printerPaper.Width

                                ' The first paper seeds the choice; a later one replaces it only
                                ' when strictly closer.
                                If (closestRatio = 0 And IsNothing(closestPaper)) Or Math.Abs(paperRatio - targetRatio) < closestRatio Then
                                    closestPaper = printerPaper
                                    closestRatio = Math.Abs(paperRatio - targetRatio)
                                End If
                            Next
                            ' If the printer's default paper is already wider than tall, its
                            ' orientation is kept; otherwise landscape is switched on for this
                            ' job.
                            If defaultpaper.Width > defaultpaper.Height Then
                                MainClassObj.LogitMsg(3, "Using Matching Paper: (" & closestPaper.PaperName & ") In Default Orientation")
                                Prt.PaperSize = closestPaper
                            Else
                                MainClassObj.LogitMsg(3, "Using Matching Paper: (" & closestPaper.PaperName & ") In Landscape Orientation")
                                Prt.PaperSize = closestPaper
                                Prt.IsLandscape = True
                            End If
                        Else
                            'Set New Paper Size & other props
                            Dim NewPaper As New Drawing.Printing.PaperSize
                            NewPaper.Width = width
                            NewPaper.Height = height
                            Prt.PaperSize = NewPaper
                            MainClassObj.LogitMsg(3, "Using Paper Size " & width & "x" & height)
                        End If
                        If IsNothing(Prt.PaperSize) Then Prt.PaperSize = defaultpaper
                        ' Matching is case-insensitive, and any unknown text falls back to Shrink.
                        Select Case Scale.ToUpper
                            Case "SHRINK"
                                Prt.Scale = PdfPrint.ScaleTypes.Shrink
                            Case "FIT"
                                Prt.Scale = PdfPrint.ScaleTypes.Fit
                            Case "NONE"
                                Prt.Scale = PdfPrint.ScaleTypes.None
                            Case Else
                                Prt.Scale = PdfPrint.ScaleTypes.Shrink
                        End Select
                        ' PdfPrint's Success status becomes "OK"; any other status is returned as
                        ' its name.
                        Result = Prt.Print(fileName)
                        Prt.IsLandscape = wasLandscape
                        If Result = PdfPrint.Status.Success Then
                            Return "OK"
                        Else
                            Return Result.ToString
                        End If
                    Else
                        Dim MainSubKey As Microsoft.Win32.RegistryKey
                        Dim Defprog As String = Nothing
                        ' Null-conditional calls make any missing key yield an empty list. Only
                        ' the first subkey name under OpenWithList, upper-cased, is kept as
                        ' Defprog.
                        MainSubKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software")?.OpenSubKey("Classes")?.OpenSubKey(".pdf")?.OpenSubKey("OpenWithList", False)
                        For Each PrgName In If(MainSubKey?.GetSubKeyNames, New String() {})
                            If Defprog = vbNullString Then
                                Defprog = PrgName.ToUpper
                            End If
                        Next
                        ' When that entry is ACRORD32.EXE, the executable path is taken from the
                        ' acrobat open command. Splitting a value such as "\"<exe>\" \"%1\"" on
                        ' quotes gives <exe> at index 1, and it is launched directly rather than
                        ' through the shell.
                        If Right(Trim(fileName), 4).ToUpper = ".PDF" And Defprog = "ACRORD32.EXE" Then
                            'Default App For .PDF is acrobat
                            MainSubKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("acrobat").OpenSubKey("shell").OpenSubKey("open").OpenSubKey("command", False)
                            ShellExecute.StartInfo.FileName = MainSubKey.GetValue("").split(ControlChars.Quote)(1)               'filename for acro.exe
                            ShellExecute.StartInfo.UseShellExecute = False
                        Else
                            ShellExecute.StartInfo.FileName = fileName
                            ShellExecute.StartInfo.UseShellExecute = True
                        End If

                        ' For printto, the Acrobat launch gets "/t" with the quoted file and, when
                        ' given, the quoted printer; a shell launch gets only the quoted printer
                        ' as the verb argument.
                        If OpenDocVerb.ToUpper = "PRINTTO" Then
                            If DocPrinter = Nothing Then
                                If Right(Trim(fileName), 4) = ".pdf" And Defprog = "ACRORD32.EXE" Then
                                    Arguments = "/t """ & fileName & """"
                                Else
                                    Arguments = ""
                                End If
                            Else
                                If Right(Trim(fileName), 4) = ".pdf" And Defprog = "ACRORD32.EXE" Then
                                    Arguments = "/t """ & fileName & """ """ & DocPrinter & """"
                                Else
                                    Arguments = """" & DocPrinter & """"
                                End If
                            End If
                            If Right(Trim(fileName), 4).ToUpper = ".PDF" And Defprog = "ACRORD32.EXE" Then
                                ' The executable path is quoted so a path containing spaces
                                ' survives as a single file name.
                                ShellExecute.StartInfo.FileName = """" & ShellExecute.StartInfo.FileName & """"
                            End If
                        Else
                            ShellExecute.StartInfo.FileName = fileName
                            ShellExecute.StartInfo.UseShellExecute = True
                        End If
                        MainClassObj.LogitMsg(3, "Filename Command Issued (Exe or File):" & ShellExecute.StartInfo.FileName)
                        MainClassObj.LogitMsg(3, "Argumnets Used:" & Arguments)

                        ShellExecute.StartInfo.Verb = OpenDocVerb                                   '--- Argument Passed in (usually Open or Printto or Print)
                        ShellExecute.StartInfo.CreateNoWindow = True
                        ShellExecute.StartInfo.WindowStyle = ProcessWindowStyle.Hidden  '--- Command Window not visible to user
                        ShellExecute.StartInfo.Arguments = Arguments
                        ShellExecute.EnableRaisingEvents = True

                        ' Start returns False when no new process was created, e.g. the document
                        ' was handed to an application already running; that counts as "OK".
                        If Not ShellExecute.Start() Then Return "OK" 'Open Document (no process: an application already running took it)

                        ' Responding is checked once, right after the start, with no waiting.
                        If ShellExecute.Responding Then
                            Return "OK"
                        Else
                            MainClassObj.LogitMsg(1, "Process Not Responding")
                            Return "Process Not Responding"
                        End If
                    End If
                Else
                    MainClassObj.LogitMsg(1, "OpenDoc, File Not Found:" & fileName)
                    Return "File Not Found"
                End If
            Catch ex As Exception
                MainClassObj.LogItMsg(1, "4-0003", ex)
                Return "Error"
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Raised because EnableRaisingEvents is set. It releases the process resources; On Error
    ''' Resume Next ignores any failure while doing so.
    ''' </summary>
    Private Sub ShellExecute_Exited(sender As Object, e As System.EventArgs) Handles ShellExecute.Exited
        On Error Resume Next
        eventHandled = True
        ShellExecute.Close()
    End Sub

    Private disposedValue As Boolean
    ''' <summary>
    ''' When disposing, it waits in 300 ms steps until the shared player has stopped, then disposes
    ''' it. Because WaveOut is Shared, this also affects sound started by other instances.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        On Error Resume Next
        If Not Me.disposedValue Then
            If disposing Then
                If Not IsNothing(WaveOut) Then
                    While WaveOut.PlaybackState <> PlaybackState.Stopped
                        System.Threading.Thread.Sleep(300)
                    End While
                    WaveOut.Dispose()
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub
    ''' <summary>
    ''' Returned by IMPORT: the bytes read and the full path they came from.
    ''' </summary>
    Private Structure BlobInfo
        Dim Blob As Byte()
        Dim PathFileName As String
    End Structure
    ''' <summary>
    ''' Standard IDisposable entry point: it disposes managed resources and skips finalization.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
