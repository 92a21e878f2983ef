Imports Microsoft.Data.Sqlite

Public NotInheritable Class OptionsSaisie
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Construit la liste des catégories de dépenses réellement employées ou paramétrées.
    ''' </summary>
    Public Shared Function CategoriesDepenses(depot As BaseLocale) As List(Of String)
        Dim resultat As New List(Of String)()
        ' Duplicates are removed without regard to case, and the first spelling seen is kept.
        ' The order of the sources therefore sets priority: settings first, then screens, then
        ' bank imports, then defaults.
        Dim vues As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim ajouter As Action(Of String) = Sub(valeur)
            If String.IsNullOrWhiteSpace(valeur) Then Return
            Dim d = valeur.Trim()
            ' On mémorise la catégorie propre, sans doublon.
            If vues.Add(d) Then resultat.Add(d)
        End Sub

        ' Priorité à la fiche Paramètres > Catégories, qui constitue la table de catégories utilisée.
        For Each fiche In depot.Lire("Catégories")
            Dim donnees = fiche.Valeurs
            ' A missing Actif or Type counts as active and not income.
            Dim actif = If(donnees.ContainsKey("Actif"), donnees("Actif"), "")
            Dim sens = If(donnees.ContainsKey("Type"), donnees("Type"), "")
            If actif <> "Non" AndAlso actif <> "0" AndAlso sens <> "Revenu" AndAlso donnees.ContainsKey("Nom de la catégorie") Then
                ajouter(donnees("Nom de la catégorie"))
            End If
        Next

        ' Les écrans non encore migrés, comme l'annuaire des bénéficiaires, restent cependant sources.
        Dim ecransLibresComportantCategories As String() =
            {"Bénéficiaires", "Toutes mes factures", "Ajouter une facture",
             "Factures à payer", "Paiements réguliers", "Abonnements et contrats",
             "Mon budget mensuel", "Budget annuel", "Dépenses annuelles à prévoir"}
        For Each fiche In depot.LireTout()
            If ecransLibresComportantCategories.Contains(fiche.Ecran, StringComparer.OrdinalIgnoreCase) AndAlso fiche.Valeurs.ContainsKey("Catégorie") Then
                ajouter(fiche.Valeurs("Catégorie"))
            End If
        Next

        ' Les imports bancaires ont eux aussi le droit d'alimenter l'historique.
        Try
            ' ReadOnly mode does not create a missing file, and the failure raises
            ' SqliteException. With Pooling off, the file is released when the Using block
            ' ends.
            Using connexion As New SqliteConnection("Data Source=" & depot.Chemin & ";Mode=ReadOnly;Pooling=False")
                connexion.Open()
                Using commande As SqliteCommand = connexion.CreateCommand()
                    ' Only negative amounts, that is outflows, are read. NULL categories fail
                    ' the TRIM comparison, so GetString never sees NULL.
                    commande.CommandText = "SELECT DISTINCT categorie FROM banque_mouvements WHERE montant < 0 AND TRIM(categorie) <> '' ORDER BY categorie"
                    Using lecteur As SqliteDataReader = commande.ExecuteReader()
                        While lecteur.Read()
                            ajouter(lecteur.GetString(0))
                        End While
                    End Using
                End Using
            End Using
        Catch ex As SqliteException
            ' La liste reste utilisable par les écrans non bancaires si la base interne n'existe pas encore.
        End Try

        ' Noms couramment utiles, même avant leur première occurrence dans une fiche.
        For Each libelle In {"Alimentation", "Assurances", "Courses", "Électricité", "Eau et chauffage",
                             "Impôts", "Logement", "Loyer", "Loisirs", "Santé", "Téléphone et Internet",
                             "Transports", "Autres"}
            ' These defaults are added last, so a name already seen with different case keeps
            ' its earlier spelling.
            ajouter(libelle)
        Next

        Return resultat
    End Function
End Class
