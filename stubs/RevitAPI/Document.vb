' Stand-in for the Revit API (Autodesk.Revit.DB): the document, its elements, ids, parameters,
' collectors, filters and transactions, kept in memory. Written from the add-in's calls; it is not
' Autodesk's code and only does what the add-in and its host need.
Imports System.Collections

Namespace Autodesk.Revit.DB

    Public Class ElementId
        Implements IEquatable(Of ElementId)

        Public Shared ReadOnly InvalidElementId As New ElementId(-1)
        Public ReadOnly Property IntegerValue As Integer

        Public Sub New(id As Integer)
            IntegerValue = id
        End Sub
        Public Sub New(bic As BuiltInCategory)
            IntegerValue = CInt(bic)
        End Sub

        Public Overloads Function Equals(other As ElementId) As Boolean Implements IEquatable(Of ElementId).Equals
            Return other IsNot Nothing AndAlso other.IntegerValue = IntegerValue
        End Function
        Public Overrides Function Equals(obj As Object) As Boolean
            Return Equals(TryCast(obj, ElementId))
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return IntegerValue
        End Function
        Public Overrides Function ToString() As String
            Return IntegerValue.ToString()
        End Function
        Public Shared Operator =(a As ElementId, b As ElementId) As Boolean
            If a Is Nothing Then Return b Is Nothing
            Return a.Equals(b)
        End Operator
        Public Shared Operator <>(a As ElementId, b As ElementId) As Boolean
            Return Not a = b
        End Operator
    End Class

    Public Class Category
        Public ReadOnly Property Id As ElementId
        Public ReadOnly Property Name As String
        Public Sub New(bic As BuiltInCategory, name As String)
            Id = New ElementId(bic)
            Me.Name = name
        End Sub
        Public Sub New(name As String)
            Id = New ElementId(-100000 - Math.Abs(name.GetHashCode() Mod 100000))
            Me.Name = name
        End Sub
    End Class

    Public Enum StorageType
        None
        [Integer]
        [Double]
        [String]
        ElementId
    End Enum

    Public Class Definition
        Public ReadOnly Property Name As String
        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class Parameter
        Private _value As Object
        Public ReadOnly Property Definition As Definition
        Public ReadOnly Property StorageType As StorageType
        Public Property IsReadOnly As Boolean
        Public ReadOnly Property BuiltIn As BuiltInParameter
        Public Property Element As Element
        ''' <summary>Text shown in the user interface for a Double value, or Nothing to derive it.</summary>
        Public Property DisplayText As String

        Public Sub New(name As String, value As Object, Optional bip As BuiltInParameter = BuiltInParameter.INVALID)
            Definition = New Definition(name)
            BuiltIn = bip
            _value = value
            If TypeOf value Is Double Then
                StorageType = StorageType.Double
            ElseIf TypeOf value Is Integer Then
                StorageType = StorageType.Integer
            ElseIf TypeOf value Is ElementId Then
                StorageType = StorageType.ElementId
            Else
                StorageType = StorageType.String
            End If
        End Sub

        Friend Function CopyFor(owner As Element) As Parameter
            Dim c = DirectCast(MemberwiseClone(), Parameter)
            c.Element = owner
            Return c
        End Function

        Public Function AsDouble() As Double
            Return If(StorageType = StorageType.Double, CDbl(_value), 0.0)
        End Function
        Public Function AsInteger() As Integer
            Return If(StorageType = StorageType.Integer, CInt(_value), 0)
        End Function
        Public Function AsString() As String
            Return If(StorageType = StorageType.String, CStr(_value), Nothing)
        End Function
        Public Function AsElementId() As ElementId
            Return If(StorageType = StorageType.ElementId, CType(_value, ElementId), ElementId.InvalidElementId)
        End Function
        Public Function AsValueString() As String
            Select Case StorageType
                Case StorageType.Double
                    If DisplayText IsNot Nothing Then Return DisplayText
                    ' Without DisplayText a Double comes back as its raw internal number in
                    ' invariant form, with no units, unlike Revit, which formats the value with
                    ' the document's display units.
                    Return CDbl(_value).ToString(Globalization.CultureInfo.InvariantCulture)
                Case StorageType.Integer
                    Return CInt(_value).ToString()
                Case StorageType.ElementId
                    Return If(Element?.Document?.GetElement(AsElementId())?.Name, Nothing)
            End Select
            Return Nothing
        End Function

        Public Function [Set](value As Double) As Boolean
            Return Store(StorageType.Double, value)
        End Function
        Public Function [Set](value As String) As Boolean
            Return Store(StorageType.String, value)
        End Function

        Private Function Store(kind As StorageType, value As Object) As Boolean
            If IsReadOnly Then Throw New Exceptions.InvalidOperationException("The parameter is read-only.")
            If Element?.Document IsNot Nothing AndAlso Not Element.Document.IsModifiable Then
                Throw New Exceptions.ModificationOutsideTransactionException()
            End If
            If kind <> StorageType Then Return False
            Dim old = _value
            _value = value
            DisplayText = Nothing
            Element?.OnParameterChanged(Me, old)
            Return True
        End Function
    End Class

    Public Class ParameterSet
        Inherits List(Of Parameter)
    End Class

    Public Class Element
        Private _parameters As New ParameterSet()
        Friend _typeId As ElementId = ElementId.InvalidElementId

        Public Property Id As ElementId = ElementId.InvalidElementId
        Public Property Document As Document
        Public Overridable Property Name As String = ""
        Public Property Category As Category
        Public Property OwnerViewId As ElementId = ElementId.InvalidElementId
        Public Property Location As Location
        Public Property LevelId As ElementId = ElementId.InvalidElementId
        ''' <summary>The element's extent in model coordinates (host and tests set it).</summary>
        Public Property Extent As BoundingBoxXYZ
        ''' <summary>Geometry returned by Geometry(Options) (host and tests set it).</summary>
        Public Property GeometryData As GeometryElement

        Public ReadOnly Property Parameters As ParameterSet
            Get
                Return _parameters
            End Get
        End Property

        Public Function AddParameter(name As String, value As Object, Optional bip As BuiltInParameter = BuiltInParameter.INVALID, Optional isReadOnly As Boolean = False) As DB.Parameter
            Dim p As New DB.Parameter(name, value, bip) With {.Element = Me, .IsReadOnly = isReadOnly}
            _parameters.Add(p)
            Return p
        End Function

        Public Function LookupParameter(name As String) As DB.Parameter
            Return _parameters.FirstOrDefault(Function(p) p.Definition.Name = name)
        End Function
        Public Function Parameter(bip As BuiltInParameter) As DB.Parameter
            Return FindBuiltInParameter(bip)
        End Function
        Public Function get_Parameter(bip As BuiltInParameter) As DB.Parameter
            Return FindBuiltInParameter(bip)
        End Function
        Protected Overridable Function FindBuiltInParameter(bip As BuiltInParameter) As DB.Parameter
            Return _parameters.FirstOrDefault(Function(p) p.BuiltIn = bip AndAlso bip <> BuiltInParameter.INVALID)
        End Function
        Protected Friend Overridable Sub OnParameterChanged(p As DB.Parameter, oldValue As Object)
        End Sub

        Public Function GetTypeId() As ElementId
            Return _typeId
        End Function
        ''' <summary>
        ''' The type changes here without an open transaction and without any check of the id,
        ''' unlike Revit, which requires a transaction and a type compatible with the element.
        ''' </summary>
        Public Sub ChangeTypeId(typeId As ElementId)
            _typeId = typeId
        End Sub

        ''' <summary>
        ''' The view argument is ignored and the same model extent is returned, unlike Revit, which
        ''' gives the box for that view and the model box only when the view is null.
        ''' </summary>
        Public Function BoundingBox(view As View) As BoundingBoxXYZ
            Return ComputeBoundingBox()
        End Function
        Public Function get_BoundingBox(view As View) As BoundingBoxXYZ
            Return ComputeBoundingBox()
        End Function
        Protected Overridable Function ComputeBoundingBox() As BoundingBoxXYZ
            If Extent Is Nothing Then Return Nothing
            Return New BoundingBoxXYZ() With {.Min = Extent.Min, .Max = Extent.Max}
        End Function

        ''' <summary>
        ''' The options are ignored and the stored geometry is returned as it is, unlike Revit,
        ''' whose output depends on the options, such as the detail level.
        ''' </summary>
        Public Function Geometry(options As Options) As GeometryElement
            Return GeometryData
        End Function

        Friend Overridable ReadOnly Property IsElementType As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>A copy of this element with its own parameters and location, not yet in a document.</summary>
        Protected Friend Overridable Function Duplicate() As Element
            Dim copy = DirectCast(MemberwiseClone(), Element)
            copy._parameters = New ParameterSet()
            For Each p In _parameters
                copy._parameters.Add(p.CopyFor(copy))
            Next
            If TypeOf Location Is LocationCurve Then copy.Location = New LocationCurve(copy, DirectCast(Location, LocationCurve).Curve)
            If TypeOf Location Is LocationPoint Then copy.Location = New LocationPoint(DirectCast(Location, LocationPoint).Point)
            copy.Id = ElementId.InvalidElementId
            copy.Document = Nothing
            Return copy
        End Function
    End Class

    Public Class ElementType
        Inherits Element
        Friend Overrides ReadOnly Property IsElementType As Boolean
            Get
                Return True
            End Get
        End Property
    End Class

    Public Class Document
        Private ReadOnly _elements As New List(Of Element)
        Private ReadOnly _byId As New Dictionary(Of Integer, Element)
        Private _nextId As Integer = 1000
        Private _created As List(Of Element)
        Private _deleted As List(Of Element)

        Public Property Title As String = "Project1"
        Public Property ActiveView As View
        Public ReadOnly Property Create As Creation.Document

        Public Sub New()
            Create = New Creation.Document(Me)
        End Sub

        Public ReadOnly Property IsModifiable As Boolean
            Get
                Return _created IsNot Nothing
            End Get
        End Property

        ''' <summary>All elements in the order they were added.</summary>
        Public ReadOnly Property Elements As IList(Of Element)
            Get
                Return _elements.AsReadOnly()
            End Get
        End Property

        ''' <summary>Puts an element into the document (the host's and the tests' way to build a model).</summary>
        Public Function AddElement(Of T As Element)(e As T) As T
            e.Document = Me
            If e.Id Is Nothing OrElse e.Id = ElementId.InvalidElementId Then
                e.Id = New ElementId(_nextId)
                _nextId += 1
            End If
            _elements.Add(e)
            _byId(e.Id.IntegerValue) = e
            _created?.Add(e)
            Return e
        End Function

        Friend Function AddCreated(Of T As Element)(e As T) As T
            RequireTransaction()
            Return AddElement(e)
        End Function

        Friend Sub RequireTransaction()
            If Not IsModifiable Then Throw New Exceptions.ModificationOutsideTransactionException()
        End Sub

        Public Function GetElement(id As ElementId) As Element
            If id Is Nothing Then Return Nothing
            Dim e As Element = Nothing
            _byId.TryGetValue(id.IntegerValue, e)
            Return e
        End Function

        Public Function Delete(id As ElementId) As ICollection(Of ElementId)
            RequireTransaction()
            Dim e = GetElement(id)
            If e Is Nothing Then Throw New Exceptions.ArgumentException("The element does not exist in the document.")
            Dim removed As New List(Of ElementId)
            ' Elements owned by a deleted view go with it.
            For Each owned In _elements.Where(Function(x) x.OwnerViewId = id).ToList()
                removed.AddRange(Delete(owned.Id))
            Next
            Disconnect(e)
            _elements.Remove(e)
            _byId.Remove(id.IntegerValue)
            _deleted.Add(e)
            removed.Add(id)
            Return removed
        End Function

        Public Function Delete(ids As ICollection(Of ElementId)) As ICollection(Of ElementId)
            Dim removed As New List(Of ElementId)
            For Each id In ids.ToList()
                If GetElement(id) IsNot Nothing Then removed.AddRange(Delete(id))
            Next
            Return removed
        End Function

        Private Shared Sub Disconnect(e As Element)
            Dim cm As ConnectorManager = Nothing
            If TypeOf e Is MEPCurve Then cm = DirectCast(e, MEPCurve).ConnectorManager
            If TypeOf e Is FamilyInstance Then cm = DirectCast(e, FamilyInstance).MEPModel?.ConnectorManager
            If cm Is Nothing Then Return
            For Each c As Connector In cm.Connectors
                For Each other As Connector In c.AllRefs.ToList()
                    c.DisconnectFrom(other)
                Next
            Next
        End Sub

        Friend Sub BeginChanges()
            If _created IsNot Nothing Then Throw New Exceptions.InvalidOperationException("A transaction is already open.")
            _created = New List(Of Element)
            _deleted = New List(Of Element)
        End Sub

        Friend Sub EndChanges(keep As Boolean)
            ' A rollback here only removes added elements and restores deleted ones; parameter
            ' values and locations changed inside the transaction keep their new values, unlike
            ' Revit, which undoes every change.
            If Not keep Then
                For Each e In _created
                    _elements.Remove(e)
                    _byId.Remove(e.Id.IntegerValue)
                Next
                For Each e In _deleted
                    If Not _created.Contains(e) Then
                        _elements.Add(e)
                        _byId(e.Id.IntegerValue) = e
                    End If
                Next
            End If
            _created = Nothing
            _deleted = Nothing
        End Sub
    End Class

    Public Class Transaction
        Implements IDisposable

        Private ReadOnly _doc As Document
        Public ReadOnly Property Name As String
        Private _started As Boolean

        Public Sub New(doc As Document, name As String)
            _doc = doc
            Me.Name = name
        End Sub

        Public Sub Start()
            _doc.BeginChanges()
            _started = True
        End Sub

        Public Sub Commit()
            If Not _started Then Throw New Exceptions.InvalidOperationException("The transaction has not been started.")
            _doc.EndChanges(True)
            _started = False
        End Sub

        ''' <summary>Disposing a started transaction that was not committed rolls its changes back.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _started Then _doc.EndChanges(False)
            _started = False
        End Sub
    End Class

    Public MustInherit Class ElementFilter
        Public MustOverride Function PassesElement(e As Element) As Boolean
    End Class

    Public Class ElementCategoryFilter
        Inherits ElementFilter
        Private ReadOnly _categoryId As ElementId
        Public Sub New(categoryId As ElementId)
            _categoryId = categoryId
        End Sub
        Public Sub New(bic As BuiltInCategory)
            _categoryId = New ElementId(bic)
        End Sub
        Public Overrides Function PassesElement(e As Element) As Boolean
            Return e.Category IsNot Nothing AndAlso e.Category.Id = _categoryId
        End Function
    End Class

    Public Class LogicalOrFilter
        Inherits ElementFilter
        Private ReadOnly _filters As List(Of ElementFilter)
        Public Sub New(filters As IList(Of ElementFilter))
            _filters = filters.ToList()
        End Sub
        Public Overrides Function PassesElement(e As Element) As Boolean
            Return _filters.Any(Function(f) f.PassesElement(e))
        End Function
    End Class

    ''' <summary>Narrows itself in place; each call returns the same collector.</summary>
    Public Class FilteredElementCollector
        Implements IEnumerable(Of Element)

        Private _items As List(Of Element)

        Public Sub New(doc As Document)
            _items = doc.Elements.ToList()
        End Sub

        ''' <summary>
        ''' Elements are kept by owner view alone, with no test of what the view actually shows,
        ''' unlike Revit, which collects only the elements visible in that view.
        ''' </summary>
        Public Sub New(doc As Document, viewId As ElementId)
            _items = doc.Elements.Where(Function(e) Not e.IsElementType AndAlso Not TypeOf e Is View AndAlso
                                            (e.OwnerViewId = viewId OrElse e.OwnerViewId = ElementId.InvalidElementId)).ToList()
        End Sub

        Private Function Narrow(keep As Func(Of Element, Boolean)) As FilteredElementCollector
            _items = _items.Where(keep).ToList()
            Return Me
        End Function

        Public Function OfClass(t As Type) As FilteredElementCollector
            Return Narrow(Function(e) t.IsInstanceOfType(e))
        End Function
        Public Function OfCategory(bic As BuiltInCategory) As FilteredElementCollector
            Return OfCategoryId(New ElementId(bic))
        End Function
        Public Function OfCategoryId(id As ElementId) As FilteredElementCollector
            Return Narrow(Function(e) e.Category IsNot Nothing AndAlso e.Category.Id = id)
        End Function
        Public Function WhereElementIsElementType() As FilteredElementCollector
            Return Narrow(Function(e) e.IsElementType)
        End Function
        Public Function WhereElementIsNotElementType() As FilteredElementCollector
            Return Narrow(Function(e) Not e.IsElementType)
        End Function
        Public Function WherePasses(filter As ElementFilter) As FilteredElementCollector
            Return Narrow(Function(e) filter.PassesElement(e))
        End Function
        Public Function ToElements() As IList(Of Element)
            Return _items.ToList()
        End Function

        Public Function GetEnumerator() As IEnumerator(Of Element) Implements IEnumerable(Of Element).GetEnumerator
            Return _items.ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace

Namespace Autodesk.Revit.Exceptions
    Public Class ApplicationException
        Inherits System.ApplicationException
        Public Sub New(Optional message As String = "")
            MyBase.New(message)
        End Sub
    End Class
    Public Class OperationCanceledException
        Inherits ApplicationException
        Public Sub New()
            MyBase.New("The user aborted the pick operation.")
        End Sub
    End Class
    Public Class InvalidOperationException
        Inherits ApplicationException
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class
    Public Class ModificationOutsideTransactionException
        Inherits InvalidOperationException
        Public Sub New()
            MyBase.New("Attempt to modify the model outside of transaction.")
        End Sub
    End Class
    Public Class ArgumentException
        Inherits ApplicationException
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class
End Namespace
