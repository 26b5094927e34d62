' Removes grid-intersection marks from the active view after a license-or-trial gate. Marks are
' recognized by shape, not by any stored link: text notes starting with ◉, and detail arcs whose
' radius is close to 1000 mm. Each label is deleted, together with any such arc whose center lies
' within 50 mm of it, all in one transaction. Errors go to UsageTracker instead of failing the
' command.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports System.Resources

<Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)>
Public Class CmdClearGridIntersection
    Implements IExternalCommand

    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute

        Dim uidoc = commandData.Application.ActiveUIDocument
        Dim doc = uidoc.Document
        Dim activeView = doc.ActiveView

        ' 載入 ResourceManager
        Dim rm = New ResourceManager("GarveDex.Strings", Globals.Assembly)

        ' 檢查授權或試用狀態
        Dim machineCode As String = LicenseManager.GetMachineCode()
        ' Licensed machines skip the trial check; an expired trial shows the license form and
        ' cancels without touching the model.
        If LicenseManager.IsLicensed(machineCode) Then
            ' 已授權使用者，正常執行
        Else
            If TrialManager.IsTrialExpired() Then
                MessageBox.Show(rm.GetString("Msg_TrialExpired_Body"), rm.GetString("Msg_TrialExpired_Title"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                Dim frm As New FrmLicenseForm(machineCode)
                frm.ShowDialog()
                Return Result.Cancelled
            Else
                ' 試用中，繼續執行
            End If
        End If

        ' Both collectors are scoped to the active view's id, so marks in other views are left
        ' alone.
        Try
            ' 收集所有「◉」開頭的 TextNote
            Dim labels As List(Of TextNote) = (New FilteredElementCollector(doc, activeView.Id)).
            OfClass(GetType(TextNote)).
            Cast(Of TextNote)().
            Where(Function(n) n.Text.StartsWith("◉")).
            ToList()

            ' 收集所有「半徑為 1000mm」的 Arc 類型的 DetailCurve
            Dim arcs As List(Of DetailCurve) = (New FilteredElementCollector(doc, activeView.Id)).
            OfClass(GetType(CurveElement)).
            Cast(Of CurveElement)().
            Where(Function(c) TypeOf c Is DetailCurve).
            Select(Function(c) TryCast(c, DetailCurve)).
            Where(Function(c)
                      Dim arcCurve As Arc = TryCast(c.GeometryCurve, Arc)
                      If arcCurve Is Nothing Then Return False
                      ' Revit lengths are in feet, so multiplying by 304.8 gives millimetres;
                      ' radii strictly between 990 and 1010 mm match. For example, 3.2808 ft is
                      ' about 999.99 mm and is accepted.
                      Dim radiusMm = arcCurve.Radius * 304.8
                      Return Math.Abs(radiusMm - 1000) < 10
                  End Function).
            ToList()

            ' 判斷是否有可刪除的資料
            If labels.Count = 0 AndAlso arcs.Count = 0 Then
                TaskDialog.Show(rm.GetString("Msg_ClearMark_Title"), rm.GetString("Msg_ClearMark_NotFound"))
                ' Finding nothing still counts as success, after the user is told.
                Return Result.Succeeded
            End If

            ' 比對文字與弧線關聯
            Dim idsToDelete As New List(Of ElementId)

            ' Every label is deleted even when no arc is near it, but an arc is deleted only if
            ' some label lies within 50 mm (50 / 304.8 ft) of its center; unmatched arcs stay.
            For Each lbl In labels
                idsToDelete.Add(lbl.Id)
                ' The distance is measured in 3D from the note's Coord to the arc center.
                Dim labelPos = lbl.Coord
                For Each arcElem In arcs
                    Dim arcObj = TryCast(arcElem.GeometryCurve, Arc)
                    If arcObj Is Nothing Then Continue For
                    If labelPos.DistanceTo(arcObj.Center) < 50.0 / 304.8 Then
                        idsToDelete.Add(arcElem.Id)
                    End If
                Next
            Next

            ' 刪除元素
            Using tx As New Transaction(doc, rm.GetString("Msg_ClearMark_Title"))
                tx.Start()
                ' An arc near two labels is added twice, and Distinct keeps the same id from being
                ' deleted twice.
                For Each eid In idsToDelete.Distinct()
                    doc.Delete(eid)
                Next
                tx.Commit()
            End Using

        Catch ex As Exception
            ' If anything above throws, Using disposes the uncommitted transaction, which rolls
            ' back the deletions already made.
            UsageTracker.TrackError(rm.GetString("清除標記"), ex, Environment.UserName)
        End Try

        ' Errors are caught above, so the command reports success even after a failure.
        Return Result.Succeeded
    End Function
End Class
