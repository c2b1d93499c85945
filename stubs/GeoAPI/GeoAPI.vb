' Stand-in for GeoAPI, which is not served here: the interfaces and the Coordinate that
' Sydevex.Maps.Dwg, its example and its tests call. NetTopologySuite.vb implements them.
Namespace Global.GeoAPI

    Public Interface IGeometryServices
        Function CreateGeometryFactory() As Geometries.IGeometryFactory
    End Interface

    Public NotInheritable Class GeometryServiceProvider
        Private Shared _instance As IGeometryServices

        ''' <summary>
        ''' The process-wide services; NetTopologySuite's when none was set.
        ''' </summary>
        Public Shared Property Instance As IGeometryServices
            Get
                ' When none was set, this stub always builds NetTopologySuite's services; GeoAPI's
                ' own provider instead searches the loaded assemblies for an implementation and
                ' throws when it finds none.
                If _instance Is Nothing Then _instance = New NetTopologySuite.NtsGeometryServices
                Return _instance
            End Get
            Set(value As IGeometryServices)
                _instance = value
            End Set
        End Property
    End Class

End Namespace

Namespace Global.GeoAPI.Geometries

    ''' <summary>
    ''' A position. Z is NaN when not given, and two coordinates are equal when X and Y are.
    ''' </summary>
    Public Class Coordinate
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double = Double.NaN

        Public Sub New()
        End Sub

        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub

        Public Sub New(x As Double, y As Double, z As Double)
            Me.New(x, y)
            Me.Z = z
        End Sub

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other = TryCast(obj, Coordinate)
            Return other IsNot Nothing AndAlso X = other.X AndAlso Y = other.Y
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return HashCode.Combine(X, Y)
        End Function

        Public Overrides Function ToString() As String
            Return $"({X}, {Y}, {Z})"
        End Function
    End Class

    Public Interface IPrecisionModel
        Function MakePrecise(value As Double) As Double
    End Interface

    Public Interface IGeometry
        Property SRID As Integer
        ReadOnly Property NumGeometries As Integer
        Function GetGeometryN(n As Integer) As IGeometry
        ReadOnly Property GeometryType As String
        ReadOnly Property Coordinates As Coordinate()
        Function EqualsExact(other As IGeometry) As Boolean
    End Interface

    Public Interface IPoint
        Inherits IGeometry
        ReadOnly Property Coordinate As Coordinate
    End Interface

    Public Interface ILineString
        Inherits IGeometry
        ReadOnly Property NumPoints As Integer
        ReadOnly Property StartPoint As IPoint
        ReadOnly Property EndPoint As IPoint
    End Interface

    Public Interface ILinearRing
        Inherits ILineString
    End Interface

    Public Interface IPolygon
        Inherits IGeometry
        ReadOnly Property Shell As ILinearRing
        ReadOnly Property Holes As ILinearRing()
    End Interface

    Public Interface IGeometryCollection
        Inherits IGeometry
    End Interface

    Public Interface IGeometryFactory
        ReadOnly Property PrecisionModel As IPrecisionModel
        Function CreatePoint(coordinate As Coordinate) As IPoint
        Function CreateLineString(coordinates As Coordinate()) As ILineString
        Function CreateLinearRing(coordinates As Coordinate()) As ILinearRing
        Function CreatePolygon(shell As ILinearRing, holes As ILinearRing()) As IPolygon
        Function CreateGeometryCollection(geometries As IGeometry()) As IGeometryCollection
    End Interface

End Namespace
