Imports GarveDex

Public Class GridMarkTests

    ''' <summary>
    ''' The plan's sketch plane sits at height 3, so marks are placed at z = 3. Three graphics
    ''' styles are added after the grids, and two text types unless withTextType is False.
    ''' </summary>
    Private Shared Function GridApp(grids As IEnumerable(Of (String, XYZ, XYZ)), Optional withTextType As Boolean = True) As UIApplication
        Dim doc As New Document()
        Dim plan = doc.AddElement(New ViewPlan With {.Name = "1F",
            .SketchPlane = New SketchPlane(Plane.CreateByNormalAndOrigin(XYZ.BasisZ, New XYZ(0, 0, 3)))})
        doc.ActiveView = plan
        For Each g In grids
            doc.AddElement(New Grid With {.Name = g.Item1, .Curve = Line.CreateBound(g.Item2, g.Item3)})
        Next
        doc.AddElement(New GraphicsStyle With {.Name = "紅 cut", .GraphicsStyleType = GraphicsStyleType.Cut})
        doc.AddElement(New GraphicsStyle With {.Name = "Thin", .GraphicsStyleType = GraphicsStyleType.Projection})
        doc.AddElement(New GraphicsStyle With {.Name = "RED lines", .GraphicsStyleType = GraphicsStyleType.Projection})
        If withTextType Then
            doc.AddElement(New TextNoteType With {.Name = "2.5mm"})
            doc.AddElement(New TextNoteType With {.Name = "3.5mm"})
        End If
        Return NewApp(doc)
    End Function

    ''' <summary>
    ''' B and A are vertical at x = 20 and x = 0. Grid 1 is horizontal at y = 0 from x = -5 to 25,
    ''' so it crosses A at (0, 0) and B at (20, 0), while A and B are parallel and never meet.
    ''' </summary>
    Private Shared ReadOnly ThreeGrids As (String, XYZ, XYZ)() = {
        ("B", New XYZ(20, -10, 0), New XYZ(20, 10, 0)), ("A", New XYZ(0, -10, 0), New XYZ(0, 10, 0)),
        ("1", New XYZ(-5, 0, 0), New XYZ(25, 0, 0))}

    ''' <summary>
    ''' Queued before the command runs. It picks the text type by name in the selection window and
    ''' confirms.
    ''' </summary>
    Private Shared Sub ChooseType(name As String)
        OnForm(Of FrmTextTypeSelect)(Sub(f)
                                         Dim combo = Field(Of ComboBox)(f, "cmbType")
                                         combo.SelectedItem = combo.Items.Cast(Of TextNoteType)().First(Function(t) t.Name = name)
                                         Field(Of Button)(f, "btnOK").PerformClick()
                                     End Sub)
    End Sub

    Private Shared Function InView(Of T As Element)(app As UIApplication) As List(Of T)
        Dim doc = app.ActiveUIDocument.Document
        ' Scoped to the active view, so elements in other views are not counted.
        Return New FilteredElementCollector(doc, doc.ActiveView.Id).OfClass(GetType(T)).Cast(Of T)().ToList()
    End Function

    <Fact>
    Public Sub Marks_each_crossing_and_clear_removes_only_the_marks()
        Dim app = GridApp(ThreeGrids)
        Dim doc = app.ActiveUIDocument.Document
        ChooseType("3.5mm")
        Assert.Equal(Result.Succeeded, Run(New CmdGridIntersection(), app).Result)

        Dim notes = InView(Of TextNote)(app).OrderBy(Function(n) n.Text).ToList()
        ' One note per crossing, named after its two grids with the ◉ prefix.
        Assert.Equal({"◉1-A", "◉1-B"}, notes.Select(Function(n) n.Text))
        Assert.Equal({"(0, 0, 3)", "(20, 0, 3)"}, notes.Select(Function(n) n.Coord.ToString()))
        Assert.All(notes, Sub(n) Assert.Equal("3.5mm", n.TextNoteType().Name))
        Assert.All(notes, Sub(n) Assert.Equal(HorizontalTextAlignment.Center, n.HorizontalAlignment))
        Dim arcs = InView(Of DetailCurve)(app)
        ' Two arcs per crossing, four in all.
        Assert.Equal(4, arcs.Count)
        For Each c In arcs
            Dim arc = Assert.IsType(Of Arc)(c.GeometryCurve)
            ' The radius is in feet. Multiplied by 304.8 it gives 1000 mm, checked to six decimal
            ' places.
            Assert.Equal(1000.0, arc.Radius * 304.8, 6)
            Assert.Contains(arc.Center.ToString(), {"(0, 0, 3)", "(20, 0, 3)"})
            ' The projection style RED lines is used, not Thin and not the cut style.
            Assert.Equal("RED lines", c.LineStyle.Name)
        Next

        ' An unrelated note and arc, and a mark in another view, stay.
        Dim other = doc.AddElement(New ViewPlan With {.Name = "2F"})
        ' The active plan gets a plain note and a half circle of radius 3.28 (about 999.7 mm)
        ' centred at (50, 50, 0), away from both crossings. 2F gets a note with a mark's text.
        Using t As New Transaction(doc, "others")
            t.Start()
            TextNote.Create(doc, doc.ActiveView.Id, New XYZ(50, 50, 0), "Note", New TextNoteOptions(notes(0).GetTypeId()))
            doc.Create.NewDetailCurve(doc.ActiveView, Arc.Create(New XYZ(53.28, 50, 0), New XYZ(46.72, 50, 0), New XYZ(50, 53.28, 0)))
            TextNote.Create(doc, other.Id, XYZ.Zero, "◉1-A", New TextNoteOptions(notes(0).GetTypeId()))
            t.Commit()
        End Using
        Dim before = doc.Elements.Count
        Assert.Equal(Result.Succeeded, Run(New CmdClearGridIntersection(), app).Result)
        ' Six elements are removed: the two marks and their four arcs.
        Assert.Equal(before - 6, doc.Elements.Count)
        Assert.Equal({"Note"}, InView(Of TextNote)(app).Select(Function(n) n.Text))
        Assert.Single(InView(Of DetailCurve)(app))
        ' The copy in 2F stays, because only the active view is cleared.
        Assert.Single(New FilteredElementCollector(doc, other.Id).OfClass(GetType(TextNote)))

        ' A fresh document has no marks, so clearing reports that and still succeeds.
        Dim empty = Run(New CmdClearGridIntersection(), GridApp(ThreeGrids))
        Assert.Equal(Result.Succeeded, empty.Result)
        Assert.Contains(Strings("Msg_ClearMark_NotFound"), empty.Output)
    End Sub

    <Fact>
    Public Sub A_plan_without_a_sketch_plane_marks_at_its_level()
        Dim app = GridApp(ThreeGrids)
        Dim plan = app.ActiveUIDocument.ActiveView
        ' Without a sketch plane, the level elevation of 4 sets the height of the marks.
        plan.SketchPlane = Nothing
        plan.GenLevel = New Level With {.Elevation = 4}
        ChooseType("2.5mm")
        Assert.Equal(Result.Succeeded, Run(New CmdGridIntersection(), app).Result)
        Assert.Equal({"(0, 0, 4)", "(20, 0, 4)"}, InView(Of TextNote)(app).Select(Function(n) n.Coord.ToString()).OrderBy(Function(c) c))
    End Sub

    <Fact>
    Public Sub Mark_early_exits()
        Dim notPlan = GridApp(ThreeGrids)
        notPlan.ActiveUIDocument.Document.ActiveView = notPlan.ActiveUIDocument.Document.AddElement(New View3D())
        ' Each case starts from its own document: a 3D active view, one grid, the two parallel
        ' grids, and no text type.
        Dim cases = New List(Of (UIApplication, Result, String)) From {
            (notPlan, Result.Cancelled, "Msg_GridMark_RequirePlan"),
            (GridApp(ThreeGrids.Take(1)), Result.Succeeded, "Msg_GridMark_TooFewGrids"),
            (GridApp(ThreeGrids.Take(2)), Result.Succeeded, "Msg_GridMark_NoIntersection"),
            (GridApp(ThreeGrids, withTextType:=False), Result.Failed, "Msg_GridMark_NoTextType")}
        For Each c In cases
            Dim run = Host.Run(New CmdGridIntersection(), c.Item1)
            Assert.Equal(c.Item2, run.Result)
            Assert.Contains(Strings(c.Item3), run.Output)
        Next
        Dim app = GridApp(ThreeGrids)
        Dim count = app.ActiveUIDocument.Document.Elements.Count
        ' Closing the type window without OK cancels the run and adds no element.
        OnForm(Of FrmTextTypeSelect)(Sub(f) f.Close())
        Assert.Equal(Result.Cancelled, Run(New CmdGridIntersection(), app).Result)
        Assert.Equal(count, app.ActiveUIDocument.Document.Elements.Count)
    End Sub

End Class
