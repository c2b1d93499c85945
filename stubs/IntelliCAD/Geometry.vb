' Stand-in for the CAD host's Teigha.Geometry: plain values, as its Teigha API gives them.
Namespace Global.Teigha.Geometry

    Public Structure Point2d
        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub

        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
    End Structure

    Public Structure Point3d
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Function DistanceTo(point As Point3d) As Double
            Return Math.Sqrt((X - point.X) ^ 2 + (Y - point.Y) ^ 2 + (Z - point.Z) ^ 2)
        End Function

        ''' <summary>
        ''' This stub only scales each axis and then shifts it, whereas the host's Matrix3d is a
        ''' full 4×4 transform that can also rotate and shear a point.
        ''' </summary>
        Public Function TransformBy(transform As Matrix3d) As Point3d
            Return New Point3d(X * transform.Scale.X + transform.Displacement.X, Y * transform.Scale.Y + transform.Displacement.Y, Z * transform.Scale.Z + transform.Displacement.Z)
        End Function
    End Structure

    Public Structure Vector3d
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Shared ReadOnly Property ZAxis As New Vector3d(0, 0, 1)

        Public Shared Operator =(a As Vector3d, b As Vector3d) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator

        Public Shared Operator <>(a As Vector3d, b As Vector3d) As Boolean
            Return Not a = b
        End Operator
    End Structure

    Public Structure Scale3d
        Public Sub New(factor As Double)
            X = factor
            Y = factor
            Z = factor
        End Sub

        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double
    End Structure

    ''' <summary>
    ''' What a block reference's BlockTransform gives: a scaling, then a displacement.
    ''' </summary>
    Public Structure Matrix3d
        Friend Sub New(scale As Scale3d, displacement As Vector3d)
            Me.Scale = scale
            Me.Displacement = displacement
        End Sub

        Friend ReadOnly Property Scale As Scale3d
        Friend ReadOnly Property Displacement As Vector3d
    End Structure

    Public Class CircularArc3d
        Friend Sub New(center As Point3d, normal As Vector3d, radius As Double, startPoint As Point3d, endPoint As Point3d)
            Me.Center = center
            Me.Normal = normal
            Me.Radius = radius
            Me.StartPoint = startPoint
            Me.EndPoint = endPoint
        End Sub

        Public ReadOnly Property Center As Point3d
        Public ReadOnly Property Normal As Vector3d
        Public ReadOnly Property Radius As Double
        Public ReadOnly Property StartPoint As Point3d
        Public ReadOnly Property EndPoint As Point3d
    End Class

    Public Class Point2dCollection
        Inherits List(Of Point2d)

        Public Sub New(values As Point2d())
            MyBase.New(values)
        End Sub
    End Class

    Public Class Point3dCollection
        Inherits List(Of Point3d)
    End Class

End Namespace
