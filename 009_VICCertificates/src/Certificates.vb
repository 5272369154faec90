Imports System.Security.Cryptography.X509Certificates

Public Class Certificates : Implements IDisposable
    ''' <summary>
    ''' Late-bound parent given to the constructor; all logging and the app id used in bindings go
    ''' through it.
    ''' </summary>
    Friend MainClassObj As Object
    Private disposedValue As Boolean

    Sub New(ByVal iParentObj As Object)
        Try
            MainClassObj = iParentObj
            ' The first argument is 3 here and 1 in every error handler below, where a code string
            ' and the exception follow.
            MainClassObj.LogitMsg(3, "New Certificates Class Created")
        Catch ex As Exception
            MainClassObj.LogItMsg(1, "1-0001", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Removes every whitespace character and double quote so each value stays one token on the
    ''' netsh command line, e.g. " 8443 " becomes "8443". Nothing or DBNull gives "".
    ''' </summary>
    Private Shared Function CmdArg(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return String.Concat(CStr(value).Where(Function(ch) Not Char.IsWhiteSpace(ch) AndAlso ch <> """"c))
    End Function
    ''' <summary>
    ''' Rows are read from their "VarChar" column, or "VarBlob" for the IMPORTPFX file bytes. The
    ''' command name is upper-cased, so it matches in any case. An unknown command, or a failure in
    ''' ADDCERT, DELCERT, BINDCERT, UNBINDCERT or LISTCERTS, returns "". Only IMPORTPFX reports its
    ''' error text.
    ''' </summary>
    Public Function ProcessCmd(ByVal Cmd As String, ByVal Params() As DataRow) As String
        Dim pOut As String = ""
        If My.User.IsInRole(ApplicationServices.BuiltInRole.Administrator) = True Then
            Select Case Cmd.ToUpper
                Case "ADDCERT"
                    Try
                        ' Row 0 is a comma list of certificate names and row 1 a comma list of
                        ' ports. The string AddCert returns is passed straight back.
                        pOut = AddCert(Params(0)("VarChar"), Params(1)("VarChar"), MainClassObj.GetAppID)
                    Catch ex As Exception
                        MainClassObj.LogItMsg(1, "1-0002", ex)
                    End Try
                Case "DELCERT"
                    Try
                        ' DelCert and BindCert catch and log their own exceptions, so "OK" is
                        ' returned here even when they failed inside.
                        DelCert(Params(0)("VarChar"), Params(1)("VarChar"))
                        pOut = "OK"
                    Catch ex As Exception
                        MainClassObj.LogItMsg(1, "1-0003", ex)
                    End Try
                Case "BINDCERT"
                    Try
                        BindCert(Params(0)("VarChar"), Params(1)("VarChar"), MainClassObj.GetAppID)
                        pOut = "OK"
                    Catch ex As Exception
                        MainClassObj.LogItMsg(1, "1-0004", ex)
                    End Try
                Case "UNBINDCERT"
                    Try
                        ' Row 0 holds one port. The call waits for netsh to exit, but its exit
                        ' code is not checked, so "OK" follows whether or not a binding existed.
                        Shell("netsh.exe http delete sslcert ipport=0.0.0.0:" & CmdArg(Params(0)("VarChar")), AppWinStyle.Hide, True)
                        pOut = "OK"
                    Catch ex As Exception
                        MainClassObj.LogItMsg(1, "1-0005", ex)
                    End Try
                Case "LISTCERTS"
                    Try
                        ' Scans the My and then the Root store. It keeps subject names that
                        ' contain the computer name up to its first dot, or "localhost", and joins
                        ' them with vbCr. For "HOST1.corp" the pattern is "*HOST1*". A certificate
                        ' present in both stores is listed twice.
                        Dim store As New X509Store(StoreName.My, StoreLocation.LocalMachine)
                        store.Open(OpenFlags.ReadOnly)
                        pOut = ""
                        For Each cert As X509Certificate2 In store.Certificates
                            If cert.SubjectName.Name Like "*" & My.Computer.Name.Split(".")(0) & "*" Or cert.SubjectName.Name Like "*localhost*" Then
                                If pOut = "" Then
                                    pOut = cert.SubjectName.Name
                                Else
                                    pOut = pOut & vbCr & cert.SubjectName.Name
                                End If
                            End If
                        Next
                        store.Close()
                        store = New X509Store(StoreName.Root, StoreLocation.LocalMachine)
                        store.Open(OpenFlags.ReadOnly)
                        For Each cert As X509Certificate2 In store.Certificates
                            If cert.SubjectName.Name Like "*" & My.Computer.Name.Split(".")(0) & "*" Or cert.SubjectName.Name Like "*localhost*" Then
                                If pOut = "" Then
                                    pOut = cert.SubjectName.Name
                                Else
                                    pOut = pOut & vbCr & cert.SubjectName.Name
                                End If
                            End If
                        Next
                        store.Close()
                    Catch ex As Exception
                        MainClassObj.LogItMsg(1, "1-0008", ex)
                    End Try
                Case "IMPORTPFX"
                    Try
                        Dim certs = New X509Certificate2Collection()
                        Dim CertBlob() As Byte = Nothing
                        Dim Ports() As String = Nothing
                        ' Ports is a comma list in the second row when the first names no file (else that
                        ' row is the password). When it is DBNull or not given, the two ports come
                        ' from app settings. Integer.Parse throws if a setting is missing or not numeric,
                        ' and the catch then returns "Error - " plus the message.
                        If Params.Count > 1 AndAlso IsDBNull(Params(0)("VarChar")) AndAlso IsDBNull(Params(1)("VarChar")) = False Then
                            Ports = Params(1)("VarChar").Split(",")
                        Else
                            Ports = New String(1) {}
                            Ports(0) = CStr(Integer.Parse(System.Configuration.ConfigurationManager.AppSettings("jaldanix.vic.exe.sslport").ToString))
                            Ports(1) = CStr(Integer.Parse(System.Configuration.ConfigurationManager.AppSettings("jaldanix.vic.svc.sslport").ToString))
                        End If
                        Dim CertFile As String
                        Dim CertPass As String
                        ' With no rows, the default file is resolved relative to the current
                        ' working directory.
                        If Params.Count = 0 Then
                            CertFile = "misc\viclocalhost.pfx"
                            CertPass = "<pfx-password>"
                            certs.Import(CertFile, CertPass, X509KeyStorageFlags.MachineKeySet Or X509KeyStorageFlags.Exportable Or X509KeyStorageFlags.PersistKeySet)
                        ElseIf IsDBNull(Params(0)("VarChar")) Then
                            CertFile = "misc\viclocalhost.pfx"
                            CertPass = "<pfx-password>"
                        Else
                            CertFile = Params(0)("VarChar")
                            CertPass = Params(1)("VarChar")
                        End If
                        ' With a third row, the certificate bytes come from its VarBlob column and
                        ' are decrypted with row 1's password. The file name is not used. The
                        ' flags keep the private key in the machine key store, persisted and
                        ' exportable.
                        If Params.Count <= 2 Then
                            certs.Import(CertFile, CertPass, X509KeyStorageFlags.MachineKeySet Or X509KeyStorageFlags.Exportable Or X509KeyStorageFlags.PersistKeySet)
                        Else
                            CertBlob = Params(2)("VarBlob")
                            certs.Import(CertBlob, CertPass, X509KeyStorageFlags.MachineKeySet Or X509KeyStorageFlags.Exportable Or X509KeyStorageFlags.PersistKeySet)
                        End If
                        Dim pStore As X509Store
                        pStore = New X509Store(StoreName.AuthRoot, StoreLocation.LocalMachine)

                        pStore = New X509Store(StoreName.My, StoreLocation.LocalMachine)
                        pStore.Open(OpenFlags.ReadWrite)
                        ' Every certificate in the PFX, including any chain certificates, is added
                        ' to My and bound to every port. Each binding deletes the previous one, so
                        ' the last certificate in the collection holds each port. For a leaf
                        ' followed by its CA, the ports end up on the CA.
                        For Each cert As X509Certificate2 In certs
                            pStore.Add(cert)
                            CertificateCreator.KeepPrivateKey(cert.Thumbprint, cert.PrivateKey) 'Mono ignores PersistKeySet.
                            For i As Integer = 0 To Ports.Length - 1
                                Shell("netsh.exe http delete sslcert ipport=0.0.0.0:" & CmdArg(Ports(i)), AppWinStyle.Hide, True)
                                Shell("netsh.exe http add sslcert ipport=0.0.0.0:" & CmdArg(Ports(i)) & " certhash=" & cert.GetCertHashString & " appid=" & CmdArg(MainClassObj.GetAppID), AppWinStyle.Hide, True)
                            Next
                        Next
                        pStore.Close()
                        ' Clear only empties the in-memory collection; the certificates added to
                        ' My stay there.
                        certs.Clear()
                        pOut = "OK"
                    Catch ex As Exception
                        pOut = "Error - " & ex.Message
                        MainClassObj.LogItMsg(1, "1-0010", ex)
                    End Try
                Case Else
            End Select

        Else
            pOut = "User Not Administrator"
        End If

        Return pOut
    End Function
    ''' <summary>
    ''' Searches only the LocalMachine Root store. A value containing "=" is matched as a subject
    ''' distinguished name, e.g. "CN=host1"; any other value is matched as a thumbprint. The True
    ''' argument returns only certificates that pass validation. If nothing matches, no binding
    ''' changes and no error is logged. With several matches, each port ends bound to the last one.
    ''' </summary>
    Public Sub BindCert(ByVal CertHashOrName As String, ByVal PortList As String, ByVal AppID As String)
        Try
            Dim Ports() As String = PortList.Split(",")
            Dim pStore As New X509Store(StoreName.Root, StoreLocation.LocalMachine)
            pStore.Open(OpenFlags.ReadOnly)
            Dim certs As X509Certificate2Collection
            If CertHashOrName.Contains("=") Then
                certs = pStore.Certificates.Find(X509FindType.FindBySubjectDistinguishedName, CertHashOrName, True)
            Else
                certs = pStore.Certificates.Find(X509FindType.FindByThumbprint, CertHashOrName, True)
            End If

            For Each cert As X509Certificate2 In certs
                For i As Integer = 0 To Ports.Length - 1
                    Shell("netsh.exe http delete sslcert ipport=0.0.0.0:" & CmdArg(Ports(i)), AppWinStyle.Hide, True)
                    Shell("netsh.exe http add sslcert ipport=0.0.0.0:" & CmdArg(Ports(i)) & " certhash=" & cert.GetCertHashString & " appid=" & CmdArg(AppID), AppWinStyle.Hide, True)
                Next
            Next
        Catch ex As Exception
            MainClassObj.LogItMsg(1, "1-0006", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Creates one self-signed certificate per comma-separated name, adds it to Root and binds it
    ''' to every listed port. With names "a,b", each port ends bound to b's certificate. Returns
    ''' "OK", or "Error" after logging. Certificates already added before a failure stay in the
    ''' store and stay bound.
    ''' </summary>
    Public Function AddCert(ByVal CertList As String, ByVal PortList As String, ByVal AppID As String) As String
        Try
            Dim Cert As X509Certificate2
            Dim Certs() As String = CertList.Split(",")
            Dim Ports() As String = PortList.Split(",")
            Dim FinalName As String


            Dim pStore As New X509Store(StoreName.Root, StoreLocation.LocalMachine)
            pStore.Open(OpenFlags.ReadWrite)
            For Each strCertName As String In Certs
                ' Determine if we need to use the computername/domain, or just localhost
                FinalName = strCertName
                ' Names starting with "<MachineName" are placeholders. "<MachineNameNoDomain>"
                ' becomes the computer name before its first dot. Any other such placeholder
                ' becomes the computer name, a dot and the domain name. Names that do not start
                ' this way are used as given.
                If FinalName Like "<MachineName*" Then
                    If FinalName = "<MachineNameNoDomain>" And My.Computer.Name.Split(".").Count > 0 Then
                        FinalName = My.Computer.Name.Split(".")(0)
                    Else
                        If FinalName.ToUpper = "LOCALHOST" Then
                            FinalName = "LocalHost"
                        Else
                            Dim domain As System.Net.NetworkInformation.IPGlobalProperties = System.Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties()
                            ' For computer "HOST1" in domain "corp.example" this gives
                            ' "HOST1.corp.example".
                            FinalName = My.Computer.Name & "." & domain.DomainName
                        End If
                    End If
                End If
                ' The validity period starts one day before now and ends twenty years after it;
                ' the subject is "cn=" plus the resolved name.
                Cert = CertificateCreator.CreateSelfSignCertificate(New System.Security.Cryptography.X509Certificates.X500DistinguishedName("cn=" & FinalName), Now.AddDays(-1), Now.AddYears(20))
                pStore.Add(Cert)
                For i As Integer = 0 To Ports.Length - 1
                    Shell("netsh.exe http delete sslcert ipport=0.0.0.0:" & CmdArg(Ports(i)), AppWinStyle.Hide, True)
                    Shell("netsh.exe http add sslcert ipport=0.0.0.0:" & CmdArg(Ports(i)) & " certhash=" & Cert.GetCertHashString & " appid=" & CmdArg(AppID), AppWinStyle.Hide, True)
                Next
            Next
            pStore.Close()
            Return "OK"
        Catch ex As Exception
            MainClassObj.LogItMsg(1, "1-0007", ex)
            Return "Error"
        End Try
    End Function
    ''' <summary>
    ''' Unbinds the listed ports for each matching certificate and then removes it from Root and
    ''' from Mono's trusted roots (where ADDCERT put it too). It
    ''' then also removes matches from My, where IMPORTPFX places certificates. Only certificates
    ''' that pass validation are found.
    ''' </summary>
    Public Sub DelCert(ByVal CertHashOrName As String, ByVal PortList As String)
        Try
            Dim Ports() As String = PortList.Split(",")
            Dim pStore As New X509Store(StoreName.Root, StoreLocation.LocalMachine)
            pStore.Open(OpenFlags.ReadWrite)
            Dim certs As X509Certificate2Collection
            ' The same "=" rule as BindCert picks a distinguished-name or thumbprint search. Ports
            ' are unbound only for certificates found in Root, so with no Root match the bindings
            ' stay.
            If CertHashOrName.Contains("=") Then
                certs = pStore.Certificates.Find(X509FindType.FindBySubjectDistinguishedName, CertHashOrName, True)
            Else
                certs = pStore.Certificates.Find(X509FindType.FindByThumbprint, CertHashOrName, True)
            End If

            For Each cert As X509Certificate2 In certs
                For i As Integer = 0 To Ports.Length - 1
                    Shell("netsh.exe http delete sslcert ipport=0.0.0.0:" & CmdArg(Ports(i)), AppWinStyle.Hide, True)
                Next
                pStore.Remove(cert)
                CertificateCreator.Untrust(cert)
            Next
            ' The second pass over My removes matches but does not touch port bindings.
            pStore = New X509Store(StoreName.My, StoreLocation.LocalMachine)
            pStore.Open(OpenFlags.ReadWrite)
            If CertHashOrName.Contains("=") Then
                certs = pStore.Certificates.Find(X509FindType.FindBySubjectDistinguishedName, CertHashOrName, True)
            Else
                certs = pStore.Certificates.Find(X509FindType.FindByThumbprint, CertHashOrName, True)
            End If

            For Each cert As X509Certificate2 In certs
                pStore.Remove(cert)
            Next
        Catch ex As Exception
            MainClassObj.LogItMsg(1, "1-0009", ex)
        End Try
    End Sub
    ''' <summary>
    ''' No resources are held; disposing only sets the flag, and repeat calls have no further
    ''' effect.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        On Error Resume Next
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
