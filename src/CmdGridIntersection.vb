' Marks each intersection of straight grid lines in the active plan view with a detail circle and
' a text note that names the two grids. After the license check, it keeps the view's grids whose
' curve is a Line and tests each unordered pair through GetIntersection. The points and their
' sorted name pairs are gathered before anything is drawn. The user then picks a text note type,
' and a single transaction creates the arcs and the label for every point, so all markers are
' committed together.
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

Imports System.Resources

<Transaction(TransactionMode.Manual)>
Public Class CmdGridIntersection
    Implements IExternalCommand

    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
        Dim uiApp As UIApplication = commandData.Application
        Dim uiDoc As UIDocument = uiApp.ActiveUIDocument
        Dim doc As Document = uiDoc.Document
        Dim activeView As View = doc.ActiveView
        Dim rm As New ResourceManager("GarveDex.Strings", System.Reflection.Assembly.GetExecutingAssembly())

        ' === 授權 gate ===
        Dim machineCode As String = LicenseManager.GetMachineCode()
        If Not LicenseManager.IsLicensed(machineCode) Then
            If TrialManager.IsTrialExpired() Then
                MessageBox.Show(rm.GetString("Msg_TrialExpired_Body"), rm.GetString("Msg_TrialExpired_Title"), MessageBoxButtons.OK, MessageBoxIcon.Information)

                Dim frm As New FrmLicenseForm(machineCode)
                frm.ShowDialog()
                Return Result.Cancelled
            End If
        End If

        ' A plan view is required because markers are placed at its sketch plane height (its
        ' level's when it has no sketch plane) and detail curves belong to one view.
        If Not (TypeOf activeView Is ViewPlan) Then
            TaskDialog.Show(rm.GetString("Msg_GridMark_Title"), rm.GetString("Msg_GridMark_RequirePlan"))
            Return Result.Cancelled
        End If

        ' 收集視圖中的軸線
        Dim gridsInView As List(Of Grid) = New FilteredElementCollector(doc, activeView.Id) _
            .OfClass(GetType(Grid)) _
            .Cast(Of Grid)() _
            .ToList()

        ' 過濾：只保留直線
        Dim lineGrids As List(Of Grid) = gridsInView.Where(Function(g) TypeOf g.Curve Is Line).ToList()

        ' At least two grids are needed to form a pair. With fewer, the command shows a message
        ' and ends with Succeeded rather than an error.
        If lineGrids.Count < 2 Then
            TaskDialog.Show(rm.GetString("Msg_GridMark_Title"), rm.GetString("Msg_GridMark_TooFewGrids"))
            Return Result.Succeeded
        End If

        ' 收集所有軸線交點及名稱標記
        Dim intersectData As New List(Of (xyz As XYZ, name As String))
        ' The nested loops visit each unordered pair once, so n grids give n(n-1)/2 tests; for
        ' example, 5 grids give 10.
        For a As Integer = 0 To lineGrids.Count - 2
            For b As Integer = a + 1 To lineGrids.Count - 1
                Dim grid1 As Grid = lineGrids(a)
                Dim grid2 As Grid = lineGrids(b)
                Dim line1 As Line = TryCast(grid1.Curve, Line)
                Dim line2 As Line = TryCast(grid2.Curve, Line)
                Dim pt As XYZ = GetIntersection(line1, line2)
                If pt IsNot Nothing Then
                    ' 名稱排序，避免交叉寫出（例如 T-A-B 和 A-T-B）
                    Dim gridNames As String() = {grid1.Name, grid2.Name}
                    ' Sorting makes the label independent of collection order: grids "B" and "3"
                    ' give "3-B" whichever grid comes first.
                    Dim namePair As String = String.Join("-", gridNames.OrderBy(Function(x) x))
                    intersectData.Add((pt, namePair))
                End If
            Next
        Next

        If intersectData.Count = 0 Then
            TaskDialog.Show(rm.GetString("Msg_GridMark_Title"), rm.GetString("Msg_GridMark_NoIntersection"))
            Return Result.Succeeded
        End If

        ' 取得所有文字樣式
        Dim textTypes As List(Of TextNoteType) = New FilteredElementCollector(doc) _
            .OfClass(GetType(TextNoteType)) _
            .Cast(Of TextNoteType)() _
            .ToList()

        ' Labels need a text note type, so a document with none ends the command with Failed.
        If textTypes.Count = 0 Then
            TaskDialog.Show(rm.GetString("Msg_GridMark_Title"), rm.GetString("Msg_GridMark_NoTextType"))
            Return Result.Failed
        End If

        ' 顯示選擇對話框
        Dim dlg As New FrmTextTypeSelect(textTypes)
        ' Closing the dialog without OK, or without choosing a type, cancels before the
        ' transaction starts, so nothing is created.
        If dlg.ShowDialog() <> System.Windows.Forms.DialogResult.OK OrElse dlg.SelectedTypeId Is Nothing Then
            Return Result.Cancelled
        End If
        Dim selectedTypeId As ElementId = dlg.SelectedTypeId


        Using t As New Transaction(doc, rm.GetString("Msg_GridMark_Log"))
            t.Start()

            For Each data As (xyz As XYZ, name As String) In intersectData
                ' 使用 SketchPlane 的高度
                Dim refZ As Double = If(activeView.SketchPlane?.GetPlane().Origin.Z, If(activeView.GenLevel?.Elevation, 0))
                Dim markerOrigin As New XYZ(data.xyz.X, data.xyz.Y, refZ)

                ' 畫圓形標記幾何線 (半徑 1000 公厘)
                Dim r As Double = 1000.0 / 304.8
                Dim c1 As XYZ = markerOrigin + New XYZ(r, 0, 0)
                Dim c2 As XYZ = markerOrigin + New XYZ(0, r, 0)
                Dim c3 As XYZ = markerOrigin + New XYZ(-r, 0, 0)
                ' The full circle is drawn as two arcs. Arc.Create takes two end points and a
                ' point on the curve, so the first arc runs from +X to -X through +Y. The second
                ' arc runs from -X back to +X through -Y.
                Dim arc1 As Arc = Arc.Create(c1, c3, c2)
                Dim arc2 As Arc = Arc.Create(c3, c1, markerOrigin + New XYZ(0, -r, 0))
                Dim circleLine1 As DetailCurve = doc.Create.NewDetailCurve(activeView, arc1)
                Dim circleLine2 As DetailCurve = doc.Create.NewDetailCurve(activeView, arc2)

                ' 設定細線為紅色細線
                Try
                    ' 從文檔中查找合適的紅色線型
                    Dim lineStyles = New FilteredElementCollector(doc).
                                    OfClass(GetType(GraphicsStyle)).
                                    Cast(Of GraphicsStyle)()

                    ' 嘗試匹配常用的名稱模式
                    Dim redStyle = lineStyles.FirstOrDefault(Function(s)
                                                                 Return s.GraphicsStyleType = GraphicsStyleType.Projection AndAlso
                                                               (s.Name.Contains("紅") OrElse
                                                                s.Name.ToLower().Contains("red"))
                                                             End Function)
                    If redStyle IsNot Nothing Then
                        circleLine1.LineStyle = redStyle
                        circleLine2.LineStyle = redStyle
                    End If
                Catch ex As Exception
                    ' 無法設置顏色時忽略，保留默認線型
                End Try


                Dim textContent = "◉" & data.name
                Dim textOpt As New TextNoteOptions(selectedTypeId) With {
            .HorizontalAlignment = HorizontalTextAlignment.Center,
            .VerticalAlignment = VerticalTextAlignment.Middle,
            .Rotation = 0
        }
                ' The label is centred on the circle's centre, uses the chosen type, and reads as
                ' the glyph followed by the sorted grid pair.
                TextNote.Create(doc, activeView.Id, markerOrigin, textContent, textOpt)
            Next

            t.Commit()
        End Using

        ' 追蹤功能使用情況
        UsageTracker.TrackFeature("軸交標記", Environment.UserName)
        Return Result.Succeeded
    End Function

    Private Function GetIntersection(line1 As Line, line2 As Line) As XYZ
        If line1 Is Nothing OrElse line2 Is Nothing Then
            Return Nothing
        End If
        Try
            Dim resultArray As New IntersectionResultArray()
            Dim status As SetComparisonResult = line1.Intersect(line2, resultArray)
            ' Only an Overlap result that has at least one point counts. Any other status, or an
            ' exception from Intersect, returns Nothing, and the caller then skips that pair.
            If status = SetComparisonResult.Overlap AndAlso resultArray.Size > 0 Then
                Return resultArray.Item(0).XYZPoint
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
