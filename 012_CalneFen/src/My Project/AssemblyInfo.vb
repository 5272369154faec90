' The assembly's GUID; MainClass.GetAppID hands it to netsh as the appid of an HTTPS binding.
<Assembly: System.Runtime.InteropServices.Guid("d1e749bb-b865-4926-8b9b-330d0bd2722a")>
