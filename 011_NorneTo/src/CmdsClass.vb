' Runs one named group of commands held in a three-table DataSet (commands, their parameters and
' their jump rules, read as Tables 0, 1 and 2). Each command goes to a late-bound object that
' reflection builds from an assembly chosen by the row's Target. Created objects are cached in a
' shared instance table taken from the owner's parent chain and keyed by target, optional thread
' name and type. Adding and removing cache rows happens under a lock on the table of the nearest
' ancestor whose type name ends in .HTTP. After a command runs, its result is written onto a
' private copy of the command table and matched against jump rules; the first matching rule
' recursively runs another group, and the copies are refreshed from what that run returns. The
' overloads taking a thread name or a parent type wrap this core run, and Dispose disposes and
' removes cached objects owned by this instance unless they are marked to stay alive.
Option Compare Text
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Threading
''' <summary>
''' Holds per-command state shared between the core ProcessCmds loop and DLLThread. DLLFile,
''' DLLMethod and DLLObject are fields because the STA thread reads the first two and the loop waits
''' on the third.
''' </summary>
Public Class CmdsClass
    Implements IDisposable
    ''' <summary>
    ''' Every member used on this owner is resolved late-bound at run time, so a missing member
    ''' shows up only as a run-time error, which most methods here pass over under On Error Resume
    ''' Next.
    ''' </summary>
    Friend MainClassObj As Object 'NorneTo.MainClass
    ''' <summary>
    ''' Cache of created objects, fetched again from the owner's parent or grandparent at the start
    ''' of each core run. Its rows carry ObjectName, ObjectType, ObjectMethod, ObjectHandle,
    ''' ThreadHandle, ObjectOwnerHash and KeepDLLAlive.
    ''' </summary>
    Friend DLLInstanceTable As DataTable

    ''' <summary>
    ''' True only while the thread-name overload runs. It lets commands run after a final response
    ''' already exists, and it skips the closing repackaging of the result.
    ''' </summary>
    Private FromBundleThread As Boolean
    Private DllMappingTable As New Dictionary(Of String, String)
    ''' <summary>
    ''' Thread started for targets that must be created in a single-threaded apartment. It is not
    ''' cleared after use, so any instance row this object adds later records this thread as its
    ''' ThreadHandle.
    ''' </summary>
    Private STA As Thread

    ''' <summary>
    ''' Upper-cased Target of the current command. Aliased targets are rewritten to one canonical
    ''' name, so the dispatch needs only one case per family.
    ''' </summary>
    Public DLLTarget As String
    ''' <summary>
    ''' Instance for the current command. It is cleared before the loop and after each command, then
    ''' either taken from the cache or newly created, and polled while an STA thread builds it.
    ''' </summary>
    Public DLLObject As Object = Nothing
    ''' <summary>
    ''' Assembly file name, resolved against the application directory; the next field holds the
    ''' namespace-qualified type to create from it. Both are set per command before any load.
    ''' </summary>
    Private DLLFile As String = ""
    Private DLLMethod As String = ""

    ''' <summary>
    ''' When non-empty, instances are cached per thread as Target_DLLThreadName. The thread-name
    ''' overload sets it and never resets it, so later runs on this object keep using it.
    ''' </summary>
    Private DLLThreadName As String = ""
    Private ReTryCount As Int16 = 0
    ''' <summary>
    ''' When True, Dispose removes every matched row, even one whose KeepDLLAlive is set.
    ''' </summary>
    Friend KillAllDLL As Boolean = False

    ''' <summary>
    ''' Only stores the owner; the instance table and all command state are picked up on each run.
    ''' </summary>
    Public Sub New(ByVal iParentObj As Object)
        MainClassObj = iParentObj
    End Sub

    ''' <summary>
    ''' Runs a group for a named dedicated thread, and the thread name changes how instances are
    ''' cached. The returned DataSet is discarded, so effects reach callers only through the owner
    ''' and the instance table.
    ''' </summary>
    Public Sub ProcessCmds(ByVal iDLLThreadName As String, ByVal CmdGroup As String, ByVal iFromBundleThread As Boolean, ByVal ivbvicCmdsDataSet As DataSet)
        FromBundleThread = iFromBundleThread
        DLLThreadName = iDLLThreadName
        ' Enables the parameter logging step in the core run; nothing in this class turns it off
        ' again.
        DebugLogParamsOn = True
        ProcessCmds(CmdGroup, ivbvicCmdsDataSet)
        FromBundleThread = False


    End Sub

    ''' <summary>
    ''' Runs a group and, when ParentType names a type ending in .MAINCLASS, replaces the owner's
    ''' three tables with the returned rows. The owner then sees the recorded results and
    ''' CmdProcessed flags.
    ''' </summary>
    Public Sub ProcessCmds(ByVal CmdGroup As String, ByVal ivbvicCmdsDataSet As DataSet, ByVal ParentType As String)
        On Error Resume Next
        Dim ResponseDS As DataSet = ProcessCmds(CmdGroup, ivbvicCmdsDataSet)
        Dim i As Object

        ' ToUpper together with Option Compare Text makes this match in any case; any other parent
        ' type leaves the owner's tables untouched.
        If ParentType.ToUpper Like "*.MAINCLASS" Then
            ' Rows already accepted are only marked Deleted and stay in place, so the index walk
            ' does not skip any. AcceptChanges below drops them after the new rows are imported.
            For i = 0 To MainClassObj.vbvicCmdTable.Rows.Count - 1
                MainClassObj.vbvicCmdTable.Rows(i).Delete()
            Next
            For i = 0 To MainClassObj.vbParamsTable.Rows.Count - 1
                MainClassObj.vbParamsTable.Rows(i).Delete()
            Next
            For i = 0 To MainClassObj.vbvicCmdJumpTable.Rows.Count - 1
                MainClassObj.vbvicCmdJumpTable.Rows(i).Delete()
            Next

            For i = 0 To ResponseDS.Tables(0).Rows.Count - 1
                MainClassObj.vbvicCmdTable.ImportRow(ResponseDS.Tables(0).Rows(i))
            Next
            For i = 0 To ResponseDS.Tables(1).Rows.Count - 1
                MainClassObj.vbParamsTable.ImportRow(ResponseDS.Tables(1).Rows(i))
            Next
            For i = 0 To ResponseDS.Tables(2).Rows.Count - 1
                MainClassObj.vbvicCmdJumpTable.ImportRow(ResponseDS.Tables(2).Rows(i))
            Next
            ' After this, only the imported rows remain, all Unchanged.
            MainClassObj.vbvicCmdTable.AcceptChanges()
            MainClassObj.vbParamsTable.AcceptChanges()
            MainClassObj.vbvicCmdJumpTable.AcceptChanges()


        End If

    End Sub

    ''' <summary>
    ''' Entry point of the STA thread: it loads DLLFile and creates the DLLMethod type, passing the
    ''' owner and this object to the constructor. The new object is not stored here, so the wait
    ''' loop in ProcessCmds ends only when DLLObject is assigned through the reference passed in. A
    ''' load error is passed over, and the wait loop then times out.
    ''' </summary>
    Public Sub DLLThread()
        On Error Resume Next
        Activator.CreateInstance(Reflection.Assembly.LoadFrom(My.Application.Info.DirectoryPath & "\" & DLLFile).GetType(DLLMethod), MainClassObj, Me)
    End Sub
    ''' <summary>
    ''' Works on private copies of the three tables and walks the group's unprocessed commands in
    ''' cOrder. For each it gets or creates the target object, dispatches, records the result and
    ''' follows at most one jump. It returns a DataSet rebuilt from the copies.
    ''' </summary>
    Public Function ProcessCmds(ByVal CmdGroup As String, ByVal ivbvicCmdsDataSet As DataSet) As DataSet
        Dim LocalCopyOfCmdTable As New DataTable, CmdIdentTable As New DataTable, vbParamsTable As New DataTable
        Dim LocalCopyOfCmdJumpTable As New DataTable
        Dim vbvicCmdDR() As DataRow, vbvicCmdDRV As DataRowView
        Dim vbParamsDR() As DataRow
        Dim vbvicCmdJumpDR() As DataRow, vbvicCmdJumpDRV As DataRowView
        Dim Result As String
        Dim CmdError As Boolean = False
        Dim CmdNotResponed As Boolean = False
        Dim ReRun As Boolean = False
        Dim RerunCmd As Boolean
        Dim ParamDR As DataRow
        Dim vbvicCmdJumpView As DataView = Nothing
        Dim vbParamsView As DataView = Nothing
        Dim CmdDR() As DataRow
        Dim NewDR As DataRow
        Dim InstanceTableLock As Object
        Dim Sleeps As Int16
        Dim NewDLLInstance As Boolean = False
        Dim DLLType As Type
        Dim DLLAssembly As Reflection.Assembly
        Dim LocalCmdsView As DataView = Nothing

        On Error Resume Next
        Result = ""
        ' When neither parent nor grandparent supplies a table, nothing is cached and CmdDR stays
        ' Nothing below.
        DLLInstanceTable = MainClassObj.ParentObj.GetDedicatedThreadTable
        If IsNothing(DLLInstanceTable) Then
            DLLInstanceTable = MainClassObj.ParentObj.ParentObj.GetDedicatedThreadTable
        End If

        ' Clone copies the schema only, and ImportRow then copies each row with its values and row
        ' state, so this run never edits the caller's DataSet.
        LocalCopyOfCmdTable = ivbvicCmdsDataSet.Tables(0).Clone
        vbParamsTable = ivbvicCmdsDataSet.Tables(1).Clone
        LocalCopyOfCmdJumpTable = ivbvicCmdsDataSet.Tables(2).Clone

        For i = 0 To ivbvicCmdsDataSet.Tables(0).Rows.Count - 1
            LocalCopyOfCmdTable.ImportRow(ivbvicCmdsDataSet.Tables(0).Rows(i))
        Next
        For i = 0 To ivbvicCmdsDataSet.Tables(1).Rows.Count - 1
            vbParamsTable.ImportRow(ivbvicCmdsDataSet.Tables(1).Rows(i))
        Next
        For i = 0 To ivbvicCmdsDataSet.Tables(2).Rows.Count - 1
            LocalCopyOfCmdJumpTable.ImportRow(ivbvicCmdsDataSet.Tables(2).Rows(i))
        Next

        CmdError = False
        ' A second copy drives the loop. Flags set through the view land on this copy;
        ' LocalCopyOfCmdTable, the copy that is returned, is updated separately at the recording
        ' step.
        CmdIdentTable = ivbvicCmdsDataSet.Tables(0).Clone
        For i = 0 To LocalCopyOfCmdTable.Rows.Count - 1
            CmdIdentTable.ImportRow(LocalCopyOfCmdTable.Rows(i))
        Next
        ' Selects this group's rows not yet marked processed, in ascending cOrder; CmdGroup is
        ' placed between single quotes in the filter text.
        LocalCmdsView = New DataView(CmdIdentTable, "CmdGroup = '" & CmdGroup & "' and not CmdProcessed = true", "cOrder ASC", DataViewRowState.CurrentRows)

        ' With nothing to run, the caller's own DataSet object is returned, and neither
        ' repackaging nor ReturnHTMLResponse happens.
        If LocalCmdsView.Count = 0 Then
            ProcessCmds = ivbvicCmdsDataSet
            Exit Function
        End If
        DLLObject = Nothing

        For Each vbvicCmdDRV In LocalCmdsView

            ' Once the owner has produced its final response, outside a bundle-thread run, the
            ' current row is flagged on the loop copy and the rest of the group is abandoned.
            If MainClassObj.FinalResponsCmdCreated And Not FromBundleThread Then
                vbvicCmdDRV.BeginEdit()
                vbvicCmdDRV.Item("CmdResultMsg") = "FinalResponse Already Processed"
                vbvicCmdDRV.Item("CmdProcessed") = True
                vbvicCmdDRV.EndEdit()
                Exit For
            End If

            vbvicCmdDRV.BeginEdit()
            vbvicCmdDRV.Item("CmdProcessed") = True
            vbvicCmdDRV.EndEdit()

            ' The group banner is logged only when the group differs from the owner's last one.
            ' CMDStartTime is reset so the elapsed time logged later covers only this command.
            If MainClassObj.PrevCMDGrp <> CmdGroup Then
                MainClassObj.LogItMsg(3, "Running Commands for Menu Grp:" & CmdGroup)
            End If
            MainClassObj.PrevCMDGrp = CmdGroup
            MainClassObj.CMDStartTime = Now

            ' Parameter rows for this command, in pOrder. Identifier is inserted unquoted, so it
            ' must be numeric for the filter to parse.
            vbParamsDR = vbParamsTable.Select("Identifier = " & CStr(vbvicCmdDRV.Item("Identifier")), "pOrder ASC")
            ' This stays as the result for any target the dispatch below does not handle.
            Result = "Not Run"
            DLLTarget = Nothing
            DLLTarget = vbvicCmdDRV.Item("Target").ToUpper

            DLLFile = ""
            DLLMethod = ""
            ' Maps each known target to an assembly file and type name, and folds each alias group
            ' into the canonical DLLTarget the dispatch expects. Unlisted targets, such as
            ' ERRORMESSAGE, leave DLLFile empty, so nothing is loaded. Some mapped targets, e.g.
            ' IOPORTS and POS, have no dispatch case, so their object is created and cached but
            ' receives no command.
            Select Case DLLTarget
                Case "IMAGING"
                    DLLFile = "EldeZa.dll"
                    DLLMethod = "EldeZa.Imaging"
                Case "FILES"
                    DLLFile = "TalteVio.dll"
                    DLLMethod = "TalteVio.Documents"
                Case "IOPORTS"
                    DLLFile = "PRIDANIA_ioPorts.dll"
                    DLLMethod = "PRIDANIA_ioPorts.ioPorts"
                Case "BRANENOR", "CC_MAGTEKIPAD"
                    DLLFile = "BraneNor.dll"
                    DLLMethod = "BraneNor.BraneNor"
                Case "PRIDANIA_MAGTEKIMAGE", "MAGTEKIMAGE"
                    DLLTarget = "MAGTEKIMAGE"
                    DLLFile = "PRIDANIA_MagTekImage.dll"
                    DLLMethod = "PRIDANIA_MagTekImage.MagTekImage"
                Case "OBMELIA_ETS", "CC_ETS", "ETS"
                    DLLTarget = "CC_ETS"
                    DLLFile = "OBMELIA_ETS.dll"
                    DLLMethod = "OBMELIA_ETS.OBMELIA_ETS"
                Case "OBMELIA_VERIFONE", "CC_VERIFONE", "VERIFONE"
                    DLLTarget = "CC_VERIFONE"
                    DLLFile = "OBMELIA_Verifone.dll"
                    DLLMethod = "OBMELIA_Verifone.OBMELIA_Verifone"
                Case "OBMELIA_CARDCONNECT", "PRIDANIA_CARDCONNECT", "CARDCONNECT"
                    DLLTarget = "CC_CARDCONNECT"
                    DLLFile = "OBMELIA_CARDCONNECT.dll"
                    DLLMethod = "OBMELIA_CardConnect.OBMELIA_CardConnect"
                Case "M2SYS"
                    DLLFile = "PRIDANIA_M2sys.dll"
                    DLLMethod = "PRIDANIA_M2sys.M2Sys"
                Case "PRIDANIA_PHIDGET", "PHIDGET"
                    ' A CMDBUNDLE command loads the Bundler type from the same file instead. Such
                    ' an object is never cached, and the dispatch sends the command to the owner
                    ' rather than to it.
                    If vbvicCmdDRV.Item("Cmd").ToUpper = "CMDBUNDLE" Then
                        DLLFile = "JalnoDex.dll"
                        DLLMethod = "JalnoDex.Bundler"
                    Else
                        DLLFile = "JalnoDex.dll"
                        DLLMethod = "JalnoDex.Phidget"
                    End If
                Case "POS"
                    DLLFile = "PRIDANIA_POS.dll"
                    DLLMethod = "PRIDANIA_POS.POService"
                Case "SAPROFILE"
                    DLLFile = "PRIDANIA_Profiles.dll"
                    DLLMethod = "PRIDANIA_Profiles.SAProfile"
                Case "PRIDANIA_TCPUDP", "TCPUDP"
                    If vbvicCmdDRV.Item("Cmd").ToUpper = "CMDBUNDLE" Then
                        DLLFile = "PRIDANIA_TCPUDP.dll"
                        DLLMethod = "PRIDANIA_TCPUDP.Bundler"
                    Else
                        DLLFile = "PRIDANIA_TCPUDP.dll"
                        DLLMethod = "PRIDANIA_TCPUDP.UDPClntSrvr"
                    End If
                Case "TOPAZ"
                    DLLFile = "NorneTo.dll"
                    DLLMethod = "NorneTo.SigNetPlus"

                Case "CERTIFICATES"
                    DLLFile = "PRIDANIA_Certificates.dll"
                    DLLMethod = "PRIDANIA_Certificates.Certificates"
            End Select


            ' Builds the cache key. With KeepThreadAlive or a thread name, ObjectName is the raw
            ' Target plus '_' and the thread name, with DLLThreadName preferred over the owner's
            ' ThreadName; otherwise it is the Target alone. E.g. Target 'Files' with DLLThreadName
            ' 'T1' looks up 'Files_T1', ObjectType 'DLL' and the mapped type name.
            NewDLLInstance = False
            If IsNothing(DLLInstanceTable) Then
                CmdDR = Nothing
            ElseIf MainClassObj.KeepThreadAlive Or (DLLThreadName <> "" And Not IsNothing(DLLThreadName)) Then
                If DLLThreadName = "" Then
                    CmdDR = DLLInstanceTable.Select("ObjectName = '" & vbvicCmdDRV.Item("Target") & "_" & MainClassObj.ThreadName & "' and ObjectType = 'DLL'" & " and ObjectMethod = '" & DLLMethod & "'")
                Else
                    CmdDR = DLLInstanceTable.Select("ObjectName = '" & vbvicCmdDRV.Item("Target") & "_" & DLLThreadName & "' and ObjectType = 'DLL'" & " and ObjectMethod = '" & DLLMethod & "'")
                End If
            Else
                CmdDR = DLLInstanceTable.Select("ObjectName = '" & vbvicCmdDRV.Item("Target") & "' and ObjectType = 'DLL'" & " and ObjectMethod = '" & DLLMethod & "'")
            End If
            ' The lookup above runs even for targets with no DLL, but its result is used only
            ' inside this block.
            If DLLFile <> "" Then

                ' NewDLLInstance set here means no cached row was found, so a new instance is
                ' created.
                If IsNothing(CmdDR) Then
                    NewDLLInstance = True
                ElseIf CmdDR.Length = 0 Then
                    NewDLLInstance = True
                End If
                If NewDLLInstance Then
                    ' These two targets are created on a new STA thread. The loop polls DLLObject
                    ' every 100 ms and tests the counter before sleeping, so it gives up after 51
                    ' sleeps (about 5.1 s) with an error Result; otherwise Result is preset to
                    ' 'OK'.
                    If DLLTarget = "M2SYS" Or DLLTarget = "TOPAZ" Then
                        If NewDLLInstance Then
                            ReTryCount = 0
                            STA = New Thread(AddressOf DLLThread)
                            STA.SetApartmentState(ApartmentState.STA)
                            STA.Start()
                            Result = "OK"
                            Sleeps = 0
                            Do While IsNothing(DLLObject)
                                If Sleeps > 50 Then
                                    Result = "Error - Thread Unable to Instantiate."
                                    Exit Do
                                End If
                                Thread.Sleep(100)
                                Sleeps += 1
                            Loop
                        End If
                    Else
                        ' All other targets are created on the calling thread, with the owner as
                        ' the only constructor argument. A missing file or type is passed over and
                        ' leaves DLLObject Nothing.
                        DLLAssembly = Reflection.Assembly.LoadFrom(My.Application.Info.DirectoryPath & "\" & DLLFile)
                        DLLType = DLLAssembly.GetType(DLLMethod)
                        DLLObject = Activator.CreateInstance(DLLType, MainClassObj)
                    End If
                    ' Only real objects are cached, and none created for NEWTHREAD_* or CMDBUNDLE
                    ' commands. CmdDR is Nothing only when the instance table is, and this test
                    ' excludes that case before Length is read.
                    If Not IsNothing(DLLObject) And Not IsNothing(DLLInstanceTable) And Not vbvicCmdDRV.Item("Cmd").ToUpper Like "NEWTHREAD_*" And Not vbvicCmdDRV.Item("Cmd").ToUpper Like "CMDBUNDLE" Then
                        If CmdDR.Length = 0 Then
                            ' Walks up ParentObj to a type name ending in .HTTP, then locks that
                            ' object's DLLInstanceTable, or the object itself if it has none.
                            ' Dispose locks the same table, so adds and removals under one such
                            ' ancestor do not interleave.
                            InstanceTableLock = MainClassObj.ParentObj
                            Do Until InstanceTableLock.GetType.ToString Like "*.HTTP" Or IsNothing(InstanceTableLock)
                                InstanceTableLock = InstanceTableLock.ParentObj
                            Loop
                            If Not IsNothing(InstanceTableLock) AndAlso Not IsNothing(InstanceTableLock.DLLInstanceTable) Then
                                InstanceTableLock = InstanceTableLock.DLLInstanceTable
                            End If
                            SyncLock InstanceTableLock
                                ' ObjectName follows the lookup rules above, so the next command
                                ' for this target and thread finds this row.
                                NewDR = DLLInstanceTable.NewRow
                                If MainClassObj.KeepThreadAlive Or (DLLThreadName <> "" And Not IsNothing(DLLThreadName)) Then
                                    If DLLThreadName = "" Then
                                        NewDR.Item("ObjectName") = vbvicCmdDRV.Item("Target") & "_" & MainClassObj.ThreadName
                                    Else
                                        NewDR.Item("ObjectName") = vbvicCmdDRV.Item("Target") & "_" & DLLThreadName
                                    End If
                                Else
                                    NewDR.Item("ObjectName") = vbvicCmdDRV.Item("Target")
                                End If

                                NewDR.Item("ObjectType") = "DLL"
                                NewDR.Item("ObjectMethod") = DLLMethod
                                NewDR.Item("ObjectHandle") = DLLObject

                                ' Dispose aborts ThreadHandle only when it is a Thread; when no
                                ' STA thread exists, the owner is stored here instead.
                                If IsNothing(STA) = True Then
                                    NewDR.Item("ThreadHandle") = MainClassObj
                                Else
                                    NewDR.Item("ThreadHandle") = STA
                                End If


                                ' Tags the row with this object's GetHashCode. When this object is
                                ' disposed, only rows carrying that tag are removed, unless the UI
                                ' form is closing.
                                NewDR.Item("ObjectOwnerHash") = GetHashCode()
                                ' Unlike the naming rule, this test uses the owner's ThreadName
                                ' rather than KeepThreadAlive. E.g. KeepThreadAlive True with both
                                ' thread names empty gives ObjectName 'Target_' and KeepDLLAlive
                                ' False.
                                If (DLLThreadName <> "" And Not IsNothing(DLLThreadName)) Or (MainClassObj.ThreadName <> "" And Not IsNothing(MainClassObj.ThreadName)) Then
                                    NewDR.Item("KeepDLLAlive") = True
                                Else
                                    NewDR.Item("KeepDLLAlive") = False
                                End If

                                ' The row is accepted at once so it is Unchanged, which lets
                                ' Dispose delete it while enumerating.
                                DLLInstanceTable.Rows.Add(NewDR)
                                DLLInstanceTable.AcceptChanges()
                            End SyncLock

                        End If
                    End If

                Else
                    If DLLFile <> "" Then
                        ' Reuses the first cached row's object; no load happens.
                        DLLObject = CmdDR(0)("ObjectHandle")
                    End If
                End If
            End If

            ' Dispatches on the canonical target. Every handled branch but one sets CmdError,
            ' which enables result recording below. Call shapes differ: a few objects take the
            ' command, Identifier and the whole parameter table, while most take the command and
            ' its sorted rows.
            Select Case DLLTarget

                ' No object is used here. Each parameter row with this Identifier is logged, and
                ' POPUP also shows a blocking message box. Result keeps the last matching row's
                ' text in table order, with each CRLF replaced; e.g. 'a' CRLF 'b' becomes 'a<br
                ' /><br />b'.
                Case "ERRORMESSAGE"
                    CmdError = True
                    Select Case vbvicCmdDRV.Item("Cmd").ToUpper
                        Case "POPUP"
                            For Each ParamDR In vbParamsTable.Rows
                                If ParamDR.Item("Identifier") = vbvicCmdDRV.Item("Identifier") Then
                                    MainClassObj.LogItMsg(1, ParamDR.Item("VARChar"))
                                    MsgBox(ParamDR.Item("VARChar"), , "Appserver Message")
                                    Result = Replace(ParamDR.Item("VARChar"), vbCrLf, "<br /><br />", , , CompareMethod.Text)
                                End If
                            Next
                        Case "LOGONLY"
                            For Each ParamDR In vbParamsTable.Rows
                                If ParamDR.Item("Identifier") = vbvicCmdDRV.Item("Identifier") Then
                                    MainClassObj.LogItMsg(1, ParamDR.Item("VARChar"))
                                    Result = Replace(ParamDR.Item("VARChar"), vbCrLf, "<br /><br />", , , CompareMethod.Text)
                                End If
                            Next
                    End Select

                Case "CC_CARDCONNECT"
                    CmdError = True
                    Result = DLLObject.ProcessCmd(vbvicCmdDRV.Item("Cmd"), vbvicCmdDRV.Item("Identifier"), vbParamsTable)


                ' EXPORT and IMPORT take the Identifier and the full parameter table; other file
                ' commands take only this command's rows.
                Case "FILES"
                    CmdError = True
                    If vbvicCmdDRV.Item("Cmd").ToUpper = "EXPORT" Or vbvicCmdDRV.Item("Cmd").ToUpper = "IMPORT" Then
                        Result = DLLObject.ProcessCmd(vbvicCmdDRV.Item("Cmd"), vbvicCmdDRV.Item("Identifier"), vbParamsTable)
                    Else
                        Result = DLLObject.ProcessCmd(vbvicCmdDRV.Item("Cmd"), vbParamsDR)
                    End If

                Case "SAPROFILE"
                    CmdError = True
                    ' Receives a freshly packaged snapshot of the local copies, so it sees the
                    ' results recorded earlier in this run.
                    Result = DLLObject.ProcessCmds(CmdGroup, vbvicCmdDRV.Item("Identifier"), PackageDataset(LocalCopyOfCmdTable, vbParamsTable, LocalCopyOfCmdJumpTable, ivbvicCmdsDataSet))

                Case "IMAGING", "BRANENOR", "CC_MAGTEKIPAD", "M2SYS", "CERTIFICATES"
                    CmdError = True
                    Result = DLLObject.ProcessCmd(vbvicCmdDRV.Item("Cmd"), vbParamsDR)

                ' This branch does not set CmdError, so the result is recorded and checked for
                ' jumps only if an earlier command in this call set it.
                Case "PRIDANIA_PHIDGET", "PHIDGET"
                    If vbvicCmdDRV.Item("Cmd").ToUpper = "CMDBUNDLE" Then
                        Result = MainClassObj.ProcessCmd(vbvicCmdDRV.Item("Cmd"), vbParamsDR)
                    Else
                        Result = DLLObject.ProcessCmd(vbvicCmdDRV.Item("Cmd"), vbParamsDR)
                    End If


                Case "PRIDANIA_TCPUDP", "TCPUDP"
                    CmdError = True
                    If vbvicCmdDRV.Item("Cmd").ToUpper = "CMDBUNDLE" Then
                        Result = MainClassObj.ProcessCmd(vbvicCmdDRV.Item("Cmd"), vbParamsDR)
                    Else
                        Result = DLLObject.ProcessCmd(vbvicCmdDRV.Item("Cmd"), vbParamsDR)
                    End If

                Case "TOPAZ"
                    CmdError = True
                    ' STARTTHREAD sends nothing. Result is 'OK' for a newly created instance, the
                    ' timeout message if creation failed, or 'Not Run' for a cached instance.
                    If vbvicCmdDRV.Item("Cmd").ToUpper = "STARTTHREAD" Then

                    Else
                        Result = DLLObject.ProcessCmd(vbvicCmdDRV.Item("Cmd"), vbParamsDR)
                    End If
            End Select


            ' CmdError is cleared only once, before the loop, so once any command sets it, every
            ' later command in the call is recorded too.
            If CmdError Then
                Err.Clear()
                ' Err is cleared first so that only a failure of this Select counts. Error 5 stops
                ' the whole group; any other error skips to the next command.
                vbvicCmdDR = LocalCopyOfCmdTable.Select("Identifier = " & CStr(vbvicCmdDRV.Item("Identifier")))
                If Err.Number <> 0 Then
                    vbvicCmdDR = Nothing
                    DLLObject = Nothing
                    NewDLLInstance = False
                    If Err.Number = 5 Then
                        Err.Clear()
                        Exit For
                    Else
                        Err.Clear()
                        Continue For
                    End If
                End If
                ' Marks the returned copy's row and accepts it, so later repackaging carries it as
                ' Unchanged.
                If vbvicCmdDR.Length > 0 Then
                    vbvicCmdDR(0).BeginEdit()
                    vbvicCmdDR(0).Item("CmdResultMsg") = Result
                    vbvicCmdDR(0).Item("CmdProcessed") = True
                    vbvicCmdDR(0).EndEdit()
                    vbvicCmdDR(0).AcceptChanges()
                End If
                ' CmdNotResponed latches: after one recorded result other than 'OK' or '0',
                ' DefaultJSONResponse is no longer set. E.g. results 'OK', 'Fail', 'OK' set it
                ' after the first command only.
                If Not (Result = "OK" Or Result = "0") Then
                    CmdNotResponed = True
                End If

                If Not CmdNotResponed And (Result = "OK" Or Result = "0") Then
                    MainClassObj.DefaultJSONResponse = "true"
                End If
                ReRun = False
                MainClassObj.LogItMsg(3, "Menu Grp:" & vbvicCmdDRV.Item("CmdGroup") & "; Target:" & vbvicCmdDRV.Item("Target") & "; Command:" & vbvicCmdDRV.Item("Cmd") & "; Command Elapsed Time: " & Now.Subtract(MainClassObj.CMDStartTime).ToString & "; Result:" & Result)

                ' Logs this command's parameters in pOrder, masking every value for SAPROFILE and
                ' any value containing PASSWORD in any case.
                If DebugLogParamsOn Then
                    vbParamsView = New DataView(vbParamsTable, "Identifier = " & CStr(vbvicCmdDRV.Item("Identifier")), "pOrder", DataViewRowState.CurrentRows)

                    For Each ParamDRV As Object In vbParamsView
                        If DLLTarget = "SAPROFILE" Then
                            MainClassObj.LogItMsg(3, "^^^^^ Parm#" & ParamDRV("pOrder") & " = " & "Potential Sensitive Info:*************")
                        ElseIf Not IsDBNull(ParamDRV("VarChar")) Then
                            If ParamDRV("VarChar").ToUpper Like "*PASSWORD*" Then
                                MainClassObj.LogItMsg(3, "^^^^^ Parm#" & ParamDRV("pOrder") & " = " & "Password:*************")
                            Else
                                MainClassObj.LogItMsg(3, "^^^^^ Parm#" & ParamDRV("pOrder") & " = " & ParamDRV("VarChar"))
                            End If
                        Else
                            MainClassObj.LogItMsg(3, "^^^^^ Parm#" & ParamDRV("pOrder") & " = " & ParamDRV("VarChar"))
                        End If
                    Next
                    vbParamsView.Dispose()
                End If
                vbvicCmdJumpView = New DataView(LocalCopyOfCmdJumpTable, "Identifier = " & CStr(vbvicCmdDRV.Item("Identifier")), "jOrder ASC", DataViewRowState.CurrentRows)

                For Each vbvicCmdJumpDRV In vbvicCmdJumpView
                    vbvicCmdJumpDR = Nothing
                    ' Each rule re-selects rows with the same operator and Identifier whose
                    ' condition holds against Result, inserted as a quoted literal. JumpCondition
                    ' is the left operand, so '<' with condition '5' and Result '7' tests '5' <
                    ' '7' and fires. The comparisons are on strings, so '10' < '9' is true.
                    Select Case vbvicCmdJumpDRV.Item("JumpCondOperator").ToUpper
                        Case "LIKE"
                            vbvicCmdJumpDR = LocalCopyOfCmdJumpTable.Select("JumpCondOperator = '" & vbvicCmdJumpDRV.Item("JumpCondOperator") & "' and Identifier = " & CStr(vbvicCmdDRV.Item("Identifier")) & " and '" & Result & "' like JumpCondition")
                        Case "NOT LIKE"
                            vbvicCmdJumpDR = LocalCopyOfCmdJumpTable.Select("JumpCondOperator = '" & vbvicCmdJumpDRV.Item("JumpCondOperator") & "' and Identifier = " & CStr(vbvicCmdDRV.Item("Identifier")) & " and not '" & Result & "' like JumpCondition")
                        Case "="
                            vbvicCmdJumpDR = LocalCopyOfCmdJumpTable.Select("JumpCondOperator = '" & vbvicCmdJumpDRV.Item("JumpCondOperator") & "' and Identifier = " & CStr(vbvicCmdDRV.Item("Identifier")) & " and JumpCondition = '" & Result & "'")
                        Case ">="
                            vbvicCmdJumpDR = LocalCopyOfCmdJumpTable.Select("JumpCondOperator = '" & vbvicCmdJumpDRV.Item("JumpCondOperator") & "' and Identifier = " & CStr(vbvicCmdDRV.Item("Identifier")) & " and JumpCondition >= '" & Result & "'")
                        Case "<="
                            vbvicCmdJumpDR = LocalCopyOfCmdJumpTable.Select("JumpCondOperator = '" & vbvicCmdJumpDRV.Item("JumpCondOperator") & "' and Identifier = " & CStr(vbvicCmdDRV.Item("Identifier")) & " and JumpCondition <= '" & Result & "'")
                        Case "<>"
                            vbvicCmdJumpDR = LocalCopyOfCmdJumpTable.Select("JumpCondOperator = '" & vbvicCmdJumpDRV.Item("JumpCondOperator") & "' and Identifier = " & CStr(vbvicCmdDRV.Item("Identifier")) & " and JumpCondition <> '" & Result & "'")
                        Case "<"
                            vbvicCmdJumpDR = LocalCopyOfCmdJumpTable.Select("JumpCondOperator = '" & vbvicCmdJumpDRV.Item("JumpCondOperator") & "' and Identifier = " & CStr(vbvicCmdDRV.Item("Identifier")) & " and JumpCondition < '" & Result & "'")
                        Case ">"
                            vbvicCmdJumpDR = LocalCopyOfCmdJumpTable.Select("JumpCondOperator = '" & vbvicCmdJumpDRV.Item("JumpCondOperator") & "' and Identifier = " & CStr(vbvicCmdDRV.Item("Identifier")) & " and JumpCondition > '" & Result & "'")

                    End Select
                    If Not IsNothing(vbvicCmdJumpDR) Then
                        ' Only the first firing rule per command jumps. It uses the first row the
                        ' Select returns, in table order, which may not be the rule being examined
                        ' when several rules share an operator.
                        If vbvicCmdJumpDR.Length > 0 And Not ReRun Then
                            ReRun = True

                            MainClassObj.LogItMsg(3, "*** Menu Jump to:" & vbvicCmdJumpDR(0).Item("JumpToCmdGroup") & " Cmd:" & vbvicCmdDRV.Item("Cmd") & ", Command Result: '" & Result & "' " & vbvicCmdJumpDRV.Item("JumpCondOperator") & " '" & vbvicCmdJumpDR(0).Item("JumpCondition") & "'")
                            ' Runs the target group on a packaged snapshot and then replaces the
                            ' local copies with what it returns, so its recorded results reach
                            ' this run's output. The loop then continues with the rest of the
                            ' current group.
                            ivbvicCmdsDataSet = PackageDataset(LocalCopyOfCmdTable, vbParamsTable, LocalCopyOfCmdJumpTable, ivbvicCmdsDataSet)
                            ivbvicCmdsDataSet = ProcessCmds(vbvicCmdJumpDR(0).Item("JumpToCmdGroup"), ivbvicCmdsDataSet)


                            ' Delete then import; AcceptChanges below drops the deleted rows and
                            ' leaves only the returned ones.
                            For i = 0 To LocalCopyOfCmdTable.Rows.Count - 1
                                LocalCopyOfCmdTable.Rows(i).Delete()
                            Next
                            For i = 0 To vbParamsTable.Rows.Count - 1
                                vbParamsTable.Rows(i).Delete()
                            Next
                            For i = 0 To LocalCopyOfCmdJumpTable.Rows.Count - 1
                                LocalCopyOfCmdJumpTable.Rows(i).Delete()
                            Next

                            For i = 0 To ivbvicCmdsDataSet.Tables(0).Rows.Count - 1
                                LocalCopyOfCmdTable.ImportRow(ivbvicCmdsDataSet.Tables(0).Rows(i))
                            Next
                            For i = 0 To ivbvicCmdsDataSet.Tables(1).Rows.Count - 1
                                vbParamsTable.ImportRow(ivbvicCmdsDataSet.Tables(1).Rows(i))
                            Next
                            For i = 0 To ivbvicCmdsDataSet.Tables(2).Rows.Count - 1
                                LocalCopyOfCmdJumpTable.ImportRow(ivbvicCmdsDataSet.Tables(2).Rows(i))
                            Next

                            LocalCopyOfCmdTable.AcceptChanges()
                            vbParamsTable.AcceptChanges()
                            LocalCopyOfCmdJumpTable.AcceptChanges()

                        End If
                    End If
                Next
            End If
            ' Cleared after each command, so the next command uses only a cached or newly loaded
            ' object.
            DLLObject = Nothing
            NewDLLInstance = False
        Next
        If RerunCmd Then
            RerunCmd = False

            ivbvicCmdsDataSet = PackageDataset(LocalCopyOfCmdTable, vbParamsTable, LocalCopyOfCmdJumpTable, ivbvicCmdsDataSet)
            ivbvicCmdsDataSet = ProcessCmds(CmdGroup, ivbvicCmdsDataSet)

            For i = 0 To LocalCopyOfCmdTable.Rows.Count - 1
                LocalCopyOfCmdTable.Rows(i).Delete()
            Next
            For i = 0 To vbParamsTable.Rows.Count - 1
                vbParamsTable.Rows(i).Delete()
            Next
            For i = 0 To LocalCopyOfCmdJumpTable.Rows.Count - 1
                LocalCopyOfCmdJumpTable.Rows(i).Delete()
            Next

            For i = 0 To ivbvicCmdsDataSet.Tables(0).Rows.Count - 1
                LocalCopyOfCmdTable.ImportRow(ivbvicCmdsDataSet.Tables(0).Rows(i))
            Next
            For i = 0 To ivbvicCmdsDataSet.Tables(1).Rows.Count - 1
                vbParamsTable.ImportRow(ivbvicCmdsDataSet.Tables(1).Rows(i))
            Next
            For i = 0 To ivbvicCmdsDataSet.Tables(2).Rows.Count - 1
                LocalCopyOfCmdJumpTable.ImportRow(ivbvicCmdsDataSet.Tables(2).Rows(i))
            Next

            LocalCopyOfCmdTable.AcceptChanges()
            vbParamsTable.AcceptChanges()
            LocalCopyOfCmdJumpTable.AcceptChanges()
        End If

        ' A bundle-thread run returns the input or the last jump's result; its caller discards the
        ' value anyway.
        If Not FromBundleThread Then
            ivbvicCmdsDataSet = PackageDataset(LocalCopyOfCmdTable, vbParamsTable, LocalCopyOfCmdJumpTable, ivbvicCmdsDataSet)
        End If

        If Not IsNothing(LocalCmdsView) Then LocalCmdsView.Dispose()
        If Not IsNothing(vbvicCmdJumpView) Then vbvicCmdJumpView.Dispose()

        ' Once a final response exists, the owner builds its HTML reply from this group's recorded
        ' rows.
        If MainClassObj.FinalResponsCmdCreated Then
            MainClassObj.ReturnHTMLResponse(CmdGroup, LocalCopyOfCmdTable)
        End If


        ProcessCmds = ivbvicCmdsDataSet


    End Function
    ''' <summary>
    ''' Builds a DataSet with the template's schema, copies the three tables' rows into Tables 0, 1
    ''' and 2, and accepts them. On any exception it logs code 0-0054 and returns what was built so
    ''' far, which may be the empty DataSet created first.
    ''' </summary>
    Public Function PackageDataset(ByVal LocalCopyOfCmdTable As DataTable, ByVal LocalCopyOfParamsTable As DataTable, ByVal LocalCopyOfCmdJumpTable As DataTable, ByVal ivbvicCmdsDataSet As DataSet) As DataSet
        Dim tempDataset As New DataSet
        Try
            tempDataset = ivbvicCmdsDataSet.Clone
            For i = 0 To LocalCopyOfCmdTable.Rows.Count - 1
                tempDataset.Tables(0).ImportRow(LocalCopyOfCmdTable.Rows(i))
            Next
            For i = 0 To LocalCopyOfParamsTable.Rows.Count - 1
                tempDataset.Tables(1).ImportRow(LocalCopyOfParamsTable.Rows(i))
            Next
            For i = 0 To LocalCopyOfCmdJumpTable.Rows.Count - 1
                tempDataset.Tables(2).ImportRow(LocalCopyOfCmdJumpTable.Rows(i))
            Next
            tempDataset.AcceptChanges()
            PackageDataset = tempDataset
        Catch ex As Exception
            MainClassObj.LogItMsg(1, "0-0054", ex)
            GoTo CleanExit
        End Try
CleanExit:
        Return tempDataset
    End Function

#Region "IDisposable Support"
    ' To detect redundant calls
    Private disposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Errors in any step are passed over, so one failing object does not stop the others from
        ' being removed.
        On Error Resume Next
        Dim DR As DataRow
        Dim DLLObj As Object, ThreadHandle As Object
        Dim KillThisDLL As Boolean

        Dim DLLHTTP As Object

        If Not Me.disposedValue Then
            If disposing Then

                ' Locks the same table ProcessCmds locks when adding rows: the parent's if the
                ' parent's type name ends in .HTTP, otherwise the grandparent's.
                If MainClassObj.ParentObj.GetType.ToString Like "*.HTTP" Then
                    DLLHTTP = MainClassObj.ParentObj.DLLInstanceTable
                Else
                    DLLHTTP = MainClassObj.ParentObj.parentobj.DLLInstanceTable
                End If

                SyncLock DLLHTTP
                    For Each DR In DLLInstanceTable.Rows
                        ' Considers only DLL rows: those tagged with this object's hash, or all of
                        ' them while the UI form is closing.
                        If (MainClassObj.UIThread.FormClosingB Or (DR.Item("ObjectOwnerHash") = GetHashCode)) And DR.Item("ObjectType") = "DLL" Then
                            KillThisDLL = False
                            ' The DBNull check must come first: Not on DBNull raises, that line is
                            ' then skipped, and KillThisDLL stays True.
                            If IsDBNull(DR("KeepDLLAlive")) Then
                                KillThisDLL = True
                            End If
                            If Not DR("KeepDLLAlive") Then
                                KillThisDLL = True
                            End If

                            If KillAllDLL Then
                                KillThisDLL = True
                            End If


                            ' A closing form removes rows even when KeepDLLAlive is set. E.g.
                            ' KeepDLLAlive True, KillAllDLL False and no close keep the row and
                            ' its object for reuse.
                            If KillThisDLL Or MainClassObj.UIThread.FormClosingB Then
                                DLLObj = DR.Item("ObjectHandle")
                                ThreadHandle = DR.Item("ThreadHandle")
                                DLLObj.dispose()

                                ' Only rows holding a Thread get it aborted; rows holding the
                                ' owner only have their object disposed.
                                If Not IsNothing(ThreadHandle) And Not IsDBNull(ThreadHandle) And ThreadHandle.GetType.ToString = "System.Threading.Thread" Then
                                    ThreadHandle.abort()
                                End If
                                MainClassObj.LogItMsg(3, "XXXX Dispose of DLL " & DLLObj.GetType.ToString & " (" & DLLObj.GetHashCode & ")")
                                ' Rows were accepted when added, so Delete only marks them and the
                                ' enumeration goes on; AcceptChanges below removes them.
                                DR.Delete()
                            End If
                        End If
                    Next
                    KillAllDLL = False
                    DLLInstanceTable.AcceptChanges()
                End SyncLock
            End If

        End If
        ' Set even when disposing is False, so any later call does nothing.
        Me.disposedValue = True
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
