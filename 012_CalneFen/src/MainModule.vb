' Shared helpers for a Windows program that can run with or without its main form. A leveled
' logger masks a password fragment, writes to the form's log box and to the Windows Application
' event log, and moves calls from worker threads onto the UI thread. Runtime switches set the
' debug level and debug flags. A connection indicator swaps the form image and tray icon and
' counts successful requests, and small string and path utilities round it out. SetFrm must run
' first, because the logger and the indicator reach the window only through MainFrm, and
' LogsLevel, set by DebugOnOff, decides what the logger records.
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices

Imports Progress.Open4GL.Proxy

Public Module MainModule
  Public DebugOn As Boolean
  Public DebugLogParamsOn As Boolean
  Public StackTrace As Boolean
  Public RaiseEventOnServer As Boolean
  Public RaiseEventOnBrowser As Boolean
  Public MainFrm As _VicMainFrm

  ''' <summary>
  ''' LogsLevel is a String holding a number, so readers convert it with CDbl and DebugOnOff stores
  ''' 0 to 4 in it. The default of 3 lets errors, warnings and information through.
  ''' </summary>
  Public LogsLevel As String = 3

  Public Delegate Sub DebugDel(ByVal OnOff As String)

  ''' <summary>
  ''' One tooltip is reused across ConnectionImage calls, so each new request count replaces the
  ''' text already set on the same control.
  ''' </summary>
  Dim ConnectionToolTip As New ToolTip
  
  Public Delegate Sub LogItMsgDel(i As Integer, t As String)
  Public Delegate Sub ConnectionImageDel(i As Integer)

  Structure OpenAPIStrct
    Dim OpenAPIObj As OpenAppObject
    Dim ConnectionStr As String
    Dim NewObj As Boolean
  End Structure

  Public Declare Function EnumPrinters Lib "winspool.drv" Alias _
        "EnumPrintersA" (ByVal flags As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef name As String, _
    ByVal Level As Integer, ByVal pPrinterEnum As Byte, _
    ByVal cdBuf As Integer, ByVal pcbNeeded As Integer, _
    ByVal pcReturned As Integer) As Integer
   

  Public Delegate Sub RaiseEventOnServerONDel()
  Public Delegate Sub RaiseEventOnBrowserONDel()
  Public Delegate Sub SizeImageDel(cw As Short, ch As Short, pw As Short, ph As Short)


  Public Sub SetFrm(ByVal iMainFrm As Object)
    MainFrm = TryCast(iMainFrm, _VicMainFrm) 'The service (WelneMex) has no window: MainFrm stays Nothing.
  End Sub

  ''' <summary>
  ''' Builds a comma-separated list with the default printer first and every other installed printer
  ''' after it. The default's name is skipped in the loop so it appears once. On failure it returns
  ''' the exception text instead of a list.
  ''' </summary>
  Function GetPrinterList() As Object
    Try
      Dim PrinterList As String = ""

      Dim i As Integer
      Dim DefaultPrinter As New PrinterSettings

      PrinterList = DefaultPrinter.PrinterName

      For i = 0 To PrinterSettings.InstalledPrinters.Count - 1
        If PrinterSettings.InstalledPrinters.Item(i) <> DefaultPrinter.PrinterName Then
          PrinterList = PrinterList & "," & PrinterSettings.InstalledPrinters.Item(i)
        End If
      Next

      Return PrinterList

    Catch ex As Exception
      Return ex.Message & vbNewLine & ex.Source & vbNewLine & ex.StackTrace
    End Try
  End Function

  ''' <summary>
  ''' The code i means 1 error, 2 warning and 3 information. -1 is shown in the window but writes no
  ''' event entry, -2 is routed like 2, and -3 is logged in both places whatever LogsLevel is. On
  ''' Error Resume Next lets each later step run even after one fails.
  ''' </summary>
  Public Sub LogItMsgCallBack(i As Integer, t As String)
    On Error Resume Next
    ' Masking starts 13 characters past the first PASSWORD (the word plus five more) and runs to
    ' the next %2509 or to the end of the text.
    If t.ToUpper.IndexOf("PASSWORD") >= 0 Then
      ' For "password12345abc%2509x", PASSWORD is at 0, AfterPassword is "abc%2509x" and EndMarker
      ' is 16, so Secret is the 16-0-13 = 3 characters "abc". With no marker the whole remainder
      ' is masked, and Replace masks every occurrence of the secret anywhere in t.
      Dim AfterPassword As String = t.Substring(t.ToUpper.IndexOf("PASSWORD") + 13)
      Dim EndMarker As Int16 = t.ToUpper.IndexOf("%2509", t.ToUpper.IndexOf("PASSWORD") + 13)
      Dim Secret As String = AfterPassword
      If EndMarker >= 0 Then Secret = AfterPassword.Substring(0, EndMarker - t.ToUpper.IndexOf("PASSWORD") - 13)

      t = t.Replace(Secret, "************")
    End If

    Dim winEvent = New System.Diagnostics.EventLog()
    Dim SourceName As String

    SourceName = "JALDANIX" & My.Application.Info.AssemblyName

    ' The UTC offset's hours and minutes are cut from the TimeSpan text with the colon dropped. An
    ' offset of -05:00:00 gives "-0500" and +02:00 gives "0200", with no plus sign.
    Dim Stamp As String = "[" & Now.ToString("yy/MM/dd@HH:mm:ss.fff") & System.TimeZone.CurrentTimeZone.GetUtcOffset(Now).ToString.Split(":")(0) & System.TimeZone.CurrentTimeZone.GetUtcOffset(Now).ToString.Split(":")(1) & "]"

    ' On a worker thread the call is queued to the form's thread with the already masked text, and
    ' this invocation writes nothing itself; the queued call does all the output.
    If Not IsNothing(MainFrm) AndAlso MainFrm.LogMsg.InvokeRequired Then
      MainFrm.LogMsg.BeginInvoke(New LogItMsgDel(AddressOf LogItMsgCallBack), i, t)

    Else

      ' "!" marks errors and "~" marks warnings. The last branch catches code 3, -3 at any level,
      ' and any other code once LogsLevel is 2 or more.
      If (i = 1 Or i = -1) And CDbl(LogsLevel) >= 1 Then 'Logs ERROR(1), and And Warnings(2) if Set.
        MainFrm.LogMsg.AppendText(vbCr & "!" & vbTab & Stamp & "  -  " & t & vbCrLf)

      ElseIf (i = 2 Or i = -2) And CDbl(LogsLevel) >= 2 Then
        MainFrm.LogMsg.AppendText(vbCr & "~" & vbTab & Stamp & "  -  " & t & vbCrLf)

      ElseIf i = -3 Or CDbl(LogsLevel) >= 2 Then
        MainFrm.LogMsg.AppendText(vbCr & vbTab & Stamp & "  -  " & t & vbCrLf)

      End If

      ' Registering an event source needs administrator rights, so only administrators attempt it.
      ' A failure is noted in the window and the entry is still attempted.
      If My.User.IsInRole(ApplicationServices.BuiltInRole.Administrator) Then
        Err.Clear()

        If Not System.Diagnostics.EventLog.SourceExists(SourceName) Then   'REGISTER THE SOURCE 
          System.Diagnostics.EventLog.CreateEventSource(SourceName, "Application")

          If Err.Number <> 0 Then
            MainFrm.LogMsg.AppendText(vbCr & "!" & vbTab & Stamp & "  -  " & "THIS ERROR MAY NOT LOG TO EVENT VIEWER... " & Err.Description & vbCrLf)
          End If
        End If
      End If

      winEvent.Source = SourceName
      winEvent.MachineName = My.Computer.Name

      'LogType only ERROR Log enabled unless debug is enabled
      If i = 1 And CDbl(LogsLevel) >= 1 Then
        winEvent.WriteEntry(Stamp & " " & t, EventLogEntryType.Error)
      End If

      If (i = 2 Or i = -2) And CDbl(LogsLevel) >= 2 Then
        winEvent.WriteEntry(Stamp & " " & t, EventLogEntryType.Warning)
      End If

      ' And binds tighter than Or, so this reads (i = 3 And level >= 2) Or i = -3.
      If (i = 3) And CDbl(LogsLevel) >= 2 Or i = -3 Then
        winEvent.WriteEntry(Stamp & " " & t, EventLogEntryType.Information)
      End If

      Err.Clear()
    End If
    winEvent.Dispose()
  End Sub


  ''' <summary>
  ''' Parses one command word. YES or NO sets DebugOn, an empty string or 0 to 4 sets LogsLevel
  ''' (empty means 0), PARAMSON/PARAMSOFF sets DebugLogParamsOn and TRACEON/TRACEOFF sets
  ''' StackTrace. Word commands ignore case, and any other value is ignored without a log line.
  ''' Confirmations use code -3, so they are logged even at level 0.
  ''' </summary>
  Public Sub DebugOnOff(ByVal OnOff As String)
    Try
      If OnOff.ToUpper = "YES" Or OnOff.ToUpper = "NO" Then
        If OnOff.ToUpper = "YES" Then DebugOn = True
        If OnOff.ToUpper = "NO" Then DebugOn = False
        LogItMsgCallBack(-3, "Development Debugging on: " & DebugOn)
      End If
      If OnOff = "" Or OnOff = "0" Or OnOff = "1" Or OnOff = "2" Or OnOff = "3" Or OnOff = "4" Then
        If OnOff = "" Then OnOff = "0"
        LogsLevel = CInt(OnOff)
        LogItMsgCallBack(-3, "Debugging Level: " & OnOff)
      End If
      If OnOff.ToUpper = "PARAMSON" Or OnOff.ToUpper = "PARAMSOFF" Then
        If OnOff.ToUpper = "PARAMSON" Then DebugLogParamsOn = True
        If OnOff.ToUpper = "PARAMSOFF" Then DebugLogParamsOn = False
        LogItMsgCallBack(-3, "Debugging Logs: " & OnOff.ToUpper)
      End If
      If OnOff.ToUpper = "TRACEON" Or OnOff.ToUpper = "TRACEOFF" Then
        If OnOff.ToUpper = "TRACEON" Then StackTrace = True
        If OnOff.ToUpper = "TRACEOFF" Then StackTrace = False
        LogItMsgCallBack(-3, "Debugging Logs: " & OnOff.ToUpper)
      End If

    Catch ex As Exception
      LogItMsgCallBack(1, ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace)
    End Try
  End Sub

  Public Sub RaiseEventOnServerON()
    Try
      RaiseEventOnServer = True
      LogItMsgCallBack(3, "RaiseEventOnServerON: " & RaiseEventOnServer)
    Catch ex As Exception
      LogItMsgCallBack(1, ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace)
    End Try
  End Sub
  Public Sub RaiseEventOnBrowserON()
    Try
      RaiseEventOnBrowser = True
      LogItMsgCallBack(3, "RaiseEventOnBrowserON: " & RaiseEventOnBrowser)
    Catch ex As Exception
      LogItMsgCallBack(1, ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace)
    End Try
  End Sub

  ''' <summary>
  ''' Index 0 sets the blue tray icon, 1 the green one and 2 the red one, and the form image comes
  ''' from ImageList1 at that index, which must exist. Each green call adds one to a count kept in
  ''' the image's Tag and shows it in the tooltip, and a red call resets the count to 0.
  ''' </summary>
  Public Sub ConnectionImage(ByVal iIndex As Integer)
    Try
      If IsNothing(MainFrm) Then Exit Sub 'The service (WelneMex) has no window to show it in.
      If MainFrm.ConnectionImage.InvokeRequired Then
        MainFrm.ConnectionImage.BeginInvoke(New ConnectionImageDel(AddressOf ConnectionImage), iIndex)

      Else
        MainFrm.ConnectionImage.Image = MainFrm.ImageList1.Images.Item(iIndex)
        ' The previous icon is kept so it can be disposed once the tray holds a new one. It is
        ' left alone when the icon did not change, as for an index outside 0 to 2.
        Dim OldIcon As System.Drawing.Icon = SystemTray.TrayIcon.Icon

        If iIndex = 0 Then
          SystemTray.TrayIcon.Icon = System.Drawing.Icon.ExtractAssociatedIcon(My.Application.Info.DirectoryPath & "\misc\faviconVICBLUE.ico")
        End If

        If iIndex = 1 Then
          SystemTray.TrayIcon.Icon = System.Drawing.Icon.ExtractAssociatedIcon(My.Application.Info.DirectoryPath & "\misc\faviconVICGreen.ico")
          Try
            If MainFrm.ConnectionImage.Tag = Nothing Then
              MainFrm.ConnectionImage.Tag = "1"
            Else
              MainFrm.ConnectionImage.Tag = Int(MainFrm.ConnectionImage.Tag) + 1
            End If
            ConnectionToolTip.SetToolTip(MainFrm.ConnectionImage, "Appserver Requests Since Start or Last Connection Error:  " & MainFrm.ConnectionImage.Tag)
          Catch ex As Exception
          End Try
        End If
        If iIndex = 2 Then
          SystemTray.TrayIcon.Icon = System.Drawing.Icon.ExtractAssociatedIcon(My.Application.Info.DirectoryPath & "\misc\faviconVICRed.ico")

          Try
            MainFrm.ConnectionImage.Tag = "0"
            ConnectionToolTip.SetToolTip(MainFrm.ConnectionImage, CStr(MainFrm.ConnectionImage.Tag))
          Catch ex As Exception
          End Try

        End If
        If Not IsNothing(OldIcon) AndAlso Not OldIcon Is SystemTray.TrayIcon.Icon Then OldIcon.Dispose()
      End If
    Catch ex As Exception
      LogItMsgCallBack(1, ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace)
    End Try
  End Sub

  ''' <summary>
  ''' Splitting on % puts the variable names at odd indexes. "%TEMP%\x" gives {"", "TEMP", "\x"}, so
  ''' i = 2 checks Prts(1) = "TEMP". The check ignores case, and Replace uses the exact text taken
  ''' from Txt, so the case matches. On error the text is returned as far as it was replaced.
  ''' </summary>
  Function ReplaceEnviromentVars(ByVal Txt As String) As String
    Dim rt As String = Txt
    Try
      Dim Prts As String() = Txt.Split(CChar("%"))
      rt = Txt
      Dim i As Integer
      For i = 2 To Prts.Length Step 2
        If rt.ToUpper.Contains(("%" & Prts(i - 1) & "%").ToUpper) Then
          rt = Replace(rt, "%" & Prts(i - 1) & "%", System.Environment.GetEnvironmentVariable(Prts(i - 1)))
        End If
      Next
    Catch ex As Exception
      LogItMsgCallBack(1, ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace)
    End Try
    Return rt
  End Function

  Function QuoteIt(ByVal Str As String) As String
    Try
      Str = ControlChars.Quote & Str & ControlChars.Quote
    Catch ex As Exception
      Str = ""
    End Try
    Return Str
  End Function

  ''' <summary>
  ''' Turns a short path into its long form by calling Dir on each growing prefix and joining the
  ''' names it returns. The path must start with a drive letter, colon and backslash. For
  ''' "C:\PROGRA~1\App" the first backslash found from position 4 is at 12, so Dir("C:\PROGRA~1")
  ''' gives the long folder name, then the backslash at 16 gives "App", and "C:" is put back in
  ''' front. An unresolvable component returns "".
  ''' </summary>
  Public Function GetLongFilename(ByVal sShortName As String) As String
    Dim sLongname As String = ""
    'Add a backslash so you can get the last file entity also
    sShortName &= "\"
    'Start after the "C:\" area of the filename
    ' If InStr starts searching in position 1, it always matches as position 1. 
    Dim nStart As Int32 = InStr(4, sShortName, "\") 'nStart will be 0 when all entities are done
    While nStart
      Dim sTemp As String
      sTemp = Dir(Mid(sShortName, 1, nStart - 1), vbDirectory + vbHidden + vbSystem)
      If sTemp = "" Then
        'Too many iterations of "\" or enumerating a folder that is hidden. No reliable fix on it.
        Return ""
      End If
      sLongname &= "\" & sTemp
      nStart = InStr(nStart + 1, sShortName, "\")
    End While
    Return Mid(sShortName, 1, 2) & sLongname
  End Function


End Module
