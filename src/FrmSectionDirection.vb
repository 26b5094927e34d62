' Shows a small DPI-scaled dialog with four direction buttons laid out in a cross, and reports the
' one clicked through Result. Each button sets Result and then DialogResult to OK, which closes
' the form when it was opened with ShowDialog. If the form closes any other way, Result keeps its
' default 未選擇, so callers need to check DialogResult or that default before using it.
Imports System.Windows.Forms
Imports System.Drawing

Public Class FrmSectionDirection

    ''' <summary>
    ''' The default 未選擇 marks that no direction was chosen; only the four click handlers change it.
    ''' </summary>
    Public Property Result As SectionDirection = SectionDirection.未選擇

    Public Sub New()
        ' The type only locates the assembly that holds the GarveDex.Strings resources. A missing
        ' key returns Nothing and leaves that text empty.
        Dim resman As New Resources.ResourceManager("GarveDex.Strings", GetType(FrmElementColor).Assembly)
        ' 加入DPI計算
        Me.AutoScaleMode = AutoScaleMode.Dpi
        ' ----------- DPI 計算 ----------
        Dim dpi As Single = DpiUtil.GetDpiScale(Me)

        Me.Text = resman.GetString("FrmSectionDirection_Title")

        Me.Width = CInt(380 * dpi)
        Me.Height = CInt(210 * dpi)
        Me.Font = New Drawing.Font("Segoe UI", 11)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.BackColor = Color.White
        Me.TopMost = True

        lblTitle = New Label With {
            .Text = resman.GetString("FrmSectionDirection_Label"),
            .Font = New Drawing.Font("Segoe UI Semibold", 13, FontStyle.Bold),
            .ForeColor = Color.FromArgb(40, 102, 180),
            .AutoSize = False,
            .Dock = DockStyle.Top,
            .Height = CInt(38 * dpi),
            .TextAlign = ContentAlignment.MiddleCenter
        }

        ' Fills whatever space the top-docked title leaves; its padding is scaled by the same
        ' factor as the form.
        Dim btnTable As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .RowCount = 3,
            .ColumnCount = 3,
            .BackColor = Color.White,
            .Padding = DpiUtil.ScalePadding(New Padding(20, 6, 20, 20), dpi)
        }
        ' Three rows and three columns at 33/34/33 percent share the space evenly, with the middle
        ' slightly larger; the centre cell stays empty.
        btnTable.RowStyles.Add(New RowStyle(SizeType.Percent, 33))
        btnTable.RowStyles.Add(New RowStyle(SizeType.Percent, 34))
        btnTable.RowStyles.Add(New RowStyle(SizeType.Percent, 33))
        btnTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33))
        btnTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 34))
        btnTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33))

        btnUp = New Button With {
            .Text = resman.GetString("FrmSectionDirection_Up"),
            .Font = New Drawing.Font("Segoe UI", 12, FontStyle.Bold),
            .Dock = DockStyle.Fill,
            .Height = CInt(48 * dpi),
            .BackColor = Color.FromArgb(230, 243, 255),
            .FlatStyle = FlatStyle.Flat
        }
        btnUp.FlatAppearance.BorderSize = 0

        btnDown = New Button With {
            .Text = resman.GetString("FrmSectionDirection_Down"),
            .Font = New Drawing.Font("Segoe UI", 12, FontStyle.Bold),
            .Dock = DockStyle.Fill,
            .Height = CInt(48 * dpi),
            .BackColor = Color.FromArgb(230, 243, 255),
            .FlatStyle = FlatStyle.Flat
        }
        btnDown.FlatAppearance.BorderSize = 0

        btnLeft = New Button With {
            .Text = resman.GetString("FrmSectionDirection_Left"),
            .Font = New Drawing.Font("Segoe UI", 12, FontStyle.Bold),
            .Dock = DockStyle.Fill,
            .BackColor = Color.FromArgb(230, 243, 255),
            .FlatStyle = FlatStyle.Flat
        }
        btnLeft.FlatAppearance.BorderSize = 0

        btnRight = New Button With {
            .Text = resman.GetString("FrmSectionDirection_Right"),
            .Font = New Drawing.Font("Segoe UI", 12, FontStyle.Bold),
            .Dock = DockStyle.Fill,
            .BackColor = Color.FromArgb(230, 243, 255),
            .FlatStyle = FlatStyle.Flat
        }
        btnRight.FlatAppearance.BorderSize = 0

        ' Add takes column then row, so Up sits top-centre, Left and Right sit at the ends of the
        ' middle row, and Down sits bottom-centre.
        btnTable.Controls.Add(btnUp, 1, 0)
        btnTable.Controls.Add(btnLeft, 0, 1)
        btnTable.Controls.Add(btnRight, 2, 1)
        btnTable.Controls.Add(btnDown, 1, 2)

        ' Docking is laid out from the last-added control backwards. lblTitle, added second,
        ' claims the top strip first and the Fill table gets the rest. Swapping these two lines
        ' would let the table fill the whole client area under the title.
        Me.Controls.Add(btnTable)
        Me.Controls.Add(lblTitle)

        ' Setting DialogResult on a form shown with ShowDialog closes it, after which the caller
        ' can read Result.
        AddHandler btnUp.Click, Sub()
                                    Result = SectionDirection.上
                                    Me.DialogResult = DialogResult.OK
                                End Sub
        AddHandler btnDown.Click, Sub()
                                      Result = SectionDirection.下
                                      Me.DialogResult = DialogResult.OK
                                  End Sub
        AddHandler btnLeft.Click, Sub()
                                      Result = SectionDirection.左
                                      Me.DialogResult = DialogResult.OK
                                  End Sub
        AddHandler btnRight.Click, Sub()
                                       Result = SectionDirection.右
                                       Me.DialogResult = DialogResult.OK
                                   End Sub
    End Sub
End Class
