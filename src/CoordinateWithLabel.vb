Imports GeoAPI.Geometries

Namespace Global.Sydevex.Maps.PointNames

    ''' <summary>
    ''' A point to mark, with its label and how to draw it. Like any Coordinate, it equals another
    ''' when X and Y are equal.
    ''' </summary>
    Public Class CoordinateWithLabel
        Inherits Coordinate

        Public Property Label As String
        Public Property LabelCenter As Coordinate
        Public Property Height As Double
        Public Property Layer As String = "0"
        Public Property TextStyle As String = "Standard"

        ''' <summary>
        ''' Whether the label collides with another; Nothing when not computed.
        ''' </summary>
        Public Property Collides As Boolean?

    End Class

End Namespace
