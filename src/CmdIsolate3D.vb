' Builds a per-user 3D view cropped to a region picked in a floor plan, and toggles that crop from
' a 3D view. From a plan, Execute reads the plan's level and has the user drag a rectangle. Then,
' in one transaction, it finds or creates a 3D view named after the Revit user, sets a section box
' spanning the rectangle and about one storey, stores the box in user settings and activates the
' view. From any other view, ToggleSectionBox turns the active 3D view's section box off or
' restores the stored box, so both paths share the saved settings string.
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports System.Resources

<TransactionAttribute(TransactionMode.Manual)>
Public Class CmdIsolate3D
    Implements IExternalCommand

    ''' <summary>
    ''' Shared, so the flag lasts for the life of the loaded assembly and the tip window appears on
    ''' the first pick only; because it is set before picking, a cancelled first pick still counts.
    ''' </summary>
    Private Shared hasShownTip As Boolean = False

    Public Function Execute(ByVal commandData As ExternalCommandData, _
                               ByRef message As String, _
                               ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute

        Dim uiapp As UIApplication = commandData.Application
        Dim uidoc As UIDocument = uiapp.ActiveUIDocument
        Dim doc As Document = uidoc.Document
        Dim rm As New System.Resources.ResourceManager("GarveDex.Strings", System.Reflection.Assembly.GetExecutingAssembly())


        ' 驗證授權
        Dim machineId As String = LicenseManager.GetMachineCode()
        If Not LicenseManager.IsLicensed(machineId) Then
            If TrialManager.IsTrialExpired() Then
                MessageBox.Show(rm.GetString("Msg_TrialExpired_Body"),
                              rm.GetString("Msg_TrialExpired_Title"),
                              MessageBoxButtons.OK,
                              MessageBoxIcon.Information)
                Dim frmLicense As New FrmLicenseForm(machineId)
                frmLicense.ShowDialog()
                Return Result.Cancelled
            End If
        End If

        ' Any view that is not a plan, including 3D views, goes to the toggle path instead of
        ' picking a region.
        Dim currentViewAsPlan As ViewPlan = TryCast(doc.ActiveView, ViewPlan)
        If currentViewAsPlan Is Nothing Then
            Return ToggleSectionBox(doc)
        End If

        ' The plan's GenLevel supplies the elevation the box's Z range is built from, so a plan
        ' without one cannot proceed.
        Dim pickedLevel As Level = currentViewAsPlan.GenLevel
        If pickedLevel Is Nothing Then
            message = rm.GetString("CmdIsolate3D_Error_NoLevel")
            Return Result.Failed
        End If

        Dim box As PickedBox = Nothing

        If Not hasShownTip Then
            ' The tip form is modeless, and DoEvents lets it paint before PickBox takes over
            ' input.
            Dim winTip As New FrmIsolate3D()
            winTip.Show()
            System.Windows.Forms.Application.DoEvents()

            hasShownTip = True

            Try
                ' Pressing Esc raises OperationCanceledException; that and a Nothing result both
                ' end as Cancelled before any transaction starts, and the tip is closed on each
                ' exit.
                box = uidoc.Selection.PickBox(PickBoxStyle.Directional)
                If box Is Nothing Then
                    winTip.Close()
                    Return Result.Cancelled
                End If
            Catch ex As Autodesk.Revit.Exceptions.OperationCanceledException
                winTip.Close()
                Return Result.Cancelled
            End Try

            winTip.Close()
        Else
            Try
                box = uidoc.Selection.PickBox(PickBoxStyle.Directional)
                If box Is Nothing Then
                    Return Result.Cancelled
                End If
            Catch ex As Autodesk.Revit.Exceptions.OperationCanceledException
                Return Result.Cancelled
            End Try
        End If

        Using t As New Transaction(doc, rm.GetString("CmdIsolate3D_Create3DView"))
            t.Start()

            ' First requires the document to hold at least one 3D view family type.
            Dim view3DFamilyType As ViewFamilyType = _
                    (From v As ViewFamilyType In _
                     New FilteredElementCollector(doc) _
                     .OfClass(GetType(ViewFamilyType)) _
                     Where v.ViewFamily = ViewFamily.ThreeDimensional _
                     ).First()

            ' One view per Revit user name, so repeated runs by the same user re-crop the same
            ' view instead of adding new ones.
            Dim newview3DName As String = String.Concat("SectionBox - ", uiapp.Application.Username)
            Dim view3d As View3D = GetOrCreate3DView( _
                    doc, _
                    view3DFamilyType, _
                    newview3DName, _
                    doc.ActiveView.ViewTemplateId _
                    )

            ' PickedBox corners are not assumed to be ordered, so each axis is sorted; a drag from
            ' (10, 5) to (2, 8) gives X 2 to 10 and Y 5 to 8.
            Dim winMinX As Double = Math.Min(box.Min.X, box.Max.X)
            Dim winMaxX As Double = Math.Max(box.Min.X, box.Max.X)
            Dim winMinY As Double = Math.Min(box.Min.Y, box.Max.Y)
            Dim winMaxY As Double = Math.Max(box.Min.Y, box.Max.Y)

            ' Elevations are in Revit internal units (feet); the box bottom sits 1.0 below the
            ' picked level.
            Dim minZ As Double = pickedLevel.ProjectElevation - 1.0
            Dim maxZ As Double

            ' Sorted by elevation, so the entry after the picked level is the next level up.
            Dim levels As IList(Of Level) = (From lvl As Level In _
                         New FilteredElementCollector(doc) _
                         .OfClass(GetType(Level)) _
                         Order By lvl.Elevation
                         Select lvl _
                         ).ToList()

            Dim currentLevelIndex As Integer = levels.IndexOf( _
                    (From lvl As Level In levels _
                     Where lvl.Id = pickedLevel.Id).First() _
                )

            ' The top is 1.0 below the next level, unless that level is less than 10.0 above or
            ' there is none; then the top is 10.0 above the picked level. Levels at 0 and 12 give
            ' Z -1 to 11; levels at 0 and 8 give -1 to 10; a top level at 30 gives 29 to 40.
            If currentLevelIndex >= 0 AndAlso levels.Count > currentLevelIndex + 1 Then
                maxZ = levels(currentLevelIndex + 1).ProjectElevation - 1.0

                If levels(currentLevelIndex + 1).ProjectElevation - levels(currentLevelIndex).ProjectElevation < 10.0 Then
                    maxZ = levels(currentLevelIndex).ProjectElevation + 10.0
                End If
            Else
                maxZ = pickedLevel.ProjectElevation + 10.0
            End If

            Dim bb As New BoundingBoxXYZ()
            bb.Min = New XYZ(winMinX, winMinY, minZ)
            bb.Max = New XYZ(winMaxX, winMaxY, maxZ)

            ' Setting the box and then activating it crops a reused view to the new region even if
            ' its box had been switched off.
            view3d.SetSectionBox(bb)
            view3d.IsSectionBoxActive = True

            ' Written in invariant culture as x,y,z|x,y,z and saved, so ToggleSectionBox can
            ' restore it in later runs and sessions.
            My.Settings.BoundingBox = FormattableString.Invariant($"{bb.Min.X},{bb.Min.Y},{bb.Min.Z}|{bb.Max.X},{bb.Max.Y},{bb.Max.Z}")
            My.Settings.Save()

            ' Detail level and display style are set only when no template governs the view.
            If view3d.ViewTemplateId = ElementId.InvalidElementId Then
                view3d.DetailLevel = ViewDetailLevel.Coarse
                view3d.DisplayStyle = Autodesk.Revit.DB.DisplayStyle.Shading
                ' Coarse (粗略) 並不一定能隱藏 Mass 圖元，但不會顯示小物件
            End If
            t.Commit()
            ' Activated after Commit, so the view and its section box are already in the document
            ' when shown.
            uidoc.ActiveView = view3d

        End Using

        ' 追蹤功能使用
        UsageTracker.TrackFeature("局部視圖", Environment.UserName)

        Return Result.Succeeded

    End Function

    ''' <summary>
    ''' Returns Succeeded in every case. It does nothing until a box has been saved or when the
    ''' active view is not 3D; otherwise it flips the section box in one transaction.
    ''' </summary>
    Private Function ToggleSectionBox(ByVal doc As Document) As Result
        If String.IsNullOrEmpty(My.Settings.BoundingBox) Then
            Return Result.Succeeded
        End If

        Dim rm As New System.Resources.ResourceManager("GarveDex.Strings", System.Reflection.Assembly.GetExecutingAssembly())
        Dim currentView As View3D = TryCast(doc.ActiveView, View3D)
        If currentView Is Nothing Then Return Result.Succeeded

        Using t As New Transaction(doc, rm.GetString("CmdIsolate3D_Toggle3DView"))
            t.Start()
            ' The current box, which the user may have resized, is saved before switching off, so
            ' the next toggle restores that shape rather than the one first picked.
            If currentView.IsSectionBoxActive Then
                Dim currentView_Bounding As BoundingBoxXYZ = currentView.GetSectionBox()

                My.Settings.BoundingBox = FormattableString.Invariant($"{currentView_Bounding.Min.X},{currentView_Bounding.Min.Y},{currentView_Bounding.Min.Z}|{currentView_Bounding.Max.X},{currentView_Bounding.Max.Y},{currentView_Bounding.Max.Z}")
                My.Settings.Save()
                currentView.IsSectionBoxActive = False
            Else
                ' Expects two groups of three numbers, split by "|" and ",", with "." as the
                ' decimal point whatever the culture.
                Dim parts = My.Settings.BoundingBox.Split("|"c)
                Dim minParts = parts(0).Split(","c)
                Dim maxParts = parts(1).Split(","c)

                Dim bb As New BoundingBoxXYZ()
                ' Val yields 0 for a part that does not start with a number.
                bb.Min = New XYZ(Val(minParts(0)), Val(minParts(1)), Val(minParts(2)))
                bb.Max = New XYZ(Val(maxParts(0)), Val(maxParts(1)), Val(maxParts(2)))
                currentView.SetSectionBox(bb)
                currentView.IsSectionBoxActive = True
            End If
            t.Commit()
        End Using

        Return Result.Succeeded
    End Function

    ''' <summary>
    ''' An existing view with this name is returned unchanged; the template is applied only to a new
    ''' view, and only when it is a valid template for a 3D view.
    ''' </summary>
    Private Function GetOrCreate3DView( _
            ByVal doc As Document, _
            ByVal vft As ViewFamilyType, _
            ByVal viewName As String, _
            ByVal templateId As ElementId _
            ) As View3D

        ' Matches any View3D by exact name, including one made by hand, and the first match wins.
        Dim existingViews As List(Of View3D) = (From v As View3D In _
                                                New FilteredElementCollector(doc) _
                                                .OfClass(GetType(View3D)) _
                                                Where v.Name = viewName _
                                                ).ToList()
        If existingViews.Count > 0 Then
            Return existingViews.First()
        End If

        Dim newView As View3D = View3D.CreateIsometric(doc, vft.Id)
        newView.Name = viewName

        ' The Nothing and InvalidElementId checks cover a plan with no template before the view is
        ' asked whether the template fits it.
        If templateId IsNot Nothing AndAlso templateId <> ElementId.InvalidElementId AndAlso newView.IsValidViewTemplate(templateId) Then
            newView.ViewTemplateId = templateId
        End If

        Return newView
    End Function

    ''' <summary>
    ''' Returns a deferred query, so the collector runs each time the result is enumerated; the test
    ''' only checks that the template parameter is present, not that a template is assigned.
    ''' </summary>
    Public Function GetViewsWithTemplate(ByVal doc As Document) As IEnumerable(Of View)
        Dim collector As FilteredElementCollector = New FilteredElementCollector(doc) _
           .WhereElementIsNotElementType() _
           .OfClass(GetType(View3D))

        Dim viewsWithTemplate As IEnumerable(Of View) = From v As View3D _
            In collector _
            Where v.get_Parameter(BuiltInParameter.VIS_GRAPHICS_VIEW_TEMPLATE) IsNot Nothing 'VIEW_TEMPLATE not work!

        Return viewsWithTemplate
    End Function

End Class
