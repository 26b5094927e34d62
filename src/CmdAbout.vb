' Shows the license form for this machine: it gets the machine code from LicenseManager, opens
' FrmLicenseForm modally with it, and returns Succeeded once the form closes, whatever the user
' did in it.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports System.Resources

<Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)>
Public Class CmdAbout
    Implements IExternalCommand

    ' 外掛指令的主進入點
    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute

        ' 取得裝置識別碼
        Dim deviceId As String = LicenseManager.GetMachineCode()

        ' 顯示 WinForms 視窗，傳入 deviceId
        Dim frm As New FrmLicenseForm(deviceId)
        frm.ShowDialog()

        ' 關閉視窗後回傳成功
        Return Result.Succeeded
    End Function
End Class
