Partial Class FrmElementFilter
    Inherits System.Windows.Forms.Form

    Private treeCategory As New TreeView()
    Private gridParam As New DataGridView()
    Private btnOK As New Button()
    Private btnCancel As New Button()

End Class
