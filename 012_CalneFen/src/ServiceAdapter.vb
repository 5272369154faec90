' Runs one fixed AppServer procedure through a supplied OpenAppObject and feeds the results back
' into session state held on a parent object. Control moves through three stages: build a
' five-slot parameter array from the parent's session, tenant and command dataset; make the remote
' run; then, only if the run was not judged a connection failure, read the dataset and session IDs
' back out. Session IDs are shared between the parent object and its ParentObj.UIThread. The
' Boolean result tells the caller whether the connection looked usable.
#Region "Imports"
Imports System.Threading
Imports System.IO.Path
Imports OpenEdge.Net
Imports Progress.Common
Imports Progress.Open4GL
Imports Progress.Open4GL.Proxy
Imports Progress.Open4GL.DynamicAPI

#End Region

''' <summary>
''' A class used to simplify the set-up of Providers and SendRequest instances
''' </summary>
Public Class ServiceAdapter
    Implements IDisposable

    ''' <summary>
    ''' Members are reached by late binding, so the parent must expose SessionID, SubSessionID,
    ''' TenantID, vbvicCmdsDataSet, CmdsMetaData, Routine, LastRoutineRun, ParentObj and LogItMsg,
    ''' or the call fails at run time.
    ''' </summary>
    Private MainClassObj As Object

#Region "New Substantiation Function"
    Public Sub New(iParentObj As Object)
        MainClassObj = iParentObj

    End Sub
