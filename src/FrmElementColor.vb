' A fixed-size, always-on-top Windows Forms dialog, built entirely in code, lets the user pick a
' color and an opacity percentage and then ask Revit to apply or reset element colors. The
' constructor lays out DPI-scaled controls, wires the events, creates a ColorExternalEventHandler
' with its ExternalEvent, and restores the last color, opacity and custom colors from My.Settings.
' The picker and slider push their values to the handler and save them at once. Apply and Reset
' copy the mode flags into the handler's properties and call Raise, so Revit runs the model change
' later through the handler rather than inside the click.
Imports Autodesk.Revit.UI
Imports System.Drawing
Imports System.Resources

Public Class FrmElementColor

    ' Approved color palette
    Private Shared ReadOnly PrimaryColor As Color = Color.FromArgb(0, 123, 255)       ' #007BFF
    Private Shared ReadOnly PrimaryHoverColor As Color = Color.FromArgb(0, 105, 217)     ' #0069D9
    Private Shared ReadOnly NeutralBackColor As Color = Color.FromArgb(248, 249, 250)    ' #F8F9FA
    Private Shared ReadOnly NeutralGray As Color = Color.FromArgb(108, 117, 125)       ' #6C757D
    Private Shared ReadOnly ControlBorderColor As Color = Color.FromArgb(200, 200, 200)

    ''' <summary>
    ''' Created from handler in the constructor; raising it is the only way this form triggers work
    ''' in Revit.
    ''' </summary>
    Private extEvent As ExternalEvent
    Private handler As ColorExternalEventHandler
    ''' <summary>
    ''' Opaque default used only when no LastColor has been saved.
    ''' </summary>
    Private userColor As Color = Color.FromArgb(255, 0, 153, 255)
    ''' <summary>
    ''' Starts at 0 to match the slider's initial value; it only changes through
    ''' TrbAlpha_ValueChanged.
    ''' </summary>
    Private userAlpha As Integer = 0
    ''' <summary>
    ''' Nothing lets ColorDialog keep its own default custom colors; otherwise it holds the array
    ''' returned by the last accepted dialog.
    ''' </summary>
    Private customColors As Integer() = Nothing

    Public Sub New(app As UIApplication)

        ' Every label text is looked up by key here; a missing key yields Nothing, which is why
        ' the all-views checkbox supplies its own fallback text.
        Dim resourceManager As ResourceManager = New ResourceManager("GarveDex.Strings", Globals.Assembly)

        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi

        ' Every pixel size and position below is multiplied by this factor, so if it returns 1.5
        ' the 380 by 490 form becomes 570 by 735.
        Dim scaleFactor = DpiUtil.GetDpiScale(Me)

        ' --- Form Properties ---
        Me.Font = New Font("Segoe UI", 12, FontStyle.Regular)
        Me.Text = resourceManager.GetString("FrmElementColor_Title")
        Me.Width = 380 * scaleFactor
        Me.Height = 490 * scaleFactor
        Me.BackColor = NeutralBackColor
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.TopMost = True
        Me.DoubleBuffered = True
        ' Manual start position is required, otherwise the Location set next would be ignored.
        Me.StartPosition = FormStartPosition.Manual
        Me.Location = New Point(200 * scaleFactor, 200 * scaleFactor)

        ' Initialize controls first before accessing them
        ' --- GroupBox Display Setting ---
        grpSetting = New GroupBox() With {
            .Text = resourceManager.GetString("FrmElementColor_Setting"),
            .Left = 20 * scaleFactor,
            .Top = 20 * scaleFactor,
            .Width = 320 * scaleFactor,
            .Height = 140 * scaleFactor,
            .Font = New Font("Segoe UI Semibold", 11, FontStyle.Bold),
            .ForeColor = NeutralGray,
            .Padding = DpiUtil.ScalePadding(New Padding(15, 20, 15, 15), scaleFactor),
            .BackColor = Color.White
        }

        ' --- Panel Warna ---
        pnlColorPicker = New Panel() With {
            .BackColor = userColor,
            .Width = 50 * scaleFactor,
            .Height = 50 * scaleFactor,
            .Left = 20 * scaleFactor,
            .Top = 35 * scaleFactor,
            .BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle,
            .Cursor = Cursors.Hand
        }

        ' --- Button color picker ---
        btnColorPicker = New Button() With {
            .Text = resourceManager.GetString("FrmElementColor_ColorPicker"),
            .Left = 85 * scaleFactor,
            .Top = 35 * scaleFactor,
            .Width = 110 * scaleFactor,
            .Height = 35 * scaleFactor,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 13, FontStyle.Bold),
            .BackColor = Color.White,
            .ForeColor = NeutralGray,
            .Cursor = Cursors.Hand
        }
        btnColorPicker.FlatAppearance.BorderColor = ControlBorderColor
        btnColorPicker.FlatAppearance.BorderSize = 1

        ' --- Label Opacity ---
        lblOpacity = New Label() With {
            .Text = resourceManager.GetString("FrmElementColor_Opacity"),
            .Top = 85 * scaleFactor,
            .Left = 20 * scaleFactor,
            .Width = 60 * scaleFactor,
            .Height = 25 * scaleFactor,
            .TextAlign = System.Drawing.ContentAlignment.MiddleLeft,
            .Font = New Font("Segoe UI", 11),
            .ForeColor = NeutralGray,
            .AutoSize = True
        }

        ' --- Label Opacity Value ---
        lblOpacityValue = New Label() With {
            .Text = "0%",
            .Top = 85 * scaleFactor,
            .Left = 250 * scaleFactor,
            .Width = 50 * scaleFactor,
            .Height = 25 * scaleFactor,
            .TextAlign = System.Drawing.ContentAlignment.MiddleRight,
            .Font = New Font("Segoe UI", 11, FontStyle.Bold),
            .ForeColor = PrimaryColor,
            .AutoSize = True
        }

        ' --- TrackBar Opacity ---
        trbAlpha = New TrackBar() With {
            .Minimum = 0,
            .Maximum = 100,
            .Value = 0,
            .TickFrequency = 20,
            .Width = 160 * scaleFactor,
            .Left = 85 * scaleFactor,
            .Top = 82 * scaleFactor,
            .Height = 30 * scaleFactor
        }

        ' These children are positioned relative to grpSetting, so their Left and Top values are
        ' offsets inside the group box.
        grpSetting.Controls.Add(pnlColorPicker)
        grpSetting.Controls.Add(btnColorPicker)
        grpSetting.Controls.Add(lblOpacity)
        grpSetting.Controls.Add(lblOpacityValue)
        grpSetting.Controls.Add(trbAlpha)

        ' --- GroupBox Mode ---
        grpMode = New GroupBox() With {
            .Text = resourceManager.GetString("FrmElementColor_Mode"),
            .Left = 20 * scaleFactor,
            .Top = 180 * scaleFactor,
            .Width = 320 * scaleFactor,
            .Height = 110 * scaleFactor,
            .Font = New Font("Segoe UI Semibold", 11, FontStyle.Bold),
            .ForeColor = NeutralGray,
            .Padding = DpiUtil.ScalePadding(New Padding(15, 20, 15, 15), scaleFactor),
            .BackColor = Color.White
        }

        ' --- RadioButton by Element ---
        radByElement = New RadioButton() With {
            .Text = resourceManager.GetString("FrmElementColor_ByElement"),
            .Checked = True,
            .Left = 20 * scaleFactor,
            .Top = 35 * scaleFactor,
            .Width = 140 * scaleFactor,
            .Height = 25 * scaleFactor,
            .Font = New Font("Segoe UI", 11),
            .ForeColor = NeutralGray
        }

        ' --- RadioButton by Category ---
        radByCategory = New RadioButton() With {
            .Text = resourceManager.GetString("FrmElementColor_ByCategory"),
            .Checked = False,
            .Left = 160 * scaleFactor,
            .Top = 35 * scaleFactor,
            .Width = 140 * scaleFactor,
            .Height = 25 * scaleFactor,
            .Font = New Font("Segoe UI", 11),
            .ForeColor = NeutralGray
        }

        ' --- CheckBox for view option ---
        chkAllViews = New CheckBox() With {
            .Text = If(resourceManager.GetString("FrmElementColor_ApplyAllViews"), "Apply to all views"),
            .Left = 20 * scaleFactor,
            .Top = 70 * scaleFactor,
            .Width = 260 * scaleFactor,
            .Height = 24 * scaleFactor,
            .Font = New Font("Segoe UI", 11),
            .ForeColor = NeutralGray
        }

        ' Both radio buttons share grpMode as container, which keeps them mutually exclusive; only
        ' radByCategory is read later.
        grpMode.Controls.Add(radByElement)
        grpMode.Controls.Add(radByCategory)
        grpMode.Controls.Add(chkAllViews)

        ' --- Button Apply ---
        btnApply = New Button() With {
            .Text = resourceManager.GetString("FrmElementColor_Apply"),
            .Left = 20 * scaleFactor,
            .Top = 310 * scaleFactor,
            .Width = 320 * scaleFactor,
            .Height = 45 * scaleFactor,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI Semibold", 13, FontStyle.Bold),
            .BackColor = PrimaryColor,
            .ForeColor = Color.White,
            .Cursor = Cursors.Hand
        }
        btnApply.FlatAppearance.BorderSize = 0

        ' --- Button Reset ---
        btnReset = New Button() With {
            .Text = resourceManager.GetString("FrmElementColor_Reset"),
            .Left = 20 * scaleFactor,
            .Top = 370 * scaleFactor,
            .Width = 320 * scaleFactor,
            .Height = 40 * scaleFactor,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 11),
            .BackColor = Color.White,
            .ForeColor = NeutralGray,
            .Cursor = Cursors.Hand
        }
        btnReset.FlatAppearance.BorderColor = ControlBorderColor
        btnReset.FlatAppearance.BorderSize = 1

        ' --- Add Controls ke Form ---
        Me.Controls.Add(grpSetting)
        Me.Controls.Add(grpMode)
        Me.Controls.Add(btnApply)
        Me.Controls.Add(btnReset)

        ' --- Event Handlers ---
        AddHandler btnColorPicker.Click, AddressOf BtnColorPicker_Click
        ' Clicking the color swatch opens the same dialog as the button.
        AddHandler pnlColorPicker.Click, AddressOf BtnColorPicker_Click
        ' ValueChanged also fires when the constructor restores the saved opacity, which is how
        ' userAlpha and the label pick up that value.
        AddHandler trbAlpha.ValueChanged, AddressOf TrbAlpha_ValueChanged
        AddHandler btnApply.Click, AddressOf BtnApply_Click
        AddHandler btnReset.Click, AddressOf BtnReset_Click

        ' --- Hover Effects ---
        AddHandler btnApply.MouseEnter, Sub() btnApply.BackColor = PrimaryHoverColor
        AddHandler btnApply.MouseLeave, Sub() btnApply.BackColor = PrimaryColor
        AddHandler btnReset.MouseEnter, Sub()
                                            btnReset.BackColor = NeutralBackColor
                                            btnReset.ForeColor = PrimaryColor
                                        End Sub
        AddHandler btnReset.MouseLeave, Sub()
                                            btnReset.BackColor = Color.White
                                            btnReset.ForeColor = NeutralGray
                                        End Sub

        ' The handler must exist before the slider value is restored below, because
        ' TrbAlpha_ValueChanged writes to it.
        handler = New ColorExternalEventHandler(app)
        extEvent = ExternalEvent.Create(handler)

        ' Load last used from settings
        Try
            ' Reading the setting is guarded so that a failure falls back to Nothing and the
            ' dialog's defaults.
            If My.Settings.CustomColors IsNot Nothing Then
                customColors = My.Settings.CustomColors
            End If
        Catch
            customColors = Nothing
        End Try

        ' Color.Empty marks a setting that was never saved, so the default color is kept in that
        ' case.
        If My.Settings.LastColor <> Color.Empty Then
            userColor = My.Settings.LastColor
        End If
        ' The panel was created with the default color, so it is refreshed after the saved color
        ' may have replaced it.
        pnlColorPicker.BackColor = userColor

        ' Load last transparency value
        If My.Settings.LastAlpha >= trbAlpha.Minimum AndAlso My.Settings.LastAlpha <= trbAlpha.Maximum Then
            ' TrackBar.Value throws if set outside Minimum to Maximum, so a saved value of 150,
            ' for example, is skipped and the slider stays at 0.
            trbAlpha.Value = My.Settings.LastAlpha
        End If
    End Sub

    ''' <summary>
    ''' Opens the color dialog seeded with the swatch's current color; only OK changes anything, and
    ''' a cancel leaves the color, the handler and the settings untouched.
    ''' </summary>
    Private Sub BtnColorPicker_Click(sender As Object, e As EventArgs)
        Using cd As New ColorDialog()
            cd.Color = pnlColorPicker.BackColor
            cd.FullOpen = True
            ' The custom colors from the last accepted dialog, or from settings, are carried into
            ' each new dialog.
            If customColors IsNot Nothing Then cd.CustomColors = customColors
            If cd.ShowDialog() = DialogResult.OK Then
                ' The chosen color goes to userColor, the swatch and the handler together, then
                ' both color settings are persisted immediately.
                userColor = cd.Color
                pnlColorPicker.BackColor = cd.Color
                handler.SelectedColor = cd.Color
                customColors = cd.CustomColors
                ' Save current custom colors
                My.Settings.CustomColors = customColors
                ' Save selected color
                My.Settings.LastColor = userColor
                My.Settings.Save()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Runs on every slider change, including while dragging, and saves the settings each time.
    ''' </summary>
    Private Sub TrbAlpha_ValueChanged(sender As Object, e As EventArgs)
        userAlpha = trbAlpha.Value
        ' A slider value of 35 shows as "35%"; the number is passed to the handler unchanged as
        ' SelectedAlpha.
        lblOpacityValue.Text = $"{userAlpha}%"
        handler.SelectedAlpha = userAlpha
        ' Save transparency value
        My.Settings.LastAlpha = userAlpha
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Copies all current choices into the handler before raising, because the handler reads these
    ''' properties when Revit later runs it, not at the moment of the click.
    ''' </summary>
    Private Sub BtnApply_Click(sender As Object, e As EventArgs)
        handler.SelectedColor = userColor
        handler.SelectedAlpha = userAlpha
        ' Apply mode paired with radByCategory and chkAllViews decides whether the handler colors
        ' by element or by category, in one view or all.
        handler.ActionMode = ColorExternalEventHandler.ModeEnum.Apply
        handler.ModeByCategory = radByCategory.Checked
        handler.ApplyAllViews = chkAllViews.Checked
        ' Raise only queues the request and returns; the form stays open and can raise again.
        extEvent.Raise()
    End Sub

    ''' <summary>
    ''' Sets only the mode and scope flags; SelectedColor and SelectedAlpha keep whatever values the
    ''' handler already holds.
    ''' </summary>
    Private Sub BtnReset_Click(sender As Object, e As EventArgs)
        ' No need to modify userColor or userAlpha on reset!
        ' Just relay to handler to reset only the current view/selected elements
        handler.ActionMode = ColorExternalEventHandler.ModeEnum.Reset
        handler.ModeByCategory = radByCategory.Checked
        handler.ApplyAllViews = chkAllViews.Checked
        ' Uses the same ExternalEvent as Apply, so the handler tells the two requests apart only
        ' by ActionMode.
        extEvent.Raise()
    End Sub

End Class
