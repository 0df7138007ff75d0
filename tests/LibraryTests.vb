''' <summary>The document system's call, and the rules it rests on.</summary>
<Collection("Program")>
Public Class LibraryTests
    ''' <summary>
    ''' Shared client handed in through the constructor; each test starts with Reset.
    ''' </summary>
    Private ReadOnly m_Client As TellerClient

    Public Sub New(ByVal client As TellerClient)
        m_Client = client
    End Sub

    ''' <summary>The images table the document system hands in: one row per (image, DMSDocID, IsCropped, CDPXMLFilename).</summary>
    Private Shared Function Images(ParamArray rows()() As Object) As DataTable
        ' Image holds raw bytes; the other columns are added without a type, so they are String
        ' columns.
        Dim table As New DataTable("Images")
        table.Columns.Add("Image", GetType(Object))
        For Each column As String In {"MemberNo", "IsCropped", "DMSDocID", "CDPXMLFilename", "IsLinkedToSSN"}
            table.Columns.Add(column)
        Next
        For Each row() As Object In rows
            ' Each argument is (image, DMSDocID, IsCropped, CDPXMLFilename), but the table order
            ' is Image, MemberNo, IsCropped, DMSDocID, so row(2) fills IsCropped and row(1) fills
            ' DMSDocID; MemberNo is always "12345" and IsLinkedToSSN "1".
            table.Rows.Add(row(0), "12345", row(2), row(1), row(3), "1")
        Next
        Return table
    End Function

    <Fact>
    Public Sub CallOpensTheWindowForThePerson()
        m_Client.Reset()
        Dim face As Byte() = TellerClient.CardBytes(Color.Yellow)
        ' A yellow face (IsCropped "1") and two pages: the face is not counted as a page, so "1/2"
        ' shows with the red page current, and "12345" is zero-padded to ten digits.
        Using w As New Window("501-00-0001", Images({face, "DOC-F", "1", ""}, {TellerClient.CardBytes(Color.Red), "DOC-1", "0", ""}, {TellerClient.CardBytes(Color.Blue), "DOC-2", "0", ""}))
            Assert.True(w.Form.Visible)
            Assert.Equal("501-00-0001", w.Form.tbSSNNmbr.Text)
            Assert.False(w.Form.tbSSNNmbr.Enabled)
            Assert.Equal("0000012345", w.Form.tbMemberNo.Text)
            Assert.False(w.Form.tbMemberNo.Enabled)
            Assert.Equal("1/2", w.Form.tbPageNmbr.Text)
            Assert.True(w.Form.pnlFace.Visible)
            Assert.True(w.Current().GetPixel(300, 200).R > 200)
            Assert.Empty(w.Closer.Messages)
            ' A second call while the window is open only brings it forward.
            Using second As New Window("501-00-0009", Images({face, "DOC-9", "0", ""}))
                Assert.Equal({"RentaLor already running."}, w.Closer.Messages)
                Assert.Same(w.Form, second.Form)
                Assert.Equal("501-00-0001", w.Form.tbSSNNmbr.Text)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub UnlinkingTheDocumentFacesImageAsksFirst()
        m_Client.Reset()
        Using w As New Window("505-00-0001", Images({TellerClient.CardBytes(Color.Yellow), "DOC-10", "1", ""}, {TellerClient.CardBytes(Color.Red), "DOC-11", "0", ""}))
            ' Cancel must leave the box checked and the face in place; only OK removes the face.
            w.Closer.Answer = DialogResult.Cancel
            w.Form.cbLinkID.Checked = False
            Application.DoEvents()
            Assert.Equal({"Unchecking the Link ID to SSN checkbox will remove the cropped image and save all uncommitted changes.  Do you want to proceed?"}, w.Closer.Messages)
            Assert.True(w.Form.cbLinkID.Checked)
            Assert.True(w.Form.pnlFace.Visible)
            w.Closer.Answer = DialogResult.OK
            w.Form.cbLinkID.Checked = False
            Application.DoEvents()
            Assert.False(w.Form.pnlFace.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub SavedDocumentImagesComeBackOnceAndRemovedOnesStayAway()
        m_Client.Reset()
        ' The same table is handed in on both calls, so the second call receives all three
        ' document rows again.
        Dim table As DataTable = Images({TellerClient.CardBytes(Color.Red), "DOC-3", "0", ""}, {TellerClient.CardBytes(Color.Blue), "DOC-4", "0", ""}, {TellerClient.CardBytes(Color.Green), "DOC-5", "0", ""})
        Using w As New Window("502-00-0001", table)
            ' Rotates and saves the first page, then removes the second (DOC-4).
            w.Click(w.Form.btRotLeft)
            w.Click(w.Form.btSave)
            w.Click(w.Form.btnNextImage)
            w.Click(w.Form.btRemove)
            Assert.Equal("1/2", w.Form.tbPageNmbr.Text)
        End Using
        Using w As New Window("502-00-0001", table)
            Assert.Equal("1/2", w.Form.tbPageNmbr.Text)
            ' The second call shows two pages, not three, and the first is the stored rotated copy
            ' rather than the document's original.
            Assert.Equal(New Size(211, 336), w.Current().Size)
            w.Click(w.Form.btnNextImage)
            ' Color.Green is (0, 128, 0), hence G above 100 and R below 60: the second page is
            ' DOC-5, so the removed DOC-4 does not return.
            Assert.True(w.Current().GetPixel(300, 200).G > 100 AndAlso w.Current().GetPixel(300, 200).R < 60)
            Assert.Empty(w.Closer.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub ListPutsTheLocalFaceAndItsImageFirstAndNothingTwice()
        m_Client.Reset()
        m_Client.AddPages("ID Scanner", Color.Blue, Color.Red)
        Using w As Window = Window.Open("503-00-0001")
            w.Click(w.Form.btScanColor)
            w.Click(w.Form.btSelectFace)
            w.Click(w.Form.btSave)
        End Using
        ' Local rows: 1 the blue image, 2 the red one, 3 its face. DOC-6 names local ID 1 in its file name.
        Using w As New Window
            w.Form.tbSSNNmbr.Text = "503-00-0001"
            ' A row without a document ID is left out.
            Dim incoming As DataTable = Images({TellerClient.CardBytes(Color.Green), "DOC-6", "0", "a_b_c_d_" + LocalId(w, "503-00-0001", 0) + ".xml"}, {TellerClient.CardBytes(Color.Yellow), "DOC-7", "0", ""}, {TellerClient.CardBytes(Color.Red), DBNull.Value, "0", ""})
            ' Merges the form's local rows for the SSN with the incoming table. Expected order:
            ' local face (IsCropped 1), its red image, DOC-7, then the blue local image. DOC-6 is
            ' absent because its file name points at a local row, and local rows carry no
            ' RemoteID.
            Dim list As DataTable = Global.RentaLor.RentaLorLibrary.CreateListOfImages(w.Form, incoming, "503-00-0001", "")
            ' Each row is flattened to ID/RemoteID/IsCropped so order, content and missing entries
            ' are checked in one comparison.
            Dim ids As String() = list.Rows.Cast(Of DataRow)().Select(Function(r) r("ID").ToString() + "/" + r("RemoteID").ToString() + "/" + r("IsCropped").ToString()).ToArray()
            Dim local As Func(Of Integer, String) = Function(i) LocalId(w, "503-00-0001", i)
            ' Local IDs are read back rather than assumed, since the database assigns them.
            Assert.Equal({local(2) + "//1", local(1) + "//0", "/DOC-7/0", local(0) + "//0"}, ids)
        End Using
        ' The document's face comes back for an image whose local face is already stored: the pair, once.
        Using w As New Window("503-00-0002", Images({TellerClient.CardBytes(Color.Red), "DOC-12", "0", ""}))
            w.Click(w.Form.btSelectFace)
            w.Click(w.Form.btSave)
        End Using
        Using w As New Window("503-00-0002", Images({TellerClient.CardBytes(Color.Red), "DOC-12", "1", ""}))
            ' The document's face and the stored local face give one page and one face, not
            ' duplicates.
            Assert.Equal("1/1", w.Form.tbPageNmbr.Text)
            Assert.True(w.Form.pnlFace.Visible)
            Assert.Empty(w.Closer.Messages)
        End Using
    End Sub

    Private Shared Function LocalId(ByVal w As Window, ByVal ssn As String, ByVal index As Integer) As String
        ' Relies on the order LoadImages returns rows for the SSN: blue image, red image, face.
        Return w.Form.DatabaseWrapper.LoadImages(ssn).Tables(0).Rows(index)("ID").ToString()
    End Function

    <Fact>
    Public Sub FileNameNamesALocalIdInItsFifthPart()
        Dim ds As New DataSet
        ds.Tables.Add().Columns.Add("ID", GetType(Integer))
        ds.Tables(0).Rows.Add(42)
        ' The tests pin the rule: the fifth underscore-separated part, without its extension, must
        ' equal a local ID. "42.xml" and "42_x.xml" both match 42; only four parts, no ".xml", or
        ' a non-numeric part do not.
        Assert.True(Global.RentaLor.RentaLorLibrary.IsExistInLocalDataset(ds, "a_b_c_d_42.xml"))
        Assert.True(Global.RentaLor.RentaLorLibrary.IsExistInLocalDataset(ds, "a_b_c_d_42_x.xml"))
        Assert.False(Global.RentaLor.RentaLorLibrary.IsExistInLocalDataset(ds, "a_b_c_d_43.xml"))
        Assert.False(Global.RentaLor.RentaLorLibrary.IsExistInLocalDataset(ds, "a_b_c_42.xml"))
        Assert.False(Global.RentaLor.RentaLorLibrary.IsExistInLocalDataset(ds, "a_b_c_d_42"))
        Assert.False(Global.RentaLor.RentaLorLibrary.IsExistInLocalDataset(ds, "a_b_c_d_x.xml"))
    End Sub

    <Fact>
    Public Sub BadCallsOpenNoWindow()
        m_Client.Reset()
        ' An empty SSN and a Nothing table each stop the call before any form exists; the empty
        ' identifier is written to the log.
        Using w As New Window("", Images({TellerClient.CardBytes(Color.Red), "DOC-8", "0", ""}))
            Assert.Null(w.Form)
        End Using
        Using w As New Window("504-00-0002", Nothing)
            Assert.Null(w.Form)
        End Using
        Assert.Contains("RentaLorLibrary::CheckRows: IdentifierNo is empty.", File.ReadAllText(m_Client.LogFile))
        ' Old dumps are deleted so the count below sees only the one from the bad image.
        For Each dump As String In Directory.GetFiles(m_Client.Folder, "*.dat")
            File.Delete(dump)
        Next
        Dim notAnImage As Byte() = Text.Encoding.ASCII.GetBytes("not an image")
        ' One bad byte array fails the whole call; its bytes are written unchanged to one
        ' RentaLor2_*.dat file, and the log text becomes the assertion message if the count is
        ' off.
        Using w As New Window("504-00-0001", Images({TellerClient.CardBytes(Color.Red), "DOC-8", "0", ""}, {notAnImage, "DOC-9", "0", ""}))
            Assert.Null(w.Form)
        End Using
        Dim dumps As String() = Directory.GetFiles(m_Client.Folder, "RentaLor2_*.dat")
        Assert.True(dumps.Length = 1, File.ReadAllText(m_Client.LogFile))
        Assert.Equal(notAnImage, File.ReadAllBytes(dumps(0)))
        Assert.Contains("Byte array is not image.", File.ReadAllText(m_Client.LogFile))
        ' Errors after a failed call are shown again.
        File.Delete(m_Client.IniFile)
        Using w As New Window
            Assert.Contains("Error: Could not find VALNEVIKCentral settings.", w.Closer.Messages)
        End Using
    End Sub
End Class
