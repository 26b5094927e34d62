Imports GarveDex

Public Class MepFamilyInsertTests

    ''' <summary>A plan on a level, MEP family types, and a linked CAD file with the given blocks (name, x, y, angle).</summary>
    Private Shared Function MepApp(blocks As (String, Double, Double, Double)()) As UIApplication
        ' Builds what a linked DWG exposes: one outer GeometryInstance of the link type holds a
        ' nested instance per block plus a loose line. The same loose line also sits at top level,
        ' and everything is on layer M-EQPM.
        Dim doc As New Document()
        Dim level = doc.AddElement(New Level With {.Name = "1F"})
        doc.ActiveView = doc.AddElement(New ViewPlan With {.Name = "1F", .GenLevel = level})
        Dim equipment As New Category(BuiltInCategory.OST_MechanicalEquipment, "Mechanical Equipment")
        Dim fcu = doc.AddElement(New Family With {.Name = "風機盤管"})
        For Each t In {"FCU-01", "FCU-02"}
            doc.AddElement(New FamilySymbol With {.Name = t, .Family = fcu, .Category = equipment})
        Next
        Dim layer = doc.AddElement(New GraphicsStyle With {.Name = "M-EQPM", .GraphicsStyleCategory = New Category("M-EQPM")})
        Dim cadType = doc.AddElement(New CADLinkType With {.FileReference = New ExternalFileReference("site.dwg", "/cad/site.dwg")})
        Dim symbols As New Dictionary(Of String, Element)
        Dim placed As New List(Of GeometryObject)
        Dim shape As New GeometryElement({Line.CreateBound(New XYZ(-1, 0, 0), New XYZ(1, 0, 0))})
        For Each b In blocks
            ' Each distinct block name gets one symbol, named file name, dot, block name, and
            ' repeats share it. The dictionary is case-sensitive, so FCU and fcu make two symbols.
            If Not symbols.ContainsKey(b.Item1) Then symbols(b.Item1) = doc.AddElement(New ElementType With {.Name = "site.dwg." & b.Item1})
            ' Each block is a line from x −1 to 1, turned about Z by its angle and moved to (x, y,
            ' 0). For example, ("FCU", 10, 5, π/2) lies along Y through (10, 5).
            Dim t = Transform.CreateRotation(XYZ.BasisZ, b.Item4)
            t.Origin = New XYZ(b.Item2, b.Item3, 0)
            placed.Add(New GeometryInstance(shape, t, symbols(b.Item1).Id) With {.GraphicsStyleId = layer.Id})
        Next
        Dim cadLine = Line.CreateBound(XYZ.Zero, New XYZ(9, 0, 0))
        cadLine.GraphicsStyleId = layer.Id
        placed.Add(cadLine)
        Dim cad = doc.AddElement(New ImportInstance With {.Name = "site.dwg", .IsLinked = True,
            .GeometryData = New GeometryElement({New GeometryInstance(New GeometryElement(placed), Transform.Identity, cadType.Id), cadLine})})
        ' Assigning the type makes the instance's type id point at the CADLinkType that carries
        ' the file path.
        cad.ChangeTypeId(cadType.Id)
        Return NewApp(doc)
    End Function

    ''' <summary>
    ''' Picks the block, category and type on the insert form. It also replaces the 2700 elevation
    ''' default with 3048 and sets the X offset to 304.8, both in millimetres: 10 ft up and 1 ft
    ''' along the block's own X.
    ''' </summary>
    Private Shared Sub Fill(block As String, category As BuiltInCategory, type As String)
        OnForm(Of FrmMepInsertFamily)(
            Sub(f)
                Assert.Equal({"site.dwg"}, Field(Of ComboBox)(f, "cmbCadFile").Items.Cast(Of String)())
                Field(Of ComboBox)(f, "cmbCadBlock").SelectedItem = block
                Field(Of ComboBox)(f, "cmbCategory").SelectedValue = category
                Field(Of ComboBox)(f, "cmbFamilyType").SelectedItem = type
                Assert.Equal("2700", Field(Of TextBox)(f, "txtElevation").Text)
                Field(Of TextBox)(f, "txtElevation").Text = "3048"
                Field(Of TextBox)(f, "txtOffsetX").Text = "304.8"
                ' The form opens with no host mode and no host reference. Placement therefore uses
                ' the plan's level, as the LevelId check below confirms.
                Assert.Equal("", f.HostMode)
                Assert.Null(f.SelectedHostReference)
                Field(Of Button)(f, "btnExecute").PerformClick()
            End Sub)
    End Sub

    ''' <summary>
    ''' The test model holds no FamilyInstance before the command runs, so this list is exactly what
    ''' the command placed.
    ''' </summary>
    Private Shared Function Placed(app As UIApplication) As List(Of FamilyInstance)
        Return New FilteredElementCollector(app.ActiveUIDocument.Document).OfClass(GetType(FamilyInstance)).Cast(Of FamilyInstance)().ToList()
    End Function

    <Fact>
    Public Sub Places_the_type_at_every_block_of_the_name_offset_and_turned()
        ' There are three FCU blocks and one VAV block, and only the FCU blocks match the chosen
        ' name, giving three placements.
        Dim app = MepApp({("FCU", 5, 5, 0), ("VAV", 20, 20, 0), ("FCU", 10, 5, Math.PI / 2), ("FCU", 15, 5, -Math.PI / 2)})
        Fill("FCU", BuiltInCategory.OST_MechanicalEquipment, "FCU-02")
        Dim run = Host.Run(New CmdMepFamilyInsert(), app)
        Assert.Equal(Result.Succeeded, run.Result)
        Assert.Contains("成功插入 3 個族群。", run.Output)
        Dim made = Placed(app)
        Assert.All(made, Sub(fi) Assert.Equal("FCU-02", fi.Symbol.Name))
        Assert.True(made(0).Symbol.IsActive)
        Assert.All(made, Sub(fi) Assert.Equal(app.ActiveUIDocument.ActiveView.GenLevel.Id, fi.LevelId))
        Dim points = made.Select(Function(fi) DirectCast(fi.Location, LocationPoint)).ToList()
        ' The 1 ft X offset turns with each block. Angle 0 gives (5+1, 5), π/2 gives (10, 5+1) and
        ' −π/2 gives (15, 5−1), all at the 10 ft elevation.
        Assert.Equal({"(6, 5, 10)", "(10, 6, 10)", "(15, 4, 10)"}, points.Select(Function(p) p.Point.ToString()))
        ' The −π/2 block comes back as 3π/2, the positive equivalent. Rounding to 9 places absorbs
        ' floating error.
        Assert.Equal({0.0, Math.PI / 2, 3 * Math.PI / 2}.Select(Function(a) Math.Round(a, 9)), points.Select(Function(p) Math.Round(p.Rotation, 9)))
    End Sub

    <Fact>
    Public Sub Cancels_without_a_block_or_a_family_type_and_places_nothing_on_a_plan_without_a_level()
        Dim noBlocks = MepApp({})
        ' With no blocks in the link, the form is submitted with nothing chosen, and the command
        ' cancels with its no-block message.
        OnForm(Of FrmMepInsertFamily)(Sub(f) Field(Of Button)(f, "btnExecute").PerformClick())
        Dim run = Host.Run(New CmdMepFamilyInsert(), noBlocks)
        Assert.Equal(Result.Cancelled, run.Result)
        Assert.Contains("找不到Block", run.Output)

        Dim noType = MepApp({("FCU", 5, 5, 0)})
        ' Sprinklers has no family types in this model, so no type can be chosen. The command
        ' cancels and places nothing.
        Fill("FCU", BuiltInCategory.OST_Sprinklers, Nothing)
        run = Host.Run(New CmdMepFamilyInsert(), noType)
        Assert.Equal(Result.Cancelled, run.Result)
        Assert.Contains("找不到對應的族群類型", run.Output)
        Assert.Empty(Placed(noType))

        Dim noLevel = MepApp({("FCU", 5, 5, 0)})
        ' With no GenLevel on the plan the form still runs, but the command reports zero
        ' insertions and places nothing.
        noLevel.ActiveUIDocument.ActiveView.GenLevel = Nothing
        Fill("FCU", BuiltInCategory.OST_MechanicalEquipment, "FCU-01")
        run = Host.Run(New CmdMepFamilyInsert(), noLevel)
        Assert.Contains("成功插入 0 個族群。", run.Output)
        Assert.Empty(Placed(noLevel))
    End Sub

    <Fact>
    Public Sub Cad_helpers_read_block_names_and_linked_layers()
        Dim app = MepApp({("FCU", 5, 5, 0), ("fcu", 6, 6, 0), ("VAV", 20, 20, 0)})
        Dim doc = app.ActiveUIDocument.Document
        ' FCU and fcu collapse into one name, and the loose line is not reported as a block.
        Assert.Equal({"FCU", "VAV"}, RevitAPIUtils.GetCadBlockNames(doc, "site.dwg"))
        ' The loose line is present both nested and at top level, yet it comes back once, ending
        ' at (9, 0, 0).
        Assert.Equal({"(9, 0, 0)"}, RevitAPIUtils.GetCadLines(doc, "site.dwg").Select(Function(l) l.GetEndPoint(1).ToString()))
        Dim other = doc.AddElement(New GraphicsStyle With {.Name = "A-WALL", .GraphicsStyleCategory = New Category("A-WALL")})
        Dim wallLine = Line.CreateBound(XYZ.Zero, New XYZ(1, 0, 0))
        wallLine.GraphicsStyleId = other.Id
        ' Adds a second, non-linked import holding an A-WALL line, with a CADLinkType that has no
        ' file reference.
        doc.AddElement(New ImportInstance With {.Name = "imported.dwg", .GeometryData = New GeometryElement({wallLine})}).ChangeTypeId(doc.AddElement(New CADLinkType()).Id)
        ' Only the linked import is listed and only its layer is reported, so A-WALL from the
        ' non-linked import never appears.
        Assert.Equal({"site.dwg"}, RevitAPIUtils.GetCadFileNames(doc))
        Assert.Equal({"M-EQPM"}, RevitAPIUtils.GetCadLayerNames(doc))
        Dim info = RevitAPIUtils.GetCadInfo(doc)
        ' GetCadInfo covers both imports in order. The one without a file reference gets the
        ' fallback path text and zero layer names.
        Assert.Equal({"/cad/site.dwg", "無法獲取路徑"}, info.Select(Function(i) i.Path))
        Assert.Equal({1, 0}, info.Select(Function(i) i.LayerNames.Count))
    End Sub

    <Fact>
    Public Sub Comments_are_set_only_inside_a_transaction_and_short_model_lines_are_refused()
        Dim doc As New Document()
        Dim wall = doc.AddElement(New Wall())
        wall.AddParameter("Comments", "", BuiltInParameter.ALL_MODEL_INSTANCE_COMMENTS)
        ' Outside an open transaction the setter returns False rather than throwing. Inside one it
        ' returns True, and the value survives Commit.
        Assert.False(RevitAPIUtils.SetElementComments(doc, wall, "outside"))
        Using t As New Transaction(doc, "comments")
            t.Start()
            Assert.True(RevitAPIUtils.SetElementComments(doc, wall, "inside"))
            Dim made = RevitAPIUtils.DrawModelLine(doc, XYZ.Zero, New XYZ(0, 0, 5))
            Assert.Equal("(0, 0, 5)", made.GeometryCurve.GetEndPoint(1).ToString())
            ' The line is vertical, so the sketch plane it is drawn on has a normal perpendicular
            ' to Z.
            Assert.Equal(0.0, made.SketchPlane.GetPlane().Normal.DotProduct(XYZ.BasisZ), 9)
            ' Endpoints 0.0001 ft apart are refused with an exception whose message says the two
            ' points are too close.
            Dim err = Assert.Throws(Of Exception)(Function() RevitAPIUtils.DrawModelLine(doc, XYZ.Zero, New XYZ(0.0001, 0, 0)))
            Assert.Contains("兩點距離太近", err.Message)
            t.Commit()
        End Using
        Assert.Equal("inside", RevitAPIUtils.GetElementComments(wall))
    End Sub

End Class
