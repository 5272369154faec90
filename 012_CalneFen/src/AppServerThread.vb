' Runs one request routine against a Progress AppServer through a ServiceAdapter, retrying with
' replacement connections until it succeeds or two minutes pass. RunEventOnAppServer picks the web
' session table, walks up the parent chain to the HTTP object to get a connection, and runs the
' routine. On each failed run it checks the session, and if the session is dead it disposes it,
' unlinks it from the session rows and requests another connection. After success it records the
' connection object in the session table under a lock, then disposes this instance.
#Region "Imports"

Imports System.Transactions
Imports Progress.Open4GL.Proxy
Imports VIC_Common


#End Region

Public Class AppServerThread
    Implements IDisposable

#Region " Definitions "

    ''' <summary>
    ''' Set by the constructor; inside RunEventOnAppServer the parameter of the same name shadows
    ''' this field.
    ''' </summary>
    Friend MainClassObj As MainClass
    Private AppSrvConnectionObj As Connection
    ''' <summary>
    ''' Per-instance lock, so it serializes the reconnection block only among calls on this same
    ''' instance.
    ''' </summary>
    Private OpenApiObjLock As Object = New Object
#End Region



    Friend Sub New(Parent As Object)

        ' Get the MainClass Object Reference and Class Variables.
        MainClassObj = Parent


    End Sub

    Private disposedValue As Boolean ' To detect redundant calls

    Friend Sub RunEventOnAppServer(MainClassObj As MainClass)

        ' Disposed on the early return, after the retry loop, and in the outer Catch.
        Dim ServiceAdapterObj As New ServiceAdapter(MainClassObj)
        Dim ConnectionImageObj As New ConnectionImageDel(AddressOf ConnectionImage)
        Dim WEBSessionTable As DataTable = Nothing
        Dim WEBSessionRows() As DataRow = Nothing
        Dim WEBSessionRow As DataRow
        Dim TimerStopped As Boolean = False
        Dim Reconnected As Boolean = False
        Dim StartTime As DateTime
        Dim Elapsed As TimeSpan

        Dim ConnectionHashCode As String = Nothing
        Dim OpenAPIobjStrct As OpenAPIStrct = Nothing

#Region "Get the Web Table"

        If IsNothing(MainClassObj.UIThread.HttpListener) Then
            WEBSessionTable = MainClassObj.ParentObj.GetSessionTable
        Else
            WEBSessionTable = MainClassObj.UIThread.HttpListener.GetSessionTable
        End If
