Imports System.Net
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.RegularExpressions

' The CERTIFICATES plug-in as a request reaches it. A binding is the pair of files Mono's
' HttpListener reads for a port (written by the netsh stand-in); the tests use their own ports.
Public Class CertificatesTests
    ''' <summary>
    ''' Both are the tests' own ports, different from the two configured SSL ports, so the ADDCERT
    ''' and BINDCERT tests never overwrite the bindings that IMPORTPFX writes there.
    ''' </summary>
    Private Const ExeSslPort As Integer = 27981 'jaldanix.vic.exe.sslport and .svc.sslport in App.config
    Private Const SvcSslPort As Integer = 27983
    Private Const PortA As Integer = 27985
    Private Const PortB As Integer = 27986

    ''' <summary>
    ''' Runs one CERTIFICATES command through a request and returns its result from the log.
    ''' </summary>
    Private Shared Function Run(Cmd As String, ParamArray Params() As String) As String
        ' The command and its parameters are joined with '|' and URL-encoded once before going out
        ' as cmd1; the answer comes from the log, not from the response.
        Ask("cmd1=" & WebUtility.UrlEncode(String.Join("|", {"CERTIFICATES", Cmd}.Concat(Params))))
        Return LastResult(Cmd)
    End Function

    Private Shared Function LastResult(Cmd As String) As String
        ' Singleline lets the lazy Result group run across line breaks, and the lookahead ends it
        ' before whitespace followed by a tab and '[', or at the end of the log. The last match is
        ' taken, so the latest run of the command wins; if nothing was logged, the index is -1 and
        ' the lookup throws, failing the test.
        Dim Found As MatchCollection = Regex.Matches(LogText(), "Target:CERTIFICATES; Command:" & Cmd & "; Command Elapsed Time: [^;]*; Result:(.*?)(?=\s*\t\[|\s*$)", RegexOptions.Singleline)
        Return Found(Found.Count - 1).Groups(1).Value
    End Function

    Private Shared Function BindingFile(Port As Integer, Ext As String) As String
        ' The certificate (.cer) and private key (.pvk) files for a port sit under the user's
        ' ApplicationData in .mono/httplistener, named by the port number; Ext carries the leading
        ' dot.
        Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ".mono", "httplistener", Port & Ext)
    End Function

    ''' <summary>
    ''' The thumbprint of the certificate bound to the port, or "" when none is.
    ''' </summary>
    Private Shared Function BoundTo(Port As Integer) As String
        ' With no .cer file the port counts as unbound, and the empty string lets tests compare
        ' directly after an unbind or delete.
        If Not IO.File.Exists(BindingFile(Port, ".cer")) Then Return ""
        Return New X509Certificate2(BindingFile(Port, ".cer")).Thumbprint
    End Function

    Private Shared Function InStore(Name As StoreName, Thumbprint As String) As Boolean
        Dim Store As New X509Store(Name, StoreLocation.LocalMachine)
        Store.Open(OpenFlags.ReadOnly)
        ' Assigning to the function name sets the result and still lets Close run afterwards; with
        ' validOnly False, a certificate counts even if its chain is not trusted.
        InStore = Store.Certificates.Find(X509FindType.FindByThumbprint, Thumbprint, False).Count > 0
        Store.Close()
    End Function

    ''' <summary>
    ''' Removes what a test made: the certificate from the machine stores, its kept key, the bindings.
    ''' </summary>
    Private Shared Sub Forget(Thumbprint As String, ParamArray Ports() As Integer)
        ' Both LocalMachine stores are searched because the tests find ADDCERT's certificate in
        ' Root and IMPORTPFX's in My; a store without a match removes nothing.
        For Each Name As StoreName In {StoreName.Root, StoreName.My}
            Dim Store As New X509Store(Name, StoreLocation.LocalMachine)
            Store.Open(OpenFlags.ReadWrite)
            ' Find returns its own collection, so removing certificates from the store inside this
            ' loop does not disturb the iteration.
            For Each Cert As X509Certificate2 In Store.Certificates.Find(X509FindType.FindByThumbprint, Thumbprint, False)
                Store.Remove(Cert)
            Next
            Store.Close()
        Next
        ' The key container is named by the thumbprint in the machine key store; opening it with
        ' PersistKeyInCsp False and then calling Clear deletes the persisted key.
        Dim Container As New CspParameters With {.KeyContainerName = Thumbprint, .Flags = CspProviderFlags.UseMachineKeyStore}
        Dim Key As New RSACryptoServiceProvider(Container) With {.PersistKeyInCsp = False}
        Key.Clear()
        ' Each file in the machine-wide .mono/new-certs/Trust folder is loaded and deleted when
        ' its thumbprint matches; GetFiles throws if that folder does not exist.
        For Each File As String In IO.Directory.GetFiles(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), ".mono", "new-certs", "Trust"))
            If New X509Certificate2(File).Thumbprint = Thumbprint Then IO.File.Delete(File)
        Next
        ' File.Delete does not throw for a missing file, so ports that were never bound, or that a
        ' test already unbound, pass through without error.
        For Each Port As Integer In Ports
            IO.File.Delete(BindingFile(Port, ".cer"))
            IO.File.Delete(BindingFile(Port, ".pvk"))
        Next
    End Sub

    <Fact>
    Public Sub AddCertServesHttpsOnThePort()
        Assert.Equal("OK", Run("ADDCERT", "localhost", CStr(PortA)))
        ' The thumbprint is read from the .cer that ADDCERT wrote, because the command itself
        ' answers only OK.
        Dim Thumbprint As String = BoundTo(PortA)
        Try
            Assert.True(InStore(StoreName.Root, Thumbprint))
            Port()
            Assert.Equal("", Frm.HTTPListener.StartHTTPListener("https://*:" & PortA & "/", False))
            Dim Request As HttpWebRequest = WebRequest.Create("https://localhost:" & PortA & "/app/?callback=cb")
            ' The server certificate is accepted only when its hash equals the bound thumbprint,
            ' so a successful response proves the listener served exactly that certificate,
            ' whatever the name or chain checks would say.
            Request.ServerCertificateValidationCallback = Function(s, c, ch, e) c.GetCertHashString = Thumbprint
            Using Response As WebResponse = Request.GetResponse, Reader As New IO.StreamReader(Response.GetResponseStream)
                Assert.Equal("cb({""success"":true});", Reader.ReadToEnd)
            End Using
        Finally
            ' The listener is stopped by port number, given as text, before Forget deletes the
            ' binding files and the certificate.
            Frm.HTTPListener.StopHTTPListener(CStr(PortA))
            Forget(Thumbprint, PortA)
        End Try
    End Sub

    <Fact>
    Public Sub ListCertsNamesTheLocalhostCertificates()
        Run("ADDCERT", "localhost", CStr(PortA))
        Dim Thumbprint As String = BoundTo(PortA)
        Try
            Assert.Contains("CN=localhost", Run("LISTCERTS"))
        Finally
            Forget(Thumbprint, PortA)
        End Try
    End Sub

    <Fact>
    Public Sub UnbindCertRemovesTheBinding()
        Run("ADDCERT", "localhost", CStr(PortA))
        Dim Thumbprint As String = BoundTo(PortA)
        Try
            ' Unbinding removes only the port's files; the certificate staying in Root is what
            ' separates UNBINDCERT from DELCERT.
            Assert.Equal("OK", Run("UNBINDCERT", CStr(PortA)))
            Assert.Equal("", BoundTo(PortA))
            Assert.True(InStore(StoreName.Root, Thumbprint))
        Finally
            Forget(Thumbprint, PortA)
        End Try
    End Sub

    <Fact>
    Public Sub BindCertByThumbprintBindsAnotherPort()
        Run("ADDCERT", "localhost", CStr(PortA))
        Dim Thumbprint As String = BoundTo(PortA)
        Try
            ' BINDCERT finds the certificate by thumbprint alone and binds PortB; the .pvk check
            ' shows that the private key is written as well, not just the certificate.
            Assert.Equal("OK", Run("BINDCERT", Thumbprint, CStr(PortB)))
            Assert.Equal(Thumbprint, BoundTo(PortB))
            Assert.True(IO.File.Exists(BindingFile(PortB, ".pvk")))
        Finally
            ' Both ports are passed so that the bindings on PortA and PortB are both deleted.
            Forget(Thumbprint, PortA, PortB)
        End Try
    End Sub

    <Fact>
    Public Sub DelCertUnbindsAndRemovesTheCertificate()
        Run("ADDCERT", "localhost", CStr(PortA))
        Dim Thumbprint As String = BoundTo(PortA)
        Try
            Assert.Equal("OK", Run("DELCERT", Thumbprint, CStr(PortA)))
            Assert.Equal("", BoundTo(PortA))
            Assert.False(InStore(StoreName.Root, Thumbprint))
        Finally
            Forget(Thumbprint, PortA)
        End Try
    End Sub

    <Fact>
    Public Sub DelCertLeavesTheCertificateUntrusted()
        Run("ADDCERT", "localhost", CStr(PortA))
        ' The certificate is loaded from the binding file before DELCERT deletes that file, so it
        ' can still be checked afterwards.
        Dim Cert As New X509Certificate2(BindingFile(PortA, ".cer"))
        Try
            ' Verify passing here and failing after DELCERT shows that DELCERT removes whatever
            ' made the chain trusted.
            Assert.True(Cert.Verify())
            Run("DELCERT", Cert.Thumbprint, CStr(PortA))
            Assert.False(Cert.Verify())
        Finally
            Forget(Cert.Thumbprint, PortA)
        End Try
    End Sub

    <Fact>
    Public Sub ImportPfxWithNoParametersBindsTheShippedPfxToTheConfiguredPorts()
        ' The path is relative to the test's working folder, so the expected thumbprint comes from
        ' whatever certificate that file holds.
        Dim Thumbprint As String = New X509Certificate2("misc/viclocalhost.pfx", "<pfx-password>").Thumbprint
        Try
            Assert.Equal("OK", Run("IMPORTPFX"))
            Assert.True(InStore(StoreName.My, Thumbprint))
            Assert.Equal(Thumbprint, BoundTo(ExeSslPort))
            Assert.Equal(Thumbprint, BoundTo(SvcSslPort))
            ' A file with its password goes to the same ports.
            Forget(Thumbprint, ExeSslPort, SvcSslPort)
            Assert.Equal("OK", Run("IMPORTPFX", IO.Path.GetFullPath("misc/viclocalhost.pfx"), "<pfx-password>"))
            ' The bindings were just forgotten, so these asserts pass only if the
            ' file-and-password form writes them again.
            Assert.Equal(Thumbprint, BoundTo(ExeSslPort))
            Assert.Equal(Thumbprint, BoundTo(SvcSslPort))
        Finally
            Forget(Thumbprint, ExeSslPort, SvcSslPort)
        End Try
    End Sub

    ''' <summary>
    ''' A blob comes in the third parameter's VarBlob, from an AppServer routine (the stand-in reads
    ''' <folder>/<routine>.xml); a first parameter with no text means the placeholder password.
    ''' </summary>
    <Fact>
    Public Sub ImportPfxFromABlobBindsItsCertificate()
        Dim Blob() As Byte = IO.File.ReadAllBytes("misc/viclocalhost.pfx")
        Dim Thumbprint As String = New X509Certificate2(Blob, "<pfx-password>").Thumbprint
        ' The folder has a fixed name and is created if it is missing; the Finally block deletes
        ' it with its contents.
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath, "vic-certificates-appserver")
        IO.Directory.CreateDirectory(Folder)
        ' Every vicCmd and Params row shares this Identifier and the empty session columns, which
        ' ties the three parameters to the one IMPORTPFX command.
        Dim Row As String = "<Identifier>1</Identifier><SessionID></SessionID><SubSessionID></SubSessionID>"
        ' Parameter 1 has no VarChar, parameter 2 holds PortB as text, and parameter 3 holds the
        ' pfx bytes as base64 in VarBlob.
        IO.File.WriteAllText(IO.Path.Combine(Folder, "importpfx.xml"), "<Cmds><vicCmd>" & Row & "<cOrder>1</cOrder><CmdGroup>Main</CmdGroup><CmdProcessed>false</CmdProcessed><CmdResultMsg></CmdResultMsg><Target>CERTIFICATES</Target><Cmd>IMPORTPFX</Cmd></vicCmd>" &
            "<Params>" & Row & "<pOrder>1</pOrder></Params><Params>" & Row & "<pOrder>2</pOrder><VarChar>" & PortB & "</VarChar></Params>" &
            "<Params>" & Row & "<pOrder>3</pOrder><VarBlob>" & Convert.ToBase64String(Blob) & "</VarBlob></Params></Cmds>")
        Try
            ' The routine named after '|' in cmd1 matches the importpfx.xml written into the
            ' appserver folder.
            Ask("session=certs&appserver=" & WebUtility.UrlEncode(Folder) & "&cmd1=" & WebUtility.UrlEncode("|importpfx"))
            Assert.Equal("OK", LastResult("IMPORTPFX"))
            ' PortB had no binding before, so a binding to the pfx's thumbprint shows that the
            ' certificate came from the blob.
            Assert.Equal(Thumbprint, BoundTo(PortB))
        Finally
            Forget(Thumbprint, PortB)
            IO.Directory.Delete(Folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub ImportPfxWithAWrongPasswordGivesAnError()
        ' A port number is passed where the password goes, so the pfx cannot be opened and the
        ' result starts with 'Error - '.
        Assert.StartsWith("Error - ", Run("IMPORTPFX", IO.Path.GetFullPath("misc/viclocalhost.pfx"), CStr(PortB)))
        ' This check shows that a failed import leaves no binding for the port.
        Assert.Equal("", BoundTo(PortB))
    End Sub
End Class
