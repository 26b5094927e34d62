Imports GarveDex

Public Class ElementColorTests

    ''' <summary>
    ''' Shared by the wall elements and the category-override checks, so Walls.Id names the category
    ''' whose overrides the second test reads.
    ''' </summary>
    Private Shared ReadOnly Walls As New Category(BuiltInCategory.OST_Walls, "牆")

    ''' <summary>
    ''' Element ids count up from 1000 in adding order, so the walls are 1000 to 1002 and the solid
    ''' pattern "實體" is 1004. The selection holds the first two walls, and 1F is the active view,
    ''' with 2F as a second plain plan next to a template, a schedule and a legend.
    ''' </summary>
    Private Shared Function ColorApp() As UIApplication
        Dim doc As New Document()
        For i = 1 To 3
            doc.AddElement(New Wall With {.Category = Walls})
        Next
        doc.AddElement(New FillPatternElement With {.Name = "斜線"})
        doc.AddElement(New FillPatternElement With {.Name = "實體", .Pattern = New FillPattern With {.IsSolidFill = True}})
        doc.ActiveView = doc.AddElement(New ViewPlan With {.Name = "1F"})
        doc.AddElement(New ViewPlan With {.Name = "2F"})
        doc.AddElement(New ViewPlan With {.Name = "樣板", .IsTemplate = True})
        doc.AddElement(New ViewSchedule With {.Name = "明細表"})
        doc.AddElement(New Autodesk.Revit.DB.View With {.Name = "圖例", .ViewType = ViewType.Legend})
        Dim app = NewApp(doc)
        app.ActiveUIDocument.Selection.SetElementIds({New ElementId(1000), New ElementId(1001)})
        Return app
    End Function

    ''' <summary>
    ''' Keyed by name. ToDictionary throws on two views with the same name, so every view here has
    ''' its own name.
    ''' </summary>
    Private Shared Function Views(app As UIApplication) As Dictionary(Of String, Autodesk.Revit.DB.View)
        Return New FilteredElementCollector(app.ActiveUIDocument.Document).OfClass(GetType(Autodesk.Revit.DB.View)).
            Cast(Of Autodesk.Revit.DB.View)().ToDictionary(Function(v) v.Name)
    End Function

    ''' <summary>
    ''' Runs the command and returns the window it keeps in its shared ColorForm field, so a second
    ''' call shows whether that window is reused.
    ''' </summary>
    Private Shared Function Window(app As UIApplication) As FrmElementColor
        Assert.Equal(Result.Succeeded, Run(New CmdElementColor(), app).Result)
        Return CmdElementColor.ColorForm
    End Function

    ''' <summary>
    ''' Joins the surface colour, surface pattern id, transparency and both line colours into one
    ''' string, so one assertion checks all five.
    ''' </summary>
    Private Shared Function Colour(o As OverrideGraphicSettings) As String
        Return $"{o.SurfaceForegroundPatternColor} {o.SurfaceForegroundPatternId} {o.Transparency} {o.ProjectionLineColor} {o.CutLineColor}"
    End Function

    <Fact>
    Public Sub Apply_colours_the_selected_elements_in_the_active_view()
        Dim app = ColorApp()
        Dim form = Window(app)
        ' A second run must hand back the open window and not open another.
        Assert.Same(form, Window(app))
        Assert.Single(Application.OpenForms.OfType(Of FrmElementColor)())
        ' Setting the track bar to 40 must show 40% at once and give a transparency of 40 after
        ' Apply.
        Field(Of TrackBar)(form, "trbAlpha").Value = 40
        Assert.Equal("40%", Field(Of Label)(form, "lblOpacityValue").Text)
        Field(Of Button)(form, "btnApply").PerformClick()
        ' Apply only raises an external event, and the overrides appear once the pending events
        ' run.
        RunEvents(app)
        Dim v = Views(app)
        For Each id In {1000, 1001}
            ' Expected for each selected wall: colour RGB(0,153,255), pattern 1004 (the solid
            ' one), transparency 40 and the same colour on both lines, in 1F only.
            Assert.Equal("RGB(0,153,255) 1004 40 RGB(0,153,255) RGB(0,153,255)", Colour(v("1F").GetElementOverrides(New ElementId(id))))
            Assert.Null(v("2F").GetElementOverrides(New ElementId(id)).SurfaceForegroundPatternColor)
        Next
        ' Wall 1002 was not selected, so it gets no override.
        Assert.Null(v("1F").GetElementOverrides(New ElementId(1002)).SurfaceForegroundPatternColor)
        form.Close()
    End Sub

    <Fact>
    Public Sub By_category_on_all_views_then_reset_and_nothing_selected()
        Dim app = ColorApp()
        Dim form = Window(app)
        Field(Of RadioButton)(form, "radByCategory").Checked = True
        Field(Of CheckBox)(form, "chkAllViews").Checked = True
        Field(Of Button)(form, "btnApply").PerformClick()
        RunEvents(app)
        Dim v = Views(app)
        ' With all views ticked, only the two ordinary plans get the category override, and the
        ' template, the schedule and the legend are skipped.
        Assert.All({"1F", "2F"}, Sub(name) Assert.NotNull(v(name).GetCategoryOverrides(Walls.Id).SurfaceForegroundPatternColor))
        Assert.All({"樣板", "明細表", "圖例"}, Sub(name) Assert.Null(v(name).GetCategoryOverrides(Walls.Id).SurfaceForegroundPatternColor))

        ' Reset clears the category override again in both plans.
        Field(Of Button)(form, "btnReset").PerformClick()
        RunEvents(app)
        Assert.All({"1F", "2F"}, Sub(name) Assert.Null(v(name).GetCategoryOverrides(Walls.Id).SurfaceForegroundPatternColor))

        ' With nothing selected there is no category to colour, so Apply changes nothing.
        app.ActiveUIDocument.Selection.SetElementIds(New List(Of ElementId))
        Field(Of Button)(form, "btnApply").PerformClick()
        RunEvents(app)
        Assert.All({"1F", "2F"}, Sub(name) Assert.Null(v(name).GetCategoryOverrides(Walls.Id).SurfaceForegroundPatternColor))
        form.Close()
    End Sub

    <Fact>
    Public Sub The_transparency_comes_back_in_a_new_window()
        ' Each window belongs to its own new document, so only the stored track bar value links
        ' the two.
        Dim first = Window(ColorApp())
        Field(Of TrackBar)(first, "trbAlpha").Value = 65
        first.Close()
        Dim second = Window(ColorApp())
        Assert.NotSame(first, second)
        ' The value set in the first window comes back in both the track bar and its label.
        Assert.Equal(65, Field(Of TrackBar)(second, "trbAlpha").Value)
        Assert.Equal("65%", Field(Of Label)(second, "lblOpacityValue").Text)
        second.Close()
    End Sub

End Class
