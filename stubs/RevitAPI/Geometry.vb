' Stand-in for the Revit API (Autodesk.Revit.DB): points, curves, transforms, boxes, geometry
' containers, locations, unit conversion and element moves, computed for real in feet and radians.
' Written from the add-in's calls; it is not Autodesk's code.
Imports System.Collections

Namespace Autodesk.Revit.DB

    Public Class XYZ
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Shared ReadOnly Property Zero As New XYZ(0, 0, 0)
        Public Shared ReadOnly Property BasisX As New XYZ(1, 0, 0)
        Public Shared ReadOnly Property BasisY As New XYZ(0, 1, 0)
        Public Shared ReadOnly Property BasisZ As New XYZ(0, 0, 1)

        Public Sub New()
        End Sub
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Function GetLength() As Double
            Return Math.Sqrt(X * X + Y * Y + Z * Z)
        End Function
        Public Function Normalize() As XYZ
            Dim l = GetLength()
            If l = 0 Then Return New XYZ(0, 0, 0)
            Return New XYZ(X / l, Y / l, Z / l)
        End Function
        Public Function DistanceTo(p As XYZ) As Double
            Return (Me - p).GetLength()
        End Function
        Public Function DotProduct(v As XYZ) As Double
            Return X * v.X + Y * v.Y + Z * v.Z
        End Function
        Public Function CrossProduct(v As XYZ) As XYZ
            Return New XYZ(Y * v.Z - Z * v.Y, Z * v.X - X * v.Z, X * v.Y - Y * v.X)
        End Function
        ''' <summary>The angle from this vector to v, counter-clockwise about the normal, 0 to 2 pi.</summary>
        Public Function AngleOnPlaneTo(v As XYZ, normal As XYZ) As Double
            ' Neither vector is projected onto the plane first, so components along the normal
            ' still change the angle, unlike Revit, which measures the angle between the
            ' projections onto the plane.
            Dim a = Math.Atan2(CrossProduct(v).DotProduct(normal.Normalize()), DotProduct(v))
            Return If(a < 0, a + 2 * Math.PI, a)
        End Function
        Public Function Add(v As XYZ) As XYZ
            Return Me + v
        End Function
        Public Function IsAlmostEqualTo(p As XYZ) As Boolean
            Return DistanceTo(p) < 0.000001
        End Function
        Public Function IsZeroLength() As Boolean
            Return GetLength() < 0.000001
        End Function
        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0:0.######}, {1:0.######}, {2:0.######})", X, Y, Z)
        End Function

        Public Shared Operator +(a As XYZ, b As XYZ) As XYZ
            Return New XYZ(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator -(a As XYZ, b As XYZ) As XYZ
            Return New XYZ(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator -(a As XYZ) As XYZ
            Return New XYZ(-a.X, -a.Y, -a.Z)
        End Operator
        Public Shared Operator *(a As XYZ, f As Double) As XYZ
            Return New XYZ(a.X * f, a.Y * f, a.Z * f)
        End Operator
        Public Shared Operator *(f As Double, a As XYZ) As XYZ
            Return a * f
        End Operator
        Public Shared Operator /(a As XYZ, f As Double) As XYZ
            Return New XYZ(a.X / f, a.Y / f, a.Z / f)
        End Operator
    End Class

    Public Class Color
        Public ReadOnly Property Red As Byte
        Public ReadOnly Property Green As Byte
        Public ReadOnly Property Blue As Byte
        Public Sub New(red As Byte, green As Byte, blue As Byte)
            Me.Red = red
            Me.Green = green
            Me.Blue = blue
        End Sub
        Public Overrides Function ToString() As String
            Return $"RGB({Red},{Green},{Blue})"
        End Function
    End Class

    Public Class Transform
        Public Property Origin As XYZ = XYZ.Zero
        Public Property BasisX As XYZ = XYZ.BasisX
        Public Property BasisY As XYZ = XYZ.BasisY
        Public Property BasisZ As XYZ = XYZ.BasisZ

        ''' <summary>A new identity transform each time, so callers may change it.</summary>
        Public Shared ReadOnly Property Identity As Transform
            Get
                Return New Transform()
            End Get
        End Property
        Public Shared Function CreateTranslation(v As XYZ) As Transform
            Return New Transform() With {.Origin = v}
        End Function
        Public Shared Function CreateRotation(axis As XYZ, angle As Double) As Transform
            Return CreateRotationAtPoint(axis, angle, XYZ.Zero)
        End Function
        Public Shared Function CreateRotationAtPoint(axis As XYZ, angle As Double, origin As XYZ) As Transform
            Dim t As New Transform()
            t.BasisX = Rotate(XYZ.BasisX, axis, angle)
            t.BasisY = Rotate(XYZ.BasisY, axis, angle)
            t.BasisZ = Rotate(XYZ.BasisZ, axis, angle)
            t.Origin = origin - t.OfVector(origin)
            Return t
        End Function
        Private Shared Function Rotate(v As XYZ, axis As XYZ, angle As Double) As XYZ
            Dim k = axis.Normalize()
            Return v * Math.Cos(angle) + k.CrossProduct(v) * Math.Sin(angle) + k * (k.DotProduct(v) * (1 - Math.Cos(angle)))
        End Function

        Public Function OfVector(v As XYZ) As XYZ
            Return BasisX * v.X + BasisY * v.Y + BasisZ * v.Z
        End Function
        Public Function OfPoint(p As XYZ) As XYZ
            Return Origin + OfVector(p)
        End Function
    End Class

    Public Class BoundingBoxXYZ
        Public Property Min As XYZ
        Public Property Max As XYZ
        Public Property Transform As Transform = Transform.Identity
    End Class

    Public Class Plane
        Public ReadOnly Property Origin As XYZ
        Public ReadOnly Property Normal As XYZ
        Private Sub New(normal As XYZ, origin As XYZ)
            Me.Normal = normal.Normalize()
            Me.Origin = origin
        End Sub
        Public Shared Function CreateByNormalAndOrigin(normal As XYZ, origin As XYZ) As Plane
            Return New Plane(normal, origin)
        End Function
    End Class

    Public Class Options
    End Class

    Public Class GeometryObject
        Public Property GraphicsStyleId As ElementId = ElementId.InvalidElementId
    End Class

    Public Class GeometryElement
        Inherits GeometryObject
        Implements IEnumerable(Of GeometryObject)

        Private ReadOnly _objects As List(Of GeometryObject)
        Public Sub New(objects As IEnumerable(Of GeometryObject))
            _objects = objects.ToList()
        End Sub
        Public Function GetEnumerator() As IEnumerator(Of GeometryObject) Implements IEnumerable(Of GeometryObject).GetEnumerator
            Return _objects.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class SymbolGeometryId
        Public ReadOnly Property SymbolId As ElementId
        Public Sub New(symbolId As ElementId)
            Me.SymbolId = symbolId
        End Sub
    End Class

    ''' <summary>A placed block: the symbol's geometry, where it is placed, and which element is its symbol.</summary>
    Public Class GeometryInstance
        Inherits GeometryObject
        Private ReadOnly _symbol As GeometryElement
        Private ReadOnly _symbolId As ElementId
        Public ReadOnly Property Transform As Transform

        Public Sub New(symbol As GeometryElement, transform As Transform, symbolId As ElementId)
            _symbol = symbol
            Me.Transform = transform
            _symbolId = symbolId
        End Sub
        Public Function GetSymbolGeometry() As GeometryElement
            Return _symbol
        End Function
        Public ReadOnly Property SymbolGeometry As GeometryElement
            Get
                Return _symbol
            End Get
        End Property
        Public Function GetSymbolGeometryId() As SymbolGeometryId
            Return New SymbolGeometryId(_symbolId)
        End Function
    End Class

    Public Class PolyLine
        Inherits GeometryObject
        Private ReadOnly _points As List(Of XYZ)
        Public Sub New(points As IEnumerable(Of XYZ))
            _points = points.ToList()
        End Sub
    End Class

    Public Class Solid
        Inherits GeometryObject
    End Class

    Public MustInherit Class Curve
        Inherits GeometryObject
        Public MustOverride Function GetEndPoint(index As Integer) As XYZ
        Public MustOverride Function CreateTransformed(t As Transform) As Curve
    End Class

    Public Enum SetComparisonResult
        Disjoint
        Overlap
        Subset
        Superset
        Equal
    End Enum

    Public Class IntersectionResult
        Public Property XYZPoint As XYZ
    End Class

    Public Class IntersectionResultArray
        Private ReadOnly _items As New List(Of IntersectionResult)
        Public ReadOnly Property Size As Integer
            Get
                Return _items.Count
            End Get
        End Property
        Public Function Item(index As Integer) As IntersectionResult
            Return _items(index)
        End Function
        Public Sub Append(r As IntersectionResult)
            _items.Add(r)
        End Sub
    End Class

    Public Class Line
        Inherits Curve
        Private ReadOnly _p0 As XYZ
        Private ReadOnly _p1 As XYZ

        Private Sub New(p0 As XYZ, p1 As XYZ)
            _p0 = p0
            _p1 = p1
        End Sub
        Public Shared Function CreateBound(p0 As XYZ, p1 As XYZ) As Line
            If p0.DistanceTo(p1) < 0.00256 Then Throw New Exceptions.ArgumentException("Curve length is too small for Revit's tolerance.")
            Return New Line(p0, p1)
        End Function
        Public Overrides Function GetEndPoint(index As Integer) As XYZ
            Return If(index = 0, _p0, _p1)
        End Function
        Public ReadOnly Property Direction As XYZ
            Get
                Return (_p1 - _p0).Normalize()
            End Get
        End Property
        Public Overrides Function CreateTransformed(t As Transform) As Curve
            Return New Line(t.OfPoint(_p0), t.OfPoint(_p1))
        End Function

        ''' <summary>Bounded segments: Overlap with the crossing point when they cross, Disjoint otherwise.</summary>
        Public Function Intersect(other As Curve, ByRef results As IntersectionResultArray) As SetComparisonResult
            results = New IntersectionResultArray()
            Dim o = TryCast(other, Line)
            ' Any curve that is not a Line gives Disjoint here, unlike Revit, which also
            ' intersects lines with arcs and other curves.
            If o Is Nothing Then Return SetComparisonResult.Disjoint
            Dim d1 = _p1 - _p0, d2 = o._p1 - o._p0, w = o._p0 - _p0
            Dim n = d1.CrossProduct(d2)
            Dim nn = n.DotProduct(n)
            ' Parallel and collinear segments give Disjoint here even when they overlap, whereas
            ' Revit reports such an overlap rather than Disjoint.
            If nn < 0.000000001 Then Return SetComparisonResult.Disjoint
            Dim t = w.CrossProduct(d2).DotProduct(n) / nn
            Dim u = w.CrossProduct(d1).DotProduct(n) / nn
            Const eps As Double = 0.000000001
            If t < -eps OrElse t > 1 + eps OrElse u < -eps OrElse u > 1 + eps Then Return SetComparisonResult.Disjoint
            Dim p = _p0 + d1 * t, q = o._p0 + d2 * u
            If p.DistanceTo(q) > 0.00001 Then Return SetComparisonResult.Disjoint
            results.Append(New IntersectionResult With {.XYZPoint = p})
            Return SetComparisonResult.Overlap
        End Function
    End Class

    Public Class Arc
        Inherits Curve
        Private ReadOnly _end0 As XYZ, _end1 As XYZ, _through As XYZ
        Public ReadOnly Property Center As XYZ
        Public ReadOnly Property Radius As Double

        ''' <summary>The arc from end0 to end1 through pointOnArc; its centre is their circumcentre.</summary>
        Public Shared Function Create(end0 As XYZ, end1 As XYZ, pointOnArc As XYZ) As Arc
            Return New Arc(end0, end1, pointOnArc)
        End Function
        Private Sub New(end0 As XYZ, end1 As XYZ, through As XYZ)
            _end0 = end0
            _end1 = end1
            _through = through
            Dim a = end0 - through, b = end1 - through
            Dim axb = a.CrossProduct(b)
            Dim denom = 2 * axb.DotProduct(axb)
            If denom < 0.000000001 Then Throw New Exceptions.ArgumentException("The three points are colinear.")
            Dim c = (b * a.DotProduct(a) - a * b.DotProduct(b)).CrossProduct(axb) / denom
            Center = through + c
            Radius = c.GetLength()
        End Sub
        Public Overrides Function GetEndPoint(index As Integer) As XYZ
            Return If(index = 0, _end0, _end1)
        End Function
        Public Overrides Function CreateTransformed(t As Transform) As Curve
            Return New Arc(t.OfPoint(_end0), t.OfPoint(_end1), t.OfPoint(_through))
        End Function
    End Class

    Public MustInherit Class Location
    End Class

    Public Class LocationPoint
        Inherits Location
        ''' <summary>
        ''' Setting Point needs no open transaction in this stub, while Revit throws when the model
        ''' is changed outside a transaction.
        ''' </summary>
        Public Property Point As XYZ
        ''' <summary>
        ''' Rotation is settable here; in Revit it is read-only and changes only when the element is
        ''' rotated.
        ''' </summary>
        Public Property Rotation As Double
        Public Sub New(point As XYZ)
            Me.Point = point
        End Sub
    End Class

    Public Class LocationCurve
        Inherits Location
        Private ReadOnly _owner As Element
        Private _curve As Curve
        Public Sub New(owner As Element, curve As Curve)
            _owner = owner
            _curve = curve
        End Sub
        Public Property Curve As Curve
            Get
                Return _curve
            End Get
            Set(value As Curve)
                _owner?.Document?.RequireTransaction()
                _curve = value
            End Set
        End Property
    End Class

    Public Class ElementTransformUtils
        Public Shared Sub MoveElement(doc As Document, id As ElementId, translation As XYZ)
            TransformElement(doc, id, Transform.CreateTranslation(translation), 0)
        End Sub

        Public Shared Sub RotateElement(doc As Document, id As ElementId, axis As Line, angle As Double)
            Dim p0 = axis.GetEndPoint(0)
            TransformElement(doc, id, Transform.CreateRotationAtPoint(axis.Direction, angle, p0), angle)
        End Sub

        Private Shared Sub TransformElement(doc As Document, id As ElementId, t As Transform, angle As Double)
            doc.RequireTransaction()
            Dim e = doc.GetElement(id)
            If e Is Nothing Then Throw New Exceptions.ArgumentException("The element does not exist in the document.")
            If TypeOf e.Location Is LocationPoint Then
                Dim lp = DirectCast(e.Location, LocationPoint)
                lp.Point = t.OfPoint(lp.Point)
                lp.Rotation += angle
            ElseIf TypeOf e.Location Is LocationCurve Then
                Dim lc = DirectCast(e.Location, LocationCurve)
                lc.Curve = lc.Curve.CreateTransformed(t)
            End If
        End Sub

        Public Shared Function CopyElement(doc As Document, id As ElementId, translation As XYZ) As ICollection(Of ElementId)
            doc.RequireTransaction()
            Dim e = doc.GetElement(id)
            If e Is Nothing Then Throw New Exceptions.ArgumentException("The element does not exist in the document.")
            Dim copy = doc.AddCreated(e.Duplicate())
            If Not translation.IsZeroLength() Then MoveElement(doc, copy.Id, translation)
            Return New List(Of ElementId) From {copy.Id}
        End Function
    End Class

    Public Class ForgeTypeId
        Public ReadOnly Property TypeId As String
        Public Sub New(typeId As String)
            Me.TypeId = typeId
        End Sub
    End Class

    Public Class UnitTypeId
        Public Shared ReadOnly Property Millimeters As New ForgeTypeId("autodesk.unit.unit:millimeters")
    End Class

    Public Class UnitUtils
        ''' <summary>Internal lengths are feet.</summary>
        Public Shared Function ConvertToInternalUnits(value As Double, unit As ForgeTypeId) As Double
            ' Only millimetres are converted; any other unit comes back unchanged, unlike Revit,
            ' which converts each supported unit to its internal form.
            If unit.TypeId = UnitTypeId.Millimeters.TypeId Then Return value / 304.8
            Return value
        End Function
    End Class

End Namespace
