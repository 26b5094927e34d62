Imports GarveDex
Imports Autodesk.Revit.DB.Plumbing

Public Class SleeveTests

    ''' <summary>
    ''' Returns a square footprint of side size starting at (x, y), spanning z0 to z1 in height.
    ''' </summary>
    Private Shared Function Box(x As Double, y As Double, z0 As Double, z1 As Double, Optional size As Double = 10) As BoundingBoxXYZ
        Return New BoundingBoxXYZ With {.Min = New XYZ(x, y, z0), .Max = New XYZ(x + size, y + size, z1)}
    End Function

    Private Shared Function AddFloor(doc As Document, extent As BoundingBoxXYZ, thickness As Double, offset As Double, Optional byName As Boolean = False) As Floor
        Dim f = doc.AddElement(New Floor With {.Extent = extent})
        ' With byName, both parameters carry BuiltInParameter.INVALID, so they can only be found
        ' by name. The linked floor uses this to show that lookup by name works.
        f.AddParameter("厚度", thickness, If(byName, BuiltInParameter.INVALID, BuiltInParameter.FLOOR_ATTR_THICKNESS_PARAM))
        f.AddParameter("距樓層的高度偏移", offset, If(byName, BuiltInParameter.INVALID, BuiltInParameter.FLOOR_HEIGHTABOVELEVEL_PARAM))
        Return f
    End Function

    Private Shared Function AddSleeve(doc As Document, family As String, typeName As String, extent As BoundingBoxXYZ, Optional readOnlyThickness As Boolean = False) As FamilyInstance
        Dim sym = doc.AddElement(New FamilySymbol With {.Name = typeName, .Family = doc.AddElement(New Family With {.Name = family})})
        Dim s = doc.AddElement(New FamilyInstance With {.Symbol = sym, .Extent = extent})
        ' The thickness and offset targets both start at 0. A read-only thickness must be skipped
        ' without stopping the offset write.
        s.AddParameter("樓板厚度", 0.0, isReadOnly:=readOnlyThickness)
        s.AddParameter("樓板偏移", 0.0)
        Return s
    End Function

    ''' <summary>
    ''' Returns thickness then offset, for example "0.5 0.2".
    ''' </summary>
    Private Shared Function Written(e As Element) As String
        Return $"{e.LookupParameter("樓板厚度").AsDouble()} {e.LookupParameter("樓板偏移").AsDouble()}"
    End Function

    Private Shared Function Confirm() As Action(Of FrmSleeveParamOptions)
        Return Sub(f) Field(Of Button)(f, "btnOK").PerformClick()
    End Function

    <Fact>
    Public Sub Writes_the_nearest_floor_above_from_the_host_and_its_links()
        Dim doc As New Document()
        AddFloor(doc, Box(0, 0, 10, 10.5), 0.5, 0.2)
        AddFloor(doc, Box(100, 0, 20, 20.5), 0.5, 0.2)
        Dim linked As New Document()
        AddFloor(linked, Box(0, 0, 8, 8.4), 0.4, 0.1, byName:=True)
        doc.AddElement(New RevitLinkInstance With {.LinkDocument = linked, .LinkTransform = Transform.CreateTranslation(New XYZ(100, 0, 0))})
        ' The same link turned 45° about Z at x = 200: its floor covers x 192.9 to 207.1.
        Dim turned = Transform.CreateRotation(XYZ.BasisZ, Math.PI / 4)
        turned.Origin = New XYZ(200, 0, 0)
        doc.AddElement(New RevitLinkInstance With {.LinkDocument = linked, .LinkTransform = turned})
        ' The turned sleeve, x 203 to 204 and y 5 to 6, lies inside the rotated link floor. That
        ' floor's underside at z 8 is just above the sleeve's top at 7.9.
        Dim turnedSleeve = AddSleeve(doc, "圓管", "套管 B", Box(203, 5, 7, 7.9, 1))
        ' The host sleeve sits under the host floor at z 10. The link sleeve at x 104 is under
        ' both the link floor at 8 and the host floor at 20, and the nearer one, at 8, wins.
        Dim hostSleeve = AddSleeve(doc, "套管-圓形", "100", Box(4, 4, 9, 9.8, 1))
        Dim linkSleeve = AddSleeve(doc, "圓管", "套管 A", Box(104, 4, 7, 7.9, 1))
        ' The door has the same parameters but no 套管 in its family or type name, and it stays 0 0.
        ' Every counted element has 套管 in one of those names.
        Dim door = AddSleeve(doc, "門", "D1", Box(4, 4, 9, 9.8, 1))
        Dim pipeType = doc.AddElement(New ElementType With {.Name = "套管用管"})
        ' A pipe whose type name contains 套管 also counts, and it takes the host floor at z 10
        ' above its z 9.5.
        Dim pipe = doc.AddElement(New Pipe(Line.CreateBound(New XYZ(2, 2, 9.5), New XYZ(3, 2, 9.5))))
        pipe.ChangeTypeId(pipeType.Id)
        pipe.AddParameter("樓板厚度", 0.0)
        pipe.AddParameter("樓板偏移", 0.0)

        OnForm(Confirm())
        Dim run = Host.Run(New CmdWriteSleeveParameter(), NewApp(doc))
        Assert.Equal(Result.Succeeded, run.Result)
        Assert.Equal("0.5 0.2", Written(hostSleeve))
        Assert.Equal("0.4 0.1", Written(linkSleeve))
        Assert.Equal("0.4 0.1", Written(turnedSleeve))
        Assert.Equal("0.5 0.2", Written(pipe))
        Assert.Equal("0 0", Written(door))
        ' Four matches are counted: three sleeves and the pipe, with the door excluded.
        Assert.Contains("共找到套管：4 個", run.Output)
        Assert.Contains("成功寫入【樓板厚度】：4 個", run.Output)
        Assert.Contains("成功寫入【樓板偏移】：4 個", run.Output)
    End Sub

    <Fact>
    Public Sub Falls_back_to_a_floor_the_sleeve_passes_through_and_skips_read_only_targets()
        Dim doc As New Document()
        AddFloor(doc, Box(0, 0, 10, 10.5), 0.5, 0.2)
        ' This sleeve, z 10.1 to 10.4, sits inside the floor slab 10 to 10.5 with no floor above
        ' it, so that slab is used. Its read-only thickness stays 0 and is not counted, while the
        ' offset is written.
        Dim through = AddSleeve(doc, "套管", "T", Box(4, 4, 10.1, 10.4, 1), readOnlyThickness:=True)
        OnForm(Confirm())
        Dim run = Host.Run(New CmdWriteSleeveParameter(), NewApp(doc))
        Assert.Equal("0 0.2", Written(through))
        Assert.Contains("成功寫入【樓板厚度】：0 個", run.Output)
        Assert.Contains("成功寫入【樓板偏移】：1 個", run.Output)
    End Sub

    <Fact>
    Public Sub Cancels_without_sleeves_or_floors()
        Dim noSleeve As New Document()
        AddFloor(noSleeve, Box(0, 0, 10, 10.5), 0.5, 0.2)
        OnForm(Confirm())
        Dim run = Host.Run(New CmdWriteSleeveParameter(), NewApp(noSleeve))
        Assert.Equal(Result.Cancelled, run.Result)
        ' With no sleeve present, the cancel output quotes 套管.
        Assert.Contains("""套管""", run.Output)

        Dim noFloor As New Document()
        AddSleeve(noFloor, "套管", "T", Box(4, 4, 9, 9.8, 1))
        OnForm(Confirm())
        run = Host.Run(New CmdWriteSleeveParameter(), NewApp(noFloor))
        Assert.Equal(Result.Cancelled, run.Result)
        Assert.Contains("沒有找到任何樓板", run.Output)
    End Sub

    <Fact>
    Public Sub Options_form_keeps_open_on_a_blank_field_and_cancel_reads_nothing()
        Dim message As String = Nothing
        OnForm(Of FrmSleeveParamOptions)(Sub(f)
                                             ' A blank offset parameter name keeps the form open
                                             ' and shows a message. The second handler then
                                             ' presses Cancel, and the command ends Cancelled.
                                             Field(Of TextBox)(f, "txtParamOffset").Text = " "
                                             Field(Of Button)(f, "btnOK").PerformClick()
                                         End Sub)
        OnMessageBox(Sub(text) message = text)
        OnForm(Of FrmSleeveParamOptions)(Sub(f) Field(Of Button)(f, "btnCancel").PerformClick())
        Assert.Equal(Result.Cancelled, Run(New CmdWriteSleeveParameter(), NewApp(New Document())).Result)
        Assert.Equal("請輸入偏移參數名稱", message)
    End Sub

End Class
