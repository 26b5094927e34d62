' Presents a Revit dialog that copies view filters and their graphic overrides onto one or more
' checked view templates. At construction it builds the controls with DPI scaling, reads filter
' elements and view templates from the active document into allFilters and allViewTemplates, and
' only then wires the events. Checking filters in the left list changes selectedFltInfos, which
' drives the rows of the middle grid where enable, visibility, colours and halftone are edited; a
' single template's existing filters can also be loaded into the grid. Apply writes the grid to
' every checked template inside one transaction using the chosen overwrite mode, and grid row
' order sets the order in which filters are added.
Imports Autodesk.Revit.DB
Imports System.Resources
Imports Color = System.Drawing.Color

Partial Public Class FrmFilterSync
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Every ParameterFilterElement in the document as name/Id pairs; list item text is mapped back
    ''' to an Id through this list by name, taking the first match.
    ''' </summary>
    Private allFilters As New List(Of DravavanFilterInfo)()
    ''' <summary>
    ''' Filters currently checked, in the order they were checked; RefreshFilterPropsTable builds
    ''' grid rows in this order and ApplyFilters resolves grid names through it, so a row whose name
    ''' is not here is skipped on apply.
    ''' </summary>
    Private selectedFltInfos As New List(Of DravavanFilterInfo)()
    ''' <summary>
    ''' All view templates, sorted by name at load; DeleteCheckedViewTemplates removes deleted
    ''' entries so later name lookups don't return Ids of deleted elements.
    ''' </summary>
    Private allViewTemplates As New List(Of DravavanViewTemplateInfo)()
    ''' <summary>
    ''' Rebuilt from the checked template items at the start of each Apply and only read inside
    ''' ApplyFilters.
    ''' </summary>
    Private selectedViewTemplates As New List(Of DravavanViewTemplateInfo)()
    Private uiapp As Autodesk.Revit.UI.UIApplication
    ''' <summary>
    ''' True while LoadFromViewTemplate sets list checks itself; FilterCheckedChanged returns early
    ''' while it is set, so it neither changes selectedFltInfos nor queues a grid refresh during the
    ''' load.
    ''' </summary>
    Private isBatchLoading As Boolean = False
    ''' <summary>
    ''' Every visible string comes from the GarveDex.Strings resources of this assembly, so it must
    ''' be created before BuildUi and InitFilterDataGridView read their labels.
    ''' </summary>
    Private rm As ResourceManager

    ' Init form
    Public Sub New(app As Autodesk.Revit.UI.UIApplication)
        uiapp = app
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Dim scale As Single = 1.0
        Try
            ' If the DPI query throws, scale stays 1.0 and the form uses its base pixel sizes; at
            ' a scale of 1.5 the size set below becomes 1800 by 975.
            scale = DpiUtil.GetDpiScale(Me)
        Catch
        End Try
        rm = New ResourceManager("GarveDex.Strings", GetType(FrmFilterSync).Assembly)

        ' Title
        Me.Text = rm.GetString("FrmFilterSync_Title")
        Me.Font = New Font("Segoe UI", 11.25F, FontStyle.Regular)
        Me.BackColor = Color.FromArgb(245, 247, 250)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Width = CInt(1200 * scale)
        Me.Height = CInt(650 * scale)
        Me.StartPosition = FormStartPosition.CenterScreen

        ' ---- Load ColorPicker preferences from Settings ----
        Try
            ' Restores the colour dialog's custom swatches saved by an earlier pick; an exception
            ' while reading settings leaves customColors Nothing and the picker then opens without
            ' them.
            If My.Settings.CustomColors IsNot Nothing Then
                customColors = My.Settings.CustomColors
            End If
        Catch
            customColors = Nothing
        End Try

        ' customColors and lastPickColor are declared lower in the class, but their initialisers
        ' run before this constructor body, so the values assigned here are kept.
        If My.Settings.LastPickColor <> Color.Empty Then
            lastPickColor = My.Settings.LastPickColor
        End If
        ' -----------------------------------------------------

        BuildUi(scale)
        ' The grid's columns must exist before any row is added; the grid stays empty until a
        ' filter is checked or a template is loaded.
        InitFilterDataGridView(scale)
        LoadFilters()        ' Filters: list only, DataGridView empty at startup
        LoadViewTemplates()
        ' Events are wired after both lists are filled, so populating the lists raises no
        ' ItemCheck or TextChanged handlers.
        InitUiEvents()
    End Sub

    Private Sub BuildUi(scale As Single)
        ' All positions are base pixel values multiplied by scale; at scale 1 the grid starts at
        ' 24 + 200 + 32 = 256 and the template column at 256 + 520 + 64 = 840.
        Dim margin = CInt(24 * scale)
        Dim leftX = margin
        Dim midSpace = CInt(200 * scale)
        Dim colGap = CInt(32 * scale)

        ' --- Left: Filters ---
        Dim lblFilters As New Label With {.Text = rm.GetString("FrmFilterSync_FilterLabel"), .Left = leftX, .Top = margin, .AutoSize = True}
        txtFilterSearch = New TextBox With {.Left = leftX, .Top = margin + CInt(26 * scale), .Width = midSpace}
        txtFilterSearch.Text = "" ' Clear search box
        ' CheckOnClick makes a single click toggle the check, which raises ItemCheck and through
        ' it the grid refresh.
        lstFilters = New CheckedListBox With {.Left = leftX, .Top = margin + CInt(58 * scale), .Width = midSpace, .Height = CInt(360 * scale), .CheckOnClick = True}

        ' --- Middle: DataGridView props ---
        Dim dgvLeft = leftX + midSpace + colGap
        dgvFilterProps = New DataGridView With {.Left = dgvLeft, .Top = margin, .Width = CInt(520 * scale), .Height = CInt(435 * scale),
            .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .RowHeadersVisible = False,
            .ColumnHeadersHeight = CInt(32 * scale), .Font = New Drawing.Font("Segoe UI", 10.0F),
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False, .EnableHeadersVisualStyles = False,
            .BackgroundColor = Color.WhiteSmoke}
        ' Ensure no sorting arrows appear in headers
        AddHandler dgvFilterProps.ColumnAdded, Sub(s, e) e.Column.SortMode = DataGridViewColumnSortMode.NotSortable
        ' The arrow buttons sit just right of the grid and reorder its rows; order matters because
        ' ApplyFilters adds filters to a template in grid order.
        btnRowUp = New Button With {.Text = "▲", .Left = dgvLeft + dgvFilterProps.Width + CInt(10 * scale),
            .Top = margin + CInt(20 * scale), .Width = CInt(32 * scale), .Height = CInt(36 * scale)}
        btnRowDown = New Button With {.Text = "▼", .Left = dgvLeft + dgvFilterProps.Width + CInt(10 * scale),
            .Top = margin + CInt(20 * scale + 46 * scale), .Width = CInt(32 * scale), .Height = CInt(36 * scale)}

        ' --- Right: View Template ---
        Dim rightBase = dgvLeft + dgvFilterProps.Width + CInt(64 * scale)
        Dim lblViewTemplates As New Label With {.Text = rm.GetString("FrmFilterSync_ViewTemplateLabel"), .Left = rightBase, .Top = margin, .AutoSize = True}
        txtViewTemplateSearch = New TextBox With {.Left = rightBase, .Top = margin + CInt(26 * scale), .Width = midSpace - CInt(8 * scale)}
        txtViewTemplateSearch.Text = "" ' Clear search box
        lstViewTemplates = New CheckedListBox With {.Left = rightBase, .Top = margin + CInt(58 * scale), .Width = midSpace, .Height = CInt(360 * scale), .CheckOnClick = True}
        ' This button deletes checked templates from the document at once, in its own transaction,
        ' independently of Apply.
        btnDeleteViewTemplate = New Button With {.Text = rm.GetString("FrmFilterSync_DeleteTemplate"), .Left = rightBase + midSpace + CInt(10 * scale), .Top = margin + CInt(58 * scale), .Width = CInt(90 * scale), .Height = CInt(36 * scale), .BackColor = Color.FromArgb(225, 56, 56), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        btnDeleteViewTemplate.FlatAppearance.BorderSize = 0
        btnLoadFromTemplate = New Button With {.Text = rm.GetString("FrmFilterSync_LoadTemplate"), .Left = rightBase + midSpace + CInt(10 * scale), .Top = margin + CInt(104 * scale), .Width = CInt(90 * scale), .Height = CInt(36 * scale), .BackColor = Color.FromArgb(38, 120, 255), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        btnLoadFromTemplate.FlatAppearance.BorderSize = 0

        ' --- Bottom Controls ---
        ' Thêm khoảng cách giữa bảng/filters/viewTemplate/buttons và dropdown overwrite/apply button 
        Dim dgvAreaBottom = margin + CInt(410 * scale)
        Dim comboY = dgvAreaBottom + CInt(32 * scale) ' extra spacing
        Dim applyY = comboY + CInt(58 * scale) ' Move apply button further down
        Dim lblOverwrite As New Label With {.Text = rm.GetString("FrmFilterSync_OverwriteLabel"), .Left = leftX, .Top = comboY + 3, .AutoSize = True}
        cmbOverwriteOpt = New ComboBox With {.Left = leftX + CInt(90 * scale), .Top = comboY, .Width = CInt(120 * scale), .DropDownStyle = ComboBoxStyle.DropDownList}
        ' Item order is meaningful: ApplyFilters reads SelectedIndex, where 0 adds only missing
        ' filters, 1 also removes and re-adds filters already on the template, and 2 clears the
        ' template's filters first.
        cmbOverwriteOpt.Items.AddRange({rm.GetString("FrmFilterSync_Overwrite_None"), rm.GetString("FrmFilterSync_Overwrite_Duplicate"), rm.GetString("FrmFilterSync_Overwrite_All")})
        cmbOverwriteOpt.SelectedIndex = 0 ' Default "None"
        ' Apply and Cancel are placed from the form width set in the constructor, so Me.Width must
        ' be assigned before BuildUi runs; at width 1200 Apply's left edge is 930.
        btnApply = New Button With {.Text = rm.GetString("FrmFilterSync_Apply"), .Left = Me.Width - CInt(270 * scale), .Top = applyY, .Width = CInt(120 * scale), .Height = CInt(40 * scale), .BackColor = Color.FromArgb(0, 120, 215), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        btnApply.FlatAppearance.BorderSize = 0

        btnCancel = New Button With {.Text = rm.GetString("FrmFilterSync_Cancel"), .Left = Me.Width - CInt(130 * scale), .Top = applyY, .Width = CInt(100 * scale), .Height = CInt(40 * scale), .BackColor = Color.LightGray, .ForeColor = Color.Black, .FlatStyle = FlatStyle.Flat}
        btnCancel.FlatAppearance.BorderSize = 0

        ' Hidden until ApplyFilters finds no checked template; it shares the Apply row on the
        ' left.
        lblWarning = New Label With {.Left = leftX, .Top = applyY, .Width = CInt(600 * scale), .Height = CInt(38 * scale), .ForeColor = Color.Red, .Font = New Drawing.Font("Segoe UI", 10.0F, Drawing.FontStyle.Bold), .Text = "", .Visible = False}

        ' Add a guide overwrite option, below the dropdown
        Dim overwriteLegend As New Label With {
            .AutoSize = True,
            .Left = cmbOverwriteOpt.Left,
            .Top = CInt(cmbOverwriteOpt.Bottom + 20 * scale), ' Small gap
            .Font = New Drawing.Font("Segoe UI", 9.0F),
            .ForeColor = Color.Gray
            }
        With overwriteLegend
            .Text = rm.GetString("FrmFilterSync_Hint_None") & vbCrLf &
                    rm.GetString("FrmFilterSync_Hint_Duplicate") & vbCrLf &
                    rm.GetString("FrmFilterSync_Hint_All")
        End With

        ' The labels and the legend are locals, reachable afterwards only through Controls.
        Controls.AddRange({
        lblFilters, txtFilterSearch, lstFilters, dgvFilterProps, btnRowUp, btnRowDown,
        lblViewTemplates, txtViewTemplateSearch, lstViewTemplates, btnDeleteViewTemplate, btnLoadFromTemplate,
        lblOverwrite, cmbOverwriteOpt, btnApply, btnCancel, lblWarning, overwriteLegend
        })

        ' Cancel only closes the form; the document is changed only by Apply or the delete button.
        AddHandler btnCancel.Click, Sub() Me.Close()
    End Sub

    ' --- Wire UI events ---
    Private Sub InitUiEvents()
        ' Both search boxes rebuild their lists on every keystroke.
        AddHandler txtFilterSearch.TextChanged, AddressOf FilterSearchChanged
        AddHandler txtViewTemplateSearch.TextChanged, AddressOf ViewTemplateSearchChanged
        ' ItemCheck fires before the item's checked state changes, which is why
        ' FilterCheckedChanged reads e.NewValue and defers the grid refresh.
        AddHandler lstFilters.ItemCheck, AddressOf FilterCheckedChanged
        AddHandler btnApply.Click, AddressOf ApplyFilters
        AddHandler btnRowUp.Click, AddressOf RowMoveUp
        AddHandler btnRowDown.Click, AddressOf RowMoveDown
        AddHandler btnDeleteViewTemplate.Click, AddressOf DeleteCheckedViewTemplates
        AddHandler btnLoadFromTemplate.Click, AddressOf LoadFromViewTemplate
        AddHandler dgvFilterProps.CellClick, AddressOf dgvFilterProps_CellClick
        AddHandler dgvFilterProps.CellFormatting, AddressOf dgvFilterProps_CellFormatting
    End Sub

    ' --- DataGridView columns ---
    Private Sub InitFilterDataGridView(scale As Single)
        ' These column names are the keys used by every cell lookup in this class (refresh, apply,
        ' formatting, colour click), so renaming one means changing those string literals too.
        dgvFilterProps.Columns.Clear()
        dgvFilterProps.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Name", .HeaderText = rm.GetString("FrmFilterSync_DGV_Name"), .Width = CInt(140 * scale), .ReadOnly = True})
        dgvFilterProps.Columns.Add(New DataGridViewCheckBoxColumn With {.Name = "Enable", .HeaderText = rm.GetString("FrmFilterSync_DGV_Enable"), .Width = CInt(60 * scale)})
        dgvFilterProps.Columns.Add(New DataGridViewCheckBoxColumn With {.Name = "Visible", .HeaderText = rm.GetString("FrmFilterSync_DGV_Visible"), .Width = CInt(60 * scale)})

        Dim colLine As New DataGridViewTextBoxColumn With {.Name = "LineColor", .HeaderText = rm.GetString("FrmFilterSync_DGV_LineColor"), .Width = CInt(90 * scale)}
        ' ValueType Color lets the cell hold a System.Drawing.Color; its text is never shown
        ' because CellFormatting blanks it and paints the background instead.
        colLine.ValueType = GetType(Color)
        dgvFilterProps.Columns.Add(colLine)

        Dim colFill As New DataGridViewTextBoxColumn With {.Name = "FillColor", .HeaderText = rm.GetString("FrmFilterSync_DGV_FillColor"), .Width = CInt(90 * scale)}
        colFill.ValueType = GetType(Color)
        dgvFilterProps.Columns.Add(colFill)

        dgvFilterProps.Columns.Add(New DataGridViewCheckBoxColumn With {.Name = "Halftone", .HeaderText = rm.GetString("FrmFilterSync_DGV_Halftone"), .Width = CInt(60 * scale)})
    End Sub

    ' Paint color cells with their color, no text
    Private Sub dgvFilterProps_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        ' Runs for every painted cell; only the two colour columns are altered, the rest format
        ' normally.
        Dim colName As String = dgvFilterProps.Columns(e.ColumnIndex).Name
        If colName = "LineColor" OrElse colName = "FillColor" Then
            ' Nothing, DBNull and Color.Empty all mean no override and show as a plain white cell;
            ' ApplyFilters treats Nothing and Color.Empty the same way, setting no colour.
            If e.Value Is Nothing OrElse e.Value Is DBNull.Value Then
                e.CellStyle.BackColor = Color.White
                e.CellStyle.SelectionBackColor = Color.White
                e.CellStyle.ForeColor = Color.Black
                e.CellStyle.SelectionForeColor = Color.Black
                e.Value = ""
            ElseIf TypeOf e.Value Is Color Then
                Dim c As Color = CType(e.Value, Color)
                If c = Color.Empty Then
                    e.CellStyle.BackColor = Color.White
                    e.CellStyle.SelectionBackColor = Color.White
                    e.CellStyle.ForeColor = Color.Black
                    e.CellStyle.SelectionForeColor = Color.Black
                    e.Value = ""
                Else
                    e.CellStyle.BackColor = c
                    e.CellStyle.SelectionBackColor = c
                    ' Weighted luminance picks a contrasting text colour; for RGB 200, 30, 30 it
                    ' gives 59.8 + 17.61 + 3.42 = 80.83, below 128, so white is used.
                    Dim brightness As Double = c.R * 0.299 + c.G * 0.587 + c.B * 0.114
                    e.CellStyle.ForeColor = If(brightness < 128, Color.White, Color.Black)
                    e.CellStyle.SelectionForeColor = e.CellStyle.ForeColor
                    ' Only the formatted display value is replaced; the cell keeps its stored
                    ' Color for ApplyFilters.
                    e.Value = ""
                End If
            End If
        End If
    End Sub

    ' Pick a color for LineColor/FillColor cells
    Private Sub dgvFilterProps_CellClick(sender As Object, e As DataGridViewCellEventArgs)
        ' Header clicks report RowIndex -1 and are ignored.
        If e.RowIndex < 0 Then Return
        Dim colName As String = dgvFilterProps.Columns(e.ColumnIndex).Name
        If colName = "LineColor" OrElse colName = "FillColor" Then
            Using dlg As New ColorDialog()
                Dim initColor As Color = Color.White
                dlg.FullOpen = True
                ' The dialog opens on the cell's own colour if it holds one, else on the last
                ' colour picked in any session, else on white.
                If dgvFilterProps.Rows(e.RowIndex).Cells(e.ColumnIndex).Value IsNot Nothing AndAlso TypeOf dgvFilterProps.Rows(e.RowIndex).Cells(e.ColumnIndex).Value Is Color Then
                    initColor = CType(dgvFilterProps.Rows(e.RowIndex).Cells(e.ColumnIndex).Value, Color)
                ElseIf lastPickColor <> Color.Empty Then
                    initColor = lastPickColor
                End If
                dlg.Color = initColor
                If customColors IsNot Nothing Then
                    ' Assigning the stored swatches is wrapped so an exception only drops them
                    ' instead of blocking the picker.
                    Try
                        dlg.CustomColors = customColors
                    Catch
                    End Try
                End If
                ' Cancelling the dialog leaves the cell unchanged and saves nothing.
                If dlg.ShowDialog() = DialogResult.OK Then
                    dgvFilterProps.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = dlg.Color
                    ' Settings are saved at once so the swatches and last colour carry over to the
                    ' next time the form opens; a save failure is ignored and the cell still keeps
                    ' the new colour.
                    Try
                        customColors = dlg.CustomColors
                        My.Settings.CustomColors = customColors
                        My.Settings.LastPickColor = dlg.Color
                        lastPickColor = dlg.Color
                        My.Settings.Save()
                    Catch
                    End Try
                End If
            End Using
        End If
    End Sub

    ' --- Sync checklist props & table ---
    Private Sub LoadFilters()
        ' Filters are read in collector order; unlike templates they are not sorted.
        allFilters.Clear()
        Dim doc As Document = uiapp.ActiveUIDocument.Document

        For Each f As Element In New FilteredElementCollector(doc).OfClass(GetType(ParameterFilterElement)).ToElements()
            allFilters.Add(New DravavanFilterInfo() With {.Name = f.Name, .Id = f.Id})
        Next
        RefreshFilterList()
    End Sub

    Private Sub RefreshFilterList()
        ' Items are added unchecked, and the item text is the only link back to allFilters.
        lstFilters.Items.Clear()
        For Each flt In allFilters
            lstFilters.Items.Add(flt.Name, False)
        Next
    End Sub

    Private Sub LoadViewTemplates()
        allViewTemplates.Clear()
        Dim doc As Document = uiapp.ActiveUIDocument.Document

        ' Collect all view templates and sort them alphabetically
        Dim templates = (New FilteredElementCollector(doc).OfClass(GetType(View)).ToElements().OfType(Of View)().Where(Function(v) v.IsTemplate).OrderBy(Function(v) v.Name))

        ' Only views with IsTemplate set are kept, ordered by Name, so list positions match
        ' allViewTemplates until a search narrows the list.
        For Each v In templates
            allViewTemplates.Add(New DravavanViewTemplateInfo() With {
            .Name = v.Name,
            .Id = v.Id
        })
        Next

        RefreshViewTemplateList()
    End Sub


    Private Sub RefreshViewTemplateList()
        lstViewTemplates.Items.Clear()
        For Each vt In allViewTemplates
            lstViewTemplates.Items.Add(vt.Name, False)
        Next
    End Sub
    ' --- UI Events ---

    ' Delete view template, only CheckedItems supported
    Private Sub DeleteCheckedViewTemplates(sender As Object, e As EventArgs)
        Dim doc As Document = uiapp.ActiveUIDocument.Document
        Dim itemsToDelete As New List(Of Integer)()
        Dim idsToDelete As New List(Of ElementId)()

        ' Indices are those of the list as currently shown, which the template search may have
        ' narrowed; each checked item's name maps it back to an Id.
        For i = 0 To lstViewTemplates.Items.Count - 1
            If lstViewTemplates.GetItemChecked(i) Then
                Dim tmplName As String = lstViewTemplates.Items(i).ToString()
                Dim tmplInfo As DravavanViewTemplateInfo = allViewTemplates.FirstOrDefault(Function(x) x.Name = tmplName)
                If tmplInfo IsNot Nothing Then
                    idsToDelete.Add(tmplInfo.Id)
                End If
                ' The index is recorded even when no Id matched, so the item still leaves the
                ' list; with checked indices 1 and 3, index 3 is removed before 1, while the
                ' reverse would shift the item at 3 to 2.
                itemsToDelete.Add(i)
            End If
        Next

        ' With nothing checked no transaction is opened and the list is left as it is.
        If idsToDelete.Count > 0 Then
            Using t As New Transaction(doc, rm.GetString("FrmFilterSync_DeleteTemplate"))
                t.Start()
                doc.Delete(idsToDelete)
                t.Commit()
            End Using
        End If

        ' Remove from the bottom up to avoid corrupting the list indices.
        For i = itemsToDelete.Count - 1 To 0 Step -1
            lstViewTemplates.Items.RemoveAt(itemsToDelete(i))
        Next
        ' Entries are dropped by Id, so an item whose name found no match leaves allViewTemplates
        ' unchanged.
        allViewTemplates.RemoveAll(Function(vt) idsToDelete.Contains(vt.Id))
    End Sub

    ' Load filters/overrides from Checked ViewTemplate, only first Checked. Show message if more.
    Private Sub LoadFromViewTemplate(sender As Object, e As EventArgs)
        ' Zero and several checked templates both show the same message and change nothing.
        If lstViewTemplates.CheckedItems.Count <> 1 Then
            MessageBox.Show(
            rm.GetString("FrmFilterSync_OnlyOneTemplate"),
            rm.GetString("FrmFilterSync_ViewTemplateLabel"),
            MessageBoxButtons.OK,
            MessageBoxIcon.Information)
            Return
        End If

        Dim tmplName As String = lstViewTemplates.CheckedItems(0).ToString()
        Dim tmplInfo = allViewTemplates.FirstOrDefault(Function(vt) vt.Name = tmplName)
        If tmplInfo Is Nothing Then Return

        Dim doc As Document = uiapp.ActiveUIDocument.Document
        Dim tmpl As View = TryCast(doc.GetElement(tmplInfo.Id), View)
        ' If the stored Id no longer resolves to a View, the grid and the checks are left
        ' untouched.
        If tmpl Is Nothing Then Return

        ' --- Update Filters area ---
        selectedFltInfos.Clear()
        ' The previous selection and rows, including edited colours, are discarded before the
        ' template's filters are loaded.
        dgvFilterProps.Rows.Clear()
        ' Batch mode: avoid triggering CheckedChanged event when toggling checkboxes in the filter list.
        isBatchLoading = True

        ' Unchecking everything first leaves only the template's filters checked after the loop.
        For i = 0 To lstFilters.Items.Count - 1
            lstFilters.SetItemChecked(i, False)
        Next

        ' Filters are taken in the template's own order; an Id that is not in allFilters is
        ' skipped.
        For Each flId As ElementId In tmpl.GetFilters()
            Dim flInfo = allFilters.FirstOrDefault(Function(f) f.Id = flId)
            If flInfo IsNot Nothing Then
                Dim sett = tmpl.GetFilterOverrides(flId)
                Dim lc = Color.Empty, fc = Color.Empty, ht = False

                If sett IsNot Nothing Then
                    Try
                        ' If reading a colour throws, the cell is left empty instead of failing
                        ' the whole load.
                        Dim col As Autodesk.Revit.DB.Color = sett.ProjectionLineColor
                        lc = System.Drawing.Color.FromArgb(col.Red, col.Green, col.Blue)
                    Catch
                        lc = Color.Empty
                    End Try
                    Try
                        ' Only the surface foreground pattern colour maps to the Fill column;
                        ' other override fields are not read.
                        Dim col As Autodesk.Revit.DB.Color = sett.SurfaceForegroundPatternColor
                        fc = System.Drawing.Color.FromArgb(col.Red, col.Green, col.Blue)
                    Catch
                        fc = Color.Empty
                    End Try
                    ht = sett.Halftone
                End If

                selectedFltInfos.Add(flInfo)
                ' Every loaded row starts enabled; a colour cell gets Nothing when no colour was
                ' read, which CellFormatting shows as white.
                dgvFilterProps.Rows.Add(
                 flInfo.Name,
                 True,
                 tmpl.GetFilterVisibility(flId),
                 If(lc <> Color.Empty, lc, Nothing),
                 If(fc <> Color.Empty, fc, Nothing),
                 ht
                 )
                ' The list item is found by name; if the filter search hides that filter no item
                ' is checked, yet the filter is still in selectedFltInfos and the grid.
                For ii = 0 To lstFilters.Items.Count - 1
                    If lstFilters.Items(ii).ToString() = flInfo.Name Then
                        lstFilters.SetItemChecked(ii, True)
                        Exit For
                    End If
                Next
            End If
        Next

        isBatchLoading = False 'Batch mode off, all checkbox handlers works as normal.
        ' Selecting the first row gives the arrow buttons a row to start from.
        dgvFilterProps.ClearSelection()
        If dgvFilterProps.Rows.Count > 0 Then dgvFilterProps.Rows(0).Selected = True
    End Sub

    ''' <summary>
    ''' The list is rebuilt with every item unchecked, and clearing it raises no ItemCheck, so
    ''' selectedFltInfos and the grid keep the filters checked before the search; matching ignores
    ''' case and an empty search shows all filters.
    ''' </summary>
    Private Sub FilterSearchChanged(sender As Object, e As EventArgs)
        Dim txt As String = txtFilterSearch.Text.Trim()
        lstFilters.Items.Clear()
        For Each f In allFilters.Where(Function(x) x.Name.ToLower().Contains(txt.ToLower()))
            lstFilters.Items.Add(f.Name, False)
        Next
    End Sub

    ''' <summary>
    ''' Same rebuild for templates; Apply and Delete read only the checked items of the list as it
    ''' is shown.
    ''' </summary>
    Private Sub ViewTemplateSearchChanged(sender As Object, e As EventArgs)
        Dim txt As String = txtViewTemplateSearch.Text.Trim()
        lstViewTemplates.Items.Clear()
        For Each vt In allViewTemplates.Where(Function(x) x.Name.ToLower().Contains(txt.ToLower()))
            lstViewTemplates.Items.Add(vt.Name, False)
        Next
    End Sub

    Private Sub FilterCheckedChanged(sender As Object, e As ItemCheckEventArgs)
        If isBatchLoading Then Return ' Avoid event recursion in batch
        ' e.Index refers to the list as currently shown, so the name, not the index, identifies
        ' the filter.
        Dim fname As String = lstFilters.Items(e.Index).ToString()
        Dim fltInfo = allFilters.FirstOrDefault(Function(f) f.Name = fname)

        If e.NewValue = CheckState.Checked Then
            ' The Contains check keeps a filter from being listed twice, for example when it is
            ' checked again after a search rebuilt the list.
            If fltInfo IsNot Nothing AndAlso Not selectedFltInfos.Contains(fltInfo) Then
                selectedFltInfos.Add(fltInfo)
            End If
        Else
            If fltInfo IsNot Nothing Then selectedFltInfos.Remove(fltInfo)
        End If

        ' Update the DataGridView after the checkbox state is fully updated
        Me.BeginInvoke(New MethodInvoker(AddressOf RefreshFilterPropsTable))
    End Sub

    ''' <summary>
    ''' Rows are rebuilt from selectedFltInfos, so after any check change the grid order follows the
    ''' order in which filters were selected, replacing an order set with the arrow buttons.
    ''' </summary>
    Private Sub RefreshFilterPropsTable()
        ' Preserve existing user settings in dgvFilterProps before clearing
        Dim userSettings As New Dictionary(Of String, Object())

        ' Save user-defined row settings (ignores new checked rows without settings)
        For Each row As DataGridViewRow In dgvFilterProps.Rows
            ' Settings are keyed by filter name; a row whose filter was just unchecked is saved
            ' here but not added back below.
            Dim filterName = row.Cells("Name").Value.ToString()
            Dim enable = row.Cells("Enable").Value
            Dim visible = row.Cells("Visible").Value
            Dim colLine = row.Cells("LineColor").Value
            Dim colFill = row.Cells("FillColor").Value
            Dim halftone = row.Cells("Halftone").Value
            userSettings(filterName) = {enable, visible, colLine, colFill, halftone}
        Next
        dgvFilterProps.Rows.Clear()

        ' Add checked filters, always keep all actively checked; only defaults for newly-checked items
        For Each fltInfo In selectedFltInfos
            ' Example: with A given a red line colour and B newly checked, A keeps its red and B
            ' starts enabled, visible, without colours and not halftone.
            If userSettings.ContainsKey(fltInfo.Name) Then
                Dim s = userSettings(fltInfo.Name)
                dgvFilterProps.Rows.Add(fltInfo.Name, s(0), s(1), s(2), s(3), s(4))
            Else
                dgvFilterProps.Rows.Add(fltInfo.Name, True, True, Nothing, Nothing, False)
            End If
        Next

        dgvFilterProps.ClearSelection()
        If dgvFilterProps.Rows.Count > 0 Then dgvFilterProps.Rows(0).Selected = True
    End Sub

    ' Helper, get solid fill pattern for Revit doc
    Private Function GetSolidFillId(doc As Document) As ElementId
        ' Returns the first fill pattern element whose pattern is a solid fill, or
        ' InvalidElementId when the document has none; ApplyFilters calls it once per row with a
        ' fill colour, for each template.
        Dim solids = New FilteredElementCollector(doc).OfClass(GetType(FillPatternElement)).Cast(Of FillPatternElement)()
        For Each fp In solids
            Dim pattern = fp.GetFillPattern()
            If pattern IsNot Nothing AndAlso pattern.IsSolidFill Then Return fp.Id
        Next
        Return ElementId.InvalidElementId
    End Function

    ' ColorPicker saving custom colors
    Dim customColors As Integer() = Nothing
    ''' <summary>
    ''' Shared between the constructor, which loads both from settings, and the colour picker, which
    ''' updates and saves them.
    ''' </summary>
    Dim lastPickColor As Color = Color.Empty

    Private Sub ApplyFilters(sender As Object, e As EventArgs)
        ' Only templates checked in the list as currently shown become targets.
        selectedViewTemplates.Clear()

        For i = 0 To lstViewTemplates.Items.Count - 1
            If lstViewTemplates.GetItemChecked(i) Then
                Dim tmplName = lstViewTemplates.Items(i).ToString()
                Dim vtInfo = allViewTemplates.FirstOrDefault(Function(x) x.Name = tmplName)
                If vtInfo IsNot Nothing Then selectedViewTemplates.Add(vtInfo)
            End If
        Next

        ' With no target the warning is shown and the form stays open, so a template can be
        ' checked and Apply pressed again.
        If selectedViewTemplates.Count = 0 Then
            lblWarning.Text = rm.GetString("FrmFilterSync_Warning_SelectTarget")
            lblWarning.Visible = True
            Exit Sub
        End If

        lblWarning.Visible = False
        Dim doc As Document = uiapp.ActiveUIDocument.Document

        ' All target templates are changed in one transaction, committed once after the loop.
        Using t As New Transaction(doc, rm.GetString("FrmFilterSync_Apply"))
            t.Start()
            For Each vtInfo In selectedViewTemplates
                Dim v As View = TryCast(doc.GetElement(vtInfo.Id), View)
                If v Is Nothing Then Continue For

                ' --- Collect filters in dgvFilterProps with Enable == True ---
                Dim flIdsInDgv As New List(Of ElementId)()
                ' Enabled rows are collected in grid order, which is the order AddFilter uses; a
                ' disabled row is never added, but if its filter is already on the template its
                ' overrides are still written below.
                For i = 0 To dgvFilterProps.Rows.Count - 1
                    Dim filterName = dgvFilterProps.Rows(i).Cells("Name").Value.ToString()
                    Dim isEnabled = CBool(dgvFilterProps.Rows(i).Cells("Enable").Value)
                    Dim fltInfo = selectedFltInfos.FirstOrDefault(Function(x) x.Name = filterName)
                    If isEnabled AndAlso fltInfo IsNot Nothing Then
                        flIdsInDgv.Add(fltInfo.Id)
                    End If
                Next

                ' Snapshot of the template's filters before any change, used to decide which grid
                ' filters are new.
                Dim existedFlIds As List(Of ElementId) = v.GetFilters().ToList()

                ' --- Handle Overwrite option ---
                Select Case cmbOverwriteOpt.SelectedIndex
                    ' Example: a template has A and B, and rows A and C are enabled with D
                    ' disabled; All leaves A then C, None adds only C giving A, B, C, and
                    ' Duplicate removes and re-adds A and adds C.
                    Case 2 ' All - Remove all filters on the view, then add all checked (Enable = true)
                        For Each fid In existedFlIds
                            v.RemoveFilter(fid)
                        Next
                        For i = 0 To flIdsInDgv.Count - 1
                            v.AddFilter(flIdsInDgv(i))
                        Next

                    Case Else ' None or Duplicate
                        For i = 0 To flIdsInDgv.Count - 1
                            Dim fid = flIdsInDgv(i)
                            If Not existedFlIds.Contains(fid) Then
                                v.AddFilter(fid)
                            ElseIf cmbOverwriteOpt.SelectedIndex = 1 Then ' Duplicate overwrite option - re-add
                                ' The filter is taken off and put back; its overrides are then
                                ' written below like those of any other row.
                                v.RemoveFilter(fid)
                                v.AddFilter(fid)
                            End If
                        Next
                End Select

                ' --- Apply all views: property/override settings only (never remove filter) ---
                For i = 0 To dgvFilterProps.Rows.Count - 1
                    Dim filterName = dgvFilterProps.Rows(i).Cells("Name").Value.ToString()
                    Dim isVisible = CBool(dgvFilterProps.Rows(i).Cells("Visible").Value)
                    Dim colLineObj = dgvFilterProps.Rows(i).Cells("LineColor").Value
                    Dim colFillObj = dgvFilterProps.Rows(i).Cells("FillColor").Value
                    Dim halftoneVal = CBool(dgvFilterProps.Rows(i).Cells("Halftone").Value)
                    Dim fltInfo = selectedFltInfos.FirstOrDefault(Function(x) x.Name = filterName)
                    If fltInfo Is Nothing Then Continue For

                    ' Overrides can only be set for filters present on the view
                    If v.GetFilters().Contains(fltInfo.Id) Then
                        v.SetFilterVisibility(fltInfo.Id, isVisible)
                        ' A new settings object starts with no overrides, so the template's
                        ' earlier overrides for this filter are replaced by only what the row
                        ' sets: line colour, fill and halftone.
                        Dim overrideSetting As New OverrideGraphicSettings()

                        ' A cell that is Nothing, Color.Empty or not a Color sets no line colour,
                        ' matching how CellFormatting shows it blank.
                        If colLineObj IsNot Nothing AndAlso TypeOf colLineObj Is Color AndAlso CType(colLineObj, Color) <> Color.Empty Then
                            Dim colLine = CType(colLineObj, Color)
                            overrideSetting.SetProjectionLineColor(New Autodesk.Revit.DB.Color(colLine.R, colLine.G, colLine.B))
                        End If
                        If colFillObj IsNot Nothing AndAlso TypeOf colFillObj Is Color AndAlso CType(colFillObj, Color) <> Color.Empty Then
                            Dim colFill = CType(colFillObj, Color)
                            ' The solid pattern makes the fill colour show as a flat fill; if the
                            ' document has none, only the colour is set.
                            Dim solidFillId = GetSolidFillId(doc)
                            If solidFillId <> ElementId.InvalidElementId Then
                                overrideSetting.SetSurfaceForegroundPatternId(solidFillId)
                            End If
                            overrideSetting.SetSurfaceForegroundPatternColor(New Autodesk.Revit.DB.Color(colFill.R, colFill.G, colFill.B))
                        End If
                        ' Halftone is always written, so an unchecked box turns halftone off on
                        ' the template.
                        overrideSetting.SetHalftone(halftoneVal)
                        v.SetFilterOverrides(fltInfo.Id, overrideSetting)
                    End If
                Next
            Next
            t.Commit()
        End Using

        ' The form closes only after the transaction has committed.
        MessageBox.Show(
            rm.GetString("FrmFilterSync_ApplyDone"),
            rm.GetString("FrmFilterSync_ApplyDone_Title"),
            MessageBoxButtons.OK,
            MessageBoxIcon.Information)
        Me.Close()
    End Sub


    ' Move row up
    Private Sub RowMoveUp(sender As Object, e As EventArgs)
        ' With MultiSelect off at most one row is selected; the first row cannot move further up.
        If dgvFilterProps.SelectedRows.Count = 0 Then Return
        Dim i = dgvFilterProps.SelectedRows(0).Index
        If i > 0 Then
            dgvFilterProps.SuspendLayout()
            SwapRows(i, i - 1)
            dgvFilterProps.ClearSelection()
            ' Selection follows the moved values, so repeated clicks keep moving the same filter.
            dgvFilterProps.Rows(i - 1).Selected = True
            dgvFilterProps.ResumeLayout()
        End If
    End Sub

    Private Sub RowMoveDown(sender As Object, e As EventArgs)
        If dgvFilterProps.SelectedRows.Count = 0 Then Return
        Dim i = dgvFilterProps.SelectedRows(0).Index
        ' The last row cannot move further down.
        If i < dgvFilterProps.Rows.Count - 1 Then
            dgvFilterProps.SuspendLayout()
            SwapRows(i, i + 1)
            dgvFilterProps.ClearSelection()
            dgvFilterProps.Rows(i + 1).Selected = True
            dgvFilterProps.ResumeLayout()
        End If
    End Sub

    ''' <summary>
    ''' Cell values are swapped column by column instead of moving row objects, so the Name travels
    ''' with its settings; swapping rows 0 and 1 exchanges all six values.
    ''' </summary>
    Private Sub SwapRows(i As Integer, j As Integer)
        Dim rowI = dgvFilterProps.Rows(i)
        Dim rowJ = dgvFilterProps.Rows(j)
        For col = 0 To dgvFilterProps.Columns.Count - 1
            Dim tmp = rowI.Cells(col).Value
            rowI.Cells(col).Value = rowJ.Cells(col).Value
            rowJ.Cells(col).Value = tmp
        Next
    End Sub

End Class
