''' <summary>
''' Converts a GeoAPI Coordinate to a Teigha Point3d or Point2d, returned typed as Object; the 2d
''' form drops Z.
''' </summary>
Friend Module Extensions

    Public Function ToPoint3d(ByVal Coordinate As GeoAPI.Geometries.Coordinate) As Object
        Return New Teigha.Geometry.Point3d(Coordinate.X, Coordinate.Y, Coordinate.Z)
    End Function

    Public Function ToPoint2d(ByVal Coordinate As GeoAPI.Geometries.Coordinate) As Object
        Return New Teigha.Geometry.Point2d(Coordinate.X, Coordinate.Y)
    End Function

End Module
