' Lets the user pick Revit categories and build parameter conditions for elements in a document.
' The constructor collects categories from elements of six element classes, lays out the dialog
' and fills a checkbox tree. Each check or uncheck the user makes in the tree rebuilds the
' right-hand grid, with one row for each parameter name found in every checked category's sampled
' elements. Each row pairs that name with a localized operator label and a value combo that lists
' the values seen in the samples and also accepts typed text. After the dialog closes, callers
' read SelectedCategories and FilterParams, which turn the operator labels into internal names
' inside FilterCondition objects.
Option Strict On
Option Explicit On

Imports System.Windows.Forms
Imports Autodesk.Revit.DB

Public Class FrmElementFilter

    Private doc As Document
    Private categories As List(Of Category)
    ''' <summary>
    ''' Maps each localized operator label shown in the grid to its fixed internal name, such as
    ''' "Equals". It is filled once in the constructor and read only by FilterParams.
    ''' </summary>
    Private OperatorMap As New Dictionary(Of String, String)
    Private rm As New Resources.ResourceManager("GarveDex.Strings", GetType(FrmElementFilter).Assembly)

    ' Dẫn xuất ra thuộc tính này để lấy danh sách Category được chọn bên ngoài
    Public ReadOnly Property SelectedCategories As List(Of Category)
        Get
            ' The tree is flat, so only top-level nodes are scanned; every node's Tag is set to
            ' its Category in LoadCategoryTree.
            Dim result As New List(Of Category)()
            For Each node As TreeNode In treeCategory.Nodes
                If node.Checked AndAlso node.Tag IsNot Nothing Then
                    result.Add(TryCast(node.Tag, Category))
                End If
            Next
            Return result
        End Get
    End Property

    ' Dẫn xuất thuộc tính công dụng chứa điều kiện filter param/op/value
    Public ReadOnly Property FilterParams As List(Of FilterCondition)
        Get
            Dim list As New List(Of FilterCondition)()
            For Each row As DataGridViewRow In gridParam.Rows
                ' Skipped defensively: the constructor sets AllowUserToAddRows to False, so no
                ' new-row placeholder is expected.
                If row.IsNewRow Then Continue For
                Dim paramName As String = If(row.Cells(0).Value Is Nothing, "", row.Cells(0).Value.ToString())
                Dim opDisplay As String = If(row.Cells(1).Value Is Nothing, "", row.Cells(1).Value.ToString())
                Dim valueStr As String = If(row.Cells(2).Value Is Nothing, "", row.Cells(2).Value.ToString())
                ' A row counts only when the name, operator and value are all non-blank. Rows
                ' whose value was never picked or typed are silently dropped, so the list can be
                ' shorter than the grid.
                If Not String.IsNullOrWhiteSpace(paramName) AndAlso Not String.IsNullOrWhiteSpace(opDisplay) AndAlso
                   Not String.IsNullOrWhiteSpace(valueStr) Then
                    ' Đổi operator hiển thị sang tên dùng nội bộ
                    Dim opInternal As String = If(OperatorMap.ContainsKey(opDisplay), OperatorMap(opDisplay), opDisplay)
                    ' An operator label missing from OperatorMap passes through unchanged as its
                    ' own internal name.
                    list.Add(New FilterCondition() With {
                        .ParamName = paramName,
                        .OperatorType = opInternal,
                        .Value = valueStr
                    })
                End If
            Next
            Return list
        End Get
    End Property
    Public Sub New(doc As Document)
        Me.AutoScaleMode = AutoScaleMode.Dpi
        ' The DPI factor scales every pixel size below; for example, at 1.5 the 920 by 560 form
        ' becomes 1380 by 840.
        Dim DpiScale As Single = DpiUtil.GetDpiScale(Me)
        Me.doc = doc

        ' Dictionary.Add throws on a duplicate or null key, so each operator resource string must
        ' exist and be distinct from the others.
        OperatorMap.Clear()
        OperatorMap.Add(rm.GetString("Operator_Equals"), "Equals")
        OperatorMap.Add(rm.GetString("Operator_NotEquals"), "NotEquals")
        OperatorMap.Add(rm.GetString("Operator_Contains"), "Contains")
        OperatorMap.Add(rm.GetString("Operator_Greater"), "Greater")
        OperatorMap.Add(rm.GetString("Operator_Less"), "Less")
        OperatorMap.Add(rm.GetString("Operator_GreaterOrEqual"), "GreaterOrEqual")
        OperatorMap.Add(rm.GetString("Operator_LessOrEqual"), "LessOrEqual")
        OperatorMap.Add(rm.GetString("Operator_StartsWith"), "StartsWith")
        OperatorMap.Add(rm.GetString("Operator_EndsWith"), "EndsWith")

        ' Lấy các category từ các loại phần tử sau
        Dim types As Type() = {GetType(FamilyInstance), GetType(Wall), GetType(Floor), GetType(Ceiling),
                               GetType(RoofBase), GetType(MEPCurve)}
        ' Categories are taken from elements placed in the document, so a category with no such
        ' element is never offered. Duplicates from several classes are merged by Id, keeping the
        ' first, and the result is sorted by display name.
        categories = types.SelectMany(Function(t) New FilteredElementCollector(doc).OfClass(t) _
                             .Where(Function(el) el.Category IsNot Nothing) _
                             .Select(Function(el) el.Category)) _
                             .GroupBy(Function(c) c.Id) _
                             .Select(Function(g) g.First()) _
                             .OrderBy(Function(c) c.Name) _
                             .ToList()

        Me.Text = rm.GetString("FrmElementFilter_Title")
        Me.Width = CInt(920 * DpiScale)
        Me.Height = CInt(560 * DpiScale)
        Me.Font = New Font("Segoe UI", 11)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.BackColor = System.Drawing.Color.FromArgb(248, 249, 250)
        Me.StartPosition = FormStartPosition.CenterScreen

        Dim tblMain As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .RowCount = 2,
            .ColumnCount = 2,
            .BackColor = Me.BackColor,
            .Padding = DpiUtil.ScalePadding(New Windows.Forms.Padding(15, 15, 15, 15), DpiScale)
        }
        ' The left column holds the category tree at a fixed 250 scaled pixels; the grid takes the
        ' remaining width.
        tblMain.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, CInt(250 * DpiScale)))
        tblMain.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        tblMain.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        ' The bottom row is a fixed-height strip for the buttons, and the top row takes all
        ' remaining height.
        tblMain.RowStyles.Add(New RowStyle(SizeType.Absolute, CInt(54 * DpiScale)))

        ' TreeView category left
        treeCategory.Dock = DockStyle.Fill
        treeCategory.Font = New Font("Segoe UI", 11)
        treeCategory.CheckBoxes = True ' --> Dùng CheckBox thay chọn đơn
        tblMain.Controls.Add(treeCategory, 0, 0)
        ' Every grid rebuild is driven from this handler, so the grid stays empty until the user
        ' checks a category.
        AddHandler treeCategory.AfterCheck, AddressOf treeCategory_AfterCheck

        ' DataGridView param right
        gridParam.Dock = DockStyle.Fill
        ' Kích thước hàng/tiêu đề
        gridParam.ColumnHeadersHeight = CInt(32 * DpiScale)
        gridParam.RowTemplate.Height = CInt(28 * DpiScale)

        ' Rows come only from the category rebuild, one per shared parameter; users may delete
        ' rows but cannot add them.
        gridParam.AllowUserToAddRows = False
        gridParam.AllowUserToDeleteRows = True
        gridParam.AllowUserToResizeRows = False
        gridParam.BackgroundColor = System.Drawing.Color.White
        gridParam.Font = New Font("Segoe UI", 11)
        gridParam.SelectionMode = DataGridViewSelectionMode.FullRowSelect

        tblMain.Controls.Add(gridParam, 1, 0)
        ' These two handlers together let the value combo accept free text; see the handlers
        ' below.
        AddHandler gridParam.EditingControlShowing, AddressOf gridParam_EditingControlShowing
        AddHandler gridParam.CellValidating, AddressOf gridParam_CellValidating

        Dim btnPanel As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.RightToLeft,
            .Padding = New Padding(0, 7, 0, 0),
            .BackColor = Me.BackColor
        }
        btnOK.Text = rm.GetString("FrmElementFilter_Ok")
        btnOK.Size = DpiUtil.ScaleSize(New Size(90, 38), DpiScale)
        btnOK.BackColor = System.Drawing.Color.FromArgb(80, 130, 220)
        btnOK.ForeColor = System.Drawing.Color.White
        btnOK.FlatStyle = FlatStyle.Flat
        btnOK.FlatAppearance.BorderSize = 0
        btnOK.Font = New Font("Segoe UI", 12, FontStyle.Bold)
        ' Setting DialogResult on the buttons closes a modal dialog with that result, with no
        ' click handler needed.
        btnOK.DialogResult = DialogResult.OK
        btnPanel.Controls.Add(btnOK)

        btnCancel.Text = rm.GetString("FrmElementFilter_Cancel")
        btnCancel.Size = DpiUtil.ScaleSize(New Size(90, 38), DpiScale)
        btnCancel.BackColor = System.Drawing.Color.Gray
        btnCancel.ForeColor = System.Drawing.Color.White
        btnCancel.FlatStyle = FlatStyle.Flat
        btnCancel.FlatAppearance.BorderSize = 0
        btnCancel.Font = New Font("Segoe UI", 12, FontStyle.Bold)
        btnCancel.DialogResult = DialogResult.Cancel
        btnPanel.Controls.Add(btnCancel)

        ' The button strip spans both columns so the right-to-left flow places the buttons at the
        ' form's right edge.
        tblMain.SetColumnSpan(btnPanel, 2)
        tblMain.Controls.Add(btnPanel, 0, 1)

        Me.Controls.Add(tblMain)
        ' Runs last, after categories is filled and the tree has been added to the layout.
        LoadCategoryTree()
    End Sub

    ' Load category tree bên trái
    Private Sub LoadCategoryTree()
        treeCategory.Nodes.Clear()
        For Each cat As Category In categories
            Dim node As New TreeNode(cat.Name)
            node.Tag = cat
            treeCategory.Nodes.Add(node)
        Next
        treeCategory.ExpandAll()
    End Sub

    Private Sub treeCategory_AfterCheck(sender As Object, e As TreeViewEventArgs)
        ' Unknown marks a check change made in code, so only user clicks rebuild the grid.
        If e.Action = TreeViewAction.Unknown Then Return

        ' Lấy danh sách category được check
        Dim selectedCats As New List(Of Category)()
        For Each node As TreeNode In treeCategory.Nodes
            If node.Checked AndAlso node.Tag IsNot Nothing Then
                selectedCats.Add(TryCast(node.Tag, Category))
            End If
        Next

        ' Columns are rebuilt along with rows, so unchecking every category leaves the grid with
        ' no columns at all.
        gridParam.Rows.Clear()
        gridParam.Columns.Clear()

        ' Nếu chưa chọn category thì không cần hiện param
        If selectedCats.Count = 0 Then
            Return
        End If

        Dim DpiScale As Single = DpiUtil.GetDpiScale(Me)
        ' Column param name
        Dim colParam As New DataGridViewTextBoxColumn With {.HeaderText = rm.GetString("FrmElementFilter_ParamCol"), .Width = CInt(210 * DpiScale)}
        gridParam.Columns.Add(colParam)
        ' Cột toán tử so sánh
        Dim colOp As New DataGridViewComboBoxColumn With {.HeaderText = rm.GetString("FrmElementFilter_CompCol"), .Width = CInt(120 * DpiScale)}
        colOp.Items.AddRange(New Object() {
            rm.GetString("Operator_Equals"),
            rm.GetString("Operator_NotEquals"),
            rm.GetString("Operator_Contains"),
            rm.GetString("Operator_Greater"),
            rm.GetString("Operator_Less"),
            rm.GetString("Operator_GreaterOrEqual"),
            rm.GetString("Operator_LessOrEqual"),
            rm.GetString("Operator_StartsWith"),
            rm.GetString("Operator_EndsWith")
        })
        gridParam.Columns.Add(colOp)

        ' The per-row cells placed in this column replace its template cells, so the column itself
        ' never receives items.
        Dim colValue As New DataGridViewComboBoxColumn With {.HeaderText = rm.GetString("FrmElementFilter_ValueCol"), .Width = CInt(220 * DpiScale)}
        colValue.FlatStyle = FlatStyle.Flat
        gridParam.Columns.Add(colValue)

        ' Lấy tên param của mỗi category, rồi lấy phần giao
        ' Phần chung param name (đảm bảo filter chơi được nhiều category cùng lúc)
        Dim paramNameSets As New List(Of HashSet(Of String))()
        ' Lấy giá trị xuất hiện cho mỗi param name
        Dim paramValuesDict As New Dictionary(Of String, HashSet(Of String))()
        For Each cat As Category In selectedCats
            Dim catId As ElementId = cat.Id
            ' Only the first 100 instance elements per category are read, so parameters or values
            ' that appear only on later elements are not offered.
            Dim elements = From el In New FilteredElementCollector(doc).OfCategoryId(catId).WhereElementIsNotElementType() Take 100
            ' Names are kept per category for the intersection, but values go into one pool shared
            ' across all checked categories.
            Dim paramNames As New HashSet(Of String)()
            For Each elem As Element In elements
                For Each p As Parameter In elem.Parameters
                    If p Is Nothing OrElse p.Definition Is Nothing Then Continue For
                    Dim pName As String = p.Definition.Name
                    paramNames.Add(pName)
                    If Not paramValuesDict.ContainsKey(pName) Then
                        paramValuesDict.Add(pName, New HashSet(Of String)())
                    End If
                    ' Stays empty if both reads return nothing or the call throws, and such values
                    ' are not recorded.
                    Dim value As String = ""
                    Try
                        ' Lấy chuỗi hiển thị UI, nếu không có thì lấy chuỗi thô
                        value = p.AsValueString()
                        If value Is Nothing Then value = p.AsString()
                    Catch
                    End Try
                    If Not String.IsNullOrEmpty(value) Then
                        paramValuesDict(pName).Add(value)
                    End If
                Next
            Next
            paramNameSets.Add(paramNames)
        Next

        ' Chỉ cho chọn param có thể filter xuyên category (giao tập hợp)
        Dim sharedParamNames As HashSet(Of String) = IntersectHashSets(paramNameSets)

        ' Thêm 1 dòng logic filter cho từng param name chung
        For Each thePName As String In sharedParamNames.OrderBy(Function(x) x)
            ' Lựa chọn giá trị xuất hiện ở các đối tượng
            Dim comboValue As New DataGridViewComboBoxCell()
            ' Each shared name got an entry when it was first seen in the loop above, so its
            ' pooled values are found here.
            If paramValuesDict.ContainsKey(thePName) Then
                ' Các giá trị đã gặp của param này
                comboValue.Items.AddRange(paramValuesDict(thePName).OrderBy(Function(v) v).ToArray())
                comboValue.Sorted = True
                comboValue.DisplayStyle = DataGridViewComboBoxDisplayStyle.DropDownButton
                ' The drop-down button appears only on the current cell, which keeps the other
                ' rows uncluttered.
                comboValue.DisplayStyleForCurrentCellOnly = True
            End If

            Dim rowIndex As Integer = gridParam.Rows.Add()
            gridParam.Rows(rowIndex).Cells(0).Value = thePName
            ' Mặc định toán tử là Equals
            gridParam.Rows(rowIndex).Cells(1).Value = rm.GetString("Operator_Equals")
            ' Swapping in a fresh cell gives each row its own item list of that parameter's
            ' values, in place of the column's shared template.
            gridParam.Rows(rowIndex).Cells(2) = comboValue
        Next
    End Sub

    ''' <summary>
    ''' Copies the first set so the caller's sets are not changed. An empty list gives an empty set,
    ''' and a single set comes back as a copy.
    ''' </summary>
    Private Function IntersectHashSets(list As List(Of HashSet(Of String))) As HashSet(Of String)
        If list.Count = 0 Then Return New HashSet(Of String)()
        Dim result As New HashSet(Of String)(list(0))
        For i As Integer = 1 To list.Count - 1
            result.IntersectWith(list(i))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Switching the editing combo in the value column to DropDown lets the user type a value that
    ''' is not in the list.
    ''' </summary>
    Private Sub gridParam_EditingControlShowing(sender As Object, e As DataGridViewEditingControlShowingEventArgs)
        Dim col As Integer = gridParam.CurrentCell.ColumnIndex
        If col = 2 AndAlso TypeOf e.Control Is ComboBox Then
            Dim cbo = CType(e.Control, ComboBox)
            cbo.DropDownStyle = ComboBoxStyle.DropDown
        End If
    End Sub

    Private Sub gridParam_CellValidating(sender As Object, e As DataGridViewCellValidatingEventArgs)
        ' A combo cell accepts only values among its items, so a typed value joins the row's items
        ' before it is committed.
        Dim cell = TryCast(gridParam.Rows(e.RowIndex).Cells(e.ColumnIndex), DataGridViewComboBoxCell)
        Dim typed = TryCast(e.FormattedValue, String)
        ' Only the value column is extended, and a typed value is added to that row's item list
        ' only once.
        If e.ColumnIndex = 2 AndAlso cell IsNot Nothing AndAlso Not String.IsNullOrEmpty(typed) AndAlso Not cell.Items.Contains(typed) Then
            cell.Items.Add(typed)
        End If
    End Sub

End Class

''' <summary>
''' Holds one grid row as read by FilterParams; OperatorType holds the internal operator name taken
''' from OperatorMap, not the displayed label.
''' </summary>
Public Class FilterCondition
    Public Property ParamName As String
    Public Property OperatorType As String
    Public Property Value As String
End Class
