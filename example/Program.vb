' The library's example: a plug-in's part on the stand-in host's drawing. It draws a few
' entities of its own, runs each job once on them and prints what comes back.
Imports GeoAPI.Geometries
Imports IntelliCAD.ApplicationServices.Core
Imports NetTopologySuite.Geometries
Imports Sydevex.Maps.Dwg
Imports Sydevex.Maps.PointNames
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Module Program

    ''' <summary>
    ''' Steps run in order against the one active document: steps 1 to 3 read the entities written
    ''' in the first transaction, and step 6 looks in model space for references to the labeler's
    ''' block.
    ''' </summary>
    Sub Main()
        Dim db = HostApplicationServices.WorkingDatabase
        Dim ids As New List(Of ObjectId)
        Using t = db.TransactionManager.StartTransaction()
            Dim blocks As BlockTable = t.GetObject(db.BlockTableId, OpenMode.ForWrite)
            Dim model As BlockTableRecord = t.GetObject(blocks(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
            ' Comments carry one name and type per line, separated by CRLF; the DEPTH attribute
            ' below is given text that is not a double.
            Dim well As New BlockTableRecord With {.Name = "WELL", .Comments = "Name string" & vbCrLf & "Depth double"}
            ' Added to the table before the reference below takes its ObjectId, since in the host
            ' an object outside any database has a null id.
            blocks.Add(well)

            Dim bulged As New Polyline()
            ' Bulge is the tangent of a quarter of the segment's included angle: 1 is tan(π/4), so
            ' the segment to (10, 0) is a half circle of radius 5.
            bulged.AddVertexAt(0, New Point2d(0, 0), 1, 0, 0)
            bulged.AddVertexAt(1, New Point2d(10, 0), 0, 0, 0)
            Dim pipe As New Polyline3d(Poly3dType.SimplePoly, New Point3dCollection From {New Point3d(0, 0, 1), New Point3d(5, 5, 2)}, False)
            Dim wall As New Mline()
            wall.AppendSegment(New Point3d(0, 0, 0))
            wall.AppendSegment(New Point3d(0, 8, 0))
            Dim label As New DBText With {.Position = New Point3d(3, 4, 0), .TextString = "Main street"}
            Dim wellRef As New BlockReference(New Point3d(100, 200, 0), well.ObjectId)
            ' Three vertices with bulges 1, -1 and 0 in that order, elevation 0, open, zero
            ' widths, fitted as a curve.
            Dim fitted As New Polyline2d(Poly2dType.FitCurvePoly, New Point3dCollection From {New Point3d(0, 0, 0), New Point3d(2, 0, 0), New Point3d(4, 0, 0)}, 0, False, 0, 0, New DoubleCollection(3) From {1, -1, 0})
            ' The order of this array fixes the indices used later: entities(4) is the text and
            ' entities(5) the WELL reference. The arc has centre (0, 0) and radius 2 and runs from
            ' 0 to π/2, a quarter circle.
            For Each entity As Entity In {bulged, pipe, wall, New Arc(New Point3d(0, 0, 0), 2, 0, Math.PI / 2), label, wellRef, fitted}
                ids.Add(model.AppendEntity(entity))
            Next
            ' Tags NAME and DEPTH are the keys that steps 2 and 3 read back; the reference is
            ' already in model space when they are appended.
            For Each attribute In {("NAME", "W1"), ("DEPTH", "deep")}
                wellRef.AttributeCollection.AppendAttribute(New AttributeReference With {.Tag = attribute.Item1, .TextString = attribute.Item2})
            Next
            t.Commit()
        End Using

        Dim toGeometry As New DwgToGeom()
        Dim entities = ids.Select(Function(id) DirectCast(id.GetObject(OpenMode.ForRead), Entity)).ToList()
        Console.WriteLine("1. Entities to geometries:")
        For Each entity In entities.Where(Function(e) Not TypeOf e Is DBText)
            Console.WriteLine($"   {entity.GetRXClass().Name}: {toGeometry.GetGeometry(entity)}")
        Next

        Console.WriteLine("2. Entities to features:")
        Dim textFeature = toGeometry.GetFeature(entities(4))
        Dim wellFeature = toGeometry.GetFeature(entities(5))
        Console.WriteLine($"   AcDbText: {textFeature.Geometry}, Value {textFeature.Attributes("Value")}")
        Console.WriteLine($"   AcDbBlockReference: {wellFeature.Geometry}, NAME {wellFeature.Attributes("NAME")}, DEPTH {wellFeature.Attributes("DEPTH")}")

        Console.WriteLine("3. Block references to tables:")
        ' Handed to BlocksToDataTables for filling; the loop over its rows after the tables needs
        ' it to be set by then.
        Dim errors As SharpMap.Data.FeatureDataTable = Nothing
        ' 4326 is the SRID for each row's geometry, and each row prints it back.
        For Each table In toGeometry.BlocksToDataTables(ids, errors, 4326)
            For Each row As SharpMap.Data.FeatureDataRow In table.Rows
                Console.WriteLine($"   {table.TableName}: NAME {row("NAME")}, DEPTH {row("DEPTH")}, {row.Geometry} SRID {row.Geometry.SRID}")
            Next
        Next
        For Each row As System.Data.DataRow In errors.Rows
            Console.WriteLine($"   {errors.TableName}: {row("AttributeTag")} {row("AttributeDataType")} '{row("AttributeValue")}'")
        Next

        Dim factory As New GeometryFactory()
        ' Four coordinates, the last repeating the first: ring(0, 10) is (0,0), (10,0), (10,10),
        ' (0,0), a closed triangle, and ring(2, 3) is (2,2), (5,2), (5,5), (2,2), which lies
        ' inside it as the hole.
        Dim ring = Function(x As Double, size As Double) factory.CreateLinearRing({New Coordinate(x, x), New Coordinate(x + size, x), New Coordinate(x + size, x + size), New Coordinate(x, x)})
        Dim parcel = factory.CreatePolygon(ring(0, 10), {ring(2, 3)})
        Dim toDrawing As New GeomToDwg(factory)
        Console.WriteLine("4. Geometries to entities:")
        For Each entity In toDrawing.GetEntities(factory.CreateGeometryCollection({factory.CreatePoint(New Coordinate(1, 2)), parcel}))
            Console.WriteLine($"   {entity.GetRXClass().Name}{If(TypeOf entity Is Polyline, $", {DirectCast(entity, Polyline).NumberOfVertices} vertices", "")}")
        Next

        Console.WriteLine("5. Polygon to hatch:")
        Dim hatch = toDrawing.GetHatch(parcel)
        For i = 0 To hatch.NumberOfLoops - 1
            Console.WriteLine($"   loop {hatch.GetLoopAt(i).LoopType}: {hatch.GetLoopAt(i).Vertices.Count} points, pattern {hatch.PatternType} {hatch.PatternName}")
        Next

        Console.WriteLine("6. Point labels:")
        Dim labeler As New Labeler()
        ' The first two share X and Y, so as Coordinates they are equal although their labels
        ' differ; only the third has Collides set.
        labeler.AppendLabelsInModel({
            New CoordinateWithLabel With {.X = 10, .Y = 20, .Label = "P1", .LabelCenter = New Coordinate(11, 20), .Height = 2},
            New CoordinateWithLabel With {.X = 10, .Y = 20, .Label = "P1 again", .LabelCenter = New Coordinate(11, 20), .Height = 2},
            New CoordinateWithLabel With {.X = 30, .Y = 5, .Label = "P2", .LabelCenter = New Coordinate(31, 5), .Height = 2, .Collides = True}})
        Using t = db.TransactionManager.StartTransaction()
            Dim blocks As BlockTable = t.GetObject(db.BlockTableId, OpenMode.ForRead)
            For Each id As ObjectId In DirectCast(t.GetObject(blocks(BlockTableRecord.ModelSpace), OpenMode.ForRead), BlockTableRecord)
                Dim marker = TryCast(t.GetObject(id, OpenMode.ForRead), BlockReference)
                If marker Is Nothing OrElse marker.Name <> labeler.BlockName Then Continue For
                For Each attributeId As ObjectId In marker.AttributeCollection
                    Dim attribute As AttributeReference = t.GetObject(attributeId, OpenMode.ForRead)
                    Console.WriteLine($"   {marker.Name} at ({marker.Position.X}, {marker.Position.Y}): {attribute.Tag} {attribute.TextString}, visible {attribute.Visible}")
                Next
            Next
            t.Commit()
        End Using

        Dim editor = Application.DocumentManager.MdiActiveDocument.Editor
        Console.WriteLine("7. Position mark:")
        ' The view is read after the mark is drawn, so its printout shows whatever DisplayPosition
        ' left as the current view.
        GrDraw.DisplayPosition(1000, 0)
        Dim view = editor.GetCurrentView()
        Console.WriteLine($"   view centred at ({view.CenterPoint.X}, {view.CenterPoint.Y}), {view.Width} by {view.Height}")
        PrintVectors(editor)

        Console.WriteLine("8. Direction arrow:")
        GrDraw.DisplayDirection(0, 0, 5, 0)
        PrintVectors(editor)
    End Sub

    ''' <summary>
    ''' Prints every vector the editor holds, in the order drawn, then clears the list so that the
    ''' next call shows only what was drawn after this one.
    ''' </summary>
    Private Sub PrintVectors(editor As Editor)
        For Each vector In editor.TemporaryVectors
            Console.WriteLine($"   ({vector.FromPoint.X}, {vector.FromPoint.Y}) -> ({vector.ToPoint.X}, {vector.ToPoint.Y}), colour {vector.Color}")
        Next
        editor.TemporaryVectors.Clear()
    End Sub

End Module
