Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Threading

' The camera (IMAGING) through requests, each test with its own thread name (its own Imaging).
' The camera is camera.jpg in VIC_DEVICE_DIR; a test takes it away at its end, which stops the
' frames of every running capture.
Public Class ImagingTests
    Private Function CameraFile() As String
        Return Path.Combine(DeviceDir, "camera.jpg")
    End Function

    ''' <summary>
    ''' Puts a face of the shade (an ellipse 60x80) on a white ground before the camera (or into the file).
    ''' </summary>
    Private Sub Camera(Shade As Color, Optional FileName As String = Nothing)
        ' The 160x120 ground with a 60x80 ellipse at 50,20 puts the ellipse's center at 80,60, the
        ' picture's center pixel, which is the one Shows reads.
        Using Picture As New Bitmap(160, 120), g As Graphics = Graphics.FromImage(Picture)
            g.Clear(Color.White)
            g.FillEllipse(New SolidBrush(Shade), 50, 20, 60, 80)
            ' If FileName is Nothing, the picture goes to the camera file. It is saved as JPEG
            ' whatever the name's extension.
            Picture.Save(If(FileName, CameraFile), Imaging.ImageFormat.Jpeg)
        End Using
    End Sub

    Private Sub CameraGone()
        ' Deleting the camera file ends every running capture.
        File.Delete(CameraFile)
        ' The 300 ms sleep gives running captures time to stop before the next test.
        Thread.Sleep(300)
    End Sub

    Private Function Run(ThreadName As String, ParamArray Cmds() As String) As String
        Dim Query As String = "thread=" & ThreadName
        For i As Integer = 0 To Cmds.Length - 1
            ' Each command gets the IMAGING| target and is numbered cmd1, cmd2 and so on, in the
            ' order given.
            Query &= "&cmd" & (i + 1) & "=" & WebUtility.UrlEncode("IMAGING|" & Cmds(i))
        Next
        Return Ask(Query)
    End Function

    ''' <summary>
    ''' True when the picture's center pixel is near the shade (JPEG changes it a little).
    ''' </summary>
    Private Function Shows(Picture As Image, Shade As Color) As Boolean
        Try
            ' Only the center pixel is read; Picture.Width \ 2 is 80 for a 160-wide frame.
            Dim Pixel As Color = CType(Picture, Bitmap).GetPixel(Picture.Width \ 2, Picture.Height \ 2)
            ' The three channel differences are summed. Blue (0,0,255) read as (3,2,250) gives
            ' 3+2+5=10, which is under 60 and so a match.
            Return Math.Abs(CInt(Pixel.R) - Shade.R) + Math.Abs(CInt(Pixel.G) - Shade.G) + Math.Abs(CInt(Pixel.B) - Shade.B) < 60
        Catch ex As Exception
            ' A missing image, one that is not a Bitmap, or one in use counts as no match, so
            ' WaitFor keeps polling.
            Return False
        End Try
    End Function

    Private Function FileShows(FileName As String, Shade As Color, Size As Size) As Boolean
        Try
            ' The bytes are read into memory first, so the Bitmap does not hold the file while the
            ' program may still write it.
            Using Picture As New Bitmap(New MemoryStream(File.ReadAllBytes(FileName)))
                Return Picture.Size = Size AndAlso Shows(Picture, Shade)
            End Using
        Catch ex As Exception
            ' A file that is missing or only half written gives False, and WaitFor tries again.
            Return False
        End Try
    End Function

    <Fact>
    Public Sub SnapWritesTheImageFileAndShowsIt()
        Dim Photo As String = Path.Combine(DeviceDir, "snap.jpg")
        File.Delete(Photo)
        Camera(Color.Blue)
        Try
            ' IMAGEFILE must come before SNAP so the photo goes to this test's file.
            Run("snap", "IMAGEFILE|" & Photo, "SNAP")
            ' The saved photo must keep the camera's 160x120 size and show blue.
            WaitFor(Function() FileShows(Photo, Color.Blue, New Size(160, 120)))
            ' The same photo must also appear in the window's captured box.
            WaitFor(Function() Shows(Frm.CapturedImage.Image, Color.Blue))
            ' The log must record SNAP with the result OK.
            WaitFor(Function() LogText.Contains("Command:SNAP;") AndAlso LastResult("SNAP") = "OK")
        Finally
            CameraGone()
        End Try
    End Sub

    <Fact>
    Public Sub PreviewShowsTheCameraFrames()
        Camera(Color.Red)
        Try
            Run("preview", "PREVIEW")
            WaitFor(Function() Shows(Frm.CameraImage.Image, Color.Red))
            ' Rewriting the camera file while the preview runs must show up as a new frame in
            ' CameraImage.
            Camera(Color.Green)
            WaitFor(Function() Shows(Frm.CameraImage.Image, Color.Green))
        Finally
            CameraGone()
        End Try
    End Sub

    <Fact>
    Public Sub StreamSendsJpegPartsToTheClient()
        Camera(Color.Blue)
        Try
            ' This request has no callback because the answer is a multipart stream, not text.
            Dim Request As HttpWebRequest = WebRequest.Create("http://localhost:" & Port() & "/app/?thread=stream&cmd1=" & WebUtility.UrlEncode("IMAGING|STREAM|MJPEG"))
            Request.Timeout = 10000
            Using Response As WebResponse = Request.GetResponse(), Body As Stream = Response.GetResponseStream()
                Assert.StartsWith("multipart/x-mixed-replace", Response.ContentType)
                Dim Head As New System.Text.StringBuilder
                ' The part header is read one byte at a time up to its blank line, so no JPEG byte
                ' is consumed with it.
                Do Until Head.ToString.EndsWith(vbCrLf & vbCrLf)
                    Head.Append(Chr(Body.ReadByte()))
                Loop
                Assert.StartsWith("--myboundary" & vbCrLf & "Content-Type: image/jpeg" & vbCrLf, Head.ToString)
                ' The array is sized from the Content-Length header; a length of 5000 gives
                ' Jpeg(4999), which is 5000 bytes.
                Dim Jpeg(CInt(Head.ToString.Split({"Content-Length: "}, StringSplitOptions.None)(1).Trim) - 1) As Byte
                Dim Read As Integer = 0
                ' Read may return fewer bytes than asked, so the loop runs until the whole JPEG is
                ' in.
                Do While Read < Jpeg.Length
                    Read += Body.Read(Jpeg, Read, Jpeg.Length - Read)
                Loop
                Using Frame As New Bitmap(New MemoryStream(Jpeg))
                    Assert.True(Shows(Frame, Color.Blue))
                End Using
                ' After the JPEG comes CR LF, then the "-" that begins the next boundary.
                Assert.Equal(13, Body.ReadByte())
                Assert.Equal(10, Body.ReadByte())
                Assert.Equal(AscW("-"c), Body.ReadByte()) 'The next part follows at once.
            End Using
        Finally
            CameraGone()
        End Try
    End Sub

    <Fact>
    Public Sub SuspendShowsTheSuspendImageAndStopsFramesUnsuspendResumes()
        Camera(Color.Red)
        Try
            Run("suspend", "PREVIEW")
            WaitFor(Function() Shows(Frm.CameraImage.Image, Color.Red))
            Run("suspend", "SUSPEND")
            ' The suspend picture is recognized by its size, that of misc/suspend.bmp.
            WaitFor(Function() Frm.CameraImage.Image.Size = Image.FromFile("misc/suspend.bmp").Size)
            Camera(Color.Green)
            ' A green camera frame has 500 ms to arrive. The box must still show the suspend
            ' picture, so frames have stopped.
            Thread.Sleep(500)
            Assert.Equal(Image.FromFile("misc/suspend.bmp").Size, Frm.CameraImage.Image.Size)
            Run("suspend", "UNSUSPEND")
            ' UNSUSPEND must bring live frames back, now green.
            WaitFor(Function() Shows(Frm.CameraImage.Image, Color.Green))
        Finally
            CameraGone()
        End Try
    End Sub

    <Fact>
    Public Sub SizeCommandsResizeThePictureBoxes()
        Run("sizes", "CAMERAW|300", "PHOTOH|150")
        ' CAMERAW sets the camera box width to 300 and PHOTOH sets the captured box height to 150.
        ' The captured box then sits 310 pixels right of the camera box, 10 past its width.
        WaitFor(Function() Frm.CameraImage.Width = 300 And Frm.CapturedImage.Height = 150 And Frm.CapturedImage.Left = Frm.CameraImage.Left + 310)
    End Sub

    <Fact>
    Public Sub CropFaceShowsTheFileInTheCapturedBox()
        Dim Face As String = Path.Combine(DeviceDir, "face.png")
        Using Picture As New Bitmap(100, 80), g As Graphics = Graphics.FromImage(Picture)
            g.Clear(Color.Orange)
            ' The face file is plain orange at 100x80, with no face in it.
            Picture.Save(Face, Imaging.ImageFormat.Png)
        End Using
        Run("crop", "CROPFACE|" & Face)
        ' Without facial recognition, CROPFACE shows the file unchanged at its own 100x80.
        WaitFor(Function() Frm.CapturedImage.Image.Size = New Size(100, 80) And Shows(Frm.CapturedImage.Image, Color.Orange))
        WaitFor(Function() LogText.Contains("Command:CROPFACE;") And LogText.Contains("; Result:OK"))
        ' With facial recognition the face is cut out of the file, no camera running.
        Camera(Color.Purple, Face)
        ' The face size is set before USEFACIALREC and CROPFACE. The cut is then 60x80, the
        ' ellipse's own size, so its center is purple.
        Run("crop", "PHOTOW|60", "PHOTOH|80", "USEFACIALREC|YES", "CROPFACE|" & Face)
        WaitFor(Function() Frm.CapturedImage.Image.Size = New Size(60, 80) And Shows(Frm.CapturedImage.Image, Color.Purple))
    End Sub

    <Fact>
    Public Sub SnapWithFacialRecognitionCropsThePhotoAroundTheFace()
        Dim Photo As String = Path.Combine(DeviceDir, "face-snap.jpg")
        File.Delete(Photo)
        Camera(Color.Purple)
        Try
            ' PHOTOW and PHOTOH must come before SNAP so the saved photo is cut to 60x80 around
            ' the face.
            Run("faces", "PHOTOW|60", "PHOTOH|80", "USEFACIALREC|YES", "IMAGEFILE|" & Photo, "SNAP")
            WaitFor(Function() FileShows(Photo, Color.Purple, New Size(60, 80)))
        Finally
            CameraGone()
        End Try
    End Sub

    <Fact>
    Public Sub SnapWithNoCameraFileSaysSoAndWritesNothing()
        Dim Photo As String = Path.Combine(DeviceDir, "nocam.jpg")
        File.Delete(Photo)
        ' Removing the camera file leaves no camera for SNAP.
        CameraGone()
        Run("nocam", "IMAGEFILE|" & Photo, "SNAP")
        ' SNAP is logged with the capture error rather than OK.
        WaitFor(Function() LogText.Contains("Command:SNAP;") And LogText.Contains("Result:Error: Unable to create capture from camera 0"))
        ' A failed SNAP writes no photo file.
        Assert.False(File.Exists(Photo))
    End Sub
End Class
