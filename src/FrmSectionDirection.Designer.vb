Partial Class FrmSectionDirection
    Inherits System.Windows.Forms.Form

    Private btnUp As System.Windows.Forms.Button
    Private btnDown As System.Windows.Forms.Button
    Private btnLeft As System.Windows.Forms.Button
    Private btnRight As System.Windows.Forms.Button
    Private lblTitle As System.Windows.Forms.Label
End Class
