' A Windows Forms crop control that shows an image held as encoded bytes in a zoomable PictureBox
' and lets the user place, drag and resize one translucent selection panel over it. The
' SourceImage setter decodes the bytes into PictureBox1 and records the unzoomed pixel size and
' aspect that every zoom path works from. The zoom buttons, the zoom combo and ZoomImage change
' m_dScale and resize the box, then ResizeZones rebuilds the panel from the unzoomed coordinates
' kept in m_Zone. Mouse handlers on the panel and its corner resizer work in display pixels and
' write unzoomed values back on mouse-up. CropedImageBytes divides the panel's display bounds by
' m_dScale to cut that region from the source bytes and re-encode it.
Imports System.IO

Friend Class ImageCrop
    ''' <summary>
    ''' Windows API call that loads a cursor from a file path and returns its handle, which
    ''' CreateZone wraps in a Cursor.
    ''' </summary>
    Private Declare Unicode Function LoadCursorFromFile Lib "user32.dll" Alias "LoadCursorFromFileW" (ByVal filename As String) As IntPtr

    ''' <summary>
    ''' X, Y, Width and Height are kept in unzoomed units, divided by m_dScale when the zone is
    ''' created and on mouse-up.
    ''' ResizeZones rebuilds pnl from them at the current scale.
    ''' </summary>
    Public Class CPanelZone
        Friend X As Integer
        Friend Y As Integer
        Friend Width As Integer
        Friend Height As Integer
        ''' <summary>
        ''' The live panel, sized in display pixels; its only child is the 5-pixel resizer added by
        ''' CreateZone.
        ''' </summary>
        Friend pnl As Panel
    End Class

    Private bLoaded As Boolean = False

    ''' <summary>
    ''' Set by a left press on the zone panel and cleared by a left release; the panel's MouseMove
    ''' drags only while it is set.
    ''' </summary>
    Private bMoving As Boolean = False
    ''' <summary>
    ''' Point inside the panel where the drag began, so the panel keeps that point under the cursor.
    ''' </summary>
    Private offset As Point

    ''' <summary>
    ''' Resize state: roffset is the press point inside the resizer, and prevCoordinates is the last
    ''' handled cursor position in screen coordinates.
    ''' </summary>
    Private bResMoving As Boolean = False
    Private roffset As Point
    Private prevCoordinates As Point

    ''' <summary>
    ''' The single current zone, or Nothing when no zone exists.
    ''' </summary>
    Private m_Zone As CPanelZone
    Private m_pnlCurrent As Panel
    ''' <summary>
    ''' The aspect flag and width/height ratio are overwritten by each public CreateZone call and
    ''' read by the resizer's MouseMove.
    ''' </summary>
    Private m_bKeepaspectRatio As Boolean = False
    Private m_sngZoneAspectRatio As Single = 0.77272725!
    ''' <summary>
    ''' Read only inside the SourceImage setter, so it must be set before the image is assigned to
    ''' take effect.
    ''' </summary>
    Private m_bShowInCorrectResolution As Boolean = False

    ''' <summary>
    ''' Pixel size of the decoded image at scale 1. Zooming sets the box height from originalHeight
    ''' and the width from that height times originalKoeff (width/height); an 800x600 image at scale
    ''' 0.5 gives height 300 and width 400.
    ''' </summary>
    Private originalHeight As Integer
    Private originalWidth As Integer
    Private originalKoeff As Double = 1
    ''' <summary>
    ''' Display pixels per image pixel; zone coordinates are divided by it to store them and
    ''' multiplied by it to show them.
    ''' </summary>
    Private m_dScale As Double = 1
    Private m_dLastScale As Double = 1

    Public Sub New()
        Try
            InitializeComponent()

            ' Assigning Nothing through the setter clears the picture and any zone.
            SourceImage = Nothing
        Catch ex As System.Exception
            ProcessError("ImageCrop::New", ex)
        End Try
    End Sub

    Public Sub New(ByVal srcImage() As Byte)
        Try
            InitializeComponent()

            SourceImage = srcImage
        Catch ex As System.Exception
            ProcessError("ImageCrop::New with Image", ex)
        End Try
    End Sub

    Public Sub New(ByVal srcImage As Image)
        Try
            InitializeComponent()

            ' The image is re-encoded as BMP and the stream's buffer becomes the source bytes, so
            ' the decoded RawFormat is BMP and CropedImageBytes returns BMP data for images given
            ' this way.
            Dim ms As MemoryStream = New MemoryStream
            srcImage.Save(ms, System.Drawing.Imaging.ImageFormat.Bmp)
            SourceImage = ms.GetBuffer

        Catch ex As System.Exception
            ProcessError("ImageCrop::New with image 2", ex)
        End Try
    End Sub

    Private m_Image() As Byte

    ''' <summary>
    ''' An image that carries no resolution, as JPEG encoders that write no density leave it, is
    ''' measured and drawn as a copy at the screen's resolution (a decoded image given a resolution
    ''' afterwards is not drawn).
    ''' </summary>
    Private Function WithResolution(ByVal img As Image) As Image
        ' An image that already has positive resolutions is returned as is, not copied.
        If img.HorizontalResolution > 0 AndAlso img.VerticalResolution > 0 Then Return img
        ' The copy keeps the pixel size and is stamped with the screen DPI taken from the
        ' PictureBox's graphics.
        Dim bmp As New Bitmap(img)
        Using g As Graphics = PictureBox1.CreateGraphics
            bmp.SetResolution(g.DpiX, g.DpiY)
        End Using
        Return bmp
    End Function

    Public Property SourceImage() As Byte()
        Get
            Return m_Image
        End Get

        Set(ByVal value() As Byte)
            Try
                ' The old zone is detached and disposed first because its coordinates belong to
                ' the previous image.
                If Not IsNothing(m_Zone) Then
                    PictureBox1.Controls.Remove(m_Zone.pnl)
                    m_Zone.pnl.Dispose()
                    m_Zone.pnl = Nothing
                    m_Zone = Nothing
                End If

                m_Image = value

                If Not IsNothing(value) Then
                    ' Scrolls the container so the top-left of the picture is in view again.
                    pnlContainer.ScrollControlIntoView(PictureBox1)

                    Dim ms As MemoryStream = New MemoryStream(m_Image)
                    PictureBox1.Image = WithResolution(Image.FromStream(ms))

                    If m_bShowInCorrectResolution Then
                        PictureBox1.SizeMode = PictureBoxSizeMode.Zoom

                        Using g As Graphics = PictureBox1.CreateGraphics
                            ' The box is sized to the image's physical size on this screen, e.g. a
                            ' 3000-pixel-wide image at 300 DPI on a 96 DPI screen gets 3000*96/300
                            ' = 960 pixels.
                            PictureBox1.Width = PictureBox1.Image.Width * g.DpiX / PictureBox1.Image.HorizontalResolution
                            PictureBox1.Height = PictureBox1.Image.Height * g.DpiY / PictureBox1.Image.VerticalResolution

                            ' The starting scale uses only the horizontal DPI ratio; in the
                            ' example above it is 96/300 = 0.32.
                            m_dScale = g.DpiX / PictureBox1.Image.HorizontalResolution
                        End Using
                    Else
                        ' The image's own pixel size at scale 1; zooming resizes the box.
                        PictureBox1.SizeMode = PictureBoxSizeMode.Zoom
                        PictureBox1.Size = PictureBox1.Image.Size
                        m_dScale = 1
                    End If

                    PictureBox1.Left = 0
                    PictureBox1.Top = 0

                    ms.Dispose()
                    ms = Nothing

                    ' Taken from the decoded pixel dimensions in both branches, so later zooms
                    ' start from image pixels whatever the starting scale was.
                    originalHeight = PictureBox1.Image.Height
                    originalWidth = PictureBox1.Image.Width
                    originalKoeff = PictureBox1.Image.Width / PictureBox1.Image.Height
                Else
                    ' With no bytes, the public CreateZone does nothing until a new image is set.
                    PictureBox1.Image = Nothing
                End If
            Catch ex As System.Exception
                ProcessError("ImageCrop::SourceImage", ex)
            End Try

        End Set
    End Property

    Public ReadOnly Property ZoneRectangle() As Rectangle
        Get
            Try
                ' Bounds are in current display pixels, not image pixels. With no zone the access
                ' throws, the error is reported, and the getter ends without a value, so an empty
                ' Rectangle comes back.
                Return New Rectangle(m_Zone.pnl.Left, m_Zone.pnl.Top, m_Zone.pnl.Width, m_Zone.pnl.Height)
            Catch ex As System.Exception
                ProcessError("ImageCrop::ZoneRectangle", ex)
            End Try
        End Get
    End Property

    Public ReadOnly Property CropedImageBytes() As Byte()
        Get
            Try
                Dim ms As New MemoryStream(m_Image)
                Dim img As Image = Image.FromStream(ms)

                ' The output bitmap has the panel size in image pixels; e.g. a 200x150 panel at
                ' scale 2 gives 100x75. The Double results are converted to Integer by VB
                ' rounding.
                Dim bmp As Bitmap = New Bitmap(img, m_Zone.pnl.Width / m_dScale, m_Zone.pnl.Height / m_dScale)
                ' The output keeps the source DPI, or the screen DPI when the source carries none.
                bmp.SetResolution(WithResolution(img).HorizontalResolution, WithResolution(img).VerticalResolution)

                Dim g As System.Drawing.Graphics = Graphics.FromImage(bmp)

                ' The source rectangle is the panel's bounds divided by the scale, drawn at the
                ' origin in pixel units, so only that region fills the bitmap.
                g.DrawImage(img, 0, 0, New Rectangle(m_Zone.pnl.Left / m_dScale, m_Zone.pnl.Top / m_dScale, m_Zone.pnl.Width / m_dScale, m_Zone.pnl.Height / m_dScale), GraphicsUnit.Pixel)
                g.Dispose()

                ms.Dispose()

                Dim msCropped As MemoryStream = New MemoryStream
                ' Saved in the decoded image's own format, so JPEG input gives JPEG output;
                ' RawFormat is read before img is disposed.
                bmp.Save(msCropped, img.RawFormat)
                img.Dispose()
                ' Rewinds the stream so the whole encoded image is copied into the array.
                msCropped.Seek(0, SeekOrigin.Begin)

                Dim b() As Byte = New Byte(CInt(msCropped.Length) - 1) {}
                msCropped.Read(b, 0, CInt(msCropped.Length))

                msCropped.Dispose()
                bmp.Dispose()

                Return b
            Catch ex As System.Exception
                ProcessError("ImageCrop::CropedImageBytes", ex)
                ' Reached, for example, when there is no zone or no image.
                Return Nothing
            End Try
        End Get
    End Property

    Public Property ShowInCorrectResolution() As Boolean
        Get
            Return m_bShowInCorrectResolution
        End Get
        Set(ByVal value As Boolean)
            ' Only stored; the next SourceImage assignment applies it.
            m_bShowInCorrectResolution = value
        End Set
    End Property

    ''' <summary>
    ''' Takes a rectangle in display pixels, moves and clamps it into the box, fits it to its own
    ''' aspect ratio, then builds the panel through the private overload.
    ''' </summary>
    Public Sub CreateZone(ByVal left As Integer, ByVal top As Integer, ByVal width As Integer, ByVal height As Integer, ByVal keepAspectRatio As Boolean)
        Try
            If Not IsNothing(m_Image) Then
                ' Only one zone exists at a time, so any earlier one is removed.
                RemoveZone()

                m_bKeepaspectRatio = keepAspectRatio
                ' The ratio comes from the requested size, before any clamping changes it.
                m_sngZoneAspectRatio = width / height

                If left < 0 Then left = 0
                If top < 0 Then top = 0

                ' A zone that overhangs the right or bottom edge is shifted back so it ends at
                ' that edge.
                If left + width > PictureBox1.Width Then
                    left = PictureBox1.Width - width
                End If

                If top + height > PictureBox1.Height Then
                    top = PictureBox1.Height - height
                End If

                ' A negative value here means the zone is larger than the box, so it is pinned at
                ' the edge and takes the box's full size in that direction.
                If left < 0 Then
                    left = 0
                    width = PictureBox1.Width
                End If

                If top < 0 Then
                    top = 0
                    height = PictureBox1.Height
                End If

                ' Height is recomputed from width and ratio even when keepAspectRatio is False.
                ' E.g. 400x300 requested in a 320x480 box: left becomes -80, then 0 with width
                ' 320, and height becomes 320/1.333 = 240, which fits.
                height = width / m_sngZoneAspectRatio

                ' When the fitted height overflows the box, height is capped and width is shrunk
                ' to keep the ratio.
                If height > PictureBox1.Height Then
                    height = PictureBox1.Height
                    width = height * m_sngZoneAspectRatio
                End If

                ' Integer arguments select the private overload that builds the panel.
                CreateZone(left, top, width, height)
            End If
        Catch ex As System.Exception
            ProcessError("ImageCrop::CreateZone", ex)
        End Try
    End Sub

    Public Sub CreateZone(ByVal BoundingRectangle As Rectangle, ByVal keepAspectRatio As Boolean)
        Try
            CreateZone(BoundingRectangle.Left, BoundingRectangle.Top, BoundingRectangle.Width, BoundingRectangle.Height, keepAspectRatio)
        Catch ex As System.Exception
            ProcessError("ImageCrop::CreateZone", ex)
        End Try
    End Sub

    Public Sub RemoveZone()
        Try
            If Not IsNothing(m_Zone) Then
                If Not IsNothing(m_Zone.pnl) Then
                    ' Disposing the panel also takes it out of the PictureBox's controls. The zone
                    ' is cleared only when it still has a panel.
                    m_Zone.pnl.Dispose()
                    m_Zone.pnl = Nothing
                    m_Zone = Nothing
                End If
            End If
        Catch ex As System.Exception
            ProcessError("ImageCrop::RemoveZone", ex)
        End Try
    End Sub

    Public Sub HideZone()
        Try
            If Not IsNothing(m_Zone) Then
                If Not IsNothing(m_Zone.pnl) Then
                    ' Hiding keeps the zone and its coordinates; ShowZone makes the same panel
                    ' visible again.
                    m_Zone.pnl.Visible = False
                End If
            End If
        Catch ex As System.Exception
            ProcessError("ImageCrop::HideZone", ex)
        End Try
    End Sub

    Public Sub ShowZone()
        Try
            If Not IsNothing(m_Zone) Then
                If Not IsNothing(m_Zone.pnl) Then
                    m_Zone.pnl.Visible = True
                End If
            End If
        Catch ex As System.Exception
            ProcessError("ImageCrop::ShowZone", ex)
        End Try
    End Sub

    Private Sub Zoner_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Dim Form As System.Windows.Forms.Form
            ' The top-level control is assigned to a Form variable, so the control must be hosted
            ' on a Form for the handlers to attach; otherwise the error is reported.
            Form = TopLevelControl
            AddHandler Form.ResizeBegin, AddressOf Me.StartResize
            AddHandler Form.ResizeEnd, AddressOf Me.StopResize
        Catch ex As System.Exception
            ProcessError("ImageCrop::Zoner_Load", ex)
        End Try
    End Sub

    Private Sub xPanel_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Try
            Dim pn As Panel = CType(sender, Panel)

            ' A left press starts a drag; other buttons are ignored.
            If e.Button = Windows.Forms.MouseButtons.Left Then
                bMoving = True
                offset = e.Location

                If Not IsNothing(m_Zone) Then
                    ' Keeps the colour but raises alpha to fully opaque for the drag.
                    m_Zone.pnl.BackColor = Color.FromArgb(255, m_Zone.pnl.BackColor.R, m_Zone.pnl.BackColor.G, m_Zone.pnl.BackColor.B)

                    If m_Zone.pnl Is pn Then
                        Dim gp As New Drawing2D.GraphicsPath

                        ' The outer rectangle and a rectangle inset by 2 pixels overlap; the
                        ' path's default alternate fill leaves only a 2-pixel frame as the region,
                        ' so the image shows through the zone while it is dragged.
                        gp.AddRectangle(New Rectangle(0, 0, m_Zone.pnl.Width, m_Zone.pnl.Height))
                        gp.AddRectangle(New Rectangle(2, 2, m_Zone.pnl.Width - 4, m_Zone.pnl.Height - 4))

                        m_Zone.pnl.Region = New Region(gp)
                    End If
                End If
            End If
        Catch ex As System.Exception
            ProcessError("ImageCrop::xPanel_MouseDown", ex)
        End Try
    End Sub

    Private Sub xPanel_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Try
            Dim pn As Panel = CType(sender, Panel)
            If bMoving Then
                ' e is relative to the panel, which moves with each step, so subtracting the press
                ' offset gives the cursor's movement. E.g. a panel at 50 grabbed at X 10 with the
                ' mouse now at X 15 moves to 55.
                Dim left As Integer = pn.Left + e.X - offset.X
                Dim top As Integer = pn.Top + e.Y - offset.Y

                If left < 0 Then left = 0
                If top < 0 Then top = 0

                ' Keeps the panel inside the box on the right and bottom, after the left and top
                ' were clamped to zero.
                If left + pn.Width > PictureBox1.Width Then
                    left = PictureBox1.Width - pn.Width
                End If

                If top + pn.Height > PictureBox1.Height Then
                    top = PictureBox1.Height - pn.Height
                End If

                pn.Left = left
                pn.Top = top

                ' Repaints the box so the panel's old position leaves no trace.
                PictureBox1.Refresh()
            End If
        Catch ex As System.Exception
            ProcessError("ImageCrop::xPanel_MouseMove", ex)
        End Try
    End Sub

    Private Sub xPanel_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Try
            If e.Button = Windows.Forms.MouseButtons.Left Then
                Dim pn As Panel = CType(sender, Panel)
                bMoving = False

                If Not IsNothing(m_Zone) Then
                    If m_Zone.pnl Is pn Then
                        ' Stored in unzoomed units, e.g. left 120 at scale 1.5 gives X 80, so
                        ' ResizeZones can place it at any later scale.
                        m_Zone.X = Math.Round(pn.Left / m_dScale)
                        m_Zone.Y = Math.Round(pn.Top / m_dScale)
                    End If

                    If m_Zone.pnl Is pn Then
                        ' Returns to the translucent alpha of 100 and the full rectangular region
                        ' once the drag ends.
                        m_Zone.pnl.BackColor = Color.FromArgb(100, m_Zone.pnl.BackColor.R, m_Zone.pnl.BackColor.G, m_Zone.pnl.BackColor.B)

                        m_Zone.pnl.Region = Nothing
                    End If
                End If
            End If
        Catch ex As System.Exception
            ProcessError("ImageCrop::xPanel_MouseUp", ex)
        End Try
    End Sub

    Private Sub xPanel_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        Try
            ' The points trace a closed rectangle inset by 1 pixel, so the 2-pixel pen stays
            ' inside the panel.
            Dim startPoint As New Point(0, 1)
            Dim endPoint As New Point(m_Zone.pnl.Width - 1, 1)
            Dim hPoint As New Point(m_Zone.pnl.Width - 1, m_Zone.pnl.Height - 1)
            Dim sPoint As New Point(1, m_Zone.pnl.Height - 1)
            Dim ssPoint As New Point(1, 1)
            Dim curvePoints() As Point = New Point() {startPoint, endPoint, hPoint, sPoint, ssPoint}

            Dim pen As New Pen(Color.Red)
            pen.Width = 2.0F
            pen.DashCap = Drawing2D.DashCap.Flat
            pen.DashStyle = Drawing2D.DashStyle.Dash
            e.Graphics.DrawLines(pen, curvePoints)
            pen.Dispose()
        Catch ex As System.Exception
            ProcessError("ImageCrop::xPanel_Paint", ex)
        End Try
    End Sub

    Private Sub xResizer_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Try
            If e.Button = Windows.Forms.MouseButtons.Left Then

                ' The resizer's parent is the zone panel, which is compared with m_Zone.pnl below.
                Dim pn As Panel = CType(CType(sender, Panel).Parent, Panel)
                bResMoving = True
                roffset = e.Location
                ' Screen coordinates are kept because the resizer itself moves as the panel grows,
                ' so its client coordinates are not a stable reference.
                prevCoordinates = CType(sender, Panel).PointToScreen(e.Location)

                If Not IsNothing(m_Zone) Then
                    m_Zone.pnl.BackColor = Color.FromArgb(255, m_Zone.pnl.BackColor.R, m_Zone.pnl.BackColor.G, m_Zone.pnl.BackColor.B)

                    If m_Zone.pnl Is pn Then
                        Dim gp As New Drawing2D.GraphicsPath

                        gp.AddRectangle(New Rectangle(0, 0, m_Zone.pnl.Width, m_Zone.pnl.Height))
                        gp.AddRectangle(New Rectangle(2, 2, m_Zone.pnl.Width - 4, m_Zone.pnl.Height - 4))

                        m_Zone.pnl.Region = New Region(gp)
                    End If
                End If
            End If
        Catch ex As System.Exception
            ProcessError("ImageCrop::xResizer_MouseDown", ex)
        End Try
    End Sub

    Private Sub xResizer_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Try
            Dim pn As Panel = m_Zone.pnl

            ' Move events whose screen position equals the last handled one are skipped.
            If bResMoving And ((CType(sender, Panel).PointToScreen(e.Location).X <> prevCoordinates.X) Or (CType(sender, Panel).PointToScreen(e.Location).Y <> prevCoordinates.Y)) Then
                prevCoordinates = CType(sender, Panel).PointToScreen(e.Location)

                Dim nw As Integer
                Dim nh As Integer

                If m_bKeepaspectRatio Then
                    ' The larger drag decides which side leads, measured against the ratio. E.g.
                    ' ratio 2, dx 10, dy 4: 10 >= 2, so width leads, nw grows by 10 and nh = nw/2.
                    ' Because the resizer is anchored to the corner and moves with it, each delta
                    ' is relative to the new corner.
                    If e.X - roffset.X >= (e.Y - roffset.Y) / m_sngZoneAspectRatio Then
                        nw = pn.Width + e.X - roffset.X
                        nh = nw / m_sngZoneAspectRatio
                    Else
                        nh = pn.Height + e.Y - roffset.Y
                        nw = nh * m_sngZoneAspectRatio
                    End If

                    ' A minimum of 15 pixels is applied to width and then to height, with the
                    ' other side re-derived from the ratio each time.
                    If nw < 15 Then nw = 15

                    nh = nw / m_sngZoneAspectRatio

                    If nh < 15 Then nh = 15

                    nw = nh * m_sngZoneAspectRatio

                    ' Clamps width to the box's right edge, then re-derives height.
                    If pn.Left + nw > PictureBox1.Width Then
                        nw = PictureBox1.Width - pn.Left
                    End If

                    nh = nw / m_sngZoneAspectRatio

                    ' When the height overflows the bottom, height is capped and the width below
                    ' is recomputed from it. E.g. ratio 2, Top 100, box height 200, nw 300: nh 150
                    ' overflows, so height becomes 100 and width 200.
                    If pn.Top + nh > PictureBox1.Height Then
                        pn.Height = PictureBox1.Height - pn.Top
                    Else
                        pn.Height = nh
                    End If

                    pn.Width = pn.Height * m_sngZoneAspectRatio
                Else
                    ' Free resize applies the raw drag deltas, then the 15-pixel minimum and the
                    ' box edges.
                    nw = pn.Width + e.X - roffset.X
                    nh = pn.Height + e.Y - roffset.Y

                    If nw < 15 Then nw = 15
                    If nh < 15 Then nh = 15

                    If pn.Left + nw > PictureBox1.Width Then
                        nw = PictureBox1.Width - pn.Left
                    End If

                    If pn.Top + nh > PictureBox1.Height Then
                        nh = PictureBox1.Height - pn.Top
                    End If

                    pn.Width = nw
                    pn.Height = nh
                End If

                ' The frame-only region is rebuilt for the new size, and the old region is
                ' disposed only after the replacement is assigned.
                Dim gp As New Drawing2D.GraphicsPath
                gp.AddRectangle(New Rectangle(0, 0, pn.Width, pn.Height))
                gp.AddRectangle(New Rectangle(2, 2, pn.Width - 4, pn.Height - 4))
                Dim rgnOld As Region = pn.Region
                pn.Region = New Region(gp)
                gp.Dispose()
                If Not rgnOld Is Nothing Then rgnOld.Dispose()

                PictureBox1.Refresh()
            End If
        Catch ex As System.Exception
            ProcessError("ImageCrop::xResizer_MouseMove", ex)
        End Try
    End Sub

    Private Sub xResizer_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Try
            If e.Button = Windows.Forms.MouseButtons.Left Then

                Dim pn As Panel = CType(CType(sender, Panel).Parent, Panel)
                bResMoving = False

                If m_Zone.pnl Is pn Then
                    ' Size is stored in unzoomed units, as the position is in xPanel_MouseUp.
                    m_Zone.Width = Math.Round(pn.Width / m_dScale)
                    m_Zone.Height = Math.Round(pn.Height / m_dScale)
                End If

                If m_Zone.pnl Is pn Then
                    m_Zone.pnl.BackColor = Color.FromArgb(100, m_Zone.pnl.BackColor.R, m_Zone.pnl.BackColor.G, m_Zone.pnl.BackColor.B)

                    m_Zone.pnl.Region = Nothing
                End If
            End If
        Catch ex As System.Exception
            ProcessError("ImageCrop::xResizer_MouseUp", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the panel at display coordinates and records the same bounds in unzoomed units in a
    ''' new CPanelZone.
    ''' </summary>
    Private Sub CreateZone(ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)
        Try
            Dim Zone As CPanelZone
            Dim Pan As New Panel
            Pan.Height = h
            Pan.Width = w
            Pan.Top = y
            Pan.Left = x
            Try
                ' The cursor resource is written to a file next to the executable, loaded through
                ' LoadCursorFromFile, and the file is deleted again; any failure in these steps
                ' falls back to the SizeAll cursor.
                If My.Computer.FileSystem.FileExists(Application.StartupPath & "\CursorMove.cur") = True Then
                    My.Computer.FileSystem.DeleteFile(Application.StartupPath & "\CursorMove.cur")
                End If
                My.Computer.FileSystem.WriteAllBytes(Application.StartupPath & "\CursorMove.cur", My.Resources.CursorMove, False)
                Pan.Cursor = New Cursor(LoadCursorFromFile(Application.StartupPath & "\CursorMove.cur"))
                If My.Computer.FileSystem.FileExists(Application.StartupPath & "\CursorMove.cur") = True Then
                    My.Computer.FileSystem.DeleteFile(Application.StartupPath & "\CursorMove.cur")
                End If
            Catch ex As Exception
                Pan.Cursor = Cursors.SizeAll
            End Try

            Pan.BorderStyle = BorderStyle.None
            ' White at alpha 100 shows the image through the zone.
            Pan.BackColor = Color.FromArgb(100, 255, 255, 255)
            AddHandler Pan.MouseDown, New System.Windows.Forms.MouseEventHandler(AddressOf xPanel_MouseDown)
            AddHandler Pan.MouseMove, New System.Windows.Forms.MouseEventHandler(AddressOf xPanel_MouseMove)
            AddHandler Pan.MouseUp, New System.Windows.Forms.MouseEventHandler(AddressOf xPanel_MouseUp)
            AddHandler Pan.Paint, New System.Windows.Forms.PaintEventHandler(AddressOf xPanel_Paint)

            ' Add RESIZER
            Dim xResizer As New Panel
            xResizer.Name = "Resizer"
            xResizer.Height = 5
            xResizer.Width = 5
            ' A 5x5 handle in the bottom-right corner, anchored there so it follows the corner
            ' when the panel is resized.
            xResizer.Top = h - 5
            xResizer.Left = w - 5
            xResizer.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
            xResizer.BackColor = Color.FromArgb(255, 255, 0, 0)
            Try
                If My.Computer.FileSystem.FileExists(Application.StartupPath & "\CursorResize.cur") = True Then
                    My.Computer.FileSystem.DeleteFile(Application.StartupPath & "\CursorResize.cur")
                End If
                My.Computer.FileSystem.WriteAllBytes(Application.StartupPath & "\CursorResize.cur", My.Resources.CursorResize, False)
                xResizer.Cursor = New Cursor(LoadCursorFromFile(Application.StartupPath & "\CursorResize.cur"))
                If My.Computer.FileSystem.FileExists(Application.StartupPath & "\CursorResize.cur") = True Then
                    My.Computer.FileSystem.DeleteFile(Application.StartupPath & "\CursorResize.cur")
                End If
            Catch ex As Exception
                xResizer.Cursor = Cursors.SizeNWSE
            End Try

            AddHandler xResizer.MouseDown, New System.Windows.Forms.MouseEventHandler(AddressOf xResizer_MouseDown)
            AddHandler xResizer.MouseMove, New System.Windows.Forms.MouseEventHandler(AddressOf xResizer_MouseMove)
            AddHandler xResizer.MouseUp, New System.Windows.Forms.MouseEventHandler(AddressOf xResizer_MouseUp)

            Pan.Controls.Add(xResizer)

            ' As a child of the PictureBox, the panel's coordinates are relative to the displayed
            ' image.
            PictureBox1.Controls.Add(Pan)

            Pan.BringToFront()

            Zone = New CPanelZone
            ' E.g. x 300 at scale 1.5 is stored as 200.
            Zone.X = Math.Round(x / m_dScale)
            Zone.Y = Math.Round(y / m_dScale)
            Zone.Width = Math.Round(w / m_dScale)
            Zone.Height = Math.Round(h / m_dScale)
            Zone.pnl = Pan
            m_Zone = Zone
        Catch ex As System.Exception
            ProcessError("ImageCrop::CreateZone", ex)
        End Try
    End Sub

    Private Sub tsbZoomIn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbZoomIn.Click
        Try
            ' Selecting index 5 raises cbZoom_SelectedIndexChanged, which enables both buttons and
            ' zooms nothing, since no case handles 5; the checks below then set the button states.
            cbZoom.SelectedIndex = 5

            If Not IsNothing(m_Zone) Then
                ' The panel stays hidden while the box resizes and is shown again only after
                ' ResizeZones has moved it.
                m_Zone.pnl.Visible = False
            End If

            m_dScale += 0.1
            ' Rounding to one decimal keeps steps on tenths, e.g. a DPI-based scale of 0.32
            ' becomes 0.42 and then 0.4.
            m_dScale = Math.Round(m_dScale * 10) / 10

            PictureBox1.Height = originalHeight * m_dScale
            ' Width follows from height and the original aspect, e.g. height 660 with aspect 1.333
            ' gives width 880.
            PictureBox1.Width = PictureBox1.Height * originalKoeff

            PictureBox1.Refresh()

            ResizeZones()

            If Not IsNothing(m_Zone) Then
                m_Zone.pnl.Visible = True
            End If

            m_dLastScale = m_dScale

            ' Zoom-in stops at 2 and zoom-out is re-enabled above 0.3.
            If m_dScale >= 2 Then
                tsbZoomIn.Enabled = False
            End If

            If m_dScale > 0.3 Then
                tsbZoomOut.Enabled = True
            End If

            PictureBox1.Focus()
        Catch ex As System.Exception
            ProcessError("ImageCrop::tsbZoomIn_Click", ex)
        End Try
    End Sub

    Private Sub tsbZoomOut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbZoomOut.Click
        Try
            cbZoom.SelectedIndex = 5

            If Not IsNothing(m_Zone) Then
                m_Zone.pnl.Visible = False
            End If

            m_dScale -= 0.1
            m_dScale = Math.Round(m_dScale * 10) / 10

            PictureBox1.Height = originalHeight * m_dScale
            PictureBox1.Width = PictureBox1.Height * originalKoeff

            PictureBox1.Refresh()

            ResizeZones()

            If Not IsNothing(m_Zone) Then
                m_Zone.pnl.Visible = True
            End If

            m_dLastScale = m_dScale

            ' Zoom-out stops at 0.3 or below, e.g. after stepping from 0.4 to 0.3.
            If m_dScale <= 0.3 Then
                tsbZoomOut.Enabled = False
            End If

            If m_dScale < 2 Then
                tsbZoomIn.Enabled = True
            End If

            PictureBox1.Focus()
        Catch ex As System.Exception
            ProcessError("ImageCrop::tsbZoomOut_Click", ex)
        End Try
    End Sub

    Private Sub cbZoom_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbZoom.SelectedIndexChanged
        Try
            tsbZoomOut.Enabled = True
            tsbZoomIn.Enabled = True

            ' Indexes 0 to 4 are fixed scales. Index 6 fits the container width less 20 pixels,
            ' e.g. 820 wide for a 1600-pixel image gives 0.5. Index 7 fits the container height.
            Select Case cbZoom.SelectedIndex
                Case 0
                    ZoomImage(2)
                    tsbZoomIn.Enabled = False
                Case 1
                    ZoomImage(1)
                Case 2
                    ZoomImage(0.75)
                Case 3
                    ZoomImage(0.5)
                Case 4
                    ZoomImage(0.25)
                    tsbZoomOut.Enabled = False
                Case 6
                    ZoomImage((pnlContainer.Width - 20) / originalWidth)
                Case 7
                    ZoomImage(pnlContainer.Height / originalHeight)
            End Select

            PictureBox1.Focus()
        Catch ex As System.Exception
            ProcessError("ImageCrop::cbZoom_SelectedIndexChanged", ex)
        End Try
    End Sub

    Private Sub ZoomImage(ByVal ratio As Double)
        Try
            With PictureBox1
                ' Without an image nothing changes, not even the scale.
                If Not IsNothing(.Image) Then
                    If Not IsNothing(m_Zone) Then
                        m_Zone.pnl.Visible = False
                    End If

                    m_dScale = ratio
                    .Height = originalHeight * ratio
                    .Width = .Height * originalKoeff

                    .Refresh()

                    ResizeZones()

                    If Not IsNothing(m_Zone) Then
                        m_Zone.pnl.Visible = True
                    End If

                    m_dLastScale = m_dScale
                End If
            End With
        Catch ex As System.Exception
            ProcessError("ImageCrop::ZoomImage", ex)
        End Try
    End Sub

    Private Sub ResizeZones()
        Try
            If Not IsNothing(m_Zone) Then
                ' Display bounds are the unzoomed values times the scale, e.g. X 80 at scale 2
                ' gives left 160; the anchored resizer follows the new corner.
                m_Zone.pnl.Left = Math.Round(m_Zone.X * m_dScale)
                m_Zone.pnl.Top = Math.Round(m_Zone.Y * m_dScale)

                m_Zone.pnl.Width = Math.Round(m_Zone.Width * m_dScale)
                m_Zone.pnl.Height = Math.Round(m_Zone.Height * m_dScale)
            End If
        Catch ex As System.Exception
            ProcessError("ImageCrop::ResizeZones", ex)
        End Try
    End Sub

    Public Sub StartResize(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            If IsNothing(m_Zone) Then Exit Sub

        Catch ex As System.Exception
            ProcessError("ImageCrop::StartResize", ex)
        End Try
    End Sub

    Public Sub StopResize(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            If IsNothing(m_Zone) Then Exit Sub

        Catch ex As System.Exception
            ProcessError("ImageCrop::StopResize", ex)
        End Try
    End Sub

    Private Sub pnlContainer_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlContainer.Click
        Try
            ' Clicks give focus to the picture box.
            PictureBox1.Focus()
        Catch ex As System.Exception
            ProcessError("ImageCrop::pnlContainer_Click", ex)
        End Try
    End Sub

    Private Sub PictureBox1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureBox1.Click
        Try
            PictureBox1.Focus()
        Catch ex As System.Exception
            ProcessError("ImageCrop::PictureBox1_Click", ex)
        End Try
    End Sub

    Private Sub ImageCrop_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Try
            If bLoaded Then
            End If
        Catch ex As System.Exception
            ProcessError("ImageCrop::ImageCrop_Paint", ex)
        End Try
    End Sub
End Class
