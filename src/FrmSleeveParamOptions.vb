' Builds a fixed-size options dialog for a sleeve tool: a keyword, two parameter names and three
' include flags, each with a default already filled in. OK runs OnOK, which sets DialogResult to
' OK only when all three text fields hold something other than whitespace; Cancel sets
' DialogResult to Cancel. The caller reads the read-only properties afterwards. They read the
' controls live, so they give trimmed text and current check states whenever asked.
Imports System.Drawing
Imports System.Windows.Forms

Public Class FrmSleeveParamOptions

    ''' <summary>
    ''' Trimmed on each read, so " 套管 " comes back as 套管. After an OK result it is never empty,
    ''' because OnOK rejects blank or whitespace-only text.
    ''' </summary>
    Public ReadOnly Property SleeveKeyword As String
        Get
            Return txtSleeveKeyword.Text.Trim()
        End Get
    End Property

    Public ReadOnly Property ParamThicknessName As String
        Get
            Return txtParamThickness.Text.Trim()
        End Get
    End Property

    Public ReadOnly Property ParamOffsetName As String
        Get
            Return txtParamOffset.Text.Trim()
        End Get
    End Property

    ''' <summary>
    ''' All three flags start checked. OnOK does not look at them, so any combination, none checked
    ''' included, can come back with OK.
    ''' </summary>
    Public ReadOnly Property IncludeFamilyInstance As Boolean
        Get
            Return chkFamily.Checked
        End Get
    End Property

    Public ReadOnly Property IncludePipes As Boolean
        Get
            Return chkPipes.Checked
        End Get
    End Property

    Public ReadOnly Property IncludeDucts As Boolean
        Get
            Return chkDucts.Checked
        End Get
    End Property

    Public Sub New()
        Me.Text = "套管參數設定"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Font = New Font("Segoe UI", 10, FontStyle.Regular, GraphicsUnit.Point)
        Me.BackColor = Color.FromArgb(248, 249, 250)
        ' ClientSize sets the inner area, so the 440-wide divider at x 20 leaves a 20-pixel margin
        ' on each side.
        Me.ClientSize = New Size(480, 300)

        Dim primaryColor = Color.FromArgb(0, 123, 255)
        Dim primaryHover = Color.FromArgb(0, 105, 217)
        Dim accentColor = Color.FromArgb(90, 98, 104)
        Dim lineColor = Color.FromArgb(210, 214, 220)

        lblTitle = New Label With {
            .Text = "套管參數設定",
            .Font = New Font("Segoe UI Semibold", 12),
            .ForeColor = Color.FromArgb(33, 37, 41),
            .AutoSize = True,
            .Location = New Point(20, 16)
        }

        ' A one-pixel-high panel serves as the divider line under the title.
        line = New Panel With {
            .BackColor = lineColor,
            .Location = New Point(20, 46),
            .Size = New Size(440, 1)
        }

        lblSleeve = New Label With {
            .Text = "套管關鍵字",
            .AutoSize = True,
            .ForeColor = accentColor,
            .Location = New Point(20, 60)
        }
        txtSleeveKeyword = New TextBox With {
            .Location = New Point(20, 82),
            .Size = New Size(220, 28),
            .BorderStyle = BorderStyle.FixedSingle,
            .Text = "套管"
        }

        lblThick = New Label With {
            .Text = "厚度參數名稱",
            .AutoSize = True,
            .ForeColor = accentColor,
            .Location = New Point(20, 120)
        }
        txtParamThickness = New TextBox With {
            .Location = New Point(20, 142),
            .Size = New Size(220, 28),
            .BorderStyle = BorderStyle.FixedSingle,
            .Text = "樓板厚度"
        }

        lblOffset = New Label With {
            .Text = "偏移參數名稱",
            .AutoSize = True,
            .ForeColor = accentColor,
            .Location = New Point(20, 180)
        }
        txtParamOffset = New TextBox With {
            .Location = New Point(20, 202),
            .Size = New Size(220, 28),
            .BorderStyle = BorderStyle.FixedSingle,
            .Text = "樓板偏移"
        }

        chkFamily = New CheckBox With {.Text = "包含族元件", .Checked = True, .AutoSize = True, .Location = New Point(270, 84)}
        chkPipes = New CheckBox With {.Text = "包含管路", .Checked = True, .AutoSize = True, .Location = New Point(270, 144)}
        chkDucts = New CheckBox With {.Text = "包含風管", .Checked = True, .AutoSize = True, .Location = New Point(270, 204)}

        btnOK = New Button With {
            .Text = "確定",
            .Location = New Point(270, 248),
            .Size = New Size(90, 32),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = primaryColor,
            .ForeColor = Color.White
        }
        btnOK.FlatAppearance.BorderSize = 0

        btnCancel = New Button With {
            .Text = "取消",
            .Location = New Point(370, 248),
            .Size = New Size(90, 32),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.White,
            .ForeColor = Color.FromArgb(33, 37, 41)
        }
        btnCancel.FlatAppearance.BorderColor = lineColor
        btnCancel.FlatAppearance.BorderSize = 1

        Me.Controls.AddRange(New Control() {
        lblTitle, line,
        lblSleeve, txtSleeveKeyword,
        lblThick, txtParamThickness,
        lblOffset, txtParamOffset,
        chkFamily, chkPipes, chkDucts,
        btnOK, btnCancel
    })

        AddHandler btnOK.Click, AddressOf OnOK
        ' Setting DialogResult closes a form shown with ShowDialog, so Cancel skips the checks in
        ' OnOK.
        AddHandler btnCancel.Click, Sub() DialogResult = DialogResult.Cancel

        ' Only the OK button gets hover colours; leaving it restores primaryColor.
        AddHandler btnOK.MouseEnter, Sub() btnOK.BackColor = primaryHover
        AddHandler btnOK.MouseLeave, Sub() btnOK.BackColor = primaryColor
    End Sub

    ''' <summary>
    ''' Checks run in field order and stop at the first blank one, showing its message and leaving
    ''' the dialog open with DialogResult unchanged.
    ''' </summary>
    Private Sub OnOK(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(txtSleeveKeyword.Text) Then
            MessageBox.Show("請輸入套管關鍵字", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If String.IsNullOrWhiteSpace(txtParamThickness.Text) Then
            MessageBox.Show("請輸入厚度參數名稱", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If String.IsNullOrWhiteSpace(txtParamOffset.Text) Then
            MessageBox.Show("請輸入偏移參數名稱", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Reached only when all three text fields passed, so the caller can use the trimmed values
        ' directly.
        Me.DialogResult = DialogResult.OK
    End Sub
End Class
