Imports GarveDex
Imports Microsoft.Win32

Public Class LicenceTests

    ''' <summary>
    ''' Returns only labels placed directly on the form. Labels nested inside panels or group boxes
    ''' are not in form.Controls, so they are not returned.
    ''' </summary>
    Private Shared Function Labels(form As Form) As List(Of String)
        Return form.Controls.OfType(Of Label)().Select(Function(l) l.Text).ToList()
    End Function

    <Fact>
    Public Sub About_shows_the_trial_and_refuses_blank_and_wrong_codes()
        ' The handler runs while CmdAbout shows the form. The two message texts are collected here
        ' and compared only after the command returns.
        Dim seen As New List(Of String)
        OnForm(Of FrmLicenseForm)(
            Sub(f)
                Assert.True(Field(Of TextBox)(f, "txtMachineCode").ReadOnly)
                Assert.Equal(LicenseManager.GetMachineCode(), f.InputMachineCode)
                ' The trial line is the localised FrmLicenseForm_TrialInfo text with 7 filled in.
                Assert.Contains(String.Format(Strings("FrmLicenseForm_TrialInfo"), 7), Labels(f))
                Dim code = Field(Of TextBox)(f, "txtRegCode")
                Dim check = Field(Of Button)(f, "btnCheck")
                ' A whitespace-only code must give the Required message, and a 32-character hex
                ' code the check rejects must give Invalid. After both, the code field stays
                ' editable and the button stays enabled.
                code.Text = "   "
                check.PerformClick()
                seen.Add(Field(Of Label)(f, "lblMessage").Text)
                code.Text = "0123456789ABCDEF0123456789ABCDEF"
                check.PerformClick()
                seen.Add(Field(Of Label)(f, "lblMessage").Text)
                Assert.False(code.ReadOnly)
                Assert.True(check.Enabled)
                f.Close()
            End Sub)
        Assert.Equal(Result.Succeeded, Run(New CmdAbout(), NewApp(New Document())).Result)
        Assert.Equal({Strings("FrmLicenseForm_RegCode_Required"), Strings("FrmLicenseForm_RegCode_Invalid")}, seen)
    End Sub

    <Fact>
    Public Sub Expired_trial_shows_the_licence_form_and_cancels_without_changes()
        ' Trial state lives in the current user's registry key, which every test shares. A start
        ' eight days back makes the trial expired, and the Finally block writes today's date so
        ' later tests start fresh.
        Using key = Registry.CurrentUser.CreateSubKey("Software\GarveDex")
            key.SetValue("TrialStart", Date.Today.AddDays(-8).ToString("yyyy-MM-dd"))
        End Using
        Try
            Dim box As String = Nothing
            OnMessageBox(Sub(text) box = text)
            OnForm(Of FrmLicenseForm)(Sub(f)
                                          Assert.Contains(Strings("FrmLicenseForm_TrialExpired"), Labels(f))
                                          f.Close()
                                      End Sub)
            Dim app = NewApp(New Document())
            Assert.Equal(Result.Cancelled, Run(New CmdToggleBg(), app).Result)
            Assert.Equal(Strings("Msg_TrialExpired_Body"), box)
            ' On a fresh app, CmdToggleBg turns the default background black. A red channel still
            ' at 255 therefore shows that the cancelled command changed nothing.
            Assert.Equal(255, CInt(app.Application.BackgroundColor.Red))
        Finally
            Using key = Registry.CurrentUser.CreateSubKey("Software\GarveDex")
                key.SetValue("TrialStart", Date.Today.ToString("yyyy-MM-dd"))
            End Using
        End Try
    End Sub

    <Fact>
    Public Sub Update_page_succeeds_and_names_the_url_when_no_browser_starts()
        Dim run = Host.Run(New CmdOpenUpdateUrl(), NewApp(New Document()))
        Assert.Equal(Result.Succeeded, run.Result)
        ' Whether a browser starts depends on the machine. Only when the command falls back to a
        ' task dialog does the output have to name the update page.
        If run.Output.Contains("[TaskDialog]") Then Assert.Contains("https://addin.vendor.example/", run.Output)
    End Sub

    <Fact>
    Public Sub Ribbon_icons_are_wpf_resources_of_the_add_in()
        ' "GarveDex.g" is the WPF compiled resource set of the add-in assembly. Its keys are
        ' lower-case relative paths such as resources/about_32.png.
        Dim rm As New Resources.ResourceManager("GarveDex.g", GetType(App).Assembly)
        For Each name In {"bg_toggle", "isolate3d", "section", "edit_pencil", "filter", "center", "color", "export", "filtersyn", "about", "auto_family", "bend"}
            Assert.NotNull(rm.GetStream($"resources/{name}_32.png"))
            Assert.NotNull(rm.GetStream($"resources/{name}_16.png"))
        Next
        ' These three icons are checked at 32 pixels only.
        For Each name In {"grid", "clear", "update"}
            Assert.NotNull(rm.GetStream($"resources/{name}_32.png"))
        Next
    End Sub

End Class
