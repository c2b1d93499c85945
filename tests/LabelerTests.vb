Imports GeoAPI.Geometries
Imports Sydevex.Maps.Dwg
Imports Sydevex.Maps.PointNames
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Xunit

Public Class LabelerTests

    ''' <summary>
    ''' The second entry repeats the first one's point with no label centre, and the third is
    ''' flagged as colliding; the tests rely on both.
    ''' </summary>
    Private Shared Function Labels(x As Double) As CoordinateWithLabel()
        Return {New CoordinateWithLabel With {.X = x, .Y = 20, .Label = "P1", .LabelCenter = New Coordinate(x + 1, 21), .Height = 2, .Layer = "NAMES", .TextStyle = "LabelStyle"},
                New CoordinateWithLabel With {.X = x, .Y = 20, .Label = "P1 again"},
                New CoordinateWithLabel With {.X = x + 10, .Y = 5, .Label = "P2", .LabelCenter = New Coordinate(x + 11, 6), .Collides = True}}
    End Function

    ''' <summary>
    ''' Returns on the first element, so only a reference's first attribute is ever checked; Nothing
    ''' means it has none.
    ''' </summary>
    Private Shared Function Attribute(reference As BlockReference) As AttributeReference
        For Each id As ObjectId In reference.AttributeCollection
            Return DirectCast(id.GetObject(OpenMode.ForRead), AttributeReference)
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub AppendLabelsInModel_AddsOneScaledMarkerPerPoint()
        Dim labeler As New Labeler() With {.ScaleDenominator = 500}
        Dim block = DirectCast(labeler.Block.GetObject(OpenMode.ForRead), BlockTableRecord)
        Assert.Equal("APAL_POINT", block.Name)
        Dim contents As New List(Of DBObject)
        For Each id As ObjectId In block
            contents.Add(id.GetObject(OpenMode.ForRead))
        Next
        Assert.Equal(0.5, contents.OfType(Of Circle).Single().Radius)
        Dim definition = contents.OfType(Of AttributeDefinition).Single()
        Assert.Equal("POINT_NAME", definition.Tag)
        Assert.True(definition.Visible)
        ' A second Labeler resolves to the same block record, so the definition is reused rather
        ' than added again.
        Assert.Equal(labeler.Block, New Labeler().Block)
        ' Entities added by the call are read as those past this earlier count.
        Dim before = ModelEntities().Count

        labeler.AppendLabelsInModel(Labels(100))

        Dim markers = ModelEntities().Skip(before).Cast(Of BlockReference).ToList()
        ' Three entries give only two markers; the repeated point at (100, 20) gets no reference
        ' of its own.
        Assert.Equal({New Point3d(100, 20, 0), New Point3d(110, 5, 0)}, markers.Select(Function(m) m.Position))
        Assert.All(markers, Sub(m)
                                Assert.Equal(labeler.Block, m.BlockTableRecord)
                                Assert.Equal(0.5, m.ScaleFactors.X)
                            End Sub)
        Assert.Equal("NAMES", markers(0).Layer)
        Dim label = Attribute(markers(0))
        ' Text, height and layer come from the first entry, and the attribute is visible because
        ' that entry does not collide.
        Assert.Equal(("POINT_NAME", "P1", 2.0, "NAMES", True), (label.Tag, label.TextString, label.Height, label.Layer, label.Visible))
        Assert.Equal(New Point3d(101, 21, 0), label.AlignmentPoint)
        Assert.Equal("LabelStyle", DirectCast(label.TextStyleId.GetObject(OpenMode.ForRead), TextStyleTableRecord).Name)
        ' The colliding entry's name is kept but hidden.
        Assert.False(Attribute(markers(1)).Visible)
    End Sub

    <Fact>
    Public Sub TrySetBlock_AdoptsOnlyABlockWithAVisibleDefinitionOfTheTag()
        Dim labeler As New Labeler()
        ' POINT_NAME exists here but is invisible, so the block is refused and the default block
        ' name and tag stay unchanged.
        Dim hidden = AddBlock("HIDDEN_TAG", "", New AttributeDefinition With {.Tag = "POINT_NAME", .Visible = False})
        Assert.False(labeler.TrySetBlock(hidden))
        Assert.Equal(("APAL_POINT", "POINT_NAME"), (labeler.BlockName, labeler.AttributeTag))

        Dim mark = AddBlock("MARK", "", New Circle With {.Radius = 1}, New AttributeDefinition With {.Tag = "ID"})
        ' Passing "ID" explicitly lets a block with a different tag be adopted.
        Assert.True(labeler.TrySetBlock(mark, "ID"))
        Assert.Equal((mark, "MARK", "ID"), (labeler.Block, labeler.BlockName, labeler.AttributeTag))
        Dim before = ModelEntities().Count
        labeler.AppendLabelsInModel(Labels(200).Take(1))
        Dim label = Attribute(DirectCast(ModelEntities().Skip(before).Single(), BlockReference))
        Assert.Equal(("ID", "P1"), (label.Tag, label.TextString))
    End Sub

    <Fact>
    Public Sub WrongValues_Throw()
        Dim labeler As New Labeler()
        ' The setter itself fails on zero, before any drawing uses the value.
        Assert.Throws(Of DivideByZeroException)(Sub() labeler.ScaleDenominator = 0)
        Dim line = Append(New Line())
        Dim before = ModelEntities().Count
        ' The line's id is not a block record id, so the call throws.
        Assert.Throws(Of InvalidCastException)(Sub() labeler.AppendLabelsInBlock(Labels(300), line.ObjectId))
        ' The count is unchanged, so no reference reached model space before the exception.
        Assert.Equal(before, ModelEntities().Count)
    End Sub

End Class
