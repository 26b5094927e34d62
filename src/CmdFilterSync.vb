' Runs the filter-sync feature as a Revit command. It first passes the license and trial gate,
' then opens FrmFilterSync modally with the Revit application and records usage once the dialog
' closes. An exception from the dialog or the usage tracking becomes a Failed result, with its
' text placed in message.
Imports System.Windows.Forms
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports System.Resources

<Transaction(TransactionMode.Manual)>
Public Class CmdFilterSync
    Implements IExternalCommand

    Public Function Execute(commandData As ExternalCommandData,
                            ByRef message As String,
                            elements As ElementSet) As Result _
        Implements IExternalCommand.Execute
        Dim rm As New System.Resources.ResourceManager("GarveDex.Strings", System.Reflection.Assembly.GetExecutingAssembly())

        ' 驗證授權
        Dim machineId As String = LicenseManager.GetMachineCode()
        ' Only an unlicensed machine whose trial has expired is stopped here. An unlicensed
        ' machine still in its trial falls through and runs the feature.
        If Not LicenseManager.IsLicensed(machineId) Then
            If TrialManager.IsTrialExpired() Then
                MessageBox.Show(rm.GetString("Msg_TrialExpired_Body"),
                              rm.GetString("Msg_TrialExpired_Title"),
                              MessageBoxButtons.OK,
                              MessageBoxIcon.Information)
                Dim frmLicense As New FrmLicenseForm(machineId)
                frmLicense.ShowDialog()
                Return Result.Cancelled
            End If
        End If

        Try
            Using frm As New FrmFilterSync(commandData.Application)
                frm.ShowDialog()
            End Using

            ' 追蹤功能使用
            UsageTracker.TrackFeature("篩選同步", Environment.UserName)

            Return Result.Succeeded

        Catch ex As Exception
            message = "篩選同步外掛執行失敗：" & ex.Message
            Return Result.Failed
        End Try

    End Function

End Class
