Partial Class FrmElementCenterTip
    Inherits System.Windows.Forms.Form

    Private lblTitle As System.Windows.Forms.Label
    Private lblTip As System.Windows.Forms.Label

End Class
