Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Makes self-signed certificates with Mono.Security (Mono's CertificateRequest throws
''' PlatformNotSupportedException).
''' </summary>
Public Class CertificateCreator
    ''' <summary>
    ''' A 2048-bit RSA certificate signed with its own key (SHA-256), with that private key. As on
    ''' Windows, where the key stays in a machine key container, the key is also kept in Mono's
    ''' machine key store under the certificate's thumbprint, where a binding (netsh) looks for it.
    ''' Mono verifies certificates (X509Certificate2.Verify, Find with validOnly) against its
    ''' new-format list of trusted roots, which X509Store.Add to Root does not fill, so the
    ''' certificate goes there too: once the caller adds it to Root it is found as valid, as on
    ''' Windows.
    ''' </summary>
    Public Shared Function CreateSelfSignCertificate(ByVal Subject As X500DistinguishedName, ByVal NotBefore As Date, ByVal NotAfter As Date) As X509Certificate2
        ' Mono's TLS (btls) fails to load some private keys one of whose numbers begins with a zero
        ' byte (about one key in a hundred), whose certificate then serves no HTTPS: such a key is
        ' made again.
        Dim Key As RSACryptoServiceProvider
        Dim Numbers As RSAParameters
        Do
            Key = New RSACryptoServiceProvider(2048)
            Numbers = Key.ExportParameters(True)
        Loop While {Numbers.D, Numbers.P, Numbers.Q, Numbers.DP, Numbers.DQ, Numbers.InverseQ}.Any(Function(n) n(0) = 0)
        Dim Builder As New Mono.Security.X509.X509CertificateBuilder(3)
        Dim Serial() As Byte = Guid.NewGuid.ToByteArray
        Serial(0) = Serial(0) And &H7F 'A positive serial number.
        Builder.SerialNumber = Serial
        Builder.SubjectName = Subject.Name
        Builder.IssuerName = Subject.Name
        Builder.NotBefore = NotBefore.ToUniversalTime
        Builder.NotAfter = NotAfter.ToUniversalTime
        Builder.SubjectPublicKey = Key
        Builder.Hash = "SHA256"
        ' The key identifier tells this certificate from others of the same subject when Mono looks
        ' for the root that verifies it.
        Dim KeyID As New Mono.Security.X509.Extensions.SubjectKeyIdentifierExtension
        KeyID.Identifier = SHA1.Create.ComputeHash(Key.ExportParameters(False).Modulus)
        Builder.Extensions.Add(KeyID)
        Dim AuthorityKeyID As New Mono.Security.X509.Extensions.AuthorityKeyIdentifierExtension
        AuthorityKeyID.Identifier = KeyID.Identifier
        Builder.Extensions.Add(AuthorityKeyID)
        Dim RawData() As Byte = Builder.Sign(Key)
        Dim Cert As New X509Certificate2(RawData)
        KeepPrivateKey(Cert.Thumbprint, Key)
        Trust(Cert)
        Return Cert.CopyWithPrivateKey(Key)
    End Function

    ''' <summary>
    ''' Writes the certificate (PEM) to Mono's new-format trusted roots, a folder of files named by
    ''' the OpenSSL hash of the subject: SHA-1 of the name with each text value trimmed, its inner
    ''' white space made one space, lower case and UTF-8; the first 4 bytes, little-endian, in hex.
    ''' The suffix is the first free one (.0, .1, ...), so certificates of one subject all stay
    ''' trusted (Mono's own X509StoreManager.NewLocalMachine writes only .0).
    ''' </summary>
    Private Shared Sub Trust(ByVal Cert As X509Certificate2)
        Dim Name As New Mono.Security.ASN1(Cert.SubjectName.RawData)
        Dim Canon As New IO.MemoryStream
        For i As Integer = 0 To Name.Count - 1
            Dim RDN As New Mono.Security.ASN1(&H31)
            For j As Integer = 0 To Name(i).Count - 1
                Dim AVA As New Mono.Security.ASN1(&H30)
                Dim Value As Mono.Security.ASN1 = Name(i)(j)(1)
                Dim Text As String = Nothing
                Select Case Value.Tag
                    Case &HC, &H12, &H13, &H14, &H16, &H1A 'UTF8, Numeric, Printable, T61, IA5, Visible
                        Text = System.Text.Encoding.UTF8.GetString(Value.Value)
                    Case &H1E 'BMP
                        Text = System.Text.Encoding.BigEndianUnicode.GetString(Value.Value)
                    Case &H1C 'Universal
                        Text = New System.Text.UTF32Encoding(True, False).GetString(Value.Value)
                End Select
                If Not IsNothing(Text) Then
                    Text = String.Join(" ", Text.Split({" "c, vbTab, vbLf, vbVerticalTab, vbFormFeed, vbCr}, StringSplitOptions.RemoveEmptyEntries)).ToLowerInvariant
                    Value = New Mono.Security.ASN1(&HC, System.Text.Encoding.UTF8.GetBytes(Text))
                End If
                AVA.Add(Name(i)(j)(0))
                AVA.Add(Value)
                RDN.Add(AVA)
            Next
            Canon.Write(RDN.GetBytes, 0, RDN.GetBytes.Length)
        Next
        Dim Hash As String = BitConverter.ToUInt32(SHA1.Create.ComputeHash(Canon.ToArray), 0).ToString("x8")
        Dim Folder As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), ".mono", "new-certs", "Trust")
        Dim Base64 As String = Convert.ToBase64String(Cert.RawData)
        Dim Pem As New System.Text.StringBuilder("-----BEGIN CERTIFICATE-----" & vbLf)
        For i As Integer = 0 To Base64.Length - 1 Step 64
            Pem.Append(Base64.Substring(i, Math.Min(64, Base64.Length - i)) & vbLf)
        Next
        Pem.Append("-----END CERTIFICATE-----" & vbLf)
        Dim Suffix As Integer = 0
        Do While IO.File.Exists(IO.Path.Combine(Folder, Hash & "." & Suffix))
            Suffix += 1
        Loop
        IO.Directory.CreateDirectory(Folder)
        IO.File.WriteAllText(IO.Path.Combine(Folder, Hash & "." & Suffix), Pem.ToString)
    End Sub

    ''' <summary>
    ''' Takes the certificate out of Mono's new-format trusted roots again: every file there that
    ''' holds it, whatever its suffix.
    ''' </summary>
    Friend Shared Sub Untrust(ByVal Cert As X509Certificate2)
        Dim Folder As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), ".mono", "new-certs", "Trust")
        If Not IO.Directory.Exists(Folder) Then Return
        For Each File As String In IO.Directory.GetFiles(Folder)
            If String.Concat(IO.File.ReadAllLines(File)).Contains(Convert.ToBase64String(Cert.RawData)) Then IO.File.Delete(File)
        Next
    End Sub

    ''' <summary>
    ''' Keeps a private key in Mono's machine key store under the thumbprint of its certificate, as
    ''' X509KeyStorageFlags.MachineKeySet Or PersistKeySet do on Windows (Mono ignores them). A
    ''' certificate without a key (a CA certificate in a PFX) has nothing to keep.
    ''' </summary>
    Friend Shared Sub KeepPrivateKey(ByVal Thumbprint As String, ByVal Key As RSA)
        If IsNothing(Key) Then Return
        Dim Params As New CspParameters
        Params.KeyContainerName = Thumbprint
        Params.Flags = CspProviderFlags.UseMachineKeyStore
        Dim Kept As New RSACryptoServiceProvider(Params)
        Kept.ImportParameters(Key.ExportParameters(True))
        Kept.PersistKeyInCsp = True
    End Sub
End Class
