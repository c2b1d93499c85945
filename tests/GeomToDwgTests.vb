Imports GeoAPI.Geometries
Imports NetTopologySuite.Geometries
Imports Sydevex.Maps.Dwg
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Xunit

Public Class GeomToDwgTests

    Private ReadOnly _factory As New GeometryFactory()

    ''' <summary>
    ''' The ring has three distinct corners, (c,c), (c+size,c) and (c+size,c+size), and repeats the
    ''' first one to close.
    ''' </summary>
    Private Function Square(corner As Double, size As Double) As ILinearRing
        Return _factory.CreateLinearRing({New Coordinate(corner, corner), New Coordinate(corner + size, corner), New Coordinate(corner + size, corner + size), New Coordinate(corner, corner)})
    End Function

    Private Shared Function Vertices(polyline As Polyline) As Point3d()
        Return Enumerable.Range(0, polyline.NumberOfVertices).Select(Function(i) polyline.GetPoint3dAt(i)).ToArray()
    End Function

    ''' <summary>
    ''' The vertices of Polyline2d and Polyline3d are database objects of their own, so the polyline
    ''' is appended first. Each vertex id is then opened through a transaction to read its position.
    ''' </summary>
    Private Shared Function Vertices(polyline As VertexPolyline) As Point3d()
        Using tr = Append(polyline).Database.TransactionManager.StartTransaction()
            Dim points As New List(Of Point3d)
            For Each id As ObjectId In polyline
                points.Add(DirectCast(tr.GetObject(id, OpenMode.ForRead), Vertex).Position)
            Next
            Return points.ToArray()
        End Using
    End Function

    <Fact>
    Public Sub GetEntities_ConvertsEachMember()
        Dim road = _factory.CreateLineString({New Coordinate(0, 0, 5), New Coordinate(10, 0, 5)})
        Dim parcel = _factory.CreatePolygon(Square(0, 10), {Square(2, 3)})
        Dim collection = _factory.CreateGeometryCollection({_factory.CreatePoint(New Coordinate(1, 2)), road, parcel})

        Dim entities = New GeomToDwg(_factory).GetEntities(collection)

        ' The collection is flattened into four entities. The point and the line string give one
        ' each; the polygon gives one closed polyline for its shell and another for its hole.
        Assert.Equal({"AcDbPoint", "AcDbPolyline", "AcDbPolyline", "AcDbPolyline"}, entities.Select(Function(e) e.GetRXClass().Name))
        Assert.Equal(New Point3d(1, 2, 0), DirectCast(entities(0), DBPoint).Position)
        Dim roadLine = DirectCast(entities(1), Polyline)
        ' The road's Z of 5 survives as the polyline's elevation, which GetPoint3dAt puts back on
        ' each vertex.
        Assert.Equal({New Point3d(0, 0, 5), New Point3d(10, 0, 5)}, Vertices(roadLine))
        Assert.False(roadLine.Closed)
        ' The ring's closing coordinate is dropped and Closed is set instead: four coordinates
        ' become three vertices.
        Assert.Equal({New Point3d(0, 0, 0), New Point3d(10, 0, 0), New Point3d(10, 10, 0)}, Vertices(DirectCast(entities(2), Polyline)))
        Assert.Equal({New Point3d(2, 2, 0), New Point3d(5, 2, 0), New Point3d(5, 5, 0)}, Vertices(DirectCast(entities(3), Polyline)))
        Assert.All(entities.Skip(2), Sub(e) Assert.True(DirectCast(e, Polyline).Closed))
    End Sub

    <Fact>
    Public Sub GetEntity_DispatchesOnTheSourceClassName()
        Dim converter As New GeomToDwg(_factory)
        Dim point = _factory.CreatePoint(New Coordinate(1, 2))
        ' The class name picks the entity kind: AcDbLine gives a lightweight Polyline, and a name
        ' without a conversion throws ArgumentException.
        Assert.IsType(Of Polyline)(converter.GetEntity("AcDbLine", _factory.CreateLineString({New Coordinate(0, 0), New Coordinate(1, 1)})))
        Assert.IsType(Of DBPoint)(converter.GetEntity("AcDbPoint", point))
        Assert.Throws(Of ArgumentException)(Function() converter.GetEntity("AcDbCircle", point))
    End Sub

    <Fact>
    Public Sub Polylines2dAnd3dAndLines_KeepEachZ()
        Dim converter As New GeomToDwg(_factory)
        Dim closedRun = _factory.CreateLineString({New Coordinate(0, 0), New Coordinate(4, 0, 3), New Coordinate(0, 0)})
        ' Here the repeated end coordinate stays a vertex while Closed is still set, and the
        ' missing Z of (0,0) becomes 0.
        Dim polyline3d = converter.GetPolyline3d(closedRun)
        Assert.True(polyline3d.Closed)
        Assert.Equal({New Point3d(0, 0, 0), New Point3d(4, 0, 3), New Point3d(0, 0, 0)}, Vertices(polyline3d))

        ' A 2D polyline keeps each vertex's own Z, 1 then 0, rather than one elevation.
        Dim polyline2d = converter.GetPolyline2d(_factory.CreateLineString({New Coordinate(0, 0, 1), New Coordinate(4, 0)}))
        Assert.False(polyline2d.Closed)
        Assert.Equal({New Point3d(0, 0, 1), New Point3d(4, 0, 0)}, Vertices(polyline2d))

        Dim line = converter.GetLine(New LineSegment(New Coordinate(1, 2, 3), New Coordinate(4, 5, 6)))
        Assert.Equal(New Point3d(1, 2, 3), line.StartPoint)
        Assert.Equal(New Point3d(4, 5, 6), line.EndPoint)
    End Sub

    <Fact>
    Public Sub GetHatch_LoopsTheShellAndEachHole()
        Dim hatch = New GeomToDwg(_factory).GetHatch(_factory.CreatePolygon(Square(0, 10), {Square(2, 3)}))

        Assert.Equal(2, hatch.NumberOfLoops)
        ' The shell loop is marked External and the hole Default. Loop vertices keep the closing
        ' point, four for three corners, unlike the lightweight polylines.
        Assert.Equal(HatchLoopTypes.External, hatch.GetLoopAt(0).LoopType)
        Assert.Equal({New Point2d(0, 0), New Point2d(10, 0), New Point2d(10, 10), New Point2d(0, 0)}, hatch.GetLoopAt(0).Vertices)
        Assert.Equal(HatchLoopTypes.Default, hatch.GetLoopAt(1).LoopType)
        Assert.Equal(New Point2d(5, 5), hatch.GetLoopAt(1).Vertices(2))
        Assert.Equal(HatchPatternType.UserDefined, hatch.PatternType)
        Assert.Equal("_USER", hatch.PatternName)
    End Sub

End Class
