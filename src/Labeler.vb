' Places point-name labels into the active drawing as block references that carry a text
' attribute. The constructors resolve a block definition by name and create one with a circle and
' one attribute definition when no block of that name exists. TrySetBlock can switch to another
' block definition if it has a visible attribute with the wanted tag. AppendLabelsInModel passes
' model space to AppendLabelsInBlock, which inserts one scaled reference per distinct coordinate
' and builds an attribute reference for each attribute definition of the chosen block.
Imports Sydevex.Maps.PointNames

Imports GeoAPI.Geometries

Imports Teigha.Colors
Imports Teigha.DatabaseServices
Imports Teigha.Runtime


Public Class Labeler

    Private Const ATTRIBUTE_HEIGHT As Double = 1.3
    Private _blockid As ObjectId
    Private _blockname As String = "APAL_POINT"
    Private _scaledenominator As Double = 1000
    Private _attributetag As String = "POINT_NAME"

    Public Sub New()
        _blockid = GetBlockDefinition()
    End Sub

    Public Sub New(blockcircleradius As Double)
        ' The radius must be stored before GetBlockDefinition runs, because it is only read when
        ' the block has to be created; if a block named BlockName already exists, the radius has
        ' no effect.
        _DefaultBlockCircleRadius = blockcircleradius
        _blockid = GetBlockDefinition()
    End Sub

    Public ReadOnly Property AttributeTag As String
        Get
            Return _attributetag
        End Get
    End Property

    Public Property ScaleDenominator As Double
        Get
            Return _scaledenominator
        End Get
        Set(value As Double)
            ' Zero is rejected because AppendLabelsInBlock uses ScaleDenominator / 1000 as the
            ' scale factor, so zero would give references with zero scale.
            If value = 0 Then Throw New DivideByZeroException("ScaleDenominator must be different than zero")
            _scaledenominator = value
        End Set
    End Property

    Public Property BlockName As String
        Get
            Return _blockname
        End Get
        Private Set(value As String)
            _blockname = value
        End Set
    End Property

    Public ReadOnly Property Block As ObjectId
        Get
            Return _blockid
        End Get
    End Property

    Public ReadOnly Property DefaultBlockCircleRadius As Double = 0.5

    ''' <summary>
    ''' Returns True only when objectid opens as a block table record holding a visible attribute
    ''' definition with the matching tag. BlockName is updated on a match. On False, neither the
    ''' block id nor the tag changes.
    ''' </summary>
    Public Function TrySetBlock(objectid As ObjectId, Optional attributetag As String = "") As Boolean
        Dim res As Boolean = False
        Using t = Active.Database.TransactionManager.StartTransaction()
            Dim prxobj As DBObject = objectid.GetObject(OpenMode.ForRead)
            If TypeOf prxobj Is BlockTableRecord Then
                Dim btr As BlockTableRecord = prxobj

                If btr.HasAttributeDefinitions Then
                    For Each item As ObjectId In btr
                        If item.ObjectClass = RXObject.GetClass(GetType(AttributeDefinition)) Then
                            Dim attdef As AttributeDefinition = item.GetObject(OpenMode.ForRead)

                            ' With no tag given, the current AttributeTag must match. With a tag
                            ' given, that tag must match, and it then becomes AttributeTag for
                            ' later label placement.
                            If String.IsNullOrEmpty(attributetag) AndAlso attdef.Tag = Me.AttributeTag AndAlso attdef.Visible Then
                                res = True
                                Me.BlockName = btr.Name
                                Exit For
                            ElseIf Not String.IsNullOrEmpty(attributetag) AndAlso attdef.Tag = attributetag AndAlso attdef.Visible Then
                                res = True
                                Me.BlockName = btr.Name
                                _attributetag = attributetag
                                Exit For
                            End If
                        End If
                    Next
                Else
                    res = False
                End If
            Else
                res = False
            End If
            t.Commit()
        End Using

        If res Then
            ' The stored block id changes only on success, after the transaction has committed.
            _blockid = objectid
        End If

        Return res
    End Function

    Public Sub AppendLabelsInBlock(coords As IEnumerable(Of CoordinateWithLabel), containingblockid As ObjectId)
        ' The id is checked by its class before being opened for write, so a wrong kind of id
        ' fails before any change is made.
        If Not (containingblockid.ObjectClass = RXObject.GetClass(GetType(BlockTableRecord))) Then Throw New InvalidCastException("provided ObjectId should reference BlockTableRecord")
        Using t = Active.Database.TransactionManager.StartTransaction
            Dim container As BlockTableRecord = containingblockid.GetObject(OpenMode.ForWrite)

            ' Distinct drops coordinates that compare equal, so repeated entries produce a single
            ' reference.
            Dim labels = coords.Distinct.ToList

            ' With the default denominator 1000 the scale is 1. A denominator of 500 gives 0.5.
            Dim labelscale As Double = Me.ScaleDenominator / 1000.0

            For Each coord In labels
                Dim blkref As New BlockReference(New Teigha.Geometry.Point3d(coord.X, coord.Y, 0), _blockid) With {
                    .ScaleFactors = New Teigha.Geometry.Scale3d(labelscale)
                }
                ' The reference is added to the container and to the transaction before its
                ' attributes are built. The attributes take their placement from its
                ' BlockTransform.
                container.AppendEntity(blkref)
                t.AddNewlyCreatedDBObject(blkref, True)

                blkref.Layer = coord.Layer

                For Each item As ObjectId In CType(_blockid.GetObject(OpenMode.ForRead), BlockTableRecord)
                    ' Every attribute definition of the block gets a reference. Only the one whose
                    ' tag equals AttributeTag receives the label text and the alignment point at
                    ' LabelCenter.
                    If item.ObjectClass.Name = "AcDbAttributeDefinition" Then
                        Dim attdef As AttributeDefinition = item.GetObject(OpenMode.ForRead)

                        Dim attRef As New AttributeReference()
                        attRef.SetAttributeFromBlock(attdef, blkref.BlockTransform)
                        If attRef.Tag = Me.AttributeTag Then
                            attRef.AlignmentPoint = New Teigha.Geometry.Point3d(coord.LabelCenter.X, coord.LabelCenter.Y, 0)
                            attRef.TextString = coord.Label
                        End If
                        ' Height, layer, text style and visibility are applied to every attribute,
                        ' not only to the labelled one.
                        attRef.Height = coord.Height
                        attRef.Layer = coord.Layer
                        attRef.TextStyleId = Active.GetOrCreateTextStyle(coord.TextStyle, Nothing)
                        ' A label is hidden when Collides is True. A null Collides counts as no
                        ' collision.
                        attRef.Visible = Not coord.Collides.GetValueOrDefault()
                        blkref.AttributeCollection.AppendAttribute(attRef)
                        t.AddNewlyCreatedDBObject(attRef, True)
                    End If
                Next
            Next
            t.Commit()
        End Using
    End Sub

    Public Sub AppendLabelsInModel(coords As IEnumerable(Of CoordinateWithLabel))
        Using t = Active.Database.TransactionManager.StartTransaction
            Dim blkTable As BlockTable = Active.Database.BlockTableId.GetObject(OpenMode.ForRead)
            ' Model space is looked up in the block table and handed on. AppendLabelsInBlock
            ' starts its own transaction inside this one.
            Me.AppendLabelsInBlock(coords, blkTable(BlockTableRecord.ModelSpace))
            t.Commit()
        End Using
    End Sub


    Private Function GetBlockDefinition() As ObjectId
        Dim db As Database = Active.Database

        Using t = Active.Database.TransactionManager.StartTransaction
            Dim blocktable As BlockTable = t.GetObject(db.BlockTableId, OpenMode.ForRead)

            'if already exists return it
            If blocktable.Has(Me.BlockName) Then
                ' The transaction is committed before returning the existing definition, so
                ' nothing is created.
                t.Commit()
                Return blocktable(Me.BlockName)
            End If

            'otherwise create it
            Dim btrPointName As New BlockTableRecord
            btrPointName.Name = Me.BlockName
            btrPointName.Origin = New Teigha.Geometry.Point3d(0, 0, 0)

            ' The block table was opened for read and must be upgraded before a record can be
            ' added.
            blocktable.UpgradeOpen()
            blocktable.Add(btrPointName)

            t.AddNewlyCreatedDBObject(btrPointName, True)

            Dim entities As New DBObjectCollection

            'world circle
            Dim circle As New Circle With {.Center = New Teigha.Geometry.Point3d(0, 0, 0), .Radius = Me.DefaultBlockCircleRadius}
            entities.Add(circle)

            'world attribute
            Dim adef As New AttributeDefinition With {
                .Tag = Me.AttributeTag,
                .Height = ATTRIBUTE_HEIGHT,
                .Position = New Teigha.Geometry.Point3d(ATTRIBUTE_HEIGHT, 0, 0),
                .Justify = AttachmentPoint.MiddleCenter}
            ' The attribute sits at (1.3, 0), to the right of the circle (radius 0.5 by default),
            ' and is justified middle-centre with height 1.3.
            entities.Add(adef)

            ' Each entity is appended to the new definition and registered with the transaction,
            ' so the commit saves the circle and the attribute definition together.
            For Each e As Entity In entities
                btrPointName.AppendEntity(e)
                t.AddNewlyCreatedDBObject(e, True)
            Next

            t.Commit()

            Return btrPointName.ObjectId
        End Using
    End Function

End Class
