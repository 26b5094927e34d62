' Stand-in for the Revit API (Autodesk.Revit.DB and Autodesk.Revit.Creation): model elements,
' families, MEP curves and connectors, CAD and Revit links, built-in enums and the document's
' creation methods, kept in memory. Written from the add-in's calls; it is not Autodesk's code.
Imports System.Collections

Namespace Autodesk.Revit.DB

    Public Enum BuiltInCategory
        INVALID = -1
        ''' <summary>
        ''' Numbering from 1 here differs from Revit's own BuiltInCategory values, which are
        ''' negative, so code that stores or compares the integer values gets other numbers under
        ''' this stub.
        ''' </summary>
        OST_Walls = 1
        OST_Floors
        OST_Ceilings
        OST_Roofs
        OST_Levels
        OST_Grids
        OST_Views
        OST_TextNotes
        OST_Lines
        OST_GenericModel
        OST_PipeCurves
        OST_DuctCurves
        OST_PipeFitting
        OST_PipeAccessory
        OST_DuctFitting
        OST_DuctAccessory
        OST_DuctTerminal
        OST_MechanicalEquipment
        OST_PlumbingFixtures
        OST_Sprinklers
        OST_ElectricalFixtures
        OST_ElectricalEquipment
        OST_LightingFixtures
        OST_LightingDevices
        OST_ImportObjectStyles
        OST_RvtLinks
    End Enum

    Public Enum BuiltInParameter
        INVALID = -1
        ''' <summary>
        ''' As with BuiltInCategory, these small positive values differ from Revit's negative ones.
        ''' </summary>
        VIS_GRAPHICS_VIEW_TEMPLATE = 1
        FLOOR_ATTR_THICKNESS_PARAM
        FLOOR_HEIGHTABOVELEVEL_PARAM
        RBS_OFFSET_PARAM
        FAMILY_CONTENT_PART_TYPE
        ALL_MODEL_INSTANCE_COMMENTS
    End Enum

    Public Class LabelUtils
        ''' <summary>The category's name in words: OST_PipeFitting gives "Pipe Fitting".</summary>
        Public Shared Function GetLabelFor(bic As BuiltInCategory) As String
            ' The label is built from the enum name alone, unlike Revit, which returns the
            ' localized category name users see, so the wording and language can differ.
            Dim name = bic.ToString().Replace("OST_", "")
            Return Text.RegularExpressions.Regex.Replace(name, "(?<=[a-z])(?=[A-Z])", " ")
        End Function
    End Class

    Public Class Wall
        Inherits Element
    End Class

    Public Class Floor
        Inherits Element
    End Class

    Public Class Ceiling
        Inherits Element
    End Class

    Public Class RoofBase
        Inherits Element
    End Class

    Public Class Family
        Inherits Element
    End Class

    Public Class FamilySymbol
        Inherits ElementType
        Public Property Family As Family
        Private _active As Boolean

        Public ReadOnly Property FamilyName As String
            Get
                Return If(Family?.Name, "")
            End Get
        End Property
        Public ReadOnly Property IsActive As Boolean
            Get
                Return _active
            End Get
        End Property
        Public Sub Activate()
            Document?.RequireTransaction()
            _active = True
        End Sub
    End Class

    Public Class FamilyInstance
        Inherits Element
        Public Property Symbol As FamilySymbol
        Public Property MEPModel As MEPModel
    End Class

    Public Class MEPModel
        Public ReadOnly Property ConnectorManager As ConnectorManager
        Public Sub New(owner As Element)
            ConnectorManager = New ConnectorManager()
        End Sub
    End Class

    Public Enum ConnectorType
        Invalid
        [End]
        Curve
        Physical
    End Enum

    Public Class ConnectorSet
        Implements IEnumerable

        Private ReadOnly _items As New List(Of Connector)
        Public ReadOnly Property Size As Integer
            Get
                Return _items.Count
            End Get
        End Property
        Public Sub Insert(c As Connector)
            If Not _items.Contains(c) Then _items.Add(c)
        End Sub
        Friend Sub Remove(c As Connector)
            _items.Remove(c)
        End Sub
        Friend Function ToList() As List(Of Connector)
            Return _items.ToList()
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.ToList().GetEnumerator()
        End Function
    End Class

    Public Class Connector
        Private ReadOnly _origin As XYZ
        Private ReadOnly _endIndex As Integer
        Public ReadOnly Property Owner As Element
        Public ReadOnly Property AllRefs As New ConnectorSet()
        ''' <summary>
        ''' Every connector here reports End, whereas in Revit the type depends on the connector, so
        ''' a check for Curve or Physical never matches in this stub.
        ''' </summary>
        Public ReadOnly Property ConnectorType As ConnectorType = ConnectorType.End

        ''' <summary>An end connector of a curve element: its origin follows that end of the curve.</summary>
        Public Sub New(owner As Element, endIndex As Integer)
            Me.Owner = owner
            _endIndex = endIndex
        End Sub
        ''' <summary>A connector at a fixed point of a family instance.</summary>
        Public Sub New(owner As Element, origin As XYZ)
            Me.Owner = owner
            _origin = origin
            _endIndex = -1
        End Sub

        Public ReadOnly Property Origin As XYZ
            Get
                If _endIndex < 0 Then Return _origin
                Return DirectCast(Owner.Location, LocationCurve).Curve.GetEndPoint(_endIndex)
            End Get
        End Property
        Public ReadOnly Property IsConnected As Boolean
            Get
                Return AllRefs.Size > 0
            End Get
        End Property
        Public Sub ConnectTo(other As Connector)
            AllRefs.Insert(other)
            other.AllRefs.Insert(Me)
        End Sub
        Public Sub DisconnectFrom(other As Connector)
            AllRefs.Remove(other)
            other.AllRefs.Remove(Me)
        End Sub
    End Class

    Public Class ConnectorManager
        Public ReadOnly Property Connectors As New ConnectorSet()
    End Class

    ''' <summary>A pipe or duct: a LocationCurve with an end connector at each end.</summary>
    Public Class MEPCurve
        Inherits Element
        Private _connectors As ConnectorManager

        Public Sub New(curve As Line)
            Location = New LocationCurve(Me, curve)
            MakeConnectors()
        End Sub

        Private Sub MakeConnectors()
            _connectors = New ConnectorManager()
            _connectors.Connectors.Insert(New Connector(Me, 0))
            _connectors.Connectors.Insert(New Connector(Me, 1))
        End Sub

        Public ReadOnly Property ConnectorManager As ConnectorManager
            Get
                Return _connectors
            End Get
        End Property

        ''' <summary>The offset parameter is the height above the level: changing it moves the curve.</summary>
        Protected Friend Overrides Sub OnParameterChanged(p As DB.Parameter, oldValue As Object)
            If p.BuiltIn <> BuiltInParameter.RBS_OFFSET_PARAM Then Return
            Dim lc = DirectCast(Location, LocationCurve)
            lc.Curve = lc.Curve.CreateTransformed(Transform.CreateTranslation(New XYZ(0, 0, p.AsDouble() - CDbl(oldValue))))
        End Sub

        Protected Friend Overrides Function Duplicate() As Element
            Dim copy = DirectCast(MyBase.Duplicate(), MEPCurve)
            copy.MakeConnectors()
            Return copy
        End Function

        Protected Overrides Function ComputeBoundingBox() As BoundingBoxXYZ
            If Extent IsNot Nothing Then Return MyBase.ComputeBoundingBox()
            ' The box spans only the curve's end points, while Revit's box for a pipe or duct also
            ' takes in its cross-section.
            Dim c = DirectCast(Location, LocationCurve).Curve
            Dim a = c.GetEndPoint(0), b = c.GetEndPoint(1)
            Return New BoundingBoxXYZ() With {
                .Min = New XYZ(Math.Min(a.X, b.X), Math.Min(a.Y, b.Y), Math.Min(a.Z, b.Z)),
                .Max = New XYZ(Math.Max(a.X, b.X), Math.Max(a.Y, b.Y), Math.Max(a.Z, b.Z))}
        End Function
    End Class

    Public Class ModelPath
        Friend ReadOnly _path As String
        Public Sub New(path As String)
            _path = path
        End Sub
    End Class

    Public Class ModelPathUtils
        Public Shared Function ConvertModelPathToUserVisiblePath(path As ModelPath) As String
            Return path._path
        End Function
    End Class

    Public Class ExternalFileReference
        Private ReadOnly _path As ModelPath
        Private ReadOnly _absolute As ModelPath
        Public Sub New(path As String, absolutePath As String)
            _path = New ModelPath(path)
            _absolute = New ModelPath(absolutePath)
        End Sub
        Public Function GetPath() As ModelPath
            Return _path
        End Function
        Public Function GetAbsolutePath() As ModelPath
            Return _absolute
        End Function
    End Class

    Public Class CADLinkType
        Inherits ElementType
        ''' <summary>Nothing for an imported drawing's type, which refers to no file.</summary>
        Public Property FileReference As ExternalFileReference
        Public Function IsExternalFileReference() As Boolean
            Return FileReference IsNot Nothing
        End Function
        Public Function GetExternalFileReference() As ExternalFileReference
            If FileReference Is Nothing Then Throw New Exceptions.InvalidOperationException("This element does not represent an external file.")
            Return FileReference
        End Function
    End Class

    Public Class ImportInstance
        Inherits Element
        Public Property IsLinked As Boolean
    End Class

    Public Class RevitLinkInstance
        Inherits Element
        Public Property LinkDocument As Document
        Public Property LinkTransform As Transform = Transform.Identity
        Public Function GetLinkDocument() As Document
            Return LinkDocument
        End Function
        Public Function GetTransform() As Transform
            Return LinkTransform
        End Function
    End Class

