' Stand-in for NetTopologySuite 1.x, which is not served here (2.x implements no GeoAPI
' interface): the geometries, their factory, the precision model, the line segment and the
' features that Sydevex.Maps.Dwg, its example and its tests call.
Imports GeoAPI
Imports GeoAPI.Geometries

Namespace Global.NetTopologySuite

    Public Class NtsGeometryServices
        Implements IGeometryServices

        Public Function CreateGeometryFactory() As IGeometryFactory Implements IGeometryServices.CreateGeometryFactory
            Return New Geometries.GeometryFactory()
        End Function
    End Class

End Namespace

Namespace Global.NetTopologySuite.Geometries

    ''' <summary>
    ''' Floating when made without a scale; fixed otherwise, rounding values to 1/scale.
    ''' </summary>
    Public Class PrecisionModel
        Implements IPrecisionModel

        Private ReadOnly _scale As Double

        Public Sub New()
        End Sub

        Public Sub New(scale As Double)
            _scale = scale
        End Sub

        Public Function MakePrecise(value As Double) As Double Implements IPrecisionModel.MakePrecise
            If _scale = 0 Then Return value
            Return Math.Round(value * _scale) / _scale
        End Function
    End Class

    Public MustInherit Class Geometry
        Implements IGeometry

        ''' <summary>
        ''' A plain property that starts at 0 in this stub; in NetTopologySuite a geometry takes its
        ''' SRID from the factory that built it, and this factory has none.
        ''' </summary>
        Public Property SRID As Integer Implements IGeometry.SRID

        Public MustOverride ReadOnly Property Coordinates As Coordinate() Implements IGeometry.Coordinates

        Public ReadOnly Property GeometryType As String Implements IGeometry.GeometryType
            Get
                Return Me.GetType().Name
            End Get
        End Property

        Public Overridable ReadOnly Property NumGeometries As Integer Implements IGeometry.NumGeometries
            Get
                Return 1
            End Get
        End Property

        Public Overridable Function GetGeometryN(n As Integer) As IGeometry Implements IGeometry.GetGeometryN
            Return Me
        End Function

        ''' <summary>
        ''' The same kind of geometry with equal coordinates in the same order.
        ''' </summary>
        Public Function EqualsExact(other As IGeometry) As Boolean Implements IGeometry.EqualsExact
            ' Compares the flattened coordinate lists by X and Y, so a polygon or collection whose
            ' parts split the same coordinates differently compares equal here; NetTopologySuite
            ' compares ring by ring and member by member.
            Return other IsNot Nothing AndAlso other.GetType() Is Me.GetType() AndAlso Coordinates.SequenceEqual(other.Coordinates)
        End Function

        Public Overrides Function ToString() As String
            ' One flat coordinate list: for a point or line this matches NetTopologySuite's WKT,
            ' but a polygon or collection loses the inner parentheses that WKT puts around each
            ' ring or member.
            Return $"{GeometryType.ToUpper()} ({String.Join(", ", Coordinates.Select(Function(c) $"{c.X} {c.Y}"))})"
        End Function
    End Class

    Public Class Point
        Inherits Geometry
        Implements IPoint

        Public Sub New(coordinate As Coordinate)
            Me.Coordinate = coordinate
        End Sub

        Public ReadOnly Property Coordinate As Coordinate Implements IPoint.Coordinate

        Public Overrides ReadOnly Property Coordinates As Coordinate()
            Get
                Return {Coordinate}
            End Get
        End Property
    End Class

    Public Class LineString
        Inherits Geometry
        Implements ILineString

        Private ReadOnly _coordinates As Coordinate()

        Public Sub New(coordinates As Coordinate())
            _coordinates = coordinates
        End Sub

        Public Overrides ReadOnly Property Coordinates As Coordinate()
            Get
                Return _coordinates
            End Get
        End Property

        Public ReadOnly Property NumPoints As Integer Implements ILineString.NumPoints
            Get
                Return _coordinates.Length
            End Get
        End Property

        Public ReadOnly Property StartPoint As IPoint Implements ILineString.StartPoint
            Get
                ' An empty line string throws here, where NetTopologySuite returns null.
                Return New Point(_coordinates.First())
            End Get
        End Property

        Public ReadOnly Property EndPoint As IPoint Implements ILineString.EndPoint
            Get
                Return New Point(_coordinates.Last())
            End Get
        End Property
    End Class

    Public Class LinearRing
        Inherits LineString
        Implements ILinearRing

        ''' <summary>
        ''' Takes any coordinates; NetTopologySuite's LinearRing throws ArgumentException for an
        ''' open ring or one with too few points.
        ''' </summary>
        Public Sub New(coordinates As Coordinate())
            MyBase.New(coordinates)
        End Sub
    End Class

    Public Class Polygon
        Inherits Geometry
        Implements IPolygon

        Public Sub New(shell As ILinearRing, holes As ILinearRing())
            Me.Shell = shell
            Me.Holes = If(holes, New ILinearRing() {})
        End Sub

        Public ReadOnly Property Shell As ILinearRing Implements IPolygon.Shell

        Public ReadOnly Property Holes As ILinearRing() Implements IPolygon.Holes

        Public Overrides ReadOnly Property Coordinates As Coordinate()
            Get
                Return Shell.Coordinates.Concat(Holes.SelectMany(Function(hole) hole.Coordinates)).ToArray()
            End Get
        End Property
    End Class

    Public Class GeometryCollection
        Inherits Geometry
        Implements IGeometryCollection

        Private ReadOnly _geometries As IGeometry()

        Public Sub New(geometries As IGeometry())
            _geometries = geometries
        End Sub

        Public Overrides ReadOnly Property NumGeometries As Integer
            Get
                Return _geometries.Length
            End Get
        End Property

        Public Overrides Function GetGeometryN(n As Integer) As IGeometry
            Return _geometries(n)
        End Function

        Public Overrides ReadOnly Property Coordinates As Coordinate()
            Get
                Return _geometries.SelectMany(Function(geometry) geometry.Coordinates).ToArray()
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Builds geometries from coordinates as given; its precision model is for callers to apply.
    ''' </summary>
    Public Class GeometryFactory
        Implements IGeometryFactory

        Public Sub New()
            Me.New(New PrecisionModel())
        End Sub

        Public Sub New(precisionModel As IPrecisionModel)
            Me.PrecisionModel = precisionModel
        End Sub

        Public ReadOnly Property PrecisionModel As IPrecisionModel Implements IGeometryFactory.PrecisionModel

        Public Function CreatePoint(coordinate As Coordinate) As IPoint Implements IGeometryFactory.CreatePoint
            Return New Point(coordinate)
        End Function

        Public Function CreateLineString(coordinates As Coordinate()) As ILineString Implements IGeometryFactory.CreateLineString
            Return New LineString(coordinates)
        End Function

        Public Function CreateLinearRing(coordinates As Coordinate()) As ILinearRing Implements IGeometryFactory.CreateLinearRing
            Return New LinearRing(coordinates)
        End Function

        Public Function CreatePolygon(shell As ILinearRing, holes As ILinearRing()) As IPolygon Implements IGeometryFactory.CreatePolygon
            Return New Polygon(shell, holes)
        End Function

        Public Function CreateGeometryCollection(geometries As IGeometry()) As IGeometryCollection Implements IGeometryFactory.CreateGeometryCollection
            Return New GeometryCollection(geometries)
        End Function
    End Class

    Public Class LineSegment
        Public Sub New(p0 As Coordinate, p1 As Coordinate)
            Me.P0 = p0
            Me.P1 = p1
        End Sub

        Public Property P0 As Coordinate
        Public Property P1 As Coordinate
    End Class

End Namespace

Namespace Global.NetTopologySuite.Features

    Public Class AttributesTable
        Private ReadOnly _values As New Dictionary(Of String, Object)

        ''' <summary>
        ''' Throws when the table holds that name already.
        ''' </summary>
        Public Sub AddAttribute(attributeName As String, value As Object)
            _values.Add(attributeName, value)
        End Sub

        Default Public ReadOnly Property Item(attributeName As String) As Object
            Get
                Return _values(attributeName)
            End Get
        End Property
    End Class

    Public Class Feature
        Public Sub New(geometry As IGeometry, attributes As AttributesTable)
            Me.Geometry = geometry
            Me.Attributes = attributes
        End Sub

        Public Property Geometry As IGeometry
        Public Property Attributes As AttributesTable
    End Class

End Namespace
