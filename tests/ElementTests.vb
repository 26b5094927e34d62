Imports GarveDex
Imports System.Reflection

Public Class ElementFilterTests

    ''' <summary>
    ''' Gives the element its category and two parameters, Comments (as the built-in instance
    ''' comments) and 長度, before adding it, so every element fills both filter columns.
    ''' </summary>
    Private Shared Function Add(Of T As Element)(doc As Document, e As T, category As Category, comment As String, length As Double) As T
        e.Category = category
        e.AddParameter("Comments", comment, BuiltInParameter.ALL_MODEL_INSTANCE_COMMENTS)
        e.AddParameter("長度", length)
        Return doc.AddElement(e)
    End Function

    Private Shared ReadOnly Walls As New Category(BuiltInCategory.OST_Walls, "牆")
    Private Shared ReadOnly Floors As New Category(BuiltInCategory.OST_Floors, "樓板")
    Private Shared ReadOnly Equipment As New Category(BuiltInCategory.OST_MechanicalEquipment, "機械設備")

    ''' <summary>
    ''' Ids follow adding order from 1000: walls 1000 (外牆, 20), 1001 (外牆, 5) and 1002 (內牆, 30),
    ''' floor 1003 (外牆, 25), equipment 1004 (外牆, 50) and a wall type 1005 (外牆, 40).
    ''' </summary>
    Private Shared Function FilterDoc() As Document
        Dim doc As New Document()
        Add(doc, New Wall(), Walls, "外牆", 20)
        Add(doc, New Wall(), Walls, "外牆", 5)
        Add(doc, New Wall(), Walls, "內牆", 30)
        Add(doc, New Floor(), Floors, "外牆", 25)
        Add(doc, New FamilyInstance(), Equipment, "外牆", 50)
        Add(doc, New ElementType(), Walls, "外牆", 40)
        Return doc
    End Function

    ''' <summary>Ticks the named categories as a user does, then fills the rows' operators and values.</summary>
    Private Shared Sub Choose(categories As String(), rows As Dictionary(Of String, (String, String)), Optional ok As Boolean = True)
        ' The step is only queued here and acts when the command shows the filter window, so
        ' Choose must be called before Run.
        OnForm(Of FrmElementFilter)(
            Sub(f)
                Dim tree = Field(Of TreeView)(f, "treeCategory")
                ' The tree shows one node per category in the document, sorted by name.
                Assert.Equal({"樓板", "機械設備", "牆"}.OrderBy(Function(x) x), tree.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text))
                ' Setting Checked from code raises AfterCheck with an unknown action, so the
                ' handler is also called directly with ByMouse, the action a user's click
                ' supplies.
                Dim afterCheck = GetType(FrmElementFilter).GetMethod("treeCategory_AfterCheck", BindingFlags.NonPublic Or BindingFlags.Instance)
                For Each node In tree.Nodes.Cast(Of TreeNode)().Where(Function(n) categories.Contains(n.Text))
                    node.Checked = True
                    afterCheck.Invoke(f, {tree, New TreeViewEventArgs(node, TreeViewAction.ByMouse)})
                Next
                Dim grid = Field(Of DataGridView)(f, "gridParam")
                ' Once a category is ticked, the grid holds one row per parameter, with the
                ' parameter name in column 0.
                If categories.Length > 0 Then Assert.Equal({"Comments", "長度"}, grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells(0).Value)))
                For Each row In grid.Rows.Cast(Of DataGridViewRow)().Where(Function(r) rows.ContainsKey(CStr(r.Cells(0).Value)))
                    Dim wanted = rows(CStr(row.Cells(0).Value))
                    ' Column 1 takes the operator's display text, read from the resources by its
                    ' key.
                    row.Cells(1).Value = Strings(wanted.Item1)
                    ' The value must be one that the combo cell offers before it is set.
                    Assert.Contains(wanted.Item2, DirectCast(row.Cells(2), DataGridViewComboBoxCell).Items.Cast(Of String)())
                    row.Cells(2).Value = wanted.Item2
                Next
                ' Closes the window with OK, or with Cancel when ok is False.
                Field(Of Button)(f, If(ok, "btnOK", "btnCancel")).PerformClick()
            End Sub)
    End Sub

    Private Shared Function Selected(app As UIApplication) As List(Of Integer)
        ' Sorted, so the check does not depend on the order in which the command selects.
        Return app.ActiveUIDocument.Selection.GetElementIds().Select(Function(id) id.IntegerValue).OrderBy(Function(i) i).ToList()
    End Function

    <Fact>
    Public Sub Selects_the_elements_of_the_ticked_categories_that_pass_every_row()
        Dim app = NewApp(FilterDoc())
        ' Worked case: walls and floors ticked, Comments equal to 外牆 and 長度 greater than 5.
        Choose({"牆", "樓板"}, New Dictionary(Of String, (String, String)) From {
               {"Comments", ("Operator_Equals", "外牆")}, {"長度", ("Operator_Greater", "5")}})
        Assert.Equal(Result.Succeeded, Run(New CmdElementFilter(), app).Result)
        ' 1000 (20) and 1003 (25) pass. 1001 fails on a length of exactly 5, 1002 fails on its
        ' comment and 1004 is equipment. The wall type 1005 meets both rows yet is not selected.
        Assert.Equal({1000, 1003}, Selected(app))
    End Sub

    <Fact>
    Public Sub No_category_cancels_and_no_match_or_cancel_leaves_the_selection()
        Dim app = NewApp(FilterDoc())
        ' A known selection, so the later runs can show that they leave it as it is.
        app.ActiveUIDocument.Selection.SetElementIds({New ElementId(1002)})
        ' With no category ticked the grid stays empty, and only OK is clicked.
        Choose({}, New Dictionary(Of String, (String, String)))
        Dim none = Run(New CmdElementFilter(), app)
        ' With no category, the command cancels and prints its message.
        Assert.Equal(Result.Cancelled, none.Result)
        Assert.Contains(Strings("CmdElementFilter_NoCategory"), none.Output)

        ' A value that is no number makes a numeric row match nothing.
        Choose({"牆"}, New Dictionary(Of String, (String, String)) From {{"Comments", ("Operator_Greater", "外牆")}})
        Dim unmatched = Run(New CmdElementFilter(), app)
        Assert.Contains(Strings("CmdElementFilter_ResultNotFound"), unmatched.Output)
        ' The earlier selection of 1002 stays when nothing matches.
        Assert.Equal({1002}, Selected(app))

        ' Cancelling the window still counts as success and leaves the selection alone.
        Choose({"牆"}, New Dictionary(Of String, (String, String)), ok:=False)
        Assert.Equal(Result.Succeeded, Run(New CmdElementFilter(), app).Result)
        Assert.Equal({1002}, Selected(app))
    End Sub

End Class

Public Class ElementCenterTests

    ''' <summary>
    ''' Walls 1000 and 1001 get boxes from 0 to 2 and from 4 to 6 on each axis, and wall 1002 gets
    ''' none. The plans 1F, 2F and 3D become 1003 to 1005.
    ''' </summary>
    Private Shared Function CenterApp() As UIApplication
        Dim doc As New Document()
        For Each corner In {0.0, 4.0}
            doc.AddElement(New Wall With {.Extent = New BoundingBoxXYZ With {.Min = New XYZ(corner, corner, corner), .Max = New XYZ(corner + 2, corner + 2, corner + 2)}})
        Next
        doc.AddElement(New Wall())
        Dim app = NewApp(doc)
        For Each name In {"1F", "2F", "3D"}
            app.ActiveUIDocument.ActiveView = doc.AddElement(New ViewPlan With {.Name = name})
        Next
        ' Elements(3) is the fourth element added, 1F. It ends as the active view after the loop
        ' left 3D active.
        app.ActiveUIDocument.ActiveView = DirectCast(doc.Elements(3), Autodesk.Revit.DB.View)
        Return app
    End Function

    ''' <summary>
    ''' Tip windows that the command leaves open are closed, so they do not carry over into later
    ''' tests.
    ''' </summary>
    Private Shared Sub CloseTips()
        For Each tip In Application.OpenForms.OfType(Of FrmElementCenterTip)().ToList()
            tip.Close()
        Next
    End Sub

    <Fact>
    Public Sub Zooms_the_other_open_views_to_the_selection_scaled_by_half_again()
        Dim app = CenterApp()
        app.ActiveUIDocument.Selection.SetElementIds({New ElementId(1000), New ElementId(1001)})
        Assert.Equal(Result.Succeeded, Run(New CmdElementCenter(), app).Result)
        ' Each open view reports its zoom corners, or "none" when it was never zoomed.
        Dim zooms = app.ActiveUIDocument.GetOpenUIViews().Select(Function(v) If(v.GetZoomCorners() Is Nothing, "none", String.Join(" ", v.GetZoomCorners()))).ToList()
        ' The union box runs from 0 to 6, with centre 3 and half size 3. Scaled by 1.5, the half
        ' size is 4.5, which gives -1.5 to 7.5. The active 1F gets no zoom.
        Assert.Equal({"none", "(-1.5, -1.5, -1.5) (7.5, 7.5, 7.5)", "(-1.5, -1.5, -1.5) (7.5, 7.5, 7.5)"}, zooms)
        CloseTips()
    End Sub

    <Fact>
    Public Sub Esc_cancels_and_an_element_without_a_box_fails()
        Dim app = CenterApp()
        ' An empty pick answer ends the pick as Esc does.
        Assert.Equal(Result.Cancelled, Run(New CmdElementCenter(), app, "").Result)
        ' Picking 1002, the wall without a box, fails with the box message, and no view is zoomed.
        Dim noBox = Run(New CmdElementCenter(), app, "1002")
        Assert.Equal(Result.Failed, noBox.Result)
        Assert.Contains(Strings("CmdElementCenter_BBoxMessage"), noBox.Output)
        Assert.All(app.ActiveUIDocument.GetOpenUIViews(), Sub(v) Assert.Null(v.GetZoomCorners()))
        CloseTips()
    End Sub

End Class
