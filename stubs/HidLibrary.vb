' Stand-in for the USB HID library (HidLibrary): a device with vendor id VVVV and product id PPPP
' (hex) is attached while hid-VVVV-PPPP.bin exists in the folder named by VIC_DEVICE_DIR; what is
' written to it is appended to that file.
Imports System.IO

Namespace Global.HidLibrary
    Public Class HidDevices
        Public Shared Function Enumerate(ByVal VendorId As Integer, ByVal ParamArray ProductIds As Integer()) As IEnumerable(Of HidDevice)
            Dim Found As New List(Of HidDevice)
            For Each ProductId As Integer In ProductIds
                Dim DevicePath As String = Path.Combine(Environment.GetEnvironmentVariable("VIC_DEVICE_DIR") & "", "hid-" & VendorId.ToString("x4") & "-" & ProductId.ToString("x4") & ".bin")
                If File.Exists(DevicePath) Then Found.Add(New HidDevice(DevicePath))
            Next
            Return Found
        End Function
    End Class

    Public Class HidDevice
        Implements IDisposable
        Private ReadOnly DevicePath As String
        Private Handle As FileStream

        Friend Sub New(ByVal iDevicePath As String)
            DevicePath = iDevicePath
        End Sub

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return File.Exists(DevicePath)
            End Get
        End Property

        Public Sub OpenDevice()
            Handle = New FileStream(DevicePath, FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
        End Sub

        Public Function Write(ByVal Data As Byte()) As Boolean
            If IsNothing(Handle) Then Return False
            Handle.Write(Data, 0, Data.Length)
            Handle.Flush()
            Return True
        End Function

        Public Sub CloseDevice()
            If Not IsNothing(Handle) Then Handle.Close()
            Handle = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            CloseDevice()
        End Sub
    End Class
End Namespace
