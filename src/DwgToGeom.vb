' Converts entities from a Teigha drawing database into NetTopologySuite points, line strings and
' attributed features, and turns block references into typed FeatureDataTables. Every vertex
' passes through GetCoordinate, which rounds each ordinate with the factory's precision model, so
' all output shares one factory and precision. Entities are routed by their runtime class name
' (GetGeometry, GetFeature) or by .NET type (GetLineString for Curve), and arcs, whether
' standalone or polyline bulge segments, are flattened into vertices according to
' ArcApproximationTolerance and ArcMaxVertices. BlocksToDataTables groups block references by
' block name and builds one table per block from a type description kept in the block definition's
' comments. It fills the rows inside one transaction and sends attribute values it cannot convert
' to a separate error table.
Imports GeoAPI
Imports GeoAPI.Geometries
Imports Sydevex.Maps
Imports NetTopologySuite
Imports NetTopologySuite.Features
Imports NetTopologySuite.Geometries
Imports SharpMap.Data
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Runtime

Public Class DwgToGeom

    ''' <summary>
    ''' Holds the factory used for every geometry; it stays Nothing until first read if the instance
    ''' was built with a Nothing factory.
    ''' </summary>
    Private m_GeometryFactory As IGeometryFactory

    ''' <summary>
    ''' Creates the factory on first use from the global GeometryServiceProvider when none was
    ''' supplied, then keeps returning that same instance.
    ''' </summary>
    Public ReadOnly Property GeometryFactory As IGeometryFactory
        Get
            If m_GeometryFactory Is Nothing Then
                m_GeometryFactory = GeometryServiceProvider.Instance.CreateGeometryFactory()
            End If
            Return m_GeometryFactory
        End Get
    End Property

    ''' <summary>
    ''' Read on every GetCoordinate call, so each ordinate of every output vertex is rounded by this
    ''' one model.
    ''' </summary>
    Public ReadOnly Property PrecisionModel As IPrecisionModel
        Get
            Return GeometryFactory.PrecisionModel
        End Get
    End Property

    ''' <summary>
    ''' Replaces the process-wide GeometryServiceProvider.Instance before taking a factory from it.
    ''' Every instance made this way, including those BlocksToDataTables creates per row, resets
    ''' that global.
    ''' </summary>
    Public Sub New()
        GeometryServiceProvider.Instance = New NetTopologySuite.NtsGeometryServices
        m_GeometryFactory = GeometryServiceProvider.Instance.CreateGeometryFactory()
    End Sub

    ''' <summary>
    ''' Leaves the global provider untouched; the given factory, and with it its precision model, is
    ''' used for all output.
    ''' </summary>
    Public Sub New(factory As IGeometryFactory)
        m_GeometryFactory = factory
    End Sub

    ''' <summary>
    ''' Keeps Z, so 3D entities produce 3D coordinates.
    ''' </summary>
    Public Function GetCoordinate(point3d As Point3d) As Coordinate
        Return New Coordinate(PrecisionModel.MakePrecise(point3d.X), PrecisionModel.MakePrecise(point3d.Y), PrecisionModel.MakePrecise(point3d.Z))
    End Function

    ''' <summary>
    ''' Builds a coordinate from X and Y only, so the result carries no Z value.
    ''' </summary>
    Public Function GetCoordinate(point2d As Point2d) As Coordinate
        Return New Coordinate(PrecisionModel.MakePrecise(point2d.X), PrecisionModel.MakePrecise(point2d.Y))
    End Function

    Public Function GetPoint(dbPoint As DBPoint) As IPoint
        Return GeometryFactory.CreatePoint(GetCoordinate(dbPoint.Position))
    End Function

    ''' <summary>
    ''' Uses only the insertion point; the block's scale, rotation and attributes are not reflected
    ''' in the geometry.
    ''' </summary>
    Public Function GetPoint(blockReference As BlockReference) As IPoint
        Return GeometryFactory.CreatePoint(GetCoordinate(blockReference.Position))
    End Function

    ''' <summary>
    ''' Reads attributes through a transaction on HostApplicationServices.WorkingDatabase, not on
    ''' the block reference's own Database. Each attribute's tag becomes an attribute name and its
    ''' text the value.
    ''' </summary>
    Public Function GetBlockReference(blockReference As BlockReference) As Feature
        Dim attr = New AttributesTable

        Dim pt As IPoint = GeometryFactory.CreatePoint(GetCoordinate(blockReference.Position))

        Dim db = HostApplicationServices.WorkingDatabase

        'retrieve attributes for the block reference
        Using tr = db.TransactionManager.StartTransaction()
            ' Every attribute is opened read-only and disposed as soon as its tag and text are
            ' copied.
            For Each attId As ObjectId In blockReference.AttributeCollection
                Using atRef = DirectCast(tr.GetObject(attId, OpenMode.ForRead), AttributeReference)
                    attr.AddAttribute(atRef.Tag, atRef.TextString)
                End Using
            Next
            tr.Commit()
        End Using
        Return New Feature(pt, attr)
    End Function

    Public Function GetFeatureDataTable(blockReference As BlockReference) As Boolean
        Return False
    End Function
    ''' <summary>
    ''' Places the point at the text's Position and stores the string under the attribute name
    ''' "Value".
    ''' </summary>
    Public Function GetText(Text As DBText) As Feature
        Dim attr = New AttributesTable

        Dim pt As IPoint = GeometryFactory.CreatePoint(GetCoordinate(Text.Position))

        attr.AddAttribute("Value", Text.TextString)

        Return New Feature(pt, attr)
    End Function

    ''' <summary>
    ''' Uses Location as the point and the Text property as the stored "Value".
    ''' </summary>
    Public Function GetText(Text As MText) As Feature
        Dim attr = New AttributesTable

        Dim pt As IPoint = GeometryFactory.CreatePoint(GetCoordinate(Text.Location))

        attr.AddAttribute("Value", Text.Text)

        Return New Feature(pt, attr)
    End Function

    ''' <summary>
    ''' Walks the vertices and, where the segment starting at a vertex is an arc, substitutes that
    ''' arc's flattened points for the vertex. The arc helper drops its last point, because the next
    ''' vertex adds that same position.
    ''' </summary>
    Public Function GetLineString(polyline As Polyline) As ILineString
        Dim coords As List(Of Coordinate) = New List(Of Coordinate)()

        For i As Integer = 0 To polyline.NumberOfVertices - 1
            Dim segType As SegmentType = polyline.GetSegmentType(i)

            If segType <> SegmentType.Arc Then
                coords.Add(GetCoordinate(polyline.GetPoint3dAt(i)))
            Else
                coords.AddRange(GetApproximatedCurveCoordinates(polyline.GetArcSegmentAt(i)))
            End If

        Next

        ' Repeats the first coordinate so a closed polyline yields a ring-shaped line string whose
        ' ends coincide.
        If polyline.Closed Then
            coords.Add(coords(0))
        End If

        ' A line string needs at least two points, so a polyline that yields a single coordinate
        ' returns Nothing.
        If coords.Count > 1 Then
            Return GeometryFactory.CreateLineString(coords.ToArray())
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Simple polylines contribute their vertex positions directly. Fitted types are exploded into
    ''' Line pieces, and both ends of each piece are added, so shared interior points appear twice
    ''' in a row; three pieces give six coordinates.
    ''' </summary>
    Public Function GetLineString(polyline3d As Polyline3d) As ILineString
        Dim coords As List(Of Coordinate) = New List(Of Coordinate)()

        If polyline3d.PolyType = Poly3dType.SimplePoly Then
            ' Opens the vertices through a transaction on the polyline's own database; it is
            ' committed and disposed explicitly after the loop.
            Dim tr = polyline3d.Database.TransactionManager.StartTransaction()
            Dim vertex As PolylineVertex3d

            For Each item As ObjectId In polyline3d
                vertex = DirectCast(tr.GetObject(item, OpenMode.ForRead), PolylineVertex3d)
                coords.Add(GetCoordinate(vertex.Position))
            Next
            tr.Commit()
            tr.Dispose()
        Else

            Dim objColl As DBObjectCollection = New DBObjectCollection()
            polyline3d.Explode(objColl)
            ' Each exploded piece is cast to Line and disposed after its ends are read, since the
            ' exploded objects are new and not stored in the database.
            For Each lineSeg As Line In objColl
                coords.Add(GetCoordinate(lineSeg.StartPoint))
                coords.Add(GetCoordinate(lineSeg.EndPoint))
                lineSeg.Dispose()
            Next
            objColl.Dispose()
        End If

        ' Repeats the first coordinate so the closed shape ends where it starts.
        If polyline3d.Closed Then
            coords.Add(coords(0))
        End If

        If coords.Count > 1 Then
            Return GeometryFactory.CreateLineString(coords.ToArray())
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Same approach as the Polyline3d overload, but exploded pieces are treated as curves and
    ''' their direction is checked, because fitted 2D polylines can explode into arcs.
    ''' </summary>
    Public Function GetLineString(polyline2d As Polyline2d) As ILineString
        Dim coords As List(Of Coordinate) = New List(Of Coordinate)()

        If polyline2d.PolyType = Poly2dType.SimplePoly Then
            Dim tr = polyline2d.Database.TransactionManager.StartTransaction()
            Dim vertex As Vertex2d
            For Each item As ObjectId In polyline2d
                vertex = DirectCast(tr.GetObject(item, OpenMode.ForRead), Vertex2d)
                coords.Add(GetCoordinate(vertex.Position))
            Next
            tr.Commit()
            tr.Dispose()
        Else
            Dim objColl As DBObjectCollection = New DBObjectCollection()
            polyline2d.Explode(objColl)
            ' A curve-fitted polyline explodes into arcs, so each piece is taken as a curve. An arc
            ' runs counter-clockwise, so a clockwise piece comes reversed and is turned back.
            Dim pieceStart As Point3d = polyline2d.StartPoint
            For Each piece As Curve In objColl
                ' Flips a piece whose end lies closer to the previous piece's end than its start
                ' does. If the previous end is (0,0) and a piece runs from (5,0) to (0,0), 0 < 5,
                ' so it is reversed to run from (0,0).
                If piece.EndPoint.DistanceTo(pieceStart) < piece.StartPoint.DistanceTo(pieceStart) Then piece.ReverseCurve()
                ' Only the two ends of each piece are taken, so an exploded arc becomes a single
                ' chord here rather than being flattened.
                coords.Add(GetCoordinate(piece.StartPoint))
                coords.Add(GetCoordinate(piece.EndPoint))
                ' Carries the end forward so the next piece is oriented against the chain built so
                ' far.
                pieceStart = piece.EndPoint
                piece.Dispose()
            Next
            objColl.Dispose()
        End If

        ' Repeats the first coordinate so the closed shape ends where it starts.
        If polyline2d.Closed Then
            coords.Add(coords(0))
        End If

        If coords.Count > 1 Then
            Return GeometryFactory.CreateLineString(coords.ToArray())
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' A Line always yields exactly two coordinates, so this overload never returns Nothing.
    ''' </summary>
    Public Function GetLineString(line As Line) As ILineString
        Dim coords As List(Of Coordinate) = New List(Of Coordinate)()
        coords.Add(GetCoordinate(line.StartPoint))
        coords.Add(GetCoordinate(line.EndPoint))

        If coords.Count > 1 Then
            Return GeometryFactory.CreateLineString(coords.ToArray())
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Takes the multiline's vertex positions in order; the offset elements are not represented.
    ''' </summary>
    Public Function GetLineString(multiLine As Mline) As ILineString
        Dim coords As List(Of Coordinate) = New List(Of Coordinate)()
        For i As Integer = 0 To multiLine.NumberOfVertices - 1
            coords.Add(GetCoordinate(multiLine.VertexAt(i)))
        Next

        ' Repeats the first vertex so a closed multiline gives matching ends.
        If multiLine.IsClosed Then
            coords.Add(coords(0))
        End If

        If coords.Count > 1 Then
            Return GeometryFactory.CreateLineString(coords.ToArray())
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Keeps every flattened point, including the arc's end, unlike the CircularArc3d helper, which
    ''' drops the last one.
    ''' </summary>
    Public Function GetLineString(arc As Arc) As ILineString
        Dim coords As List(Of Coordinate) = New List(Of Coordinate)(GetApproximatedCurveCoordinates(arc))

        If coords.Count > 1 Then
            Return GeometryFactory.CreateLineString(coords.ToArray())
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Dispatches on .NET type rather than class name; any curve that matches none of these five
    ''' types returns Nothing instead of throwing.
    ''' </summary>
    Public Function GetLineString(curve As Curve) As ILineString
        If TypeOf curve Is Polyline Then
            Return GetLineString(DirectCast(curve, Polyline))
        ElseIf TypeOf curve Is Arc Then
            Return GetLineString(DirectCast(curve, Arc))
        ElseIf TypeOf curve Is Line Then
            Return GetLineString(DirectCast(curve, Line))
        ElseIf TypeOf curve Is Polyline2d Then
            Return GetLineString(DirectCast(curve, Polyline2d))
        ElseIf TypeOf curve Is Polyline3d Then
            Return GetLineString(DirectCast(curve, Polyline3d))
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Matches the exact runtime class name, so an entity whose class name differs from these is
    ''' rejected with an ArgumentException even if it derives from a listed type. Text is handled
    ''' only by GetFeature.
    ''' </summary>
    Public Function GetGeometry(entity As Entity) As IGeometry
        Select Case entity.GetRXClass.Name
            Case "AcDbPoint"
                ' Returns a point at the DBPoint's position.
                Return GetPoint(DirectCast(entity, DBPoint))
            Case "AcDbBlockReference"
                ' A block reference becomes only its insertion point here; GetFeature adds its
                ' attributes.
                Return GetPoint(DirectCast(entity, BlockReference))
            Case "AcDbLine"
                Return GetLineString(DirectCast(entity, Line))
            Case "AcDbPolyline"
                Return GetLineString(DirectCast(entity, Polyline))
            Case "AcDb2dPolyline"
                Return GetLineString(DirectCast(entity, Polyline2d))
            Case "AcDb3dPolyline"
                Return GetLineString(DirectCast(entity, Polyline3d))
            Case "AcDbArc"
                Return GetLineString(DirectCast(entity, Arc))
            Case "AcDbMline"
                Return GetLineString(DirectCast(entity, Mline))
            Case Else
                Throw New ArgumentException(String.Format("Conversion from {0} entity to IGeometry is not supported.", entity.GetRXClass.Name))
        End Select
    End Function
    ''' <summary>
    ''' Handles entities that carry text: block references with their attribute values, single-line
    ''' text and multiline text; any other class name throws.
    ''' </summary>
    Public Function GetFeature(entity As Entity) As Feature
        Select Case entity.GetRXClass.Name
            Case "AcDbBlockReference"
                Return GetBlockReference(DirectCast(entity, BlockReference))
            Case "AcDbText"
                Return GetText(DirectCast(entity, DBText))
            Case "AcDbMText"
                Return GetText(DirectCast(entity, MText))
            Case Else
                Throw New ArgumentException(String.Format("Conversion from {0} entity to Feature is not supported.", entity.GetRXClass.Name))
        End Select
    End Function


    ''' <summary>
    ''' Returns one table per distinct block name among the given ids and replaces errorTable with a
    ''' new table on each call. The srid is written onto every data-row geometry; non-block ids are
    ''' skipped.
    ''' </summary>
    Public Function BlocksToDataTables(objectIds As List(Of ObjectId), ByRef errorTable As FeatureDataTable, Optional srid As Integer = -1) As List(Of FeatureDataTable)

        Dim db = HostApplicationServices.WorkingDatabase
        Dim tables As New List(Of FeatureDataTable)
        ' Its three string columns hold the tag, declared type and raw text of each value that
        ' could not be stored.
        errorTable = New FeatureDataTable
        errorTable.TableName = "errorTable"
        errorTable.Columns.Add("AttributeTag", Type.GetType("System.String"))
        errorTable.Columns.Add("AttributeDataType", Type.GetType("System.String"))
        errorTable.Columns.Add("AttributeValue", Type.GetType("System.String"))

        Dim attributeValueErrors As New List(Of String)

        Dim mode As OpenMode = OpenMode.ForRead

        ' isolate all block references in a list 
        Using tr = db.TransactionManager.StartTransaction()
            Dim listOfBlockrefs As New List(Of BlockReference)
            For Each objId As ObjectId In objectIds
                ' GetObject on the ObjectId opens the object through the transaction started just
                ' above.
                Dim obj As DBObject = objId.GetObject(mode)
                ' Requires the exact BlockReference type, so objects of any derived type are left
                ' out.
                If GetType(BlockReference) Is obj.GetType Then
                    listOfBlockrefs.Add(obj)
                End If
            Next

            ' group Blockrefs by blockname into list
            ' for each group 
            '    get attribute description from owner BLockTableRecord comment 
            '    create datatable with name and column's (dataType from description)
            '    for each block reference in group populate datarows with values
            '    add table to list of tables

            Dim groups = listOfBlockrefs.GroupBy(Function(ref) ref.Name).Select(Function(gr) New With {
                .BlockName = gr.Key,
                .Comment = DirectCast(tr.GetObject(gr.First.BlockTableRecord, mode), BlockTableRecord).Comments,
                .BlockReferences = gr.ToList}).ToList
            ' Each group's comment is expected as one line per attribute, a tag and a type name
            ' separated by whitespace, for example "DIAMETER double" on one line and "MATERIAL
            ' string" on the next.
            For Each Group In groups
                ' Tags are matched ignoring case, as the table's column lookup does.
                Dim mapTypeDefinitions As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                ' CChar keeps only the first character of NewLine, so on Windows the lines split
                ' at carriage returns. Any leftover line feed is whitespace and disappears in the
                ' token split below.
                Dim description() As String = Group.Comment.Split(New Char() {CChar(System.Environment.NewLine)}, StringSplitOptions.RemoveEmptyEntries)
                For Each line As String In description
                    ' An empty separator array makes Split break on any whitespace, dropping empty
                    ' entries.
                    Dim tokens() As String = line.Split(New Char() {}, StringSplitOptions.RemoveEmptyEntries)
                    ' Lines that do not split into exactly two tokens are ignored, so free text
                    ' can sit in the comment.
                    If tokens.Length = 2 Then
                        Dim Key As String = tokens(0).Trim
                        ' Type names are upper-cased so "double" and "Double" both match the
                        ' TypeMap keys.
                        Dim value As String = tokens(1).Trim.ToUpper

                        ' Dictionary.Add throws on a tag listed twice in the description, in any case.
                        mapTypeDefinitions.Add(Key, value)  ' adding attribute tag and dataTypeName to the dictionary
                    End If
                Next
                ' A block with no usable description aborts the whole call; the Using block then
                ' disposes the transaction without committing it.
                If mapTypeDefinitions.Count = 0 Then
                    Throw New Exception("No datatypes description found for block type " & Group.BlockName)
                End If

                ' Only these seven upper-case names are accepted; each maps to a .NET type name
                ' resolved by Type.GetType.
                Dim TypeMap As New Dictionary(Of String, String) From {{"STRING", "System.String"}, {"DOUBLE", "System.Double"}, {"SINGLE", "System.Single"}, {"INT16", "System.Int16"}, {"INT32", "System.Int32"}, {"DATETIME", "System.DateTime"}, {"BOOLEAN", "System.Boolean"}}

                ' Each table is named after its block, so the tables in the result correspond
                ' one-to-one with block names.
                Dim dt As New FeatureDataTable With {.TableName = Group.BlockName}

                Dim dataTypeName As String = Nothing
                Dim dataType As Type = Nothing
                ' Columns are created only for described tags; any name outside TypeMap throws and
                ' stops the whole call.
                For Each item As KeyValuePair(Of String, String) In mapTypeDefinitions
                    Dim attributeTag = item.Key
                    If TypeMap.TryGetValue(item.Value, dataTypeName) Then
                        dataType = Type.GetType(dataTypeName)
                        dt.Columns.Add(attributeTag, dataType)

                    Else
                        Throw New Exception($"Block type: {Group.BlockName }{vbCrLf}Attribute: {attributeTag}{vbCrLf}Data Type [{item.Value}] is not supported or mispelled in description")
                    End If
                Next

                For Each blockRef As BlockReference In Group.BlockReferences

                    Dim dataRow As FeatureDataRow = dt.NewRow
                    ' The geometry comes from a new default-constructed converter, not from this
                    ' instance, so it uses that instance's freshly created factory.
                    dataRow.Geometry = (New DwgToGeom()).GetGeometry(blockRef)
                    ' Sets the SRID on each data row's geometry; rows in the error table keep
                    ' their geometry's default.
                    dataRow.Geometry.SRID = srid

                    'retrieve attributes for the block reference
                    For Each attId As Object In blockRef.AttributeCollection

                        Dim attRef As AttributeReference = tr.GetObject(attId, mode)
                        Dim attributeTag As String = attRef.Tag
                        Dim attValue As String = attRef.TextString
                        Dim AttDataType As String = Nothing
                        Try

                            ' Attributes with no matching column, meaning tags absent from the
                            ' description, are skipped silently.
                            If dt.Columns(attributeTag) IsNot Nothing Then

                                If mapTypeDefinitions.TryGetValue(attributeTag, AttDataType) Then

                                    Dim value As Object = attValue
                                    ' An empty value is stored as DBNull for every non-string
                                    ' type, so a blank numeric attribute leaves an empty cell
                                    ' instead of failing conversion.
                                    If AttDataType.ToUpper <> "String".ToUpper Then
                                        If String.IsNullOrEmpty(value) Then
                                            value = DBNull.Value
                                        End If
                                    End If

                                    ' The table converts the text to the column's type here; for a
                                    ' Double column "12.5" is stored as a number, while "abc"
                                    ' throws and is handled in the Catch.
                                    dataRow(attributeTag) = value
                                End If

                            End If

                        Catch ex As Exception

                            ' Upper-casing changes nothing for this lookup, because the dictionary
                            ' ignores case.
                            If mapTypeDefinitions.TryGetValue(attributeTag.ToUpper, AttDataType) Then
                                Dim value As Object = Nothing
                                ' Dates are read day first, then month, then a four-digit
                                ' year. If parsing fails, the value goes to the error table.
                                If AttDataType.ToUpper = "DateTime".ToUpper AndAlso Date.TryParseExact(attValue, "d/M/yyyy", System.Globalization.CultureInfo.InvariantCulture,
                                            Globalization.DateTimeStyles.None, value) Then
                                    ' Stores the parsed date when the text matched the day-first
                                    ' format.
                                    dataRow(attributeTag) = value
                                ElseIf AttDataType.ToUpper = "Boolean".ToUpper Then
                                    ' Stores True only for the exact text "1"; any other text,
                                    ' such as "yes" or "true", becomes False.
                                    dataRow(attributeTag) = attValue = "1"
                                Else
                                    ' For every other type, and for dates it cannot read, conversion
                                    ' errors go to the error table with the block's insertion point.
                                    ' The data row still gets added with this cell left empty.
                                    Dim dataTypeErrorRow As FeatureDataRow = errorTable.NewRow
                                    ' Records the tag, the declared type and the original text so
                                    ' the bad value can be traced.
                                    dataTypeErrorRow("AttributeTag") = attributeTag
                                    dataTypeErrorRow("AttributeDataType") = AttDataType
                                    dataTypeErrorRow("AttributeValue") = attValue
                                    ' The error row also gets the block's insertion point, built
                                    ' by a new default-constructed converter.
                                    dataTypeErrorRow.Geometry = (New DwgToGeom()).GetGeometry(blockRef)
                                    errorTable.AddRow(dataTypeErrorRow)
                                End If
                            End If
                        End Try
                    Next

                    ' The row is added even when some of its cells failed, so each block reference
                    ' in the group produces one row.
                    dt.AddRow(dataRow)

                Next
                tables.Add(dt)

            Next

            ' Committed only after every group has been processed; any exception thrown earlier
            ' leaves the transaction uncommitted.
            tr.Commit()
        End Using

        Return tables
    End Function
    ''' <summary>
    ''' Largest allowed gap, in drawing units, between an arc and the chords that replace it;
    ''' smaller values give more vertices.
    ''' </summary>
    Public Property ArcApproximationTolerance() As Double = 0.05

    ''' <summary>
    ''' Upper limit on the number of points produced for one arc, however small the tolerance.
    ''' </summary>
    Public Property ArcMaxVertices() As Integer = 100

    ''' <summary>
    ''' Flattens a polyline bulge segment by building a temporary Arc from its center, radius and
    ''' end angles and reusing the Arc overload.
    ''' </summary>
    Private Function GetApproximatedCurveCoordinates(curve As CircularArc3d) As Coordinate()
        Dim center As Coordinate = GetCoordinate(curve.Center)
        Dim startPoint As Coordinate = GetCoordinate(curve.StartPoint)
        Dim endPoint As Coordinate = GetCoordinate(curve.EndPoint)
        Dim startAngle As Angle = Angle.TranslateToAutocad(New Angle(center, startPoint))
        Dim endAngle As Angle = Angle.TranslateToAutocad(New Angle(center, endPoint))
        Dim resultCoordinates() As Coordinate

        ' With a +Z normal the arc runs counter-clockwise from start to end; otherwise it is built
        ' from end to start, and its points are reversed so they still run from the segment's
        ' start.
        If curve.Normal = Vector3d.ZAxis Then
            Using arc As New Arc(curve.Center, curve.Radius, startAngle.RadValue, endAngle.RadValue)
                resultCoordinates = GetApproximatedCurveCoordinates(arc)
            End Using
        Else
            Using arc As Arc = New Arc(curve.Center, curve.Radius, endAngle.RadValue, startAngle.RadValue)
                resultCoordinates = GetApproximatedCurveCoordinates(arc).Reverse.ToArray
            End Using
        End If

        ' Drops the final point, which equals the next polyline vertex; four flattened points
        ' become three.
        Return resultCoordinates.Take(resultCoordinates.Count - 1).ToArray
    End Function

    Private Function GetApproximatedCurveCoordinates(arc As Arc) As Coordinate()
        Dim radius As Double = arc.Radius
        Dim tolerance As Double = ArcApproximationTolerance

        ' A tolerance at or above the radius would give Acos an argument of zero or less, so it is
        ' halved to the radius: radius 0.04 gives tolerance 0.02 and a step of 2*Acos(0.5) = 2.094
        ' rad.
        If radius - tolerance <= 0.0 Then
            tolerance = radius / 2.0
        End If

        ' Chooses the step angle whose chord deviates from the arc by exactly the tolerance:
        ' radius 1 and tolerance 0.05 give 2*Acos(0.95) = 0.635 rad.
        Dim angle As Double = 2.0 * Math.Acos((radius - tolerance) / radius)
        Dim startAngle As Double = arc.StartAngle
        Dim endAngle As Double

        If angle < 0.0 Then
            angle += 2.0 * Math.PI
        End If

        ' Unwraps the end angle so the sweep is positive: start 5.5 and end 0.5 become end 6.783,
        ' a sweep of 1.283 rad. Equal angles are treated as a full circle of 2π.
        If arc.EndAngle > arc.StartAngle Then
            endAngle = arc.EndAngle
        Else
            endAngle = arc.EndAngle + 2.0 * Math.PI
        End If

        Dim coordList As List(Of Coordinate) = New List(Of Coordinate)()
        Dim numSegs As Integer
        ' numSegs counts points, not segments, and ArcMaxVertices caps that count. With the
        ' 0.635 rad step, a quarter circle (1.571 / 0.635 = 2.47) gets ceil(2.47) + 1 = 4 points.
        If Math.Ceiling((endAngle - arc.StartAngle) / angle) + 1 > ArcMaxVertices Then
            numSegs = ArcMaxVertices
        Else
            numSegs = CInt(Math.Ceiling((endAngle - arc.StartAngle) / angle) + 1)
        End If
        ' Spreads the points evenly over the sweep; the quarter circle with four points gets a
        ' step of 1.571 / 3 = 0.524 rad.
        angle = (endAngle - arc.StartAngle) / (numSegs - 1)

        For i As Integer = 0 To numSegs - 1
            ' Points are computed in the XY plane from the arc's center and carry no Z. Unlike
            ' GetCoordinate, they are not rounded by the precision model.
            coordList.Add(New Coordinate(arc.Center.X + radius * Math.Cos(startAngle + angle * i), arc.Center.Y + radius * Math.Sin(startAngle + angle * i)))
        Next

        Return coordList.ToArray
    End Function
End Class
