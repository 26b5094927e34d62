' Stand-in for the Revit API (Autodesk.Revit.DB): views, levels, grids, detail and model curves,
' text notes, styles, filters, overrides and schedules, kept in memory. Written from the add-in's
' calls; it is not Autodesk's code.

Namespace Autodesk.Revit.DB

    Public Enum ViewType
        Undefined
        FloorPlan
        CeilingPlan
        ThreeD
        Section
        Elevation
        Schedule
        DraftingView
        ProjectBrowser
        SystemBrowser
        Legend
        Internal
    End Enum

    Public Enum ViewFamily
        Invalid
        ThreeDimensional
        FloorPlan
        Section
        Elevation
        Schedule
    End Enum

    Public Enum ViewDetailLevel
        Undefined
        Coarse
        Medium
        Fine
    End Enum

    Public Enum DisplayStyle
        Undefined
        Wireframe
        HLR
        Shading
        ShadingWithEdges
        Rendering
        Realistic
        RealisticWithEdges
    End Enum

    Public Class OverrideGraphicSettings
        ''' <summary>
        ''' An override colour that was never set stays Nothing in this stub, whereas Revit gives an
        ''' invalid Color whose IsValid is False.
        ''' </summary>
        Public ReadOnly Property ProjectionLineColor As Color
        Public ReadOnly Property ProjectionLinePatternId As ElementId = ElementId.InvalidElementId
        Public ReadOnly Property CutLineColor As Color
        Public ReadOnly Property CutLinePatternId As ElementId = ElementId.InvalidElementId
        Public ReadOnly Property SurfaceForegroundPatternColor As Color
        Public ReadOnly Property SurfaceForegroundPatternId As ElementId = ElementId.InvalidElementId
        Public ReadOnly Property Transparency As Integer
        Public ReadOnly Property Halftone As Boolean

        Public Function SetProjectionLineColor(c As Color) As OverrideGraphicSettings
            _ProjectionLineColor = c
            Return Me
        End Function
        Public Function SetProjectionLinePatternId(id As ElementId) As OverrideGraphicSettings
            _ProjectionLinePatternId = id
            Return Me
        End Function
        Public Function SetCutLineColor(c As Color) As OverrideGraphicSettings
            _CutLineColor = c
            Return Me
        End Function
        Public Function SetCutLinePatternId(id As ElementId) As OverrideGraphicSettings
            _CutLinePatternId = id
            Return Me
        End Function
        Public Function SetSurfaceForegroundPatternColor(c As Color) As OverrideGraphicSettings
            _SurfaceForegroundPatternColor = c
            Return Me
        End Function
        Public Function SetSurfaceForegroundPatternId(id As ElementId) As OverrideGraphicSettings
            _SurfaceForegroundPatternId = id
            Return Me
        End Function
        Public Function SetSurfaceTransparency(value As Integer) As OverrideGraphicSettings
            If value < 0 OrElse value > 100 Then Throw New Exceptions.ArgumentException("Transparency must be 0 to 100.")
            _Transparency = value
            Return Me
        End Function
        Public Function SetHalftone(value As Boolean) As OverrideGraphicSettings
            _Halftone = value
            Return Me
        End Function
    End Class

    Public Class View
        Inherits Element

        Private ReadOnly _elementOverrides As New Dictionary(Of ElementId, OverrideGraphicSettings)
        Private ReadOnly _categoryOverrides As New Dictionary(Of ElementId, OverrideGraphicSettings)
        Private ReadOnly _filters As New List(Of ElementId)
        Private ReadOnly _filterVisibility As New Dictionary(Of ElementId, Boolean)
        Private ReadOnly _filterOverrides As New Dictionary(Of ElementId, OverrideGraphicSettings)

        ''' <summary>
        ''' ViewType can be set here, and each subclass's constructor does so; in Revit it is
        ''' read-only.
        ''' </summary>
        Public Property ViewType As ViewType
        Private _viewTemplateId As ElementId = ElementId.InvalidElementId

        ''' <summary>
        ''' IsTemplate can be set here; in Revit it is read-only, and a template comes from
        ''' View.CreateViewTemplate.
        ''' </summary>
        Public Property IsTemplate As Boolean
        ''' <summary>Once the view is in a document, only a template of its own view type is accepted.</summary>
        Public Property ViewTemplateId As ElementId
            Get
                Return _viewTemplateId
            End Get
            Set(value As ElementId)
                ' Unlike Revit, which needs an open transaction for this change, the setter never
                ' calls RequireTransaction.
                If Document IsNot Nothing AndAlso value <> ElementId.InvalidElementId AndAlso Not IsValidViewTemplate(value) Then
                    Throw New Exceptions.ArgumentException("The template is not a valid template for this view.")
                End If
                _viewTemplateId = value
            End Set
        End Property
        ''' <summary>
        ''' DetailLevel and DisplayStyle change with no transaction check here, while Revit requires
        ''' an open transaction to set them.
        ''' </summary>
        Public Property DetailLevel As ViewDetailLevel = ViewDetailLevel.Medium
        Public Property DisplayStyle As DisplayStyle = DisplayStyle.HLR
        Public Property SketchPlane As SketchPlane
        ''' <summary>
        ''' GenLevel can be set here; in Revit it is read-only and follows the level the plan was
        ''' created on.
        ''' </summary>
        Public Property GenLevel As Level

        ''' <summary>Every view that is not a template has a View Template parameter.</summary>
        Protected Overrides Function FindBuiltInParameter(bip As BuiltInParameter) As DB.Parameter
            If bip = BuiltInParameter.VIS_GRAPHICS_VIEW_TEMPLATE AndAlso Not IsTemplate Then
                Return New DB.Parameter("View Template", ViewTemplateId, bip) With {.Element = Me, .IsReadOnly = True}
            End If
            Return MyBase.FindBuiltInParameter(bip)
        End Function

        Private Sub Changing()
            Document?.RequireTransaction()
        End Sub

        Public Function IsValidViewTemplate(templateId As ElementId) As Boolean
            Dim template = TryCast(Document?.GetElement(templateId), View)
            Return template IsNot Nothing AndAlso template.IsTemplate AndAlso template.ViewType = ViewType
        End Function

        ''' <summary>Legends, internal views, schedules and browsers take no graphics overrides.</summary>
        Public Function AreGraphicsOverridesAllowed() As Boolean
            Return Not {ViewType.Legend, ViewType.Internal, ViewType.Schedule, ViewType.ProjectBrowser, ViewType.SystemBrowser}.Contains(ViewType)
        End Function
        Private Sub Overriding()
            Changing()
            If Not AreGraphicsOverridesAllowed() Then Throw New Exceptions.InvalidOperationException("The view type does not support graphics overrides.")
        End Sub

        Public Sub SetElementOverrides(id As ElementId, settings As OverrideGraphicSettings)
            Overriding()
            _elementOverrides(id) = settings
        End Sub
        Public Function GetElementOverrides(id As ElementId) As OverrideGraphicSettings
            Return If(_elementOverrides.ContainsKey(id), _elementOverrides(id), New OverrideGraphicSettings())
        End Function
        Public Sub SetCategoryOverrides(id As ElementId, settings As OverrideGraphicSettings)
            Overriding()
            _categoryOverrides(id) = settings
        End Sub
        Public Function GetCategoryOverrides(id As ElementId) As OverrideGraphicSettings
            Return If(_categoryOverrides.ContainsKey(id), _categoryOverrides(id), New OverrideGraphicSettings())
        End Function

        Public Function GetFilters() As ICollection(Of ElementId)
            Return _filters.ToList()
        End Function
        Public Sub AddFilter(id As ElementId)
            Changing()
            If _filters.Contains(id) Then Throw New Exceptions.ArgumentException("The filter is already applied to the view.")
            _filters.Add(id)
            _filterVisibility(id) = True
            _filterOverrides(id) = New OverrideGraphicSettings()
        End Sub
        Public Sub RemoveFilter(id As ElementId)
            Changing()
            _filters.Remove(id)
            _filterVisibility.Remove(id)
            _filterOverrides.Remove(id)
        End Sub
        Private Sub RequireFilter(id As ElementId)
            If Not _filters.Contains(id) Then Throw New Exceptions.ArgumentException("The filter is not applied to the view.")
        End Sub
        Public Sub SetFilterVisibility(id As ElementId, visible As Boolean)
            Changing()
            RequireFilter(id)
            _filterVisibility(id) = visible
        End Sub
        Public Function GetFilterVisibility(id As ElementId) As Boolean
            RequireFilter(id)
            Return _filterVisibility(id)
        End Function
        Public Sub SetFilterOverrides(id As ElementId, settings As OverrideGraphicSettings)
            Changing()
            RequireFilter(id)
            _filterOverrides(id) = settings
        End Sub
        Public Function GetFilterOverrides(id As ElementId) As OverrideGraphicSettings
            RequireFilter(id)
            Return _filterOverrides(id)
        End Function
    End Class

    Public Class ViewPlan
        Inherits View
        Public Sub New()
            ViewType = ViewType.FloorPlan
        End Sub
    End Class

    Public Class View3D
        Inherits View
        Private _sectionBox As BoundingBoxXYZ
        Private _sectionBoxActive As Boolean

        Public Sub New()
            ViewType = ViewType.ThreeD
        End Sub

        Public Shared Function CreateIsometric(doc As Document, viewFamilyTypeId As ElementId) As View3D
            Dim vft = TryCast(doc.GetElement(viewFamilyTypeId), ViewFamilyType)
            If vft Is Nothing OrElse vft.ViewFamily <> ViewFamily.ThreeDimensional Then Throw New Exceptions.ArgumentException("The type is not a 3D view family type.")
            Return doc.AddCreated(New View3D() With {.Name = "{3D}", ._typeId = viewFamilyTypeId})
        End Function

        Public Sub SetSectionBox(box As BoundingBoxXYZ)
            Document?.RequireTransaction()
            _sectionBox = New BoundingBoxXYZ() With {.Min = box.Min, .Max = box.Max, .Transform = box.Transform}
        End Sub
        Public Function GetSectionBox() As BoundingBoxXYZ
            If _sectionBox Is Nothing Then Return Nothing
            Return New BoundingBoxXYZ() With {.Min = _sectionBox.Min, .Max = _sectionBox.Max, .Transform = _sectionBox.Transform}
        End Function
        Public Property IsSectionBoxActive As Boolean
            Get
                Return _sectionBoxActive
            End Get
            Set(value As Boolean)
                Document?.RequireTransaction()
                _sectionBoxActive = value
            End Set
        End Property
    End Class

    Public Class ViewSection
        Inherits View
        Public Property CropBox As BoundingBoxXYZ

        Public Sub New()
            ViewType = ViewType.Section
        End Sub

        Public Shared Function CreateSection(doc As Document, viewFamilyTypeId As ElementId, sectionBox As BoundingBoxXYZ) As ViewSection
            Dim vft = TryCast(doc.GetElement(viewFamilyTypeId), ViewFamilyType)
            If vft Is Nothing OrElse vft.ViewFamily <> ViewFamily.Section Then Throw New Exceptions.ArgumentException("The type is not a section view family type.")
            Dim box As New BoundingBoxXYZ() With {.Min = sectionBox.Min, .Max = sectionBox.Max, .Transform = sectionBox.Transform}
            Return doc.AddCreated(New ViewSection() With {.Name = "Section", ._typeId = viewFamilyTypeId, .CropBox = box})
        End Function
    End Class

    Public Class ViewFamilyType
        Inherits ElementType
        Public Property ViewFamily As ViewFamily
    End Class

    Public Class Level
        Inherits Element
        Public Property Elevation As Double
        ''' <summary>
        ''' ProjectElevation can be set here; in Revit it is read-only.
        ''' </summary>
        Public Property ProjectElevation As Double
    End Class

    Public Class SketchPlane
        Inherits Element
        Private ReadOnly _plane As Plane
        ''' <summary>
        ''' Revit's SketchPlane has no public constructor; it is made only through
        ''' SketchPlane.Create.
        ''' </summary>
        Public Sub New(plane As Plane)
            _plane = plane
        End Sub
        Public Function GetPlane() As Plane
            Return _plane
        End Function
        Public Shared Function Create(doc As Document, plane As Plane) As SketchPlane
            Return doc.AddCreated(New SketchPlane(plane))
        End Function
    End Class

    Public Class Grid
        Inherits Element
        ''' <summary>
        ''' Curve can be set here; in Revit Grid.Curve is read-only.
        ''' </summary>
        Public Property Curve As Curve
    End Class

    Public Class CurveElement
        Inherits Element
        Public Property GeometryCurve As Curve
        Public Property SketchPlane As SketchPlane
        Public Property LineStyle As Element
    End Class

    Public Class DetailCurve
        Inherits CurveElement
    End Class

    Public Class ModelCurve
        Inherits CurveElement
    End Class

    Public Class ModelLine
        Inherits ModelCurve
    End Class

    Public Enum HorizontalTextAlignment
        Left
        Center
        Right
    End Enum

    Public Enum VerticalTextAlignment
        Top
        Middle
        Bottom
    End Enum

    Public Class TextNoteType
        Inherits ElementType
    End Class

    Public Class TextNoteOptions
        Public Property TypeId As ElementId
        Public Property HorizontalAlignment As HorizontalTextAlignment = HorizontalTextAlignment.Left
        Public Property VerticalAlignment As VerticalTextAlignment = VerticalTextAlignment.Top
        Public Property Rotation As Double
        Public Sub New(typeId As ElementId)
            Me.TypeId = typeId
        End Sub
    End Class

    Public Class TextNote
        Inherits Element
        Public Property Text As String
        Public Property Coord As XYZ
        Public Property HorizontalAlignment As HorizontalTextAlignment
        Public Property VerticalAlignment As VerticalTextAlignment

        Public Function TextNoteType() As TextNoteType
            Return TryCast(Document?.GetElement(GetTypeId()), TextNoteType)
        End Function

        Public Shared Function Create(doc As Document, viewId As ElementId, position As XYZ, text As String, options As TextNoteOptions) As TextNote
            If Not TypeOf doc.GetElement(options.TypeId) Is TextNoteType Then Throw New Exceptions.ArgumentException("The type is not a text note type.")
            ' Create ignores options.Rotation, which Revit applies to the new note.
            Return doc.AddCreated(New TextNote() With {
                .OwnerViewId = viewId, .Text = text, .Coord = position, ._typeId = options.TypeId,
                .HorizontalAlignment = options.HorizontalAlignment, .VerticalAlignment = options.VerticalAlignment,
                .Category = New Category(BuiltInCategory.OST_TextNotes, "Text Notes")})
        End Function
    End Class

    Public Enum GraphicsStyleType
        Projection
        Cut
    End Enum

    Public Class GraphicsStyle
        Inherits Element
        Public Property GraphicsStyleType As GraphicsStyleType
        Public Property GraphicsStyleCategory As Category
    End Class

    Public Class FillPattern
        Public Property IsSolidFill As Boolean
    End Class

    Public Class FillPatternElement
        Inherits Element
        Public Property Pattern As New FillPattern()
        Public Function GetFillPattern() As FillPattern
            Return Pattern
        End Function
    End Class

    Public Class ParameterFilterElement
        Inherits Element
    End Class

    Public Enum SectionType
        None
        Header
        Body
        Summary
        Footer
    End Enum

    Public Class TableSectionData
        Friend ReadOnly Cells As New List(Of String())
        Public ReadOnly Property NumberOfRows As Integer
            Get
                Return Cells.Count
            End Get
        End Property
        Public ReadOnly Property NumberOfColumns As Integer
            Get
                Return If(Cells.Count = 0, 0, Cells.Max(Function(r) r.Length))
            End Get
        End Property
        ''' <summary>Appends one row of cell texts (the host's and the tests' way to fill a schedule).</summary>
        Public Sub AddRow(ParamArray texts As String())
            Cells.Add(texts)
        End Sub
        Public Function GetCellText(row As Integer, column As Integer) As String
            Dim r = Cells(row)
            Return If(column < r.Length, r(column), "")
        End Function
    End Class

    Public Class TableData
        Private ReadOnly _sections As New Dictionary(Of SectionType, TableSectionData)
        Public Function GetSectionData(section As SectionType) As TableSectionData
            If Not _sections.ContainsKey(section) Then _sections(section) = New TableSectionData()
            Return _sections(section)
        End Function
    End Class

    Public Class ViewSchedule
        Inherits View
        Private ReadOnly _table As New TableData()
        Public Sub New()
            ViewType = ViewType.Schedule
        End Sub
        Public Function GetTableData() As TableData
            Return _table
        End Function
        Public Function GetCellText(section As SectionType, row As Integer, column As Integer) As String
            Return _table.GetSectionData(section).GetCellText(row, column)
        End Function
    End Class

End Namespace