End Namespace

Namespace Autodesk.Revit.DB.Structure
    Public Enum StructuralType
        NonStructural
        Beam
        Brace
        Column
        Footing
    End Enum
End Namespace

Namespace Autodesk.Revit.DB.Plumbing
    Public Class Pipe
        Inherits MEPCurve
        Public Sub New(curve As Line)
            MyBase.New(curve)
            Category = New Category(BuiltInCategory.OST_PipeCurves, "Pipes")
        End Sub
    End Class
End Namespace

Namespace Autodesk.Revit.DB.Mechanical
    Public Class Duct
        Inherits MEPCurve
        Public Sub New(curve As Line)
            MyBase.New(curve)
            Category = New Category(BuiltInCategory.OST_DuctCurves, "Ducts")
        End Sub
    End Class
End Namespace

Namespace Autodesk.Revit.Creation
    Public Class Document
        Private ReadOnly _doc As DB.Document
        Friend Sub New(doc As DB.Document)
            _doc = doc
        End Sub

        Public Function NewDetailCurve(view As DB.View, curve As DB.Curve) As DB.DetailCurve
            Return _doc.AddCreated(New DB.DetailCurve() With {.OwnerViewId = view.Id, .GeometryCurve = curve,
                                   .Category = New DB.Category(DB.BuiltInCategory.OST_Lines, "Lines")})
        End Function

        Public Function NewModelCurve(curve As DB.Curve, sketchPlane As DB.SketchPlane) As DB.ModelCurve
            ' There is no check that the curve lies in the sketch plane, though Revit throws an
            ' ArgumentException when it does not.
            Dim element As DB.ModelCurve = If(TypeOf curve Is DB.Line, New DB.ModelLine(), New DB.ModelCurve())
            element.GeometryCurve = curve
            element.SketchPlane = sketchPlane
            element.Category = New DB.Category(DB.BuiltInCategory.OST_Lines, "Lines")
            Return _doc.AddCreated(element)
        End Function

        Public Function NewFamilyInstance(location As DB.XYZ, symbol As DB.FamilySymbol, level As DB.Level, structuralType As DB.Structure.StructuralType) As DB.FamilyInstance
            If Not symbol.IsActive Then Throw New Exceptions.ArgumentException("The symbol is not active.")
            ' The structuralType argument is not used here.
            Dim fi As New DB.FamilyInstance() With {.Symbol = symbol, .Category = symbol.Category, .Name = symbol.Name,
                .Location = New DB.LocationPoint(location), .LevelId = level.Id}
            fi.ChangeTypeId(symbol.Id)
            Return _doc.AddCreated(fi)
        End Function

        ''' <summary>An elbow fitting joined to both connectors, of the document's elbow type when it has one.</summary>
        Public Function NewElbowFitting(connector1 As DB.Connector, connector2 As DB.Connector) As DB.FamilyInstance
            ' The type is the first family symbol whose part type matches, not one chosen from
            ' Revit's routing preferences. When none matches, a fitting with no type is still
            ' made, where Revit throws instead of creating the elbow.
            Dim elbowType = New DB.FilteredElementCollector(_doc).OfClass(GetType(DB.FamilySymbol)).Cast(Of DB.FamilySymbol)().
                FirstOrDefault(Function(s) s.Family?.Parameter(DB.BuiltInParameter.FAMILY_CONTENT_PART_TYPE)?.AsInteger() = 5)
            Dim fi As New DB.FamilyInstance() With {.Symbol = elbowType, .Name = If(elbowType?.Name, "Elbow"),
                .Category = New DB.Category(DB.BuiltInCategory.OST_PipeFitting, "Pipe Fittings"),
                .Location = New DB.LocationPoint(connector1.Origin)}
            If elbowType IsNot Nothing Then fi.ChangeTypeId(elbowType.Id)
            fi.MEPModel = New DB.MEPModel(fi)
            _doc.AddCreated(fi)
            ' The curves are left as they are, whereas Revit trims or extends the pipes or ducts
            ' to meet the fitting.
            For Each c In {connector1, connector2}
                Dim own As New DB.Connector(fi, c.Origin)
                fi.MEPModel.ConnectorManager.Connectors.Insert(own)
                own.ConnectTo(c)
            Next
            Return fi
        End Function
    End Class
End Namespace
