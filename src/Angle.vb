Imports GeoAPI.Geometries

Namespace Global.Sydevex.Maps

    ''' <summary>
    ''' A direction in radians, in [0, 2π). New Angle(from, to) is the surveyor's bearing from the
    ''' first coordinate to the second: clockwise from north (+Y).
    ''' </summary>
    Public Class Angle

        Private Sub New(radValue As Double)
            radValue = radValue Mod (2.0 * Math.PI)
            If radValue < 0.0 Then radValue += 2.0 * Math.PI
            Me.RadValue = radValue
        End Sub

        Public Sub New(fromCoordinate As Coordinate, toCoordinate As Coordinate)
            Me.New(Math.Atan2(toCoordinate.X - fromCoordinate.X, toCoordinate.Y - fromCoordinate.Y))
        End Sub

        Public ReadOnly Property RadValue As Double

        ''' <summary>
        ''' The same direction as the CAD host measures angles: counter-clockwise from east (+X).
        ''' </summary>
        Public Shared Function TranslateToAutocad(angle As Angle) As Angle
            Return New Angle(Math.PI / 2.0 - angle.RadValue)
        End Function

    End Class

End Namespace
