' Writes the document's schedules into one Excel workbook at a path the user picks, after a
' license and trial check. Each ViewSchedule that passes the name and row-count tests goes to a
' RevitScheduleToExcelExporter, which adds its content to the shared XLWorkbook. The workbook is
' saved only after the whole schedule list has been processed.
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports ClosedXML.Excel
Imports System.Resources

<Transaction(TransactionMode.Manual)> Public Class CmdExportSchedule
    Implements IExternalCommand

    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
        Dim uiApp As UIApplication = commandData.Application
        Dim uiDoc As UIDocument = uiApp.ActiveUIDocument
        Dim doc As Document = uiDoc.Document
        Dim rm As New ResourceManager("GarveDex.Strings", System.Reflection.Assembly.GetExecutingAssembly())

        ' === 授權 gate ===
        Dim machineCode As String = LicenseManager.GetMachineCode()
        If Not LicenseManager.IsLicensed(machineCode) Then
            If TrialManager.IsTrialExpired() Then
                MessageBox.Show(rm.GetString("Msg_TrialExpired_Body"), rm.GetString("Msg_TrialExpired_Title"), MessageBoxButtons.OK, MessageBoxIcon.Information)

                Dim frm As New FrmLicenseForm(machineCode)
                frm.ShowDialog()
                Return Result.Cancelled
            End If
        End If

        ' The default file name is the document title with ".rvt" removed, so "Tower.rvt" becomes
        ' "Tower.xlsx".
        Dim saveDialog As New SaveFileDialog With {
            .Filter = rm.GetString("CmdExportSchedule_FileFilter"),
            .FileName = doc.Title.Replace(".rvt", "") & ".xlsx"
        }

        If saveDialog.ShowDialog() <> DialogResult.OK Then
            Return Result.Cancelled
        End If

        Dim excelData As New XLWorkbook

        Dim shListFilter = New FilteredElementCollector(doc).OfClass(GetType(ViewSchedule))
        Dim elList = shListFilter.ToList

        For Each el As Element In elList
            ' Schedules with either of these two names are left out of the export.
            If el.Name = "圖紙清單" Or el.Name = "明細表視圖樣板" Then
                Continue For
            End If

            Dim sh As ViewSchedule = DirectCast(el, ViewSchedule)

            Dim s As TableSectionData = sh.GetTableData().GetSectionData(SectionType.Body)
            If s Is Nothing Then Continue For

            ' Only schedules whose body section has more than two rows are exported; a schedule
            ' with two or fewer body rows adds nothing to the workbook.
            If s.NumberOfRows > 2 Then

                Dim scheduleExporter As New RevitScheduleToExcelExporter(sh)

                scheduleExporter.ExportToExcel(excelData)

            End If

        Next

        ' Only saving, the success message and the usage call are inside the Try. A failure there
        ' is shown to the user, logged through TrackError, and makes the command return Failed.
        Try
            If excelData IsNot Nothing Then
                excelData.SaveAs(saveDialog.FileName)

                Dim infoDialog As New TaskDialog("Info") With {
                    .MainInstruction = "Export Success",
                    .MainIcon = TaskDialogIcon.TaskDialogIconInformation,
                    .CommonButtons = TaskDialogCommonButtons.Ok
                }

                infoDialog.Show()
            End If

            ' 追蹤功能使用情況
            UsageTracker.TrackFeature("明細匯出", Environment.UserName)

            Return Result.Succeeded
        Catch ex As Exception
            TaskDialog.Show(rm.GetString("CmdExportSchedule_ErrorTitle"), String.Format(rm.GetString("CmdExportSchedule_ErrorMessage"), ex.Message))
            ' 追蹤錯誤
            UsageTracker.TrackError("明細匯出", ex, Environment.UserName)
            Return Result.Failed
        End Try

    End Function
End Class
