' Converts GeoAPI/NetTopologySuite geometries into Teigha drawing entities. Points become
' DBPoints, and line strings and rings become lightweight, 2d or 3d polylines. Polygons become one
' polyline per ring or a hatch, and segments become Lines. GetPoint3d and GetPoint2d round
' coordinates through the precision model of the held geometry factory, which is the only state
' the methods share. GetEntity and GetEntities sit on top, choosing a converter by class name or
' by each part's runtime type.
Imports GeoAPI.Geometries
Imports System.Runtime.CompilerServices
Imports NetTopologySuite.Geometries
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Public Class GeomToDwg

    Private m_GeometryFactory As GeoAPI.Geometries.IGeometryFactory

    Public ReadOnly Property GeometryFactory As GeoAPI.Geometries.IGeometryFactory
        Get
            ' Lazily creates a default factory when Nothing was supplied, so PrecisionModel never
            ' dereferences Nothing.
            If m_GeometryFactory Is Nothing Then
                m_GeometryFactory = GeoAPI.GeometryServiceProvider.Instance.CreateGeometryFactory()
            End If
            Return m_GeometryFactory
        End Get
    End Property

    Public ReadOnly Property PrecisionModel As GeoAPI.Geometries.IPrecisionModel
        Get
            Return Me.GeometryFactory.PrecisionModel
        End Get
    End Property

    Public Sub New()
        Me.New(GeoAPI.GeometryServiceProvider.Instance.CreateGeometryFactory())
    End Sub

    Public Sub New(ByVal factory As GeoAPI.Geometries.IGeometryFactory)
        Me.m_GeometryFactory = factory
    End Sub


    ''' <summary>
    ''' NaN ordinates become 0 before rounding, so a 2D coordinate with NaN Z lands at Z = 0.
    ''' MakePrecise then snaps each value, e.g. a fixed model with scale 100 turns 1.234 into 1.23,
    ''' while a floating model leaves it unchanged.
    ''' </summary>
    Public Function GetPoint3d(ByVal coordinate As GeoAPI.Geometries.Coordinate) As Teigha.Geometry.Point3d
        Return New Teigha.Geometry.Point3d(Me.PrecisionModel.MakePrecise(Me.GetDefault(coordinate.X)), Me.PrecisionModel.MakePrecise(Me.GetDefault(coordinate.Y)), Me.PrecisionModel.MakePrecise(Me.GetDefault(coordinate.Z)))
    End Function

    Public Function GetPoint3d(ByVal point As GeoAPI.Geometries.IPoint) As Teigha.Geometry.Point3d
        Return Me.GetPoint3d(point.Coordinate)
    End Function

    Private Function GetDefault(ByVal v As Double) As Double
        If Double.IsNaN(v) Then
            Return 0
        Else
            Return v
        End If
    End Function

    Public Function GetPoint2d(ByVal coordinate As GeoAPI.Geometries.Coordinate) As Teigha.Geometry.Point2d
        Return New Teigha.Geometry.Point2d(Me.PrecisionModel.MakePrecise(coordinate.X), Me.PrecisionModel.MakePrecise(coordinate.Y))
    End Function

    Public Function GetPoint2d(ByVal point As GeoAPI.Geometries.IPoint) As Teigha.Geometry.Point2d
        Return Me.GetPoint2d(point.Coordinate)
    End Function


    Public Function GetDbPoint(ByVal point As GeoAPI.Geometries.IPoint) As Teigha.DatabaseServices.DBPoint

        Return New DBPoint(Me.GetPoint3d(point))

    End Function

    ''' <summary>
    ''' Builds a lightweight polyline from raw X and Y, bypassing the precision model; vertex i is
    ''' inserted at index i so order is kept, with zero bulge and widths.
    ''' </summary>
    Public Function GetPolyline(ByVal lineString As GeoAPI.Geometries.ILineString) As Teigha.DatabaseServices.Polyline
        Dim polyline = New Teigha.DatabaseServices.Polyline()
        Dim i As Int32
        For Each c In lineString.Coordinates
            polyline.AddVertexAt(i, New Teigha.Geometry.Point2d(c.X, c.Y), 0, 0, 0)
            i = i + 1
        Next
        ' Elevation comes from the first coordinate's Z, with NaN mapped to 0; an empty line
        ' string has no Coordinates(0), so this line throws.
        polyline.Elevation = CDbl(IIf(Double.IsNaN(lineString.Coordinates(0).Z), 0, lineString.Coordinates(0).Z))
        ' Closed only when first and last points match exactly, with no tolerance.
        polyline.Closed = lineString.StartPoint.EqualsExact(lineString.EndPoint)
        polyline.MinimizeMemory()
        Return polyline
    End Function

    Public Function GetPolyline(ByVal linearRing As GeoAPI.Geometries.ILinearRing) As Teigha.DatabaseServices.Polyline
        Dim polyline = New Teigha.DatabaseServices.Polyline()
        ' Stops at NumPoints - 2 because a ring repeats its first coordinate at the end; Closed =
        ' True supplies that last edge instead, e.g. a square ring of 5 coordinates yields 4
        ' vertices.
        For i As Integer = 0 To linearRing.NumPoints - 2
            Dim c = linearRing.Coordinates(i)
            polyline.AddVertexAt(i, GetPoint2d(c), 0, 0, 0)
        Next
        polyline.Closed = True
        polyline.MinimizeMemory()
        Return polyline
    End Function

    ''' <summary>
    ''' Shell polyline comes first, then one polyline per hole in the polygon's hole order.
    ''' </summary>
    Public Function GetPolyline(ByVal polygon As GeoAPI.Geometries.IPolygon) As Teigha.DatabaseServices.Polyline()
        Dim result As New System.Collections.Generic.List(Of Teigha.DatabaseServices.Polyline)()
        result.Add(Me.GetPolyline(polygon.Shell))
        For Each hole As GeoAPI.Geometries.ILinearRing In polygon.Holes
            result.Add(Me.GetPolyline(hole))
        Next
        Return result.ToArray()
    End Function

    ''' <summary>
    ''' Every coordinate goes through GetPoint3d, so Z is kept, NaN becomes 0 and values are
    ''' rounded; closed when start and end match exactly.
    ''' </summary>
    Public Function GetPolyline3d(ByVal lineString As GeoAPI.Geometries.ILineString) As Teigha.DatabaseServices.Polyline3d   '三维多段线
        Dim points As Teigha.Geometry.Point3dCollection = New Teigha.Geometry.Point3dCollection()
        For Each c In lineString.Coordinates
            points.Add(Me.GetPoint3d(c))
        Next
        Return New Teigha.DatabaseServices.Polyline3d(Teigha.DatabaseServices.Poly3dType.SimplePoly, points, lineString.StartPoint.EqualsExact(lineString.EndPoint))
    End Function

    ''' <summary>
    ''' Unlike the lightweight ring overload, the repeated closing coordinate stays as a vertex and
    ''' the polyline is also marked closed.
    ''' </summary>
    Public Function GetPolyline3d(ByVal linearRing As GeoAPI.Geometries.ILinearRing) As Teigha.DatabaseServices.Polyline3d
        Dim points = New Teigha.Geometry.Point3dCollection()
        For Each c In linearRing.Coordinates
            points.Add(Me.GetPoint3d(c))
        Next

        Return New Teigha.DatabaseServices.Polyline3d(Teigha.DatabaseServices.Poly3dType.SimplePoly, points, True)
    End Function


    ''' <summary>
    ''' Vertices pass through GetPoint3d; the constructor gets elevation 0, zero start and end
    ''' widths, no bulges, and is closed when start and end match exactly.
    ''' </summary>
    Public Function GetPolyline2d(ByVal lineString As GeoAPI.Geometries.ILineString) As Teigha.DatabaseServices.Polyline2d   '二维多段线
        Dim points As Teigha.Geometry.Point3dCollection = New Teigha.Geometry.Point3dCollection()
        For Each c In lineString.Coordinates
            points.Add(Me.GetPoint3d(c))
        Next
        Return New Teigha.DatabaseServices.Polyline2d(Teigha.DatabaseServices.Poly2dType.SimplePoly, points, 0.0, lineString.StartPoint.EqualsExact(lineString.EndPoint), 0.0, 0.0, Nothing)
    End Function

    Public Function GetPolyline2d(ByVal linearRing As GeoAPI.Geometries.ILinearRing) As Teigha.DatabaseServices.Polyline2d
        Dim points = New Teigha.Geometry.Point3dCollection()
        For Each c In linearRing.Coordinates
            points.Add(Me.GetPoint3d(c))
        Next
        Return New Teigha.DatabaseServices.Polyline2d(Teigha.DatabaseServices.Poly2dType.SimplePoly, points, 0.0, True, 0.0, 0.0, Nothing)
    End Function

    ''' <summary>
    ''' The shell becomes the External loop and each hole a Default loop, built by GetLoop from raw
    ''' X and Y, with a DoubleCollection sized from the ring's coordinate count minus one as the
    ''' bulge argument. The pattern is UserDefined, named "_USER" unless the caller passes another.
    ''' </summary>
    Public Function GetHatch(ByVal polygon As GeoAPI.Geometries.IPolygon, Optional ByVal hatchpattern As String = "_USER") As Teigha.DatabaseServices.Hatch
        Dim hatch = New Teigha.DatabaseServices.Hatch()
        hatch.AppendLoop(Teigha.DatabaseServices.HatchLoopTypes.External, Me.GetLoop(polygon.Shell), New DoubleCollection(polygon.Shell.Coordinates.Count() - 1))
        For Each hole As GeoAPI.Geometries.ILinearRing In polygon.Holes
            hatch.AppendLoop(Teigha.DatabaseServices.HatchLoopTypes.[Default], Me.GetLoop(hole), New DoubleCollection(hole.Coordinates.Count() - 1))
        Next
        hatch.SetHatchPattern(HatchPatternType.UserDefined, hatchpattern)
        Return hatch
    End Function

    Public Function GetLine(ByVal lineSegment As NetTopologySuite.Geometries.LineSegment) As Teigha.DatabaseServices.Line
        Dim line = New Teigha.DatabaseServices.Line()
        line.StartPoint = Me.GetPoint3d(lineSegment.P0)
        line.EndPoint = Me.GetPoint3d(lineSegment.P1)
        Return line
    End Function

    ''' <summary>
    ''' Uses every ring coordinate, including the repeated closing one, without precision rounding.
    ''' </summary>
    Private Function GetLoop(ByVal ring As GeoAPI.Geometries.ILinearRing) As Teigha.Geometry.Point2dCollection
        Return New Teigha.Geometry.Point2dCollection(ring.Coordinates.Select(Function(coord) New Teigha.Geometry.Point2d(coord.X, coord.Y)).ToArray())
    End Function

    ''' <summary>
    ''' Chooses by class name alone: line-family names give a lightweight Polyline, point and
    ''' block-reference names a DBPoint. DirectCast throws InvalidCastException if the geometry has
    ''' another type; unknown names throw ArgumentException naming both.
    ''' </summary>
    Public Function GetEntity(ByVal rxClassName As String, ByVal geometry As GeoAPI.Geometries.IGeometry) As Teigha.DatabaseServices.Entity
        Select Case rxClassName
            Case "AcDbLine", "AcDbPolyline", "AcDb2dPolyline", "AcDb3dPolyline", "AcDbMline"
                Return Me.GetPolyline(DirectCast(geometry, GeoAPI.Geometries.ILineString))
            Case "AcDbBlockReference", "AcDbPoint"
                Return Me.GetDbPoint(DirectCast(geometry, GeoAPI.Geometries.IPoint))
            Case Else
                Throw New ArgumentException(String.Format("Geometry conversion from {0} to {1} is not supported.", rxClassName, geometry.GeometryType))
        End Select
    End Function

    ''' <summary>
    ''' A single geometry counts as one part that is itself. Points and line strings, rings
    ''' included, give one entity each, polygons add shell and hole polylines, and other parts such
    ''' as nested collections are skipped without error.
    ''' </summary>
    Public Function GetEntities(ByVal geometry As GeoAPI.Geometries.IGeometry) As List(Of Teigha.DatabaseServices.Entity)
        Dim entities As New List(Of Teigha.DatabaseServices.Entity)
        For i As Integer = 0 To geometry.NumGeometries - 1
            Dim geom = geometry.GetGeometryN(i)
            If TypeOf geom Is GeoAPI.Geometries.IPoint Then
                entities.Add(Me.GetDbPoint(DirectCast(geom, GeoAPI.Geometries.IPoint)))
            ElseIf TypeOf geom Is GeoAPI.Geometries.ILineString Then
                entities.Add(Me.GetPolyline(DirectCast(geom, GeoAPI.Geometries.ILineString)))
            ElseIf TypeOf geom Is GeoAPI.Geometries.IPolygon Then
                entities.AddRange(Me.GetPolyline(DirectCast(geom, GeoAPI.Geometries.IPolygon)))
            End If
        Next
        Return entities
    End Function
End Class
