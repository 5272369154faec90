' Stands in for Topaz (the signature pad's SigPlusNET control): a plain WinForms control that draws the captured signature.
' What reaches the pad's LCD is added, one line a call, to VIC_DEVICE_DIR/topaz-lcd.txt ("refresh", "text", "graphic",
' "window", "sigwindow", "clearsigwindow", "hotspot", "hotspots cleared", "tablet", "cmd", each with its values).
' The pen is VIC_DEVICE_DIR/topaz-pen.txt: each line is one pen stroke "x,y x,y ..." in LCD pixels (one point is a tap),
' taken from the top and removed while the tablet is on; each raises PenUp. No file or no line: nobody at the pad.
' Points inside the signature window are the signature; KeyPadQueryHotSpot counts the last stroke's points in a hot spot.
' A .sig file is text: "key=<hex>" (empty, or with encryption mode 2 the SHA-256 of the key string and AutoKey data),
' then one stroke a line; it imports only under the same key, else with no points.
Imports System.Drawing

Namespace Global.Topaz
    Public Class SigPlusNET
        Inherits System.Windows.Forms.Control

        Public Event PenUp As EventHandler

        Private Strokes As New List(Of List(Of Point))
        Private LastStroke As New List(Of Point)
        Private HotSpots As New Dictionary(Of Integer, Rectangle)
        Private SigWindow As Rectangle
        Private TabletState As Integer
        Private KeyString As String = ""
        Private AutoKeyData As String = ""
        Private AutoKey As String = ""
        Private EncryptionMode As Integer
        Private ImageXSize As Integer, ImageYSize As Integer, JustifyMode As Integer, JustifyX As Integer, JustifyY As Integer
        Private ImagePenWidth As Integer = 1
        Private WithEvents Poll As New System.Windows.Forms.Timer With {.Interval = 250, .Enabled = True}

        Private Function DeviceFile(Name As String) As String
            Return IO.Path.Combine(If(Environment.GetEnvironmentVariable("VIC_DEVICE_DIR"), ""), Name)
        End Function

        Private Sub Lcd(Line As String)
            SyncLock Strokes
                IO.File.AppendAllText(DeviceFile("topaz-lcd.txt"), Line & vbLf)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Always true here, whatever is or is not at the pad, whereas the real control reports
        ''' whether a tablet is actually connected.
        ''' </summary>
        Public Function TabletConnectQuery() As Boolean
            Return True
        End Function

        Public Sub LCDRefresh(Mode As Integer, X As Integer, Y As Integer, W As Integer, H As Integer)
            Lcd("refresh " & Mode & " " & X & " " & Y & " " & W & " " & H)
        End Sub

        Public Sub LCDWriteString(Dest As Integer, Mode As Integer, X As Integer, Y As Integer, TheFont As Font, Text As String)
            Lcd("text " & X & " " & Y & " " & LCDStringWidth(TheFont, Text) & " " & Text)
        End Sub

        Public Function LCDStringWidth(TheFont As Font, Text As String) As Integer
            Using Img As New Bitmap(1, 1), G As Graphics = Graphics.FromImage(Img)
                Return CInt(Math.Ceiling(G.MeasureString(Text, TheFont).Width))
            End Using
        End Function

        Public Sub LCDSendGraphic(Dest As Integer, Mode As Integer, X As Integer, Y As Integer, FileName As String)
            Using Img As Image = Image.FromFile(FileName.Replace("\", IO.Path.DirectorySeparatorChar))
                Lcd("graphic " & X & " " & Y & " " & Img.Width & "x" & Img.Height & " " & FileName)
            End Using
        End Sub

        Public Sub LCDSendCmdData(Cmd As Byte(), ReturnCount As Integer, Buffer As Byte(), TimeOut As Integer)
            Lcd("cmd " & String.Join(",", Cmd))
        End Sub

        Public Sub LCDSetWindow(X As Integer, Y As Integer, W As Integer, H As Integer)
            Lcd("window " & X & " " & Y & " " & W & " " & H)
        End Sub

        Public Sub SetSigWindow(Coords As Integer, X As Integer, Y As Integer, W As Integer, H As Integer)
            SigWindow = New Rectangle(X, Y, W, H)
            Lcd("sigwindow " & X & " " & Y & " " & W & " " & H)
        End Sub

        Public Sub ClearSigWindow(Inside As Integer)
            Lcd("clearsigwindow " & Inside)
        End Sub

        Public Sub KeyPadAddHotSpot(Id As Integer, Coords As Integer, X As Integer, Y As Integer, W As Integer, H As Integer)
            HotSpots(Id) = New Rectangle(X, Y, W, H)
            Lcd("hotspot " & Id & " " & X & " " & Y & " " & W & " " & H)
        End Sub

        Public Sub KeyPadClearHotSpotList()
            HotSpots.Clear()
            Lcd("hotspots cleared")
        End Sub

        Public Function KeyPadQueryHotSpot(Id As Integer) As Integer
            If Not HotSpots.ContainsKey(Id) Then Return 0
            Return LastStroke.Where(Function(p) HotSpots(Id).Contains(p)).Count
        End Function

        Public Sub SetTabletState(State As Integer)
            TabletState = State
            Lcd("tablet " & State)
        End Sub

        ''' <summary>
        ''' This setter and the four below do nothing here, so capture mode, pixel depth, bitmap
        ''' translation, compression and image format change neither the LCD log, the .sig file nor
        ''' the drawn image, while the real control applies them to the device or to its output.
        ''' </summary>
        Public Sub SetLCDCaptureMode(Mode As Integer)
        End Sub

        Public Sub LCDSetPixelDepth(Depth As Integer)
        End Sub

        Public Sub SetTranslateBitmapEnable(Enable As Boolean)
        End Sub

        Public Sub SetSigCompressionMode(Mode As Integer)
        End Sub

        Public Sub SetImageFileFormat(Format As Integer)
        End Sub

        Public Sub ClearTablet()
            Strokes.Clear()
            LastStroke = New List(Of Point)
        End Sub

        Public ReadOnly Property NumberOfTabletPoints As Integer
            Get
                Return Strokes.Sum(Function(s) s.Count)
            End Get
        End Property

        Public Sub SetKeyString(Key As String)
            KeyString = Key
            AutoKeyData = ""
            AutoKey = ""
        End Sub

        Public Sub SetAutoKeyData(Data As String)
            AutoKeyData &= Data
        End Sub

        Public Sub AutoKeyFinish()
            Using Sha As Security.Cryptography.SHA256 = Security.Cryptography.SHA256.Create
                AutoKey = BitConverter.ToString(Sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(KeyString & AutoKeyData))).Replace("-", "")
            End Using
        End Sub

        Public Sub SetEncryptionMode(Mode As Integer)
            EncryptionMode = Mode
        End Sub

        Private Function CurrentKey() As String
            Return If(EncryptionMode = 2, AutoKey, "")
        End Function

        Public Sub ExportSigFile(FileName As String)
            IO.File.WriteAllLines(FileName, {"key=" & CurrentKey()}.Concat(Strokes.Select(Function(s) String.Join(" ", s.Select(Function(p) p.X & "," & p.Y)))))
        End Sub

        Public Sub ImportSigFile(FileName As String)
            ClearTablet()
            If Not IO.File.Exists(FileName) Then Return
            Dim Lines As String() = IO.File.ReadAllLines(FileName)
            If Lines.Length = 0 OrElse Lines(0) <> "key=" & CurrentKey() Then Return
            For Each Line As String In Lines.Skip(1)
                Strokes.Add(ParseStroke(Line))
            Next
        End Sub

        Private Function ParseStroke(Line As String) As List(Of Point)
            Return Line.Split(" "c).Where(Function(t) t.Contains(",")).Select(Function(t) New Point(CInt(t.Split(","c)(0)), CInt(t.Split(","c)(1)))).ToList
        End Function

        Public Sub SetImageXSize(Size As Integer)
            ImageXSize = Size
        End Sub

        Public Sub SetImageYSize(Size As Integer)
            ImageYSize = Size
        End Sub

        Public Sub SetJustifyMode(Mode As Integer)
            JustifyMode = Mode
        End Sub

        Public Sub SetJustifyX(Percent As Integer)
            JustifyX = Percent
        End Sub

        Public Sub SetJustifyY(Percent As Integer)
            JustifyY = Percent
        End Sub

        Public Sub SetImagePenWidth(Width As Integer)
            ImagePenWidth = Width
        End Sub

        Public Function GetSigImage() As Bitmap
            Dim Img As New Bitmap(ImageXSize, ImageYSize)
            Using G As Graphics = Graphics.FromImage(Img)
                DrawSig(G, ImageXSize, ImageYSize, JustifyMode = 5)
            End Using
            Return Img
        End Function

        ' Justified (mode 5): the signature is scaled into the image less the X and Y margins and centred.
        Private Sub DrawSig(G As Graphics, W As Integer, H As Integer, Justify As Boolean)
            G.Clear(Color.White)
            Dim All As List(Of Point) = Strokes.SelectMany(Function(s) s).ToList
            If All.Count = 0 Then Return
            Dim Box As Rectangle = Rectangle.FromLTRB(All.Min(Function(p) p.X), All.Min(Function(p) p.Y), All.Max(Function(p) p.X) + 1, All.Max(Function(p) p.Y) + 1)
            Dim Factor As Single = 1, OffX As Single = -Box.X, OffY As Single = -Box.Y
            If Justify Then
                Factor = Math.Min(W * (100 - 2 * JustifyX) / 100.0F / Box.Width, H * (100 - 2 * JustifyY) / 100.0F / Box.Height)
                OffX = (W - Box.Width * Factor) / 2 - Box.X * Factor
                OffY = (H - Box.Height * Factor) / 2 - Box.Y * Factor
            End If
            Using Ink As New Pen(Color.Black, ImagePenWidth)
                For Each s As List(Of Point) In Strokes
                    Dim Pts As PointF() = s.Select(Function(p) New PointF(OffX + p.X * Factor, OffY + p.Y * Factor)).ToArray
                    If Pts.Length > 1 Then G.DrawLines(Ink, Pts) Else G.FillRectangle(Brushes.Black, Pts(0).X, Pts(0).Y, ImagePenWidth, ImagePenWidth)
                Next
            End Using
        End Sub

        Protected Overrides Sub OnPaint(e As System.Windows.Forms.PaintEventArgs)
            DrawSig(e.Graphics, Width, Height, True)
        End Sub

        ' The next pen stroke while the tablet is on: its points in the signature window are kept, then PenUp.
        Private Sub Poll_Tick(sender As Object, e As EventArgs) Handles Poll.Tick
            If TabletState <> 1 OrElse Not IO.File.Exists(DeviceFile("topaz-pen.txt")) Then Return
            Dim Lines As New List(Of String)(IO.File.ReadAllLines(DeviceFile("topaz-pen.txt")))
            Dim i As Integer = Lines.FindIndex(Function(l) l.Contains(","))
            If i < 0 Then Return
            LastStroke = ParseStroke(Lines(i))
            Lines.RemoveAt(i)
            IO.File.WriteAllLines(DeviceFile("topaz-pen.txt"), Lines)
            Dim Ink As List(Of Point) = LastStroke.Where(Function(p) SigWindow.Contains(p)).ToList
            If Ink.Count > 0 Then Strokes.Add(Ink) : Invalidate()
            Poll.Stop()
            Try
                RaiseEvent PenUp(Me, EventArgs.Empty)
            Finally
                If Not IsDisposed Then Poll.Start()
            End Try
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Poll.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class
End Namespace
