#Region "import"
Imports Autodesk.Revit.DB
Imports ClosedXML.Excel
Imports System.IO
#End Region

Public Class RevitScheduleToExcelExporter
    ''' <summary>
    ''' Set once in the constructor; each ExportToExcel call reads this schedule.
    ''' </summary>
    Private ReadOnly theSchedule As ViewSchedule

    Sub New(input As ViewSchedule)
        theSchedule = input
    End Sub

    ''' <summary>
    ''' Writes the schedule's displayed cell text into a new worksheet from row 1, column 1. Header
    ''' rows are written in bold, and body rows follow directly beneath them.
    ''' </summary>
    Public Sub ExportToExcel(工作簿 As XLWorkbook)
        '取得明細表的TableData
        Dim tableData As TableData = theSchedule.GetTableData()

        ' Get the section data for the table
        Dim 標頭Section As TableSectionData = tableData.GetSectionData(SectionType.Header)
        Dim 內容Section As TableSectionData = tableData.GetSectionData(SectionType.Body)

        '決定總欄、總列
        Dim 標頭總列 As Integer = If(標頭Section?.NumberOfRows, 0)
        Dim 標頭總欄 As Integer = If(標頭Section?.NumberOfColumns, 0)
        Dim 內容總列 As Integer = If(內容Section?.NumberOfRows, 0)
        Dim 內容總欄 As Integer = If(內容Section?.NumberOfColumns, 0)
        ' A schedule with no body rows adds no worksheet at all, even if it has header rows.
        If 內容總列 = 0 Then Return

        ' 取得明細表名稱(的原名與新名)
        Dim sheetName As String = ReplaceIllegalCharacters(theSchedule.Name)
        ' Characters invalid in file names become '_' before the name is cut to Excel's length
        ' limit.
        sheetName = ShortenSheetName(sheetName)

        ' 檢查是否有相同的sheetName，若有則重新命名
        Dim newName As String = sheetName '開始新工作表的名稱設定
        Dim i As Integer = 1
        ' Sheet names clash whatever their case, and the suffixed name is cut to Excel's 31 characters.
        While 工作簿.Worksheets.Any(Function(wsCheck) String.Equals(wsCheck.Name, newName, StringComparison.OrdinalIgnoreCase)) 'i則是判斷新工作表的名稱是否已存在過。如存在過則重新設定
            ' If "Doors" exists, the name tries "Doors_1", then "Doors_2", and so on. The base is
            ' trimmed so the base plus the suffix never exceeds 31 characters.
            newName = $"{sheetName.Substring(0, Math.Min(sheetName.Length, 31 - $"_{i}".Length))}_{i}"
            i += 1
        End While
        ' The row counter continues from the header loop into the body loop, so the body starts
        ' directly under the last header row.
        Dim excelSheet As IXLWorksheet = 工作簿.Worksheets.Add(newName)

        '開始整理excelSheet
        Dim 迴圈列 = 1

        '處理標頭欄列
        For r As Integer = 0 To 標頭總列 - 1
            For c As Integer = 0 To 標頭總欄 - 1
                excelSheet.Cell(迴圈列, c + 1).Value = theSchedule.GetCellText(SectionType.Header, r, c)
                excelSheet.Cell(迴圈列, c + 1).Style.Font.Bold = True
            Next
            迴圈列 += 1
        Next

        '處理內容欄列
        For r As Integer = 0 To 內容總列 - 1
            For c As Integer = 0 To 內容總欄 - 1
                excelSheet.Cell(迴圈列, c + 1).Value = theSchedule.GetCellText(SectionType.Body, r, c)
            Next
            迴圈列 += 1
        Next

        ' Adjust column widths and alignment
        excelSheet.Columns().AdjustToContents()
        ' Vertical centring is applied to the whole sheet, not only the written cells.
        excelSheet.Style.Alignment.Vertical = XLAlignmentVerticalValues.Center

    End Sub

    Private Shared Function ReplaceIllegalCharacters(input As String) As String
        Dim illegalChars As Char() = Path.GetInvalidFileNameChars()
        Dim sanitized As String = input
        For Each invalidChar As Char In illegalChars
            sanitized = sanitized.Replace(invalidChar, "_"c)
        Next
        Return sanitized
    End Function

    Private Shared Function ShortenSheetName(name As String) As String
        If name.Length > 31 Then
            ' Names over 31 characters are cut to 29, which leaves room for a two-character "_n"
            ' suffix.
            Return name.Substring(0, 29)
        End If
        Return name
    End Function

End Class
