' Stand-in for the CAD host's Teigha.Runtime: the class information of its objects.
Namespace Global.Teigha.Runtime

    Public Class RXObject
        ''' <summary>
        ''' The host's class name: AcDb, then the type's name without a DB prefix and with a 2d or
        ''' 3d suffix moved to the front (DBPoint gives AcDbPoint, Polyline2d AcDb2dPolyline).
        ''' </summary>
        Public Shared Function GetClass(type As Type) As RXClass
            Dim name = type.Name
            If name.StartsWith("DB") Then name = name.Substring(2)
            If name.EndsWith("2d") OrElse name.EndsWith("3d") Then name = name.Substring(name.Length - 2) & name.Substring(0, name.Length - 2)
            Return New RXClass("AcDb" & name)
        End Function

        Public Function GetRXClass() As RXClass
            Return GetClass(Me.GetType())
        End Function
    End Class

    Public Class RXClass
        Friend Sub New(name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String

        Public Shared Operator =(a As RXClass, b As RXClass) As Boolean
            Return a.Name = b.Name
        End Operator

        Public Shared Operator <>(a As RXClass, b As RXClass) As Boolean
            Return Not a = b
        End Operator
    End Class

End Namespace
