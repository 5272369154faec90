Imports System.Transactions
Imports System.Net
Imports Progress.Open4GL.Proxy
Imports Progress.Open4GL
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security


''' <summary>
''' Checks a server certificate against the host being contacted. OverrideValidation hooks
''' OnValidateCertificate into ServicePointManager and RemoveOverrideValidation unhooks it. While it
''' is hooked, it judges every HTTPS request in the process, not only the AppServer one.
''' </summary>
Public Class SSLValidator
Implements IDisposable
    ''' <summary>
    ''' When True, each outcome is written through LogItMsgCallBack, with level 1 for rejections and
    ''' level 3 for successes. GetOpenAPIobj sets it from its DisplayErrors argument.
    ''' </summary>
    Public DisplayMsg As Boolean = True

    ''' <summary>
    ''' The checks run in order and the first failure returns False: chain errors or a missing
    ''' certificate, then a host match by CN and then by Subject Alternative Name, then the
    ''' framework's name-mismatch flag, then the validity dates. Any exception also gives False.
    ''' sender is late-bound and must expose Address.Host.
    ''' </summary>
    Private Function OnValidateCertificate(sender As Object, certificate As X509Certificate2, chain As X509Chain, sslPolicyErrors As SslPolicyErrors) As Object
        Try
            ' Only the chain and not-available bits are tested here, so a certificate flagged only
            ' with RemoteCertificateNameMismatch passes this point and is rejected further down.
            If (sslPolicyErrors And (SslPolicyErrors.RemoteCertificateChainErrors Or SslPolicyErrors.RemoteCertificateNotAvailable)) <> SslPolicyErrors.None Then
                If DisplayMsg = True Then
                    LogItMsgCallBack(1, "Certificate Chain Not Trusted:" & sslPolicyErrors.ToString())
                End If
                Return False
            End If

            Dim MatchFound As Boolean = False

            ' Subject is split on every comma, so a comma inside a quoted DN value also splits
            ' that value.
            Dim SubjectParts() As String = certificate.Subject.Split(",")

            For Each DNRecord As String In SubjectParts
                If DNRecord.Split("=").Length >= 2 AndAlso DNRecord.Split("=")(0).Trim.ToUpper = "CN" Then
                    If sender.Address.Host.ToUpper Like DNRecord.Split("=")(1).ToUpper Then
                        MatchFound = True
                        If DisplayMsg = True Then
                            LogItMsgCallBack(3, "Certificate Validation..." & certificate.Subject)
                        End If
                        Exit For
                    End If
                End If
            Next
            'If match on just CN then jump the code below
            If MatchFound = False Then
                ' Runs only when no CN matched. Format(False) renders the SAN extension as one
                ' comma-separated line, such as "DNS Name=a.com, DNS Name=b.com". Each entry with
                ' exactly one "=" and key "DNS NAME" is compared to the host case-insensitively
                ' and exactly, with no wildcards, unlike the CN test. The extension is found by
                ' its FriendlyName text.
                Dim extEnu As X509ExtensionEnumerator = certificate.Extensions.GetEnumerator()
                While extEnu.MoveNext()
                    Dim asn As New AsnEncodedData(extEnu.Current.Oid, extEnu.Current.RawData)
                    If extEnu.Current.Oid.FriendlyName = "Subject Alternative Name" Then
                        For Each SplitVal As String In asn.Format(False).Split(",")
                            If SplitVal.Split("=").Count = 2 Then
                                If SplitVal.Split("=")(0).Trim.ToUpper = "DNS NAME" Then
                                    If sender.Address.Host.ToUpper.Trim = SplitVal.Split("=")(1).Trim.ToUpper Then
                                        MatchFound = True
                                        If DisplayMsg = True Then
                                            LogItMsgCallBack(3, "Certificate Validation Using Subject Alt Name..." & SplitVal.Split("=")(1).Trim)
                                        End If
                                        ' This leaves only the inner For Each; the While keeps
                                        ' walking the remaining extensions, but MatchFound stays
                                        ' True.
                                        Exit For
                                    End If
                                End If
                            End If
                        Next
                    End If
                End While
            End If
            ' Or evaluates both sides, so a framework-reported name mismatch rejects the
            ' certificate even after a CN or SAN match succeeded here.
            If MatchFound = False Or (sslPolicyErrors And SslPolicyErrors.RemoteCertificateNameMismatch) <> SslPolicyErrors.None Then
                If DisplayMsg = True Then
                    LogItMsgCallBack(1, "Certificate Does not Match Site name Host or any Alt Subject Names:" & sender.Address.Host & " Certificate Subject:" & certificate.Subject)
                End If
                Return False
            End If

            ' The date strings are formatted and parsed back by CDate in the current culture and
            ' compared with local Now. A certificate is rejected at the exact moment it becomes
            ' effective (<=) and at the exact moment it expires (>=).
            If Now <= CDate(certificate.GetEffectiveDateString) Then
                If DisplayMsg = True Then
                    LogItMsgCallBack(1, "Certificate Not Valid Until:" & certificate.GetEffectiveDateString)
                End If
                Return False
            End If

            If Now >= CDate(certificate.GetExpirationDateString) Then
                If DisplayMsg = True Then
                    LogItMsgCallBack(1, "Certificate Expired:" & certificate.GetExpirationDateString)
                End If
                Return False
            End If

        Catch ex As Exception
            If DisplayMsg = True Then
                LogItMsgCallBack(1, "Certificate Validation Error:" & ex.Message)
            End If
            Return False
        End Try
        ' Reached only when no check returned False and nothing threw.
        If DisplayMsg = True Then
            LogItMsgCallBack(3, "Certificate Validation...OK")
        End If
        Return True
    End Function

    ''' <summary>
    ''' Installs the callback for the whole process. Expect100Continue is also a global setting. Any
    ''' exception while setting them is swallowed without a log.
    ''' </summary>
    Public Sub OverrideValidation()
        Try
            'Added in 3.0.7
            ServicePointManager.ServerCertificateValidationCallback = AddressOf OnValidateCertificate
            ServicePointManager.Expect100Continue = True
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Setting the callback to Nothing removes whatever callback is installed, including one set by
    ''' other code.
    ''' </summary>
    Public Sub RemoveOverrideValidation()
        Try
            'Added in 3.0.7
            ServicePointManager.ServerCertificateValidationCallback = Nothing
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Holds no resources; it only sets disposedValue, so repeated calls do nothing further.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
            End If
        End If
        disposedValue = True
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)

    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

#End Region

End Class

Public Class CreateConnection
    ''' <summary>
    ''' Shared by all callers, so only one thread at a time changes the global certificate callback,
    ''' protocol set and timeout and builds a new connection pool.
    ''' </summary>
    Private Shared VThreadSyncObject As New Object

    Friend Sub New()

    End Sub

    ''' <summary>
    ''' Returns an OpenAPIStrct with the session's connection string and an AppServer object. It
    ''' first reuses an object that the shared session table already holds for the same connection
    ''' string. A new connection is built, with NewObj set, only when none usable is found. It
    ''' returns Nothing when there is no session ID or session table, or when no connection string
    ''' can be found anywhere.
    ''' </summary>
    Public Shared Function GetOpenAPIobj(ByVal ParentObj As Object, ByVal DisplayErrors As Boolean) As OpenAPIStrct

        Dim Tmp As New OpenAPIStrct

        Dim ServerConnection As Connection = Nothing
        Dim RunSSLChk As New SSLValidator
        Dim SessionTable As DataTable = Nothing
        Dim Rows() As DataRow = Nothing
        Dim ConnectStrRows() As DataRow = Nothing
        Dim Holdmyobject As Object = Nothing

        Try
            ' The session table comes from the UI thread's HttpListener when there is one,
            ' otherwise from ParentObj.ParentObj. All of these members are late-bound.
            If IsNothing(ParentObj.UIThread.HttpListener) = True Then
                SessionTable = ParentObj.ParentObj.GetSessionTable
            Else
                SessionTable = ParentObj.UIThread.HttpListener.GetSessionTable
            End If

            If IsNothing(ParentObj.SessionID()) Or IsNothing(SessionTable) Then Return Nothing
            ' Locks the table object itself. The creation branch locks the same object when it
            ' marks rows, so lookups and marking never interleave.
            SyncLock SessionTable
                Using ts As New TransactionScope
                    ' Single quotes are doubled, so a session ID of a'b becomes the filter literal
                    ' 'a''b'. A missing row throws; the catch below logs it as 0-0097, and
                    ' creation then falls back to the default connection string because
                    ' ConnectionStr is still empty.
                    Rows = SessionTable.Select("SessionID = '" & CStr(ParentObj.SessionID()).Replace("'", "''") & "'")
                    If IsNothing(Rows) = False And Rows.Count > 0 Then
                        Tmp.ConnectionStr = Rows(0)("ConnectStr")
                    Else
                        Throw New Exception("JALDANIX Exception Error message(3): Connection String Has Not been Properly Intialized for This Session ID.") 'Added in 2.0.52
                    End If

                    'OK search for a connectionobj for this connectionstring
                    ConnectStrRows = SessionTable.Select("ConnectStr = '" & Tmp.ConnectionStr.Replace("'", "''") & "'")
                    ' When several rows share the connection string, the last row with a non-null
                    ' ConnectionObj wins.
                    For Each row As DataRow In ConnectStrRows
                        If IsDBNull(row("ConnectionObj")) = False And IsNothing(row("ConnectionObj")) = False Then
                            Tmp.OpenAPIObj = row("ConnectionObj")
                        End If
                    Next
                    ' Copies the found object into sibling rows that have none, so later sessions
                    ' with the same string find it directly.
                    If IsNothing(Tmp.OpenAPIObj) = False Then
                        For Each row As DataRow In ConnectStrRows
                            If IsDBNull(row("ConnectionObj")) = True Or IsNothing(row("ConnectionObj")) = True Then
                                row("ConnectionObj") = Tmp.OpenAPIObj
                            End If
                        Next
                    End If

                    ' This second pass overwrites Tmp.OpenAPIObj with the object of each matching
                    ' row in turn. Rows flagged ConnectionUsed have their object checked, and it
                    ' is cleared if its session is unavailable. Because the loop goes on, the
                    ' final value comes from the last matching row.
                    For Each SessionRow As DataRow In SessionTable.Rows
                        If SessionRow("ConnectStr") = Tmp.ConnectionStr And IsDBNull(SessionRow("ConnectionObj")) = False Then
                            Tmp.OpenAPIObj = SessionRow("ConnectionObj")
                            If IsDBNull(SessionRow("ConnectionUsed")) = False Then
                                If SessionRow("ConnectionUsed") Then
                                    'Added this IF in 2.0.50 - 
                                    'On this situation connectionobj is NOT 'nothing' but isSessionAvailable=false, bug condition,
                                    'set it to nothing so a new connection/session is created for further activities. 
                                    Try
                                        ' The throws exist only to reach the Catch. It logs 0-0093
                                        ' and clears the object so that a new connection is built
                                        ' below.
                                        If IsNothing(Tmp.OpenAPIObj) = False Then
                                            If CType(Tmp.OpenAPIObj, ProObject).isSessionAvailable = False Then
                                                Throw New Exception("JALDANIX Exception Error message(2): OpenApiObj is NOT 'nothing', isSessionAvailable=false")
                                            End If
                                        Else
                                            Throw New Exception("JALDANIX Exception Error message(2): OpenApiObj is 'nothing'")
                                        End If
                                    Catch ex As Exception
                                        Call ParentObj.LogItMsg(1, "0-0093", ex)
                                        Tmp.OpenAPIObj = Nothing
                                    End Try
                                End If
                            End If
                        End If
                    Next
                    ts.Complete()
                End Using
            End SyncLock

        Catch ex As Exception
            ParentObj.LogItMsg(1, "0-0097", ex)
        End Try

        'Create a new openapi connection object
        If IsNothing(Tmp.OpenAPIObj) = True Then
            Try
                ' If the type name of ParentObj.ParentObj ends in ".HTTP", the default string is
                ' read from ParentObj. Otherwise it is read from ParentObj.MainClassObj. The
                ' session's own string always takes priority, and the default only fills an empty
                ' one.
                If ParentObj.ParentObj.GetType.ToString Like "*.HTTP" Then
                    If Tmp.ConnectionStr = "" And ParentObj.AppServerConnection.ConnectStr = "" Then
                        ParentObj.LogItMsg(3, "Registry Startup Not Used - AppServer Connection String Empty.")
                        Return Nothing
                    End If

                    If Tmp.ConnectionStr = "" Then
                        Tmp.ConnectionStr = ParentObj.AppServerConnection.ConnectStr
                    End If
                Else
                    If Tmp.ConnectionStr = "" And ParentObj.MainClassObj.AppServerConnection.ConnectStr = "" Then
                        ParentObj.LogItMsg(3, "Registry Startup Not Used - AppServer Connection String Empty.")
                        Return Nothing
                    End If

                    If Tmp.ConnectionStr = "" Then
                        Tmp.ConnectionStr = ParentObj.MainClassObj.AppServerConnection.ConnectStr
                    End If
                End If


                SyncLock VThreadSyncObject
                    ' ToUpper is needed because Like is case-sensitive under binary compare. For
                    ' https URLs, the validator and the TLS 1.0/1.1/1.2 protocol set are installed
                    ' before the pool is opened. The validator is removed after the object is
                    ' built, but the protocol setting stays.
                    If Tmp.ConnectionStr.ToUpper Like "HTTPS://*" Then
                        RunSSLChk.DisplayMsg = DisplayErrors
                        RunSSLChk.OverrideValidation()
                        'Added in 3.0.7 - Protocol TLS1.1 and TLS1.2 are more secure, however if are not closest to the SERVER version.
                        System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
                    End If

                    If Not IsNothing(Tmp.OpenAPIObj) Then
                        CType(Tmp.OpenAPIObj, ProObject).Dispose()
                        Tmp.OpenAPIObj = Nothing
                    End If

                    If Not IsNothing(ServerConnection) Then
                        ServerConnection.Dispose()
                        ServerConnection = Nothing
                    End If

                    ' Sets 86400 seconds, or 24 hours, globally for the runtime before each new
                    ' connection.
                    RunTimeProperties.SetIntProperty("PROGRESS.Session.HttpTimeout", 86400)

                    ServerConnection = New Progress.Open4GL.Proxy.Connection(Tmp.ConnectionStr,
                                                                     "<APPSERVER_USER_ID>",
                                                                     "<APPSERVER_PASSWORD>",
                                                                     "")
                    ServerConnection.WaitIfBusy = True
                    ServerConnection.SessionModel = 1
                    ServerConnection.InitialConnections = 1
                    ServerConnection.MinConnections = 0
                    ServerConnection.MaxConnections = 0
                    ServerConnection.SocketTimeout = 0
                    ServerConnection.IdleConnectionTimeout = 12
                    ServerConnection.ConnectionLifetime = 14

                    ' NewObj marks the object as freshly built. Nothing here writes it into any
                    ' ConnectionObj cell.
                    Tmp.OpenAPIObj = New OpenAppObject(ServerConnection, "")
                    Tmp.NewObj = True
                    If Tmp.ConnectionStr.ToUpper Like "HTTPS://*" Then
                        RunSSLChk.RemoveOverrideValidation()
                        RunSSLChk.Dispose()
                    End If
                    ' Only rows that already hold an object for this string are flagged
                    ' ConnectionUsed, so the next lookup of those rows checks isSessionAvailable
                    ' on their stored object.
                    SyncLock SessionTable
                        For Each SessionRow As DataRow In SessionTable.Rows
                            If SessionRow("ConnectStr") = Tmp.ConnectionStr And IsDBNull(SessionRow("ConnectionObj")) = False Then
                                SessionRow("ConnectionUsed") = True
                            End If
                        Next
                    End SyncLock
                    ' The hash code identifies which pool instance a later log line refers to.
                    ParentObj.LogitMsg(3, "Created Session-Free Connection Pool for AppServer " & Tmp.ConnectionStr & " (HashCode:" & Tmp.OpenAPIObj.GetHashCode.ToString & ")")
                End SyncLock
            Catch ex As Exception
                ' After a failure, any partial object and connection are released, and Tmp is
                ' returned with ConnectionStr set but OpenAPIObj Nothing. Callers therefore get a
                ' non-Nothing result without a usable object.
                ParentObj.LogitMsg(1, "Error! in 'CreateConnection.GetOpenAPIobj' for Appserver Connection:" & Tmp.ConnectionStr & " Error Msg:" & ex.Message)

                Try

                    If Not IsNothing(Tmp.OpenAPIObj) Then
                        CType(Tmp.OpenAPIObj, ProObject).Dispose()
                        Tmp.OpenAPIObj = Nothing
                    End If
                    If Not IsNothing(ServerConnection) Then
                        ServerConnection.ReleaseConnection()
                        ServerConnection.Dispose()
                    End If
                    ServerConnection = Nothing
                    Tmp.OpenAPIObj = Nothing
                Catch ex2 As Exception
                    Tmp.OpenAPIObj = Nothing
                End Try
            End Try
        End If
        'Returns the available object.
        Return Tmp
    End Function

End Class
