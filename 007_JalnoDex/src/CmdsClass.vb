' Runs a named group of scripted commands held in a three-table DataSet (commands, parameters,
' jump conditions), sending each command by its Target either to a plug-in class loaded by
' reflection from the program folder or to inline handling. Plug-in instances are cached in a
' shared instance table keyed by target and thread name, so later commands reuse them, and Dispose
' removes the rows this instance owns. ProcessCmds works on private copies of the three tables and
' writes each command's result message back. When a result meets a jump condition it repackages
' the copies with PackageDataset, recurses into the jump's group and reloads the copies from what
' comes back. The wrapper overloads either set the bundle-thread flag and thread name first, or
' copy the returned tables into the parent's own tables.
Imports System.Windows.Forms
Imports System.Linq
Imports System.Security.Cryptography
Imports System.Data
Imports VB = Microsoft.VisualBasic
Imports System.Data.DataView
''' <summary>
''' One instance serves one parent object, and its fields carry state between calls. DLLFile,
''' DLLMethod and DLLObject are read by DLLThread on another thread, so they must be set before that
''' call is queued.
''' </summary>
Public Class CmdsClass : Implements IDisposable

    ''' <summary>
    ''' Late-bound parent. Everything in this class reaches it through members resolved at run time
    ''' (ParentObj, the three command tables, UIThread, LogItMsg, ThreadName and others), so a
    ''' parent lacking one of them only fails when that line runs.
    ''' </summary>
    Friend MainClassObj As Object
    ''' <summary>
    ''' Shared cache of plug-in instances, one row per instance, with columns ObjectName,
    ''' ObjectType, ObjectMethod, ObjectHandle, ThreadHandle, ObjectOwnerHash and KeepDLLAlive. It
    ''' is fetched again from the parent chain at the start of each ProcessCmds call.
    ''' </summary>
    Friend DLLInstanceTable As DataTable
    ''' <summary>
    ''' True only while the bundle-thread overload is running. It stops the final-response cut-off
    ''' and stops the result from being repackaged at the end of ProcessCmds.
    ''' </summary>
    Private FromBundleThread As Boolean
    Private DllMappingTable As New Dictionary(Of String, String)
    ''' <summary>
    ''' When this is Nothing, new cache rows store MainClassObj as their ThreadHandle instead, and
    ''' Dispose's type check then keeps it from being aborted.
    ''' </summary>
    Private STA As System.Threading.Thread
    ''' <summary>
    ''' The upper-cased target of the command being run, with aliases folded to one name. The second
    ''' Select Case matches on this value, not on the raw Target column.
    ''' </summary>
    Public DLLTarget As String
    ''' <summary>
    ''' The plug-in for the current command. It is cleared before each command, so the wait loop for
    ''' window-thread targets only stops once a fresh instance has been set.
    ''' </summary>
    Public DLLObject As Object = Nothing
    Private DLLFile As String = ""
    Private DLLMethod As String = ""
    Private DLLThreadName As String = ""
    ''' <summary>
    ''' Counts the 100 ms polls while waiting for a window-thread plug-in to appear.
    ''' </summary>
    Private ReTryCount As Int16 = 0

    ''' <summary>
    ''' Only stores the parent. The instance table is looked up later, on each ProcessCmds call.
    ''' </summary>
    Sub New(ByVal iParentObj As Object)

        MainClassObj = iParentObj

    End Sub
    ''' <summary>
    ''' The thread name given here becomes part of the cache key, so each named thread gets its own
    ''' plug-in instances. The flag is cleared again afterwards, but the thread name stays set for
    ''' later calls on this instance.
    ''' </summary>
    Public Sub ProcessCmds(ByVal iDLLThreadName As String, ByVal CmdGroup As String, ByVal iFromBundleThread As Boolean, ByVal ivbvicCmdsDataSet As DataSet)

        FromBundleThread = iFromBundleThread
        DLLThreadName = iDLLThreadName
        ' Turns on the parameter logging after each command. Nothing here turns it off again.
        DebugLogParamsOn = True
        ProcessCmds(CmdGroup, ivbvicCmdsDataSet)
        FromBundleThread = False

    End Sub

    ''' <summary>
    ''' The results are copied back into the main class tables only when ParentType ends in
    ''' ".MAINCLASS", compared without case, and something ran (an untouched dataset comes back as
    ''' it was given, and may hold those very tables).
    ''' </summary>
    Public Sub ProcessCmds(ByVal CmdGroup As String, ByVal ivbvicCmdsDataSet As DataSet, ByVal ParentType As String)

        ' With Resume Next, a failure while copying rows skips that statement and carries on, so
        ' the parent tables can end up only partly refreshed.
        On Error Resume Next

        Dim llvbvicCmdsDataSet As DataSet
        Dim i As Object

        ' The returned dataset is the very object passed in when the group had no unprocessed
        ' commands, or when it ran on a bundle thread without a jump. The reference test below
        ' relies on that.
        llvbvicCmdsDataSet = ProcessCmds(CmdGroup, ivbvicCmdsDataSet)

        ' Example: a ParentType of "Server.MainClass" upper-cases to "SERVER.MAINCLASS", which
        ' matches "*.MAINCLASS".
        If ParentType.ToUpper Like "*.MAINCLASS" And Not llvbvicCmdsDataSet Is ivbvicCmdsDataSet Then

            ' Delete marks each row, and the AcceptChanges calls after the imports then drop the
            ' marked rows and commit the imported ones.
            For i = 0 To MainClassObj.vbvicCmdTable.Rows.Count - 1
                MainClassObj.vbvicCmdTable.Rows(i).Delete()
            Next i

            For i = 0 To MainClassObj.vbParamsTable.Rows.Count - 1
                MainClassObj.vbParamsTable.Rows(i).Delete()
            Next i

            For i = 0 To MainClassObj.vbvicCmdJumpTable.Rows.Count - 1
                MainClassObj.vbvicCmdJumpTable.Rows(i).Delete()
            Next i

            ' Tables are matched by position: 0 holds commands, 1 holds parameters and 2 holds
            ' jump conditions, the same order ProcessCmds and PackageDataset use.
            For i = 0 To llvbvicCmdsDataSet.Tables(0).Rows.Count - 1
                MainClassObj.vbvicCmdTable.ImportRow(llvbvicCmdsDataSet.Tables(0).Rows(i))
            Next i

            For i = 0 To llvbvicCmdsDataSet.Tables(1).Rows.Count - 1
                MainClassObj.vbParamsTable.ImportRow(llvbvicCmdsDataSet.Tables(1).Rows(i))
            Next i

            For i = 0 To llvbvicCmdsDataSet.Tables(2).Rows.Count - 1
                MainClassObj.vbvicCmdJumpTable.ImportRow(llvbvicCmdsDataSet.Tables(2).Rows(i))
            Next i

            ' After this, the imported rows are Unchanged and the deleted rows are gone, so the
            ' parent tables hold exactly the returned rows.
            MainClassObj.vbvicCmdTable.AcceptChanges()
            MainClassObj.vbParamsTable.AcceptChanges()
            MainClassObj.vbvicCmdJumpTable.AcceptChanges()

        End If

    End Sub

    ''' <summary>
    ''' Run on the window's thread for the form plug-ins (M2SYS, TOPAZ): the form's constructor sets
    ''' DLLObject and runs the form's loop.
    ''' </summary>
    Public Sub DLLThread()
        ' Passes both MainClassObj and this CmdsClass to the constructor. Holding this instance is
        ' how the constructed form can set DLLObject while the polling loop in ProcessCmds waits.
        Activator.CreateInstance(System.Reflection.Assembly.LoadFrom(My.Application.Info.DirectoryPath & "\" & DLLFile).GetType(DLLMethod), MainClassObj, Me)
    End Sub

    ''' <summary>
    ''' Loads an assembly a plug-in asks for (args.Name) from the program folder.
    ''' </summary>
    Public Function CurrentDomain_AssemblyResolve(sender As Object, args As ResolveEventArgs) As System.Reflection.Assembly
        ' Takes the text before the first comma of the requested full name and looks for that name
        ' plus ".dll". For example, a request for "Foo, Version=…, Culture=…" looks for "Foo.dll"
        ' next to the program.
        Dim AssemblyFile As String = My.Application.Info.DirectoryPath & "\" & args.Name.Split(","c)(0) & ".dll"
        If IO.File.Exists(AssemblyFile) Then Return System.Reflection.Assembly.LoadFrom(AssemblyFile)
        ' Returning Nothing lets the runtime go on and fail the load in its usual way.
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs every command in CmdGroup that is not yet processed, in cOrder, and returns the dataset
    ''' holding the updated copies. Jumps and plug-ins can call back into this function recursively
    ''' with a freshly packaged dataset.
    ''' </summary>
    Public Function ProcessCmds(ByVal CmdGroup As String, ByVal ivbvicCmdsDataSet As DataSet) As DataSet

        Dim LocalCopyOfCmdTable As New DataTable
        Dim LocalCopyOfParamsTable As New DataTable
        Dim LocalCopyOfCmdJumpTable As New DataTable
        Dim CmdIdentTable As New DataTable
        Dim ParamsRow() As DataRow
        Dim CmdJmpRow() As DataRow
        Dim CmdRowView As DataRowView
        Dim ParamsRowView As DataRowView
        Dim JumpCondRowView As DataRowView
        Dim llRowFound As Boolean
        Dim llError As Boolean
        Dim llNewDLLInstance As Boolean

        Dim CmdResults As String

        Dim CmdResultsParm As DataRow
        Dim CmdView As DataView = Nothing
        Dim ParamsView As DataView = Nothing
        Dim CmdRow As DataRow()
        Dim nRow As DataRow()
        Dim parent As Object
        Dim llDLLType As Type
        Dim llAssembly As System.Reflection.Assembly
        Dim JumpCondView As DataView = Nothing

        ' Any failing statement below, for example a call on a DLLObject that is Nothing, is
        ' skipped and the next statement runs. The only place Err is checked is after the result
        ' lookup further down.
        On Error Resume Next

        'Create and copy Datasets

        CmdResults = ""

        ' The table comes from the parent if it has one, otherwise from the grandparent. If both
        ' give Nothing, no plug-in is looked up or loaded in this call.
        DLLInstanceTable = MainClassObj.ParentObj.GetDedicatedThreadTable
        If IsNothing(DLLInstanceTable) Then
            DLLInstanceTable = MainClassObj.ParentObj.ParentObj.GetDedicatedThreadTable
        End If

        ' Clone copies only the schema. The rows are imported next, so the edits made below touch
        ' these copies and not the caller's tables.
        LocalCopyOfCmdTable = ivbvicCmdsDataSet.Tables(0).Clone
        LocalCopyOfParamsTable = ivbvicCmdsDataSet.Tables(1).Clone
        LocalCopyOfCmdJumpTable = ivbvicCmdsDataSet.Tables(2).Clone

        For i = 0 To ivbvicCmdsDataSet.Tables(0).Rows.Count - 1

            LocalCopyOfCmdTable.ImportRow(ivbvicCmdsDataSet.Tables(0).Rows(i))

        Next i

        For i = 0 To ivbvicCmdsDataSet.Tables(1).Rows.Count - 1

            LocalCopyOfParamsTable.ImportRow(ivbvicCmdsDataSet.Tables(1).Rows(i))

        Next i

        For i = 0 To ivbvicCmdsDataSet.Tables(2).Rows.Count - 1

            LocalCopyOfCmdJumpTable.ImportRow(ivbvicCmdsDataSet.Tables(2).Rows(i))

        Next i

        llError = False

        ' A separate copy drives the loop through CmdView. Marking a row processed here changes
        ' only this copy; the copy that gets returned is marked at the result step, and only for
        ' handled targets.
        CmdIdentTable = ivbvicCmdsDataSet.Tables(0).Clone

        For i = 0 To LocalCopyOfCmdTable.Rows.Count - 1

            CmdIdentTable.ImportRow(LocalCopyOfCmdTable.Rows(i))

        Next i

        'Assign CmdView (a View)

        CmdView = New DataView(CmdIdentTable, "CmdGroup = '" & Replace(CmdGroup, "'", "''") & "'" & " and not CmdProcessed = true", "cOrder ASC", DataViewRowState.CurrentRows)

        ' An empty group returns the caller's own dataset object. The MainClass overload relies on
        ' that identity to skip copying back.
        If CmdView.Count = 0 Then
            Return ivbvicCmdsDataSet
        End If

        ' Cleared so the wait loop for window-thread plug-ins cannot mistake an instance left over
        ' from an earlier call for a new one.
        DLLObject = Nothing


        For Each CmdRowView In CmdView

            ' Once a final response has been built, the first command reached is stamped as
            ' already processed and the whole loop stops, so the later commands in the group never
            ' run.
            If MainClassObj.FinalResponsCmdCreated And Not FromBundleThread Then

                'If there is a call to "ReturnHTMLResponse" in a menu, that call will process 
                'the final response dataset and clear all entries.  Thus, if there is some reason
                'for processing the current queue of commands again, the no additional commands should
                'be run!  If not done here, then later, when response message is being built
                'we will call the ReturnHTMLResponse repetitiously.  

                CmdRowView.BeginEdit()
                CmdRowView("CmdResultMsg") = "FinalResponse Already Processed"
                CmdRowView("CmdProcessed") = True
                CmdRowView.EndEdit()

                Exit For

            End If

            ' Marks the row before running it in CmdIdentTable, which CmdView reads.
            CmdRowView.BeginEdit()
            CmdRowView("CmdProcessed") = True
            CmdRowView.EndEdit()

            ' The group is logged only when it differs from the last one run, and CMDStartTime
            ' feeds the elapsed time logged after the command.
            If Not MainClassObj.PrevCMDGrp = CmdGroup Then
                MainClassObj.LogItMsg(3, "Running Commands for Menu Grp:" & CmdGroup)
            End If
            MainClassObj.PrevCMDGrp = CmdGroup
            MainClassObj.CMDStartTime = Now

            llRowFound = False
            llNewDLLInstance = False
            ' Get all of the paramaters that need to be passed to the command
            ' Get Params (there COULD be more than one!)

            ParamsRow = LocalCopyOfParamsTable.Select("Identifier = " & CmdRowView("Identifier"), "pOrder ASC")

            ' This default stays as the result when a handled branch does not set CmdResults, or
            ' when the statement that would set it fails.
            CmdResults = "Not Run"

            DLLTarget = Nothing
            ' Targets match case-insensitively. Aliases are folded to one name, for example "ETS"
            ' and "OBMELIA_ETS" become "CC_ETS", so the dispatch below needs only the canonical
            ' name. A target with no case leaves DLLFile empty, so nothing is loaded.
            DLLTarget = CmdRowView("Target").ToUpper()
            ' Both names are cleared for each command. A target not listed below leaves DLLFile
            ' empty, so the cache block skips it entirely.
            DLLFile = ""
            DLLMethod = ""
            'Get the name of the DLL that needs to be run in order to process the target of this command

            Select Case DLLTarget

                Case "IMAGING"

                    DLLFile = "EldeZa.dll"
                    DLLMethod = "EldeZa.Imaging"

                Case "FILES"

                    DLLFile = "TalteVio.dll"
                    DLLMethod = "TalteVio.Documents"

                Case "IOPORTS"

                    DLLFile = "VIC_ioPorts.dll"
                    DLLMethod = "VIC_ioPorts.ioPorts"

                ' Neither spelling is folded into the other here, so the second Select Case has to
                ' list both names.
                Case "BRANENOR", "CC_MAGTEKIPAD"

                    DLLFile = "BraneNor.dll"
                    DLLMethod = "BraneNor.BraneNor"

                Case "VIC_MAGTEKIMAGE", "MAGTEKIMAGE"

                    DLLTarget = "MAGTEKIMAGE"
                    DLLFile = "VIC_MagTekImage.dll"
                    DLLMethod = "VIC_MagTekImage.MagTekImage"

                Case "OBMELIA_ETS", "CC_ETS", "ETS"

                    DLLTarget = "CC_ETS"
                    DLLFile = "OBMELIA_ETS.dll"
                    DLLMethod = "OBMELIA_ETS.OBMELIA_ETS"

                Case "OBMELIA_VERIFONE", "CC_VERIFONE", "VERIFONE"

                    DLLTarget = "CC_VERIFONE"
                    DLLFile = "OBMELIA_Verifone.dll"
                    DLLMethod = "OBMELIA_Verifone.OBMELIA_Verifone"

                Case "OBMELIA_CARDCONNECT", "VIC_CARDCONNECT", "CC_CARDCONNECT", "CARDCONNECT"

                    DLLTarget = "CC_CARDCONNECT"
                    DLLFile = "OBMELIA_CARDCONNECT.dll"
                    DLLMethod = "OBMELIA_CardConnect.OBMELIA_CardConnect"

                Case "M2SYS"

                    DLLFile = "VIC_M2sys.dll"
                    DLLMethod = "VIC_M2sys.M2Sys"

                Case "VIC_PHIDGET", "PHIDGET"

                    'Class execution name (DLLFile & DLLMethod) Change if the command (cmd) is BUNDLE to run in JalnoDex.dll, otherise usea the Phidget.dll (JalnoDex Namespace):
                    If CmdRowView("Cmd").ToUpper = "CMDBUNDLE" Then

                        ' Both branches load the same file; the command only decides which class
                        ' inside it is created.
                        DLLFile = "JalnoDex.dll"
                        DLLMethod = "JalnoDex.Bundler"
                    Else

                        DLLFile = "JalnoDex.dll"
                        DLLMethod = "JalnoDex.Phidget"

                    End If


                Case "POS"

                    DLLFile = "VIC_POS.dll"
                    DLLMethod = "VIC_POS.POService"

                Case "SAPROFILE"

                    DLLFile = "VIC_Profiles.dll"
                    DLLMethod = "VIC_Profiles.SAProfile"

                Case "VIC_TCPUDP", "TCPUDP"

                    'Class execution name changes if the command (cmd) is BUNDLE to run in VIC_UDP_TCP.dll, otherise usea the UDP_TCP.dll:
                    If CmdRowView("Cmd").ToUpper = "CMDBUNDLE" Then

                        DLLFile = "VIC_TCPUDP.dll"
                        DLLMethod = "VIC_TCPUDP.Bundler"

                    Else

                        DLLFile = "VIC_TCPUDP.dll"
                        DLLMethod = "VIC_TCPUDP.UDPClntSrvr"

                    End If

                Case "TOPAZ"

                    DLLFile = "NorneTo.dll"
                    DLLMethod = "NorneTo.SigNetPlus"

                Case "CERTIFICATES"

                    DLLFile = "VIC_Certificates.dll"
                    DLLMethod = "VIC_Certificates.Certificates"

            End Select

            ' Only the branches of the second Select Case set this flag. Commands whose target is
            ' not handled there skip the result, logging and jump steps.
            llRowFound = False

            ' With no instance table, nothing is loaded or reused, and DLLObject stays Nothing for
            ' this command.
            If IsNothing(DLLInstanceTable) Then
                llNewDLLInstance = False
            Else
                ' Cache key: "Target_ThreadName" when threads are kept alive or a thread name was
                ' given (kept alive without a name: only this instance's own), else Target alone,
                ' shared by all callers. Example: Target "Phidget",
                ' DLLThreadName "T1" gives "Phidget_T1". The raw Target is used, so alias
                ' spellings are cached separately.
                If MainClassObj.KeepThreadAlive Or (DLLThreadName <> "" And Not IsNothing(DLLThreadName)) Then

                    If DLLThreadName = "" Then
                        ' When the parent has no ThreadName, the owner hash is added as well. For
                        ' example, Target "Pos" with an empty ThreadName searches for ObjectName
                        ' "Pos_" owned by this instance's hash code, so such rows are never
                        ' shared.
                        nRow = (DLLInstanceTable.Select("ObjectName = '" & CmdRowView("Target") & "_" & MainClassObj.ThreadName & "'" & " and ObjectType = 'DLL'" & " and ObjectMethod = '" & DLLMethod & "'" & If(MainClassObj.ThreadName = "", " and ObjectOwnerHash = '" & GetHashCode() & "'", "")))
                    Else
                        nRow = (DLLInstanceTable.Select("ObjectName = '" & CmdRowView("Target") & "_" & DLLThreadName & "'" & " and ObjectType = 'DLL'" & " and ObjectMethod = '" & DLLMethod & "'"))
                    End If

                Else
                    ' Without a kept-alive thread or a thread name, one row per raw Target and
                    ' class is shared by every caller using this table.
                    nRow = (DLLInstanceTable.Select("ObjectName = '" & CmdRowView("Target") & "'" & " and ObjectType = 'DLL'" & " and ObjectMethod = '" & DLLMethod & "'"))
                End If


                ' A missing match, or a Select that failed and left nRow as Nothing, both lead to
                ' creating a new instance.
                If Not DLLFile = "" Then
                    If IsNothing(nRow) Then
                        llNewDLLInstance = True
                    ElseIf nRow.Length = 0 Then
                        llNewDLLInstance = True
                    End If

                    If llNewDLLInstance Then
                        ' These targets run on the window's thread (under Mono, forms with loops
                        ' on several threads share one X connection and stall). The loop then polls
                        ' DLLObject every 100 ms and gives up with an error after 51 tries, about
                        ' 5.1 seconds.
                        If DLLTarget = "M2SYS" Or DLLTarget = "TOPAZ" Then
                            If llNewDLLInstance Then
                                ' "OK" is the result if the form appears in time; the timeout
                                ' below replaces it with an error text.
                                ReTryCount = 0
                                MainClassObj.UIThread.BeginInvoke(New MethodInvoker(AddressOf DLLThread))
                                CmdResults = "OK"
                                ReTryCount = 0


                                ' Polls every 100 ms. With the check at more than 50, the loop
                                ' gives up on the 51st poll.
                                Do While IsNothing(DLLObject)
                                    If ReTryCount > 50 Then
                                        CmdResults = "Error - Thread Unable to Instantiate."
                                        Exit Do
                                    End If
                                    System.Threading.Thread.Sleep(100)
                                    ReTryCount += 1
                                Loop

                            End If
                        Else

                            ' The assembly is loaded from the program folder and the class is
                            ' created with MainClassObj as its only constructor argument. If any
                            ' step fails, DLLObject stays Nothing and the statements that use it
                            ' are skipped.
                            llAssembly = System.Reflection.Assembly.LoadFrom(My.Application.Info.DirectoryPath & "\" & DLLFile)
                            llDLLType = llAssembly.GetType(DLLMethod)
                            DLLObject = Activator.CreateInstance(llDLLType, MainClassObj)
                        End If

                        ' Instances made for NEWTHREAD_* commands or CMDBUNDLE are not cached, so
                        ' each such command gets a fresh instance. Like "CMDBUNDLE" has no
                        ' wildcard, so it is an exact match.
                        If Not IsNothing(DLLObject) And Not IsNothing(DLLInstanceTable) And Not CmdRowView("Cmd").ToUpper Like "NEWTHREAD_*" And Not CmdRowView("Cmd").ToUpper Like "CMDBUNDLE" Then
                            If nRow.Length = 0 Then

                                ' Walks up ParentObj until it reaches an object whose type name
                                ' ends in ".HTTP". That ancestor's DLLInstanceTable is the lock
                                ' object, so every CmdsClass under the same ancestor adds rows one
                                ' at a time, matching the lock taken in Dispose.
                                parent = MainClassObj.ParentObj

                                While Not (parent.GetType.ToString Like "*.HTTP" Or IsNothing(parent))

                                    parent = parent.ParentObj

                                End While

                                If Not IsNothing(parent) Then

                                    parent = parent.DLLInstanceTable

                                End If
                                Dim LockObjectKeepAlive As Object = parent
                                SyncLock LockObjectKeepAlive

                                    Dim drNewMethodRow As DataRow
                                    drNewMethodRow = DLLInstanceTable.NewRow

                                    ' Builds the same ObjectName as the lookup above, so later
                                    ' commands find this row.
                                    If MainClassObj.KeepThreadAlive Or (DLLThreadName <> "" And Not IsNothing(DLLThreadName)) Then
                                        If DLLThreadName = "" Then
                                            drNewMethodRow("ObjectName") = CmdRowView("Target") & "_" & MainClassObj.ThreadName
                                        Else
                                            drNewMethodRow("ObjectName") = CmdRowView("Target") & "_" & DLLThreadName
                                        End If
                                    Else
                                        drNewMethodRow("ObjectName") = CmdRowView("Target")
                                    End If
                                    drNewMethodRow("ObjectType") = "DLL"
                                    drNewMethodRow("ObjectMethod") = DLLMethod
                                    drNewMethodRow("ObjectHandle") = DLLObject

                                    If IsNothing(STA) Then
                                        drNewMethodRow("ThreadHandle") = MainClassObj
                                    Else
                                        drNewMethodRow("ThreadHandle") = STA
                                    End If

                                    ' Dispose uses this hash to find and remove the rows this
                                    ' instance created.
                                    drNewMethodRow("ObjectOwnerHash") = GetHashCode()
                                    ' Any thread name, from the call or from the parent, marks the
                                    ' instance to survive a normal Dispose of its owner.
                                    If (DLLThreadName <> "" And Not IsNothing(DLLThreadName)) Or (MainClassObj.ThreadName <> "" And Not IsNothing(MainClassObj.ThreadName)) Then
                                        drNewMethodRow("KeepDLLAlive") = True
                                    Else
                                        drNewMethodRow("KeepDLLAlive") = False
                                    End If
                                    DLLInstanceTable.Rows.Add(drNewMethodRow)
                                    ' Commits the new row as Unchanged, which lets Dispose later
                                    ' call Delete on it in the middle of a For Each.
                                    DLLInstanceTable.AcceptChanges()
                                End SyncLock

                            End If

                        End If
                    Else
                        If Not DLLFile = "" Then
                            ' Reuses the first cached match. The cached instance keeps whatever
                            ' state it built up during earlier commands.
                            DLLObject = nRow(0)("ObjectHandle")

                        End If
                    End If

                End If
            End If

            ' The second dispatch runs the command on the chosen instance. Any target not listed
            ' here is only instantiated or looked up, and its result is not recorded.
            Select Case DLLTarget

                ' No plug-in is involved here: the command's parameter rows supply the message
                ' text.
                Case "ERRORMESSAGE"

                    llDLLType = Nothing
                    llAssembly = Nothing
                    DLLObject = Nothing
                    llRowFound = True

                    Select Case CmdRowView("Cmd").ToUpper

                        ' Each matching parameter row is logged and shown in a blocking message
                        ' box. CmdResults ends as the last row's text, with line breaks turned
                        ' into HTML breaks: "A" & vbNewLine & "B" becomes "A<br /><br />B".
                        Case "POPUP"

                            For Each CmdResultsParm In LocalCopyOfParamsTable.Rows

                                If CmdResultsParm("Identifier") = CmdRowView("Identifier") Then
                                    MainClassObj.LogItMsg(1, CmdResultsParm("VARChar"))
                                    MsgBox(CmdResultsParm("VARChar"), , "Appserver Message")
                                    CmdResults = Replace(CmdResultsParm("VARChar"), vbNewLine, "<br /><br />")
                                End If

                            Next


                        Case "LOGONLY"

                            For Each CmdResultsParm In LocalCopyOfParamsTable.Rows

                                If CmdResultsParm("Identifier") = CmdRowView("Identifier") Then
                                    MainClassObj.LogItMsg(1, CmdResultsParm("VARChar"))
                                    CmdResults = Replace(CmdResultsParm("VARChar"), vbNewLine, "<br /><br />")
                                End If

                            Next

                    End Select

                Case "CC_CARDCONNECT"

                    llDLLType = Nothing
                    llAssembly = Nothing

                    llRowFound = True

                    ' This plug-in receives the command's Identifier together with the whole
                    ' parameter table and picks out its own rows.
                    CmdResults = DLLObject.ProcessCmd(CmdRowView("Cmd"), CmdRowView("Identifier"), LocalCopyOfParamsTable)

                Case "ROUTINE"  ' A data-arrived routine: it runs on the AppServer, which answers in its row.

                    llRowFound = True
                    MainClassObj.Routine = CmdRowView("Cmd")
                    MainClassObj.SpawnAppServ()
                    ' Reads the result message from the first row with Target 'Routine' in
                    ' MainClassObj's own command table, after SpawnAppServ has returned.
                    CmdResults = MainClassObj.vbvicCmdsDataSet.Tables(0).Select("Target = 'Routine'")(0)("CmdResultMsg")

                Case "FINALRESPONSE"    ' The answer's JSON, from the command's parameter.

                    llRowFound = True
                    ' Takes the first parameter in pOrder. If there are no parameters, the
                    ' assignment fails and the result stays "Not Run".
                    CmdResults = ParamsRow(0)("VarChar")

                Case "FILES"

                    llRowFound = True
                    ' EXPORT and IMPORT receive the whole parameter table plus the Identifier.
                    ' Every other command gets only its own parameter rows.
                    If CmdRowView("Cmd").ToUpper = "EXPORT" Or CmdRowView("Cmd").ToUpper = "IMPORT" Then
                        CmdResults = DLLObject.ProcessCmd(CmdRowView("Cmd"), CmdRowView("Identifier"), LocalCopyOfParamsTable)
                    Else
                        CmdResults = DLLObject.ProcessCmd(CmdRowView("Cmd"), ParamsRow)
                    End If

                Case "SAPROFILE"

                    llRowFound = True
                    ' The profile plug-in gets a packaged snapshot of the current copies, so it
                    ' sees results written by earlier commands in this call.
                    CmdResults = DLLObject.ProcessCmds(CmdGroup, CmdRowView("Identifier"), PackageDataset(LocalCopyOfCmdTable, LocalCopyOfParamsTable, LocalCopyOfCmdJumpTable, ivbvicCmdsDataSet))

                Case "IMAGING", "BRANENOR", "CC_MAGTEKIPAD", "M2SYS", "CERTIFICATES", "TOPAZ"

                    llRowFound = True
                    ' STARTTHREAD only creates or looks up the instance. Its result stays as set
                    ' earlier: "OK" or the timeout error for window-thread targets, and "Not Run"
                    ' otherwise.
                    If Not CmdRowView("Cmd").ToUpper = "STARTTHREAD" Then
                        CmdResults = DLLObject.ProcessCmd(CmdRowView("Cmd"), ParamsRow)
                    End If

                Case "VIC_PHIDGET", "PHIDGET"   ' Generally used to run Bundle on Phidget.

                    If CmdRowView("Cmd").ToUpper = "CMDBUNDLE" Then     'Then, only the specialized object PhidgetInterface.Phidget can process the PHIDGET DLL request.

                        ' Replaces the local reference with a packaged snapshot. That dataset is
                        ' returned if no later step replaces it again.
                        ivbvicCmdsDataSet = PackageDataset(LocalCopyOfCmdTable, LocalCopyOfParamsTable, LocalCopyOfCmdJumpTable, ivbvicCmdsDataSet)

                        ' The first two parameters, in pOrder, are passed as the bundle's two
                        ' string arguments. The instance is then disposed, which is possible
                        ' because CMDBUNDLE instances are never cached.
                        DLLObject.ProcessCmds(ParamsRow(0)("VarChar"), ParamsRow(1)("VarChar"), ivbvicCmdsDataSet)
                        DLLObject.Dispose()
                        CmdResults = "Spawned on New Thread for processing Phidget Bundle"

                    Else

                        CmdResults = DLLObject.ProcessCmd(CmdRowView("Cmd"), ParamsRow)

                    End If

                Case "VIC_TCPUDP", "TCPUDP"

                    llDLLType = Nothing
                    llAssembly = Nothing
                    llRowFound = True
                    ' CMDBUNDLE goes to MainClassObj rather than the loaded driver.
                    If CmdRowView("Cmd").ToUpper = "CMDBUNDLE" Then

                        CmdResults = MainClassObj.ProcessCmd(CmdRowView("Cmd"), ParamsRow)

                    Else

                        CmdResults = DLLObject.ProcessCmd(CmdRowView("Cmd"), ParamsRow)

                    End If

            End Select

            If llRowFound Then


                ' Err is cleared here, so the check below only reacts to a failure of the next
                ' Select and not to errors raised by the plug-in call above.
                Err.Clear()

                CmdRow = LocalCopyOfCmdTable.Select("Identifier = " & CmdRowView("Identifier"))

                If Err.Number <> 0 Then
                    CmdRow = Nothing
                    DLLObject = Nothing
                    llNewDLLInstance = False

                    ' Error 5 is VB's "invalid procedure call or argument". It ends the whole
                    ' group; any other error skips only the rest of this command.
                    If Err.Number = 5 Then  'This is a major error with the DLL... assume it crashed.. The RUN command should rerun it.
                        Err.Clear()
                        Exit For
                    End If

                    Err.Clear()

                    Continue For
                End If

                'This record should be returned by the DLL...

                If CmdRow.Length > 0 Then
                    ' Writes the result into the copy that is returned and commits it, so a
                    ' repackaged dataset carries CmdProcessed = True for this row.
                    CmdRow(0).BeginEdit()
                    CmdRow(0)("CmdResultMsg") = CmdResults
                    CmdRow(0)("CmdProcessed") = True
                    CmdRow(0).EndEdit()
                    CmdRow(0).AcceptChanges()
                End If

                ' Only "OK" or "0" count as success. Once llError is set it stays set for the rest
                ' of the group.
                If Not (CmdResults = "OK" Or CmdResults = "0") Then
                    llError = True
                End If

                ' DefaultJSONResponse is set to "true" only while every command handled so far has
                ' succeeded.
                If Not llError And (CmdResults = "OK" Or CmdResults = "0") Then
                    MainClassObj.DefaultJSONResponse = "true"
                End If

                ' Lets at most one jump fire per command, even if several condition rows match.
                Dim llOnce As Boolean = False

                MainClassObj.LogItMsg(3, "Menu Grp:" & CmdRowView("CmdGroup") & "; Target:" & CmdRowView("Target") & "; Command:" & CmdRowView("Cmd") & "; " _
                                        & "Command Elapsed Time: " & Now.Subtract(MainClassObj.CMDStartTime).ToString & "; " _
                                        & "Result:" & CmdResults)

                ' Every parameter of a profile command is masked. Other parameters are masked only
                ' when their text contains "password" in any case; DBNull values are logged as
                ' they are.
                If DebugLogParamsOn Then

                    ParamsView = New DataView(LocalCopyOfParamsTable, "Identifier = " & CmdRowView("Identifier"), "pOrder", DataViewRowState.CurrentRows)

                    For Each ParamsRowView In ParamsView

                        If DLLTarget = "SAPROFILE" Then
                            MainClassObj.LogItMsg(3, ("^^^^^ " & "Parm#" & ParamsRowView("pOrder") & " = " & "Potential Sensitive Info:*************"))
                        ElseIf Not IsDBNull(ParamsRowView("VarChar")) Then
                            If ParamsRowView("VarChar").ToUpper Like "*PASSWORD*" Then
                                MainClassObj.LogItMsg(3, ("^^^^^ " & "Parm#" & ParamsRowView("pOrder") & " = " & "Password:*************"))
                            Else
                                MainClassObj.LogItMsg(3, ("^^^^^ " & "Parm#" & ParamsRowView("pOrder") & " = " & ParamsRowView("VarChar")))
                            End If
                        Else
                            MainClassObj.LogItMsg(3, ("^^^^^ " & "Parm#" & ParamsRowView("pOrder") & " = " & ParamsRowView("VarChar")))
                        End If

                    Next
                    ParamsView.Dispose()
                    ParamsView = Nothing

                End If

                CmdJmpRow = Nothing

                ' Now check to see if there is an op code in the command table.  

                'The result will determine if a different command should be called.
                'This JMP Op Code property, if there, is in the CmdRowView.

                'Now we have the command (row) being run now, we can check for a JMP
                'Code.  All must be run to accomadate situations where there might
                'be more than one condition to check.  If the calling rule
                'is met (LIKE, =, >, <, < >, >), the  jump command should be
                'run.  The changes necessary to run the Command need to be
                'placed into the Commands and Param table.  The called command
                'could also have a jmp Code/Rule/Condition.  This will cascade
                'until all of the subsequent jump commands are run.

                'If the jump command has a response that should trigger even
                'further processing the jump code/rule/condition should be
                'detailed in the called command.  This is a reursive process.

                ' It is anticipated that this jump-to another command will occur
                ' more than once (but back to back is not anticipated.)
                ' Thus, once executed, the dataset will be repacked and a
                ' recursive call will be made to execute the command specified in the
                ' jump.

                'Get the Jump Command, jump Rule, and Jump CMD, if there is one:

                JumpCondRowView = Nothing
                CmdJmpRow = Nothing

                ' Condition rows are visited in jOrder. The Selects below filter by operator and
                ' Identifier, so the row that fires may be any row with the same operator, not
                ' only the one being visited.
                JumpCondView = New DataView(LocalCopyOfCmdJumpTable, "Identifier = " & CmdRowView("Identifier"), "jOrder ASC", DataViewRowState.CurrentRows)

                For Each JumpCondRowView In JumpCondView


                    CmdJmpRow = Nothing

                    Select Case JumpCondRowView("JumpCondOperator").ToUpper

                        Case "LIKE"

                            ' This is DataTable expression LIKE, with the stored JumpCondition as
                            ' the pattern. For example, the result "Error - Thread Unable to
                            ' Instantiate." matches the pattern "Error*".
                            CmdJmpRow = LocalCopyOfCmdJumpTable.Select("JumpCondOperator = '" & JumpCondRowView("JumpCondOperator") & "' and Identifier = " & CmdRowView("Identifier") & " and '" & Replace(CmdResults, "'", "''") & "' like JumpCondition")


                        Case "NOT LIKE"

                            CmdJmpRow = LocalCopyOfCmdJumpTable.Select("JumpCondOperator = '" & JumpCondRowView("JumpCondOperator") & "' and Identifier = " & CmdRowView("Identifier") & " and not '" & Replace(CmdResults, "'", "''") & "' like JumpCondition")


                        Case "="

                            ' These comparisons are between strings, with JumpCondition on the
                            ' left. For ">=", the condition "5" against the result "10" matches,
                            ' because the character "5" sorts after "1".
                            CmdJmpRow = LocalCopyOfCmdJumpTable.Select("JumpCondOperator = '" & JumpCondRowView("JumpCondOperator") & "' and Identifier = " & CmdRowView("Identifier") & " and JumpCondition = '" & Replace(CmdResults, "'", "''") & "'")

                        Case ">="

                            CmdJmpRow = LocalCopyOfCmdJumpTable.Select("JumpCondOperator = '" & JumpCondRowView("JumpCondOperator") & "' and Identifier = " & CmdRowView("Identifier") & " and JumpCondition >= '" & Replace(CmdResults, "'", "''") & "'")

                        Case "<="

                            CmdJmpRow = LocalCopyOfCmdJumpTable.Select("JumpCondOperator = '" & JumpCondRowView("JumpCondOperator") & "' and Identifier = " & CmdRowView("Identifier") & " and JumpCondition <= '" & Replace(CmdResults, "'", "''") & "'")

                        Case "<>"

                            CmdJmpRow = LocalCopyOfCmdJumpTable.Select("JumpCondOperator = '" & JumpCondRowView("JumpCondOperator") & "' and Identifier = " & CmdRowView("Identifier") & " and JumpCondition <> '" & Replace(CmdResults, "'", "''") & "'")

                        Case "<"

                            CmdJmpRow = LocalCopyOfCmdJumpTable.Select("JumpCondOperator = '" & JumpCondRowView("JumpCondOperator") & "' and Identifier = " & CmdRowView("Identifier") & " and JumpCondition < '" & Replace(CmdResults, "'", "''") & "'")

                        Case ">"

                            CmdJmpRow = LocalCopyOfCmdJumpTable.Select("JumpCondOperator = '" & JumpCondRowView("JumpCondOperator") & "' and Identifier = " & CmdRowView("Identifier") & " and JumpCondition > '" & Replace(CmdResults, "'", "''") & "'")

                    End Select

                    If Not IsNothing(CmdJmpRow) Then

                        If CmdJmpRow.Length > 0 And Not llOnce Then

                            llOnce = True
                            MainClassObj.LogItMsg(3, "*** Menu Jump to:" & CmdJmpRow(0)("JumpToCmdGroup") & " Cmd:" & CmdRowView("Cmd") & ", Command Result: '" & CmdResults & "' " & JumpCondRowView("JumpCondOperator") & " '" & CmdJmpRow(0)("JumpCondition") & "'")

                            ' Packages the current copies, runs the jump's group on that snapshot,
                            ' then rebuilds the local copies from the returned dataset. CmdView
                            ' keeps reading CmdIdentTable, which the jump does not change.
                            ivbvicCmdsDataSet = PackageDataset(LocalCopyOfCmdTable, LocalCopyOfParamsTable, LocalCopyOfCmdJumpTable, ivbvicCmdsDataSet)
                            ivbvicCmdsDataSet = ProcessCmds(CmdJmpRow(0)("JumpToCmdGroup"), ivbvicCmdsDataSet)

                            ' The old rows are marked with Delete, and the AcceptChanges calls
                            ' after the imports remove them and commit the rows that came back
                            ' from the jump.
                            For i = 0 To LocalCopyOfCmdTable.Rows.Count - 1
                                LocalCopyOfCmdTable.Rows(i).Delete()
                            Next
                            For i = 0 To LocalCopyOfParamsTable.Rows.Count - 1
                                LocalCopyOfParamsTable.Rows(i).Delete()
                            Next
                            For i = 0 To LocalCopyOfCmdJumpTable.Rows.Count - 1
                                LocalCopyOfCmdJumpTable.Rows(i).Delete()
                            Next
                            For i = 0 To ivbvicCmdsDataSet.Tables(0).Rows.Count - 1

                                LocalCopyOfCmdTable.ImportRow(ivbvicCmdsDataSet.Tables(0).Rows(i))

                            Next i

                            For i = 0 To ivbvicCmdsDataSet.Tables(1).Rows.Count - 1

                                LocalCopyOfParamsTable.ImportRow(ivbvicCmdsDataSet.Tables(1).Rows(i))

                            Next i

                            For i = 0 To ivbvicCmdsDataSet.Tables(2).Rows.Count - 1

                                LocalCopyOfCmdJumpTable.ImportRow(ivbvicCmdsDataSet.Tables(2).Rows(i))

                            Next i

                            LocalCopyOfCmdTable.AcceptChanges()
                            LocalCopyOfParamsTable.AcceptChanges()
                            LocalCopyOfCmdJumpTable.AcceptChanges()

                        End If

                    End If

                Next

                JumpCondRowView = Nothing
                CmdJmpRow = Nothing

                JumpCondView.Dispose()
                JumpCondView = Nothing

            End If

            ' Cleared after every command, so the next command never runs against this one's
            ' plug-in unless it finds it again in the cache.
            DLLObject = Nothing
            llDLLType = Nothing
            llAssembly = Nothing
            llNewDLLInstance = False

        Next CmdRowView

        If llNewDLLInstance Then

            llNewDLLInstance = False

            ivbvicCmdsDataSet = PackageDataset(LocalCopyOfCmdTable, LocalCopyOfParamsTable, LocalCopyOfCmdJumpTable, ivbvicCmdsDataSet)

            ivbvicCmdsDataSet = ProcessCmds(CmdGroup, ivbvicCmdsDataSet)

            For i = 0 To LocalCopyOfCmdTable.Rows.Count - 1
                LocalCopyOfCmdTable.Rows(i).Delete()
            Next
            For i = 0 To LocalCopyOfParamsTable.Rows.Count - 1
                LocalCopyOfParamsTable.Rows(i).Delete()
            Next
            For i = 0 To LocalCopyOfCmdJumpTable.Rows.Count - 1
                LocalCopyOfCmdJumpTable.Rows(i).Delete()
            Next
            For i = 0 To ivbvicCmdsDataSet.Tables(0).Rows.Count - 1

                LocalCopyOfCmdTable.ImportRow(ivbvicCmdsDataSet.Tables(0).Rows(i))

            Next i

            For i = 0 To ivbvicCmdsDataSet.Tables(1).Rows.Count - 1

                LocalCopyOfParamsTable.ImportRow(ivbvicCmdsDataSet.Tables(1).Rows(i))

            Next i

            For i = 0 To ivbvicCmdsDataSet.Tables(2).Rows.Count - 1

                LocalCopyOfCmdJumpTable.ImportRow(ivbvicCmdsDataSet.Tables(2).Rows(i))

            Next i

            LocalCopyOfCmdTable.AcceptChanges()
            LocalCopyOfParamsTable.AcceptChanges()
            LocalCopyOfCmdJumpTable.AcceptChanges()

        End If

        ' On a bundle thread, the dataset returned is the one passed in, or the last one set by a
        ' jump or a bundle step, without a final repackaging.
        If Not FromBundleThread Then
            ivbvicCmdsDataSet = PackageDataset(LocalCopyOfCmdTable, LocalCopyOfParamsTable, LocalCopyOfCmdJumpTable, ivbvicCmdsDataSet)
        End If

        ' A jump view left over from the last handled command is disposed here, along with the
        ' command view.
        If Not IsNothing(JumpCondView) Then
            JumpCondView.Dispose()
        End If

        If Not IsNothing(CmdView) Then
            CmdView.Dispose()
        End If

        ' Runs at every level of recursion where the flag is set, each time with that level's
        ' command copy.
        If MainClassObj.FinalResponsCmdCreated Then

            MainClassObj.ReturnHTMLResponse(CmdGroup, LocalCopyOfCmdTable)

        End If

        Return ivbvicCmdsDataSet

    End Function

    ''' <summary>
    ''' Builds a new dataset with the schema of ivbvicCmdsDataSet and fills tables 0, 1 and 2 from
    ''' the three given tables, in that order, so the argument order must match the table order.
    ''' </summary>
    Public Function PackageDataset(ByVal LocalCopyOfCmdTable As DataTable, ByVal LocalCopyOfParamsTable As DataTable, ByVal LocalCopyOfCmdJumpTable As DataTable, ByVal ivbvicCmdsDataSet As DataSet) As DataSet

        Dim lvbvicCmdsDataSet As New DataSet

        Try


            ' Clone copies the table structure and constraints but no rows.
            lvbvicCmdsDataSet = ivbvicCmdsDataSet.Clone

            For i = 0 To LocalCopyOfCmdTable.Rows.Count - 1

                lvbvicCmdsDataSet.Tables(0).ImportRow(LocalCopyOfCmdTable.Rows(i))

            Next i

            For i = 0 To LocalCopyOfParamsTable.Rows.Count - 1

                lvbvicCmdsDataSet.Tables(1).ImportRow(LocalCopyOfParamsTable.Rows(i))

            Next i

            For i = 0 To LocalCopyOfCmdJumpTable.Rows.Count - 1

                lvbvicCmdsDataSet.Tables(2).ImportRow(LocalCopyOfCmdJumpTable.Rows(i))

            Next i

            ' Leaves every imported row Unchanged, so later Delete calls on these rows only mark
            ' them until AcceptChanges.
            lvbvicCmdsDataSet.AcceptChanges()

            Return lvbvicCmdsDataSet

        Catch ex As Exception

            ' On failure the error is logged and whatever was filled so far is returned; if Clone
            ' itself failed, that is the empty DataSet created above.
            MainClassObj.LogItMsg(1, "0-0054", ex)

        End Try

        Return lvbvicCmdsDataSet

    End Function

    ''' <summary>
    ''' A one-shot request to remove this instance's cached plug-ins even when they are marked to
    ''' stay alive. The dispose pass clears it afterwards.
    ''' </summary>
    Friend KillAllDLL As Boolean = False
    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' Removes cached plug-in rows for this instance, or every DLL row while the UI form is
    ''' closing. For each row removed, it disposes the plug-in and aborts a stored Thread. Runs only
    ''' once per instance.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)

        On Error Resume Next

        Dim CmdInterface As DataRow
        Dim ObjectHandle As Object
        Dim ThreadHandle As Object
        Dim KillDLL As Boolean
        Dim lockobj As Object

        If Not Me.disposedValue Then
            If disposing Then

                ' Chooses the same ".HTTP" ancestor's table that ProcessCmds locks when it adds
                ' rows, looking one or two levels up.
                If MainClassObj.ParentObj.GetType.ToString Like "*.HTTP" Then
                    lockobj = MainClassObj.ParentObj.DLLInstanceTable
                Else
                    lockobj = MainClassObj.ParentObj.parentobj.DLLInstanceTable
                End If

                SyncLock lockobj  'Lock this table so that other threads do not process the table at the same time.   

                    For Each CmdInterface In DLLInstanceTable.Rows
                        KillDLL = False
                        ' Rows of other owners are touched only while the form is closing. Rows
                        ' whose type is not "DLL" are never touched.
                        If (MainClassObj.UIThread.FormClosingB = True Or CmdInterface("ObjectOwnerHash") = GetHashCode) And CmdInterface("ObjectType") = "DLL" Then
                            ' For a DBNull KeepDLLAlive, the Not test on the next line fails and
                            ' is skipped under Resume Next, so this assignment is what marks the
                            ' row for removal.
                            If IsDBNull(CmdInterface("KeepDLLAlive")) Then
                                KillDLL = True
                            End If
                            If Not CmdInterface("KeepDLLAlive") Then
                                KillDLL = True
                            End If
                            If KillAllDLL Then
                                KillDLL = True
                            End If
                            ' While the form is closing, rows are removed even when they are
                            ' marked to stay alive.
                            If KillDLL Or MainClassObj.UIThread.FormClosingB = True Then
                                ObjectHandle = CmdInterface("ObjectHandle")
                                ThreadHandle = CmdInterface("ThreadHandle")
                                ObjectHandle.dispose()
                                ' Only a real Thread is aborted. Rows that stored MainClassObj as
                                ' ThreadHandle fail the type test and are left alone.
                                If Not IsNothing(ThreadHandle) And Not IsDBNull(ThreadHandle) And ThreadHandle.GetType.ToString = "System.Threading.Thread" Then


                                    ThreadHandle.abort()

                                End If
                                MainClassObj.LogItMsg(3, "XXXX Dispose of DLL " & ObjectHandle.GetType.ToString & " (" & ObjectHandle.GetHashCode & ")")

                                ' Delete only marks the row, so the For Each over Rows can go on.
                                ' AcceptChanges below removes the marked rows.
                                CmdInterface.Delete()
                            End If
                        End If
                    Next
                    KillAllDLL = False

                    DLLInstanceTable.AcceptChanges()

                End SyncLock

            End If

        End If

        ' Set even when disposing is False, so a later Dispose(True) does nothing.
        Me.disposedValue = True

    End Sub

#Region " IDisposable Support "

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.
        Dispose(True)
        ' Tells the garbage collector not to run a finalizer for this object, since it has already
        ' been disposed.
        System.GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
