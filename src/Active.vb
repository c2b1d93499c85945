Imports IntelliCAD.ApplicationServices.Core
Imports Teigha.DatabaseServices

''' <summary>
''' The active document, as the library reaches it.
''' </summary>
Public NotInheritable Class Active

    Public Shared ReadOnly Property Database As Database
        Get
            Return Application.DocumentManager.MdiActiveDocument.Database
        End Get
    End Property

    ''' <summary>
    ''' The text style of that name in the active database, created (with the font file where one
    ''' is given) when missing.
    ''' </summary>
    Public Shared Function GetOrCreateTextStyle(name As String, fontFile As String) As ObjectId
        Using t = Database.TransactionManager.StartTransaction()
            Dim styles As TextStyleTable = t.GetObject(Database.TextStyleTableId, OpenMode.ForRead)
            If styles.Has(name) Then
                t.Commit()
                Return styles(name)
            End If

            Dim style As New TextStyleTableRecord With {.Name = name}
            If Not String.IsNullOrEmpty(fontFile) Then style.FileName = fontFile
            styles.UpgradeOpen()
            styles.Add(style)
            t.AddNewlyCreatedDBObject(style, True)
            t.Commit()
            Return style.ObjectId
        End Using
    End Function

End Class
