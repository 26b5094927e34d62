Imports GarveDex

Public Class ViewCommandTests

    <Fact>
    Public Sub ToggleBg_turns_white_black_and_any_other_colour_white()
        Dim app = NewApp(New Document())
        ' From the default background, one toggle gives black. Any non-black colour, such as grey
        ' 30, turns white.
        Assert.Equal(Result.Succeeded, Run(New CmdToggleBg(), app).Result)
        Dim bg = app.Application.BackgroundColor
        Assert.Equal({0, 0, 0}, {CInt(bg.Red), CInt(bg.Green), CInt(bg.Blue)})

        app.Application.BackgroundColor = New Color(30, 30, 30)
        Run(New CmdToggleBg(), app)
        bg = app.Application.BackgroundColor
        Assert.Equal({255, 255, 255}, {CInt(bg.Red), CInt(bg.Green), CInt(bg.Blue)})
    End Sub

    <Fact>
    Public Sub Scaling_a_form_scales_each_control_and_inherited_font_once()
        ' At scale 1.5 the client size of 200×100 becomes 300×150. Each control's bounds scale
        ' within its parent, so the label (4, 4, 40, 20) becomes (6, 6, 60, 30).
        Using form As New Form With {.ClientSize = New Drawing.Size(200, 100)}
            Dim panel As New Panel With {.Bounds = New Drawing.Rectangle(10, 10, 100, 50), .Font = New Drawing.Font(form.Font.FontFamily, 10)}
            Dim label As New Label With {.Bounds = New Drawing.Rectangle(4, 4, 40, 20)}
            panel.Controls.Add(label)
            form.Controls.Add(panel)
            GarveDex.DpiUtil.ScaleFormAll(form, 1.5F)
            Assert.Equal(New Drawing.Size(300, 150), form.ClientSize)
            Assert.Equal({New Drawing.Rectangle(15, 15, 150, 75), New Drawing.Rectangle(6, 6, 60, 30)}, {panel.Bounds, label.Bounds})
            ' The label inherits the panel's 10 pt font, and both end at 15. An inherited font is
            ' thus scaled once through its parent, not a second time to 22.5.
            Assert.Equal({15.0F, 15.0F}, {panel.Font.Size, label.Font.Size})
        End Using
    End Sub

End Class