#End Region

        TimerStopped = False

        Dim ThreadResponsedString As String = ""

        Try
            Dim ParentObj As Object = MainClassObj.ParentObj

            ' Like "*.HTTP" matches any type name ending in ".HTTP", so the loop climbs ParentObj
            ' links until it reaches that object.
            Do Until ParentObj.GetType.ToString Like "*.HTTP" Or IsNothing(ParentObj)
                ParentObj = ParentObj.ParentObj
            Loop

            If Not IsNothing(ParentObj) Then
                OpenAPIobjStrct = ParentObj.Connection.GetOpenAPIobj(MainClassObj, True)

            End If

            ' Without a connection object the routine is never run and the response is left empty.
            If IsNothing(OpenAPIobjStrct.OpenAPIObj) Then
                'IOM-44
                MainClassObj.DefaultJSONResponse = Nothing
                ServiceAdapterObj.Dispose()
                Return
            End If

            StartTime = Now()


            If Not IsNothing(OpenAPIobjStrct.OpenAPIObj) Then
                ConnectionHashCode = CStr(OpenAPIobjStrct.OpenAPIObj.GetHashCode)
            End If

            ' RunServiceAdapter returning anything but True triggers a retry. If the session is
            ' still available, the same object is retried after the pause. A missing or
            ' unavailable session throws into the Catch below, which replaces it.
            While ServiceAdapterObj.RunServiceAdapter(OpenAPIobjStrct.OpenAPIObj, MainClassObj.Routine) <> True
                SyncLock OpenApiObjLock
                    Try
                        If Not IsNothing(OpenAPIobjStrct.OpenAPIObj) Then
                            If Not CType(OpenAPIobjStrct.OpenAPIObj, ProObject).isSessionAvailable Then
                                Throw New Exception("JALDANIX Exception Error message(1): OpenApiObj is NOT 'nothing', isSessionAvailable=False")
                            End If
                        Else
                            Throw New Exception("JALDANIX Exception Error message(1): OpenApiObj is 'nothing'")
                        End If


                    Catch ex As Exception
                        MainClassObj.LogItMsg(1, "0-0086", ex)

                        If Not IsNothing(OpenAPIobjStrct.OpenAPIObj) Then CType(OpenAPIobjStrct.OpenAPIObj, ProObject).Dispose()
                        OpenAPIobjStrct.OpenAPIObj = Nothing
                        ' Single quotes are doubled to escape the literal in the DataTable filter
                        ' syntax, so a session id of O'Neil becomes 'O''Neil'. Rows matching
                        ' either the session or the connection string lose the dead object.
                        WEBSessionRows = WEBSessionTable.Select("SessionID = '" + Replace(MainClassObj.SessionID, "'", "''") + "' or ConnectStr = '" + Replace(OpenAPIobjStrct.ConnectionStr, "'", "''") + "'")
                        For Each rowOfWebDataTable As DataRow In WEBSessionRows
                            rowOfWebDataTable.Item("ConnectionObj") = Nothing
                            rowOfWebDataTable.AcceptChanges()
                        Next

                        OpenAPIobjStrct = ParentObj.Connection.GetOpenAPIobj(MainClassObj, False)
                        'thoerically It's Ok. OpenAPIobjStrct wouldn't be "nothing", because connect was successfull earlier, so just checking 
                        If Not IsNothing(OpenAPIobjStrct.OpenAPIObj) Then
                            Reconnected = True
                        End If
                    End Try
                End SyncLock
                MainClassObj.LogItMsg(-2, "(0-0080) Attempting reconnection to the appserver and rerunning Request, Connection String:" + OpenAPIobjStrct.ConnectionStr)
                ' Elapsed is measured from before the first attempt, and each retry sleeps at
                ' least 500 ms. That allows at most about 240 retries before the 120000 ms limit.
                Threading.Thread.Sleep(500)
                Elapsed = Now() - StartTime
                If Elapsed.TotalMilliseconds > 120000 Then
                    MainClassObj.LogItMsg(-3, "(0-0082) ********* Cannot Connect To The Appserver after 120 Seconds of Attempts - Giving up on Routine " + MainClassObj.Routine + " *********")
                    TimerStopped = True
                End If
                If TimerStopped Then
                    MainClassObj.DefaultJSONResponse = Nothing
                    ' On giving up, the loop ends with an empty response and the final response
                    ' flag set.
                    MainClassObj.FinalResponsCmdCreated = True
                    Exit While
                End If
            End While
            ServiceAdapterObj.Dispose()
            ' The session table is only touched when the connection is new or was replaced, and
            ' the request carries a session id.
            If (OpenAPIobjStrct.NewObj Or Reconnected) And MainClassObj.SessionID <> "" Then

            SyncLock WEBSessionTable


                ' When the object is unchanged and there was no reconnection, only this session's
                ' row is inserted or updated. Otherwise every row with this connect string is
                ' pointed at the new object.
                If CDbl(ConnectionHashCode) = CType(OpenAPIobjStrct.OpenAPIObj, ProObject).GetHashCode And Reconnected = False Then

                    WEBSessionRows = WEBSessionTable.Select("SessionID = '" + Replace(MainClassObj.SessionID, "'", "''") + "'")
                    Using tx = New TransactionScope
                        If WEBSessionRows.Length = 0 Then
                            WEBSessionRow = WEBSessionTable.NewRow
                            WEBSessionRow.Item("SessionID") = MainClassObj.SessionID
                            WEBSessionRow.Item("ConnectStr") = MainClassObj.AppServerConnection.ConnectStr
                            WEBSessionRow.Item("ConnectionObj") = OpenAPIobjStrct.OpenAPIObj
                            WEBSessionTable.Rows.Add(WEBSessionRow)
                            ' AcceptChanges commits the added or edited row so the table holds no
                            ' pending changes.
                            WEBSessionTable.AcceptChanges()
                        Else
                            WEBSessionRows(0).BeginEdit()
                            WEBSessionRows(0).Item("ConnectionObj") = OpenAPIobjStrct.OpenAPIObj
                            WEBSessionRows(0).EndEdit()
                            WEBSessionTable.AcceptChanges()
                        End If

                    End Using


                Else


                    WEBSessionRows = WEBSessionTable.Select("ConnectStr = '" + Replace(MainClassObj.AppServerConnection.ConnectStr, "'", "''") + "'")

                    For Each Row As DataRow In WEBSessionRows
                        Row.BeginEdit()
                        Row.Item("ConnectionObj") = OpenAPIobjStrct.OpenAPIObj
                        Row.EndEdit()
                        Row.AcceptChanges()
                    Next

                    WEBSessionTable.AcceptChanges()

                End If

            End SyncLock

        End If

        ' A non-empty RepeatRequest leaves before the self-Dispose below.
        If MainClassObj.RepeatRequest <> "" Then
            'RepeatRequest is only for native progress request
            Exit Sub
        End If

        Catch ex As Exception
            ' On any exception the response is cleared, the adapter disposed, ConnectionImage is
            ' invoked with 2, and the failure is logged.
            MainClassObj.DefaultJSONResponse = Nothing
            ServiceAdapterObj.Dispose()
            ConnectionImageObj.Invoke(2)
            MainClassObj.LogItMsg(1, "0-0050", ex)
            MainClassObj.LogItMsg(1, "*NOT* Connected to App Server...")
        End Try


        Try
            ' Reached after a normal finish or after the outer Catch, but not after the early
            ' Return or the RepeatRequest exit.
            Dispose()
        Catch ex As Exception
            MainClassObj.LogItMsg(1, "0-0051", ex)
        End Try

        If ThreadResponsedString <> "" Then
            MainClassObj.LogItMsg(1, "ErrorStatus Returned " + ThreadResponsedString) ' Doesn't happen 
        End If

        ' Resets the VB Err object so that no error state remains after this method.
        Err.Clear()

    End Sub

    ''' <summary>
    ''' Sets disposedValue so that a repeated call can be recognized; On Error Resume Next
    ''' suppresses any error raised in here.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        On Error Resume Next

        If Not Me.disposedValue Then
            If disposing Then

            End If

        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Tells the garbage collector not to run a finalizer for this object.
        GC.SuppressFinalize(Me)
    End Sub

End Class
