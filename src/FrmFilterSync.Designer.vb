Partial Public Class FrmFilterSync
    Inherits System.Windows.Forms.Form

    Private lstFilters As CheckedListBox
    Private txtFilterSearch As TextBox
    Private dgvFilterProps As DataGridView
    Private btnRowUp As Button
    Private btnRowDown As Button
    Private lstViewTemplates As CheckedListBox
    Private txtViewTemplateSearch As TextBox
    Private btnDeleteViewTemplate As Button
    Private btnLoadFromTemplate As Button
    Private cmbOverwriteOpt As ComboBox
    Private btnApply As Button
    Private btnCancel As Button
    Private lblWarning As Label

End Class
