Imports System.Net.Sockets
Imports System.Reflection

<CollectionDefinition("Program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of TellerClient)
End Class

''' <summary>
''' What the program starts from in every test: a teller client folder registered where the program
''' looks for it, the SQL Server stand-in on a port of its own, and the scanner stand-in's folder.
''' </summary>
Public Class TellerClient
    Implements IDisposable
    Public Const PORT As Integer = 14331
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "rentalor-tests-" + Guid.NewGuid().ToString("N"))
    Public ReadOnly Folder As String = Path.Combine(Root, "client")
    Public ReadOnly ScannerFolder As String = Path.Combine(Root, "scanner")
    Public ReadOnly Repository As String = FindRepository()
    Private ReadOnly m_Server As Process
    Private ReadOnly m_sRegisteredBefore As Object

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Directory.CreateDirectory(ScannerFolder)
        m_Server = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" {1} rentalor Teller2010 ""{2}""", Path.Combine(Repository, "stubs/SqlServerStandIn/bin/Debug/net48/SqlServerStandIn.exe"), PORT, Path.Combine(Root, "database.xml"))) With {.UseShellExecute = False})
        For i As Integer = 1 To 100
            Try
                Using New TcpClient("127.0.0.1", PORT)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Belmebex Data Products")
        m_sRegisteredBefore = key.GetValue("VALNEVIKTellerClientPath")
        key.SetValue("VALNEVIKTellerClientPath", Folder)
        Environment.SetEnvironmentVariable("SCANNER_STANDIN_DIR", ScannerFolder)
    End Sub

    Private Shared Function FindRepository() As String
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(folder, "sample-client/VALNEVIKCentral.ini"))
            folder = Path.GetDirectoryName(folder.TrimEnd("/"c))
        End While
        Return folder
    End Function

    Public ReadOnly Property IniFile As String
        Get
            Return Path.Combine(Folder, "VALNEVIKCentral.ini")
        End Get
    End Property

    Public ReadOnly Property LogFile As String
        Get
            Return Path.Combine(Folder, "RentaLor.log")
        End Get
    End Property

    ''' <summary>The sample client's settings file, pointed at this stand-in, with the values given ("Section/Key", value).</summary>
    Public Sub Reset(ParamArray settings() As String)
        File.WriteAllText(IniFile, File.ReadAllText(Path.Combine(Repository, "sample-client/VALNEVIKCentral.ini")).Replace(",14330", "," + PORT.ToString()))
        Dim ini As New Global.RentaLor.INIWrapper(IniFile)
        ini.WriteString("ScanID", "ErrorLogFileName", LogFile)
        For i As Integer = 0 To settings.Length - 2 Step 2
            ini.WriteString(settings(i).Split("/"c)(0), settings(i).Split("/"c)(1), settings(i + 1))
        Next
        For Each source As String In Directory.GetDirectories(ScannerFolder)
            Directory.Delete(source, True)
        Next
    End Sub

    ''' <summary>Image files of the given colours in a source folder of the scanner stand-in: ID cards of 3.5 x 2.2 inches at 96 dpi.</summary>
    Public Function AddPages(ByVal source As String, ParamArray colors() As Color) As String
        Dim folder As String = Path.Combine(ScannerFolder, source)
        Directory.CreateDirectory(folder)
        For i As Integer = 0 To colors.Length - 1
            SaveCard(Path.Combine(folder, "page" + i.ToString() + ".png"), colors(i))
        Next
        Return folder
    End Function

    Public Shared Function Card(ByVal background As Color) As Bitmap
        Dim bmp As New Bitmap(336, 211)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(background)
            g.FillEllipse(Brushes.Yellow, 29, 38, 77, 96)
        End Using
        Return bmp
    End Function

    Public Shared Sub SaveCard(ByVal file As String, ByVal background As Color)
        Using bmp As Bitmap = Card(background)
            bmp.Save(file, Imaging.ImageFormat.Png)
        End Using
    End Sub

    Public Shared Function CardBytes(ByVal background As Color) As Byte()
        Using bmp As Bitmap = Card(background), ms As New MemoryStream
            bmp.Save(ms, Imaging.ImageFormat.Png)
            Return ms.ToArray()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_sRegisteredBefore IsNot Nothing Then Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Belmebex Data Products").SetValue("VALNEVIKTellerClientPath", m_sRegisteredBefore)
        m_Server.Kill()
        Directory.Delete(Root, True)
    End Sub
End Class

