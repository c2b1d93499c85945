Imports GeoAPI.Geometries
Imports NetTopologySuite.Features
Imports NetTopologySuite.Geometries
Imports SharpMap.Data
Imports System.Data
Imports Sydevex.Maps.Dwg
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Xunit

Public Class DwgToGeomTests

    ''' <summary>
    ''' Bulge 1 is the tangent of a quarter of 180 degrees, so the segment from (0,0) to (10,0) is a
    ''' half circle with centre (5,0) and radius 5. A positive bulge runs counter-clockwise, which
    ''' takes it below the chord; -1 takes it above.
    ''' </summary>
    Private Shared Function HalfCircle(bulge As Double) As Polyline
        Dim polyline As New Polyline()
        polyline.AddVertexAt(0, New Point2d(0, 0), bulge, 0, 0)
        polyline.AddVertexAt(1, New Point2d(10, 0), 0, 0, 0)
        Return Append(polyline)
    End Function

    ''' <summary>
    ''' Drops the first and last coordinate, leaving only the points added between the segment's
    ''' ends.
    ''' </summary>
    Private Shared Function Inner(geometry As IGeometry) As Coordinate()
        Return geometry.Coordinates.Skip(1).Take(geometry.Coordinates.Length - 2).ToArray()
    End Function

    <Fact>
    Public Sub GetGeometry_ConvertsTheEntitiesOfTheDrawing()
        Dim converter As New DwgToGeom()

        Dim arc = converter.GetGeometry(HalfCircle(1))
        AssertAt(0, 0, arc.Coordinates.First())
        AssertAt(10, 0, arc.Coordinates.Last())
        ' More than two inner points show the arc was approximated rather than cut to its chord;
        ' each point lies 5 from (5,0) and below the x-axis.
        Assert.True(Inner(arc).Length > 2)
        Assert.All(Inner(arc), Sub(c)
                                   Assert.Equal(5, Math.Sqrt((c.X - 5) ^ 2 + c.Y ^ 2), 9)
                                   Assert.True(c.Y < 0)
                               End Sub)

        ' A reference to a block without attributes converts to a point at the reference's
        ' position.
        Dim reference = AppendReference(AddBlock("PLAIN", ""), 3, 4)
        AssertAt(3, 4, DirectCast(converter.GetGeometry(reference), IPoint).Coordinate)

        Dim line = converter.GetGeometry(Append(New Line(New Point3d(1, 2, 0), New Point3d(3, 4, 0))))
        Assert.Equal({New Coordinate(1, 2), New Coordinate(3, 4)}, line.Coordinates)

        Dim mline As New Mline With {.IsClosed = True}
        mline.AppendSegment(New Point3d(0, 0, 0))
        mline.AppendSegment(New Point3d(0, 8, 0))
        mline.AppendSegment(New Point3d(8, 8, 0))
        ' IsClosed makes the first vertex repeat at the end: three vertices give four coordinates.
        Assert.Equal({New Coordinate(0, 0), New Coordinate(0, 8), New Coordinate(8, 8), New Coordinate(0, 0)}, converter.GetGeometry(Append(mline)).Coordinates)

        Dim pipe = converter.GetGeometry(Append(New Polyline3d(Poly3dType.SimplePoly, New Point3dCollection From {New Point3d(0, 0, 1), New Point3d(5, 5, 2)}, False)))
        Assert.Equal({1.0, 2.0}, pipe.Coordinates.Select(Function(c) c.Z))

        Dim quarter = converter.GetGeometry(Append(New Arc(New Point3d(0, 0, 0), 2, 0, Math.PI / 2)))
        ' The quarter runs counter-clockwise from angle 0 to π/2, so it goes from (2,0) to (0,2),
        ' and every point stays on the radius-2 circle.
        AssertAt(2, 0, quarter.Coordinates.First())
        AssertAt(0, 2, quarter.Coordinates.Last())
        Assert.True(quarter.Coordinates.Length > 2)
        Assert.All(quarter.Coordinates, Sub(c) Assert.Equal(2, Math.Sqrt(c.X ^ 2 + c.Y ^ 2), 9))
    End Sub

    <Fact>
    Public Sub GetGeometry_ApproximatesClockwiseArcsAndArcsAcrossAngleZero()
        Dim converter As New DwgToGeom() With {.ArcMaxVertices = 100}

        ' Bulge -1 gives a clockwise arc, whose stub normal is -Z; the result still runs from
        ' (0,0) to (10,0), but its inner points now lie above the chord.
        Dim clockwise = converter.GetGeometry(HalfCircle(-1))
        AssertAt(0, 0, clockwise.Coordinates.First())
        AssertAt(10, 0, clockwise.Coordinates.Last())
        Assert.All(Inner(clockwise), Sub(c) Assert.True(c.Y > 0))

        ' The start angle 3π/2 is larger than the end angle π/2, so the counter-clockwise sweep
        ' crosses angle 0. It covers π in all, from (0,-1) through (1,0) to (0,1), with every
        ' inner point at positive x.
        Dim rightHalf = converter.GetGeometry(Append(New Arc(New Point3d(0, 0, 0), 1, 3 * Math.PI / 2, Math.PI / 2)))
        AssertAt(0, -1, rightHalf.Coordinates.First())
        AssertAt(0, 1, rightHalf.Coordinates.Last())
        Assert.All(Inner(rightHalf), Sub(c) Assert.True(c.X > 0))
    End Sub

    <Fact>
    Public Sub GetGeometry_ClosesClosedPolylinesAndExplodesFittedOnes()
        Dim converter As New DwgToGeom()
        Dim triangle As New Polyline With {.Closed = True}
        triangle.AddVertexAt(0, New Point2d(0, 0), 0, 0, 0)
        triangle.AddVertexAt(1, New Point2d(4, 0), 0, 0, 0)
        triangle.AddVertexAt(2, New Point2d(4, 3), 0, 0, 0)
        ' A closed lightweight polyline repeats its first vertex at the end: four coordinates for
        ' three corners.
        Assert.Equal({New Coordinate(0, 0), New Coordinate(4, 0), New Coordinate(4, 3), New Coordinate(0, 0)}, converter.GetGeometry(Append(triangle)).Coordinates)

        Dim points As New Point3dCollection From {New Point3d(0, 0, 0), New Point3d(1, 1, 0), New Point3d(2, 0, 0)}
        ' With no bulges, the fitted polyline explodes into two Lines, (0,0)-(1,1) and
        ' (1,1)-(2,0). Each piece gives both of its ends, so (1,1) appears twice.
        Dim fitted = converter.GetGeometry(Append(New Polyline2d(Poly2dType.FitCurvePoly, points, 0, False, 0, 0, Nothing)))
        Assert.Equal({New Coordinate(0, 0), New Coordinate(1, 1), New Coordinate(1, 1), New Coordinate(2, 0)}, fitted.Coordinates)

        Dim wave As New Point3dCollection From {New Point3d(0, 0, 0), New Point3d(2, 0, 0), New Point3d(4, 0, 0)}
        ' Bulges 1 and -1 make both pieces half-circle arcs of radius 1, centred at (1,0) and
        ' (3,0). The stub builds the clockwise second arc to start at (4,0), yet the expected x
        ' values run 2 then 4, and each piece gives only its two ends.
        Dim arcs = converter.GetGeometry(Append(New Polyline2d(Poly2dType.FitCurvePoly, wave, 0, False, 0, 0, New DoubleCollection(3) From {1, -1, 0})))
        Assert.Equal({0.0, 2, 2, 4}, arcs.Coordinates.Select(Function(c) Math.Round(c.X, 9)))
    End Sub

    <Fact>
    Public Sub New_RoundsWithTheFactorysPrecisionModel()
        ' A precision model with scale 100 keeps two decimals: 1.23456 becomes 1.23 and 2.34567
        ' becomes 2.35. The point is converted without being appended to the drawing.
        Dim converter As New DwgToGeom(New GeometryFactory(New PrecisionModel(100)))
        AssertAt(1.23, 2.35, DirectCast(converter.GetGeometry(New DBPoint(New Point3d(1.23456, 2.34567, 0))), IPoint).Coordinate)
    End Sub

    <Fact>
    Public Sub UnsupportedEntities_Throw()
        Dim converter As New DwgToGeom()
        Dim circle = Append(New Circle With {.Radius = 1})
        ' GetGeometry refuses a circle with an ArgumentException naming the host class AcDbCircle,
        ' while GetLineString gives Nothing for it instead of throwing.
        Assert.Contains("AcDbCircle", Assert.Throws(Of ArgumentException)(Function() converter.GetGeometry(circle)).Message)
        Assert.Null(converter.GetLineString(DirectCast(circle, Curve)))
        Dim line = Append(New Line())
        ' GetFeature refuses even a Line, which GetGeometry converts in the first test.
        Assert.Contains("AcDbLine", Assert.Throws(Of ArgumentException)(Function() converter.GetFeature(line)).Message)
    End Sub

    <Fact>
    Public Sub GetFeature_GivesPositionAndAttributes()
        Dim converter As New DwgToGeom()
        ' Attribute tags become feature attribute names and their texts stay strings, so H is
        ' "12.5", not a number.
        Dim reference = AppendReference(AddBlock("SURVEY", ""), 7, 8, ("NAME", "P1"), ("H", "12.5"))
        Dim feature = converter.GetFeature(reference)
        AssertAt(7, 8, DirectCast(feature.Geometry, IPoint).Coordinate)
        Assert.Equal(Of Object)("P1", feature.Attributes("NAME"))
        Assert.Equal(Of Object)("12.5", feature.Attributes("H"))

        Dim text = converter.GetFeature(Append(New DBText With {.Position = New Point3d(1, 1, 0), .TextString = "Main street"}))
        AssertAt(1, 1, DirectCast(text.Geometry, IPoint).Coordinate)
        Assert.Equal(Of Object)("Main street", text.Attributes("Value"))
        ' The stub's Text strips the font code \fArial; and both braces, leaving "Old town" as the
        ' Value.
        Dim mtext = converter.GetFeature(Append(New MText With {.Location = New Point3d(2, 2, 0), .Contents = "{\fArial;Old town}"}))
        AssertAt(2, 2, DirectCast(mtext.Geometry, IPoint).Coordinate)
        Assert.Equal(Of Object)("Old town", mtext.Attributes("Value"))
    End Sub

    <Fact>
    Public Sub BlocksToDataTables_GivesATypedTablePerBlock()
        ' Each description line names an attribute and its type; the last line is no such pair,
        ' and the table still gets exactly four columns.
        Dim well = AddBlock("WELL", String.Join(vbCrLf, "NAME string", "DEPTH double", "DRILLED datetime", "ACTIVE boolean", "one to a line"))
        Dim pump = AddBlock("PUMP", "POWER int32")
        ' The Line among the ids is passed over: only WELL and PUMP get tables, in the order their
        ' first reference appears, and no error row is written.
        Dim ids = {AppendReference(well, 1, 2, ("NAME", "W1"), ("DEPTH", "12.5")).ObjectId,
                   Append(New Line()).ObjectId,
                   AppendReference(pump, 5, 6, ("POWER", "40")).ObjectId,
                   AppendReference(well, 3, 4, ("NAME", "W2"), ("DEPTH", "7")).ObjectId}.ToList()
        Dim errors As FeatureDataTable = Nothing

        Dim tables = New DwgToGeom().BlocksToDataTables(ids, errors, 4326)

        Assert.Equal({"WELL", "PUMP"}, tables.Select(Function(t) t.TableName))
        Assert.Equal({GetType(String), GetType(Double), GetType(Date), GetType(Boolean)}, tables(0).Columns.Cast(Of DataColumn).Select(Function(c) c.DataType))
        Assert.Equal({"W1", "W2"}, tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("NAME")))
        Assert.Equal({12.5, 7.0}, tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("DEPTH")))
        Assert.Equal(40, tables(1).Rows(0)("POWER"))
        Dim row = DirectCast(tables(0).Rows(1), FeatureDataRow)
        AssertAt(3, 4, row.Geometry.Coordinates(0))
        ' The SRID passed to BlocksToDataTables ends up on each row's geometry.
        Assert.Equal(4326, row.Geometry.SRID)
        Assert.Empty(errors.Rows)
    End Sub

    <Fact>
    Public Sub BlocksToDataTables_ConvertsValuesAndListsThoseThatFail()
        ' This description names its fields in mixed case while the tags are upper case; the
        ' values still land in the matching columns.
        Dim well = AddBlock("BORE", String.Join(vbCrLf, "name string", "Depth double", "drilled datetime", "Active boolean"))
        ' B1 has an empty DEPTH, a day-first date and 1 for ACTIVE; B2 has texts that are neither
        ' a number nor a date, and no ACTIVE.
        Dim ids = {AppendReference(well, 1, 2, ("NAME", "B1"), ("DEPTH", ""), ("DRILLED", "25/12/2020"), ("ACTIVE", "1")).ObjectId,
                   AppendReference(well, 3, 4, ("NAME", "B2"), ("DEPTH", "deep"), ("DRILLED", "someday")).ObjectId}.ToList()
        Dim errors As FeatureDataTable = Nothing

        Dim table = New DwgToGeom().BlocksToDataTables(ids, errors).Single()

        ' An empty DEPTH gives DBNull, and so does the unreadable "deep", which is also listed as
        ' an error.
        Assert.Equal(DBNull.Value, table.Rows(0)("DEPTH"))
        Assert.Equal(Of Object)("B1", table.Rows(0)("NAME"))
        Assert.Equal(New Date(2020, 12, 25), table.Rows(0)("DRILLED"))
        Assert.Equal(True, table.Rows(0)("ACTIVE"))
        Assert.Equal(DBNull.Value, table.Rows(1)("DEPTH"))
        Dim failed = errors.Rows.Cast(Of FeatureDataRow).ToArray()
        ' Each error row holds the tag, the type in upper case and the raw text, with the
        ' reference's position as its geometry.
        Assert.Equal({"DEPTH", "DOUBLE", "deep"}, failed(0).ItemArray)
        Assert.Equal({"DRILLED", "DATETIME", "someday"}, failed(1).ItemArray)
        AssertAt(3, 4, failed(0).Geometry.Coordinates(0))
    End Sub

    <Fact>
    Public Sub BlocksToDataTables_RefusesBlocksWithoutAUsableDescription()
        Dim errors As FeatureDataTable = Nothing
        Dim bare = AppendReference(AddBlock("BARE", "no description here"), 0, 0).ObjectId
        ' A description with no usable pair throws with the block's name in the message; an
        ' unknown type throws naming the field, SIZE here.
        Assert.Contains("BARE", Assert.ThrowsAny(Of Exception)(Function() New DwgToGeom().BlocksToDataTables({bare}.ToList(), errors)).Message)
        Dim odd = AppendReference(AddBlock("ODD", "SIZE huge"), 0, 0).ObjectId
        Assert.Contains("SIZE", Assert.ThrowsAny(Of Exception)(Function() New DwgToGeom().BlocksToDataTables({odd}.ToList(), errors)).Message)
    End Sub

End Class