#End Region

    ''' <summary>
    ''' AppServerProgram is passed ByRef, so a Nothing value is handed back to the caller as "".
    ''' </summary>
    Public Function RunServiceAdapter(ByRef OpenAPIObj As Progress.Open4GL.Proxy.OpenAppObject, ByRef AppServerProgram As String) As Boolean

        Dim ConnectionImageObj As New MainModule.ConnectionImageDel(AddressOf MainModule.ConnectionImage)
        Dim CmdArrayObj As Progress.Open4GL.Proxy.ParamArray = Nothing
        Dim RC As Boolean = True
        Dim ReturnedSession As String = Nothing
        Try
            ReturnedSession = Nothing

            ' The placeholder marker is cleared so that the empty-session check below loads the
            ' real IDs from the UI thread.
            If MainClassObj.SessionID = "InitializingSession" Then
                MainClassObj.SessionID = ""

            End If

            If AppServerProgram = Nothing Then
                AppServerProgram = ""
            End If
            ' SubSessionID is refreshed from the UI thread only here, together with SessionID.
            If MainClassObj.SessionID = Nothing Or MainClassObj.SessionID = "" Then
                MainClassObj.SessionID = MainClassObj.parentobj.UIThread.VICSessionID
                MainClassObj.SubSessionID = MainClassObj.parentobj.UIThread.VICSubSessionID

            End If

            ' Slot layout: 0 is the session ID (in/out), 1 the sub-session (in/out), 2 the tenant
            ' (in), 3 the program name (in), and 4 the command dataset with its metadata (in/out).
            ' The output reads below use these same indexes.
            CmdArrayObj = New Progress.Open4GL.Proxy.ParamArray(5)
            CmdArrayObj.AddCharacter(0, MainClassObj.SessionID, Progress.Open4GL.Proxy.ParamArrayMode.INPUT_OUTPUT)
            ' With no program name, an empty sub-session is sent and the returned one is never
            ' applied.
            If AppServerProgram = "" Then
                CmdArrayObj.AddCharacter(1, "", Progress.Open4GL.Proxy.ParamArrayMode.INPUT_OUTPUT)
            Else
                CmdArrayObj.AddCharacter(1, MainClassObj.SubSessionID, Progress.Open4GL.Proxy.ParamArrayMode.INPUT_OUTPUT)
            End If

            CmdArrayObj.AddCharacter(2, MainClassObj.TenantID, Progress.Open4GL.Proxy.ParamArrayMode.INPUT)
            CmdArrayObj.AddCharacter(3, AppServerProgram, Progress.Open4GL.Proxy.ParamArrayMode.INPUT)
            CmdArrayObj.AddDataset(4, MainClassObj.vbvicCmdsDataSet, Progress.Open4GL.Proxy.ParamArrayMode.INPUT_OUTPUT, MainClassObj.CmdsMetaData)
            MainClassObj.LastRoutineRun = MainClassObj.Routine

            ' The status image shows PRESTART before the run and switches to RUNNING only after
            ' the output dataset has been read.
            ConnectionImageObj.Invoke(ConnectionStatus.PRESTART)

        Catch ex As System.Exception

            MainClassObj.LogItMsg(ErrorStatus.SERIOUS, "0-0083", ex)

        End Try

        Try
            ' If building failed before the array was created, the run is skipped and only a log
            ' entry is written.
            If IsNothing(CmdArrayObj) Then
                MainClassObj.LogitMsg(ErrorStatus.SERIOUS, "CANNOT RUN " & AppServerProgram & " The run parameters could not be created.")
            End If

            If Not IsNothing(CmdArrayObj) Then

                MainClassObj.LogitMsg(ErrorStatus.FORCED_DEBUG, "Prior to the run of:  " & AppServerProgram & "; OpenAPIObj Hash: " & OpenAPIObj.GetHashCode & "; OpenAPIObj.RequestId: " & OpenAPIObj.RequestId & "; ConnectionID:" & OpenAPIObj.ConnectionId)

                ' The procedure path is fixed; AppServerProgram reaches the server only as
                ' parameter 3.
                OpenAPIObj.RunProc("presentation/vicInterface-02.p", CmdArrayObj)

            End If
        Catch ex As System.Exception

            ' The message is uppercased and matched against Like wildcards. Any match sets RC to
            ' False so that no outputs are read, and an unmatched exception leaves RC True.
            MainClassObj.LogItMsg(ErrorStatus.SERIOUS, "0-0061", ex)

            If IsNothing(OpenAPIObj) Then
                RC = False

            End If

            If ex.Message.ToUpper Like "*COMMUNICATIONS FAILURE*" Then
                RC = False

            End If


            If ex.Message.ToUpper Like "*SERVER TERMINATED UNEXPECTEDLY*" Then
                RC = False

            End If

            If ex.Message.ToUpper Like "*TIMEOUT OR INTERRUPT OCCURRED WHILE ATTEMPTING TO COMMUNICATE WITH NAMESERVER*" Then
                RC = False

            End If

            If ex.Message.ToUpper Like "*GENERAL ERROR*" Then
                RC = False

            End If

            If ex.Message.ToUpper Like "*COMMUNICATION LAYER MESSAGE*" Then
                RC = False

            End If

            If ex.Message.ToUpper Like "*NOAVAILABLESESSIONS*" Then
                RC = False

            End If
            If ex.Message.ToUpper Like "*(7211)*" Then
                RC = False

            End If
            If ex.Message.ToUpper Like "*(7175)*" Then
                RC = False

            End If
            If ex.Message.ToUpper Like "*(8231)*" Then
                RC = False

            End If

            If ex.Message.ToUpper Like "*(8234)*" Then
                RC = False

            End If

            If ex.Message.ToUpper Like "*(8231)*" Then
                RC = False

            End If
            If ex.Message.ToUpper Like "*(8526)*" Then
                RC = False

            End If

            If ex.Message.ToUpper Like "*(7260)*" Then
                RC = False

            End If
            If ex.Message.ToUpper Like "*(7228)*" Then
                RC = False

            End If

            If ex.Message.ToUpper Like "*(7251)*" Then
                RC = False

            End If
            ' This check comes last, so it overrides earlier matches. For example, a message
            ' containing both "GENERAL ERROR" and "4GL STOP CONDITION:" ends with RC True, and the
            ' outputs are still read.
            If ex.Message.ToUpper Like "*4GL STOP CONDITION:*" Then
                RC = True

            End If

        End Try
        If RC Then
            Try
                ' The dataset returned in slot 4 replaces the parent's command dataset.
                MainClassObj.vbvicCmdsDataSet = CmdArrayObj.GetOutputParameter(4)
                ConnectionImageObj.Invoke(ConnectionStatus.RUNNING)
            Catch ex As System.Exception
                MainClassObj.LogItMsg(ErrorStatus.SERIOUS, "0-0084", ex)

                RC = False

            End Try

            Try
                ' The session ID is expected as exactly two tab-separated parts, and only the
                ' first is kept. For "abc<tab>xyz" the result is "abc". With no tab, or with two
                ' tabs, RC becomes False and the unsplit string still goes on to the comparison
                ' below.
                ReturnedSession = CmdArrayObj.GetOutputParameter(0)

                If Not IsNothing(ReturnedSession) Then
                    If ReturnedSession.Split(vbTab).Count = 2 Then
                        ReturnedSession = ReturnedSession.Split(vbTab)(0)

                    Else
                        RC = False

                    End If
                End If
                ' On a change, the UI thread's ID is always updated. The parent's own SessionID is
                ' updated only if it was empty, so a parent that already has an ID keeps it.
                If MainClassObj.SessionID <> ReturnedSession And Not IsNothing(ReturnedSession) Then
                    MainClassObj.ParentObj.UIThread.VICSessionID = ReturnedSession
                    If MainClassObj.SessionID = "" Then
                        MainClassObj.SessionID = ReturnedSession

                    End If
                    MainClassObj.LogitMsg(ErrorStatus.FORCED_DEBUG, "Vic SessionID Set To:" & MainClassObj.ParentObj.UIThread.VICSessionID)

                    ' The sub-session from slot 1 is applied only when a program name was given
                    ' and the session ID changed.
                    If MainClassObj.SubSessionID <> CmdArrayObj.GetOutputParameter(1) And AppServerProgram <> "" Then
                        MainClassObj.ParentObj.UIThread.VICSubSessionID = CmdArrayObj.GetOutputParameter(1)
                        If MainClassObj.subSessionID = "" Then
                            MainClassObj.subSessionID = CmdArrayObj.GetOutputParameter(1)

                        End If
                        MainClassObj.LogitMsg(ErrorStatus.FORCED_DEBUG, "Vic SubSessionID set Changed from:" & MainClassObj.SubSessionID & " to:" & MainClassObj.ParentObj.UIThread.VICSubSessionID)

                    End If
                End If

            Catch ex As System.Exception
                MainClassObj.LogItMsg(ErrorStatus.SERIOUS, "0-0085", ex)

                RC = False

            End Try

        End If

        Return RC

    End Function
#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' No resources are held, so disposing only sets the flag.
        If Not Me.disposedValue Then
            If disposing Then
            End If

        End If
        Me.disposedValue = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)

    End Sub

#End Region

End Class
