' Stand-in for Emgu.CV (OpenCV camera capture, images and face detection), with System.Drawing.
' The camera (VideoCapture, camera 0) is the file camera.jpg in the folder named by
' VIC_DEVICE_DIR: an image (JPEG, PNG or BMP) of what stands before the camera, read anew for
' each frame. No file when the capture is made: no camera ("Unable to create capture from
' camera 0"); the file gone later: no frame (QueryFrame gives Nothing).
' CascadeClassifier needs its file to exist; DetectMultiScale is a plain stand-in: the one face
' is the box around every pixel whose gray differs from the top-left pixel's by more than 32,
' when it is at least minSize (and at most maxSize when that is not empty).
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Global.Emgu.CV
    Public Class VideoCapture
        Implements IDisposable
        Private ReadOnly CameraFile As String

        Public Sub New()
            Dim DeviceDir As String = Environment.GetEnvironmentVariable("VIC_DEVICE_DIR")
            If String.IsNullOrEmpty(DeviceDir) Then DeviceDir = Path.Combine(Path.GetTempPath, "vic-devices")
            CameraFile = Path.Combine(DeviceDir, "camera.jpg")
            If Not File.Exists(CameraFile) Then Throw New NullReferenceException("Error: Unable to create capture from camera 0")
        End Sub

        ''' <summary>
        ''' The next frame, or Nothing when the camera gives none.
        ''' </summary>
        Public Function QueryFrame() As Mat
            If Not File.Exists(CameraFile) Then Return Nothing
            Using Stream As New MemoryStream(File.ReadAllBytes(CameraFile)), Picture As Image = Image.FromStream(Stream)
                Return New Mat(Rgb24(Picture))
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        ''' <summary>
        ''' A 24-bit copy of the picture, the layout every image here keeps.
        ''' </summary>
        Friend Shared Function Rgb24(Picture As Image) As Bitmap
            Dim Copy As New Bitmap(Picture.Width, Picture.Height, PixelFormat.Format24bppRgb)
            Using g As Graphics = Graphics.FromImage(Copy)
                g.DrawImage(Picture, New Rectangle(0, 0, Picture.Width, Picture.Height))
            End Using
            Return Copy
        End Function

        ''' <summary>
        ''' The gray level (0-255) of each pixel of a 24-bit bitmap, row by row.
        ''' </summary>
        Friend Shared Function GrayLevels(Picture As Bitmap) As Byte(,)
            Dim Data As BitmapData = Picture.LockBits(New Rectangle(0, 0, Picture.Width, Picture.Height), ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb)
            Dim Bytes(Data.Stride * Picture.Height - 1) As Byte
            Marshal.Copy(Data.Scan0, Bytes, 0, Bytes.Length)
            Picture.UnlockBits(Data)
            Dim Levels(Picture.Height - 1, Picture.Width - 1) As Byte
            For y As Integer = 0 To Picture.Height - 1
                For x As Integer = 0 To Picture.Width - 1
                    Dim At As Integer = y * Data.Stride + x * 3 'Blue, green, red.
                    Levels(y, x) = CByte((Bytes(At) * 114 + Bytes(At + 1) * 587 + Bytes(At + 2) * 299) \ 1000)
                Next
            Next
            Return Levels
        End Function
    End Class

    Public Class Mat
        Implements IDisposable
        Private ReadOnly Picture As Bitmap

        Friend Sub New(iPicture As Bitmap)
            Picture = iPicture
        End Sub

        Public ReadOnly Property Bitmap As Bitmap
            Get
                Return New Bitmap(Picture)
            End Get
        End Property

        Public Function ToImage(Of TColor As Structure, TDepth As New)(Optional tryShareData As Boolean = False) As Image(Of TColor, TDepth)
            Return New Image(Of TColor, TDepth)(Picture).Convert(Of TColor, TDepth)()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Picture.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' An image kept as a 24-bit bitmap; a Gray image has equal red, green and blue.
    ''' </summary>
    Public Class Image(Of TColor As Structure, TDepth As New)
        Implements IDisposable
        Friend ReadOnly Picture As Bitmap

        Public Sub New(iPicture As Bitmap)
            Picture = VideoCapture.Rgb24(iPicture)
        End Sub

        ''' <summary>
        ''' The image as a Mat (here over a copy of its pixels).
        ''' </summary>
        Public ReadOnly Property Mat As Mat
            Get
                Return New Mat(VideoCapture.Rgb24(Picture))
            End Get
        End Property

        Public Function Convert(Of TOtherColor As Structure, TOtherDepth As New)() As Image(Of TOtherColor, TOtherDepth)
            Dim Result As New Image(Of TOtherColor, TOtherDepth)(Picture)
            If GetType(TOtherColor) Is GetType([Structure].Gray) Then
                Dim Levels As Byte(,) = VideoCapture.GrayLevels(Picture)
                Dim Data As BitmapData = Result.Picture.LockBits(New Rectangle(0, 0, Picture.Width, Picture.Height), ImageLockMode.WriteOnly, PixelFormat.Format24bppRgb)
                Dim Bytes(Data.Stride * Picture.Height - 1) As Byte
                For y As Integer = 0 To Picture.Height - 1
                    For x As Integer = 0 To Picture.Width - 1
                        Dim At As Integer = y * Data.Stride + x * 3
                        Bytes(At) = Levels(y, x)
                        Bytes(At + 1) = Levels(y, x)
                        Bytes(At + 2) = Levels(y, x)
                    Next
                Next
                Marshal.Copy(Bytes, 0, Data.Scan0, Bytes.Length)
                Result.Picture.UnlockBits(Data)
            End If
            Return Result
        End Function

        Public Function Clone() As Image(Of TColor, TDepth)
            Return New Image(Of TColor, TDepth)(Picture)
        End Function

        Public Function ToBitmap() As Bitmap
            Return New Bitmap(Picture)
        End Function

        Public Sub Draw(rect As Rectangle, color As TColor, thickness As Integer)
            Dim Shade As [Structure].Bgr = CObj(color)
            Using g As Graphics = Graphics.FromImage(Picture), Line As New Pen(Drawing.Color.FromArgb(CInt(Shade.Red), CInt(Shade.Green), CInt(Shade.Blue)), thickness)
                g.DrawRectangle(Line, rect)
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Picture.Dispose()
        End Sub
    End Class

    Public Class CascadeClassifier
        Implements IDisposable
        Public Sub New(fileName As String)
            If Not File.Exists(fileName) Then Throw New ArgumentException("Fail to create cascade classifier from " & fileName)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Public Function DetectMultiScale(image As Image(Of [Structure].Gray, Byte), scaleFactor As Double, minNeighbors As Integer, minSize As Size, maxSize As Size) As Rectangle()
            Dim Levels As Byte(,) = VideoCapture.GrayLevels(image.Picture)
            Dim Left As Integer = Integer.MaxValue, Top As Integer = Integer.MaxValue, Right As Integer = -1, Bottom As Integer = -1
            For y As Integer = 0 To Levels.GetLength(0) - 1
                For x As Integer = 0 To Levels.GetLength(1) - 1
                    If Math.Abs(CInt(Levels(y, x)) - Levels(0, 0)) > 32 Then
                        Left = Math.Min(Left, x) : Right = Math.Max(Right, x)
                        Top = Math.Min(Top, y) : Bottom = Math.Max(Bottom, y)
                    End If
                Next
            Next
            Dim Face As New Rectangle(Left, Top, Right - Left + 1, Bottom - Top + 1)
            If Right < 0 OrElse Face.Width < minSize.Width OrElse Face.Height < minSize.Height Then Return New Rectangle() {}
            If Not maxSize.IsEmpty AndAlso (Face.Width > maxSize.Width OrElse Face.Height > maxSize.Height) Then Return New Rectangle() {}
            Return New Rectangle() {Face}
        End Function
    End Class
End Namespace

Namespace Global.Emgu.CV.Structure
    Public Structure Bgr
        Friend Blue, Green, Red As Double

        Public Sub New(color As Color)
            Blue = color.B
            Green = color.G
            Red = color.R
        End Sub
    End Structure

    Public Structure Gray
        Friend Intensity As Double
    End Structure
End Namespace
