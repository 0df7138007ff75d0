''' <summary>Start, looking up a person, member number, exit and log.</summary>
<Collection("Program")>
Public Class ProgramTests
    Private ReadOnly m_Client As TellerClient

    Public Sub New(ByVal client As TellerClient)
        m_Client = client
    End Sub

    <Fact>
    Public Sub StartReadsTheSettingsFile()
        ' Reset takes section/key and value pairs: here the crop rectangle, read back as x, y,
        ' width, height, and the scanner name.
        m_Client.Reset("ScanID/CropingProperties", "20, 90, 85, 110", "Scanners/ScanID", "Desk (STX)")
        Using w As New Window
            Assert.Empty(w.Closer.Messages)
            Assert.True(w.Form.DatabaseWrapper.CheckConnection())
            Assert.Equal(New Rectangle(20, 90, 85, 110), Global.RentaLor.My.MySettings.Default.CropingProperties)
            Assert.False(w.Form.btCustomScan.Enabled)
            Assert.Equal("Version: 1.2010.0216.0446", w.Form.tsVersion.Text)
        End Using
        ' A login the database refuses.
        m_Client.Reset("SQL database/Login", "somebody")
        Using w As New Window
            ' The error goes to a message box rather than an exception.
            Assert.Contains("Can't connect to database.", w.Closer.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub NoSettingsFileClosesTheWindow()
        m_Client.Reset()
        ' Without the settings file the error is shown and the form is hidden.
        File.Delete(m_Client.IniFile)
        Using w As New Window
            Assert.Contains("Error: Could not find VALNEVIKCentral settings.", w.Closer.Messages)
            Assert.False(w.Form.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub SsnIsCheckedThenTheMemberNumberIsAsked()
        m_Client.Reset()
        Using w As New Window
            ' "12345" matches neither allowed form, but "12-3456789" (two digits, seven digits)
            ' does; the error then moves to the empty member number and the main panel stays
            ' disabled.
            w.Type(w.Form.tbSSNNmbr, "12345")
            Assert.Equal("SSN/EIN must be in format XX-XXXXXXX or XXX-XX-XXXX", w.Form.epValidator.GetError(w.Form.tbSSNNmbr))
            w.Type(w.Form.tbSSNNmbr, "12-3456789")
            Assert.Equal("", w.Form.epValidator.GetError(w.Form.tbSSNNmbr))
            Assert.Equal("Member number has to be filled in.", w.Form.epValidator.GetError(w.Form.tbMemberNo))
            Assert.False(w.Form.pnlMain.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub MemberNumberIsDigitsPaddedToTen()
        m_Client.Reset()
        Using w As New Window
            w.Type(w.Form.tbSSNNmbr, "111-22-3333")
            ' Non-digits get a message box and keep the panel disabled; "12345" is left-padded to
            ' ten characters and unlocks the panel with no pages, "0/0".
            w.Type(w.Form.tbMemberNo, "12a")
            Assert.Contains("Member No. must be numeric.", w.Closer.Messages)
            Assert.False(w.Form.pnlMain.Enabled)
            w.Type(w.Form.tbMemberNo, "12345")
            Assert.Equal("0000012345", w.Form.tbMemberNo.Text)
            Assert.True(w.Form.pnlMain.Enabled)
            Assert.Equal("0/0", w.Form.tbPageNmbr.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ExitWritesTheSettingsBack()
        ' The ScanRegion given at start must be written back unchanged, beside the form's position
        ' at exit.
        m_Client.Reset("ScanID/ScanRegion", "8, 4, 64, 32")
        Using w As New Window
            w.Form.Left = 40
            w.Form.Top = 30
            w.Click(w.Form.btnExit)
            ' After exit the form may be disposed or only hidden; either passes.
            Assert.True(w.Form.IsDisposed OrElse Not w.Form.Visible)
        End Using
        Dim ini As New Global.RentaLor.INIWrapper(m_Client.IniFile)
        Assert.Equal("40", ini.GetString("ScanID", "Left", ""))
        Assert.Equal("30", ini.GetString("ScanID", "Top", ""))
        Assert.Equal("8, 4, 64, 32", ini.GetString("ScanID", "ScanRegion", ""))
    End Sub

    <Fact>
    Public Sub LogStartsAgainPast100000Bytes()
        m_Client.Reset()
        ' 100001 characters is just over the limit; after one start the log is under 100000, its
        ' first line names ClearLogFile, and startup is logged again.
        File.WriteAllText(m_Client.LogFile, New String("x"c, 100001))
        Using w As New Window
        End Using
        Dim log As String = File.ReadAllText(m_Client.LogFile)
        Assert.True(log.Length < 100000)
        Assert.Contains("RentaLorLibrary::ClearLogFile", log.Split(ChrW(10))(0))
        Assert.Contains("RentaLor::LoadTellerSettings: Starting Version: 1.2010.0216.0446", log)
        ' A smaller log is kept.
        File.WriteAllText(m_Client.LogFile, New String("x"c, 1000))
        Using w As New Window
        End Using
        Assert.StartsWith(New String("x"c, 1000), File.ReadAllText(m_Client.LogFile))
    End Sub
End Class
