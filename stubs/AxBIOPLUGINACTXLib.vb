' Stands in for AxBIOPLUGINACTXLib (the fingerprint reader's ActiveX control and its matching server): a plain WinForms control, no COM.
' The reader is the file VIC_DEVICE_DIR/m2sys-reader.txt: each line is one finger put on the reader (any text naming the
' finger; BADSCAN is a scan that cannot be read), taken from the top and removed as the reader reads it; a line
' "serial=<number>" is the reader's serial number and stays. No file or no line: nobody is at the reader.
' The matching server's enrolled prints live in VIC_DEVICE_DIR/m2sys-server.txt, one "xref<TAB>scan" a line.
' The BioPlugIn client runs unless VIC_DEVICE_DIR/m2sys-client.txt says "stopped". Once the control is disposed,
' IsClientInstalled throws InvalidActiveXStateException, as the ActiveX wrapper does when its control is released.
' Events are raised on the thread that made the control, as the control does.
Namespace Global.AxBIOPLUGINACTXLib
    Public Class AxBioPlugInActX
        Inherits System.Windows.Forms.Control
        Implements System.ComponentModel.ISupportInitialize

        Public Event OnChange As EventHandler
        Public Event OnConfiguration As EventHandler
        Public Event OnDelete As EventHandler
        Public Event OnError As EventHandler
        Public Event OnIdentify As EventHandler
        Public Event OnRegister As EventHandler
        Public Event OnScan As EventHandler
        Public Event OnScannerStatus As EventHandler
        Public Event OnVerify As EventHandler

        Public result As String = ""
        Public OcxState As System.Windows.Forms.AxHost.State
        Private LastError As Short
        Private Prints As List(Of String()) ' the server's cache; Nothing until SetServerInfo
        Private Identifying As Boolean
        Private RegisterXref As String ' IsRegistered waiting for a finger
        Private LastScan As String
        Private Pending As New Queue(Of String()) ' event, result, error: raised on the next tick
        Private WithEvents Poll As New System.Windows.Forms.Timer With {.Interval = 250, .Enabled = True}

        Private Function DeviceFile(Name As String) As String
            Return IO.Path.Combine(If(Environment.GetEnvironmentVariable("VIC_DEVICE_DIR"), ""), Name)
        End Function

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub

        Public ReadOnly Property RegistrationNo As String
            Get
                If Not IO.File.Exists(DeviceFile("m2sys-reader.txt")) Then Return ""
                For Each Line As String In IO.File.ReadAllLines(DeviceFile("m2sys-reader.txt"))
                    If Line.StartsWith("serial=") Then Return Line.Substring(7).Trim
                Next
                Return ""
            End Get
        End Property

        Public Sub SetServerInfo(Server As String, Port As Object)
            If Server = "" Then LastError = 101 : Return
            Prints = New List(Of String())
            RefreshCache()
        End Sub

        Public Sub SuppressErrorMessages()
        End Sub

        Public Function IsClientInstalled() As Boolean
            ' In this stub only this member checks for disposal. A wrapper generated by AxImp
            ' makes the same check in each method and property and throws
            ' InvalidActiveXStateException whenever its underlying control has not been created.
            If IsDisposed Then Throw New System.Windows.Forms.AxHost.InvalidActiveXStateException("IsClientInstalled", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke)
            Return True
        End Function

        Public Function IsClientRunning() As Boolean
            Return Not (IO.File.Exists(DeviceFile("m2sys-client.txt")) AndAlso IO.File.ReadAllText(DeviceFile("m2sys-client.txt")).Trim = "stopped")
        End Function

        Public Function GetLastError() As Short
            Return LastError
        End Function

        Public Sub StartActiveIdentification(DisplayPrint As String)
            Identifying = True
        End Sub

        Public Sub StopActiveIdentification()
            Identifying = False
        End Sub

        Public Sub IsRegistered(Xref As String)
            RegisterXref = Xref
        End Sub

        Public Sub CancelRegistrationRequest()
            RegisterXref = Nothing
        End Sub

        Public Sub RefreshCache()
            If Not Connected() Then Return
            Prints.Clear()
            If IO.File.Exists(DeviceFile("m2sys-server.txt")) Then
                For Each Line As String In IO.File.ReadAllLines(DeviceFile("m2sys-server.txt"))
                    If Line.Contains(vbTab) Then Prints.Add(Line.Split(vbTab))
                Next
            End If
        End Sub

        Public Sub RegisterSinglePrint(Xref As String)
            If Not Connected() Then Return
            If Not IsNothing(FindPrint(Xref)) Then LastError = 110 : result = "-1" : Return
            Prints.Add({Xref, LastScan})
            Save()
        End Sub

        Public Sub UpdateSinglePrint(Xref As String)
            If Not Connected() Then Return
            If IsNothing(FindPrint(Xref)) Then LastError = 107 : result = "-1" : Return
            FindPrint(Xref)(1) = LastScan
            Save()
        End Sub

        Public Sub DeletePrint(Xref As String)
            If Not Connected() Then Return
            If IsNothing(FindPrint(Xref)) Then
                Raise("OnDelete", "-1", 113)
            Else
                Prints.RemoveAll(Function(p) p(0) = Xref)
                Save()
                Raise("OnDelete", "0", 0)
            End If
        End Sub

        Public Sub ChangeID(OldXref As String, NewXref As String)
            If Not Connected() Then Return
            If Not IsNothing(FindPrint(NewXref)) Then
                Raise("OnChange", "-1", 114)
            ElseIf IsNothing(FindPrint(OldXref)) Then
                Raise("OnChange", "-1", 113)
            Else
                For Each p As String() In Prints.FindAll(Function(f) f(0) = OldXref)
                    p(0) = NewXref
                Next
                Save()
                Raise("OnChange", "0", 0)
            End If
        End Sub

        Private Function Connected() As Boolean
            If IsNothing(Prints) Then LastError = 105 : result = "-1" : Return False
            LastError = 0
            result = "0"
            Return True
        End Function

        Private Function FindPrint(Xref As String) As String()
            Return Prints.Find(Function(p) p(0) = Xref)
        End Function

        Private Sub Save()
            IO.File.WriteAllLines(DeviceFile("m2sys-server.txt"), Prints.Select(Function(p) p(0) & vbTab & p(1)))
        End Sub

        Private Sub Raise(EventName As String, EventResult As String, EventError As Short)
            SyncLock Pending
                Pending.Enqueue({EventName, EventResult, CStr(EventError)})
            End SyncLock
        End Sub

        ' The next finger on the reader, removed from the reader's file; Nothing when nobody is there.
        Private Function TakeScan() As String
            If Not IO.File.Exists(DeviceFile("m2sys-reader.txt")) Then Return Nothing
            Dim Lines As New List(Of String)(IO.File.ReadAllLines(DeviceFile("m2sys-reader.txt")))
            Dim i As Integer = Lines.FindIndex(Function(l) l.Trim <> "" And Not l.StartsWith("serial="))
            If i < 0 Then Return Nothing
            Dim Scan As String = Lines(i).Trim
            Lines.RemoveAt(i)
            IO.File.WriteAllLines(DeviceFile("m2sys-reader.txt"), Lines)
            Return Scan
        End Function

        Private Sub Poll_Tick(sender As Object, e As EventArgs) Handles Poll.Tick
            Dim Ev As String() = Nothing
            Poll.Stop()
            Try
                SyncLock Pending
                    If Pending.Count > 0 Then Ev = Pending.Dequeue
                End SyncLock
                If Not IsNothing(Ev) Then
                    result = Ev(1)
                    LastError = CShort(Ev(2))
                    If Ev(0) = "OnDelete" Then RaiseEvent OnDelete(Me, EventArgs.Empty) Else RaiseEvent OnChange(Me, EventArgs.Empty)
                ElseIf (Not IsNothing(RegisterXref) Or Identifying) And Not IsNothing(Prints) Then
                    Dim Scan As String = TakeScan()
                    If IsNothing(Scan) Then Return
                    LastScan = Scan
                    Dim Owner As String() = Prints.Find(Function(p) p(1) = Scan)
                    LastError = 0
                    If IsNothing(RegisterXref) Then
                        If Scan.ToUpper = "BADSCAN" Then
                            result = "BADSCAN"
                        Else
                            result = If(IsNothing(Owner), "000000000", Owner(0))
                        End If
                        RaiseEvent OnIdentify(Me, EventArgs.Empty)
                    Else
                        If Scan.ToUpper = "BADSCAN" Then
                            result = "-1" : LastError = -1
                        ElseIf Not IsNothing(Owner) Then
                            result = If(Owner(0) = RegisterXref, "0", Owner(0)) : LastError = 111
                        Else
                            result = If(IsNothing(FindPrint(RegisterXref)), "DUPLICATE_NOTFOUND", "DUPLICATE_FOUND")
                        End If
                        RegisterXref = Nothing
                        RaiseEvent OnRegister(Me, EventArgs.Empty)
                    End If
                End If
            Finally
                If Not IsDisposed Then Poll.Start()
            End Try
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Poll.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class
End Namespace
