' An activation dialog that shows a read-only machine code, takes a registration code and reports
' the result in a message label. The constructor lays out controls at 96-DPI coordinates
' multiplied by the DPI factor. It then calls CheckExistingLicense, which either shows a saved
' code that still validates and locks the input, or shows the remaining trial days or the expiry.
' The activate button validates the entered code against the machine code through LicenseManager,
' saves it on success and locks the same controls. Two read-only properties expose the trimmed
' entries to the caller.
Imports System.Drawing
Imports System.Resources
Imports System.Windows.Forms
Imports System.Reflection

Public Class FrmLicenseForm
    Inherits Form

    Private txtMachineCode As TextBox
    Private txtRegCode As TextBox
    Private btnCheck As Button
    Private lblMessage As Label

    ''' <summary>登錄碼欄位（外部用）</summary>
    Public ReadOnly Property InputRegCode As String
        Get
            ' Reads the text box at the time of the call, so it returns whatever was typed or
            ' loaded at that moment, without leading or trailing spaces.
            Return txtRegCode.Text.Trim()
        End Get
    End Property

    ''' <summary>機器碼欄位（外部用）</summary>
    Public ReadOnly Property InputMachineCode As String
        Get
            Return txtMachineCode.Text.Trim()
        End Get
    End Property

    Public Sub New(machineCode As String)
        Me.AutoScaleMode = AutoScaleMode.Dpi

        ' No Try wraps this call, so a failure in the DPI query propagates out of the constructor.
        Dim scale As Single = DpiUtil.GetDpiScale(Me)

        ' RM 語系設定
        Dim rm As New ResourceManager(
            "GarveDex.Strings",
            Globals.Assembly
        )

        ' 語系字串
        Me.Text = rm.GetString("FrmLicenseForm_Title")  ' 啟用、試用到期提示
        Me.Width = CInt(420 * scale)
        Me.Height = CInt(340 * scale)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.BackColor = Color.FromArgb(245, 245, 248)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Font = New Font("Segoe UI", 11, FontStyle.Regular)

        ' These column metrics are reused below: labelX is the label width, valueX is the left
        ' edge of the value column, and textW is the width of the text boxes and button. At scale
        ' 1.25 they come to 100, 144 (143.75 rounded) and 325.
        Dim labelX As Integer = CInt(80 * scale)
        Dim valueX As Integer = CInt(115 * scale)
        Dim textW As Integer = CInt(260 * scale)

        ' 標題
        Dim lblTitle As New Label With {
            .Text = rm.GetString("FrmLicenseForm_Title"), ' 啟用
            .Font = New Font("Segoe UI Semibold", 17, FontStyle.Bold),
            .ForeColor = Color.FromArgb(60, 65, 95),
            .Left = CInt(25 * scale),
            .Top = CInt(25 * scale),
            .Width = CInt(340 * scale),
            .Height = CInt(36 * scale),
            .AutoSize = True
        }

        ' 機器碼 Label
        Dim labelMachine As New Label With {
            .Text = rm.GetString("FrmLicenseForm_MachineCode"), ' 機器碼
            .Left = CInt(25 * scale),
            .Top = CInt(80 * scale),
            .Width = labelX,
            .AutoSize = True
        }

        ' 機器碼欄位
        txtMachineCode = New TextBox With {
            .Left = valueX,
            .Top = CInt(76 * scale),
            .Width = textW,
            .Text = machineCode,
            .ReadOnly = True,
            .BackColor = Color.WhiteSmoke,
            .BorderStyle = BorderStyle.FixedSingle,
            .TabStop = False
        }

        ' 登錄碼 Label
        Dim labelReg As New Label With {
            .Text = rm.GetString("FrmLicenseForm_RegCode"), ' 登錄碼
            .Left = CInt(25 * scale),
            .Top = CInt(125 * scale),
            .Width = labelX,
            .AutoSize = True
        }
        txtRegCode = New TextBox With {
            .Left = valueX,
            .Top = CInt(121 * scale),
            .Width = textW,
            .BorderStyle = BorderStyle.FixedSingle,
            .BackColor = Color.White
        }

        ' 聯絡提示
        Dim lblContact As New Label With {
            .Text = rm.GetString("FrmLicenseForm_Contact"),
            .AutoSize = True,
            .Left = valueX,
            .Top = CInt(151 * scale),
            .ForeColor = Color.FromArgb(40, 102, 180),
            .Font = New Font("Segoe UI", 10, FontStyle.Italic)
        }

        ' trialInfo 標籤（試用期限）
        Dim trialInfo As New Label With {
            .AutoSize = True,
            .Left = valueX,
            .Top = lblContact.Top + CInt(22 * scale), ' 在聯絡提示下方
            .ForeColor = Color.DarkOrange,
            .Font = New Font("Segoe UI", 10, FontStyle.Bold),
            .Text = ""
        }

        ' 錯誤訊息
        lblMessage = New Label With {
            .Text = "",
            .Left = CInt(25 * scale),
            .Top = CInt(200 * scale),
            .ForeColor = Color.Crimson,
            .Width = CInt(350 * scale)
        }

        ' 啟用按鈕
        btnCheck = New Button With {
            .Text = rm.GetString("FrmLicenseForm_Activate"), ' 啟用 (&A)
            .Left = valueX,
            .Top = CInt(230 * scale),
            .Width = textW,
            .Height = CInt(36 * scale),
            .BackColor = Color.FromArgb(60, 130, 245),
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 12, FontStyle.Bold)
        }
        btnCheck.FlatAppearance.BorderSize = 0
        btnCheck.FlatAppearance.MouseDownBackColor = Color.FromArgb(30, 90, 200)
        Dim version = Assembly.GetExecutingAssembly().GetName().Version
        ' Placed from the client size as set so far, 140 scaled pixels from the right and 30 from
        ' the bottom. It is anchored bottom-right, so it follows that corner if the client area
        ' changes.
        Dim lblDll As New Label With {
            .Text = $"{rm.GetString("FrmLicenseForm_Version")}：{version.ToString()}",
            .AutoSize = True,
            .ForeColor = Color.Gray,
            .Left = CInt(Me.ClientSize.Width - 140 * scale),
            .Top = CInt(Me.ClientSize.Height - 30 * scale),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        }
        Me.Controls.Add(lblDll)
        Me.Controls.Add(lblTitle)
        Me.Controls.Add(labelMachine)
        Me.Controls.Add(txtMachineCode)
        Me.Controls.Add(labelReg)
        Me.Controls.Add(txtRegCode)
        Me.Controls.Add(lblContact)
        Me.Controls.Add(trialInfo)
        Me.Controls.Add(lblMessage)
        Me.Controls.Add(btnCheck)

        ' The handler is attached before CheckExistingLicense runs, and that method may disable
        ' the button when a valid saved license exists.
        AddHandler btnCheck.Click, AddressOf btnCheck_Click

        ' Runs last because it writes to lblMessage, txtRegCode and btnCheck, which must already
        ' exist.
        CheckExistingLicense(machineCode, trialInfo, rm)
    End Sub

    ''' <summary>檢查已啟用或顯示試用期限，鎖定輸入框</summary>
    Private Sub CheckExistingLicense(machineCode As String, trialLabel As Label, rm As ResourceManager)
        ' A saved code counts only if it still validates against the current machine code. A saved
        ' code that fails validation falls through to the trial display, the same as having no
        ' saved code.
        Dim savedReg As String = LicenseManager.LoadLicense(machineCode)
        If Not String.IsNullOrEmpty(savedReg) Then
            If LicenseManager.ValidateRegCode(savedReg, machineCode) Then
                lblMessage.ForeColor = Color.Green
                lblMessage.Text = rm.GetString("FrmLicenseForm_Activated") ' 已啟用！
                txtRegCode.Text = savedReg
                txtRegCode.ReadOnly = True
                txtRegCode.BackColor = Color.WhiteSmoke
                btnCheck.Enabled = False
                trialLabel.Text = ""
                Return
            End If
        End If

        ' A positive day count is substituted into the FrmLicenseForm_TrialInfo format. Zero or a
        ' negative count shows the expired message instead.
        Dim trialDays = TrialManager.GetTrialLeftDays()
        If trialDays > 0 Then
            ' 這裡帶入試用剩餘天數
            trialLabel.Text = String.Format(rm.GetString("FrmLicenseForm_TrialInfo"), trialDays)
        Else
            trialLabel.Text = rm.GetString("FrmLicenseForm_TrialExpired") ' 試用已到期
        End If
    End Sub

    Private Sub btnCheck_Click(sender As Object, e As EventArgs)
        Dim rm As New Resources.ResourceManager(
            "GarveDex.Strings",
            Globals.Assembly)
        ' The message is reset to red and empty on every click, so no earlier result lingers; only
        ' the success path below turns it green.
        lblMessage.ForeColor = Color.Crimson
        lblMessage.Text = ""

        ' The machine code is read back from the read-only box, which the constructor filled from
        ' its argument.
        Dim machineCode As String = txtMachineCode.Text.Trim()
        Dim regCode As String = txtRegCode.Text.Trim()

        If String.IsNullOrWhiteSpace(regCode) Then
            lblMessage.Text = rm.GetString("FrmLicenseForm_RegCode_Required")
            Return
        End If

        If Not LicenseManager.ValidateRegCode(regCode, machineCode) Then
            lblMessage.Text = rm.GetString("FrmLicenseForm_RegCode_Invalid")
            Return
        End If

        Try
            ' Saving happens only after validation passes. If SaveLicense throws, the controls
            ' stay editable and the exception message is appended to the localized failure text,
            ' so the user can try again.
            LicenseManager.SaveLicense(machineCode, regCode)
            lblMessage.ForeColor = Color.Green
            lblMessage.Text = rm.GetString("FrmLicenseForm_Activated")
            txtRegCode.ReadOnly = True
            txtRegCode.BackColor = Color.WhiteSmoke
            btnCheck.Enabled = False
        Catch ex As Exception
            lblMessage.Text = rm.GetString("FrmLicenseForm_ActivateFailed") & ex.Message
        End Try
    End Sub
End Class
