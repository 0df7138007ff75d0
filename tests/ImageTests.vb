''' <summary>Browsing, adding, rotating, the face, linking, saving, removing and exit.</summary>
<Collection("Program")>
Public Class ImageTests
    ''' <summary>
    ''' Shared client handed in through the constructor; every test here calls Reset on it first,
    ''' directly or through SaveTwoImagesAndAFace, so settings and pages from an earlier test do not
    ''' carry over.
    ''' </summary>
    Private ReadOnly m_Client As TellerClient

    Public Sub New(ByVal client As TellerClient)
        m_Client = client
    End Sub

    ''' <summary>
    ''' Judges the page by one pixel 10 in from the bottom-right corner; red needs R above 200 and B
    ''' below 60, so a pure blue page (R 0, B 255) fails both parts.
    ''' </summary>
    Private Shared Function IsRed(ByVal page As Bitmap) As Boolean
        Return page.GetPixel(page.Width - 10, page.Height - 10).R > 200 AndAlso page.GetPixel(page.Width - 10, page.Height - 10).B < 60
    End Function

    ''' <summary>Scans a blue and a red page, selects the face on the red one and saves.</summary>
    Private Sub SaveTwoImagesAndAFace(ByVal ssn As String)
        ' Reset comes before AddPages so the scanner holds exactly these two pages, blue first and
        ' red second, and the face is then selected on the red one.
        m_Client.Reset()
        m_Client.AddPages("ID Scanner", Color.Blue, Color.Red)
        Using w As Window = Window.Open(ssn)
            w.Click(w.Form.btScanColor)
            w.Click(w.Form.btSelectFace)
            Assert.True(w.Form.pnlFace.Visible)
            w.Click(w.Form.btSave)
            ' Save turning disabled after the click is taken as the sign the save went through;
            ' Closer.Messages must stay empty, so no prompt or error appeared anywhere in the
            ' flow.
            Assert.False(w.Form.btSave.Enabled)
            Assert.Empty(w.Closer.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub SavedImagesComeBackWithTheFaceFirst()
        ' Each test uses its own SSN; typing it into a fresh window reloads what was saved under
        ' it.
        SaveTwoImagesAndAFace("401-00-0001")
        Using w As New Window
            w.Type(w.Form.tbSSNNmbr, "401-00-0001")
            ' Two pages come back and the current one is red, though red was scanned second: the
            ' face's image is ordered ahead of the blue page.
            Assert.Equal("1/2", w.Form.tbPageNmbr.Text)
            Assert.Equal("0000000042", w.Form.tbMemberNo.Text)
            ' After a successful lookup the SSN box is locked, the face panel shows and Link ID is
            ' checked.
            Assert.False(w.Form.tbSSNNmbr.Enabled)
            Assert.True(w.Form.pnlFace.Visible)
            Assert.True(w.Form.cbLinkID.Checked)
            Using page As Bitmap = w.Current()
                Assert.True(IsRed(page))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub HashedSsnIsWhatIsStored()
        ' The pair passed to Reset turns on ScanID/SSNHashed, so images should be keyed by a hash
        ' instead of the typed SSN.
        m_Client.Reset("ScanID/SSNHashed", "1")
        m_Client.AddPages("ID Scanner", Color.Blue)
        Using w As Window = Window.Open("401-00-0008")
            w.Click(w.Form.btScanColor)
            w.Click(w.Form.btSave)
            ' Rebuilds the expected key: SHA-256 over the SSN's ASCII bytes, Base64-encoded (44
            ' characters for the 32-byte digest). One row under the hash and none under the plain
            ' SSN shows only the hash is stored.
            Dim hash As String = Convert.ToBase64String(Security.Cryptography.SHA256.Create().ComputeHash(Text.Encoding.ASCII.GetBytes("401-00-0008")))
            Assert.Equal(1, w.Form.DatabaseWrapper.LoadImages(hash).Tables(0).Rows.Count)
            Assert.Equal(0, w.Form.DatabaseWrapper.LoadImages("401-00-0008").Tables(0).Rows.Count)
        End Using
        Using w As New Window
            ' Typing the plain SSN still finds the page, so the lookup hashes the typed value the
            ' same way.
            w.Type(w.Form.tbSSNNmbr, "401-00-0008")
            Assert.Equal("1/1", w.Form.tbPageNmbr.Text)
        End Using
    End Sub

    <Fact>
    Public Sub RemovingTheFacesImageRemovesTheFace()
        SaveTwoImagesAndAFace("401-00-0002")
        Using w As New Window
            w.Type(w.Form.tbSSNNmbr, "401-00-0002")
            ' Answer is what the next confirmation returns; with Cancel both pages must remain,
            ' and the prompt text shows the current page is the one the face was cut from.
            w.Closer.Answer = DialogResult.Cancel
            w.Click(w.Form.btRemove)
            Assert.Equal({"This will delete the ID and the cropped face.  Do you want to proceed?"}, w.Closer.Messages)
            Assert.Equal("1/2", w.Form.tbPageNmbr.Text)
            ' With OK the red page and its face are removed together: one page left, face panel
            ' hidden.
            w.Closer.Answer = DialogResult.OK
            w.Click(w.Form.btRemove)
            Assert.Equal("1/1", w.Form.tbPageNmbr.Text)
            Assert.False(w.Form.pnlFace.Visible)
        End Using
        ' A reload proves the removal was stored: the only remaining page is not red.
        Using w As New Window
            w.Type(w.Form.tbSSNNmbr, "401-00-0002")
            Assert.Equal("1/1", w.Form.tbPageNmbr.Text)
            Assert.False(w.Form.pnlFace.Visible)
            Using page As Bitmap = w.Current()
                Assert.False(IsRed(page))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub UnlinkingTheFacesImageDropsTheFaceAndSaves()
        SaveTwoImagesAndAFace("401-00-0003")
        Using w As New Window
            w.Type(w.Form.tbSSNNmbr, "401-00-0003")
            ' Checked is set in code rather than clicked; DoEvents gives queued window messages a
            ' turn before the state is checked.
            w.Form.cbLinkID.Checked = False
            Application.DoEvents()
            Assert.False(w.Form.pnlFace.Visible)
            ' Save is already disabled, so unlinking the face's image saved on its own without a
            ' Save click.
            Assert.False(w.Form.btSave.Enabled)
        End Using
        Using w As New Window
            w.Type(w.Form.tbSSNNmbr, "401-00-0003")
            Assert.False(w.Form.pnlFace.Visible)
            ' After the reload the red page no longer comes first and must be reached with Next;
            ' it stays unlinked.
            w.Click(w.Form.btnNextImage)
            Assert.True(IsRed(w.Current()))
            Assert.False(w.Form.cbLinkID.Checked)
        End Using
    End Sub

    <Fact>
    Public Sub AddedImageFileIsDeletedOnceSaved()
        m_Client.Reset()
        ' The card is written into the client's Root folder; FileToOpen is set before the Add
        ' Image click so that click picks this file.
        Dim file As String = Path.Combine(m_Client.Root, "added.png")
        TellerClient.SaveCard(file, Color.Red)
        Using w As Window = Window.Open("401-00-0004")
            w.Closer.FileToOpen = file
            w.Click(w.Form.btAddImage)
            Assert.Equal("1/1", w.Form.tbPageNmbr.Text)
            ' The source file survives while the image is only added, and is gone once the image
            ' is saved.
            Assert.True(IO.File.Exists(file))
            w.Click(w.Form.btSave)
            Assert.False(IO.File.Exists(file))
            Assert.Empty(w.Closer.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub RotateTurnsTheImage()
        m_Client.Reset()
        m_Client.AddPages("ID Scanner", Color.Blue)
        Using w As Window = Window.Open("401-00-0005")
            w.Click(w.Form.btScanColor)
            w.Click(w.Form.btRotLeft)
            Using page As Bitmap = w.Current()
                ' The scanned card is 700 by 440, so turning left swaps the sides. A point (x, y)
                ' maps to (y, 699 - x): (140, 179) lands at (179, 559), where the test wants G
                ' above 200.
                Assert.Equal(New Size(440, 700), page.Size)
                ' The yellow face at (140, 179) turns to the bottom left.
                Assert.True(page.GetPixel(179, 559).G > 200)
            End Using
            ' Turning right undoes the turn, back to 700 by 440; Save stays enabled because the
            ' rotated page is still unsaved.
            w.Click(w.Form.btRotRight)
            Assert.Equal(New Size(700, 440), w.Current().Size)
            Assert.True(w.Form.btSave.Enabled)
            ' The turned image can still have its face selected.
            w.Click(w.Form.btSelectFace)
            Assert.True(w.Form.pnlFace.Visible)
            Assert.Empty(w.Closer.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub SelectFaceCropsTheZoneAndRedoDropsIt()
        m_Client.Reset()
        m_Client.AddPages("ID Scanner", Color.Blue)
        Using w As Window = Window.Open("401-00-0006")
            w.Click(w.Form.btScanColor)
            w.Click(w.Form.btSelectFace)
            Assert.True(w.Form.pnlFace.Visible)
            ' While a face is selected, Select Face is disabled; the crop must be between 1.2 and
            ' 1.4 times as tall as it is wide.
            Assert.False(w.Form.btSelectFace.Enabled)
            Dim face As Image = w.Form.pbCroppedImage.Image
            Assert.InRange(face.Height / face.Width, 1.2, 1.4)
            ' Redo drops the face and enables Select Face again, so a second selection can be
            ' made.
            w.Click(w.Form.btRedo)
            Assert.False(w.Form.pnlFace.Visible)
            Assert.True(w.Form.btSelectFace.Enabled)
            ' Zoomed to 100%, the zone stays on the same part of the image.
            w.Form.pnlCropingImage.Controls.OfType(Of Global.RentaLor.ImageCrop)().First().cbZoom.SelectedIndex = 1
            w.Click(w.Form.btSelectFace)
            ' The crop made at 100% must be within 2 pixels of the first crop's width.
            Assert.InRange(w.Form.pbCroppedImage.Image.Width - face.Width, -2, 2)
        End Using
        ' Without the screen-resolution mode, zooming resizes the picture, and a new image starts at 100%.
        Using crop As New Global.RentaLor.ImageCrop(TellerClient.CardBytes(Color.Blue))
            ' Zoom entry 0 resizes PictureBox1 itself; the test expects a width of 672.
            crop.cbZoom.SelectedIndex = 0
            Assert.Equal(672, crop.PictureBox1.Width)
            ' Assigning SourceImage loads a new picture; a 50 by 60 zone then decodes to exactly
            ' 50 by 60, so the new picture is at 100% and the zone is not scaled.
            crop.SourceImage = TellerClient.CardBytes(Color.Red)
            crop.CreateZone(New Rectangle(10, 10, 50, 60), False)
            Assert.Equal(New Size(50, 60), New Bitmap(New MemoryStream(crop.CropedImageBytes)).Size)
        End Using
    End Sub

    <Fact>
    Public Sub BrowsingShowsPagesDatesAndBlockedImages()
        m_Client.Reset()
        Dim table As New DataTable
        ' Builds by hand the table shape SetIdentifierNo takes: ID_pic is typed as image bytes and
        ' the other columns are untyped.
        For Each column As String In {"ID", "MemberNo", "ID_pic", "RemoteID", "IsLinked", "DateSend", "DateConfirm", "Parent_id", "IsCropped", "DateScanned"}
            table.Columns.Add(column, If(column = "ID_pic", GetType(Byte()), GetType(Object)))
        Next
        ' Row 1 has no RemoteID and no DateSend, row 2 has both; the form treats row 2 as blocked,
        ' with the warning shown and remove, rotate and link disabled.
        table.Rows.Add(1, "0000000042", TellerClient.CardBytes(Color.Blue), DBNull.Value, 1, DBNull.Value, DBNull.Value, DBNull.Value, "0", #1/2/2020#)
        table.Rows.Add(2, "0000000042", TellerClient.CardBytes(Color.Red), "DOC-2", 1, #1/3/2020#, DBNull.Value, DBNull.Value, "0", #1/3/2020#)
        Dim ds As New DataSet
        ds.Tables.Add(table)
        Using w As New Window
            w.Form.SetIdentifierNo("402-00-0001", ds)
            Assert.Equal("1/2", w.Form.tbPageNmbr.Text)
            ' The expected text uses ToShortDateString so it matches the machine's culture, the
            ' same as the label.
            Assert.Equal("Date scanned: " + #1/2/2020#.ToShortDateString(), w.Form.lblDateScanned.Text)
            Assert.False(w.Form.btnPreviousImage.Enabled)
            Assert.False(w.Form.lblImageBlockedWarning.Visible)
            Assert.True(w.Form.btRemove.Enabled)
            w.Click(w.Form.btnNextImage)
            Assert.Equal("2/2", w.Form.tbPageNmbr.Text)
            ' On the last page Next is disabled, just as Previous is on the first.
            Assert.False(w.Form.btnNextImage.Enabled)
            Assert.True(w.Form.lblImageBlockedWarning.Visible)
            Assert.False(w.Form.btRemove.Enabled)
            Assert.False(w.Form.btRotLeft.Enabled)
            Assert.False(w.Form.cbLinkID.Enabled)
            w.Click(w.Form.btnPreviousImage)
            Assert.Equal("1/2", w.Form.tbPageNmbr.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ExitAsksAboutUnsavedAndUnlinkedImagesAndNoFace()
        m_Client.Reset()
        m_Client.AddPages("ID Scanner", Color.Blue)
        Using w As Window = Window.Open("401-00-0007")
            w.Click(w.Form.btScanColor)
            ' Leaving with a scanned, unsaved page asks once; Cancel keeps the form open.
            w.Closer.Answer = DialogResult.Cancel
            w.Click(w.Form.btnExit)
            Assert.Equal({"There are unsaved changes. Do you want to exit?"}, w.Closer.Messages)
            Assert.True(w.Form.Visible)
            w.Click(w.Form.btSave)
            ' Cleared so only the second exit's prompts are compared.
            w.Closer.Messages.Clear()
            w.Closer.Answer = DialogResult.OK
            w.Click(w.Form.btnExit)
            ' After saving, exit still asks twice, in this order: no cropped face, then no ID
            ' linked; OK to both closes the form.
            Assert.Equal({"There is no cropped face. Are you sure you want to exit?", "There are no IDs linked to the SSN. Do you want to exit?"}, w.Closer.Messages)
            Assert.False(w.Form.Visible)
        End Using
    End Sub
End Class
