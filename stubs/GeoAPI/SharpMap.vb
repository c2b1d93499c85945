' Stand-in for SharpMap.Data, which is not served here: a DataTable whose rows carry a geometry.
Imports GeoAPI.Geometries

Namespace Global.SharpMap.Data

    Public Class FeatureDataTable
        Inherits DataTable

        Public Shadows Function NewRow() As FeatureDataRow
            Return DirectCast(MyBase.NewRow(), FeatureDataRow)
        End Function

        Public Sub AddRow(row As FeatureDataRow)
            Rows.Add(row)
        End Sub

        Protected Overrides Function GetRowType() As Type
            Return GetType(FeatureDataRow)
        End Function

        Protected Overrides Function NewRowFromBuilder(builder As DataRowBuilder) As DataRow
            Return New FeatureDataRow(builder)
        End Function
    End Class

    Public Class FeatureDataRow
        Inherits DataRow

        Friend Sub New(builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public Property Geometry As IGeometry
    End Class

End Namespace
