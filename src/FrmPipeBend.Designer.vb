Partial Class FrmPipeBend
    Inherits System.Windows.Forms.Form

    ' UI 元件
    Private txtOffset As System.Windows.Forms.TextBox
    Private txtAngle As System.Windows.Forms.TextBox
    Private btnSelectPipes As System.Windows.Forms.Button
    Private btnApply As System.Windows.Forms.Button
    Private btnClose As System.Windows.Forms.Button
    Private lblStatus As System.Windows.Forms.Label
End Class
