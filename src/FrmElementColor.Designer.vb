Partial Class FrmElementColor
    Inherits System.Windows.Forms.Form

    ' Controls
    Private grpSetting As GroupBox
    Private pnlColorPicker As Panel
    Private btnColorPicker As Button
    Private lblOpacity As Label
    Private lblOpacityValue As Label
    Private trbAlpha As TrackBar
    Private grpMode As GroupBox
    Private radByElement As RadioButton
    Private radByCategory As RadioButton
    Private chkAllViews As CheckBox
    Private btnApply As Button
    Private btnReset As Button

End Class
