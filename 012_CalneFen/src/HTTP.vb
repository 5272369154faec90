Imports System.Net

''' <summary>
''' The listener the window (or the service) creates. Each request is handed to a MainClass whose
''' parent is this object; the tables here are shared by all of them.
''' </summary>
Public Class HTTP
    Implements IDisposable
    Public UIThread As Object
    Public ParentObj As Object = Nothing
    Public Connection As New CreateConnection
    Public vbvicCmdsDataSet As DataSet
    Public PingingThreadHash As Integer
    ''' <summary>
    ''' Rows whose ObjectType is 'Thread' hold in ObjectHandle a MainClass that is kept alive
    ''' between requests. RequestArrived locks this table object while it looks one up and sets
    ''' ThreadInUse, so other code that changes these rows should lock the same object.
    ''' </summary>
    Public DLLInstanceTable As New DataTable("DLLInstance")
    Public Session2ThreadTable As New DataTable("Session2Thread")
    Public HTTPThreadMainClassCollection As New Collection
    ''' <summary>
    ''' SessionTable and SessionTableOld have the same table name, "Sessions". Only SessionTable has
    ''' the connection object and its in-use flag, and Dispose saves only SessionTable.
    ''' </summary>
    Private SessionTable As New DataTable("Sessions")
    Private SessionTableOld As New DataTable("Sessions")
    Private LogPollingTable As New DataTable("LogPolling")
    Private DataArrivedRoutinesTable As New DataTable("DataArrivedRoutines")
    ''' <summary>
    ''' Keyed by the exact prefix string given to StartHTTPListener. Every access locks the
    ''' dictionary, because requests arrive on other threads.
    ''' </summary>
    Private Listeners As New Dictionary(Of String, HttpListener)

    Public Sub New(iUIThread As Object)
        UIThread = iUIThread
        For Each Col As String In {"ObjectName", "ObjectType", "ObjectMethod", "ObjectOwnerHash"}
            DLLInstanceTable.Columns.Add(Col, GetType(String))
        Next
        DLLInstanceTable.Columns.Add("ObjectHandle", GetType(Object))
        DLLInstanceTable.Columns.Add("ThreadHandle", GetType(Object))
        DLLInstanceTable.Columns.Add("KeepDLLAlive", GetType(Boolean))
        DLLInstanceTable.Columns.Add("ThreadInUse", GetType(Boolean))
        Session2ThreadTable.Columns.Add("ObjectName", GetType(String))
        Session2ThreadTable.Columns.Add("SessionID", GetType(String))
        SessionTable.Columns.Add("SessionID", GetType(String))
        SessionTable.Columns.Add("ConnectStr", GetType(String))
        SessionTable.Columns.Add("ConnectionObj", GetType(Object))
        SessionTable.Columns.Add("ConnectionUsed", GetType(Boolean))
        SessionTableOld.Columns.Add("SessionID", GetType(String))
        SessionTableOld.Columns.Add("ConnectStr", GetType(String))
        For Each Col As String In {"EventSubscriptions", "EventSubscriptionsDevices", "EventSubscriptionsSession", "EventSubscriptionsSubSession"}
            LogPollingTable.Columns.Add(Col, GetType(String))
        Next
        LogPollingTable.Columns.Add("ThreadObj", GetType(Object))
        DataArrivedRoutinesTable.Columns.Add("Device", GetType(String))
        DataArrivedRoutinesTable.Columns.Add("DataArrivedRoutine", GetType(String))
        ' The program's startup commands (command line, registry) and the sessions saved by the last
        ' run go through a MainClass made for the start.
        Dim Startup As New MainClass(Me, True, "")
        Startup.Dispose()
    End Sub

    Public ReadOnly Property GetSessionTable As DataTable
        Get
            Return SessionTable
        End Get
    End Property
    Public ReadOnly Property GetSessionTableOld As DataTable
        Get
            Return SessionTableOld
        End Get
    End Property
    Public ReadOnly Property GetLogPollingTable As DataTable
        Get
            Return LogPollingTable
        End Get
    End Property
    Public ReadOnly Property GetDataArrivedRoutinesTable As DataTable
        Get
            Return DataArrivedRoutinesTable
        End Get
    End Property
    Public ReadOnly Property GetDedicatedThreadTable As DataTable
        Get
            Return DLLInstanceTable
        End Get
    End Property

    ''' <summary>
    ''' Returns "" once the prefix is listened on, else the error text.
    ''' </summary>
    Public Function StartHTTPListener(Prefix As String, Flag As Boolean) As String
        Try
            Dim Listener As New HttpListener
            ' HttpListener rejects a prefix that does not end in "/". An invalid prefix, or a port
            ' that cannot be bound, makes Add or Start throw. The message then goes back to the
            ' caller, which treats anything but "" as failure. The listener is stored only after
            ' Start succeeds.
            Listener.Prefixes.Add(Prefix)
            Listener.Start()
            SyncLock Listeners
                Listeners(Prefix) = Listener
            End SyncLock
            ' Starts the accept chain: each RequestArrived call asks for the next context before
            ' it handles its own.
            Listener.BeginGetContext(AddressOf RequestArrived, Listener)
            LogItMsgCallBack(-3, "Listening on " & Prefix)
            Return ""
        Catch ex As Exception
            LogItMsgCallBack(1, "Cannot listen on " & Prefix & ": " & ex.Message)
            Return ex.Message
        End Try
    End Function

    Public Sub StopHTTPListener(Port As String)
        SyncLock Listeners
            For Each Prefix As String In Listeners.Keys.Where(Function(p) p.TrimEnd("/"c).EndsWith(":" & Port)).ToList
                Listeners(Prefix).Close()
                Listeners.Remove(Prefix)
                LogItMsgCallBack(-3, "Stopped listening on " & Prefix)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' A request naming a thread that is kept alive (key "thread") goes to that MainClass; any
    ''' other gets a new one.
    ''' </summary>
    Private Sub RequestArrived(Result As IAsyncResult)
        Dim Listener As HttpListener = Result.AsyncState
        Dim Context As HttpListenerContext
        Try
            ' Asking for the next context right after EndGetContext lets the next request be
            ' accepted while this one is still handled, so handlers run at the same time on pool
            ' threads. Once the listener is closed, either call throws and the chain ends.
            Context = Listener.EndGetContext(Result)
            Listener.BeginGetContext(AddressOf RequestArrived, Listener)
        Catch ex As Exception
            Exit Sub 'The listener was stopped.
        End Try
        Try
            ' QueryString gives Nothing when the "thread" key is missing, and that becomes "".
            Dim ThreadName As String = If(Context.Request.QueryString("thread"), "")
            Dim Handler As MainClass = Nothing
            SyncLock DLLInstanceTable
                ' Doubling single quotes keeps the name a literal inside the Select filter: a'b
                ' becomes 'a''b'.
                Dim ThreadRows() As DataRow = DLLInstanceTable.Select("ObjectName = '" & ThreadName.Replace("'", "''") & "' and ObjectType = 'Thread'")
                ' An empty name never reuses a row, even one whose ObjectName is "".
                If ThreadName <> "" And ThreadRows.Length > 0 Then
                    Handler = ThreadRows(0)("ObjectHandle")
                    ' AcceptChanges leaves the row Unchanged, so the flag does not show as a
                    ' pending edit of the table.
                    ThreadRows(0)("ThreadInUse") = True
                    ThreadRows(0).AcceptChanges()
                End If
            End SyncLock
            If IsNothing(Handler) Then
                ' A name with no kept row still gets a fresh MainClass, which is given that name.
                Handler = New MainClass(Me, False, ThreadName)
                SyncLock HTTPThreadMainClassCollection
                    HTTPThreadMainClassCollection.Add(Handler, Handler.GetHashCode.ToString)
                End SyncLock
            End If
            Handler.ProcessHTMLRequest(Context)
        Catch ex As Exception
            LogItMsgCallBack(1, "HTTP Request Error: " & ex.Message)
        End Try
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean

    ''' <summary>
    ''' Stops listening and saves the sessions, so that the next start takes them over.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only the first call with disposing True closes and saves. disposedValue is also set by
        ' Dispose(False), after which Dispose(True) does nothing.
        If Not disposedValue And disposing Then
            SyncLock Listeners
                For Each Listener As HttpListener In Listeners.Values
                    Listener.Close()
                Next
                Listeners.Clear()
            End SyncLock
            ' The listeners are closed first, so no new request is accepted while the sessions are
            ' written.
            Dim Saver As New MainClass(Me, False, "")
            Saver.SaveSession(SessionTable)
            Saver.Dispose()
        End If
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
#End Region
End Class
