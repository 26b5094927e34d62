' Writes the thickness and level offset of the floor just above each sleeve into two parameters of
' that sleeve, with the keyword and the parameter names taken from an options dialog. Candidates
' are family instances, pipes and ducts whose family or type name contains the keyword. Floors
' come from the host model and from every loaded link, and linked floor boxes are moved into host
' coordinates by the link transform. For each sleeve the code first looks for the nearest floor
' whose bottom sits at or above the sleeve top, then falls back to a floor whose height range
' holds the sleeve centre. All writes happen in one transaction, followed by a usage record and a
' summary dialog.
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports System.Linq

<Transaction(TransactionMode.Manual)>
Public Class CmdWriteSleeveParameter
    Implements IExternalCommand

    ''' <summary>
    ''' Runs in a fixed order: licence gate, options dialog, candidate collection, floor collection,
    ''' then one transaction; each early exit returns Cancelled before any model change.
    ''' </summary>
    Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute

        Dim uidoc As UIDocument = commandData.Application.ActiveUIDocument
        Dim doc As Document = uidoc.Document

        Dim rm As Resources.ResourceManager = New Resources.ResourceManager("GarveDex.Strings", GetType(Globals).Assembly)
        Dim machineCode = LicenseManager.GetMachineCode()
        ' When no licence matches this machine code and the trial has expired, the licence form is
        ' shown and the command stops; an unexpired trial falls through to the normal path.
        If Not LicenseManager.IsLicensed(machineCode) Then
            If TrialManager.IsTrialExpired Then
                MessageBox.Show(rm.GetString("Msg_TrialExpired_Body"), rm.GetString("Msg_TrialExpired_Title"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                Dim LicenseForm = New FrmLicenseForm(machineCode)
                LicenseForm.ShowDialog()
                Return Result.Cancelled
            End If
        End If

        ' ── 0. 開啟設定視窗 ──────────────────────────────────────────
        Dim frm As New FrmSleeveParamOptions()
        ' Any result other than OK, including closing the dialog, cancels the command before any
        ' option is read.
        If frm.ShowDialog() <> DialogResult.OK Then Return Result.Cancelled

        Dim sleeveKeyword As String = frm.SleeveKeyword
        Dim paramThicknessName As String = frm.ParamThicknessName
        Dim paramOffsetName As String = frm.ParamOffsetName
        Dim includeFamilyInstance As Boolean = frm.IncludeFamilyInstance
        Dim includePipes As Boolean = frm.IncludePipes
        Dim includeDucts As Boolean = frm.IncludeDucts

        ' ── 1. 收集所有符合關鍵字的元素 ──────────────────────────────
        Dim sleeveElements As New List(Of Element)

        ' The three collectors append into one list, so the order is family instances, then pipes,
        ' then ducts; matching ignores case, and an empty keyword matches every element of the
        ' chosen classes.
        If includeFamilyInstance Then
            sleeveElements.AddRange(
                New FilteredElementCollector(doc).OfClass(GetType(FamilyInstance)).Cast(Of FamilyInstance)().Where(
                    Function(inst)
                        ' A missing symbol gives an empty name, which never matches a non-empty
                        ' keyword.
                        Dim famName As String = If(inst.Symbol?.FamilyName, "")
                        Dim typeName As String = If(inst.Symbol?.Name, "")
                        Return CiContains(famName, sleeveKeyword) OrElse CiContains(typeName, sleeveKeyword)
                    End Function))
        End If

        If includePipes Then
            sleeveElements.AddRange(
                New FilteredElementCollector(doc).OfClass(GetType(Plumbing.Pipe)).Cast(Of Plumbing.Pipe)().Where(
                    Function(p)
                        ' Pipes and ducts are matched on their type name only.
                        Dim typeName As String = If(doc.GetElement(p.GetTypeId())?.Name, "")
                        Return CiContains(typeName, sleeveKeyword)
                    End Function))
        End If

        If includeDucts Then
            sleeveElements.AddRange(
                New FilteredElementCollector(doc).OfClass(GetType(Mechanical.Duct)).Cast(Of Mechanical.Duct)().Where(
                    Function(d)
                        Dim typeName As String = If(doc.GetElement(d.GetTypeId())?.Name, "")
                        Return CiContains(typeName, sleeveKeyword)
                    End Function))
        End If

        If sleeveElements.Count = 0 Then
            TaskDialog.Show("套管參數", $"找不到符合關鍵字 ""{sleeveKeyword}"" 的元素。")
            Return Result.Cancelled
        End If

        ' The total counts every collected candidate, including those later skipped for having no
        ' bounding box or no matching floor, so it can exceed both success counts.
        Dim totalSleeveCount As Integer = sleeveElements.Count
        Dim successThickness As Integer = 0
        Dim successOffset As Integer = 0

        ' ── 2. 收集所有樓板 ──────────────────────────────────────────
        Dim floors As List(Of Floor) =
            New FilteredElementCollector(doc).OfClass(GetType(Floor)).Cast(Of Floor)().ToList()

        ' ── 3. 收集連結模型的樓板 ────────────────────────────────────
        Dim linkedFloors As New List(Of Tuple(Of Floor, Transform))
        ' Links that are not loaded return no document and are skipped; each linked floor is
        ' stored with its link's transform because its bounding box is in the link's own
        ' coordinates.
        For Each linkInst As RevitLinkInstance In New FilteredElementCollector(doc).OfClass(GetType(RevitLinkInstance)).Cast(Of RevitLinkInstance)()
            Dim linkDoc As Document = linkInst.GetLinkDocument()
            If linkDoc Is Nothing Then Continue For
            Dim tf As Transform = linkInst.GetTransform()

            For Each f As Floor In New FilteredElementCollector(linkDoc).OfClass(GetType(Floor)).Cast(Of Floor)()
                linkedFloors.Add(Tuple.Create(f, tf))
            Next
        Next

        If floors.Count = 0 AndAlso linkedFloors.Count = 0 Then
            TaskDialog.Show("套管參數", "沒有找到任何樓板。")
            Return Result.Cancelled
        End If

        ' A height tolerance of 5 mm in internal feet, about 0.0164 ft, so a floor slightly below
        ' the sleeve top still counts as above it.
        Dim tolerance As Double = UnitUtils.ConvertToInternalUnits(5.0, UnitTypeId.Millimeters)

        ' ── 4. 主流程：逐個套管找最近樓板並寫入參數 ─────────────────
        Using trans As New Transaction(doc, "寫入樓板厚度與偏移（上板）")
            trans.Start()

            For Each sleeve In sleeveElements
                ' The model bounding box (no view) is used; a sleeve without one gets no values
                ' and is not counted as a success.
                Dim sleeveBB As BoundingBoxXYZ = sleeve.get_BoundingBox(Nothing)
                If sleeveBB Is Nothing Then Continue For

                Dim sleeveTop As Double = sleeveBB.Max.Z
                Dim sleeveCenterZ As Double = (sleeveBB.Min.Z + sleeveBB.Max.Z) / 2.0

                ' ── 搜尋本機樓板 ──────────────────────
                Dim matchedFloor As Floor = Nothing
                ' bestHostDist is shared by the host and linked loops, so the nearest floor over
                ' both lists wins; with equal distances the strict less-than keeps the floor found
                ' first, which favours host floors.
                Dim bestHostDist As Double = Double.MaxValue

                For Each floor In floors
                    Dim floorBB As BoundingBoxXYZ = floor.get_BoundingBox(Nothing)
                    If floorBB Is Nothing Then Continue For
                    If Not IsXYOverlap(sleeveBB, floorBB) Then Continue For

                    ' dz is the gap from the sleeve top up to the floor bottom. Example: a sleeve
                    ' top at 10.000 ft with floor A's bottom at 10.010 gives dz 0.010, and floor B
                    ' at 12.0 gives 2.0, so A is kept; a bottom at 9.990 gives -0.010, still
                    ' within -0.0164 and accepted.
                    Dim dz As Double = floorBB.Min.Z - sleeveTop
                    If dz >= -tolerance AndAlso dz < bestHostDist Then
                        bestHostDist = dz
                        matchedFloor = floor
                    End If
                Next

                ' ── 搜尋連結樓板 ─────────────────────
                For Each pair In linkedFloors
                    Dim floor As Floor = pair.Item1
                    Dim tf As Transform = pair.Item2

                    Dim floorBB As BoundingBoxXYZ = floor.get_BoundingBox(Nothing)
                    If floorBB Is Nothing Then Continue For

                    ' Moving the box into host coordinates before the XY test keeps a moved or
                    ' rotated link comparable with the host sleeve.
                    Dim bbW As BoundingBoxXYZ = TransformBBox(floorBB, tf)
                    If Not IsXYOverlap(sleeveBB, bbW) Then Continue For

                    Dim dz As Double = bbW.Min.Z - sleeveTop
                    If dz >= -tolerance AndAlso dz < bestHostDist Then
                        bestHostDist = dz
                        ' The linked floor element itself is kept, so its thickness and offset are
                        ' later read from the link document.
                        matchedFloor = floor
                    End If
                Next

                ' ── fallback 1：本機樓板 Z 穿模 ─────────
                If matchedFloor Is Nothing Then
                    ' Used only when no floor lies at or above the sleeve: takes the first
                    ' XY-overlapping host floor whose height range, widened by the tolerance,
                    ' holds the sleeve centre, not the nearest such floor.
                    For Each floor In floors
                        Dim floorBB As BoundingBoxXYZ = floor.get_BoundingBox(Nothing)
                        If floorBB Is Nothing Then Continue For
                        If Not IsXYOverlap(sleeveBB, floorBB) Then Continue For

                        If (floorBB.Min.Z - tolerance) <= sleeveCenterZ AndAlso sleeveCenterZ <= (floorBB.Max.Z + tolerance) Then
                            matchedFloor = floor
                            Exit For
                        End If
                    Next
                End If

                ' ── fallback 2：連結模型 Z 穿模 ─────────
                If matchedFloor Is Nothing Then
                    ' Linked floors are tried only after every host floor has failed the same
                    ' centre test.
                    For Each pair In linkedFloors
                        Dim floor As Floor = pair.Item1
                        Dim tf As Transform = pair.Item2

                        Dim floorBB As BoundingBoxXYZ = floor.get_BoundingBox(Nothing)
                        If floorBB Is Nothing Then Continue For

                        Dim bbW As BoundingBoxXYZ = TransformBBox(floorBB, tf)
                        If Not IsXYOverlap(sleeveBB, bbW) Then Continue For

                        If (bbW.Min.Z - tolerance) <= sleeveCenterZ AndAlso sleeveCenterZ <= (bbW.Max.Z + tolerance) Then
                            matchedFloor = floor
                            Exit For
                        End If
                    Next
                End If

                ' ── 寫入參數 ─────────────────────────
                If matchedFloor IsNot Nothing Then
                    ' A thickness of 0 means neither floor parameter gave a positive value, and
                    ' then the sleeve's thickness parameter is left untouched.
                    Dim thickness As Double = GetFloorThickness(matchedFloor)
                    If thickness > 0 Then
                        Dim param As Parameter = sleeve.LookupParameter(paramThicknessName)
                        If param IsNot Nothing AndAlso Not param.IsReadOnly Then
                            ' The count rises only when Set reports success; a missing or
                            ' read-only parameter on the sleeve is passed over without a message.
                            If param.Set(thickness) Then
                                successThickness += 1
                            End If
                        End If
                    End If

                    ' Unlike thickness, the offset is written even when it is zero or negative,
                    ' including the 0.0 returned when the floor has neither offset parameter.
                    Dim offset As Double = GetFloorLevelOffset(matchedFloor)
                    Dim paramOffset As Parameter = sleeve.LookupParameter(paramOffsetName)
                    If paramOffset IsNot Nothing AndAlso Not paramOffset.IsReadOnly Then
                        If paramOffset.Set(offset) Then
                            successOffset += 1
                        End If
                    End If
                End If
            Next

            ' All parameter writes of the run are committed together in this single transaction.
            trans.Commit()
        End Using

        ' 記錄使用次數
        UsageTracker.TrackFeature("套管參數", Environment.UserName)

        ' The summary repeats the inputs and the counts; the two success counts are independent,
        ' so a sleeve can be counted for one parameter and not the other.
        TaskDialog.Show("套管參數",
                    $"關鍵字：「{sleeveKeyword}」{Environment.NewLine}" &
                    $"厚度參數名：「{paramThicknessName}」{Environment.NewLine}" &
                    $"偏移參數名：「{paramOffsetName}」{Environment.NewLine}{Environment.NewLine}" &
                    $"共找到套管：{totalSleeveCount} 個{Environment.NewLine}" &
                    $"成功寫入【{paramThicknessName}】：{successThickness} 個{Environment.NewLine}" &
                    $"成功寫入【{paramOffsetName}】：{successOffset} 個")

        Return Result.Succeeded
    End Function

    ' ── 工具方法 ──────────────────────────────────────────────────
    Private Shared Function CiContains(haystack As String, needle As String) As Boolean
        ' An empty or null keyword matches everything; otherwise an empty name never matches.
        ' Example: "sl" is found in "Sleeve-100" because case is ignored.
        If String.IsNullOrEmpty(needle) Then Return True
        If String.IsNullOrEmpty(haystack) Then Return False
        Return haystack.IndexOf(needle, StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    Private Shared Function IsXYOverlap(a As BoundingBoxXYZ, b As BoundingBoxXYZ) As Boolean
        If a Is Nothing OrElse b Is Nothing Then Return False
        ' Only X and Y are compared; the ranges are closed, so boxes that merely touch at an edge
        ' count as overlapping.
        Return (a.Max.X >= b.Min.X AndAlso a.Min.X <= b.Max.X) AndAlso
               (a.Max.Y >= b.Min.Y AndAlso a.Min.Y <= b.Max.Y)
    End Function

    ''' <summary>
    ''' All eight corners are transformed, so a rotated link gives the box that holds them all. The
    ''' per-axis Min/Max keeps Min below Max even when the transform flips an axis.
    ''' </summary>
    Private Shared Function TransformBBox(src As BoundingBoxXYZ, tf As Transform) As BoundingBoxXYZ
        Dim pts As List(Of XYZ) = (From x In {src.Min.X, src.Max.X} From y In {src.Min.Y, src.Max.Y} From z In {src.Min.Z, src.Max.Z}
                                   Select tf.OfPoint(New XYZ(x, y, z))).ToList()

        Dim minPt As New XYZ(pts.Min(Function(p) p.X), pts.Min(Function(p) p.Y), pts.Min(Function(p) p.Z))
        Dim maxPt As New XYZ(pts.Max(Function(p) p.X), pts.Max(Function(p) p.Y), pts.Max(Function(p) p.Z))

        ' The new box keeps its default identity transform, so callers read its Min and Max
        ' directly as host coordinates.
        Dim bb As New BoundingBoxXYZ()
        bb.Min = minPt
        bb.Max = maxPt
        Return bb
    End Function

    Private Shared Function GetFloorThickness(floor As Floor) As Double
        ' The built-in thickness is tried first, then a parameter looked up by its display name; a
        ' value is accepted only if it is stored as a double and is greater than zero, and 0.0
        ' tells the caller that none was found.
        Dim bip As Parameter = floor.get_Parameter(BuiltInParameter.FLOOR_ATTR_THICKNESS_PARAM)
        If bip IsNot Nothing AndAlso bip.StorageType = StorageType.Double Then
            Dim v As Double = bip.AsDouble()
            If v > 0 Then Return v
        End If
        Dim p As Parameter = floor.LookupParameter("厚度")
        If p IsNot Nothing AndAlso p.StorageType = StorageType.Double Then
            Dim v As Double = p.AsDouble()
            If v > 0 Then Return v
        End If
        Return 0.0
    End Function

    Private Shared Function GetFloorLevelOffset(floor As Floor) As Double
        ' The same two-step lookup as thickness, but any double value is returned as is, so 0.0 is
        ' both a real offset and the not-found result.
        Dim bip As Parameter = floor.get_Parameter(BuiltInParameter.FLOOR_HEIGHTABOVELEVEL_PARAM)
        If bip IsNot Nothing AndAlso bip.StorageType = StorageType.Double Then Return bip.AsDouble()

        Dim p As Parameter = floor.LookupParameter("距樓層的高度偏移")
        If p IsNot Nothing AndAlso p.StorageType = StorageType.Double Then Return p.AsDouble()

        Return 0.0
    End Function
End Class
