' Stand-in for the CAD host's API (Teigha.DatabaseServices entities): lines, arcs, circles, polylines,
' points, texts, blocks with attributes, hatches and MPolygons with their geometry computed for real.
' A curve is worked on through its vertices; arcs and circles through their points at a 5 degree step.
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    Public MustInherit Class Curve
        Inherits Entity
        Friend pClosed As Boolean
        ''' <summary>The curve's points in order; a closed curve does not repeat its first one.</summary>
        Friend MustOverride Function Vertices() As List(Of Point3d)
        Private Function Path() As List(Of Point3d)
            Dim pts As List(Of Point3d) = Vertices()
            If pClosed AndAlso pts.Count > 0 Then pts.Add(pts(0))
            Return pts
        End Function
        Public ReadOnly Property Closed As Boolean
            Get
                Return pClosed
            End Get
        End Property
        Public ReadOnly Property StartPoint As Point3d
            Get
                Return Path()(0)
            End Get
        End Property
        Public ReadOnly Property EndPoint As Point3d
            Get
                Dim pts As List(Of Point3d) = Path()
                Return pts(pts.Count - 1)
            End Get
        End Property
        ''' <summary>Parameter n is the n-th point of the path, fractions lie between.</summary>
        Public ReadOnly Property StartParam As Double = 0
        ''' <summary>
        ''' This counts path points, so a Line ends at 1 and a Circle at 72, where the host gives a
        ''' line's length and 2π for a circle.
        ''' </summary>
        Public ReadOnly Property EndParam As Double
            Get
                Return Path().Count - 1
            End Get
        End Property
        Public ReadOnly Property Area As Double
            Get
                ' For a circle of radius r the 72 chords enclose 36·r²·sin 5° ≈ 3.1376·r², a
                ' little under the host's exact π·r² ≈ 3.1416·r².
                Dim pts As List(Of Point3d) = Vertices(), sum As Double = 0
                For i As Integer = 0 To pts.Count - 1
                    Dim a As Point3d = pts(i), b As Point3d = pts((i + 1) Mod pts.Count)
                    sum += a.X * b.Y - b.X * a.Y
                Next
                Return Math.Abs(sum) / 2
            End Get
        End Property
        Public Function GetClosestPointTo(pt As Point3d, extend As Boolean) As Point3d
            ' extend is ignored: the point always lies on the path, while the host with extend
            ' True also looks along the curve's extension.
            Return Closest(pt).Item1
        End Function
        Public Function GetParameterAtPoint(pt As Point3d) As Double
            ' Any point gets the parameter of its nearest point on the path, even one off the
            ' curve, for which the host's method throws.
            Return Closest(pt).Item2
        End Function
        Public Sub GetStretchPoints(points As Point3dCollection)
            For Each p As Point3d In Vertices()
                points.Add(p)
            Next
        End Sub
        ''' <summary>The point of the path nearest to pt, and its parameter.</summary>
        Private Function Closest(pt As Point3d) As Tuple(Of Point3d, Double)
            Dim pts As List(Of Point3d) = Path()
            Dim best As Tuple(Of Point3d, Double) = Tuple.Create(pts(0), 0.0)
            For i As Integer = 0 To pts.Count - 2
                Dim a As Point3d = pts(i), b As Point3d = pts(i + 1)
                Dim len2 As Double = (b.X - a.X) ^ 2 + (b.Y - a.Y) ^ 2 + (b.Z - a.Z) ^ 2
                Dim t As Double = 0
                If len2 > 0 Then t = Math.Max(0, Math.Min(1, ((pt.X - a.X) * (b.X - a.X) + (pt.Y - a.Y) * (b.Y - a.Y) + (pt.Z - a.Z) * (b.Z - a.Z)) / len2))
                Dim c As New Point3d(a.X + t * (b.X - a.X), a.Y + t * (b.Y - a.Y), a.Z + t * (b.Z - a.Z))
                If c.DistanceTo(pt) < best.Item1.DistanceTo(pt) Then best = Tuple.Create(c, i + t)
            Next
            Return best
        End Function
    End Class

    Public Class Line
        Inherits Curve
        Private ReadOnly pStart, pEnd As Point3d
        Friend Overrides ReadOnly Property DxfName As String = "LINE"
        Public Sub New(pointer1 As Point3d, pointer2 As Point3d)
            pStart = pointer1
            pEnd = pointer2
        End Sub
        Friend Overrides Function Vertices() As List(Of Point3d)
            Return New List(Of Point3d) From {pStart, pEnd}
        End Function
    End Class

    Public Class Arc
        Inherits Curve
        Friend Overrides ReadOnly Property DxfName As String = "ARC"
        Public Property Center As Point3d
        Public Property Radius As Double
        Public Property StartAngle As Double
        Public Property EndAngle As Double
        Friend Overrides Function Vertices() As List(Of Point3d)
            Dim sweep As Double = EndAngle - StartAngle
            If sweep <= 0 Then sweep += 2 * Math.PI
            Return PointsOnCircle(Center, Radius, StartAngle, sweep, True)
        End Function
        Friend Shared Function PointsOnCircle(c As Point3d, r As Double, start As Double, sweep As Double, withEnd As Boolean) As List(Of Point3d)
            Dim steps As Integer = CInt(Math.Max(1, Math.Ceiling(sweep / (Math.PI / 36) - 0.000001)))
            Dim pts As New List(Of Point3d)
            For i As Integer = 0 To If(withEnd, steps, steps - 1)
                Dim a As Double = start + sweep * i / steps
                pts.Add(New Point3d(c.X + r * Math.Cos(a), c.Y + r * Math.Sin(a), c.Z))
            Next
            Return pts
        End Function
    End Class

    Public Class Circle
        Inherits Curve
        Friend Overrides ReadOnly Property DxfName As String = "CIRCLE"
        Public Property Center As Point3d
        Public Property Radius As Double
        Public Sub New()
            pClosed = True
        End Sub
        Friend Overrides Function Vertices() As List(Of Point3d)
            Return Arc.PointsOnCircle(Center, Radius, 0, 2 * Math.PI, False)
        End Function
    End Class

    ''' <summary>A 2D polyline; bulges and widths are taken but drawn straight.</summary>
    Public Class Polyline
        Inherits Curve
        Private ReadOnly pPoints As New List(Of Point2d)
        Friend Overrides ReadOnly Property DxfName As String = "LWPOLYLINE"
        Public Sub AddVertexAt(index As Integer, pt As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            pPoints.Insert(index, pt)
        End Sub
        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return pPoints.Count
            End Get
        End Property
        Public Shadows Property Closed As Boolean
            Get
                Return pClosed
            End Get
            Set(value As Boolean)
                pClosed = value
            End Set
        End Property
        Friend Overrides Function Vertices() As List(Of Point3d)
            Return pPoints.ConvertAll(Function(p) New Point3d(p.X, p.Y, 0))
        End Function
    End Class

    Public Enum Poly3dType
        SimplePoly = 0
    End Enum

    Public Class Polyline3d
        Inherits Curve
        Private ReadOnly pPoints As New List(Of Point3d)
        Friend Overrides ReadOnly Property DxfName As String = "POLYLINE"
        Public Sub New(type As Poly3dType, vertices As Point3dCollection, closed As Boolean)
            pPoints.AddRange(vertices)
            pClosed = closed
        End Sub
        Friend Overrides Function Vertices() As List(Of Point3d)
            Return New List(Of Point3d)(pPoints)
        End Function
    End Class

    Public Class DBPoint
        Inherits Entity
        Friend Overrides ReadOnly Property DxfName As String = "POINT"
        Public Property Position As Point3d
        Public Sub New(position As Point3d)
            Me.Position = position
        End Sub
    End Class

    Public Enum TextHorizontalMode
        TextLeft = 0
        TextCenter = 1
    End Enum

    Public Enum TextVerticalMode
        TextBase = 0
        TextVerticalMid = 2
    End Enum

    Public Class DBText
        Inherits Entity
        Friend Overrides ReadOnly Property DxfName As String = "TEXT"
        Public Property TextString As String = ""
        Public Property Position As Point3d
        ''' <summary>The point a text not aligned left on its base line is placed at.</summary>
        Public Property AlignmentPoint As Point3d
        Public Property Height As Double = 1
        Public Property Rotation As Double
        Public Property HorizontalMode As TextHorizontalMode
        Public Property VerticalMode As TextVerticalMode
    End Class

    Public Class AttributeDefinition
        Inherits DBText
        Friend Overrides ReadOnly Property DxfName As String = "ATTDEF"
        Public Property Tag As String = ""
    End Class

    Public Class AttributeReference
        Inherits DBText
        Friend Overrides ReadOnly Property DxfName As String = "ATTRIB"
        Public Property Tag As String = ""
        Public Sub SetAttributeFromBlock(definition As AttributeDefinition, blockTransform As Matrix3d)
            Tag = definition.Tag
            TextString = definition.TextString
            Height = definition.Height
            Layer = definition.Layer
            ' Only tag, text, height, layer and position are copied; rotation, alignment point and
            ' text modes keep their defaults, while the host takes these from the definition too.
            Position = definition.Position.TransformBy(blockTransform)
        End Sub
    End Class

    Public Class AttributeCollection
        Inherits System.Collections.ObjectModel.Collection(Of ObjectId)
        Private ReadOnly pOwner As BlockReference
        Friend Sub New(owner As BlockReference)
            pOwner = owner
        End Sub
        Public Function AppendAttribute(attribute As AttributeReference) As ObjectId
            Add(attribute.AddTo(pOwner.Database))
            Return attribute.ObjectId
        End Function
    End Class

    Public Class BlockReference
        Inherits Entity
        Friend Overrides ReadOnly Property DxfName As String = "INSERT"
        Public Property Position As Point3d
        Public Property Rotation As Double
        Public Property ScaleFactors As New Scale3d(1, 1, 1)
        Public ReadOnly Property BlockTableRecord As ObjectId
        Public ReadOnly Property AttributeCollection As AttributeCollection
        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            Me.Position = position
            Me.BlockTableRecord = blockTableRecord
            AttributeCollection = New AttributeCollection(Me)
        End Sub
        Public ReadOnly Property Name As String
            Get
                Return DirectCast(BlockTableRecord.Obj, BlockTableRecord).Name
            End Get
        End Property
        Public ReadOnly Property BlockTransform As Matrix3d
            Get
                Return New Matrix3d(Position, ScaleFactors, Rotation)
            End Get
        End Property
    End Class

    Public Class BulgeVertex
        Public ReadOnly Property Vertex As Point2d
        Public ReadOnly Property Bulge As Double
        Public Sub New(vertex As Point2d, bulge As Double)
            Me.Vertex = vertex
            Me.Bulge = bulge
        End Sub
    End Class

    Public Class BulgeVertexCollection
        Inherits System.Collections.ObjectModel.Collection(Of BulgeVertex)
    End Class

    Public Class MPolygonLoop
        Inherits BulgeVertexCollection
    End Class

    Public Enum HatchLoopTypes
        [Default] = 0
    End Enum

    Public Class HatchLoop
        Public ReadOnly Property Polyline As New BulgeVertexCollection
    End Class

    Public Class Hatch
        Inherits Entity
        Private ReadOnly pLoops As New List(Of HatchLoop)
        Friend Overrides ReadOnly Property DxfName As String = "HATCH"
        Public Sub AppendLoop(loopType As HatchLoopTypes, vertices As Point2dCollection, bulges As DoubleCollection)
            Dim lp As New HatchLoop
            For i As Integer = 0 To vertices.Count - 1
                lp.Polyline.Add(New BulgeVertex(vertices(i), bulges(i)))
            Next
            pLoops.Add(lp)
        End Sub
        Public ReadOnly Property NumberOfLoops As Integer
            Get
                Return pLoops.Count
            End Get
        End Property
        Public Function GetLoopAt(index As Integer) As HatchLoop
            Return pLoops(index)
        End Function
    End Class

    Public Class MPolygon
        Inherits Entity
        Private ReadOnly pLoops As New List(Of MPolygonLoop)
        Friend Overrides ReadOnly Property DxfName As String = "MPOLYGON"
        Public Sub AppendLoopFromBoundary(boundary As Polyline, excludeCrossing As Boolean, tolerance As Double)
            Dim lp As New MPolygonLoop
            ' excludeCrossing and tolerance are not used, and every vertex gets bulge 0, where the
            ' host keeps the boundary's arcs.
            For Each p As Point3d In boundary.Vertices()
                lp.Add(New BulgeVertex(New Point2d(p.X, p.Y), 0))
            Next
            pLoops.Add(lp)
        End Sub
        Public ReadOnly Property NumMPolygonLoops As Integer
            Get
                Return pLoops.Count
            End Get
        End Property
        Public Function GetMPolygonLoopAt(index As Integer) As MPolygonLoop
            Return pLoops(index)
        End Function
        ''' <summary>One entry, the loop as a polyline, for each loop holding the point.</summary>
        Public Function IsPointInsideMPolygon(pt As Point3d, tolerance As Double) As DBObjectCollection
            ' tolerance is not used, so a point lying on an edge is counted in or out by the
            ' crossing test alone.
            Dim res As New DBObjectCollection
            For Each lp As MPolygonLoop In pLoops
                Dim inside As Boolean = False
                Dim ring As New Polyline With {.Closed = True}
                For i As Integer = 0 To lp.Count - 1
                    Dim a As Point2d = lp(i).Vertex, b As Point2d = lp((i + 1) Mod lp.Count).Vertex
                    If (a.Y > pt.Y) <> (b.Y > pt.Y) AndAlso pt.X < a.X + (pt.Y - a.Y) * (b.X - a.X) / (b.Y - a.Y) Then inside = Not inside
                    ring.AddVertexAt(i, a, 0, 0, 0)
                Next
                If inside Then res.Add(ring)
            Next
            Return res
        End Function
    End Class

    ''' <summary>Only there to be recognised and reported as not supported.</summary>
    Public Class Region
        Inherits Entity
        Friend Overrides ReadOnly Property DxfName As String = "REGION"
    End Class

End Namespace
