<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CustomScan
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CustomScan))
        Me.rbGrayScale = New System.Windows.Forms.RadioButton()
        Me.gbImage = New System.Windows.Forms.GroupBox()
        Me.pbLeft = New System.Windows.Forms.PictureBox()
        Me.pbTop = New System.Windows.Forms.PictureBox()
        Me.pnlIn = New System.Windows.Forms.Panel()
        Me.lblIn = New System.Windows.Forms.Label()
        Me.pnlContainer = New System.Windows.Forms.Panel()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.rbColor = New System.Windows.Forms.RadioButton()
        Me.gbImage.SuspendLayout()
        CType(Me.pbLeft, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbTop, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlIn.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'rbGrayScale
        '
        Me.rbGrayScale.AutoSize = True
        Me.rbGrayScale.Location = New System.Drawing.Point(189, 12)
        Me.rbGrayScale.Name = "rbGrayScale"
        Me.rbGrayScale.Size = New System.Drawing.Size(72, 17)
        Me.rbGrayScale.TabIndex = 2
        Me.rbGrayScale.Text = "Grayscale"
        Me.rbGrayScale.UseVisualStyleBackColor = True
        '
        'gbImage
        '
        Me.gbImage.BackColor = System.Drawing.Color.FromArgb(CType(CType(161, Byte), Integer), CType(CType(217, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.gbImage.Controls.Add(Me.pbLeft)
        Me.gbImage.Controls.Add(Me.pbTop)
        Me.gbImage.Controls.Add(Me.pnlIn)
        Me.gbImage.Controls.Add(Me.pnlContainer)
        Me.gbImage.Location = New System.Drawing.Point(12, 35)
        Me.gbImage.Name = "gbImage"
        Me.gbImage.Size = New System.Drawing.Size(328, 505)
        Me.gbImage.TabIndex = 1
        Me.gbImage.TabStop = False
        '
        'pbLeft
        '
        Me.pbLeft.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pbLeft.Image = CType(resources.GetObject("pbLeft.Image"), System.Drawing.Image)
        Me.pbLeft.Location = New System.Drawing.Point(16, 43)
        Me.pbLeft.Name = "pbLeft"
        Me.pbLeft.Size = New System.Drawing.Size(25, 446)
        Me.pbLeft.TabIndex = 3
        Me.pbLeft.TabStop = False
        '
        'pbTop
        '
        Me.pbTop.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pbTop.Image = My.Resources.Resources.top
        Me.pbTop.Location = New System.Drawing.Point(40, 19)
        Me.pbTop.Name = "pbTop"
        Me.pbTop.Size = New System.Drawing.Size(271, 25)
        Me.pbTop.TabIndex = 2
        Me.pbTop.TabStop = False
        '
        'pnlIn
        '
        Me.pnlIn.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pnlIn.Controls.Add(Me.lblIn)
        Me.pnlIn.Location = New System.Drawing.Point(16, 19)
        Me.pnlIn.Name = "pnlIn"
        Me.pnlIn.Size = New System.Drawing.Size(25, 25)
        Me.pnlIn.TabIndex = 1
        '
        'lblIn
        '
        Me.lblIn.AutoSize = True
        Me.lblIn.Location = New System.Drawing.Point(1, 4)
        Me.lblIn.Name = "lblIn"
        Me.lblIn.Size = New System.Drawing.Size(16, 13)
        Me.lblIn.TabIndex = 0
        Me.lblIn.Text = "In"
        '
        'pnlContainer
        '
        Me.pnlContainer.BackgroundImage = My.Resources.Resources.background
        Me.pnlContainer.Location = New System.Drawing.Point(41, 43)
        Me.pnlContainer.Name = "pnlContainer"
        Me.pnlContainer.Size = New System.Drawing.Size(270, 446)
        Me.pnlContainer.TabIndex = 0
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(49, 551)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(255, 29)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.OK_Button.Location = New System.Drawing.Point(3, 3)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(121, 23)
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.Text = "Scan"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Cancel_Button.Location = New System.Drawing.Point(130, 3)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(122, 23)
        Me.Cancel_Button.TabIndex = 1
        Me.Cancel_Button.Text = "Cancel"
        '
        'rbColor
        '
        Me.rbColor.AutoSize = True
        Me.rbColor.Checked = True
        Me.rbColor.Location = New System.Drawing.Point(92, 12)
        Me.rbColor.Name = "rbColor"
        Me.rbColor.Size = New System.Drawing.Size(49, 17)
        Me.rbColor.TabIndex = 1
        Me.rbColor.TabStop = True
        Me.rbColor.Text = "Color"
        Me.rbColor.UseVisualStyleBackColor = True
        '
        'CustomScan
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(161, Byte), Integer), CType(CType(217, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(352, 586)
        Me.Controls.Add(Me.rbColor)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Controls.Add(Me.gbImage)
        Me.Controls.Add(Me.rbGrayScale)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "CustomScan"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Scan ID Custom"
        Me.gbImage.ResumeLayout(False)
        CType(Me.pbLeft, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbTop, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlIn.ResumeLayout(False)
        Me.pnlIn.PerformLayout()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents rbGrayScale As System.Windows.Forms.RadioButton
    Friend WithEvents gbImage As System.Windows.Forms.GroupBox
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents rbColor As System.Windows.Forms.RadioButton
    Friend WithEvents pnlContainer As System.Windows.Forms.Panel
    Friend WithEvents pbLeft As System.Windows.Forms.PictureBox
    Friend WithEvents pbTop As System.Windows.Forms.PictureBox
    Friend WithEvents pnlIn As System.Windows.Forms.Panel
    Friend WithEvents lblIn As System.Windows.Forms.Label

End Class
