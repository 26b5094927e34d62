' Opens the element color tool as a single modeless window after the license-or-trial gate. The
' shared ColorForm field holds the window between command runs, so a later click raises the open
' window instead of creating a second one.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports System.Resources

<Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)>
Public Class CmdElementColor
    Implements IExternalCommand

    ''' <summary>
    ''' Public and shared, so other code can reach the open form; it keeps its reference after the
    ''' form closes.
    ''' </summary>
    Public Shared ColorForm As FrmElementColor = Nothing

    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute

        ' 載入 ResourceManager
        Dim rm = New ResourceManager("GarveDex.Strings", Globals.Assembly)

        ' 檢查授權或試用狀態
        Dim machineCode As String = LicenseManager.GetMachineCode()
        If LicenseManager.IsLicensed(machineCode) Then
            ' 已授權使用者，正常執行
        Else
            If TrialManager.IsTrialExpired() Then
                MessageBox.Show(rm.GetString("Msg_TrialExpired_Body"), rm.GetString("Msg_TrialExpired_Title"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                Dim frm As New FrmLicenseForm(machineCode)
                frm.ShowDialog()
                Return Result.Cancelled
            Else
                ' 試用中，繼續執行
            End If
        End If

        ' A closed modeless form is disposed while the field still points to it, so both cases
        ' create a new form bound to the current UIApplication.
        If ColorForm Is Nothing OrElse ColorForm.IsDisposed Then
            ColorForm = New FrmElementColor(commandData.Application)
            ColorForm.Show()
        Else
            ColorForm.BringToFront()
        End If

        ' Tracked on every run that passes the gate, whether a form was created or only brought to
        ' the front.
        UsageTracker.TrackFeature("元素上色", Environment.UserName)
        Return Result.Succeeded
    End Function
End Class
