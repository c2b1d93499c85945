' Stand-in for the CAD host's Teigha.DatabaseServices entities: what each holds, in memory.
Imports Teigha.Geometry

Namespace Global.Teigha.DatabaseServices

    Public Enum AttachmentPoint
        MiddleCenter = 5
    End Enum

    Public Enum SegmentType
        Line
        Arc
        Point
    End Enum

    Public Enum Poly2dType
        SimplePoly
        FitCurvePoly
    End Enum

    Public Enum Poly3dType
        SimplePoly
        CubicSplinePoly
    End Enum

    <Flags>
    Public Enum HatchLoopTypes
        [Default] = 0
        External = 1
    End Enum

    Public Enum HatchPatternType
        UserDefined
    End Enum

    Public Class Entity
        Inherits DBObject

        Public Property Layer As String = "0"
        Public Property Visible As Boolean = True
    End Class

    Public Class Curve
        Inherits Entity

        Public Property StartPoint As Point3d
        Public Property EndPoint As Point3d

        ''' <summary>
        ''' Runs the curve the other way; here that swaps its end points.
        ''' </summary>
        Public Sub ReverseCurve()
            Dim oldStart = StartPoint
            StartPoint = EndPoint
            EndPoint = oldStart
        End Sub
    End Class

    Public Class DBPoint
        Inherits Entity

        Public Sub New(position As Point3d)
            Me.Position = position
        End Sub

        Public Property Position As Point3d
    End Class

    Public Class DBText
        Inherits Entity

        Public Property Position As Point3d
        Public Property AlignmentPoint As Point3d
        Public Property TextString As String = ""
        Public Property Height As Double
        Public Property Justify As AttachmentPoint
        Public Property TextStyleId As ObjectId
    End Class

    Public Class AttributeDefinition
        Inherits DBText

        Public Property Tag As String
    End Class

    Public Class AttributeReference
        Inherits DBText

        Public Property Tag As String

        ''' <summary>
        ''' Takes the definition's tag, text and justification, and its points and height through
        ''' the block reference's transform.
        ''' </summary>
        Public Sub SetAttributeFromBlock(definition As AttributeDefinition, blockTransform As Matrix3d)
            Tag = definition.Tag
            TextString = definition.TextString
            Justify = definition.Justify
            Position = definition.Position.TransformBy(blockTransform)
            AlignmentPoint = definition.AlignmentPoint.TransformBy(blockTransform)
            Height = definition.Height * blockTransform.Scale.Y
        End Sub
    End Class

    Public Class MText
        Inherits Entity

        Public Property Location As Point3d
        Public Property Contents As String = ""

        ''' <summary>
        ''' Contents without formatting codes: \P breaks the line, other codes and braces go.
        ''' </summary>
        Public ReadOnly Property Text As String
            Get
                Return Regex.Replace(Contents.Replace("\P", vbLf), "\\[A-Za-z][^;]*;|[{}]", "")
            End Get
        End Property
    End Class

    Public Class Line
        Inherits Curve

        Public Sub New()
        End Sub

        Public Sub New(startPoint As Point3d, endPoint As Point3d)
            Me.StartPoint = startPoint
            Me.EndPoint = endPoint
        End Sub
    End Class

    Public Class Circle
        Inherits Curve

        Public Property Center As Point3d
        Public Property Radius As Double
    End Class

    ''' <summary>
    ''' Angles in radians, counter-clockwise from +X.
    ''' </summary>
    Public Class Arc
        Inherits Curve

        Public Sub New(center As Point3d, radius As Double, startAngle As Double, endAngle As Double)
            Me.Center = center
            Me.Radius = radius
            Me.StartAngle = startAngle
            Me.EndAngle = endAngle
            Me.StartPoint = New Point3d(center.X + radius * Math.Cos(startAngle), center.Y + radius * Math.Sin(startAngle), center.Z)
            Me.EndPoint = New Point3d(center.X + radius * Math.Cos(endAngle), center.Y + radius * Math.Sin(endAngle), center.Z)
        End Sub

        Public Property Center As Point3d
        Public Property Radius As Double
        Public Property StartAngle As Double
        Public Property EndAngle As Double
    End Class

    ''' <summary>
    ''' The lightweight polyline: 2D vertices at its Elevation, each with the bulge of the segment
    ''' that starts there (the tangent of a quarter of the arc's angle, counter-clockwise when
    ''' positive).
    ''' </summary>
    Public Class Polyline
        Inherits Curve

        Private ReadOnly _points As New List(Of Point2d)
        Private ReadOnly _bulges As New List(Of Double)

        Public Property Closed As Boolean
        Public Property Elevation As Double

        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return _points.Count
            End Get
        End Property

        ''' <summary>
        ''' startWidth and endWidth are ignored in this stub, unlike the host's polyline, which
        ''' stores both widths for the segment that starts at the vertex.
        ''' </summary>
        Public Sub AddVertexAt(index As Integer, pt As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            _points.Insert(index, pt)
            _bulges.Insert(index, bulge)
        End Sub

        Public Function GetPoint3dAt(index As Integer) As Point3d
            Return New Point3d(_points(index).X, _points(index).Y, Elevation)
        End Function

        Public Function GetSegmentType(index As Integer) As SegmentType
            If index = _points.Count - 1 AndAlso Not Closed Then Return SegmentType.Point
            Return If(_bulges(index) = 0, SegmentType.Line, SegmentType.Arc)
        End Function

        ''' <summary>
        ''' The arc from vertex index to the next; its normal is -Z when it runs clockwise.
        ''' </summary>
        Public Function GetArcSegmentAt(index As Integer) As CircularArc3d
            Dim s = GetPoint3dAt(index)
            Dim e = GetPoint3dAt((index + 1) Mod _points.Count)
            Dim bulge = _bulges(index)
            ' The centre lies off the chord's middle, on its left when this factor is positive.
            Dim offset = (1 - bulge * bulge) / (4 * bulge)
            Dim center As New Point3d((s.X + e.X) / 2 - (e.Y - s.Y) * offset, (s.Y + e.Y) / 2 + (e.X - s.X) * offset, Elevation)
            Dim chord = Math.Sqrt((e.X - s.X) ^ 2 + (e.Y - s.Y) ^ 2)
            Return New CircularArc3d(center, New Vector3d(0, 0, Math.Sign(bulge)), chord * (1 + bulge * bulge) / (4 * Math.Abs(bulge)), s, e)
        End Function

        ''' <summary>
        ''' This stub leaves the body empty; the host's polyline compacts its stored data here.
        ''' </summary>
        Public Sub MinimizeMemory()
        End Sub
    End Class

    Public Class Vertex
        Inherits Entity

        Public Property Position As Point3d
    End Class

    Public Class Vertex2d
        Inherits Vertex
    End Class

    Public Class PolylineVertex3d
        Inherits Vertex
    End Class

    ''' <summary>
    ''' What Polyline2d and Polyline3d share here: vertices that are database objects of their own.
    ''' </summary>
    Public MustInherit Class VertexPolyline
        Inherits Curve

        Private ReadOnly _vertices As List(Of Vertex)

        Protected Sub New(vertices As IEnumerable(Of Vertex), closed As Boolean)
            _vertices = vertices.ToList()
            _vertices.ForEach(Sub(vertex) vertex.Owner = Me)
            Me.Closed = closed
            StartPoint = _vertices.First().Position
        End Sub

        Public Property Closed As Boolean

        Public Function GetEnumerator() As IEnumerator(Of ObjectId)
            Return _vertices.Select(Function(vertex) vertex.ObjectId).GetEnumerator()
        End Function

        ''' <summary>
        ''' A piece for each pair of neighbouring vertices, the closing pair too when closed.
        ''' </summary>
        Public Sub Explode(entitySet As DBObjectCollection)
            For i = 1 To If(Closed, _vertices.Count, _vertices.Count - 1)
                entitySet.Add(Piece(i - 1, _vertices(i - 1).Position, _vertices(i Mod _vertices.Count).Position))
            Next
        End Sub

        Protected Overridable Function Piece(index As Integer, startPoint As Point3d, endPoint As Point3d) As Curve
            Return New Line(startPoint, endPoint)
        End Function
    End Class

    Public Class Polyline2d
        Inherits VertexPolyline

        Public Sub New(type As Poly2dType, vertices As Point3dCollection, elevation As Double, closed As Boolean, startWidth As Double, endWidth As Double, bulges As DoubleCollection)
            MyBase.New(vertices.Select(Function(p) New Vertex2d With {.Position = p}), closed)
            PolyType = type
            _bulges = bulges
        End Sub

        Private ReadOnly _bulges As DoubleCollection

        Public ReadOnly Property PolyType As Poly2dType

        ''' <summary>
        ''' A segment with a bulge explodes into an arc. Arcs run counter-clockwise here, so a
        ''' clockwise one starts at the segment's end.
        ''' </summary>
        Protected Overrides Function Piece(index As Integer, startPoint As Point3d, endPoint As Point3d) As Curve
            If _bulges Is Nothing OrElse _bulges(index) = 0 Then Return MyBase.Piece(index, startPoint, endPoint)
            Dim segment As New Polyline With {.Elevation = startPoint.Z}
            segment.AddVertexAt(0, New Point2d(startPoint.X, startPoint.Y), _bulges(index), 0, 0)
            segment.AddVertexAt(1, New Point2d(endPoint.X, endPoint.Y), 0, 0, 0)
            Dim arc = segment.GetArcSegmentAt(0)
            Dim startAngle = Math.Atan2(startPoint.Y - arc.Center.Y, startPoint.X - arc.Center.X)
            Dim endAngle = Math.Atan2(endPoint.Y - arc.Center.Y, endPoint.X - arc.Center.X)
            Return If(_bulges(index) > 0, New Arc(arc.Center, arc.Radius, startAngle, endAngle), New Arc(arc.Center, arc.Radius, endAngle, startAngle))
        End Function
    End Class

    Public Class Polyline3d
        Inherits VertexPolyline

        Public Sub New(type As Poly3dType, vertices As Point3dCollection, closed As Boolean)
            MyBase.New(vertices.Select(Function(p) New PolylineVertex3d With {.Position = p}), closed)
            PolyType = type
        End Sub

        Public ReadOnly Property PolyType As Poly3dType
    End Class

    Public Class Mline
        Inherits Entity

        Private ReadOnly _vertices As New List(Of Point3d)

        Public Property IsClosed As Boolean

        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return _vertices.Count
            End Get
        End Property

        Public Sub AppendSegment(newVertex As Point3d)
            _vertices.Add(newVertex)
        End Sub

        Public Function VertexAt(index As Integer) As Point3d
            Return _vertices(index)
        End Function
    End Class

    Public Class HatchLoop
        Friend Sub New(loopType As HatchLoopTypes, vertices As Point2dCollection)
            Me.LoopType = loopType
            Me.Vertices = vertices
        End Sub

        Public ReadOnly Property LoopType As HatchLoopTypes
        Public ReadOnly Property Vertices As Point2dCollection
    End Class

    Public Class Hatch
        Inherits Entity

        Private ReadOnly _loops As New List(Of HatchLoop)

        Public ReadOnly Property PatternType As HatchPatternType
        Public ReadOnly Property PatternName As String

        Public ReadOnly Property NumberOfLoops As Integer
            Get
                Return _loops.Count
            End Get
        End Property

        Public Function GetLoopAt(index As Integer) As HatchLoop
            Return _loops(index)
        End Function

        ''' <summary>
        ''' This stub ignores the bulges, so a loop keeps only its vertices, while the host's hatch
        ''' keeps a bulge for each edge of a polyline loop.
        ''' </summary>
        Public Sub AppendLoop(loopType As HatchLoopTypes, vertices As Point2dCollection, bulges As DoubleCollection)
            _loops.Add(New HatchLoop(loopType, vertices))
        End Sub

        Public Sub SetHatchPattern(patternType As HatchPatternType, patternName As String)
            _PatternType = patternType
            _PatternName = patternName
        End Sub
    End Class

    Public Class BlockReference
        Inherits Entity

        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            Me.Position = position
            Me.BlockTableRecord = blockTableRecord
            AttributeCollection = New AttributeCollection(Me)
        End Sub

        Public Property Position As Point3d
        Public Property ScaleFactors As New Scale3d(1)
        Public ReadOnly Property BlockTableRecord As ObjectId
        Public ReadOnly Property AttributeCollection As AttributeCollection

        Public ReadOnly Property Name As String
            Get
                Return DirectCast(BlockTableRecord.GetObject(OpenMode.ForRead), SymbolTableRecord).Name
            End Get
        End Property

        ''' <summary>
        ''' In this stub the transform is only a per-axis scaling and a displacement; the host's
        ''' block transform also applies the reference's rotation and normal, which this stub does
        ''' not have.
        ''' </summary>
        Public ReadOnly Property BlockTransform As Matrix3d
            Get
                Return New Matrix3d(ScaleFactors, New Vector3d(Position.X, Position.Y, Position.Z))
            End Get
        End Property
    End Class

    Public Class AttributeCollection
        Private ReadOnly _owner As BlockReference
        Private ReadOnly _attributes As New List(Of AttributeReference)

        Friend Sub New(owner As BlockReference)
            _owner = owner
        End Sub

        Public Function AppendAttribute(attribute As AttributeReference) As ObjectId
            _attributes.Add(attribute)
            attribute.Owner = _owner
            Return attribute.ObjectId
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ObjectId)
            Return _attributes.Select(Function(attribute) attribute.ObjectId).GetEnumerator()
        End Function
    End Class

End Namespace
