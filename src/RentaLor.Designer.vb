<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RentaLor
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.pnlMain = New System.Windows.Forms.Panel
        Me.lblDateScanned = New System.Windows.Forms.Label
        Me.lblImageBlockedWarning = New System.Windows.Forms.Label
        Me.cbLinkID = New System.Windows.Forms.CheckBox
        Me.lblHint = New System.Windows.Forms.Label
        Me.btSave = New System.Windows.Forms.Button
        Me.btRemove = New System.Windows.Forms.Button
        Me.btAddImage = New System.Windows.Forms.Button
        Me.btRotRight = New System.Windows.Forms.Button
        Me.btRotLeft = New System.Windows.Forms.Button
        Me.btnNextImage = New System.Windows.Forms.Button
        Me.btnPreviousImage = New System.Windows.Forms.Button
        Me.tbPageNmbr = New System.Windows.Forms.TextBox
        Me.btCustomScan = New System.Windows.Forms.Button
        Me.btSelectFace = New System.Windows.Forms.Button
        Me.btScanGrayscale = New System.Windows.Forms.Button
        Me.btScanColor = New System.Windows.Forms.Button
        Me.btnExit = New System.Windows.Forms.Button
        Me.pnlCropingImage = New System.Windows.Forms.Panel
        Me.Panel3 = New System.Windows.Forms.Panel
        Me.tbMemberNo = New System.Windows.Forms.TextBox
        Me.lblMemberNo = New System.Windows.Forms.Label
        Me.tbSSNNmbr = New System.Windows.Forms.TextBox
        Me.lblSSN = New System.Windows.Forms.Label
        Me.pnlFace = New System.Windows.Forms.Panel
        Me.pnlCropImage = New System.Windows.Forms.Panel
        Me.pbCroppedImage = New System.Windows.Forms.PictureBox
        Me.btRedo = New System.Windows.Forms.Button
        Me.lblFace = New System.Windows.Forms.Label
        Me.dlgCropImg = New System.Windows.Forms.OpenFileDialog
        Me.epValidator = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.ssCopyright = New System.Windows.Forms.StatusStrip
        Me.tsCopyright = New System.Windows.Forms.ToolStripStatusLabel
        Me.tsVersion = New System.Windows.Forms.ToolStripStatusLabel
        Me.tmrTimer = New System.Windows.Forms.Timer(Me.components)
        Me.pnlMain.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.pnlFace.SuspendLayout()
        Me.pnlCropImage.SuspendLayout()
        CType(Me.pbCroppedImage, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.epValidator, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ssCopyright.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlMain
        '
        Me.pnlMain.BackColor = System.Drawing.Color.FromArgb(CType(CType(171, Byte), Integer), CType(CType(198, Byte), Integer), CType(CType(232, Byte), Integer))
        Me.pnlMain.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlMain.Controls.Add(Me.lblDateScanned)
        Me.pnlMain.Controls.Add(Me.lblImageBlockedWarning)
        Me.pnlMain.Controls.Add(Me.cbLinkID)
        Me.pnlMain.Controls.Add(Me.lblHint)
        Me.pnlMain.Controls.Add(Me.btSave)
        Me.pnlMain.Controls.Add(Me.btRemove)
        Me.pnlMain.Controls.Add(Me.btAddImage)
        Me.pnlMain.Controls.Add(Me.btRotRight)
        Me.pnlMain.Controls.Add(Me.btRotLeft)
        Me.pnlMain.Controls.Add(Me.btnNextImage)
        Me.pnlMain.Controls.Add(Me.btnPreviousImage)
        Me.pnlMain.Controls.Add(Me.tbPageNmbr)
        Me.pnlMain.Controls.Add(Me.btCustomScan)
        Me.pnlMain.Controls.Add(Me.btSelectFace)
        Me.pnlMain.Controls.Add(Me.btScanGrayscale)
        Me.pnlMain.Controls.Add(Me.btScanColor)
        Me.pnlMain.Enabled = False
        Me.pnlMain.Location = New System.Drawing.Point(3, 46)
        Me.pnlMain.Name = "pnlMain"
        Me.pnlMain.Size = New System.Drawing.Size(568, 473)
        Me.pnlMain.TabIndex = 0
        '
        'lblDateScanned
        '
        Me.lblDateScanned.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblDateScanned.AutoSize = True
        Me.lblDateScanned.Location = New System.Drawing.Point(13, 309)
        Me.lblDateScanned.Name = "lblDateScanned"
        Me.lblDateScanned.Size = New System.Drawing.Size(77, 13)
        Me.lblDateScanned.TabIndex = 17
        Me.lblDateScanned.Text = "Date scanned:"
        '
        'lblImageBlockedWarning
        '
        Me.lblImageBlockedWarning.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblImageBlockedWarning.AutoSize = True
        Me.lblImageBlockedWarning.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.lblImageBlockedWarning.ForeColor = System.Drawing.Color.Red
        Me.lblImageBlockedWarning.Location = New System.Drawing.Point(3, 457)
        Me.lblImageBlockedWarning.Name = "lblImageBlockedWarning"
        Me.lblImageBlockedWarning.Size = New System.Drawing.Size(516, 13)
        Me.lblImageBlockedWarning.TabIndex = 16
        Me.lblImageBlockedWarning.Text = "Image functions cannot be performed because confirmation # has not been received." & _
            "  Please try again later."
        Me.lblImageBlockedWarning.Visible = False
        '
        'cbLinkID
        '
        Me.cbLinkID.AutoSize = True
        Me.cbLinkID.Location = New System.Drawing.Point(285, 11)
        Me.cbLinkID.Name = "cbLinkID"
        Me.cbLinkID.Size = New System.Drawing.Size(97, 17)
        Me.cbLinkID.TabIndex = 4
        Me.cbLinkID.Text = "Link ID to SSN"
        Me.cbLinkID.UseVisualStyleBackColor = True
        '
        'lblHint
        '
        Me.lblHint.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblHint.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.lblHint.Location = New System.Drawing.Point(367, 312)
        Me.lblHint.Name = "lblHint"
        Me.lblHint.Size = New System.Drawing.Size(167, 55)
        Me.lblHint.TabIndex = 14
        Me.lblHint.Text = "Move the red box to" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "select area to crop," & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "then click on SE" & _
            "LECT FACE" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "and then Save"
        '
        'btSave
        '
        Me.btSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btSave.BackColor = System.Drawing.Color.FromArgb(CType(CType(207, Byte), Integer), CType(CType(234, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.btSave.Location = New System.Drawing.Point(329, 382)
        Me.btSave.Name = "btSave"
        Me.btSave.Size = New System.Drawing.Size(102, 28)
        Me.btSave.TabIndex = 14
        Me.btSave.Text = "&Save"
        Me.btSave.UseVisualStyleBackColor = True
        '
        'btRemove
        '
        Me.btRemove.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btRemove.BackColor = System.Drawing.Color.FromArgb(CType(CType(207, Byte), Integer), CType(CType(234, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.btRemove.Location = New System.Drawing.Point(421, 275)
        Me.btRemove.Name = "btRemove"
        Me.btRemove.Size = New System.Drawing.Size(128, 28)
        Me.btRemove.TabIndex = 12
        Me.btRemove.Text = "Remove"
        Me.btRemove.UseVisualStyleBackColor = True
        '
        'btAddImage
        '
        Me.btAddImage.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btAddImage.BackColor = System.Drawing.Color.FromArgb(CType(CType(207, Byte), Integer), CType(CType(234, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.btAddImage.Location = New System.Drawing.Point(421, 152)
        Me.btAddImage.Name = "btAddImage"
        Me.btAddImage.Size = New System.Drawing.Size(128, 28)
        Me.btAddImage.TabIndex = 11
        Me.btAddImage.Text = "Add Image"
        Me.btAddImage.UseVisualStyleBackColor = True
        '
        'btRotRight
        '
        Me.btRotRight.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btRotRight.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.btRotRight.Image = My.Resources.Resources.rotatecw
        Me.btRotRight.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.btRotRight.Location = New System.Drawing.Point(496, 11)
        Me.btRotRight.Name = "btRotRight"
        Me.btRotRight.Size = New System.Drawing.Size(48, 33)
        Me.btRotRight.TabIndex = 6
        Me.btRotRight.UseVisualStyleBackColor = True
        '
        'btRotLeft
        '
        Me.btRotLeft.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btRotLeft.BackColor = System.Drawing.Color.FromArgb(CType(CType(207, Byte), Integer), CType(CType(234, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.btRotLeft.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.btRotLeft.Image = My.Resources.Resources.rotateccw
        Me.btRotLeft.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.btRotLeft.Location = New System.Drawing.Point(421, 11)
        Me.btRotLeft.Name = "btRotLeft"
        Me.btRotLeft.Size = New System.Drawing.Size(48, 33)
        Me.btRotLeft.TabIndex = 5
        Me.btRotLeft.UseVisualStyleBackColor = True
        '
        'btnNextImage
        '
        Me.btnNextImage.BackColor = System.Drawing.Color.FromArgb(CType(CType(207, Byte), Integer), CType(CType(234, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.btnNextImage.Location = New System.Drawing.Point(156, 7)
        Me.btnNextImage.Name = "btnNextImage"
        Me.btnNextImage.Size = New System.Drawing.Size(44, 23)
        Me.btnNextImage.TabIndex = 3
        Me.btnNextImage.Text = ">>"
        Me.btnNextImage.UseVisualStyleBackColor = True
        '
        'btnPreviousImage
        '
        Me.btnPreviousImage.BackColor = System.Drawing.Color.FromArgb(CType(CType(207, Byte), Integer), CType(CType(234, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.btnPreviousImage.Location = New System.Drawing.Point(107, 7)
        Me.btnPreviousImage.Name = "btnPreviousImage"
        Me.btnPreviousImage.Size = New System.Drawing.Size(43, 23)
        Me.btnPreviousImage.TabIndex = 2
        Me.btnPreviousImage.Text = "<<"
        Me.btnPreviousImage.UseVisualStyleBackColor = True
        '
        'tbPageNmbr
        '
        Me.tbPageNmbr.BackColor = System.Drawing.Color.FromArgb(CType(CType(207, Byte), Integer), CType(CType(234, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.tbPageNmbr.Location = New System.Drawing.Point(35, 8)
        Me.tbPageNmbr.Name = "tbPageNmbr"
        Me.tbPageNmbr.ReadOnly = True
        Me.tbPageNmbr.Size = New System.Drawing.Size(66, 20)
        Me.tbPageNmbr.TabIndex = 5
        Me.tbPageNmbr.TabStop = False
        Me.tbPageNmbr.Text = "0/0"
        Me.tbPageNmbr.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'btCustomScan
        '
        Me.btCustomScan.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btCustomScan.BackColor = System.Drawing.Color.FromArgb(CType(CType(207, Byte), Integer), CType(CType(234, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.btCustomScan.Location = New System.Drawing.Point(421, 118)
        Me.btCustomScan.Name = "btCustomScan"
        Me.btCustomScan.Size = New System.Drawing.Size(128, 28)
        Me.btCustomScan.TabIndex = 9
        Me.btCustomScan.Text = "Scan ID-Custom"
        Me.btCustomScan.UseVisualStyleBackColor = True
        '
        'btSelectFace
        '
        Me.btSelectFace.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btSelectFace.BackColor = System.Drawing.Color.FromArgb(CType(CType(207, Byte), Integer), CType(CType(234, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.btSelectFace.Location = New System.Drawing.Point(421, 241)
        Me.btSelectFace.Name = "btSelectFace"
        Me.btSelectFace.Size = New System.Drawing.Size(128, 28)
        Me.btSelectFace.TabIndex = 10
        Me.btSelectFace.Text = "SELECT FACE"
        Me.btSelectFace.UseVisualStyleBackColor = True
        '
        'btScanGrayscale
        '
        Me.btScanGrayscale.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btScanGrayscale.BackColor = System.Drawing.Color.FromArgb(CType(CType(207, Byte), Integer), CType(CType(234, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.btScanGrayscale.Location = New System.Drawing.Point(421, 84)
        Me.btScanGrayscale.Name = "btScanGrayscale"
        Me.btScanGrayscale.Size = New System.Drawing.Size(128, 28)
        Me.btScanGrayscale.TabIndex = 8
        Me.btScanGrayscale.Text = "Scan ID-Grayscale"
        Me.btScanGrayscale.UseVisualStyleBackColor = True
        '
        'btScanColor
        '
        Me.btScanColor.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btScanColor.BackColor = System.Drawing.Color.FromArgb(CType(CType(207, Byte), Integer), CType(CType(234, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.btScanColor.Location = New System.Drawing.Point(421, 50)
        Me.btScanColor.Name = "btScanColor"
        Me.btScanColor.Size = New System.Drawing.Size(128, 28)
        Me.btScanColor.TabIndex = 7
        Me.btScanColor.Text = "Scan ID-Color"
        Me.btScanColor.UseVisualStyleBackColor = True
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnExit.BackColor = System.Drawing.Color.FromArgb(CType(CType(207, Byte), Integer), CType(CType(234, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.btnExit.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.btnExit.Location = New System.Drawing.Point(450, 429)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(102, 28)
        Me.btnExit.TabIndex = 15
        Me.btnExit.Text = "E&xit"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'pnlCropingImage
        '
        Me.pnlCropingImage.BackColor = System.Drawing.Color.FromArgb(CType(CType(207, Byte), Integer), CType(CType(234, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.pnlCropingImage.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlCropingImage.Location = New System.Drawing.Point(10, 84)
        Me.pnlCropingImage.Name = "pnlCropingImage"
        Me.pnlCropingImage.Size = New System.Drawing.Size(400, 266)
        Me.pnlCropingImage.TabIndex = 1
        '
        'Panel3
        '
        Me.Panel3.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(106, Byte), Integer), CType(CType(154, Byte), Integer))
        Me.Panel3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel3.Controls.Add(Me.tbMemberNo)
        Me.Panel3.Controls.Add(Me.lblMemberNo)
        Me.Panel3.Controls.Add(Me.tbSSNNmbr)
        Me.Panel3.Controls.Add(Me.lblSSN)
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel3.Location = New System.Drawing.Point(3, 3)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(568, 40)
        Me.Panel3.TabIndex = 2
        '
        'tbMemberNo
        '
        Me.tbMemberNo.BackColor = System.Drawing.Color.Gainsboro
        Me.tbMemberNo.Enabled = False
        Me.tbMemberNo.ForeColor = System.Drawing.Color.Black
        Me.tbMemberNo.Location = New System.Drawing.Point(329, 13)
        Me.tbMemberNo.MaxLength = 10
        Me.tbMemberNo.Name = "tbMemberNo"
        Me.tbMemberNo.Size = New System.Drawing.Size(100, 20)
        Me.tbMemberNo.TabIndex = 3
        '
        'lblMemberNo
        '
        Me.lblMemberNo.AutoSize = True
        Me.lblMemberNo.ForeColor = System.Drawing.Color.White
        Me.lblMemberNo.Location = New System.Drawing.Point(261, 16)
        Me.lblMemberNo.Name = "lblMemberNo"
        Me.lblMemberNo.Size = New System.Drawing.Size(62, 13)
        Me.lblMemberNo.TabIndex = 2
        Me.lblMemberNo.Text = "Member No"
        '
        'tbSSNNmbr
        '
        Me.tbSSNNmbr.BackColor = System.Drawing.Color.White
        Me.tbSSNNmbr.ForeColor = System.Drawing.Color.Black
        Me.tbSSNNmbr.Location = New System.Drawing.Point(138, 13)
        Me.tbSSNNmbr.MaxLength = 11
        Me.tbSSNNmbr.Name = "tbSSNNmbr"
        Me.tbSSNNmbr.Size = New System.Drawing.Size(100, 20)
        Me.tbSSNNmbr.TabIndex = 1
        '
        'lblSSN
        '
        Me.lblSSN.AutoSize = True
        Me.lblSSN.ForeColor = System.Drawing.Color.White
        Me.lblSSN.Location = New System.Drawing.Point(80, 16)
        Me.lblSSN.Name = "lblSSN"
        Me.lblSSN.Size = New System.Drawing.Size(52, 13)
        Me.lblSSN.TabIndex = 0
        Me.lblSSN.Text = "SSN/EIN"
        '
        'pnlFace
        '
        Me.pnlFace.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.pnlFace.BackColor = System.Drawing.Color.FromArgb(CType(CType(171, Byte), Integer), CType(CType(198, Byte), Integer), CType(CType(232, Byte), Integer))
        Me.pnlFace.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlFace.Controls.Add(Me.pnlCropImage)
        Me.pnlFace.Controls.Add(Me.btRedo)
        Me.pnlFace.Controls.Add(Me.lblFace)
        Me.pnlFace.Location = New System.Drawing.Point(10, 375)
        Me.pnlFace.Name = "pnlFace"
        Me.pnlFace.Size = New System.Drawing.Size(306, 129)
        Me.pnlFace.TabIndex = 3
        '
        'pnlCropImage
        '
        Me.pnlCropImage.AutoScroll = True
        Me.pnlCropImage.BackColor = System.Drawing.Color.FromArgb(CType(CType(207, Byte), Integer), CType(CType(234, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.pnlCropImage.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlCropImage.Controls.Add(Me.pbCroppedImage)
        Me.pnlCropImage.Location = New System.Drawing.Point(52, 12)
        Me.pnlCropImage.Name = "pnlCropImage"
        Me.pnlCropImage.Size = New System.Drawing.Size(85, 110)
        Me.pnlCropImage.TabIndex = 5
        '
        'pbCroppedImage
        '
        Me.pbCroppedImage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pbCroppedImage.Location = New System.Drawing.Point(0, 0)
        Me.pbCroppedImage.Name = "pbCroppedImage"
        Me.pbCroppedImage.Size = New System.Drawing.Size(83, 108)
        Me.pbCroppedImage.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.pbCroppedImage.TabIndex = 0
        Me.pbCroppedImage.TabStop = False
        '
        'btRedo
        '
        Me.btRedo.BackColor = System.Drawing.Color.FromArgb(CType(CType(207, Byte), Integer), CType(CType(234, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.btRedo.Location = New System.Drawing.Point(165, 76)
        Me.btRedo.Name = "btRedo"
        Me.btRedo.Size = New System.Drawing.Size(118, 28)
        Me.btRedo.TabIndex = 13
        Me.btRedo.Text = "Redo"
        Me.btRedo.UseVisualStyleBackColor = True
        '
        'lblFace
        '
        Me.lblFace.AutoSize = True
        Me.lblFace.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFace.Location = New System.Drawing.Point(3, 3)
        Me.lblFace.Name = "lblFace"
        Me.lblFace.Size = New System.Drawing.Size(35, 13)
        Me.lblFace.TabIndex = 3
        Me.lblFace.Text = "Face"
        '
        'dlgCropImg
        '
        Me.dlgCropImg.Filter = "All Supported Formats|*.tiff;*.tif;*.bmp;*.jpg;*.jpeg;*.png|Tiff (*.tiff,*.tif)|*.t" & _
            "iff;*.tif|Bitmap (*.bmp)|*.bmp|Jpeg (*.jpg,*.jpeg)|*.jpg;*.jpeg|PNG (*.png)|*.png|A" & _
            "ll Files|*.*"
        Me.dlgCropImg.RestoreDirectory = True
        '
        'epValidator
        '
        Me.epValidator.ContainerControl = Me
        '
        'ssCopyright
        '
        Me.ssCopyright.BackColor = System.Drawing.Color.Transparent
        Me.ssCopyright.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsCopyright, Me.tsVersion})
        Me.ssCopyright.Location = New System.Drawing.Point(3, 518)
        Me.ssCopyright.Name = "ssCopyright"
        Me.ssCopyright.Size = New System.Drawing.Size(568, 22)
        Me.ssCopyright.TabIndex = 4
        Me.ssCopyright.Text = "StatusStrip1"
        '
        'tsCopyright
        '
        Me.tsCopyright.Name = "tsCopyright"
        Me.tsCopyright.Size = New System.Drawing.Size(337, 17)
        Me.tsCopyright.Text = "Copyright 2008 Belmebex Data Products, Inc., all rights reserved."
        '
        'tsVersion
        '
        Me.tsVersion.Name = "tsVersion"
        Me.tsVersion.Size = New System.Drawing.Size(126, 17)
        Me.tsVersion.Text = "Version 1.0.XXXX.XXXX"
        '
        'tmrTimer
        '
        Me.tmrTimer.Enabled = True
        '
        'RentaLor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(161, Byte), Integer), CType(CType(217, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(574, 543)
        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.pnlFace)
        Me.Controls.Add(Me.Panel3)
        Me.Controls.Add(Me.pnlCropingImage)
        Me.Controls.Add(Me.pnlMain)
        Me.Controls.Add(Me.ssCopyright)
        Me.MinimumSize = New System.Drawing.Size(582, 577)
        Me.Name = "RentaLor"
        Me.Padding = New System.Windows.Forms.Padding(3)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "RentaLor"
        Me.pnlMain.ResumeLayout(False)
        Me.pnlMain.PerformLayout()
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        Me.pnlFace.ResumeLayout(False)
        Me.pnlFace.PerformLayout()
        Me.pnlCropImage.ResumeLayout(False)
        CType(Me.pbCroppedImage, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.epValidator, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ssCopyright.ResumeLayout(False)
        Me.ssCopyright.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents pnlMain As System.Windows.Forms.Panel
    Friend WithEvents pnlCropingImage As System.Windows.Forms.Panel

    Friend WithEvents btScanColor As System.Windows.Forms.Button
    Friend WithEvents btScanGrayscale As System.Windows.Forms.Button
    Friend WithEvents btSelectFace As System.Windows.Forms.Button
    Friend WithEvents btCustomScan As System.Windows.Forms.Button
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents pnlFace As System.Windows.Forms.Panel
    Friend WithEvents lblFace As System.Windows.Forms.Label
    Friend WithEvents btRedo As System.Windows.Forms.Button
    Friend WithEvents tbPageNmbr As System.Windows.Forms.TextBox
    Friend WithEvents lblSSN As System.Windows.Forms.Label
    Friend WithEvents btRotLeft As System.Windows.Forms.Button
    Friend WithEvents btnNextImage As System.Windows.Forms.Button
    Friend WithEvents btnPreviousImage As System.Windows.Forms.Button
    Friend WithEvents btRotRight As System.Windows.Forms.Button
    Friend WithEvents btRemove As System.Windows.Forms.Button
    Friend WithEvents btAddImage As System.Windows.Forms.Button
    Friend WithEvents btnExit As System.Windows.Forms.Button
    Friend WithEvents btSave As System.Windows.Forms.Button
    Friend WithEvents pnlCropImage As System.Windows.Forms.Panel
    Friend WithEvents dlgCropImg As System.Windows.Forms.OpenFileDialog
    Friend WithEvents pbCroppedImage As System.Windows.Forms.PictureBox
    Friend WithEvents lblHint As System.Windows.Forms.Label
    Friend WithEvents cbLinkID As System.Windows.Forms.CheckBox
    Friend WithEvents epValidator As System.Windows.Forms.ErrorProvider
    Friend WithEvents tbSSNNmbr As System.Windows.Forms.TextBox
    Friend WithEvents lblImageBlockedWarning As System.Windows.Forms.Label
    Friend WithEvents ssCopyright As System.Windows.Forms.StatusStrip
    Friend WithEvents tsCopyright As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblDateScanned As System.Windows.Forms.Label
    Friend WithEvents tsVersion As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tbMemberNo As System.Windows.Forms.TextBox
    Friend WithEvents lblMemberNo As System.Windows.Forms.Label
    Friend WithEvents tmrTimer As System.Windows.Forms.Timer
End Class
