''' <summary>Scanning through the scanner library and STX stand-ins.</summary>
<Collection("Program")>
Public Class ScanTests
    ''' <summary>
    ''' Shared by every test in the Program collection. Reset rewrites the settings file and empties
    ''' the scanner folders, so each test calls it first and then adds its pages.
    ''' </summary>
    Private ReadOnly m_Client As TellerClient

    Public Sub New(ByVal client As TellerClient)
        m_Client = client
    End Sub

    ''' <summary>
    ''' Counts a colour as grey when red is within 8 of green and green is within 8 of blue. CInt
    ''' widens the value before subtracting so Byte arithmetic cannot overflow: (120, 125, 130)
    ''' passes and (255, 0, 0) fails.
    ''' </summary>
    Private Shared Function IsGrey(ByVal c As Color) As Boolean
        Return Math.Abs(CInt(c.R) - c.G) < 8 AndAlso Math.Abs(CInt(c.G) - c.B) < 8
    End Function

    <Fact>
    Public Sub ScanColorAddsEachPageInColour()
        m_Client.Reset()
        m_Client.AddPages("ID Scanner", Color.Blue, Color.Red)
        Using w As Window = Window.Open("201-00-0001")
            w.Click(w.Form.btScanColor)
            ' Two images in the source give two pages, and the page shown is the last one added.
            Assert.Equal("2/2", w.Form.tbPageNmbr.Text)
            Assert.True(w.Form.btSave.Enabled)
            Assert.Empty(w.Closer.Messages)
            Using page As Bitmap = w.Current()
                Assert.Equal(New Size(700, 440), page.Size)
                ' Cards are 336 x 211 at 96 dpi (3.5 x 2.2 inches), so 700 x 440 means 200 dpi.
                ' The point (600, 400) lies outside the yellow ellipse, so it shows the red
                ' background of the second card.
                Assert.True(page.GetPixel(600, 400).R > 200 AndAlso page.GetPixel(600, 400).B < 60)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ScanGrayscaleAddsGreyPages()
        m_Client.Reset("Scanners/IDDuplex", "1")
        m_Client.AddPages("ID Scanner", Color.Blue)
        Using w As Window = Window.Open("201-00-0002")
            w.Click(w.Form.btScanGrayscale)
            Assert.Equal("1/1", w.Form.tbPageNmbr.Text)
            Using page As Bitmap = w.Current()
                Assert.True(IsGrey(page.GetPixel(600, 400)))
                ' At 200 dpi, (140, 180) maps to about (67, 86) on the card, which is inside the
                ' yellow ellipse, so this grey must differ from the background's.
                Assert.True(IsGrey(page.GetPixel(140, 180)))
                Assert.NotEqual(page.GetPixel(600, 400), page.GetPixel(140, 180))
            End Using
            ' The grayscale scan is written back to the program's settings.
            Assert.False(Global.RentaLor.My.MySettings.Default.IsScanColor)
        End Using
    End Sub

    <Fact>
    Public Sub ScannerFaultsAreShown()
        m_Client.Reset()
        ' A source folder with no images in it; Reset has just removed every other source.
        Directory.CreateDirectory(Path.Combine(m_Client.ScannerFolder, "ID Scanner"))
        Using w As Window = Window.Open("201-00-0003")
            w.Click(w.Form.btScanColor)
            ' Messages holds the text of each message box that the window's DialogCloser answered
            ' during the click.
            Assert.Equal({Global.RentaLor.ScanErrorHandler(-4)}, w.Closer.Messages)
            Assert.Equal("0/0", w.Form.tbPageNmbr.Text)
        End Using
        ' A scanner name the library does not have: that is what is shown, and the source is not opened.
        m_Client.Reset("Scanners/ScanID", "Other Scanner")
        m_Client.AddPages("ID Scanner", Color.Blue)
        Using w As Window = Window.Open("201-00-0003")
            w.Click(w.Form.btScanColor)
            Assert.Equal({Global.RentaLor.ScanErrorHandler(-2)}, w.Closer.Messages)
            Assert.Equal("0/0", w.Form.tbPageNmbr.Text)
        End Using
    End Sub

    <Fact>
    Public Sub StxScannerFeedsOneDocumentAtATime()
        m_Client.Reset("Scanners/ScanID", "Excella (STX)", "Scanners/IDScanTimeout", "200")
        m_Client.AddPages("Excella", Color.Green, Color.Red)
        Using w As Window = Window.Open("201-00-0004")
            w.Click(w.Form.btScanColor)
            ' Each click takes one card from the feeder: the green one first, then the red one.
            Assert.Equal("1/1", w.Form.tbPageNmbr.Text)
            w.Click(w.Form.btScanGrayscale)
            Assert.Equal("2/2", w.Form.tbPageNmbr.Text)
            Using page As Bitmap = w.Current()
                Assert.True(IsGrey(page.GetPixel(600, 400)))
            End Using
            ' Nothing more in the feeder before the timeout: no image.
            w.Click(w.Form.btScanColor)
            ' The 200 ms timeout ends the third scan and leaves the page count unchanged.
            Assert.Equal("2/2", w.Form.tbPageNmbr.Text)
        End Using
    End Sub

    <Fact>
    Public Sub CustomScanTakesThePlacedRegion()
        m_Client.Reset("ScanID/ScanRegion", "0, 0, 64, 32", "ScanID/IsScanColor", "False")
        m_Client.AddPages("ID Scanner", Color.Blue)
        Using w As Window = Window.Open("201-00-0005")
            w.Click(w.Form.btCustomScan)
            Assert.Equal("1/1", w.Form.tbPageNmbr.Text)
            Using page As Bitmap = w.Current()
                ' 64 x 32 ruler pixels are 2 x 1 inches: 400 x 200 pixels at 200 dpi, in grayscale.
                Assert.Equal(New Size(400, 200), page.Size)
                ' A point near the right edge of the 400-pixel-wide result, checked for grey
                ' because IsScanColor was set to False.
                Assert.True(IsGrey(page.GetPixel(390, 10)))
            End Using
            ' The custom scan writes DefaultScanButton and ScanRegion back to the program's
            ' settings.
            Assert.Equal(3, Global.RentaLor.My.MySettings.Default.DefaultScanButton)
            Assert.Equal(New Rectangle(0, 0, 64, 32), Global.RentaLor.My.MySettings.Default.ScanRegion)
            Assert.Empty(w.Closer.Messages)
        End Using
    End Sub
End Class
