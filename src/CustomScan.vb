''' <summary>
''' Dialog where the user picks color or grayscale and a zone rectangle. The caller sets
''' ZoneRectangle and IsColor before showing it, Load builds an ImageCrop on the background image
''' seeded with that rectangle, and both OK and Cancel copy the cropper's zone back into rectZone
''' before closing.
''' </summary>
Friend Class CustomScan

    Public Property ZoneRectangle() As Rectangle
        Get
            Try

                Return rectZone
            Catch ex As Exception

                ProcessError("CustomScan::ZoneRectangle1", ex)

            End Try
        End Get

        Set(ByVal value As Rectangle)
            Try
                rectZone = value
            Catch ex As Exception

                ProcessError("CustomScan::ZoneRectangle2", ex)

            End Try
        End Set
    End Property

    Private rectZone As Rectangle

    Private bColor As Boolean
    Public Property IsColor() As Boolean
        Get
            Return bColor
        End Get
        Set(ByVal value As Boolean)
            Try
                bColor = value
                ' Setting rbColor.Checked fires rbColor_CheckedChanged, which writes the same
                ' value back into bColor, so field and buttons agree.
                rbColor.Checked = bColor

                rbGrayScale.Checked = Not bColor
            Catch ex As Exception

                ProcessError("CustomScan::IsColor", ex)

            End Try
        End Set
    End Property

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click

        Try

            ' Read before closing so ZoneRectangle holds the user's last edit once ShowDialog
            ' returns.
            rectZone = zoner.ZoneRectangle
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        Catch ex As Exception

            ProcessError("CustomScan::OK_Button_Click", ex)

        End Try

    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click

        Try

            ' Cancel also copies the edited zone back, so after Cancel ZoneRectangle no longer
            ' holds the caller's original rectangle.
            rectZone = zoner.ZoneRectangle
            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Me.Close()
        Catch ex As Exception

            ProcessError("CustomScan::Cancel_Button_Click", ex)

        End Try


    End Sub

    Public zoner As ImageCrop
    Private Sub CustomScan_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' bColor stays False unless IsColor was set before the form loaded.
            rbColor.Checked = bColor
            rbGrayScale.Checked = Not bColor

            zoner = New ImageCrop(My.Resources.Resources.background)
            zoner.Dock = DockStyle.Fill
            pnlContainer.Controls.Add(zoner)
            ' If ZoneRectangle was never set, rectZone is the default empty Rectangle.
            zoner.CreateZone(rectZone, False)
        Catch ex As Exception

            ProcessError("CustomScan::CustomScan_Load", ex)

        End Try

    End Sub


    Private Sub rbColor_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbColor.CheckedChanged
        Try

            ' bColor follows only rbColor's Checked state.
            bColor = rbColor.Checked
        Catch ex As Exception

            ProcessError("CustomScan::rbColor_CheckedChanged", ex)

        End Try
    End Sub

End Class
