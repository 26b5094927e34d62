' Creates a section view from a box the user drags in the active plan view, then opens it. After
' the licence and trial gate, the vertical range runs from the plan's level up to the next level
' by elevation. The user then picks a crossing box and a facing direction. That direction decides
' which edge of the box holds the section origin and which way its depth sweeps. The resulting
' BoundingBoxXYZ goes to ViewSection.CreateSection, using the first section view type found,
' inside one transaction.
Imports System.Resources
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection

<Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)>
Public Class CmdSectionByBox
    Implements Autodesk.Revit.UI.IExternalCommand

    Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
        Dim uiApp As UIApplication = commandData.Application
        Dim uidoc As UIDocument = uiApp.ActiveUIDocument
        Dim doc As Document = uidoc.Document

        ' 獲取本地化資源管理器
        Dim rm As New ResourceManager("GarveDex.Strings", Globals.Assembly)

        ' --- 授權與試用期檢查 ---
        Dim machineCode As String = LicenseManager.GetMachineCode()

        If Not LicenseManager.IsLicensed(machineCode) Then
            If TrialManager.IsTrialExpired() Then
                MessageBox.Show(rm.GetString("Msg_TrialExpired_Body"), rm.GetString("Msg_TrialExpired_Title"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                Dim licenseForm As New FrmLicenseForm(machineCode)
                licenseForm.ShowDialog()
                Return Result.Cancelled
            End If
        End If
        ' --- 檢查結束 ---

        ' 檢查是否在平面視圖中
        Dim planView As ViewPlan = TryCast(doc.ActiveView, ViewPlan)
        If planView Is Nothing Then
            TaskDialog.Show(rm.GetString("CmdSectionByBox_PlanPromptTitle"), rm.GetString("CmdSectionByBox_PlanPromptMsg"))
            Return Result.Succeeded
        End If

        ' 獲取當前平面視圖所在的樓層
        Dim currentLevel As Level = planView.GenLevel
        ' A plan view with no generating level gives no vertical range, so this case is reported
        ' as Failed.
        If currentLevel Is Nothing Then
            TaskDialog.Show(rm.GetString("CmdSectionByBox_ErrorTitle"), rm.GetString("CmdSectionByBox_Error_NoLevel"))
            Return Result.Failed
        End If

        ' 查找下一個樓層以定義剖面視圖的垂直範圍
        Dim allLevels As List(Of Level) = New FilteredElementCollector(doc).OfClass(GetType(Level)).Cast(Of Level)().OrderBy(Function(l) l.Elevation).ToList()
        ' First throws if the level is missing from the list, so any index it returns is never
        ' negative and the >= 0 test below always holds.
        Dim currentLevelIndex As Integer = allLevels.IndexOf(allLevels.First(Function(l) l.Id = currentLevel.Id))
        Dim topElevation As Double = currentLevel.ProjectElevation
        Dim bottomElevation As Double = currentLevel.ProjectElevation ' 平面視圖的底部即為其樓層高度
        ' With levels at 0, 12 and 24 ft and the view on the 12 ft level, bottom is 12 and top is
        ' 24. On the highest level, top becomes bottom + 10 in internal feet.
        If currentLevelIndex >= 0 AndAlso allLevels.Count > currentLevelIndex + 1 Then
            topElevation = allLevels(currentLevelIndex + 1).ProjectElevation
        Else
            topElevation = currentLevel.ProjectElevation + 10 ' 若無上一層，則給一個預設高度
        End If


        ' 讓使用者框選範圍
        Dim pickedArea As PickedBox
        Try
            ' Pressing Esc, or any other pick failure, throws and ends the command as Cancelled
            ' without a message.
            pickedArea = uidoc.Selection.PickBox(PickBoxStyle.Crossing, rm.GetString("CmdSectionByBox_PickBoxPrompt"))
            ' A box is rejected only when both its X and Y extents are under 0.01 ft, so a thin
            ' box that is long in one direction still passes.
            If pickedArea Is Nothing OrElse (Math.Abs(pickedArea.Min.X - pickedArea.Max.X) < 0.01 AndAlso Math.Abs(pickedArea.Min.Y - pickedArea.Max.Y) < 0.01) Then
                TaskDialog.Show(rm.GetString("CmdSectionByBox_PickBoxErrorTitle"), rm.GetString("CmdSectionByBox_PickBoxErrorMsg"))
                Return Result.Cancelled
            End If
        Catch ex As Exception
            Return Result.Cancelled
        End Try

        Try
            ' 彈出視窗讓使用者選擇面向方向
            Dim dirForm As New FrmSectionDirection()
            If dirForm.ShowDialog() <> DialogResult.OK Then
                Return Result.Cancelled
            End If
            Dim selectedDirection As SectionDirection = dirForm.Result

            ' 根據所選方向，計算視圖的原點和方向
            Dim minX As Double = Math.Min(pickedArea.Min.X, pickedArea.Max.X)
            Dim maxX As Double = Math.Max(pickedArea.Min.X, pickedArea.Max.X)
            Dim minY As Double = Math.Min(pickedArea.Min.Y, pickedArea.Max.Y)
            Dim maxY As Double = Math.Max(pickedArea.Min.Y, pickedArea.Max.Y)
            Dim zRange As Double = topElevation - bottomElevation

            Dim origin As XYZ = Nothing
            Dim viewUp As XYZ = Nothing
            Dim viewDirection As XYZ = XYZ.BasisZ
            Dim viewRight As XYZ = Nothing
            Dim width As Double = 0
            Dim height As Double = 0
            Dim depth As Double = 0

            ' In every case the origin sits at mid-height on one edge of the picked box, and
            ' viewRight points from that edge across it, so the range 0 to depth covers the whole
            ' pick. For example, X 0..20, Y 0..10 and 上 give origin (10, 10, mid), viewRight -Y,
            ' width 20 and depth 10.
            Select Case selectedDirection
                Case SectionDirection.上 ' 往上看，視線投射方向為 -Y
                    origin = New XYZ((minX + maxX) / 2, maxY, (bottomElevation + topElevation) / 2)
                    viewRight = -XYZ.BasisY
                    viewUp = XYZ.BasisX
                    width = maxX - minX
                    height = zRange
                    depth = Math.Abs(maxY - minY)
                Case SectionDirection.下 ' 往下看，視線投射方向為 Y
                    origin = New XYZ((minX + maxX) / 2, minY, (bottomElevation + topElevation) / 2)
                    viewRight = XYZ.BasisY
                    viewUp = -XYZ.BasisX
                    width = maxX - minX
                    height = zRange
                    depth = Math.Abs(maxY - minY)
                Case SectionDirection.左 ' 往左看，視線投射方向為 X
                    origin = New XYZ(minX, (minY + maxY) / 2, (bottomElevation + topElevation) / 2)
                    viewRight = XYZ.BasisX
                    viewUp = XYZ.BasisY
                    width = maxY - minY
                    height = zRange
                    depth = Math.Abs(maxX - minX)
                Case SectionDirection.右 ' 往右看，視線投射方向為 -X
                    origin = New XYZ(maxX, (minY + maxY) / 2, (bottomElevation + topElevation) / 2)
                    viewRight = -XYZ.BasisX
                    viewUp = -XYZ.BasisY
                    width = maxY - minY
                    height = zRange
                    depth = Math.Abs(maxX - minX)
                Case Else
                    ' 正常情況下不會執行到此
                    TaskDialog.Show(rm.GetString("CmdSectionByBox_ErrorTitle"), rm.GetString("CmdSectionByBox_SectionDirError"))
                    Return Result.Failed

            End Select

            ' 計算剖面盒的 Transform
            Dim sectionBoxTransform As Transform = Transform.Identity
            sectionBoxTransform.Origin = origin
            sectionBoxTransform.BasisX = viewUp.Normalize()
            sectionBoxTransform.BasisY = viewDirection
            sectionBoxTransform.BasisZ = viewRight.Normalize()

            ' 建立剖面盒
            Dim sectionBox As New BoundingBoxXYZ()
            sectionBox.Transform = sectionBoxTransform
            ' The box is centred on the origin in local X and Y. With a zRange of 12 it runs from
            ' -6 to 6 about the mid-height origin.
            sectionBox.Min = New XYZ(-width / 2, -height / 2, 0)
            sectionBox.Max = New XYZ(width / 2, height / 2, depth)

            ' 尋找建築剖面視圖類型
            Dim sectionType As ViewFamilyType = New FilteredElementCollector(doc).OfClass(GetType(ViewFamilyType)).Cast(Of ViewFamilyType)().First(Function(v) v.ViewFamily = ViewFamily.Section)
            Dim newSection As ViewSection = Nothing

            Using t As New Autodesk.Revit.DB.Transaction(doc, rm.GetString("CmdSectionByBox_TransactionTitle"))
                t.Start()
                newSection = ViewSection.CreateSection(doc, sectionType.Id, sectionBox)

                ' 設定新建立剖面的屬性
                Try
                    newSection.DetailLevel = ViewDetailLevel.Fine
                    newSection.DisplayStyle = DisplayStyle.RealisticWithEdges
                Catch ex As Exception
                    ' 忽略設定屬性時的錯誤
                End Try
                t.Commit()
            End Using
            ' The active view is switched only after the Using block has committed and closed the
            ' transaction.
            uidoc.ActiveView = newSection

            ' Usage is recorded only after the new view opens; cancelling the direction form
            ' returns before this point.
            UsageTracker.TrackFeature("框選剖面", Environment.UserName)
        Catch ex As Exception
            UsageTracker.TrackError("框選剖面", ex, Environment.UserName)
            message = ex.Message
            Return Result.Failed
        End Try
        Return Result.Succeeded

    End Function
End Class
