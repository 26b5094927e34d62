Imports GarveDex
Imports Autodesk.Revit.DB.Plumbing

Public Class PipeBendTests

    ''' <summary>Two level pipes in a line at 9 ft joined by a coupling at x = 10, and an elbow type.</summary>
    Private Shared Function PipeApp() As UIApplication
        ' Two pipes run end to end along y = 20 at z = 9, from x 0 to 10 and from 10 to 20. A
        ' coupling at x = 10 has its own connectors joined to each pipe, and an elbow type is
        ' added but not placed.
        Dim doc As New Document()
        Dim fittings As New Category(BuiltInCategory.OST_PipeFitting, "Pipe Fittings")
        ' Each fitting type gets its own family carrying the Part Type value passed in, so
        ' GetFittingTypesOfPartType(doc, 13) yields only Coupling.
        Dim family = Function(name As String, partType As Integer)
                         Dim f = doc.AddElement(New Family With {.Name = name})
                         f.AddParameter("Part Type", partType, BuiltInParameter.FAMILY_CONTENT_PART_TYPE)
                         Return doc.AddElement(New FamilySymbol With {.Name = name, .Family = f, .Category = fittings})
                     End Function
        Dim couplingType = family("Coupling", 13)
        family("Elbow", 5)
        For Each x In {0.0, 10.0}
            doc.AddElement(New Pipe(Line.CreateBound(New XYZ(x, 20, 9), New XYZ(x + 10, 20, 9)))).AddParameter("Offset", 9.0, BuiltInParameter.RBS_OFFSET_PARAM)
        Next
        Dim coupling = doc.AddElement(New FamilyInstance With {.Symbol = couplingType, .Location = New LocationPoint(New XYZ(10, 20, 9))})
        coupling.MEPModel = New MEPModel(coupling)
        For Each p In doc.Elements.OfType(Of Pipe)()
            ' Each pipe's connector at x = 10 is its end at the coupling, and the coupling gets a
            ' matching connector at the same point.
            Dim joint = p.ConnectorManager.Connectors.Cast(Of Connector)().First(Function(c) c.Origin.X = 10)
            Dim own As New Connector(coupling, joint.Origin)
            coupling.MEPModel.ConnectorManager.Connectors.Insert(own)
            own.ConnectTo(joint)
        Next
        Return NewApp(doc)
    End Function

    Private Shared Function Window(app As UIApplication) As FrmPipeBend
        ' The command opens a modeless window and returns, and the newest FrmPipeBend is the one
        ' it just opened.
        Assert.Equal(Result.Succeeded, Run(New CmdPipeBend(), app).Result)
        Return Application.OpenForms.OfType(Of FrmPipeBend)().Last()
    End Function

    ''' <summary>Clicks the select button, then answers the pick when the host runs the raised event.</summary>
    Private Shared Sub Pick(app As UIApplication, form As FrmPipeBend, ids As String)
        ' The button click only raises an external event; the selection itself runs later in
        ' RunPending. The picked ids are therefore answered during that second step.
        Answering("", Sub() Field(Of Button)(form, "btnSelectPipes").PerformClick())
        Answering(ids, Sub() ExternalEvent.RunPending(app))
    End Sub

    Private Shared Function Ends(p As MEPCurve) As String
        Dim c = DirectCast(p.Location, LocationCurve).Curve
        Return $"{c.GetEndPoint(0)} {c.GetEndPoint(1)}"
    End Function

    <Fact>
    Public Sub Replaces_the_coupling_by_a_raised_bend_with_two_elbows()
        Dim app = PipeApp()
        Dim doc = app.ActiveUIDocument.Document
        Assert.Equal({"Coupling"}, RevitAPIUtils.GetFittingTypesOfPartType(doc, 13).Select(Function(s) s.Name))
        Dim form = Window(app)
        Assert.True(form.TopMost)
        ' The status label counts only one of the two picked ids as a pipe.
        Pick(app, form, "1004, 1006")
        Assert.Equal("已選取 1 條管路", Field(Of Label)(form, "lblStatus").Text)
        Field(Of TextBox)(form, "txtOffset").Text = "300"
        Field(Of TextBox)(form, "txtAngle").Text = "45"
        Field(Of Button)(form, "btnApply").PerformClick()
        RunEvents(app)
        form.Close()

        ' 300 mm is 300 / 304.8 ≈ 0.984 ft of rise. At 45° the slant covers the same distance
        ' horizontally, split evenly on each side of x = 10, hence back = rise / 2.
        Dim rise = 300 / 304.8, back = 300 / 304.8 / 2
        ' The element with id 1006 no longer exists once the bend is built.
        Assert.Null(doc.GetElement(New ElementId(1006)))
        Dim pipes = doc.Elements.OfType(Of Pipe)().ToList()
        Assert.Equal(3, pipes.Count)
        ' The first pipe is lifted by the rise and cut back to 10 − back, and its offset parameter
        ' follows the new height.
        Assert.Equal(New XYZ(0, 20, 9 + rise).ToString() & " " & New XYZ(10 - back, 20, 9 + rise).ToString(), Ends(pipes(0)))
        Assert.Equal(9 + rise, pipes(0).Parameter(BuiltInParameter.RBS_OFFSET_PARAM).AsDouble(), 9)
        ' The second pipe stays at z = 9 but now starts at 10 + back. The new third pipe is the
        ' slant joining the two cut ends.
        Assert.Equal(New XYZ(10 + back, 20, 9).ToString() & " " & New XYZ(20, 20, 9).ToString(), Ends(pipes(1)))
        Assert.Equal(New XYZ(10 - back, 20, 9 + rise).ToString() & " " & New XYZ(10 + back, 20, 9).ToString(), Ends(pipes(2)))
        Dim elbows = doc.Elements.OfType(Of FamilyInstance)().Where(Function(fi) fi.Symbol?.Name = "Elbow").ToList()
        Assert.Equal(2, elbows.Count)
        ' Each elbow's connectors must reference one original pipe and the slant pipe, with owner
        ' ids sorted for comparison.
        For Each pair In {(elbows(0), pipes(0)), (elbows(1), pipes(1))}
            Dim owners = pair.Item1.MEPModel.ConnectorManager.Connectors.Cast(Of Connector)().
                SelectMany(Function(c) c.AllRefs.Cast(Of Connector)()).Select(Function(c) c.Owner.Id.IntegerValue).OrderBy(Function(i) i)
            Assert.Equal({pair.Item2.Id.IntegerValue, pipes(2).Id.IntegerValue}, owners)
        Next
    End Sub

    <Fact>
    Public Sub Apply_needs_a_pick_and_esc_keeps_the_earlier_pipes()
        Dim app = PipeApp()
        Dim form = Window(app)
        Dim message As String = Nothing
        OnMessageBox(Sub(text) message = text)
        ' With nothing picked, Apply only shows a message box.
        Answering("", Sub() Field(Of Button)(form, "btnApply").PerformClick())
        Assert.Equal("請先選取管路", message)

        Pick(app, form, "1004,1005")
        Assert.Equal("已選取 2 條管路", Field(Of Label)(form, "lblStatus").Text)
        ' An empty answer cancels the pick and the status says so. The shared BendHandler.Pipes
        ' still holds both pipes from the earlier pick.
        Pick(app, form, "")
        Assert.Equal("選取取消", Field(Of Label)(form, "lblStatus").Text)
        Field(Of Button)(form, "btnApply").PerformClick()
        Assert.Equal(2, CmdPipeBend.BendHandler.Pipes.Count)
        form.Close()
        ' Runs the event Apply left pending against a blank document, so it is not left pending
        ' for a later test.
        ExternalEvent.RunPending(NewApp(New Document()))
    End Sub

    <Fact>
    Public Sub Offset_zero_keeps_the_coupling_and_angle_zero_rises_straight_up()
        Dim app = PipeApp()
        Dim doc = app.ActiveUIDocument.Document
        Dim form = Window(app)
        Pick(app, form, "1004")
        Assert.Equal("已選取 1 條管路", Field(Of Label)(form, "lblStatus").Text)
        ' A zero offset leaves the model unchanged: element 1006 stays and there are still two
        ' pipes.
        Field(Of TextBox)(form, "txtOffset").Text = "0"
        Field(Of Button)(form, "btnApply").PerformClick()
        RunEvents(app)
        Assert.NotNull(doc.GetElement(New ElementId(1006)))
        Assert.Equal(2, doc.Elements.OfType(Of Pipe)().Count())

        Field(Of TextBox)(form, "txtOffset").Text = "300"
        ' At angle 0 the connecting pipe is vertical at x = 10, running from 9 + 300/304.8 down to
        ' 9.
        Field(Of TextBox)(form, "txtAngle").Text = "0"
        Field(Of Button)(form, "btnApply").PerformClick()
        RunEvents(app)
        form.Close()
        Dim riser = doc.Elements.OfType(Of Pipe)().Last()
        Assert.Equal(New XYZ(10, 20, 9 + 300 / 304.8).ToString() & " " & New XYZ(10, 20, 9).ToString(), Ends(riser))
    End Sub

End Class
