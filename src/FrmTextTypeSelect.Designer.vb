Partial Class FrmTextTypeSelect
    Inherits Global.System.Windows.Forms.Form

    Private WithEvents cmbType As Global.System.Windows.Forms.ComboBox
    Private WithEvents btnOK As Global.System.Windows.Forms.Button
End Class
