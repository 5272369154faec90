// Helper of stubs/netsh.exe (stand-in for netsh.exe): binds a certificate to a port the way Mono's HttpListener finds it.
using System.IO;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;

string Port = null, Hash = null;
foreach (string Arg in Args) {
    string[] KeyValue = Arg.Split(new char[] { '=' }, 2);
    if (KeyValue.Length < 2) continue;
    if (KeyValue[0].ToLower() == "ipport") Port = KeyValue[1].Substring(KeyValue[1].LastIndexOf(':') + 1);
    if (KeyValue[0].ToLower() == "certhash") Hash = KeyValue[1].ToUpper();
}
string Verb = Args.Length > 2 && Args[0].ToLower() == "http" && Args[2].ToLower() == "sslcert" ? Args[1].ToLower() : "";
int PortNumber;
if ((Verb != "add" && Verb != "delete") || !int.TryParse(Port, out PortNumber) || (Verb == "add" && String.IsNullOrEmpty(Hash))) {
    Console.WriteLine("The parameter is incorrect.");
    Environment.Exit(87);
}
string Dir = Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ".mono"), "httplistener");
string CerFile = Path.Combine(Dir, PortNumber + ".cer"), PvkFile = Path.Combine(Dir, PortNumber + ".pvk");
if (Verb == "delete") {
    if (!File.Exists(CerFile)) {
        Console.WriteLine("SSL Certificate deletion failed, Error: 2\nThe system cannot find the file specified.");
        Environment.Exit(2);
    }
    File.Delete(CerFile);
    File.Delete(PvkFile);
    Console.WriteLine("SSL Certificate successfully deleted");
    Environment.Exit(0);
}
if (File.Exists(CerFile)) {
    Console.WriteLine("SSL Certificate add failed, Error: 183\nCannot create a file when that file already exists.");
    Environment.Exit(183);
}
X509Certificate2 Cert = null;
foreach (StoreName Name in new StoreName[] { StoreName.My, StoreName.Root, StoreName.CertificateAuthority, StoreName.TrustedPeople, StoreName.AuthRoot }) {
    X509Store Store = new X509Store(Name, StoreLocation.LocalMachine);
    Store.Open(OpenFlags.ReadOnly);
    X509Certificate2Collection Found = Store.Certificates.Find(X509FindType.FindByThumbprint, Hash, false);
    Store.Close();
    if (Found.Count > 0) { Cert = Found[0]; break; }
}
RSACryptoServiceProvider Key = null;
if (Cert != null) {
    CspParameters Container = new CspParameters();
    Container.KeyContainerName = Hash;
    Container.Flags = CspProviderFlags.UseMachineKeyStore | CspProviderFlags.UseExistingKey;
    try { Key = new RSACryptoServiceProvider(Container); } catch (CryptographicException) { }
}
if (Key == null) {
    Console.WriteLine("SSL Certificate add failed, Error: 1312\nA specified logon session does not exist. It may already have been terminated.");
    Environment.Exit(1312);
}
Directory.CreateDirectory(Dir);
File.WriteAllBytes(CerFile, Cert.RawData);
Mono.Security.Authenticode.PrivateKey Pvk = new Mono.Security.Authenticode.PrivateKey();
Pvk.RSA = Key;
Pvk.Save(PvkFile);
Console.WriteLine("SSL Certificate successfully added");
