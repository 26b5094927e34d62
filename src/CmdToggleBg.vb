' Switches the Revit drawing-area background between white and black, after the same license and
' trial gate used by the other commands, then records usage.
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports System.Resources

<TransactionAttribute(TransactionMode.Manual)>
Public Class CmdToggleBg
    Implements IExternalCommand

    Public Function Execute(ByVal commandData As ExternalCommandData, _
                               ByRef message As String, _
                               ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute

        Dim uiapp As UIApplication = commandData.Application
        Dim uidoc As UIDocument = uiapp.ActiveUIDocument
        Dim app As Autodesk.Revit.ApplicationServices.Application = uiapp.Application

        Dim rm As New System.Resources.ResourceManager("GarveDex.Strings", System.Reflection.Assembly.GetExecutingAssembly())

        ' 驗證授權
        Dim machineId As String = LicenseManager.GetMachineCode()
        ' An unlicensed machine still within its trial continues to the toggle; only an expired
        ' trial shows the message and license dialog and cancels.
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

        ' Only pure white (255, 255, 255) becomes black. Any other color, such as grey (128, 128,
        ' 128), becomes white, so a custom color first resets to white and later runs alternate.
        Dim currentColor As Color = app.BackgroundColor
        If currentColor.Red = 255 AndAlso _
            currentColor.Green = 255 AndAlso _
            currentColor.Blue = 255 Then
            ' BackgroundColor is an application setting, not document content, so no transaction
            ' is opened even though the command is marked Manual.
            app.BackgroundColor = New Color(0, 0, 0)
        Else
            app.BackgroundColor = New Color(255, 255, 255)
        End If

        ' 追蹤功能使用
        UsageTracker.TrackFeature("背景切換", Environment.UserName)

        Return Result.Succeeded

    End Function

End Class
