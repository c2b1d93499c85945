Imports GeoAPI.Geometries
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Xunit

' The stand-in host has one drawing for the whole process, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What a plug-in does before it calls the library: drawing into the active database.
''' </summary>
Module Drawing

    ''' <summary>
    ''' Appends to model space in a transaction of its own and commits at once, then gives back the
    ''' same instance, so a test can pass it straight to a converter or read its ObjectId and
    ''' Database.
    ''' </summary>
    Function Append(Of T As Entity)(entity As T) As T
        Dim db = HostApplicationServices.WorkingDatabase
        Using tr = db.TransactionManager.StartTransaction()
            Dim blocks As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
            Dim model As BlockTableRecord = tr.GetObject(blocks(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
            model.AppendEntity(entity)
            ' The new entity is handed to the transaction before Commit, in the order the host's
            ' API expects for freshly created objects.
            tr.AddNewlyCreatedDBObject(entity, True)
            tr.Commit()
        End Using
        Return entity
    End Function

    Function ModelEntities() As List(Of Entity)
        Dim db = HostApplicationServices.WorkingDatabase
        Using tr = db.TransactionManager.StartTransaction()
            Dim blocks As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
            Dim entities As New List(Of Entity)
            ' Enumerating the model space record yields entity ids; each one is opened read-only
            ' through the same transaction and collected.
            For Each id As ObjectId In DirectCast(tr.GetObject(blocks(BlockTableRecord.ModelSpace), OpenMode.ForRead), BlockTableRecord)
                entities.Add(tr.GetObject(id, OpenMode.ForRead))
            Next
            tr.Commit()
            Return entities
        End Using
    End Function

    Function AddBlock(name As String, comments As String, ParamArray entities() As Entity) As ObjectId
        Dim db = HostApplicationServices.WorkingDatabase
        Using tr = db.TransactionManager.StartTransaction()
            Dim blocks As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForWrite)
            ' Comments carries the block's description; the BlocksToDataTables tests put one
            ' name-and-type pair per line there.
            Dim block As New BlockTableRecord With {.Name = name, .Comments = comments}
            blocks.Add(block)
            tr.AddNewlyCreatedDBObject(block, True)
            For Each entity In entities
                block.AppendEntity(entity)
                tr.AddNewlyCreatedDBObject(entity, True)
            Next
            tr.Commit()
            Return block.ObjectId
        End Using
    End Function

    Function AppendReference(blockId As ObjectId, x As Double, y As Double, ParamArray attributes() As (Tag As String, Text As String)) As BlockReference
        ' The reference goes into the database first and then gets its attributes; each carries
        ' only a tag and a text, because SetAttributeFromBlock is never called, so its position
        ' stays at the default.
        Dim reference = Append(New BlockReference(New Point3d(x, y, 0), blockId))
        For Each attribute In attributes
            reference.AttributeCollection.AppendAttribute(New AttributeReference With {.Tag = attribute.Tag, .TextString = attribute.Text})
        Next
        Return reference
    End Function

    ''' <summary>
    ''' Both values are rounded to 9 decimal places before comparing, so a coordinate off by
    ''' trigonometric rounding, such as 1e-16 for 0, still matches.
    ''' </summary>
    Sub AssertAt(x As Double, y As Double, actual As Coordinate)
        Assert.Equal(x, actual.X, 9)
        Assert.Equal(y, actual.Y, 9)
    End Sub

End Module
