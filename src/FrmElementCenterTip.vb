Imports System.Drawing
Imports System.Windows.Forms

Public Class FrmElementCenterTip

    ''' <summary>
    ''' Builds the whole form in code. Sizes, positions and paddings are given at 96-DPI values and
    ''' multiplied by the scale factor, so at a factor of 1.5 the 520×190 window becomes 780×285 and
    ''' opens at (330, 330).
    ''' </summary>
    Public Sub New()

        ' DPI scaling
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Dim dpiScale As Single = 1.0F
        ' If the scale lookup throws, the factor stays 1.0 and the form is laid out at its
        ' unscaled sizes.
        Try
            dpiScale = DpiUtil.GetDpiScale(Me)
        Catch ex As Exception
        End Try

        ' Form 外觀
        Me.Text = "Element Center"
        Me.TopMost = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        ' A Manual start position is needed for the Location set below to be honoured instead of a
        ' system-chosen position.
        Me.StartPosition = FormStartPosition.Manual
        Me.Location = New Point(CInt(220 * dpiScale), CInt(220 * dpiScale))
        Me.BackColor = Color.White
        ' Font sizes here and on the labels are in points and are not multiplied by dpiScale.
        Me.Font = New System.Drawing.Font("Segoe UI", 11, System.Drawing.FontStyle.Regular)
        Me.Width = CInt(520 * dpiScale)
        Me.Height = CInt(190 * dpiScale)

        '標題
        lblTitle = New System.Windows.Forms.Label()
        lblTitle.Text = "[Tip]"
        lblTitle.Font = New System.Drawing.Font("Segoe UI Semibold", 16, System.Drawing.FontStyle.Bold)
        lblTitle.ForeColor = Color.FromArgb(40, 102, 180)
        lblTitle.AutoSize = False
        lblTitle.Height = CInt(40 * dpiScale)
        lblTitle.Dock = DockStyle.Top
        lblTitle.TextAlign = ContentAlignment.MiddleLeft
        lblTitle.Padding = New Padding(CInt(18 * dpiScale), CInt(10 * dpiScale), 0, 0)

        '說明
        lblTip = New System.Windows.Forms.Label()
        lblTip.Text = "When multiple views are open, select a single element and run this command. All opened views will automatically center on the selected element. This allows for fast and easy cross-view comparison or inspection."
        lblTip.Font = New System.Drawing.Font("Segoe UI", 13, System.Drawing.FontStyle.Regular)
        lblTip.ForeColor = Color.FromArgb(40, 102, 180)
        lblTip.Dock = DockStyle.Fill
        lblTip.AutoSize = False
        lblTip.TextAlign = ContentAlignment.TopLeft
        lblTip.Padding = New Padding(CInt(18 * dpiScale), 0, CInt(12 * dpiScale), CInt(14 * dpiScale))

        ' 動態加控件
        Me.Controls.Add(lblTip)
        Me.Controls.Add(lblTitle)

    End Sub


End Class
