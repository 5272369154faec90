' Stand-in for the Phidgets relay board library (Phidgets.InterfaceKit, PhidgetException).
' Board <serial> is the file phidget-<serial>.txt in the folder named by VIC_DEVICE_DIR, one
' "name=value" a line: "state=open", "state=closed" or "state=absent" (write that line to unplug
' the board: opening or switching it then raises PhidgetException), and "output<index>=True" or
' "=False" for each relay switched. No file: a board that is plugged in and off.
Imports System.IO

Namespace Global.Phidgets
    Public Class PhidgetException
        Inherits Exception
        Public Sub New(Message As String)
            MyBase.New(Message)
        End Sub
    End Class

    Public Class InterfaceKit
        Public ReadOnly outputs As New InterfaceKitDigitalOutputCollection(Me)
        Friend BoardFile As String 'Nothing while the board is not open.

        Public Sub open(serialNumber As Integer)
            Dim DeviceDir As String = Environment.GetEnvironmentVariable("VIC_DEVICE_DIR")
            If String.IsNullOrEmpty(DeviceDir) Then DeviceDir = Path.Combine(Path.GetTempPath, "vic-devices")
            Directory.CreateDirectory(DeviceDir)
            BoardFile = Path.Combine(DeviceDir, "phidget-" & serialNumber & ".txt")
            WriteBoard("state", "open")
        End Sub

        Public Sub close()
            If IsNothing(BoardFile) Then Exit Sub
            WriteBoard("state", "closed")
            BoardFile = Nothing
        End Sub

        ''' <summary>
        ''' Sets one line of the board's file, keeping the others; an absent board raises.
        ''' </summary>
        Friend Sub WriteBoard(Name As String, Value As String)
            If IsNothing(BoardFile) Then Throw New PhidgetException("Phidget not physically attached")
            SyncLock GetType(InterfaceKit)
                Dim Lines As New List(Of String)
                If File.Exists(BoardFile) Then Lines.AddRange(File.ReadAllLines(BoardFile))
                If Lines.Contains("state=absent") Then
                    BoardFile = Nothing
                    Throw New PhidgetException("Phidget not physically attached")
                End If
                Dim At As Integer = Lines.FindIndex(Function(Line) Line.StartsWith(Name & "="))
                If At < 0 Then Lines.Add(Name & "=" & Value) Else Lines(At) = Name & "=" & Value
                File.WriteAllLines(BoardFile, Lines)
            End SyncLock
        End Sub
    End Class

    Public Class InterfaceKitDigitalOutputCollection
        Private ReadOnly Kit As InterfaceKit

        Friend Sub New(iKit As InterfaceKit)
            Kit = iKit
        End Sub

        Public WriteOnly Property Item(index As Integer) As Boolean
            Set(value As Boolean)
                Kit.WriteBoard("output" & index, value.ToString)
            End Set
        End Property
    End Class
End Namespace
