' Nests a private record for one import row: field values, status and detail texts, and ready and
' duplicate flags, all set once by the constructor.
Partial Public NotInheritable Class PanneauDocuments
    Inherits UserControl

    Private NotInheritable Class LigneImportControle
        Public ReadOnly Valeurs As Dictionary(Of String, String), Etat, Detail As String, Prete, Doublon As Boolean
        Public Sub New(champs As Dictionary(Of String, String), etatTexte As String, detailTexte As String, estPrete As Boolean, estDoublon As Boolean)
            ' Keeps the caller's dictionary itself rather than a copy, so later edits to it still
            ' show through Valeurs.
            Valeurs = champs : Etat = etatTexte : Detail = detailTexte : Prete = estPrete : Doublon = estDoublon
        End Sub
    End Class

End Class
