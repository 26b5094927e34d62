' A small always-on-top dialog that shows a localized title and body text from the
' GarveDex.Strings resources. The constructor gets the DPI factor first and uses it for the form's
' offset from the screen origin, the form's size and the labels' padding.
Imports System.Drawing
Imports System.Resources
Imports System.Windows.Forms

Public Class FrmIsolate3D
    Inherits Form

    Private lblTitle As Label
    Private lblTip As Label

    Public Sub New()
        Me.AutoScaleMode = AutoScaleMode.Dpi

        Dim scale As Single = 1.0F
        Try
            ' If the DPI query throws, scale stays at 1.0 and the layout falls back to unscaled
            ' pixel values.
            scale = DpiUtil.GetDpiScale(Me)
        Catch ex As Exception
        End Try

        Dim rm As New ResourceManager("GarveDex.Strings", Globals.Assembly)

        Me.Text = rm.GetString("FrmIsolate3D_Title")
        Me.TopMost = True
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.Manual
        Me.Location = New Point(CInt(200 * scale), CInt(200 * scale))
        Me.BackColor = Color.White
        Me.Font = New Font("Segoe UI", 11, FontStyle.Regular)
        Me.Width = CInt(480 * scale)
        Me.Height = CInt(180 * scale)

        lblTitle = New Label With {
            .Text = rm.GetString("FrmIsolate3D_TipTitle"),
            .Font = New Font("Segoe UI Semibold", 16, FontStyle.Bold),
            .ForeColor = Color.FromArgb(40, 102, 180),
            .AutoSize = False,
            .Height = CInt(38 * scale),
            .Dock = DockStyle.Top,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(CInt(18 * scale), CInt(10 * scale), 0, 0)
        }
        lblTip = New Label With {
            .Text = rm.GetString("FrmIsolate3D_TipBody"),
            .Font = New Font("Segoe UI", 13, FontStyle.Regular),
            .ForeColor = Color.FromArgb(40, 102, 180),
            .Dock = DockStyle.Fill,
            .AutoSize = False,
            .TextAlign = ContentAlignment.TopLeft,
            .Padding = New Padding(CInt(18 * scale), 0, CInt(12 * scale), CInt(14 * scale))
        }
        ' Docking is laid out in reverse order of addition. Adding lblTip (Fill) before lblTitle
        ' (Top) lets the title claim the top strip, and the body fills the rest.
        Me.Controls.Add(lblTip)
        Me.Controls.Add(lblTitle)
    End Sub
End Class
