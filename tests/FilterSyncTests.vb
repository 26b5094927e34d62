Imports GarveDex
Imports System.Reflection
Imports DrawingColor = System.Drawing.Color

Public Class FilterSyncTests

    ''' <summary>
    ''' Ids follow adding order from 1000: filters 給水管 1000, 排水管 1001 and 消防管 1002, the solid
    ''' pattern 1003, templates B 樣板 1004 and A 樣板 1005, and the active plan 1F 1006.
    ''' </summary>
    Private Shared Function SyncApp() As UIApplication
        Dim doc As New Document()
        For Each name In {"給水管", "排水管", "消防管"}
            doc.AddElement(New ParameterFilterElement With {.Name = name})
        Next
        doc.AddElement(New FillPatternElement With {.Name = "實體", .Pattern = New FillPattern With {.IsSolidFill = True}})
        doc.AddElement(New ViewPlan With {.Name = "B 樣板", .IsTemplate = True})
        doc.AddElement(New ViewPlan With {.Name = "A 樣板", .IsTemplate = True})
        doc.ActiveView = doc.AddElement(New ViewPlan With {.Name = "1F"})
        ' A 樣板 starts with filter 1002 hidden, with line colour 1,2,3, fill colour 4,5,6 and
        ' halftone on. This lets the tests tell kept, replaced and loaded filters apart.
        Using t As New Transaction(doc, "setup")
            t.Start()
            Dim withFilter = Template(doc, "A 樣板")
            withFilter.AddFilter(New ElementId(1002))
            withFilter.SetFilterVisibility(New ElementId(1002), False)
            withFilter.SetFilterOverrides(New ElementId(1002), New OverrideGraphicSettings().SetProjectionLineColor(New Color(1, 2, 3)).
                SetSurfaceForegroundPatternColor(New Color(4, 5, 6)).SetHalftone(True))
            t.Commit()
        End Using
        Return NewApp(doc)
    End Function

    Private Shared Function Template(doc As Document, name As String) As Autodesk.Revit.DB.View
        ' Returns Nothing when no view has the name, which the delete test relies on.
        Return doc.Elements.OfType(Of Autodesk.Revit.DB.View)().FirstOrDefault(Function(v) v.Name = name)
    End Function

    Private Shared Sub Tick(list As CheckedListBox, name As String)
        list.SetItemChecked(list.Items.IndexOf(name), True)
        ' Lets the form handle the check before the caller reads the grid.
        Application.DoEvents()
    End Sub

    Private Shared Function Rows(grid As DataGridView) As List(Of String)
        ' Gives one string per row of name, visibility, line colour and halftone. An unset line
        ' colour prints as nothing, hence the double space.
        Return grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) $"{r.Cells("Name").Value} {r.Cells("Visible").Value} {r.Cells("LineColor").Value} {r.Cells("Halftone").Value}").ToList()
    End Function

    <Fact>
    Public Sub All_replaces_the_template_filters_with_the_rows_in_order()
        Dim app = SyncApp()
        OnForm(Of FrmFilterSync)(
            Sub(f)
                Dim filters = Field(Of CheckedListBox)(f, "lstFilters")
                ' The template list is sorted by name and holds only templates, not 1F.
                Assert.Equal({"B 樣板", "A 樣板"}.OrderBy(Function(x) x), Field(Of CheckedListBox)(f, "lstViewTemplates").Items.Cast(Of String)())
                Tick(filters, "給水管")
                Tick(filters, "排水管")
                Dim grid = Field(Of DataGridView)(f, "dgvFilterProps")
                ' Each ticked filter adds a row that is visible and not halftone, with no line
                ' colour.
                Assert.Equal({"給水管 True  False", "排水管 True  False"}, Rows(grid))
                ' The line colour cell opens the colour dialog.
                OnDialog(Of ColorDialog)(Sub(dialog, window)
                                             ' This step is queued before the click that opens the
                                             ' dialog modally, and it answers with pure red.
                                             dialog.Color = DrawingColor.FromArgb(255, 0, 0)
                                             Find(Of Button)(window, "OK").PerformClick()
                                         End Sub)
                ' The cell click handler is called directly for the LineColor column of row 1,
                ' 排水管, which then gets red.
                GetType(FrmFilterSync).GetMethod("dgvFilterProps_CellClick", BindingFlags.NonPublic Or BindingFlags.Instance).
                    Invoke(f, {grid, New DataGridViewCellEventArgs(grid.Columns("LineColor").Index, 1)})
                grid.ClearSelection()
                grid.Rows(1).Selected = True
                ' Moving row 1 up puts 排水管 before 給水管.
                Field(Of Button)(f, "btnRowUp").PerformClick()
                Tick(Field(Of CheckedListBox)(f, "lstViewTemplates"), "A 樣板")
                ' Option 2 is the one that replaces a template's filters with the rows.
                Field(Of ComboBox)(f, "cmbOverwriteOpt").SelectedIndex = 2
                Field(Of Button)(f, "btnApply").PerformClick()
            End Sub)
        ' Queued behind the window's step, so it checks the text of the box that Apply shows.
        OnMessageBox(Sub(text) Assert.Equal(Strings("FrmFilterSync_ApplyDone"), text))
        Assert.Equal(Result.Succeeded, Run(New CmdFilterSync(), app).Result)

        Dim a = Template(app.ActiveUIDocument.Document, "A 樣板")
        ' Only the two rows remain, in row order, so 1002 is gone.
        Assert.Equal({1001, 1000}, a.GetFilters().Select(Function(id) id.IntegerValue))
        Dim first = a.GetFilterOverrides(New ElementId(1001))
        Assert.Equal("RGB(255,0,0)", first.ProjectionLineColor.ToString())
        ' No fill colour was picked, so none is set, and the row's visibility applies.
        Assert.Null(first.SurfaceForegroundPatternColor)
        Assert.True(a.GetFilterVisibility(New ElementId(1001)))
        ' No line colour was picked for 給水管.
        Assert.Null(a.GetFilterOverrides(New ElementId(1000)).ProjectionLineColor)
    End Sub

    <Fact>
    Public Sub None_keeps_existing_filters_and_no_template_warns()
        Dim app = SyncApp()
        OnForm(Of FrmFilterSync)(
            Sub(f)
                Tick(Field(Of CheckedListBox)(f, "lstFilters"), "給水管")
                ' With no template ticked, Apply shows the warning and leaves the document
                ' unchanged.
                Field(Of Button)(f, "btnApply").PerformClick()
                Dim warning = Field(Of Label)(f, "lblWarning")
                Assert.True(warning.Visible)
                Assert.Equal(Strings("FrmFilterSync_Warning_SelectTarget"), warning.Text)
                Assert.Equal({1002}, Template(app.ActiveUIDocument.Document, "A 樣板").GetFilters().Select(Function(id) id.IntegerValue))
                Tick(Field(Of CheckedListBox)(f, "lstViewTemplates"), "A 樣板")
                ' With the default option, the new filter is added after the ones already there.
                Field(Of Button)(f, "btnApply").PerformClick()
            End Sub)
        OnMessageBox(Sub(text) Return)
        Run(New CmdFilterSync(), app)
        ' 1002 stays first and 1000 follows it.
        Assert.Equal({1002, 1000}, Template(app.ActiveUIDocument.Document, "A 樣板").GetFilters().Select(Function(id) id.IntegerValue))
    End Sub

    <Fact>
    Public Sub Load_reads_a_template_back_and_delete_removes_one()
        Dim app = SyncApp()
        Dim doc = app.ActiveUIDocument.Document
        OnForm(Of FrmFilterSync)(
            Sub(f)
                ' Loading with no template ticked only shows the one-template message.
                Field(Of Button)(f, "btnLoadFromTemplate").PerformClick()
            End Sub)
        OnMessageBox(Sub(text) Assert.Equal(Strings("FrmFilterSync_OnlyOneTemplate"), text))
        OnForm(Of FrmFilterSync)(
            Sub(f)
                Dim templates = Field(Of CheckedListBox)(f, "lstViewTemplates")
                Tick(templates, "A 樣板")
                Field(Of Button)(f, "btnLoadFromTemplate").PerformClick()
                Dim grid = Field(Of DataGridView)(f, "dgvFilterProps")
                ' Loading reads each filter of the template back into a row. Here 消防管 comes back
                ' hidden, with line colour 1,2,3 and halftone on, and it is ticked in the filter
                ' list.
                Assert.Equal({"消防管 False Color [A=255, R=1, G=2, B=3] True"}, Rows(grid))
                ' The fill colour comes back in its own column, as a drawing colour.
                Assert.Equal(DrawingColor.FromArgb(4, 5, 6), grid.Rows(0).Cells("FillColor").Value)
                Assert.Equal({"消防管"}, Field(Of CheckedListBox)(f, "lstFilters").CheckedItems.Cast(Of String)())

                ' Unticking A first leaves B as the only target of Delete.
                templates.SetItemChecked(templates.Items.IndexOf("A 樣板"), False)
                Tick(templates, "B 樣板")
                Field(Of Button)(f, "btnDeleteViewTemplate").PerformClick()
                ' The deleted template leaves the list at once.
                Assert.Equal({"A 樣板"}, templates.Items.Cast(Of String)())
                f.Close()
            End Sub)
        Run(New CmdFilterSync(), app)
        ' The template is also gone from the document, while A stays.
        Assert.Null(Template(doc, "B 樣板"))
        Assert.NotNull(Template(doc, "A 樣板"))
    End Sub

End Class
