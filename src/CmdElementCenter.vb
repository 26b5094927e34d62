' Zooms every other open view onto the current selection, or onto one picked element when nothing
' is selected, after the same license-or-trial gate. The bounding boxes of the targets are merged
' into one box, scaled by 1.5 about its center, and passed to ZoomAndCenterRectangle for each open
' view except the active one. A shared flag shows the tip window only on the first run in the
' session. Both success and errors are reported to UsageTracker.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports System.Resources

<Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)>
Public Class CmdElementCenter
    Implements IExternalCommand

    ''' <summary>
    ''' Shared across all runs of the command in the session and never reset.
    ''' </summary>
    Private Shared hasShownTip As Boolean = False ' 是否已顯示過提示視窗的旗標

    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute

        Dim uiApp As UIApplication = commandData.Application
        Dim uiDoc As UIDocument = uiApp.ActiveUIDocument
        Dim doc As Document = uiDoc.Document

        ' 🔧 建立 ResourceManager，並指定 namespace + 預設語言資源檔
        Dim rm As New System.Resources.ResourceManager("GarveDex.Strings", Globals.Assembly)

        ' 🔒 授權與試用檢查
        Dim machineCode As String = LicenseManager.GetMachineCode()
        If LicenseManager.IsLicensed(machineCode) Then
            ' 🔓 已授權 → 繼續執行
        Else
            If TrialManager.IsTrialExpired() Then
                ' ⏰ 試用已過期 → 顯示授權表單並結束
                MessageBox.Show(rm.GetString("Msg_TrialExpired_Body"), rm.GetString("Msg_TrialExpired_Title"),
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
                Dim frm As New FrmLicenseForm(machineCode)
                frm.ShowDialog()
                Return Result.Cancelled
            Else
                ' 🧪 試用未到期 → 繼續執行（不顯示提示）
            End If
        End If

        ' ⚙️ 首次執行時顯示操作提示視窗
        If Not hasShownTip Then
            Dim f As New FrmElementCenterTip()
            f.Show()
            ' The tip window is modeless, and DoEvents lets it paint before the code moves on to
            ' the blocking PickObject prompt.
            System.Windows.Forms.Application.DoEvents()

            ' 💾 標記已顯示
            hasShownTip = True
        End If

        Try
            Dim selectedIds = uiDoc.Selection.GetElementIds()
            Dim targetIds As New List(Of ElementId)

            ' An existing selection takes priority; only an empty selection triggers an
            ' interactive pick of one element.
            If selectedIds IsNot Nothing AndAlso selectedIds.Count > 0 Then
                targetIds.AddRange(selectedIds)
            Else
                Dim ref As Reference = Nothing
                Try
                    ref = uiDoc.Selection.PickObject(ObjectType.Element, rm.GetString("CmdElementCenter_PromptPick"))
                Catch ex As Autodesk.Revit.Exceptions.OperationCanceledException
                    ' Pressing Esc during the pick throws OperationCanceledException, which ends
                    ' the command as Cancelled.
                    Return Result.Cancelled
                End Try

                If ref Is Nothing Then
                    TaskDialog.Show(rm.GetString("CmdElementCenter_CancelTitle"), rm.GetString("CmdElementCenter_CancelMessage"))
                    Return Result.Cancelled
                End If

                targetIds.Add(ref.ElementId)
            End If

            Dim bbox As BoundingBoxXYZ = Nothing
            For Each eid In targetIds
                Dim elem As Element = doc.GetElement(eid)
                If elem Is Nothing Then Continue For
                ' BoundingBox(Nothing) gives the model-space box; elements that return Nothing are
                ' skipped.
                Dim b = elem.BoundingBox(Nothing)
                If b IsNot Nothing Then
                    If bbox Is Nothing Then
                        bbox = New BoundingBoxXYZ()
                        bbox.Min = b.Min
                        bbox.Max = b.Max
                    Else
                        ' The union keeps the smallest min and the largest max per axis; boxes
                        ' (0,0,0)-(2,2,2) and (1,-1,0)-(4,1,3) merge to (0,-1,0)-(4,2,3).
                        bbox.Min = New XYZ(Math.Min(bbox.Min.X, b.Min.X), Math.Min(bbox.Min.Y, b.Min.Y), Math.Min(bbox.Min.Z, b.Min.Z))
                        bbox.Max = New XYZ(Math.Max(bbox.Max.X, b.Max.X), Math.Max(bbox.Max.Y, b.Max.Y), Math.Max(bbox.Max.Z, b.Max.Z))
                    End If
                End If
            Next

            If bbox Is Nothing Then
                TaskDialog.Show(rm.GetString("CmdElementCenter_BBoxTitle"), rm.GetString("CmdElementCenter_BBoxMessage"))
                ' Reached when no target has a bounding box, and nothing is zoomed.
                Return Result.Failed
            End If

            Dim center = New XYZ((bbox.Min.X + bbox.Max.X) / 2, (bbox.Min.Y + bbox.Max.Y) / 2, (bbox.Min.Z + bbox.Max.Z) / 2)

            ' 計算比例後的新 min/max，將中心点變為 ZoomAndCenterRectangle 的視角中心。
            Dim fixedScale As Double = 1.5
            ' Each corner moves to 1.5 times its distance from the center: min (0,0,0) and max
            ' (4,2,0) around center (2,1,0) become (-1,-0.5,0) and (5,2.5,0), leaving a margin
            ' around the elements.
            Dim expandedMin = center + (bbox.Min - center) * fixedScale
            Dim expandedMax = center + (bbox.Max - center) * fixedScale

            Dim currentViewId = uiDoc.ActiveView.Id
            ' The active view is skipped, so with only one view open nothing is zoomed.
            For Each openView In uiDoc.GetOpenUIViews()
                If openView.ViewId.Equals(currentViewId) Then
                    Continue For
                End If
                openView.ZoomAndCenterRectangle(expandedMin, expandedMax)
            Next

            ' Recorded only when the zoom loop finished without an exception.
            UsageTracker.TrackFeature("元素定位", Environment.UserName)
        Catch ex As Exception
            UsageTracker.TrackError("元素定位", ex, Environment.UserName)
        End Try

        ' Errors are caught above, so the result is Succeeded after a failure too.
        Return Result.Succeeded
    End Function
End Class
