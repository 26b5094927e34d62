Imports GarveDex
Imports ClosedXML.Excel

Public Class ExportScheduleTests

    ''' <summary>
    ''' A slash plus 30 more characters gives a name longer than a sheet name may be, holding a
    ''' character that sheet names cannot take.
    ''' </summary>
    Private Shared ReadOnly LongName As String = "設備明細表/" & String.Concat(Enumerable.Repeat("甲乙丙丁戊己庚辛壬癸", 3))

    ''' <summary>
    ''' The header section holds the name. The body's first row holds the column titles and each
    ''' later row a type and its count, so bodyRows includes the title row.
    ''' </summary>
    Private Shared Function Schedule(doc As Document, name As String, bodyRows As Integer) As ViewSchedule
        Dim s = doc.AddElement(New ViewSchedule With {.Name = name})
        s.GetTableData().GetSectionData(SectionType.Header).AddRow(name)
        Dim body = s.GetTableData().GetSectionData(SectionType.Body)
        body.AddRow("類型", "數量")
        For i = 2 To bodyRows
            body.AddRow($"T{i}", CStr(i))
        Next
        Return s
    End Function

    ''' <summary>Answers the save dialog with a file, or cancels it when the file is Nothing.</summary>
    Private Shared Sub Answer(file As String)
        ' Queued before the command runs. The dialog must propose Project.xlsx, taken from the
        ' document title, with the filter from the resources.
        OnDialog(Of SaveFileDialog)(Sub(dialog, f)
                            Assert.Equal("Project.xlsx", dialog.FileName)
                            Assert.Equal(Strings("CmdExportSchedule_FileFilter"), dialog.Filter)
                            If file Is Nothing Then
                                Find(Of Button)(f, "Cancel").PerformClick()
                            Else
                                ' The combo box whose text is the proposed name is the dialog's
                                ' file name box.
                                Find(Of ComboBox)(f, "Project.xlsx").Text = file
                                Find(Of Button)(f, "Save").PerformClick()
                            End If
                        End Sub)
    End Sub

    Private Shared Function ExportDoc() As Document
        ' Two schedules share LongName. By the expected sheet list, neither 圖紙清單 nor 短表 gets a
        ' sheet.
        Dim doc As New Document() With {.Title = "Project.rvt"}
        Schedule(doc, LongName, 3)
        Schedule(doc, LongName, 4)
        Schedule(doc, "圖紙清單", 5)
        Schedule(doc, "短表", 2)
        Return doc
    End Function

    <Fact>
    Public Sub Writes_each_schedule_with_enough_rows_to_its_own_sheet()
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".xlsx")
        Answer(file)
        Dim doc = ExportDoc()
        ' Names of 30 characters, and names that differ only in case, clash too.
        Dim thirty = New String("x"c, 30)
        ' Each of these gets three body rows, like the LongName schedules that do get sheets.
        For Each name In {thirty, thirty, "Pipes", "PIPES"}
            Schedule(doc, name, 3)
        Next
        Dim run = Host.Run(New CmdExportSchedule(), NewApp(doc))
        Assert.Equal(Result.Succeeded, run.Result)
        Assert.Contains("Export Success", run.Output)
        Using book As New XLWorkbook(file)
            ' The slash becomes an underscore and the name is cut to 29 characters. A clash adds
            ' _1, so "thirty" keeps all 30 characters the first time, is cut to 29 plus _1 the
            ' second time, and PIPES becomes PIPES_1.
            Dim first = LongName.Replace("/", "_").Substring(0, 29)
            Assert.Equal({first, first & "_1", thirty, thirty.Substring(0, 29) & "_1", "Pipes", "PIPES_1"}, book.Worksheets.Select(Function(w) w.Name))
            ' Worksheets count from 1, so this is the second LongName schedule, the one with four
            ' body rows.
            Dim sheet = book.Worksheet(2)
            Assert.Equal(LongName, sheet.Cell(1, 1).GetString())
            Assert.True(sheet.Cell(1, 1).Style.Font.Bold)
            ' The title row lands on row 2 and T2 on row 3, so T4 is on row 5. The header is bold,
            ' the body is not, and body cells are centred vertically.
            Assert.Equal({"類型", "數量", "T2", "2", "T4", "4"}, {sheet.Cell(2, 1), sheet.Cell(2, 2), sheet.Cell(3, 1), sheet.Cell(3, 2), sheet.Cell(5, 1), sheet.Cell(5, 2)}.Select(Function(c) c.GetString()))
            Assert.False(sheet.Cell(2, 1).Style.Font.Bold)
            Assert.Equal(XLAlignmentVerticalValues.Center, sheet.Cell(3, 1).Style.Alignment.Vertical)
        End Using
    End Sub

    <Fact>
    Public Sub Cancelled_dialog_and_an_unwritable_file()
        Answer(Nothing)
        Assert.Equal(Result.Cancelled, Run(New CmdExportSchedule(), NewApp(ExportDoc())).Result)
        ' A file under /proc cannot be created, so the save fails and the command reports it.
        Answer("/proc/garvedex-test.xlsx")
        Dim failed = Host.Run(New CmdExportSchedule(), NewApp(ExportDoc()))
        Assert.Equal(Result.Failed, failed.Result)
        ' The {0} placeholder is removed, so only the fixed part of the error text is matched.
        Assert.Contains(Strings("CmdExportSchedule_ErrorMessage").Replace("{0}", ""), failed.Output)
    End Sub

End Class
