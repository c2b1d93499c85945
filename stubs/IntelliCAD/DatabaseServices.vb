' Stand-in for the CAD host's Teigha.DatabaseServices: an in-memory drawing, with no file and no
' rendering. An object belongs to its owner (a table, a block, a polyline or a block reference)
' and so to the owner's database; an id holds its object. Transactions apply every change at
' once and nest freely. The entities are in Entities.vb.
Imports Teigha.Geometry
Imports Teigha.Runtime

Namespace Global.Teigha.DatabaseServices

    Public Enum OpenMode
        ForRead
        ForWrite
    End Enum

    Public Structure ObjectId
        Private ReadOnly _object As DBObject

        Friend Sub New(value As DBObject)
            _object = value
        End Sub

        Public ReadOnly Property ObjectClass As RXClass
            Get
                Return RXObject.GetClass(_object.GetType())
            End Get
        End Property

        Public Function GetObject(mode As OpenMode) As DBObject
            ' The mode is ignored, so an object opened for read can still be changed; the host
            ' refuses changes to an object not open for write.
            Return _object
        End Function
    End Structure

    Public Class DBObject
        Inherits RXObject
        Implements IDisposable

        Friend Owner As DBObject
        Friend OwnDatabase As Database

        Public ReadOnly Property Database As Database
            Get
                Return If(Owner Is Nothing, OwnDatabase, Owner.Database)
            End Get
        End Property

        Public ReadOnly Property ObjectId As ObjectId
            Get
                ' Every object has a live id here, even one never added to a database; in the host
                ' such an object's id is null.
                Return New ObjectId(Me)
            End Get
        End Property

        ''' <summary>
        ''' Every object is open for write here.
        ''' </summary>
        Public Sub UpgradeOpen()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Database
        Public Sub New()
            Dim blocks As New BlockTable With {.OwnDatabase = Me}
            blocks.Add(New BlockTableRecord With {.Name = BlockTableRecord.ModelSpace})
            BlockTableId = blocks.ObjectId
            TextStyleTableId = New TextStyleTable With {.OwnDatabase = Me}.ObjectId
        End Sub

        Public ReadOnly Property BlockTableId As ObjectId
        Public ReadOnly Property TextStyleTableId As ObjectId
        Public ReadOnly Property TransactionManager As New TransactionManager
    End Class

    Public NotInheritable Class HostApplicationServices
        ''' <summary>
        ''' The active document's database.
        ''' </summary>
        Public Shared ReadOnly Property WorkingDatabase As Database
            Get
                Return IntelliCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database
            End Get
        End Property
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction()
        End Function
    End Class

    ''' <summary>
    ''' Changes apply at once, so a transaction only hands out objects.
    ''' </summary>
    Public Class Transaction
        Implements IDisposable

        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return id.GetObject(mode)
        End Function

        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
        End Sub

        Public Sub Commit()
        End Sub

        ''' <summary>
        ''' Disposing without Commit keeps every change here, whereas the host aborts such a
        ''' transaction and undoes its changes.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class DBObjectCollection
        Inherits List(Of DBObject)
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class DoubleCollection
        Inherits List(Of Double)

        Public Sub New(capacity As Integer)
            MyBase.New(capacity)
        End Sub
    End Class

    Public Class SymbolTableRecord
        Inherits DBObject

        Public Property Name As String
    End Class

    ''' <summary>
    ''' Records by name, without regard to case.
    ''' </summary>
    Public Class SymbolTable
        Inherits DBObject

        Private ReadOnly _records As New Dictionary(Of String, SymbolTableRecord)(StringComparer.OrdinalIgnoreCase)

        Public Function Has(name As String) As Boolean
            Return _records.ContainsKey(name)
        End Function

        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Return _records(name).ObjectId
            End Get
        End Property

        Public Function Add(record As SymbolTableRecord) As ObjectId
            _records.Add(record.Name, record)
            record.Owner = Me
            Return record.ObjectId
        End Function
    End Class

    Public Class BlockTable
        Inherits SymbolTable
    End Class

    Public Class TextStyleTable
        Inherits SymbolTable
    End Class

    Public Class TextStyleTableRecord
        Inherits SymbolTableRecord

        Public Property FileName As String
    End Class

    Public Class BlockTableRecord
        Inherits SymbolTableRecord

        Public Const ModelSpace As String = "*Model_Space"

        Private ReadOnly _entities As New List(Of Entity)

        Public Property Origin As Point3d
        Public Property Comments As String = ""

        Public ReadOnly Property HasAttributeDefinitions As Boolean
            Get
                Return _entities.OfType(Of AttributeDefinition)().Any()
            End Get
        End Property

        Public Function AppendEntity(entity As Entity) As ObjectId
            _entities.Add(entity)
            entity.Owner = Me
            Return entity.ObjectId
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ObjectId)
            Return _entities.Select(Function(entity) entity.ObjectId).GetEnumerator()
        End Function
    End Class

    Public Class ViewTableRecord
        Inherits DBObject

        Public Property CenterPoint As Point2d
        Public Property Width As Double
        Public Property Height As Double
    End Class

End Namespace
