' Stand-in for a Revit project file: the sample model that the host opens, built in code with what
' the add-in's commands look for. Lengths are feet, Revit's internal unit.
Imports Autodesk.Revit.DB.Mechanical
Imports Autodesk.Revit.DB.Plumbing

Public Module SampleProject

    Public Function Build() As UIDocument
        Dim doc As New Document() With {.Title = "Sample.rvt"}
        Dim cat = Function(bic As BuiltInCategory, name As String) New Category(bic, name)

        ' Levels, views and view family types
        Dim levels = {0.0, 12.0, 24.0}.Select(Function(z, i) doc.AddElement(New Level With {
            .Name = $"{i + 1}F", .Elevation = z, .ProjectElevation = z, .Category = cat(BuiltInCategory.OST_Levels, "Levels")})).ToList()
        ' The template is made by setting IsTemplate, which Revit's API does not allow; in Revit a
        ' template is made with View.CreateViewTemplate.
        Dim template = doc.AddElement(New ViewPlan With {.Name = "建築平面樣板", .IsTemplate = True})
        Dim plan = doc.AddElement(New ViewPlan With {.Name = "1F", .GenLevel = levels(0),
            .SketchPlane = doc.AddElement(New SketchPlane(Plane.CreateByNormalAndOrigin(XYZ.BasisZ, XYZ.Zero)))})
        Dim plan2 = doc.AddElement(New ViewPlan With {.Name = "2F", .GenLevel = levels(1),
            .SketchPlane = doc.AddElement(New SketchPlane(Plane.CreateByNormalAndOrigin(XYZ.BasisZ, New XYZ(0, 0, 12))))})
        Dim view3d = doc.AddElement(New View3D With {.Name = "{3D}"})
        doc.AddElement(New ViewFamilyType With {.Name = "3D 視圖", .ViewFamily = ViewFamily.ThreeDimensional})
        doc.AddElement(New ViewFamilyType With {.Name = "建築剖面", .ViewFamily = ViewFamily.Section})
        doc.AddElement(New ViewFamilyType With {.Name = "樓板平面圖", .ViewFamily = ViewFamily.FloorPlan})

        ' Crossing grids
        For Each g In {("A", New XYZ(0, -10, 0), New XYZ(0, 40, 0)), ("B", New XYZ(30, -10, 0), New XYZ(30, 40, 0)),
                       ("1", New XYZ(-10, 0, 0), New XYZ(40, 0, 0)), ("2", New XYZ(-10, 30, 0), New XYZ(40, 30, 0))}
            doc.AddElement(New Grid With {.Name = g.Item1, .Curve = Line.CreateBound(g.Item2, g.Item3), .Category = cat(BuiltInCategory.OST_Grids, "Grids")})
        Next

        ' Styles and patterns
        doc.AddElement(New TextNoteType With {.Name = "3.5mm 標準"})
        doc.AddElement(New GraphicsStyle With {.Name = "細線", .GraphicsStyleType = GraphicsStyleType.Projection})
        doc.AddElement(New GraphicsStyle With {.Name = "紅色線", .GraphicsStyleType = GraphicsStyleType.Projection})
        doc.AddElement(New FillPatternElement With {.Name = "斜線"})
        doc.AddElement(New FillPatternElement With {.Name = "<實體填滿>", .Pattern = New FillPattern With {.IsSolidFill = True}})

        ' Walls and floors
        For i = 0 To 1
            Dim w = doc.AddElement(New Wall With {.Name = "RC 牆 20cm", .Category = cat(BuiltInCategory.OST_Walls, "Walls"),
                .Extent = New BoundingBoxXYZ With {.Min = New XYZ(0, i * 30, 0), .Max = New XYZ(30, i * 30 + 0.66, 12)}})
            w.AddParameter("Comments", If(i = 0, "外牆", "內牆"), BuiltInParameter.ALL_MODEL_INSTANCE_COMMENTS)
            w.AddParameter("長度", 30.0)
        Next
        Dim floor = doc.AddElement(New Floor With {.Name = "RC 樓板 15cm", .Category = cat(BuiltInCategory.OST_Floors, "Floors"),
            .Extent = New BoundingBoxXYZ With {.Min = New XYZ(-5, -5, 11.5), .Max = New XYZ(35, 35, 12)}})
        floor.AddParameter("厚度", 0.5, BuiltInParameter.FLOOR_ATTR_THICKNESS_PARAM)
        floor.AddParameter("距樓層的高度偏移", 0.0, BuiltInParameter.FLOOR_HEIGHTABOVELEVEL_PARAM)

        ' Families: sleeves, pipe fittings and MEP equipment
        Dim family = Function(name As String, partType As Integer)
                         Dim f = doc.AddElement(New Family With {.Name = name})
                         f.AddParameter("Part Type", partType, BuiltInParameter.FAMILY_CONTENT_PART_TYPE)
                         Return f
                     End Function
        Dim symbol = Function(f As Family, name As String, bic As BuiltInCategory, catName As String) doc.AddElement(
                         New FamilySymbol With {.Family = f, .Name = name, .Category = cat(bic, catName)})
        Dim sleeveType = symbol(family("套管-圓形", 0), "套管 100", BuiltInCategory.OST_GenericModel, "Generic Models")
        Dim couplingType = symbol(family("管接頭", 13), "標準", BuiltInCategory.OST_PipeFitting, "Pipe Fittings")
        symbol(family("彎頭", 5), "標準", BuiltInCategory.OST_PipeFitting, "Pipe Fittings")
        Dim fcu = family("風機盤管", 0)
        symbol(fcu, "FCU-01", BuiltInCategory.OST_MechanicalEquipment, "Mechanical Equipment")
        symbol(fcu, "FCU-02", BuiltInCategory.OST_MechanicalEquipment, "Mechanical Equipment")
        symbol(family("撒水頭", 0), "SP-15", BuiltInCategory.OST_Sprinklers, "Sprinklers")

        For Each p In {New XYZ(5, 5, 0), New XYZ(20, 10, 0)}
            Dim s = doc.AddElement(New FamilyInstance With {.Symbol = sleeveType, .Name = sleeveType.Name, .Category = sleeveType.Category,
                .Location = New LocationPoint(p), .LevelId = levels(0).Id,
                .Extent = New BoundingBoxXYZ With {.Min = New XYZ(p.X - 0.2, p.Y - 0.2, 10.5), .Max = New XYZ(p.X + 0.2, p.Y + 0.2, 11.4)}})
            s.ChangeTypeId(sleeveType.Id)
            s.AddParameter("樓板厚度", 0.0)
            s.AddParameter("樓板偏移", 0.0)
        Next

        ' Two pipes in a line joined by a coupling
        Dim pipeType = doc.AddElement(New ElementType With {.Name = "PVC 管"})
        Dim pipes = {(0.0, 10.0), (10.0, 20.0)}.Select(Function(x) doc.AddElement(New Pipe(Line.CreateBound(New XYZ(x.Item1, 20, 9), New XYZ(x.Item2, 20, 9))) With {
            .Name = "PVC 管", .LevelId = levels(0).Id})).ToList()
        For Each p In pipes
            p.ChangeTypeId(pipeType.Id)
            p.AddParameter("偏移", 9.0, BuiltInParameter.RBS_OFFSET_PARAM)
        Next
        Dim coupling = doc.AddElement(New FamilyInstance With {.Symbol = couplingType, .Name = couplingType.Name, .Category = couplingType.Category,
            .Location = New LocationPoint(New XYZ(10, 20, 9))})
        coupling.MEPModel = New MEPModel(coupling)
        For Each p In pipes
            Dim end1 = p.ConnectorManager.Connectors.Cast(Of Connector)().First(Function(c) c.Origin.IsAlmostEqualTo(New XYZ(10, 20, 9)))
            Dim own As New Connector(coupling, end1.Origin)
            coupling.MEPModel.ConnectorManager.Connectors.Insert(own)
            own.ConnectTo(end1)
        Next
        doc.AddElement(New Duct(Line.CreateBound(New XYZ(0, 25, 10), New XYZ(20, 25, 10))) With {.Name = "矩形風管"})

        ' A schedule
        Dim schedule = doc.AddElement(New ViewSchedule With {.Name = "套管明細表"})
        schedule.GetTableData().GetSectionData(SectionType.Header).AddRow("套管明細表")
        Dim body = schedule.GetTableData().GetSectionData(SectionType.Body)
        body.AddRow("類型", "樓板厚度", "樓板偏移")
        body.AddRow("套管 100", "150", "0")
        body.AddRow("套管 100", "150", "0")

        ' Parameter filters, one of them on the view template
        Dim filters = {"給水管", "排水管", "消防管"}.Select(Function(n) doc.AddElement(New ParameterFilterElement With {.Name = n})).ToList()
        ' AddFilter checks for an open transaction through Document.RequireTransaction, so it is
        ' wrapped in one, unlike the AddElement calls above; in Revit every change to a document
        ' needs an open transaction.
        Using t As New Transaction(doc, "範本篩選器")
            t.Start()
            template.AddFilter(filters(1).Id)
            t.Commit()
        End Using

        ' A linked CAD file with blocks on a layer
        Dim layer = doc.AddElement(New GraphicsStyle With {.Name = "M-HVAC", .GraphicsStyleCategory = cat(BuiltInCategory.OST_ImportObjectStyles, "M-HVAC")})
        Dim cadType = doc.AddElement(New CADLinkType With {.Name = "plan.dwg", .FileReference = New ExternalFileReference("plan.dwg", "/cad/plan.dwg")})
        Dim blockSymbol = Function(name As String) doc.AddElement(New ElementType With {.Name = "plan.dwg." & name})
        Dim fcuBlock = blockSymbol("FCU")
        Dim spBlock = blockSymbol("SP")
        Dim cadLine = Line.CreateBound(New XYZ(0, 0, 0), New XYZ(30, 0, 0))
        cadLine.GraphicsStyleId = layer.Id
        Dim shape As New GeometryElement({Line.CreateBound(New XYZ(-1, 0, 0), New XYZ(1, 0, 0))})
        Dim place = Function(x As Double, y As Double, angle As Double, sym As Element)
                        Dim t = Transform.CreateRotationAtPoint(XYZ.BasisZ, angle, XYZ.Zero)
                        t.Origin = New XYZ(x, y, 0)
                        Return New GeometryInstance(shape, t, sym.Id) With {.GraphicsStyleId = layer.Id}
                    End Function
        Dim cadGeometry As New GeometryElement({New GeometryInstance(New GeometryElement(New GeometryObject() {
            place(5, 5, 0, fcuBlock), place(15, 5, Math.PI / 2, fcuBlock), place(25, 25, 0, spBlock),
            cadLine}), Transform.Identity, cadType.Id)})
        Dim cad = doc.AddElement(New ImportInstance With {.Name = "plan.dwg", .IsLinked = True, .GeometryData = cadGeometry})
        cad.ChangeTypeId(cadType.Id)

        doc.ActiveView = plan
        Dim uidoc As New UIDocument(doc)
        For Each v In {plan, plan2, DirectCast(view3d, View)}
            uidoc.OpenViews.Add(New UIView(v.Id))
        Next
        Return uidoc
    End Function

End Module
