Partial Class FrmSleeveParamOptions
    Inherits System.Windows.Forms.Form

    Private lblTitle As System.Windows.Forms.Label
    Private lblSleeve As System.Windows.Forms.Label
    Private lblThick As System.Windows.Forms.Label
    Private lblOffset As System.Windows.Forms.Label

    Private txtSleeveKeyword As System.Windows.Forms.TextBox
    Private txtParamThickness As System.Windows.Forms.TextBox
    Private txtParamOffset As System.Windows.Forms.TextBox
    Private chkFamily As System.Windows.Forms.CheckBox, chkPipes As System.Windows.Forms.CheckBox, chkDucts As System.Windows.Forms.CheckBox
    Private btnOK As System.Windows.Forms.Button, btnCancel As System.Windows.Forms.Button

    Private line As System.Windows.Forms.Panel
End Class