''' <summary>
''' Answers the message boxes and dialogs the program opens while a test runs: records their text,
''' answers Yes/OK or No/Cancel as set, opens the file set in the file dialog and presses Scan in the
''' custom scan dialog.
''' </summary>
Public Class DialogCloser
    Implements IDisposable
    Public ReadOnly Messages As New List(Of String)
    Public Answer As DialogResult = DialogResult.OK
    Public FileToOpen As String = ""
    Private WithEvents m_Timer As New Timer With {.Interval = 50}

    Public Sub New()
        m_Timer.Start()
    End Sub

    Private Sub Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_Timer.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If f.GetType().Name = "MessageBoxForm" AndAlso f.Visible Then
                Messages.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                Dim buttons As MessageBoxButtons = CType(f.GetType().GetField("msgbox_buttons", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), MessageBoxButtons)
                f.DialogResult = If(buttons = MessageBoxButtons.YesNo, If(Answer = DialogResult.OK, DialogResult.Yes, DialogResult.No), DialogResult.OK)
            ElseIf TypeOf f Is Global.RentaLor.ExitCancel AndAlso f.Visible Then
                Messages.Add(CType(f, Global.RentaLor.ExitCancel).lblMessage.Text)
                f.DialogResult = Answer
            ElseIf f.GetType().Name = "DialogForm" AndAlso f.Visible Then
                ' The file dialog: its file name box is the empty combo box.
                f.Controls.OfType(Of ComboBox)().First(Function(c) c.Text = "" AndAlso c.GetType() Is GetType(ComboBox)).Text = FileToOpen
                f.Controls.OfType(Of Button)().First(Function(b) b.Text = "Open").PerformClick()
            ElseIf TypeOf f Is Global.RentaLor.CustomScan AndAlso f.Visible Then
                CType(f, Global.RentaLor.CustomScan).OK_Button.PerformClick()
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Timer.Dispose()
    End Sub
End Class

''' <summary>The RentaLor window as the teller client starts it, with what a user does in it.</summary>
Friend Class Window
    Implements IDisposable
    Public ReadOnly Form As Global.RentaLor.RentaLor
    Public ReadOnly Closer As New DialogCloser

    Public Sub New()
        Form = New Global.RentaLor.RentaLor
        Form.Show()
        Application.DoEvents()
    End Sub

    ''' <summary>The window the document system's library call opens; Form is Nothing when it opens none.</summary>
    Public Sub New(ByVal identifierNo As String, ByVal images As DataTable)
        Call New Global.RentaLor.RentaLorLibrary().ShowScanIDWindow(identifierNo, images)
        Form = Application.OpenForms.OfType(Of Global.RentaLor.RentaLor)().FirstOrDefault(Function(f) Not f.IsDisposed)
        Application.DoEvents()
    End Sub

    ''' <summary>A new window with a person opened: the SSN and the member number typed, each with Enter.</summary>
    Public Shared Function Open(ByVal ssn As String) As Window
        Dim w As New Window
        w.Type(w.Form.tbSSNNmbr, ssn)
        w.Type(w.Form.tbMemberNo, "42")
        Return w
    End Function

    ''' <summary>Types the text into the box and presses Enter, as the form's key handlers see it.</summary>
    Public Sub Type(ByVal box As TextBox, ByVal text As String)
        box.Text = text
        Dim handler As String = If(box Is Form.tbSSNNmbr, "tbSSNNmbr", "tbMemberNo")
        Invoke(handler + "_KeyDown", box, New KeyEventArgs(Keys.Enter))
        Invoke(handler + "_KeyPress", box, New KeyPressEventArgs(ChrW(13)))
        Application.DoEvents()
    End Sub

    Public Function Invoke(ByVal method As String, ParamArray args() As Object) As Object
        Return GetType(Global.RentaLor.RentaLor).GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).Invoke(Form, args)
    End Function

    Public Function Field(ByVal name As String) As Object
        Return GetType(Global.RentaLor.RentaLor).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form)
    End Function

    Public Sub Click(ByVal button As Button)
        button.PerformClick()
        Application.DoEvents()
    End Sub

    ''' <summary>The image the window shows now.</summary>
    Public Function Current() As Bitmap
        Dim crop As Global.RentaLor.ImageCrop = Form.pnlCropingImage.Controls.OfType(Of Global.RentaLor.ImageCrop)().First()
        Return New Bitmap(New MemoryStream(crop.SourceImage))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Form IsNot Nothing AndAlso Not Form.IsDisposed Then
            GetType(Global.RentaLor.RentaLor).GetField("m_bForceClose", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Form, True)
            Form.Close()
            Form.Dispose()
        End If
        Application.DoEvents()
        Closer.Dispose()
    End Sub
End Class
