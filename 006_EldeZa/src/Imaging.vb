Imports Emgu.CV
Imports Emgu.CV.CvEnum
Imports Emgu.CV.Structure
Imports Emgu.CV.Util
Imports System.Drawing
Imports System.IO
Imports System.Xml
Imports System.Text
Imports System.Threading
Imports System.Net
Public Class Imaging
    Implements IDisposable
    Private CmdResultMsg As String = ""
    Public MainClassObj As Object


    Public Const FrameRateDelay As Int16 = 35
    Private UIThread
    Public WithEvents EventTimer As Threading.Timer = New Threading.Timer(AddressOf EventTimerCallBack, Nothing, System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)


    Public Delegate Sub MakeTopOnlyDel(ByVal OnOff As Boolean)
    Public Delegate Sub HideExeDel(ByVal OnOff As String)
    Private SizeImage As SizeImageDel = Nothing
    Private _capture As VideoCapture
    Private _HandlerCreated As Boolean
    Public ImageFileName As String
    Dim crop As Image = Nothing
    Private DoWhatWithImage As String
    Private StreamCodec As String
    Private SaveCH, SaveCW, SavePH, SavePW As Int16
    Private Suspended As Boolean
    Private UseFacialRec As Boolean = False
    Private response As HttpListenerResponse = Nothing


    Public Sub New(ByVal iMainClassObj As Object)
        Try

            MainClassObj = iMainClassObj
            UIThread = MainClassObj.parentObj.uithread
            MainClassObj.LogitMsg(3, "Imaging DLL Loading")

            SizeImage = AddressOf MainClassObj.SizeImageRelay
        Catch ex As Exception
            MainClassObj.LogItMsg(1, "7-0001", ex)
        End Try
    End Sub
    Public Function ProcessCmd(ByVal Cmd As String, ByVal Params() As DataRow) As String
        CmdResultMsg = "Error in ProcessCmd in Imaging Class"
        Select Case Cmd.ToUpper
            Case "CROPFACE"
                DoWhatWithImage = "CropFace"
                Dim IncomingPic As Image = Nothing
                IncomingPic = Image.FromFile(Params(0).Item("VarChar"))
                ProcessFrame(IncomingPic, Nothing)
                IncomingPic.Dispose()
                MainClassObj.DisplayCameraImage("CapturedImage", crop)
                CmdResultMsg = "OK"
            Case "STREAM"
                Try
                    StreamCodec = Params(0).Item("VarChar")
                    DoWhatWithImage = "Stream"
                    response = MainClassObj.HTMLContext.Response
                    response.ProtocolVersion = New Version(1, 0)
                    response.StatusCode = 200
                    response.StatusDescription = "OK"
                    response.ContentType = "multipart/x-mixed-replace;boundary=--myboundary"

                    If LoadCapture(False) = "OK" Then MainClassObj.HTMLReturned = True

                    CmdResultMsg = "OK"
                Catch ex As Exception
                    CmdResultMsg = ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace
                End Try
            Case "SUSPEND"
                Try
                    If MainClassObj.UIThread.InvokeRequired Then
                        MainClassObj.UIThread.BeginInvoke(New HideExeDel(AddressOf MainClassObj.UIThread.HideExe), New Object() {"Previous"})
                        MainClassObj.UIThread.BeginInvoke(New MakeTopOnlyDel(AddressOf MainClassObj.UIThread.MakeTopOnly), New Object() {False})
                    Else
                        MainClassObj.UIThread.HideExe("Previous")
                        MainClassObj.UIThread.MakeTopOnly(False)
                    End If

                    SyncLock EventTimer
                        Suspended = True
                        DisableEventTimer()
                    End SyncLock
                    Dim SuspendPic As Image = Image.FromFile("misc/suspend.bmp")
                    MainClassObj.DisplayCameraImage("CameraImage", SuspendPic)
                    CmdResultMsg = "OK"
                Catch ex As Exception
                    CmdResultMsg = ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace
                End Try
            Case "UNSUSPEND"
                Try

                    If MainClassObj.UIThread.InvokeRequired Then
                        MainClassObj.UIThread.BeginInvoke(New HideExeDel(AddressOf MainClassObj.UIThread.HideExe), New Object() {"MakeVisible"})
                    Else
                        MainClassObj.UIThread.HideExe("MakeVisible")
                    End If
                    Suspended = False
                    EnableEventTimer(FrameRateDelay)
                    CmdResultMsg = "OK"
                Catch ex As Exception
                    CmdResultMsg = ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace
                End Try
            Case "PREVIEW"
                Try
                    If MainClassObj.UIThread.InvokeRequired Then
                        MainClassObj.UIThread.BeginInvoke(New HideExeDel(AddressOf MainClassObj.UIThread.HideExe), New Object() {"MakeVisible"})
                        MainClassObj.UIThread.BeginInvoke(New MakeTopOnlyDel(AddressOf MainClassObj.UIThread.MakeTopOnly), New Object() {True})
                    Else
                        MainClassObj.UIThread.HideExe("MakeVisible")
                        MainClassObj.UIThread.MakeTopOnly(True)
                    End If
                    DoWhatWithImage = "Preview"
                    CmdResultMsg = LoadCapture(False)
                    Suspended = False
                    EnableEventTimer(FrameRateDelay)
                Catch ex As Exception
                    CmdResultMsg = ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace
                End Try


            Case "REMEMBER"
                Try
                    DoWhatWithImage = "Remember"
                    CmdResultMsg = LoadCapture(False)
                    Suspended = False
                    EnableEventTimer(FrameRateDelay)
                Catch ex As Exception
                    CmdResultMsg = ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace
                End Try
            Case "RECOGNIZE"
                Try
                    DoWhatWithImage = "Recognize"
                    CmdResultMsg = LoadCapture(False)
                    Suspended = False
                    EnableEventTimer(FrameRateDelay)
                Catch ex As Exception
                    CmdResultMsg = ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace
                End Try

            Case "SNAP"
                Try
                    DoWhatWithImage = "Snap"
                    CmdResultMsg = LoadCapture(True)
                Catch ex As Exception
                    CmdResultMsg = ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace
                End Try
            Case "CAMERAW", "CAMERAH", "PHOTOW", "PHOTOH"
                Try
                    CmdResultMsg = ResizePics(Cmd, Params(0).Item("VarChar"))
                Catch ex As Exception
                    CmdResultMsg = ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace
                End Try

            Case "IMAGEFILE"
                Try
                    If Params(0).Item("VarChar") = "" Then
                        'Pick a random file for the picture to be stored in
                        ImageFileName = ReplaceEnviromentVars("%temp%/" & Guid.NewGuid().ToString & ".jpg")
                        MainClassObj.LogitMsg(1, "ImageFilename passed is Blank or Unknown, Using Filename:" & ImageFileName)
                    Else
                        ImageFileName = (ReplaceEnviromentVars(Params(0).Item("VarChar")))
                    End If
                    CmdResultMsg = "OK"
                Catch ex As Exception
                    CmdResultMsg = ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace
                End Try
            Case "USEFACIALREC"

                Try
                    Dim Rec As Boolean = Params(0).Item("VarChar").ToUpper = "YES" Or Params(0).Item("VarChar").ToUpper = "TRUE"
                    If Rec AndAlso Not System.IO.File.Exists(My.Application.Info.DirectoryPath & "\cvextern.dll") Then
                        Dim ResolveEventFacial As System.ResolveEventArgs = New ResolveEventArgs("FacialRec")
                        MainClassObj.LogItMsg(2, "First Time Use of " & My.Application.Info.DirectoryPath & "\cvextern.dll Download in Progress.")
                        MainClassObj.Cmd.CurrentDomain_AssemblyResolve(Me, ResolveEventFacial)


                    End If
                    UseFacialRec = Rec
                    CmdResultMsg = "OK"

                Catch ex As Exception
                    CmdResultMsg = ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace
                End Try

        End Select
        Return CmdResultMsg
    End Function
    Public Function ResizePics(ByVal Cmd As String, ByVal Val As String) As String
        Try
            Select Case Cmd.ToUpper
                Case "CAMERAW"
                    SaveCW = CInt(Val)
                    SizeImage.Invoke(SaveCW, 0, 0, 0)
                Case "CAMERAH"
                    SaveCH = CInt(Val)
                    SizeImage.Invoke(0, SaveCH, 0, 0)
                Case "PHOTOH"
                    SavePH = CInt(Val)
                    SizeImage.Invoke(0, 0, 0, SavePH)
                Case "PHOTOW"
                    SavePW = CInt(Val)
                    SizeImage.Invoke(0, 0, SavePW, 0)

            End Select
            CmdResultMsg = "OK"
        Catch ex As Exception
            CmdResultMsg = ex.Message

        End Try
        Return CmdResultMsg
    End Function
    Public Function LoadCapture(ByVal Snap As Boolean) As String


        If Me._capture Is Nothing Then
            Try

                Me._capture = New VideoCapture
            Catch ex As NullReferenceException
                Return ex.Message & vbCrLf & ex.Source & vbCrLf & ex.StackTrace
            End Try
        End If
        If Snap And _HandlerCreated = False Then      'If we are snaping the first time, we need to process a frame to start the stream.
            CmdResultMsg = LoadCapture(False)
        End If
        If Not _capture Is Nothing Then
            If _HandlerCreated And Snap Then
                Try
                    CmdResultMsg = "Deleting ImageFile"
                    System.IO.File.Delete(ImageFileName)

                    CmdResultMsg = "No Face Detected..."
                    If Not IsNothing(UIThread.CapturedImage) Then
                        ProcessFrame(Nothing, Nothing)
                        If System.IO.File.Exists(ImageFileName) Then CmdResultMsg = "OK"
                    End If

                Catch ex As Exception
                    CmdResultMsg = ex.Message
                End Try
            Else
                Try
                    If Not _HandlerCreated Then EnableEventTimer(FrameRateDelay)
                    _HandlerCreated = True
                    CmdResultMsg = "OK"

                Catch ex As Exception
                    CmdResultMsg = ex.Message
                End Try
            End If
        End If
        Return CmdResultMsg

    End Function
    Public Sub DisableEventTimer()

        Try
            EventTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
        Catch ex As Exception
            MainClassObj.LogItMsg(1, "7-0002", ex)
        End Try

    End Sub
    Public Sub EnableEventTimer(ByVal Interval As Integer)

        Try
            If Not Suspended Then EventTimer.Change(Interval, Interval)
        Catch ex As Exception
            MainClassObj.LogItMsg(1, "7-0003", ex)
        End Try
    End Sub
    Public Sub EventTimerCallBack(ByVal StateInfo As Object)

        Try
            ' One frame at a time, and none once SUSPEND has run (it waits for a frame in flight).
            SyncLock EventTimer
                DisableEventTimer()
                If Not Suspended Then ProcessFrame(Nothing, Nothing)
                If Not Suspended Then EnableEventTimer(FrameRateDelay)
            End SyncLock
        Catch ex As Exception
            MainClassObj.LogItMsg(1, "7-0004", ex)

        End Try
    End Sub

    Private Sub ProcessFrame(ByVal sender As Object, ByVal arg As EventArgs)
        Try
            Dim Frame As Emgu.CV.Mat = If(IsNothing(sender), _capture.QueryFrame(), New Image(Of Bgr, Byte)(sender).Mat)
            Dim proc As Image(Of Bgr, Byte)
            proc = Nothing
            Dim imgFrame As Image(Of Bgr, Byte) = Frame.ToImage(Of Bgr, Byte)(False)
            Dim imgGray As Image(Of Gray, Byte) = imgFrame.Convert(Of Gray, Byte)()
            proc = imgFrame.Clone()
            crop = imgFrame.ToBitmap()
            If UseFacialRec Then
                Dim facial_features As XmlReader = New XmlTextReader(ReplaceEnviromentVars(My.Application.Info.DirectoryPath & "\haarcascade_frontalface_default.xml"))

                '-----------Create a new Cascade Classifier
                '-----------The xml file provide properties like eyes, nose, mouth, 
                '-----------smile, head, ears etc.
                Dim classifier As CascadeClassifier = New CascadeClassifier(ReplaceEnviromentVars(My.Application.Info.DirectoryPath & "\haarcascade_frontalface_default.xml"))

                Dim facesDetected As Rectangle() =
                    classifier.DetectMultiScale(imgGray, 1.1, 10, New Size(20, 20), Size.Empty)
                classifier.Dispose()
                For Each face As Rectangle In facesDetected

                    Dim newrect As Rectangle = New Rectangle

                    newrect.X = face.X - (SavePW - face.Width) / 2
                    newrect.Y = face.Y - (SavePH - face.Height) / 2
                    newrect.Width = SavePW
                    newrect.Height = SavePH
                    If Not IsNothing(crop) Then crop.Dispose()
                    Using Whole As Image = Frame.Bitmap
                        crop = CropImage(Whole, SavePH, SavePW, newrect.X * -1, newrect.Y * -1)
                    End Using
                    proc.Draw(newrect, New Bgr(Color.BlanchedAlmond), 2)

                Next
            End If
            Select Case DoWhatWithImage.ToUpper
                Case "SNAP"
                    crop.Save(ImageFileName, System.Drawing.Imaging.ImageFormat.Jpeg)
                    MainClassObj.DisplayCameraImage("CapturedImage", crop)


                Case "PREVIEW"
                    MainClassObj.DisplayCameraImage("CameraImage", proc.ToBitmap)

                Case "STREAM"
                    Select Case StreamCodec.ToUpper
                        Case "MJPEG"
                            MainClassObj.HTMLReturned = True
                            Dim imageBuff, boundaryBuff As Byte()
                            Dim outputStream As System.IO.Stream = response.OutputStream()
                            Dim MS As New IO.MemoryStream
                            Dim jpegImg As Byte() = Nothing
                            Using FrameBitmap As Bitmap = imgFrame.ToBitmap
                                FrameBitmap.Save(MS, System.Drawing.Imaging.ImageFormat.Jpeg)
                            End Using
                            jpegImg = MS.ToArray()
                            imageBuff = Encoding.UTF8.GetBytes("--myboundary" + vbCrLf + "Content-Type: image/jpeg" + vbCrLf + "Content-Length: " & jpegImg.Length & vbCrLf & vbCrLf)
                            boundaryBuff = Encoding.UTF8.GetBytes(vbCrLf)
                            Dim block As Byte() = New Byte(imageBuff.Length + jpegImg.Length + boundaryBuff.Length - 1) {}
                            Buffer.BlockCopy(imageBuff, 0, block, 0, imageBuff.Length)
                            Buffer.BlockCopy(jpegImg, 0, block, imageBuff.Length, jpegImg.Length)
                            Buffer.BlockCopy(boundaryBuff, 0, block, imageBuff.Length + jpegImg.Length, boundaryBuff.Length)

                            outputStream.Write(block, 0, block.Length)
                            outputStream.Flush()
                        Case "MP4"
                    End Select


                Case "REMEMBER"

                    Dim descriptors As New List(Of Gray)

                Case "RECOGNIZE"

            End Select
            ' The crop goes on to the display on a snap and to CROPFACE (the frame it sent); else it is done with.
            If DoWhatWithImage.ToUpper <> "SNAP" And IsNothing(sender) And Not IsNothing(crop) Then crop.Dispose()
            Frame.Dispose()
            imgFrame.Dispose()
            imgGray.Dispose()
            proc.Dispose()

        Catch ex As System.Exception
            Suspended = True
            MainClassObj.LogitMsg(1, "Camera Not Found, Error Connecting to Camera")
            MainClassObj.LogItMsg(1, "7-0005", ex)
        End Try

    End Sub

    Function CropImage(ByVal img As Image, ByVal height As Integer, ByVal width As Integer, ByVal x As Integer, ByVal y As Integer) As Image
        Try
            If width > 0 And height > 0 Then

                Dim bmp As Bitmap = New Bitmap(img)
                'we need to crop values < 0, but the bitmap creator doesnt like negatives
                'so we fudge it by creating a new bitmap of smaller size and draw to that
                Dim crop As Bitmap =
                    New Bitmap(width, height)
                Using cropGraphic = Graphics.FromImage(crop)
                    cropGraphic.DrawImage(bmp, New Point(x, y))
                    bmp.Dispose()
                    Return crop
                End Using
            Else

                Return New Bitmap(img)
            End If
        Catch ex As Exception
            MainClassObj.LogItMsg(1, "7-0006", ex)
            Return Nothing
        End Try
    End Function
#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        On Error Resume Next
        If Not Me.disposedValue Then
            If disposing Then
                DisableEventTimer()

                Me.EventTimer.Dispose()
                _capture.Dispose()
            End If


        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
