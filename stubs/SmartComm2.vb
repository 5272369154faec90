' Stand-in for the card printer SDK (SmartComm2.dll declarations): one encoder "SMART-51 USB" is
' attached while the folder named by VIC_DEVICE_DIR exists; the card in it is idp.txt there, its
' three magnetic tracks one per line, written by a mag write and read back by a mag read.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Global.TalteVio
    Public Class SmartComm2
        Private Const DeviceDesc As String = "SMART-51 USB"
        Private Const ErrorNoDevice As Integer = &H80000001
        Private Shared Tracks As String() = {"", "", ""}
        Private Shared ReadTracks As String() = {"", "", ""}

        Public Enum BaudRate
            Auto = 0
        End Enum
        Public Enum DataBits
            Auto = 0
        End Enum
        Public Enum MovePosition
            CardFeedToReadWritePosition = 1
        End Enum
        Public Enum mOption
            JisType2 = 2
        End Enum

        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
        Public Structure SMART_PRINTER_ITEM
            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=128)> Public desc As Char()
        End Structure

        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
        Public Structure SMART_PRINTER_LIST
            Public n As Integer
            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public item As SMART_PRINTER_ITEM()
        End Structure

        Private Shared Function CardFile() As String
            Return Path.Combine(Environment.GetEnvironmentVariable("VIC_DEVICE_DIR") & "", "idp.txt")
        End Function

        Public Shared Function SmartComm_GetDeviceList2(ByVal pDeviceList As IntPtr) As Integer
            Dim List As New SMART_PRINTER_LIST
            ReDim List.item(15)
            For i As Integer = 0 To 15
                List.item(i).desc = New Char(127) {}
            Next
            If Directory.Exists(Environment.GetEnvironmentVariable("VIC_DEVICE_DIR") & "") Then
                List.n = 1
                DeviceDesc.CopyTo(0, List.item(0).desc, 0, DeviceDesc.Length)
            End If
            Marshal.StructureToPtr(List, pDeviceList, False)
            Return 0
        End Function

        Public Shared Function SmartDCL_OpenDevice2(ByVal pHDevice As IntPtr, ByVal pName As IntPtr, ByVal Baud As BaudRate, ByVal Bits As DataBits) As Integer
            If pName = IntPtr.Zero OrElse Marshal.PtrToStringUni(pName) <> DeviceDesc OrElse Not Directory.Exists(Environment.GetEnvironmentVariable("VIC_DEVICE_DIR") & "") Then Return ErrorNoDevice
            Marshal.WriteInt32(pHDevice, 1)
            Return 0
        End Function

        ''' <summary>
        ''' Answers success without a device in this stub, as do CardIn, Move, SBSEnd and
        ''' CloseDevice, while the SDK drives the encoder and returns its error code.
        ''' </summary>
        Public Shared Function SmartComm_SBSStart(ByVal hDevice As Integer) As Integer
            Return 0
        End Function

        Public Shared Function SmartComm_CardIn(ByVal hDevice As Integer) As Integer
            Return 0
        End Function

        Public Shared Function SmartComm_Move(ByVal hDevice As Integer, ByVal Position As MovePosition) As Integer
            Return 0
        End Function

        Public Shared Function SmartComm_MagSetAllBuffer(ByVal hDevice As Integer, ByVal T1 As Integer, ByVal Buf1 As IntPtr, ByVal Len1 As Integer, ByVal T2 As Integer, ByVal Buf2 As IntPtr, ByVal Len2 As Integer, ByVal T3 As Integer, ByVal Buf3 As IntPtr, ByVal Len3 As Integer) As Integer
            Tracks = {Marshal.PtrToStringAnsi(Buf1, Len1), Marshal.PtrToStringAnsi(Buf2, Len2), Marshal.PtrToStringAnsi(Buf3, Len3)}
            Return 0
        End Function

        ''' <summary>
        ''' Opt and Verify are ignored in this stub: the three tracks from the last MagSetAllBuffer
        ''' go to the card file unchecked.
        ''' </summary>
        Public Shared Function SmartComm_MagWriteAction(ByVal hDevice As Integer, ByVal Opt As mOption, ByVal Verify As Integer) As Integer
            File.WriteAllLines(CardFile, Tracks)
            Return 0
        End Function

        Public Shared Function SmartComm_MagReadAction(ByVal hDevice As Integer, ByVal Opt As mOption) As Integer
            ' Opt is ignored here, and a missing card file throws instead of returning an error
            ' code as the SDK does.
            ReadTracks = File.ReadAllLines(CardFile)
            Return 0
        End Function

        Public Shared Function SmartComm_MagGetAllBuffer(ByVal hDevice As Integer, ByVal T1 As Integer, ByVal Buf1 As IntPtr, ByVal Len1 As IntPtr, ByVal T2 As Integer, ByVal Buf2 As IntPtr, ByVal Len2 As IntPtr, ByVal T3 As Integer, ByVal Buf3 As IntPtr, ByVal Len3 As IntPtr) As Integer
            Dim Bufs As IntPtr() = {Buf1, Buf2, Buf3}
            Dim Lens As IntPtr() = {Len1, Len2, Len3}
            For i As Integer = 0 To 2
                Dim Data As Byte() = System.Text.Encoding.ASCII.GetBytes(ReadTracks(i))
                Dim Count As Integer = Math.Min(Data.Length, Marshal.ReadInt32(Lens(i)) - 1)
                Marshal.Copy(Data, 0, Bufs(i), Count)
                Marshal.WriteByte(Bufs(i), Count, 0)
                Marshal.WriteInt32(Lens(i), Count)
            Next
            Return 0
        End Function

        Public Shared Function SmartComm_SBSEnd(ByVal hDevice As Integer) As Integer
            Return 0
        End Function

        Public Shared Function SmartDCL_CloseDevice(ByVal hDevice As Integer) As Integer
            Return 0
        End Function
    End Class
End Namespace
