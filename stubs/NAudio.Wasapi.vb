' Stand-in for NAudio's Windows audio output (WasapiOut, which needs the Windows audio COM
' objects): what is played is written to sound.wav in the folder named by VIC_DEVICE_DIR.
Imports System.IO
Imports System.Threading
Imports NAudio.CoreAudioApi

Namespace Global.NAudio.Wave
    Public Class WasapiOut
        Implements IDisposable
        Private Source As IWaveProvider
        Private Player As Thread
        Private Stopping As Boolean
        Public Property PlaybackState As PlaybackState = PlaybackState.Stopped
        Public Event PlaybackStopped As EventHandler(Of StoppedEventArgs)

        ' With no sound device the default endpoint is not found, as the real one answers.
        Public Sub New(ByVal ShareMode As AudioClientShareMode, ByVal UseEventSync As Boolean, ByVal Latency As Integer)
            If Not Directory.Exists(Environment.GetEnvironmentVariable("VIC_DEVICE_DIR") & "") Then Throw New Runtime.InteropServices.COMException("Element not found.", &H80070490)
        End Sub

        Public Sub Init(ByVal WaveProvider As IWaveProvider)
            Source = WaveProvider
        End Sub

        Public Sub Play()
            Stopping = False
            PlaybackState = PlaybackState.Playing
            Player = New Thread(AddressOf PlayAll)
            Player.Start()
        End Sub

        ' The device takes the sound as it plays: a buffer of a tenth of a second at a time.
        Private Sub PlayAll()
            Using Device As New WaveFileWriter(Path.Combine(Environment.GetEnvironmentVariable("VIC_DEVICE_DIR"), "sound.wav"), Source.WaveFormat)
                Dim Buffer As Byte() = New Byte(Source.WaveFormat.AverageBytesPerSecond \ 10 \ Source.WaveFormat.BlockAlign * Source.WaveFormat.BlockAlign - 1) {}
                Dim Count As Integer = Source.Read(Buffer, 0, Buffer.Length)
                While Count > 0 And Not Stopping
                    Device.Write(Buffer, 0, Count)
                    Thread.Sleep(100)
                    Count = Source.Read(Buffer, 0, Buffer.Length)
                End While
            End Using
            PlaybackState = PlaybackState.Stopped
            RaiseEvent PlaybackStopped(Me, New StoppedEventArgs())
        End Sub

        Public Sub [Stop]()
            Stopping = True
            If Not IsNothing(Player) Then Player.Join()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            [Stop]()
        End Sub
    End Class
End Namespace