Public Class IsolateAndSectionTests

    ''' <summary>A document with levels at the given heights, 3D and section view types, and a plan of the first level (or of none).</summary>
    Friend Shared Function PlanApp(levelHeights As Double(), Optional planHasLevel As Boolean = True) As UIApplication
        Dim doc As New Document()
        ' Each level is named L plus its height, with both elevations set to that height.
        Dim levels = levelHeights.Select(Function(z) doc.AddElement(New Level With {.Name = $"L{z}", .Elevation = z, .ProjectElevation = z})).ToList()
        doc.AddElement(New ViewFamilyType With {.Name = "3D", .ViewFamily = ViewFamily.ThreeDimensional})
        doc.AddElement(New ViewFamilyType With {.Name = "Section", .ViewFamily = ViewFamily.Section})
        ' The active plan uses the first level, or none when planHasLevel is False, which triggers
        ' the no-level failures.
        doc.ActiveView = doc.AddElement(New ViewPlan With {.Name = "Plan", .GenLevel = If(planHasLevel, levels(0), Nothing)})
        Return NewApp(doc)
    End Function

    Private Shared Function Views(Of T As Autodesk.Revit.DB.View)(app As UIApplication) As List(Of T)
        Return New FilteredElementCollector(app.ActiveUIDocument.Document).OfClass(GetType(T)).Cast(Of T)().ToList()
    End Function

    <Fact>
    Public Sub Isolate_boxes_the_picked_area_from_the_level_to_below_the_next_one()
        Dim app = PlanApp({0, 12})
        ' A plan template is no template for the 3D view, which then gets none.
        Dim doc = app.ActiveUIDocument.Document
        doc.ActiveView.ViewTemplateId = doc.AddElement(New ViewPlan With {.Name = "平面樣板", .IsTemplate = True}).Id
        ' The pick answer gives two corners, (20, 10) and (0, −5), in that order.
        Assert.Equal(Result.Succeeded, Run(New CmdIsolate3D(), app, "20 10 0 -5").Result)
        Dim view = Assert.Single(Views(Of View3D)(app))
        Assert.Equal(ElementId.InvalidElementId, view.ViewTemplateId)
        Assert.Equal("SectionBox - " & app.Application.Username, view.Name)
        Assert.Same(view, app.ActiveUIDocument.ActiveView)
        Dim box = view.GetSectionBox()
        ' XY is the normalised pick. Z runs from the level at 0 minus 1 to the next level at 12
        ' minus 1, giving −1 to 11.
        Assert.Equal("(0, -5, -1) (20, 10, 11)", $"{box.Min} {box.Max}")
        Assert.True(view.IsSectionBoxActive)
        ' The box is also saved as min|max with comma-separated coordinates, and that text is what
        ' a later toggle restores.
        Assert.Equal("0,-5,-1|20,10,11", GarveDex.My.MySettings.Default.BoundingBox)
        Assert.Equal(ViewDetailLevel.Coarse, view.DetailLevel)
        Assert.Equal(DisplayStyle.Shading, view.DisplayStyle)
        ' GetViewsWithTemplate, called on a new command instance, yields exactly the new 3D view.
        Assert.Equal({view}, New CmdIsolate3D().GetViewsWithTemplate(app.ActiveUIDocument.Document))
    End Sub

    <Fact>
    Public Sub Isolate_tops_the_box_ten_feet_up_without_a_next_level_or_with_a_low_one()
        ' With only level 0, or with a next level at 8, the box top is 10, whereas a next level at
        ' 12 gives 11.
        For Each heights In {New Double() {0}, New Double() {0, 8}}
            Dim app = PlanApp(heights)
            Run(New CmdIsolate3D(), app, "0 0 1 1")
            Assert.Equal(10.0, Views(Of View3D)(app).Single().GetSectionBox().Max.Z)
        Next
    End Sub

    <Fact>
    Public Sub Isolate_fails_without_a_level_and_cancels_on_esc()
        ' A plan without a level fails with the localised no-level message. An empty pick answer
        ' cancels and creates no view.
        Dim noLevel = Run(New CmdIsolate3D(), PlanApp({0}, planHasLevel:=False))
        Assert.Equal(Result.Failed, noLevel.Result)
        Assert.Equal(Strings("CmdIsolate3D_Error_NoLevel"), noLevel.Message)
        Dim app = PlanApp({0})
        Assert.Equal(Result.Cancelled, Run(New CmdIsolate3D(), app, "").Result)
        Assert.Empty(Views(Of View3D)(app))
    End Sub

    <Fact>
    Public Sub Toggle_switches_the_box_off_and_puts_it_back()
        Dim app = PlanApp({0, 12})
        ' The first run creates the box, then the transaction moves it, so the toggle must save
        ' the edited box rather than the picked one.
        Run(New CmdIsolate3D(), app, "0 0 4 4")
        Dim view = Views(Of View3D)(app).Single()
        Using t As New Transaction(view.Document, "edit")
            t.Start()
            view.SetSectionBox(New BoundingBoxXYZ With {.Min = New XYZ(1.5, 2, 3), .Max = New XYZ(4, 5, 6.25)})
            t.Commit()
        End Using
        ' A culture with a decimal comma reads and writes the same saved box.
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            ' With the 3D view active, a run without a pick turns the box off and saves it. Under
            ' de-DE the saved text keeps decimal points, so 1.5 is not written as 1,5 beside the
            ' comma separators.
            Run(New CmdIsolate3D(), app)
            Assert.False(view.IsSectionBoxActive)
            Assert.Equal("1.5,2,3|4,5,6.25", GarveDex.My.MySettings.Default.BoundingBox)
            Using t As New Transaction(view.Document, "edit")
                t.Start()
                ' The box is changed while switched off. The next run must put back the saved box,
                ' not this one.
                view.SetSectionBox(New BoundingBoxXYZ With {.Min = XYZ.Zero, .Max = New XYZ(9, 9, 9)})
                t.Commit()
            End Using
            Assert.Equal(Result.Succeeded, Run(New CmdIsolate3D(), app).Result)
        Finally
            ' The culture is thread-wide, so it is restored even on failure to keep it from
            ' reaching later tests.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        Assert.True(view.IsSectionBoxActive)
        Assert.Equal("(1.5, 2, 3) (4, 5, 6.25)", $"{view.GetSectionBox().Min} {view.GetSectionBox().Max}")
    End Sub

    ''' <summary>
    ''' Presses the named direction button and picks corners defaulting to (0, 0) and (20, 10).
    ''' Returns the run together with the single section made, or Nothing.
    ''' </summary>
    Private Shared Function Section(direction As String, Optional pick As String = "0 0 20 10") As (CommandRun, ViewSection)
        Dim app = PlanApp({0, 12})
        OnForm(Of FrmSectionDirection)(Sub(f) Field(Of Button)(f, direction).PerformClick())
        Dim run = Host.Run(New CmdSectionByBox(), app, pick)
        Return (run, Views(Of ViewSection)(app).SingleOrDefault())
    End Function

    <Fact>
    Public Sub Section_looking_up_boxes_the_pick_from_level_to_level()
        Dim made = Section("btnUp")
        Assert.Equal(Result.Succeeded, made.Item1.Result)
        Dim box = made.Item2.CropBox
        ' For Up, the origin is the middle of the pick's top edge, x 10 at y 10, at z 6, halfway
        ' between levels 0 and 12.
        Assert.Equal("(10, 10, 6)", box.Transform.Origin.ToString())
        ' The crop is ±10 across for the 20-wide pick and ±6 high for the 12 between levels. It is
        ' 10 deep, matching the pick's extent in Y.
        Assert.Equal("(-10, -6, 0) (10, 6, 10)", $"{box.Min} {box.Max}")
        Assert.Equal(ViewDetailLevel.Fine, made.Item2.DetailLevel)
        Assert.Equal(DisplayStyle.RealisticWithEdges, made.Item2.DisplayStyle)
        Assert.Same(made.Item2, made.Item2.Document.ActiveView)
    End Sub

    <Fact>
    Public Sub Section_directions_set_the_up_and_right_vectors()
        Dim expected = New Dictionary(Of String, String) From {
            {"btnUp", "(1, 0, 0) (0, -1, 0) (10, 10, 6)"}, {"btnDown", "(-1, 0, 0) (0, 1, 0) (10, 0, 6)"},
            {"btnLeft", "(0, 1, 0) (1, 0, 0) (0, 5, 6)"}, {"btnRight", "(0, -1, 0) (-1, 0, 0) (20, 5, 6)"}}
        For Each pair In expected
            Dim t = Section(pair.Key).Item2.CropBox.Transform
            ' Each origin is the middle of one edge of the 20 by 10 pick at z 6. BasisX is always
            ' BasisY × BasisZ; for Up, (0, 0, 1) × (0, −1, 0) = (1, 0, 0).
            Assert.Equal(pair.Value, $"{t.BasisX} {t.BasisZ} {t.Origin}")
            Assert.Equal("(0, 0, 1)", t.BasisY.ToString())
        Next
    End Sub

    <Fact>
    Public Sub Section_early_exits()
        Dim app = PlanApp({0})
        app.ActiveUIDocument.Document.ActiveView = app.ActiveUIDocument.Document.AddElement(New View3D())
        ' An active 3D view is not a plan, so the command only shows its plan prompt and still
        ' reports Succeeded.
        Dim notPlan = Run(New CmdSectionByBox(), app)
        Assert.Equal(Result.Succeeded, notPlan.Result)
        Assert.Contains(Strings("CmdSectionByBox_PlanPromptMsg"), notPlan.Output)
        Assert.Equal(Result.Failed, Run(New CmdSectionByBox(), PlanApp({0}, planHasLevel:=False)).Result)
        ' A drag of 0.001 ft each way is too small, so the command cancels with the pick-box
        ' error.
        Dim click = Run(New CmdSectionByBox(), PlanApp({0}), "3 3 3.001 3.001")
        Assert.Equal(Result.Cancelled, click.Result)
        Assert.Contains(Strings("CmdSectionByBox_PickBoxErrorMsg"), click.Output)
        Assert.Equal(Result.Cancelled, Run(New CmdSectionByBox(), PlanApp({0}), "").Result)
        ' Closing the direction form without pressing a button cancels and leaves no section.
        OnForm(Of FrmSectionDirection)(Sub(f) f.Close())
        Dim plan = PlanApp({0})
        Assert.Equal(Result.Cancelled, Run(New CmdSectionByBox(), plan, "1 1 5 5").Result)
        Assert.Empty(Views(Of ViewSection)(plan))
    End Sub

End Class
