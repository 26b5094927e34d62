' Applies or clears a solid-colour graphics override on the selected elements, or on their
' categories, when Revit runs this handler through an external event. The public properties are
' set beforehand and are read only when Execute runs, and Execute uses the application stored by
' the constructor. Execute picks the target views and builds one override from the colour and
' transparency. Inside one transaction it writes that override, or an empty one for reset, into
' every target view.
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports System.Drawing

' ─────────────────────────────────────────────────────────────────────────────
' ExternalEvent handler：真正在 Revit 記憶體內改色
' ─────────────────────────────────────────────────────────────────────────────
Public Class ColorExternalEventHandler
    Implements IExternalEventHandler

    ' ── 上色參數（由 ColorForm 設定後傳入）──────────────────────────────────
    Public Property SelectedColor As System.Drawing.Color = System.Drawing.Color.Blue
    ''' <summary>
    ''' A transparency percentage that BuildOGS clamps to 0–100; only the R, G and B of
    ''' SelectedColor are used, and its alpha channel is ignored.
    ''' </summary>
    Public Property SelectedAlpha As Integer = 0
    Public Property ActionMode As ModeEnum = ModeEnum.Apply
    Public Property ModeByCategory As Boolean = False    ' True = By Category
    Public Property ApplyAllViews As Boolean = False     ' True = 所有可套用視圖

    Public Enum ModeEnum
        Apply
        Reset
    End Enum

    ' ── 與 ColorForm 相同的唯一 Application 實例 ───────────────────────────
    Private uiapp As UIApplication

    ''' <summary>
    ''' The stored application is what Execute uses; the argument passed to Execute is not read.
    ''' </summary>
    Sub New(app As UIApplication)
        uiapp = app
    End Sub

    ' ─────────────────────────────────────────────────────────────────────────
    '  Execute：從 Revit API context 呼叫，安全地操作 doc
    ' ─────────────────────────────────────────────────────────────────────────
    Public Sub Execute(appArg As UIApplication) Implements IExternalEventHandler.Execute

        Dim uidoc As UIDocument = uiapp.ActiveUIDocument
        If uidoc Is Nothing Then Return

        Dim doc As Document = uidoc.Document
        Dim selIds As ICollection(Of ElementId) = uidoc.Selection.GetElementIds()
        ' With no active document or an empty selection, Execute returns before a transaction is
        ' opened, so nothing changes.
        If selIds Is Nothing OrElse selIds.Count = 0 Then Return

        ' 解析目標視圖清單
        Dim targetViews As IList(Of View)
        ' The targets are either every view that takes overrides or the active view alone.
        If ApplyAllViews Then
            targetViews = GetAllApplicableViews(doc)
        Else
            targetViews = New List(Of View) From {doc.ActiveView}
        End If

        Using t As New Transaction(doc, If(ActionMode = ModeEnum.Apply, "元素上色 - 套用", "元素上色 - 還原"))
            t.Start()

            If ModeByCategory Then
                ' *** By Category 模式 ***
                Dim catIds As New HashSet(Of ElementId)
                ' The HashSet keeps each category once even when many selected elements share it;
                ' elements without a category are dropped.
                For Each eid As ElementId In selIds
                    Dim elem As Element = doc.GetElement(eid)
                    If elem IsNot Nothing AndAlso elem.Category IsNot Nothing Then
                        catIds.Add(elem.Category.Id)
                    End If
                Next

                ' The override is built once and reused for every view and category; it is built
                ' in Reset mode too, so the solid-fill lookup runs in both modes.
                Dim ogs As OverrideGraphicSettings = BuildOGS(doc)
                For Each v As View In targetViews
                    For Each catId As ElementId In catIds
                        If ActionMode = ModeEnum.Apply Then
                            v.SetCategoryOverrides(catId, ogs)
                        Else
                            ' Reset writes an empty OverrideGraphicSettings, which removes every
                            ' override on that category in that view, not only the colour.
                            v.SetCategoryOverrides(catId, New OverrideGraphicSettings())
                        End If
                    Next
                Next
            Else
                ' *** By Instance 模式 ***
                Dim ogs As OverrideGraphicSettings = BuildOGS(doc)
                For Each v As View In targetViews
                    For Each eid As ElementId In selIds
                        If ActionMode = ModeEnum.Apply Then
                            v.SetElementOverrides(eid, ogs)
                        Else
                            ' As in category mode, reset clears every override on the element in
                            ' each target view.
                            v.SetElementOverrides(eid, New OverrideGraphicSettings())
                        End If
                    Next
                Next
            End If

            t.Commit()
        End Using

    End Sub

    Public Function GetName() As String Implements IExternalEventHandler.GetName
        Return "元素上色"
    End Function

    ' ─────────────────────────────────────────────────────────────────────────
    '  建立 OverrideGraphicSettings (Pattern 顏色 + 投影線 + 割線顏色，清除預設線色)
    ' ─────────────────────────────────────────────────────────────────────────
    Private Function BuildOGS(doc As Document) As OverrideGraphicSettings
        Dim ogs As New OverrideGraphicSettings()
        Dim rvtColor As New Autodesk.Revit.DB.Color(SelectedColor.R, SelectedColor.G, SelectedColor.B)

        ' 表面 Pattern 顏色
        ogs.SetSurfaceForegroundPatternColor(rvtColor)
        ogs.SetSurfaceForegroundPatternId(GetSolidFillPatternId(doc))
        ' Example: a SelectedAlpha of 150 becomes 100 and -5 becomes 0.
        ogs.SetSurfaceTransparency(Math.Max(0, Math.Min(100, SelectedAlpha)))

        ' 投影線與割線也上同色，並清除材料預設線色 (Invalid 才能覆蓋材料設定的投影線色)
        ogs.SetProjectionLineColor(rvtColor)
        ogs.SetProjectionLinePatternId(ElementId.InvalidElementId)
        ogs.SetCutLineColor(rvtColor)
        ogs.SetCutLinePatternId(ElementId.InvalidElementId)

        Return ogs
    End Function

    Private Function GetSolidFillPatternId(doc As Document) As ElementId
        ' First throws InvalidOperationException when no fill pattern is a solid fill; the
        ' exception then leaves Execute inside the Using block, so the transaction is disposed
        ' without a commit.
        Return (From f As FillPatternElement In New FilteredElementCollector(doc).OfClass(GetType(FillPatternElement))
                Where f.GetFillPattern().IsSolidFill
                Select f).First().Id
    End Function

    ''' <summary>
    ''' Called only when ApplyAllViews is set and before the transaction opens; ToList materialises
    ''' the result, so the collector is not read again while the views are changed.
    ''' </summary>
    Private Function GetAllApplicableViews(doc As Document) As IList(Of View)
        Return (New FilteredElementCollector(doc).OfClass(GetType(View)).Cast(Of View)()).Where(
            Function(v)
                ' Templates, schedules, browser views and views that take no graphics overrides
                ' (legends, internal views) are excluded; every other view is kept, including
                ' views not currently open.
                Return Not v.IsTemplate AndAlso v.AreGraphicsOverridesAllowed() AndAlso
                       v.ViewType <> ViewType.Schedule AndAlso
                       v.ViewType <> ViewType.ProjectBrowser AndAlso
                       v.ViewType <> ViewType.SystemBrowser
            End Function).ToList()
    End Function

End Class
