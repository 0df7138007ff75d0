Imports RentaLor.FindWindow
Imports System.Security.Cryptography
Imports System.Text
Imports System.IO
Imports System.Text.RegularExpressions

Friend Class RentaLor
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Crop control that shows the current image. It stays Nothing until SetZonerImage first
    ''' creates it, and UpdateNavigation checks for Nothing before touching its zone or visibility.
    ''' </summary>
    Private m_Zoner As ImageCrop
    ' Class to keep track of images and currently selected image
    Public Class CIDImage
        Implements IDisposable
        ''' <summary>
        ''' Encoded image bytes as received from the file, scanner or database row. Rotate replaces
        ''' them with re-encoded JPEG bytes, and Dispose releases the reference.
        ''' </summary>
        Friend OriginalImage() As Byte = Nothing
        ''' <summary>
        ''' Keeps the link flag the image had when it was constructed. SaveCurrentImage compares
        ''' Linked against it to decide whether an unchanged image's local row can be removed, and
        ''' to build the flag it passes to the update calls.
        ''' </summary>
        Friend OriginalLinked As Boolean = True
        Friend Linked As Boolean = True
        Friend NewImage As Boolean = False


        ''' <summary>
        ''' Empty for local scans and added files. When set, AddImage clears the scan date and
        ''' ImageChanged, and SaveCurrentImage updates by this id instead of inserting when there is
        ''' no local row.
        ''' </summary>
        Friend DMSDocID As String = ""
        Friend CDPXMLFilename As String = ""
        ''' <summary>
        ''' Starts True for images that are not new. A link change or a rotation sets it False, and
        ''' btSave_Click saves every image whose flag is False.
        ''' </summary>
        Friend Saved As Boolean = False
        ''' <summary>
        ''' Defaults to the creation time. It can be set to Nothing (DateTime.MinValue), which
        ''' UpdateNavigation treats as no date.
        ''' </summary>
        Friend DateScaned As Date = Now
        ''' <summary>
        ''' Zero or less means no local row exists yet, so SaveCurrentImage inserts. A positive
        ''' value means later saves and removals address the row by this id.
        ''' </summary>
        Friend LocalDatabaseID As Integer = 0
        ''' <summary>
        ''' Set when a row was sent but not yet confirmed. UpdateNavigation disables linking,
        ''' removing, rotating and face selection while it is True.
        ''' </summary>
        Friend Blocked As Boolean = False
        ''' <summary>
        ''' Combined with Linked in SaveCurrentImage. True yields link codes 0 or 1, and False
        ''' yields 2 or 3.
        ''' </summary>
        Friend ImageChanged As Boolean = True
        ''' <summary>
        ''' Path of a file the image was loaded from. After a successful save, SaveCurrentImage
        ''' deletes that file.
        ''' </summary>
        Friend sFilePath As String = ""

        ''' <summary>
        ''' Copies the arguments and records bLinked both as Linked and as OriginalLinked. Saved
        ''' starts True only for images that are not new. Exceptions are logged and not rethrown, so
        ''' a failure leaves the remaining fields at their defaults.
        ''' </summary>
        Friend Sub New(ByVal abOriginalImage() As Byte, ByVal bLinked As Boolean, ByVal IsNew As Boolean, ByVal sDMSDocID As String, ByVal sCDPXMLFileName As String, ByVal iLocalDBID As Integer, ByVal IsBlocked As Boolean)
            Try
                Me.OriginalImage = abOriginalImage
                Me.Linked = bLinked
                Me.NewImage = IsNew
                Me.OriginalLinked = bLinked
                Me.DMSDocID = sDMSDocID
                Me.CDPXMLFilename = sCDPXMLFileName
                Me.LocalDatabaseID = iLocalDBID
                Me.Blocked = IsBlocked
                If Not IsNew Then Me.Saved = True
            Catch Exc As System.Exception
                RentaLorLibrary.ProcessError("CCropImage::New", Exc)
            End Try
        End Sub
        ''' <summary>
        ''' Drops the byte array reference. RemoveCurrentImage calls this after taking the image out
        ''' of m_cImages.
        ''' </summary>
        Friend Sub Dispose() Implements IDisposable.Dispose
            Try
                Me.OriginalImage = Nothing
                System.GC.SuppressFinalize(Me)
            Catch Exc As Exception
                RentaLorLibrary.ProcessError("CCropImage::Dispose", Exc)
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' CIDImage entries in display order. The position plus one is the page number shown, and the
    ''' previous, next and remove actions all navigate by IndexOf on this list.
    ''' </summary>
    Private m_cImages As New ArrayList()
    Private m_iPic As Integer
    ''' <summary>
    ''' When True, FormClosing skips every unsaved-change prompt. It is set when settings cannot be
    ''' loaded and when the main panel is still disabled at close time.
    ''' </summary>
    Private m_bForceClose As Boolean = False
    ''' <summary>
    ''' The image shown in the crop control. btSave_Click points it at each unsaved image in turn,
    ''' because SaveCurrentImage only works on this field, and then restores it.
    ''' </summary>
    Private m_ciCurrentImage As CIDImage

    Private m_sScannerName As String = ""
    ''' <summary>
    ''' True when the INI scanner name contains " (STX)". The color and grayscale buttons then go
    ''' through ScanSTX instead of the TWAIN path, and the custom scan button is disabled.
    ''' </summary>
    Private m_bIsSTXScaner As Boolean = False
    ''' <summary>
    ''' Chooses the alternate fixed scan rectangles in the scan button handlers and the alternate
    ''' default ScanRegion in LoadTellerSettings.
    ''' </summary>
    Private m_bIsCenterFeedScanner As Boolean = False ' determines if the scanner has the ability to detect the center of the page and scan if it is fed in not exactly center
    Private m_sConnectionString As String = ""
    ''' <summary>
    ''' Timeout passed to SetExcella. It defaults to 5000 and is replaced by the INI value
    ''' IDScanTimeout.
    ''' </summary>
    Private m_iSTXScanTimeout As Integer = 5000
    ''' <summary>
    ''' Read from EnforceFaceCropping. It shows the hint label and makes FormClosing ask before
    ''' closing while no saved face crop exists.
    ''' </summary>
    Private m_bForceCrop As Boolean = True
    Private m_DatabaseWrapper As DatabaseWrapper = Nothing
    Private m_sIniFileName As String = ""


    ''' <summary>
    ''' Read from SSNHashed in the INI. HashedSSN consults it for every database call.
    ''' </summary>
    Private m_bIsSSNHashed As Boolean = False
    ''' <summary>
    ''' Set by SetMemberNo when the passed number fails CheckMemberNo. SetIdentifierNo then disables
    ''' the scan and edit controls, and FormClosing returns at once without prompting.
    ''' </summary>
    Private m_bMemberNoError As Boolean = False
    ' Returns SSN either hashed or not depending on the setting
    Public ReadOnly Property HashedSSN() As String
        Get
            ' Hashes the text exactly as typed, dashes included, as ASCII with SHA-256 and returns
            ' it Base64-encoded (44 characters). "123-45-6789" and "123456789" therefore produce
            ' different keys, and every lookup, save and removal depends on the same typed form.
            If m_bIsSSNHashed Then
                Dim sha256 As New SHA256Managed()
                Return Convert.ToBase64String(sha256.ComputeHash(System.Text.Encoding.ASCII.GetBytes(tbSSNNmbr.Text)))
            Else
                Return tbSSNNmbr.Text ' SSN is not hashed
            End If
        End Get
    End Property


    ''' <summary>
    ''' When True, SetIdentifierNo locks the SSN and member number boxes and does not select the
    ''' first image, and SetMemberNo logs a badly formatted member number.
    ''' </summary>
    Private m_bExternalCall As Boolean = False
    Friend Property ExternalCall() As Boolean
        Get
            Return m_bExternalCall
        End Get
        Set(ByVal value As Boolean)
            m_bExternalCall = value
        End Set
    End Property

    Private Const DEFAULT_LINK_VALUE As Boolean = False
    ''' <summary>
    ''' Bytes of the face crop. Nothing means no crop exists, which makes UpdateNavigation show the
    ''' crop zone instead of the face panel.
    ''' </summary>
    Private m_abytCroppedImage() As Byte = Nothing
    ''' <summary>
    ''' Document id of the crop as loaded. RemoveCroppedImage falls back to removing by this id, and
    ''' SaveCurrentImage passes it to UpdateImageByDMSDocID.
    ''' </summary>
    Private m_sCroppedDMSDocID As String = ""
    Private m_sCroppedCDPXMLFilename As String = ""
    ''' <summary>
    ''' Copied from the crop row's sent-but-unconfirmed state. UpdateNavigation uses it to block the
    ''' crop source image and to disable Redo.
    ''' </summary>
    Private m_bCroppedBlocked As Boolean = False
    ''' <summary>
    ''' False while the crop exists only on screen. SaveCurrentImage sends the crop bytes with its
    ''' source image only while this is False, and sets it True after a successful save.
    ''' </summary>
    Friend m_bCroppedSaved As Boolean = False
    ''' <summary>
    ''' The image the face crop belongs to. It is Nothing while no crop exists, and also right after
    ''' loading a crop row until the Parent_id match at the end of LoadImagesFromDatabase finds it.
    ''' </summary>
    Private m_ciCroppedFromImage As CIDImage = Nothing


    ''' <summary>
    ''' g_frmCurrentScan holds this form's handle only while Scan or ScanSTX is running.
    ''' Reactivating the form during that time hands the handle to CheckOpenScan.
    ''' </summary>
    Private Sub RentaLor_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        If g_frmCurrentScan = Me.Handle.ToInt32() Then
            CheckOpenScan(Me.Handle.ToInt32)
        End If
    End Sub

    Private Sub ScanID_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try

            ' Recomputes the stored crop zone's height from its width at an 85:110 ratio, so width
            ' 85 gives height 110 and width 100 gives 100 * 110 / 85 = 129.4, stored as 129.
            ' LoadTellerSettings then replaces the whole rectangle from the INI, so this ratio
            ' only survives when that parse fails.
            My.Settings.CropingProperties = New Rectangle(My.Settings.CropingProperties.X, My.Settings.CropingProperties.Y, My.Settings.CropingProperties.Width, My.Settings.CropingProperties.Width * 110 / 85)


            Me.tsVersion.Text = VERSION

            ' Must run before the database wrapper is created, because it builds
            ' m_sConnectionString. When the INI is missing it sets m_bForceClose and closes the
            ' form.
            LoadTellerSettings()
            ' A stored position of 0,0 means no position was saved, so the form is centered.
            ' Stored values that are not smaller than the primary screen's height or width fall
            ' back to 0, so the form opens on screen.
            If My.Settings.Left = 0 And My.Settings.Top = 0 Then
                Me.StartPosition = FormStartPosition.CenterScreen
            Else
                Me.StartPosition = FormStartPosition.Manual
                If Screen.PrimaryScreen.Bounds.Height > My.Settings.Top Then
                    Me.Top = My.Settings.Top
                Else
                    Me.Top = 0
                End If

                If Screen.PrimaryScreen.Bounds.Width > My.Settings.Left Then
                    Me.Left = My.Settings.Left
                Else
                    Me.Left = 0
                End If
            End If

            ' Creating database wrapper
            m_DatabaseWrapper = New DatabaseWrapper(m_sConnectionString)

            ' A failed connection check only shows a message, and the form keeps loading.
            If Not Me.DatabaseWrapper.CheckConnection() Then
                MsgBox("Can't connect to database.")
            End If
            ' No image is loaded yet, so this takes the empty branch and disables the image
            ' buttons.
            UpdateNavigation()
        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::ScanID_Load", exc)
        End Try
    End Sub

    Public ReadOnly Property DatabaseWrapper() As DatabaseWrapper
        Get
            Return m_DatabaseWrapper
        End Get
    End Property

    ''' <summary>
    ''' Reads the INI in a fixed order: scanner, color, timeout, connection string, then a nested
    ''' block for geometry, log, button and duplex settings. A parse failure inside the nested block
    ''' is logged and leaves the later settings in that block at their previous values. Any other
    ''' failure closes the form with m_bForceClose set, so FormClosing does not prompt.
    ''' </summary>
    Private Sub LoadTellerSettings()
        Try

            If System.IO.File.Exists(m_sIniFileName) Then
                Dim INI As New INIWrapper(m_sIniFileName)
                g_bLogged = INI.GetBoolean("ScanID", "Log", False)
                Dim strScannerName As String = INI.GetString("Scanners", "ScanID", "Twain")

                ' The suffix must not be at position 0. For example "Scanner A (STX)" becomes name
                ' "Scanner A" with the STX flag set.
                If strScannerName.IndexOf(" (STX)") > 0 Then
                    m_bIsSTXScaner = True
                    m_sScannerName = strScannerName.Replace(" (STX)", "")
                Else
                    m_bIsSTXScaner = False
                    m_sScannerName = strScannerName
                End If

                ' Applies only when no default button is stored yet. The DefaultScanButton read
                ' further down overwrites this value whenever execution reaches it.
                If My.Settings.DefaultScanButton = 0 Then
                    If INI.GetString("Scanners", "IDScanColor", "Color") = "Grayscale" Then
                        My.Settings.DefaultScanButton = 2
                        My.Settings.IsScanColor = False
                    Else
                        My.Settings.DefaultScanButton = 1
                        My.Settings.IsScanColor = True
                    End If
                End If

                m_iSTXScanTimeout = INI.GetInteger("Scanners", "IDScanTimeout", 5000)

                m_bIsCenterFeedScanner = INI.GetBoolean("Scanners", "CenterFeed", False)

                ' Data source and catalog come from the INI, with defaults when the keys are
                ' missing.
                m_sConnectionString = "Data Source=" & INI.GetString("SQL database", "Alias", "(local)") & ";Initial Catalog=" & INI.GetString("SQL database", "Database", "VALNEVIKTeller4")

                ' Only the exact value "SQL" switches to a SQL login with the decrypted password.
                ' Any other value, including an empty one, uses integrated security.
                If INI.GetString("SQL database", "Authentication", "") = "SQL" Then
                    m_sConnectionString = Me.m_sConnectionString & ";Integrated Security=False;User ID=" & INI.GetString("SQL database", "Login", "VALNEVIKManage") & ";Password=" & GetDecryptedPassword(INI.GetString("SQL database", "psw", "VALNEVIKManage"))
                Else
                    m_sConnectionString = Me.m_sConnectionString & ";Integrated Security=true"
                End If

                m_bForceCrop = INI.GetBoolean("ScanID", "EnforceFaceCropping", True)

                Try
                    ' Each setting has the form "x, y, w, h", split on commas and trimmed. Fewer
                    ' than four parts or a non-integer part throws and lands in the catch below.
                    Dim sCropingProperties As String = INI.GetString("ScanID", "CropingProperties", "16, 85, 85, 110")
                    My.Settings.CropingProperties = New Rectangle(CInt(sCropingProperties.Split(",")(0).Trim()), CInt(sCropingProperties.Split(",")(1).Trim()), CInt(sCropingProperties.Split(",")(2).Trim()), CInt(sCropingProperties.Split(",")(3).Trim()))
                    Dim sDefaultScanRegion As String = "0, 0, 128, 192"
                    ' For center-feed scanners the default region starts at X 72 instead of 0. The
                    ' width and height stay the same.
                    If m_bIsCenterFeedScanner Then
                        sDefaultScanRegion = "72, 0, 128, 192"
                    End If

                    Dim sScanRegion As String = INI.GetString("ScanID", "ScanRegion", sDefaultScanRegion)
                    My.Settings.ScanRegion = New Rectangle(CInt(sScanRegion.Split(",")(0).Trim()), CInt(sScanRegion.Split(",")(1).Trim()), CInt(sScanRegion.Split(",")(2).Trim()), CInt(sScanRegion.Split(",")(3).Trim()))

                    ' CBool parses the "True" or "False" text that RentaLor_FormClosed writes
                    ' back.
                    My.Settings.IsScanColor = CBool(INI.GetString("ScanID", "IsScanColor", "True"))
                    My.Settings.ErrorLogFileName = INI.GetString("ScanID", "ErrorLogFileName", "RentaLor.log")

                    RentaLorLibrary.ClearLogFile(100000)

                    ' Reads Default Scan Button from ini file
                    My.Settings.DefaultScanButton = CInt(INI.GetString("ScanID", "DefaultScanButton", "0"))

                    ' Only the exact string "1" enables duplex. Any other value disables it.
                    If INI.GetString("Scanners", "IDDuplex", "0") = "1" Then
                        My.Settings.IsDuplex = True
                    Else
                        My.Settings.IsDuplex = False
                    End If

                    ' ScanID_Load reads these back right after this method returns to place the
                    ' form.
                    My.Settings.Top = CInt(INI.GetString("ScanID", "Top", "0"))
                    My.Settings.Left = CInt(INI.GetString("ScanID", "Left", "0"))

                Catch exc As System.Exception
                    RentaLorLibrary.ProcessError("RentaLor::LoadTellerSettings::Read Values", exc)
                End Try

                RentaLorLibrary.WriteToLog("RentaLor::LoadTellerSettings", "Starting " + VERSION)
                ' Read outside the nested block, so a geometry parse failure does not leave SSN
                ' hashing at its default.
                m_bIsSSNHashed = INI.GetBoolean("ScanID", "SSNHashed", False)
                RentaLorLibrary.WriteToLog("RentaLor::LoadTellerSettings", IIf(m_bIsSSNHashed, "SSN will be hashed.", "SSN will not be hashed.").ToString())

            Else
                ' A missing INI is fatal. m_bForceClose is set before Close so FormClosing does
                ' not ask about unsaved work.
                RentaLorLibrary.ProcessError("RentaLor::LoadTellerSettings", New System.Exception("Could not find VALNEVIKCentral settings."))
                m_bForceClose = True
                Me.Close()
            End If
        Catch exc As System.IO.DirectoryNotFoundException
            ' The error is shown to the user instead of logged, and the form is then force-closed
            ' the same way as other failures.
            MsgBox(exc.Message, MsgBoxStyle.Critical)
            m_bForceClose = True
            Me.Close()
        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::LoadTellerSettings", exc)
            m_bForceClose = True
            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Decrypts with the Crypt helper using its DES provider and the key constant below. On any
    ''' error it logs and returns "", so the connection string ends with an empty password.
    ''' </summary>
    Public Function GetDecryptedPassword(ByVal sPassword As String) As String
        Try
            Dim cr As Crypt = New Crypt(Crypt.Providers.DES)
            Return cr.Decrypt(sPassword, "<DES-KEY>")
        Catch exc As Exception
            RentaLorLibrary.ProcessError("RentaLor::GetDecryptedPassword", exc)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Runs on every repaint and moves focus to the color or grayscale button according to
    ''' IsScanColor. Unlike SetDefaultScanButton, it never focuses the custom button.
    ''' </summary>
    Private Sub ScanID_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Try
            If My.Settings.IsScanColor Then
                btScanColor.Focus()
            Else
                btScanGrayscale.Focus()
            End If
        Catch exc As Exception
            RentaLorLibrary.ProcessError("RentaLor::ScanID_Paint", exc)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the geometry and preferences back in the same "x, y, w, h" and True/False formats
    ''' that LoadTellerSettings parses, but only if the INI still exists. Top and Left come from the
    ''' form's actual position, not from My.Settings.
    ''' </summary>
    Private Sub RentaLor_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try

            If System.IO.File.Exists(m_sIniFileName) Then
                Dim INI As New INIWrapper(m_sIniFileName)
                INI.WriteString("ScanID", "CropingProperties", My.Settings.CropingProperties.X.ToString() + ", " + My.Settings.CropingProperties.Y.ToString() + ", " + My.Settings.CropingProperties.Width.ToString() + ", " + My.Settings.CropingProperties.Height.ToString())
                INI.WriteString("ScanID", "ScanRegion", My.Settings.ScanRegion.X.ToString() + ", " + My.Settings.ScanRegion.Y.ToString() + ", " + My.Settings.ScanRegion.Width.ToString() + ", " + My.Settings.ScanRegion.Height.ToString())
                INI.WriteString("ScanID", "IsScanColor", My.Settings.IsScanColor.ToString())
                INI.WriteString("ScanID", "ErrorLogFileName", My.Settings.ErrorLogFileName)
                INI.WriteString("ScanID", "DefaultScanButton", My.Settings.DefaultScanButton.ToString())
                INI.WriteString("ScanID", "Top", Me.Top.ToString())
                INI.WriteString("ScanID", "Left", Me.Left.ToString())
            End If


            RentaLorLibrary.WriteToLog("RentaLor_FormClosed", "Closed")
        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor_FormClosed", exc)
        Finally
            ' Just in case after closing form there left some context
            FindWindow.CloseContext(FindWindow.DATA_SLOT_NAME)
            ' Clears both context slots regardless of whether the settings write succeeded.
            FindWindow.CloseContext(FindWindow.DATA_SLOT_SETFOCUS)
        End Try
    End Sub

    ''' <summary>
    ''' Syncs every button, label and the crop zone with m_ciCurrentImage and the crop fields.
    ''' Callers invoke it after each state change, so new state rules belong here.
    ''' </summary>
    Friend Sub UpdateNavigation()
        Try
            ' Custom scan regions are unavailable for STX scanners, because ScanSTX takes no
            ' region.
            btCustomScan.Enabled = Not m_bIsSTXScaner
            lblHint.Visible = m_bForceCrop

            If Not IsNothing(m_ciCurrentImage) Then


                ' Defines if Cropped Image has to be blocked (existance of selected image is confirmed by the DMS)
                If m_ciCurrentImage Is m_ciCroppedFromImage And m_bCroppedBlocked Then
                    m_ciCurrentImage.Blocked = True
                End If

                cbLinkID.Enabled = Not m_ciCurrentImage.Blocked

                ' When m_Zoner is nothing, no image is highlighted
                If Not IsNothing(m_Zoner) Then
                    m_Zoner.Visible = True
                End If

                btRemove.Enabled = Not m_ciCurrentImage.Blocked
                btRotLeft.Enabled = Not m_ciCurrentImage.Blocked
                btRotRight.Enabled = Not m_ciCurrentImage.Blocked

                ' With 3 images and the third one current (index 2), Previous is enabled, Next is
                ' disabled and the page box shows "3/3".
                btnPreviousImage.Enabled = m_cImages.IndexOf(m_ciCurrentImage) > 0
                btnNextImage.Enabled = m_cImages.IndexOf(m_ciCurrentImage) < m_cImages.Count - 1

                tbPageNmbr.Text = CStr(m_cImages.IndexOf(m_ciCurrentImage) + 1) + "/" + m_cImages.Count.ToString()

                ' Images loaded with a DMS id or a null DateScanned carry DateTime.MinValue, which
                ' compares equal to Nothing and shows an empty date.
                If m_ciCurrentImage.DateScaned <> Nothing Then
                    lblDateScanned.Text = "Date scanned: " + m_ciCurrentImage.DateScaned.ToShortDateString()
                Else
                    lblDateScanned.Text = "Date scanned: "
                End If

                If m_ciCurrentImage.Blocked Then
                    lblImageBlockedWarning.Visible = True
                Else
                    lblImageBlockedWarning.Visible = False
                End If

                ' While a crop exists, the selection zone is removed so a second face cannot be
                ' cropped. Otherwise the zone is recreated from the saved CropingProperties on
                ' every update, which resets any unsaved zone movement.
                If Not IsNothing(m_abytCroppedImage) Then
                    pnlFace.Visible = True
                    btSelectFace.Enabled = False
                    If Not IsNothing(m_Zoner) Then
                        m_Zoner.RemoveZone()
                    End If

                    ' Redo stays disabled while the crop is blocked by an unconfirmed send.
                    btRedo.Enabled = Not m_bCroppedBlocked

                Else
                    pnlFace.Visible = False
                    btSelectFace.Enabled = Not m_ciCurrentImage.Blocked
                    If Not IsNothing(m_Zoner) Then
                        m_Zoner.CreateZone(My.Settings.CropingProperties, True)
                    End If

                End If

            Else
                btRemove.Enabled = False
                btRotLeft.Enabled = False
                btRotRight.Enabled = False
                btnPreviousImage.Enabled = False
                btnNextImage.Enabled = False
                tbPageNmbr.Text = "0/0"
                lblDateScanned.Text = "Date scanned: "

                pnlFace.Visible = False
                btSelectFace.Enabled = False
                ' Save is disabled only here, when there is no current image. Elsewhere it is
                ' controlled by SetSaveButtonEnabled and the click handlers.
                btSave.Enabled = False
                If Not IsNothing(m_Zoner) Then
                    m_Zoner.Visible = False
                End If
                cbLinkID.Enabled = False
            End If
        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::UpdateNavigation", exc)
        End Try
    End Sub

    ''' <summary>
    ''' Value 2 focuses grayscale and 3 focuses custom. Anything else, including 0 and 1, focuses
    ''' color.
    ''' </summary>
    Private Sub SetDefaultScanButton()
        Try
            Select Case My.Settings.DefaultScanButton
                Case 2
                    btScanGrayscale.Focus()
                Case 3
                    btCustomScan.Focus()
                Case Else
                    btScanColor.Focus()
            End Select
        Catch exc As Exception
            RentaLorLibrary.ProcessError("SetDefaultScanButton", exc)
        End Try
    End Sub

    ''' <summary>
    ''' Also fires when code sets Checked (AddImage, SetActiveImage, btSelectFace_Click and the
    ''' reset below). The Linked-versus-Checked comparison turns those syncs into no-ops once the
    ''' flags already match.
    ''' </summary>
    Private Sub cbLinkID_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbLinkID.CheckedChanged
        Try

            If Not IsNothing(m_ciCurrentImage) Then
                If m_ciCurrentImage.Linked <> cbLinkID.Checked Then


                    ' Unchecking the crop source after its crop has a document id asks first. Yes
                    ' discards the crop through btRedo_Click and immediately saves everything
                    ' through btSave_Click. No rechecks the box, which re-enters this handler with
                    ' Linked already True and changes nothing.
                    If Not cbLinkID.Checked AndAlso m_ciCurrentImage Is m_ciCroppedFromImage AndAlso m_ciCroppedFromImage.DMSDocID <> "" Then
                        ' User wants to uncheck Link checkbox and there is a cropped image woth DocID

                        Dim MsgBoxAnswer As MsgBoxResult
                        MsgBoxAnswer = MsgBox("Unchecking the Link ID to SSN checkbox will remove the cropped image and save all uncommitted changes.  Do you want to proceed?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question)
                        If MsgBoxAnswer = MsgBoxResult.Yes Then
                            m_ciCurrentImage.Linked = cbLinkID.Checked
                            m_ciCurrentImage.Saved = False
                            SetSaveButtonEnabled()
                            btRedo_Click(btRedo, Nothing)
                            btSave_Click(btSave, Nothing)
                        Else
                            cbLinkID.Checked = True
                        End If
                    Else

                        m_ciCurrentImage.Linked = cbLinkID.Checked
                        m_ciCurrentImage.Saved = False
                        SetSaveButtonEnabled()
                        ' Without a document id, unchecking the crop source discards the crop and
                        ' saves without asking.
                        If Not cbLinkID.Checked AndAlso m_ciCurrentImage Is m_ciCroppedFromImage Then
                            btRedo_Click(btRedo, Nothing)
                            btSave_Click(btSave, Nothing)
                        End If
                    End If
                End If
            End If
            UpdateNavigation()
        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::cbLinkID_CheckedChanged", exc)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps fixed margins around the panels. For example, a form width of 800 gives pnlMain 786
    ''' and the crop panel 618.
    ''' </summary>
    Private Sub ScanID_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Try
            Me.pnlMain.Width = Me.Width - 14
            Me.pnlMain.Height = Me.Height - Me.pnlMain.Top - 57

            Me.pnlCropingImage.Width = Me.Width - 182
            Me.pnlCropingImage.Height = Me.Height - 312


        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::ScanID_Resize", exc)
        End Try
    End Sub

    ''' <summary>
    ''' Runs only after CheckFields passes. It then saves every unsaved image, plus the crop source
    ''' when its crop is unsaved even if the image itself is marked saved. Afterwards it locks the
    ''' member number and SSN boxes so the saved rows keep their key.
    ''' </summary>
    Private Sub btSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btSave.Click
        Dim ci As CIDImage
        Dim ciCurrent As CIDImage
        Try
            If CheckFields() Then

                ciCurrent = m_ciCurrentImage
                For Each ci In m_cImages
                    ' Uses Or and And, not the short-circuit forms, so all four operands are
                    ' evaluated for every entry.
                    If (Not IsNothing(ci) AndAlso Not ci.Saved) Or (ci Is m_ciCroppedFromImage And Not m_bCroppedSaved) Then
                        m_ciCurrentImage = ci
                        SaveCurrentImage()
                    End If
                Next ci
                ' Restores the selection that the loop changed while saving.
                m_ciCurrentImage = ciCurrent

                btSave.Enabled = False
                UpdateNavigation()
                If tbMemberNo.Enabled Then
                    tbMemberNo.Enabled = False
                End If

                If tbSSNNmbr.Enabled Then
                    tbSSNNmbr.Enabled = False
                End If
            End If
        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::btSave_Click", exc)
        End Try
    End Sub


    ''' <summary>
    ''' This func check is all needed fields is filled vith valid values
    ''' </summary>
    Private Function CheckFields() As Boolean
        ' Only the member number is validated here. The SSN has its own Validating and Enter
        ' handlers.
        Dim bValid As Boolean
        bValid = CheckMemberNo()

        If Not bValid Then
            ' Set focus to the invalid field
            tbMemberNo.Focus()
        End If
        Return bValid
    End Function

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Decides whether closing needs confirmation. Returning True from CheckChanges, or choosing
    ''' Cancel in an ExitCancel dialog, sets e.Cancel and keeps the form open.
    ''' </summary>
    Private Sub RentaLor_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try

            ' A bad externally supplied member number lets the form close with no prompts at all.
            If m_bMemberNoError Then
                Exit Sub
            End If

            ' The main panel stays disabled until SetIdentifierNo runs, so closing before any
            ' identifier was entered counts as a forced close.
            If Not pnlMain.Enabled Then
                m_bForceClose = True
            End If

            If Not m_bForceClose Then
                ' Covers three cases: the crop is saved, cropping is not enforced, or there is no
                ' current image. In each case only unsaved work triggers a prompt.
                If (Not IsNothing(m_abytCroppedImage) And m_bCroppedSaved) Or Not m_bForceCrop Or IsNothing(m_ciCurrentImage) Then
                    If AllIDSaved() Then
                        If Not IsNothing(m_abytCroppedImage) And Not m_bCroppedSaved Then
                            Dim fm As New ExitCancel(ExitCancel.MSG.msgUnsaved)
                            If fm.ShowDialog() = Windows.Forms.DialogResult.Cancel Then
                                e.Cancel = True
                            End If
                            fm.Dispose()
                        Else
                            ' face is not cropped or saved
                        End If
                    Else
                        e.Cancel = CheckChanges()
                    End If
                Else
                    ' Cropping is enforced and there is no saved crop. With everything saved and
                    ' no pending crop, the msgEXIT dialog asks first, and OK still goes through
                    ' CheckChanges.
                    If m_bForceCrop Then
                        If AllIDSaved() Then
                            If Not IsNothing(m_abytCroppedImage) And Not m_bCroppedSaved Then
                                Dim fm As New ExitCancel(ExitCancel.MSG.msgUnsaved)
                                If fm.ShowDialog() = Windows.Forms.DialogResult.Cancel Then
                                    e.Cancel = True
                                End If
                                fm.Dispose()
                            Else
                                Dim dlgResult As System.Windows.Forms.DialogResult
                                Dim fm As New ExitCancel(ExitCancel.MSG.msgEXIT)
                                dlgResult = fm.ShowDialog()

                                If dlgResult = Windows.Forms.DialogResult.OK Then
                                    e.Cancel = CheckChanges()
                                ElseIf dlgResult = Windows.Forms.DialogResult.Cancel Then
                                    e.Cancel = True
                                End If
                                fm.Dispose()
                            End If
                        Else
                            e.Cancel = CheckChanges()
                        End If
                    End If
                End If
            End If
        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::FormClosing", exc)
        End Try
    End Sub

    ''' <summary>
    ''' True for an empty list. Only the Saved flags are checked, not the crop state.
    ''' </summary>
    Private Function AllIDSaved() As Boolean
        Dim ci As CIDImage
        Dim bRes As Boolean = True
        For Each ci In m_cImages
            If Not IsNothing(ci) Then
                If Not ci.Saved Then
                    bRes = False
                    Exit For
                End If
            End If
        Next
        Return bRes
    End Function

    ''' <summary>
    ''' Returns True to cancel closing. Unsaved images show msgUnsaved. When all images are saved
    ''' but none is linked, msgNoLinked is shown instead, and that also happens for an empty list,
    ''' because bSaved is True and bLinked stays False. Cancel in either dialog keeps the form open.
    ''' </summary>
    Private Function CheckChanges() As Boolean
        Dim bSaved As Boolean = True
        Dim bLinked As Boolean = False
        Dim ci As CIDImage
        Dim bRes As Boolean = False

        bSaved = AllIDSaved()

        For Each ci In m_cImages
            If Not IsNothing(ci) Then
                If ci.Linked Then
                    bLinked = True
                    Exit For
                End If
            End If
        Next

        If Not bSaved Then
            Dim fs As New ExitCancel(ExitCancel.MSG.msgUnsaved)
            If fs.ShowDialog() = Windows.Forms.DialogResult.Cancel Then
                bRes = True
            End If
            fs.Dispose()
        Else
            If Not bLinked Then
                Dim fs As New ExitCancel(ExitCancel.MSG.msgNoLinked)
                If fs.ShowDialog() = Windows.Forms.DialogResult.Cancel Then
                    bRes = True
                End If
                fs.Dispose()
            End If
        End If
        Return bRes
    End Function

    ''' <summary>
    ''' Shared between KeyDown and KeyPress. KeyDown resets it for every key before the matching
    ''' KeyPress reads it.
    ''' </summary>
    Private m_bIsNonNumericMemberNo As Boolean = False
    Private Sub tbMemberNo_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles tbMemberNo.KeyDown
        Try
            m_bIsNonNumericMemberNo = False
            ' Keys that are not top-row digits, numpad digits or Backspace set the flag. That
            ' includes Enter, so KeyPress can act on it.
            If (e.KeyCode < Keys.D0 OrElse e.KeyCode > Keys.D9) Then ' digit 0 .. 9 on the keyboard
                If (e.KeyCode < Keys.NumPad0 OrElse e.KeyCode > Keys.NumPad9) Then ' digit 0 .. 9 on the numpad
                    If e.KeyCode <> Keys.Back Then ' allow backspace
                        m_bIsNonNumericMemberNo = True
                    End If
                End If
            End If
        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::tbMemberNo_KeyDown", exc)
        End Try
    End Sub

    Private Sub tbMemberNo_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles tbMemberNo.KeyPress
        ' Prohibits submit of the form if Enter is pressed
        Try
            ' Every flagged key is swallowed by setting Handled. Only Enter does work: it
            ' validates the member number and then the SSN before calling SetIdentifierNo, and
            ' moves focus to the SSN box if the SSN is invalid.
            If m_bIsNonNumericMemberNo Then
                If e.KeyChar = vbCr Then
                    If CheckMemberNo() Then
                        If CheckSSN() Then
                            SetIdentifierNo(tbSSNNmbr.Text)
                            If (Not m_ciCurrentImage Is Nothing) Then
                                SetSaveButtonEnabled()
                            End If
                        Else
                            tbSSNNmbr.Focus()
                        End If
                    End If
                End If
                e.Handled = True
            End If
        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::tbMemberNo_KeyPress", exc)
        End Try
    End Sub

    ''' <summary>
    ''' Only enables Save and never cancels validation, so focus can still leave an invalid box.
    ''' </summary>
    Private Sub tbMemberNo_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles tbMemberNo.Validating
        If (CheckMemberNo And Not m_ciCurrentImage Is Nothing) Then
            btSave.Enabled = True
        End If
    End Sub

    ' Returns whether current member number is valid
    Private Function CheckMemberNo() As Boolean
        Try
            ' Checks if member number is empty
            If (tbMemberNo.Text = "") Then
                epValidator.SetError(tbMemberNo, "Member number has to be filled in.")
                tbMemberNo.BackColor = Color.White
                tbMemberNo.Enabled = True
                Return False
            End If
            ' Changing tbMemberNo.Text here also rewrites the box, so later reads see the padded
            ' 10-digit form.
            If Regex.Match(tbMemberNo.Text, "\d+").Value = tbMemberNo.Text And Len(tbMemberNo.Text) < 10 Then
                tbMemberNo.Text = New String("0"c, 10 - tbMemberNo.Text.Length) & tbMemberNo.Text
                epValidator.SetError(tbMemberNo, "")
                Return True
            End If
            If (Regex.Match(tbMemberNo.Text, "\d+").Value <> tbMemberNo.Text) Then
                epValidator.SetError(tbMemberNo, "Member No. must be numeric.")
                MsgBox("Member No. must be numeric.", MsgBoxStyle.Critical)
                Return (False) ' prohibit non-numeric characters
            End If
            If (tbMemberNo.Text.Length <> 10) Then
                epValidator.SetError(tbMemberNo, "Member No. must be 10 digits.")
                MsgBox("Member No. must be 10 digits.", MsgBoxStyle.Critical)
                Return (False) ' prohibit member # w/o 10 digit
            End If

            epValidator.SetError(tbMemberNo, "")

            Return True
        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::CheckMemberNo", exc)
        End Try
    End Function

    ''' <summary>
    ''' Disables the box before checking it. CheckMemberNo re-enables it only for an empty value.
    ''' The inverted result sets m_bMemberNoError, which SetIdentifierNo and FormClosing read later.
    ''' </summary>
    Public Sub SetMemberNo(ByVal sMemberNo As String)
        tbMemberNo.BackColor = Color.White
        tbMemberNo.Enabled = False
        tbMemberNo.Text = sMemberNo
        m_bMemberNoError = Not CheckMemberNo()
        If sMemberNo = "" Then 'if membership passed to setEIN procedure empty - writing it to the log
            RentaLorLibrary.WriteToLog("SetMemberNo", "MemberNo is empty.")
        End If
        If (m_bExternalCall And m_bMemberNoError) Then
            RentaLorLibrary.WriteToLog("SetMemberNo", "MemberNo have bad format.")
        End If
    End Sub

    Private m_bIsNonNumeric As Boolean = False
    ''' <summary>
    ''' Same key filter as the member number box, except that both minus keys exit early with the
    ''' flag still False, so KeyPress lets the dash through.
    ''' </summary>
    Private Sub tbSSNNmbr_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles tbSSNNmbr.KeyDown
        Try
            m_bIsNonNumeric = False
            If (e.KeyCode = Keys.OemMinus Or e.KeyCode = Keys.Subtract) Then Exit Sub 'Allowing a minus sign
            If (e.KeyCode < Keys.D0 OrElse e.KeyCode > Keys.D9) Then ' digit 0 .. 9 on the keyboard
                If (e.KeyCode < Keys.NumPad0 OrElse e.KeyCode > Keys.NumPad9) Then ' digit 0 .. 9 on the numpad
                    If e.KeyCode <> Keys.Back Then ' allow backspace
                        m_bIsNonNumeric = True
                    End If
                End If
            End If
        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::tbSSNNmbr_KeyDown", exc)
        End Try
    End Sub

    Private Sub tbSSNNmbr_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles tbSSNNmbr.KeyPress
        ' Prohibits submit of the form if Enter is pressed
        Try
            ' On Enter with a valid SSN, looks up existing images for the hashed SSN. When any
            ' rows exist, the identifier is accepted without a member number. When there are no
            ' rows or the lookup returns Nothing, a valid member number is required first, and
            ' focus moves to that box if it is invalid.
            If m_bIsNonNumeric Then
                If e.KeyChar = vbCr Then
                    If CheckSSN() Then

                        'Checking if there already are scanned images for this SSN
                        'if there are, enter IDs to the database and don't ask anything
                        Dim ds As DataSet

                        ds = m_DatabaseWrapper.LoadImages(Me.HashedSSN, "")
                        If m_DatabaseWrapper.LoadImages(Me.HashedSSN, "") IsNot Nothing Then
                            If ds.Tables(0).Rows.Count > 0 Then
                                SetIdentifierNo(tbSSNNmbr.Text)
                            Else
                                If CheckMemberNo() Then
                                    SetIdentifierNo(tbSSNNmbr.Text)
                                Else
                                    tbMemberNo.Focus()
                                End If

                            End If
                        Else
                            If CheckMemberNo() Then
                                SetIdentifierNo(tbSSNNmbr.Text)
                            Else
                                tbMemberNo.Focus()
                            End If
                        End If
                    End If
                End If
                e.Handled = True
            End If
        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::tbSSNNmbr_KeyPress", exc)
        End Try
    End Sub

    ''' <summary>
    ''' Sets or clears the error icon only and never cancels, so focus can leave with an invalid
    ''' SSN.
    ''' </summary>
    Private Sub tbSSNNmbr_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles tbSSNNmbr.Validating
        CheckSSN()
    End Sub

    ' Returns whether current SSN is valid
    Private Function CheckSSN() As Boolean
        Try
            If Not ((Regex.IsMatch(tbSSNNmbr.Text, "\d\d\d-\d\d-\d\d\d\d")) Or _
                    (Regex.IsMatch(tbSSNNmbr.Text, "\d\d-\d\d\d\d\d\d\d") And tbSSNNmbr.Text.Length = 10)) Then

                epValidator.SetError(tbSSNNmbr, "SSN/EIN must be in format XX-XXXXXXX or XXX-XX-XXXX")
                Return (False) ' prohibit non 9 digit #
            End If

            epValidator.SetError(tbSSNNmbr, "")
            Return True
        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::CheckSSN", exc)
        End Try
    End Function

    '' Sets Member No and opens same images as were opened during last scan
    Friend Sub SetIdentifierNo(ByVal IdentifierNo As String, Optional ByVal ds As DataSet = Nothing)
        Try
            pnlMain.Enabled = True
            pnlMain.Controls.Add(btnExit)
            btnExit.Top = btSave.Top
            tbSSNNmbr.Text = IdentifierNo

            If m_bExternalCall Then
                tbSSNNmbr.Enabled = False
                tbMemberNo.Enabled = False
            Else
                tbMemberNo.Enabled = True
                tbMemberNo.TabStop = True
                tbMemberNo.BackColor = Color.White
            End If

            If m_bMemberNoError Then
                btScanColor.Enabled = False
                btScanGrayscale.Enabled = False
                btCustomScan.Enabled = False
                btAddImage.Enabled = False
                btRotLeft.Enabled = False
                btRotRight.Enabled = False
                btRemove.Enabled = False
                btRedo.Enabled = False
                btnNextImage.Enabled = False
                btnPreviousImage.Enabled = False
                btSelectFace.Enabled = False
                cbLinkID.Enabled = False
                tbMemberNo.Enabled = False
            Else

                SetDefaultScanButton()

                ' Looking for images
                If LoadImagesFromDatabase(ds) Then
                    tbSSNNmbr.Enabled = False
                    tbMemberNo.Enabled = False
                End If
                UpdateNavigation()
            End If

            If Not m_bExternalCall Then
                ' SetActiveImage(0) shows the first loaded image. With an empty list it clamps to
                ' -1 and clears the crop control.
                SetActiveImage(0)
            End If


        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::SetIdentifierNo", exc)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True whenever the table has rows, even if none of them holds a usable image. When no
    ''' DataSet is passed, it builds one from CreateListOfImages. The counter i counts every row,
    ''' including skipped ones, starting at 1.
    ''' </summary>
    Friend Function LoadImagesFromDatabase(Optional ByVal ds As DataSet = Nothing) As Boolean
        Dim bRes As Boolean = False
        Try
            Dim ImageIDs As DataTable

            Dim i As Integer = 1
            If ds Is Nothing Then
                ImageIDs = RentaLorLibrary.CreateListOfImages(Me, Nothing, "", "")

                ds = New DataSet()
                ds.Tables.Add(ImageIDs)
            End If
            Dim iCropParentID As Integer
            Dim drImage As DataRow
            Dim bLinked As Boolean
            Dim bBlocked As Boolean
            Dim ci As CIDImage
            Dim sRemoteID As String
            Dim iLocalDBID As Integer
            If Not IsNothing(ds) AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                iCropParentID = 0
                bRes = True
                For Each drImage In ds.Tables(0).Rows


                    ' Each row with a non-empty MemberNo overwrites the box and normalizes it to
                    ' 10 digits, so the last such row wins.
                    If Not drImage("MemberNo").Equals(DBNull.Value) Then
                        If CStr(drImage("MemberNo")) <> "" Then
                            tbMemberNo.Text = CStr(drImage("MemberNo"))
                            CheckMemberNo()
                        End If
                    End If

                    ' Rows whose ID_pic is null or cannot be decoded are skipped entirely,
                    ' although i still advances.
                    If Not IsDBNull(drImage("ID_pic")) AndAlso CheckImage(drImage("ID_pic")) Then

                        sRemoteID = ""
                        bLinked = False
                        bBlocked = False

                        If Not IsDBNull(drImage("RemoteID")) Then
                            sRemoteID = drImage("RemoteID").ToString()
                        End If

                        If Not IsDBNull(drImage("IsLinked")) Then
                            ' Odd values (1 and 3) mean linked, matching the codes
                            ' SaveCurrentImage writes.
                            bLinked = ((CInt(drImage("IsLinked")) Mod 2) <> 0) ' Is Image linked


                        End If

                        ' Uses And, so both checks run. A row that was sent but has no
                        ' confirmation is blocked.
                        If Not IsDBNull(drImage("DateSend")) And IsDBNull(drImage("DateConfirm")) Then
                            bBlocked = True
                        End If

                        ' A row with a positive Parent_id is the face crop. Its parent is matched
                        ' by local id after the loop, so m_ciCroppedFromImage is cleared here in
                        ' case AddCroppedImage set it to the current image.
                        If Not IsDBNull(drImage("Parent_id")) AndAlso IsNumeric(drImage("Parent_id")) AndAlso CInt(drImage("Parent_id")) > 0 Then
                            ' Cropped Image
                            AddCroppedImage(drImage("ID_pic"), sRemoteID, "")
                            m_ciCroppedFromImage = Nothing
                            m_bCroppedBlocked = bBlocked
                            iCropParentID = CInt(drImage("Parent_id"))
                            m_bCroppedSaved = True
                        ElseIf Not IsDBNull(drImage("IsCropped")) AndAlso drImage("IsCropped").ToString() = "1" AndAlso iCropParentID = 0 Then
                            AddCroppedImage(drImage("ID_pic"), sRemoteID, "")
                            m_ciCroppedFromImage = Nothing
                            m_bCroppedBlocked = bBlocked
                            iCropParentID = -1
                            m_bCroppedSaved = True

                        Else


                            If IsNumeric(drImage("ID")) Then
                                iLocalDBID = CInt(drImage("ID"))
                            Else
                                iLocalDBID = 0
                            End If

                            ' Only when the IsCropped crop was row 1 and this image is row 2 is
                            ' the image marked as the crop source. For example, rows (crop, image)
                            ' link them, but (image, crop, image) does not.
                            If i = 2 And iCropParentID = -1 Then
                                AddImage(drImage("ID_pic"), bLinked, False, sRemoteID, "", iLocalDBID, bBlocked, "", True)
                            Else
                                AddImage(drImage("ID_pic"), bLinked, False, sRemoteID, "", iLocalDBID, bBlocked, "")
                            End If


                            If Not IsDBNull(drImage("IsLinked")) Then
                                ' Codes 2 and 3, or any sent row, mean the image is unchanged
                                ' since it was saved. Codes 0 and 1 keep ImageChanged True.
                                ' m_ciCurrentImage is the image AddImage just appended, because
                                ' the row already passed CheckImage.
                                If (CInt(drImage("IsLinked")) > 1 Or Not IsDBNull(drImage("DateSend"))) Then
                                    m_ciCurrentImage.ImageChanged = False
                                Else
                                    m_ciCurrentImage.ImageChanged = True
                                End If
                            End If

                            If Not IsDBNull(drImage("DateScanned")) Then
                                m_ciCurrentImage.DateScaned = CDate(drImage("DateScanned"))
                            Else
                                m_ciCurrentImage.DateScaned = Nothing ' DateTime.MinValue
                            End If
                        End If
                    End If

                    i = i + 1


                Next
                RentaLorLibrary.WriteToLog("RentaLor::LoadImagesFromDatabase", "iCropParentID=" + iCropParentID.ToString())
                ' Resolves a Parent_id crop to the loaded image with that local id. If no image
                ' matches, the crop stays without a source image.
                If iCropParentID > 0 AndAlso IsNothing(m_ciCroppedFromImage) Then
                    If iCropParentID > 0 Then
                        RentaLorLibrary.WriteToLog("RentaLor::LoadImagesFromDatabase", "m_ciCroppedFromImage is nothing")
                    End If
                    For Each ci In m_cImages
                        If Not IsNothing(ci) AndAlso ci.LocalDatabaseID = iCropParentID Then
                            m_ciCroppedFromImage = ci
                            Exit For
                        End If
                    Next
                End If
            End If

        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::LoadImagesFromDatabase", exc)
        End Try
        Return bRes
    End Function

    ''' <summary>
    ''' Decodes the bytes with Image.FromStream. Any decode failure, including null bytes rejected
    ''' by MemoryStream, is logged and returns False.
    ''' </summary>
    Private Function CheckImage(ByVal ImageBytes() As Byte) As Boolean
        Try
            Dim ms As New System.IO.MemoryStream(ImageBytes)
            Dim img As Image
            img = System.Drawing.Image.FromStream(ms)
            If img.Width <= 0 Then
                Return False
            End If
            img.Dispose()
            img = Nothing
            ms.Dispose()
            ms = Nothing
            Return True
        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::CheckImage", exc)
            Return False
        End Try
    End Function   '' Returns true if image is fine and false if it is not

    ''' <summary>
    ''' Adds the chosen file as a new, unlinked image and keeps its path, so SaveCurrentImage
    ''' deletes the file after it is saved.
    ''' </summary>
    Private Sub btAddImage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btAddImage.Click
        Try
            Dim bytImage() As Byte
            Dim dlgResult As DialogResult
            dlgCropImg.FileName = ""
            dlgResult = dlgCropImg.ShowDialog()
            If dlgResult = Windows.Forms.DialogResult.OK Then
                If Not dlgCropImg.FileName = "" Then
                    bytImage = My.Computer.FileSystem.ReadAllBytes(dlgCropImg.FileName)
                    AddImage(bytImage, False, True, "", "", 0, False, dlgCropImg.FileName)
                    SetSaveButtonEnabled()
                End If
            End If
        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::btAddImage_Click", exc)
        End Try

    End Sub

    Private Sub SetSaveButtonEnabled()
        btSave.Enabled = True
    End Sub

    ''' <summary>
    ''' After validating the bytes, the new CIDImage becomes current and is appended at the end of
    ''' the list. The checkbox is synced before the image is added, so the CheckedChanged handler
    ''' still sees the previous image. Invalid bytes are logged, and the list and selection stay
    ''' unchanged.
    ''' </summary>
    Friend Sub AddImage(ByVal ImageBytes() As Byte, ByVal Linked As Boolean, ByVal IsNew As Boolean, Optional ByVal DMSDocID As String = "", Optional ByVal CDPXMLFilename As String = "", Optional ByVal DBID As Integer = 0, Optional ByVal IsBlocked As Boolean = False, Optional ByVal sFilePath As String = "", Optional ByVal bCroppedFromImage As Boolean = False)
        Try
            If CheckImage(ImageBytes) Then

                m_ciCurrentImage = New CIDImage(ImageBytes, Linked, IsNew, DMSDocID, CDPXMLFilename, DBID, IsBlocked)
                ' Images that come with a document id start with no scan date and as unchanged, so
                ' they save with link codes 2 or 3.
                If DMSDocID <> "" Then
                    m_ciCurrentImage.DateScaned = Nothing ' DateTime.MinValue
                    m_ciCurrentImage.ImageChanged = False
                End If
                m_ciCurrentImage.sFilePath = sFilePath
                cbLinkID.Checked = Linked
                SetZonerImage(m_ciCurrentImage.OriginalImage)
                Me.m_cImages.Add(m_ciCurrentImage)
                If bCroppedFromImage Then
                    m_ciCroppedFromImage = m_ciCurrentImage
                End If
                UpdateNavigation()
            Else
                RentaLorLibrary.ProcessError("RentaLor::AddImage", New System.Exception("Incorrect image"))
            End If
        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::AddImage", exc)
        End Try


    End Sub

    ''' <summary>
    ''' Shows and stores the crop. An empty DocID means a crop made just now, which is tied to the
    ''' current image. Bytes that fail CheckImage clear all crop state instead.
    ''' </summary>
    Friend Sub AddCroppedImage(ByVal ImageBytes() As Byte, ByVal DocID As String, ByVal XMLFile As String)
        Try
            If CheckImage(ImageBytes) Then
                Dim ms As New System.IO.MemoryStream(ImageBytes)
                pbCroppedImage.Image = System.Drawing.Image.FromStream(ms)
                m_abytCroppedImage = ImageBytes
                ms.Dispose()
                ms = Nothing
                If DocID = "" Then
                    m_ciCroppedFromImage = m_ciCurrentImage
                End If
                m_sCroppedDMSDocID = DocID
                m_sCroppedCDPXMLFilename = XMLFile
            Else
                pbCroppedImage.Image = Nothing
                m_abytCroppedImage = Nothing
                m_ciCroppedFromImage = Nothing
            End If
        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::AddCroppedImage", exc)
        End Try
    End Sub

    Friend Function IsMemberIDImageRemoved(ByVal sDMSDocID As String) As Boolean
        Return m_DatabaseWrapper.IsMemberIDImageRemoved(sDMSDocID)
    End Function

    ''' <summary>
    ''' Sets IsScanColor before scanning, because SaveScanedImage reads it to choose the JPEG
    ''' resolution for each page. Center-feed scanners use the wider fixed rectangle.
    ''' </summary>
    Private Sub btScanColor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btScanColor.Click
        Try
            My.Settings.IsScanColor = True
            My.Settings.DefaultScanButton = 1
            If m_bIsSTXScaner Then
                ScanSTX(True)
            Else
                If m_bIsCenterFeedScanner Then
                    Scan(True, g_colorResolution, New Rectangle(2400, 0, 3700, 2300))
                Else
                    Scan(True, g_colorResolution, New Rectangle(0, 0, 3500, 2200))
                End If
            End If
        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::btScanColor_Click", exc)
        End Try
    End Sub

    Private Sub btScanGrayscale_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btScanGrayscale.Click
        Try
            My.Settings.IsScanColor = False
            My.Settings.DefaultScanButton = 2
            If m_bIsSTXScaner Then
                ScanSTX(False)
            Else
                If m_bIsCenterFeedScanner Then
                    Scan(False, g_grayResolution, New Rectangle(2400, 0, 3700, 2300))
                Else
                    Scan(False, g_grayResolution, New Rectangle(0, 0, 3500, 2200))
                End If
            End If
            Exit Sub
        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::btScanGrayscale_Click", exc)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the custom dialog with the saved region and color mode. On OK it stores the region,
    ''' then multiplies each value by 1000 / 32 before scanning. The default 0, 0, 128, 192 becomes
    ''' 0, 0, 4000, 6000, and a center-feed X of 72 becomes 2250.
    ''' </summary>
    Private Sub btCustomScan_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btCustomScan.Click
        Try
            Dim CustomScan As New CustomScan
            Dim ResRect As Rectangle

            ' Starts from Cancel, so closing the dialog any other way skips the scan.
            CustomScan.DialogResult = Windows.Forms.DialogResult.Cancel
            CustomScan.ZoneRectangle = My.Settings.ScanRegion
            CustomScan.IsColor = My.Settings.IsScanColor
            ' Execution of Custom Scan Form
            If CustomScan.ShowDialog() = Windows.Forms.DialogResult.OK Then

                My.Settings.DefaultScanButton = 3

                ResRect = CustomScan.ZoneRectangle
                My.Settings.ScanRegion = ResRect
                ResRect = New Rectangle(CInt(1000 * ResRect.Left / 32), CInt(1000 * ResRect.Top / 32), CInt(1000 * ResRect.Width / 32), CInt(1000 * ResRect.Height / 32))
                My.Settings.IsScanColor = CustomScan.IsColor
                If CustomScan.IsColor Then
                    Scan(True, g_colorResolution, ResRect)
                Else
                    Scan(False, g_grayResolution, ResRect)
                End If
            End If
        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::btCustomScan_Click", exc)
        End Try
    End Sub

    ''' <summary>
    ''' Sets x resolution, y resolution, pixel type and duplex, each only if the previous step
    ''' returned 0, and returns the first non-zero code. A duplex failure when duplex was requested
    ''' only warns and counts as success. The result of turning duplex off is ignored.
    ''' </summary>
    Private Function SetScannerProperties(ByVal hWnd As IntPtr, ByVal bIscolor As Boolean, ByVal iResolution As Integer) As Integer
        Try
            Dim res As Integer = 0
            Dim val As TWAIN_CAP_DATA
            Dim val1 As TWAIN_CAP_DATA

            ' setting resolution  does not returns any errors in 32bit environment for center feed
            val1.oneValue.val = CShort(iResolution)
            val1.conType = TWType.TWON_ONEVALUE
            If bIscolor Then
                val.oneValue.val = PixelType.CID_COLOR
            Else
                val.oneValue.val = PixelType.CID_GRAYSCALE
            End If
            val.conType = TWType.TWON_ONEVALUE
            res = TWsetxresolution(hWnd, val1)
            If res = 0 Then
                res = TWsetyresolution(hWnd, val1)
            End If
            If res = 0 Then
                res = TWsetpixeltype(hWnd, val)
            End If
            If res = 0 Then
                If My.Settings.IsDuplex Then
                    res = TWsetduplex(hWnd, -1)
                Else
                    res = TWsetduplex(hWnd, 0)
                End If
                If res <> 0 And My.Settings.IsDuplex Then
                    MsgBox("The scanner does not support duplex mode." & vbNewLine & ScanErrorHandler(res), MsgBoxStyle.Exclamation)
                    res = 0
                Else
                    If Not My.Settings.IsDuplex Then
                        res = 0
                    End If
                End If
            End If
            Return res
        Catch exc As System.Exception
            Throw New System.Exception(exc.Message)
        End Try
    End Function

    ''' <summary>
    ''' Runs the TWAIN steps in order: detect, select by name (only when a name is configured),
    ''' open, set properties, then scan. Each step runs only after a 0 result.
    ''' TWscanmultipleimagesex calls SaveScanedImage once per page. The Finally block always
    ''' re-enables the buttons, closes the source and resets g_frmCurrentScan, and the function
    ''' returns True in every case.
    ''' </summary>
    Private Function Scan(ByVal IsColor As Boolean, ByVal Resolution As Integer, ByVal ScanRegion As Rectangle) As Boolean
        Try
            btScanGrayscale.Enabled = False
            btScanColor.Enabled = False
            btCustomScan.Enabled = False
            Dim retval As Integer
            Dim currentPage As imgdes
            Dim myISCSHandle As IntPtr
            myISCSHandle = Me.Handle
            Dim scanRect As RECT

            If IsColor Then
                RentaLorLibrary.WriteToLog("RentaLor::Scan", "Color scan mode")
            Else
                RentaLorLibrary.WriteToLog("RentaLor::Scan", "Grayscale scan mode")
            End If

            RentaLorLibrary.WriteToLog("RentaLor::Scan", "Detect Twain")

            retval = TWdetecttwain(myISCSHandle)

            If (retval = 0) And (m_sScannerName <> "") Then
                RentaLorLibrary.WriteToLog("RentaLor::Scan", "Find scanner " + m_sScannerName)
                retval = TWselectsourcebyname(myISCSHandle, m_sScannerName)
            End If

            If retval = 0 Then
                RentaLorLibrary.WriteToLog("RentaLor::Scan", "Open scanner")
                retval = TWopen(myISCSHandle)
            End If

            If retval = 0 Then
                RentaLorLibrary.WriteToLog("RentaLor::Scan", "Set Scanner Properties")
                retval = SetScannerProperties(myISCSHandle, IsColor, Resolution)
            End If

            If retval = 0 Then
                ' RECT stores edges, not a size. For example, 2400, 0, 3700, 2300 gives left 2400,
                ' top 0, right 6100 and bottom 2300.
                scanRect.left = ScanRegion.Left
                scanRect.top = ScanRegion.Top
                scanRect.right = ScanRegion.Width + ScanRegion.Left
                scanRect.bottom = ScanRegion.Height + ScanRegion.Top
                ' Set just before scanning, so the Activated handler reacts only while pages may
                ' still arrive.
                g_frmCurrentScan = Me.Handle.ToInt32()
                retval = TWscanmultipleimagesex(myISCSHandle, currentPage, scanRect, 0)

            End If

            ' Non-zero codes show an error message, except -66 and -57, which end the scan
            ' silently.
            If retval <> 0 And retval <> -66 And retval <> -57 Then
                MsgBox(ScanErrorHandler(retval), MsgBoxStyle.Critical)
            End If
        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::Scan", exc)
        Finally
            Try
                btScanGrayscale.Enabled = True
                btScanColor.Enabled = True
                btCustomScan.Enabled = True
                SetDefaultScanButton()
                RentaLorLibrary.WriteToLog("RentaLor::Scan", "Close Scanner")
                TWclose()
                g_frmCurrentScan = 0
            Catch exc As System.Exception
                RentaLorLibrary.ProcessError("RentaLor::Scan", exc)
            End Try
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Called once per scanned page. It encodes the page as JPEG at quality 100, using the color or
    ''' grayscale resolution chosen by IsScanColor, and adds it as a new unlinked image. The page
    ''' memory is freed in Finally whether or not the encoding worked.
    ''' </summary>
    Public Function SaveScanedImage(ByRef imgResult As imgdes) As Integer
        Dim lpFileBuffer As IntPtr
        Dim res As Integer
        Try
            RentaLorLibrary.WriteToLog("RentaLor::SaveScanedImage", "Get image from scanner")
            If My.Settings.IsScanColor Then
                jpegsetxyresolution(g_colorResolution, g_colorResolution, 1)
            Else
                jpegsetxyresolution(g_grayResolution, g_grayResolution, 1)
            End If

            RentaLorLibrary.WriteToLog("RentaLor::SaveScanedImage", "Save image as jpeg")
            res = savejpgtobuffer(lpFileBuffer, imgResult, 100)
            If res = 0 Then
                Dim gb() As Byte   ' Byte array to store jpeg image
                RentaLorLibrary.WriteToLog("RentaLor::SaveScanedImage", "Copy image to bytearray")
                gb = buffertobytearray(lpFileBuffer)

                RentaLorLibrary.WriteToLog("RentaLor::SaveScanedImage", "Paint image on the form")
                AddImage(gb, False, True)
                SetSaveButtonEnabled()

            Else
                RentaLorLibrary.ProcessError("RentaLor::SaveScanedImage", New System.Exception(ScanErrorHandler(res)))
            End If
        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::SaveScanedImage", exc)
        Finally
            Try
                RentaLorLibrary.WriteToLog("RentaLor::SaveScanedImage", "Free image memory")
                freeimage(imgResult)
            Catch exc As System.Exception
                RentaLorLibrary.ProcessError("RentaLor::SaveScanedImage", exc)
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Configures the scanner through SetExcella with the name, color mode and timeout, then takes
    ''' one document. A Nothing result adds nothing. The port is closed and the buttons restored in
    ''' Finally. The custom scan button is not touched here, because UpdateNavigation keeps it
    ''' disabled for this scanner type.
    ''' </summary>
    Public Sub ScanSTX(ByVal IsColor As Boolean)
        Dim imageBytes() As Byte = Nothing
        Dim STXScanner As STXWrapper.STXScanner = Nothing
        Try
            g_frmCurrentScan = Me.Handle.ToInt32()
            btScanGrayscale.Enabled = False
            btScanColor.Enabled = False
            Me.Cursor = Cursors.WaitCursor
            STXScanner = New STXWrapper.STXScanner

            If STXScanner.SetExcella(m_sScannerName, IsColor, m_iSTXScanTimeout) Then
                imageBytes = STXScanner.GetDocument()
                If Not imageBytes Is Nothing Then
                    AddImage(imageBytes, False, True)
                    SetSaveButtonEnabled()
                End If
            End If
        Catch Exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::ScanSTX", Exc)
        Finally
            If Not STXScanner Is Nothing Then STXScanner.ClosePort()
            Me.Cursor = Cursors.Arrow
            btScanGrayscale.Enabled = True
            btScanColor.Enabled = True
            g_frmCurrentScan = 0
        End Try
    End Sub

    ''' <summary>
    ''' Creates the crop control on first use, filling the crop panel, and then only swaps its
    ''' source image.
    ''' </summary>
    Private Sub SetZonerImage(ByVal ImageBytes() As Byte)
        Try
            If IsNothing(m_Zoner) Then
                m_Zoner = New ImageCrop
                m_Zoner.ShowInCorrectResolution = True
                m_Zoner.Dock = DockStyle.Fill
                Me.pnlCropingImage.Controls.Add(m_Zoner)
            End If
            m_Zoner.SourceImage = ImageBytes
        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::SetZonerImage", exc)
        End Try
    End Sub
    Private Sub btnPreviousImage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPreviousImage.Click
        Try
            SetActiveImage(m_cImages.IndexOf(m_ciCurrentImage) - 1)
        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::btnPreviousImage_Click", exc)
        End Try
    End Sub

    Private Sub btnNextImage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNextImage.Click
        Try
            SetActiveImage(m_cImages.IndexOf(m_ciCurrentImage) + 1)
        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::btnNextImage_Click", exc)
        End Try
    End Sub

    ''' <summary>
    ''' Clamps the index into the list. With 3 images, 5 becomes 2 and -1 becomes 0. An empty list
    ''' yields -1, which clears the crop control and leaves m_ciCurrentImage unchanged.
    ''' </summary>
    Friend Sub SetActiveImage(ByVal index As Integer)
        Try
            If index < 0 Then
                index = 0
            End If
            If index > m_cImages.Count - 1 Then
                index = m_cImages.Count - 1
            End If
            If index >= 0 Then
                m_ciCurrentImage = m_cImages(index)
                SetZonerImage(m_ciCurrentImage.OriginalImage)
                ' Assigning Checked triggers cbLinkID_CheckedChanged, which does nothing because
                ' Linked already matches.
                cbLinkID.Checked = m_ciCurrentImage.Linked
            Else
                SetZonerImage(Nothing)
            End If
            UpdateNavigation()
        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::SetActiveImage", exc)
        End Try

    End Sub

    ''' <summary>
    ''' Saves m_ciCurrentImage only. The crop bytes go along only when this image is the crop source
    ''' and the crop is unsaved. A rotated or otherwise changed image is written with code 0 or 1
    ''' whatever its Saved flag. An unchanged one is written with code 2 or 3, so a linked image
    ''' loaded with a DMS id saves as 3.
    ''' </summary>
    Private Sub SaveCurrentImage()
        Try
            Dim iSavedID As Integer = 0


            Dim bytCroppedImage() As Byte = Nothing
            Dim sDMSDocID As String = Nothing
            Dim iLinked As Integer

            If m_ciCurrentImage Is m_ciCroppedFromImage Then
                If Not m_bCroppedSaved Then
                    bytCroppedImage = m_abytCroppedImage
                    sDMSDocID = m_sCroppedDMSDocID
                End If
            End If
            iLinked = 0

            ' ALLOWED VALUES: 0 - not saved and unlinked, 1 - not saved and linked, 2 - saved and unlinked, 3 - saved and linked
            If m_ciCurrentImage.ImageChanged And Not m_ciCurrentImage.Saved Then
                iLinked = IIf(m_ciCurrentImage.Linked, 1, 0)
            Else
                If m_ciCurrentImage.ImageChanged Then
                    iLinked = IIf(m_ciCurrentImage.Linked, 1, 0)
                Else
                    iLinked = IIf(m_ciCurrentImage.Linked, 3, 2)
                End If
            End If
            ' Without a local row, the image is inserted, or updated by document id when it has
            ' one. The last Boolean argument is True unless the image is saved, or unchanged with
            ' its link flag back at OriginalLinked.
            If m_ciCurrentImage.LocalDatabaseID <= 0 Then
                ' Saving new Image to database
                If m_ciCurrentImage.DMSDocID = "" Then
                    iSavedID = m_DatabaseWrapper.SaveNewImage(Me.HashedSSN, m_ciCurrentImage.OriginalImage, bytCroppedImage, iLinked, tbMemberNo.Text)
                Else
                    iSavedID = m_DatabaseWrapper.UpdateImageByDMSDocID(m_ciCurrentImage.DMSDocID, sDMSDocID, Me.HashedSSN, m_ciCurrentImage.OriginalImage, bytCroppedImage, iLinked, Not (m_ciCurrentImage.Saved Or (m_ciCurrentImage.Linked = m_ciCurrentImage.OriginalLinked And Not m_ciCurrentImage.ImageChanged)), tbMemberNo.Text)
                End If
            Else
                ' Saving existing Image to database

                If Not (m_ciCurrentImage Is m_ciCroppedFromImage) And (iLinked = 2 And Not m_ciCurrentImage.OriginalLinked Or iLinked = 3 And m_ciCurrentImage.OriginalLinked) Then
                    Dim iNmbr As Integer
                    iNmbr = m_DatabaseWrapper.RemoveImageByDatabaseID(m_ciCurrentImage.LocalDatabaseID, "")
                    If iNmbr > 0 Then
                        m_ciCurrentImage.LocalDatabaseID = 0
                        m_ciCurrentImage.Saved = True
                    End If

                Else
                    iSavedID = m_DatabaseWrapper.UpdateImageByID(m_ciCurrentImage.LocalDatabaseID, Me.HashedSSN, m_ciCurrentImage.OriginalImage, bytCroppedImage, iLinked, Not (m_ciCurrentImage.Saved Or (m_ciCurrentImage.Linked = m_ciCurrentImage.OriginalLinked And Not m_ciCurrentImage.ImageChanged)), tbMemberNo.Text)
                    ' A positive update result keeps the existing local id instead of storing the
                    ' returned value.
                    If iSavedID > 0 Then
                        iSavedID = m_ciCurrentImage.LocalDatabaseID
                    End If
                End If
            End If
            ' Only on success are the local id and Saved stored and the crop marked saved. The
            ' source file is deleted, and a failed delete only shows a message.
            If iSavedID > 0 Then
                m_ciCurrentImage.LocalDatabaseID = iSavedID
                m_ciCurrentImage.Saved = True
                If m_ciCurrentImage Is m_ciCroppedFromImage Then
                    m_bCroppedSaved = True
                End If
                If m_ciCurrentImage.sFilePath <> "" AndAlso My.Computer.FileSystem.FileExists(m_ciCurrentImage.sFilePath) Then
                    Try
                        My.Computer.FileSystem.DeleteFile(m_ciCurrentImage.sFilePath)
                    Catch exc As System.Exception
                        MsgBox("Sorry, could not delete the " + m_ciCurrentImage.sFilePath + ". " + vbNewLine + "Please contact IT.")
                    End Try
                End If

            End If
        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::SaveCurrentImage", exc)
        End Try
    End Sub

    Private Sub btRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btRemove.Click
        Dim dlgResult As DialogResult
        Try
            ' Removing image from screen and database

            Dim eType As ExitCancel.MSG
            eType = ExitCancel.MSG.msgWantRemove

            ' The crop source gets its own confirmation message, because removing it also removes
            ' the crop.
            If m_ciCurrentImage Is m_ciCroppedFromImage Then
                eType = ExitCancel.MSG.msgDeleteCropped
            End If

            Dim fm As New ExitCancel(eType)
            dlgResult = fm.ShowDialog()
            If dlgResult = Windows.Forms.DialogResult.OK Then
                RemoveCurrentImage()
                UpdateNavigation()
            End If
            fm.Dispose()
        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::btRemove_Click", exc)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the row by local id, else by document id. An image known only in memory counts as
    ''' removed (1). A result of 2 or more forces the crop state to clear. After removal, the image
    ''' before it is selected: removing index 0 clamps back to 0 and shows the next image, and
    ''' removing index 2 of 3 selects index 1.
    ''' </summary>
    Private Sub RemoveCurrentImage()
        Try
            Dim iRes As Integer = 0

            If m_ciCurrentImage.LocalDatabaseID > 0 Then
                iRes = m_DatabaseWrapper.RemoveImageByDatabaseID(m_ciCurrentImage.LocalDatabaseID, Me.HashedSSN)
            ElseIf m_ciCurrentImage.DMSDocID <> "" Then
                iRes = m_DatabaseWrapper.RemoveImageByDMSDocID(m_ciCurrentImage.DMSDocID, Me.HashedSSN)
            Else
                iRes = 1
            End If

            If iRes > 0 Then
                If m_ciCurrentImage Is m_ciCroppedFromImage Then
                    RemoveCroppedImage(iRes >= 2)
                End If
                Dim iCurrentIndex As Integer
                iCurrentIndex = m_cImages.IndexOf(m_ciCurrentImage)

                m_cImages.Remove(m_ciCurrentImage)
                m_ciCurrentImage.Dispose()
                m_ciCurrentImage = Nothing
                SetActiveImage(iCurrentIndex - 1)
            End If
        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::RemoveCurrentImage", exc)
        End Try
    End Sub

    ''' <summary>
    ''' Discards the crop without forcing, so a saved crop whose database removal returns 0 stays in
    ''' place.
    ''' </summary>
    Private Sub btRedo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btRedo.Click
        Try
            RemoveCroppedImage(False)
            UpdateNavigation()
        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::btRedo_Click", exc)
        End Try
    End Sub

    ''' <summary>
    ''' iRes starts at 1, so without a crop source the crop state is simply cleared. A 0 result from
    ''' removing by the source image's id or document id falls back to removing by the crop's own
    ''' document id. The state is cleared when removal succeeds, when forced, or when the crop was
    ''' never saved.
    ''' </summary>
    Private Sub RemoveCroppedImage(ByVal ForceRemove As Boolean)
        ' Removing cropped image from screen and database
        Dim iRes As Integer = 1
        If Not IsNothing(Me.m_ciCroppedFromImage) Then

            If m_ciCroppedFromImage.LocalDatabaseID > 0 Then
                ' If it exists in Local database
                iRes = m_DatabaseWrapper.RemoveCroppedImage(m_ciCroppedFromImage.LocalDatabaseID, Nothing, Me.HashedSSN)
            ElseIf m_ciCroppedFromImage.DMSDocID <> "" Then
                iRes = m_DatabaseWrapper.RemoveCroppedImage(0, m_ciCroppedFromImage.DMSDocID, Me.HashedSSN)
            End If
            ' It sometimes happens if DMS returns that image were attached in some order, and when we try to save them then order canges and cropped doc is saved with another id than it were. 
            ' In this case we will need to get it from Member.ID_pic with DMS docid
            If iRes = 0 And m_sCroppedDMSDocID <> "" Then
                iRes = m_DatabaseWrapper.RemoveImageByDMSDocID(m_sCroppedDMSDocID, Me.HashedSSN)
            End If
        End If


        If iRes > 0 Or ForceRemove Or Not m_bCroppedSaved Then
            m_abytCroppedImage = Nothing
            m_ciCroppedFromImage = Nothing
            m_bCroppedSaved = False
        End If

    End Sub

    ''' <summary>
    ''' Decodes, rotates and re-encodes as JPEG, so any input format is stored as JPEG afterwards.
    ''' The image is marked unsaved and changed, which makes SaveCurrentImage write link code 0 or
    ''' 1.
    ''' </summary>
    Public Sub Rotate(ByVal type As RotateFlipType)
        Try

            Dim ms As New System.IO.MemoryStream(m_ciCurrentImage.OriginalImage)
            Dim img As Image
            img = System.Drawing.Image.FromStream(ms)
            img.RotateFlip(type)
            Dim msRotated As New System.IO.MemoryStream()
            img.Save(msRotated, System.Drawing.Imaging.ImageFormat.Jpeg)
            img.Dispose()
            ms.Dispose()
            SetZonerImage(msRotated.ToArray)
            m_ciCurrentImage.OriginalImage = msRotated.ToArray()
            msRotated.Dispose()
            m_ciCurrentImage.Saved = False
            m_ciCurrentImage.ImageChanged = True
            UpdateNavigation()
        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::Rotate", exc)
        End Try
    End Sub

    Private Sub btRotLeft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btRotLeft.Click
        Try
            Rotate(RotateFlipType.Rotate270FlipNone)
            SetSaveButtonEnabled()
        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::btRotLeft_Click", exc)
        End Try
    End Sub

    Private Sub btRotRight_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btRotRight.Click
        Try
            Rotate(RotateFlipType.Rotate90FlipNone)
            SetSaveButtonEnabled()
        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::btRotRight_Click", exc)
        End Try
    End Sub

    ''' <summary>
    ''' Takes the crop from the zone and remembers the zone rectangle for later images and for the
    ''' INI. It marks the crop unsaved and checks the link box, which through CheckedChanged links
    ''' the current image and marks it unsaved if it was unlinked.
    ''' </summary>
    Private Sub btSelectFace_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btSelectFace.Click
        Try
            AddCroppedImage(m_Zoner.CropedImageBytes, "", "")
            My.Settings.CropingProperties = m_Zoner.ZoneRectangle
            m_bCroppedSaved = False
            cbLinkID.Checked = True
            btSave.Enabled = True
            UpdateNavigation()
        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::btSelectFace_Click", exc)
        End Try
    End Sub

    ''' <summary>
    ''' Locates the INI through a client path stored under HKEY_LOCAL_MACHINE\SOFTWARE, and places
    ''' the log file next to it. A missing key or value surfaces as NullReferenceException, which
    ''' shows a message and ends the process with End. g_Is64 later selects the 32-bit or 64-bit
    ''' scan entry point.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()

        Try
            m_sIniFileName = INIWrapper.GetIniFileName(My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE").OpenSubKey("Belmebex Data Products").GetValue("VALNEVIKTellerClientPath").ToString())
            My.Settings.ErrorLogFileName = INIWrapper.GetLogFileDir(System.IO.Directory.GetParent(m_sIniFileName).FullName() + "\" + "RentaLor.log")
            g_Is64 = Is64bit()
        Catch exc As System.NullReferenceException
            MsgBox("There is no VALNEVIK client installed. Cannot proceed.", MsgBoxStyle.Critical)
            End
        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::New", exc)
        End Try


    End Sub
    ''' <summary>
    ''' Polls the set-focus context slot. When it is present, the slot is cleared and the window is
    ''' restored. Toggling TopMost on and off raises it above other windows without leaving it
    ''' pinned on top.
    ''' </summary>
    Private Sub tmrTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrTimer.Tick
        If CheckContext(FindWindow.DATA_SLOT_SETFOCUS, False) Then
            FindWindow.CloseContext(FindWindow.DATA_SLOT_SETFOCUS)
            Me.WindowState = FormWindowState.Normal
            Me.TopMost = True
            Me.TopMost = False
        End If
    End Sub
    ''' <summary>
    ''' Chooses the 32-bit or 64-bit entry point from g_Is64 and passes SaveScanedImage as the
    ''' per-page callback. On an exception it logs and returns the default 0.
    ''' </summary>
    Private Function TWscanmultipleimagesex(ByVal hWnd As IntPtr, ByRef resimg As imgdes, ByRef pRect As RECT, ByVal showIU As Integer) As Integer
        Try
            If g_Is64 Then
                Return TWscanmultipleimagesex64(hWnd, resimg, pRect, showIU, New SCNFCT(AddressOf Me.SaveScanedImage))
            Else
                Return TWscanmultipleimagesex32(hWnd, resimg, pRect, showIU, New SCNFCT(AddressOf Me.SaveScanedImage))
            End If
        Catch exc As System.Exception
            RentaLorLibrary.ProcessError("RentaLor::TWscanmultipleimagesex", exc)
        End Try
    End Function
End Class
