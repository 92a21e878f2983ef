' Builds the cell texts of each grid row for whichever screen rubrique names, relabelling stored
' French statuses in English when anglais is set, and resolves row actions back to the record
' behind the row. Selection reads the hidden __Identifiant and __Source cells of the selected row
' and finds the matching Ligne in entrees. OuvrirSelection, ModifierSelection, OuvrirFiche and
' DupliquerSelection all go through Selection (OuvrirFiche after selecting the row itself) before
' opening a record with EditerFiche or CorrigerReglement. The grid rows and entrees must therefore
' describe the same records, with the same Id and Source, for any of these actions to succeed.
Imports Microsoft.Data.Sqlite

Partial Public NotInheritable Class PanneauFactures
    Inherits UserControl

#Region "Colonnes affichées"

    ''' <summary>
    ''' Returns one string per displayed column in screen order, so each Case must return as many
    ''' cells as that screen has columns. Titles with no Case of their own fall back to
    ''' rubrique.Colonnes.
    ''' </summary>
    Private Function ColonnesLigne(f As Ligne) As String()
        Dim v = f.Valeurs
        Select Case rubrique.Titre
            Case "Toutes mes factures", "Ajouter une facture", "Factures à payer", "Paiements partiels"
                Dim etatPaiement = Texte(v, "Statut", "État")
                ' A bill with no stored status is treated as unpaid before the amounts are
                ' checked.
                If etatPaiement = "" Then etatPaiement = "À payer"
                ' Compte auto-corrigeable : la grille recalcule le statut du reste
                ' et masque un statut obsolète, y compris sur un ancien paiement manuel.
                If f.Reste = 0 AndAlso etatPaiement <> "Annulé" Then etatPaiement = "Payé"
                ' The amounts outrank the stored status. With Total 100 and Reste 40 the bill
                ' shows as partly paid whatever is stored. A cancelled bill with Reste 0 keeps its
                ' cancelled status.
                If f.Reste > 0 AndAlso f.Reste < f.Total Then etatPaiement = "Partiellement payé"
                ' A stored "Payé" with nothing deducted (Total 100, Reste 100) is flagged for
                ' checking. A bill with Total 0 and Reste 0 is set to "Payé" just above, matches
                ' this test as well, and so is flagged too.
                If f.Reste = f.Total AndAlso etatPaiement = "Payé" Then _
                    etatPaiement = L("À vérifier (ancien paiement manuel)", "Check (legacy manual payment)")
                ' Only the four known French statuses are translated. The flag label already comes
                ' out in the right language from L, and any other stored text passes through
                ' unchanged.
                If anglais Then
                    Select Case etatPaiement
                        Case "À payer" : etatPaiement = "Unpaid"
                        Case "Partiellement payé" : etatPaiement = "Partially paid"
                        Case "Payé" : etatPaiement = "Paid"
                        Case "Annulé" : etatPaiement = "Cancelled"
                    End Select
                End If
                ' Total and Reste are formatted with two decimals and group separators in the
                ' current culture. The other cells are raw stored text.
                Return New String() {
                    Texte(v, "Numéro de facture", "Numéro de référence"),
                    Texte(v, "Bénéficiaire"),
                    Texte(v, "Objet", "Objet du paiement"),
                    Texte(v, "Date d’échéance", "Date limite"),
                    f.Total.ToString("N2"),
                    f.Reste.ToString("N2"),
                    etatPaiement
                }

            Case "Paiements effectués"
                Return New String() {
                    Texte(v, "Date"),
                    Texte(v, "Bénéficiaire"),
                    Texte(v, "Compte"),
                    Texte(v, "Montant"),
                    Texte(v, "Référence"),
                    Texte(v, "Reçu")
                }

            Case "Paiements réguliers"
                Dim frequence = Texte(v, "Fréquence")
                Dim actifValeur = Texte(v, "Actif")
                Return New String() {
                    Texte(v, "Bénéficiaire"),
                    Texte(v, "Description"),
                    Texte(v, "Montant habituel"),
                    If(anglais, FrequenceEn(frequence), frequence),
                    Texte(v, "Première échéance"),
                    If(anglais, If(actifValeur = "Non", "No", "Yes"), If(actifValeur = "Non", "Non", "Oui"))
                }

            Case "Abonnements et contrats"
                Dim etat = Texte(v, "État")
                If anglais Then
                    Select Case etat
                        Case "Actif" : etat = "Active"
                        Case "Résilié" : etat = "Cancelled"
                        Case "Terminé" : etat = "Ended"
                    End Select
                End If
                Return New String() {
                    Texte(v, "Service"),
                    Texte(v, "Fournisseur"),
                    Texte(v, "Prix"),
                    Texte(v, "Prochain renouvellement"),
                    Texte(v, "Préavis (jours)"),
                    etat
                }

            Case "Bénéficiaires"
                ' Masque de l'IBAN : ne montre que les extrémités (affichage prudent).
                Dim iban = Texte(v, "IBAN")
                ' An IBAN of 8 characters or fewer is shown in full. A 21-character IBAN keeps
                ' only its first 4 and last 4 characters around the bullets.
                If iban.Length > 8 Then iban = iban.Substring(0, 4) & "••••" & iban.Substring(iban.Length - 4)
                ' The last column counts the payee's bills, those of the three bill screens that
                ' ToutesFactures yields: a bill matches when a listed field contains the payee
                ' name, ignoring case. The other clauses name sources no bill carries.
                Return New String() {
                    Texte(v, "Nom du bénéficiaire"),
                    Texte(v, "Ville"),
                    iban,
                    Texte(v, "Catégorie"),
                    ToutesFactures().AsEnumerable().Count(Function(x) _
                        (x.Source = "Paiement bancaire" AndAlso Convert.ToString(x.Valeurs.GetValueOrDefault("Émetteur A"), Globalization.CultureInfo.InvariantCulture) = Convert.ToString(v.GetValueOrDefault("IBAN"), Globalization.CultureInfo.InvariantCulture)) OrElse
                        (sourcesFactures.Contains(x.Source) AndAlso
                         {"Bénéficiaire", "Objet", "Compte à débiter", "Catégorie", "Montant (CHF)", "Devise", "Montant en devise"}.Any(Function(n) If(x.Valeurs.GetValueOrDefault(n), "").Contains(Convert.ToString(v.GetValueOrDefault("Nom du bénéficiaire"), Globalization.CultureInfo.InvariantCulture), StringComparison.OrdinalIgnoreCase))) OrElse
                        (String.Equals(x.Valeurs.GetValueOrDefault("N° de compte"), "Créance client", StringComparison.OrdinalIgnoreCase) AndAlso {"Bénéficiaire", "Objet", "Titulaire du compte"}.Any(Function(n) If(x.Valeurs.GetValueOrDefault(n), "").Contains(Convert.ToString(v.GetValueOrDefault("Nom du bénéficiaire"), Globalization.CultureInfo.InvariantCulture), StringComparison.OrdinalIgnoreCase))) OrElse
                        (x.Source = "Paiement contesté" AndAlso {"Bénéficiaire", "Motif de contestation", "Notes"}.Any(Function(n) If(x.Valeurs.GetValueOrDefault(n), "").Contains(Convert.ToString(v.GetValueOrDefault("Nom du bénéficiaire"), Globalization.CultureInfo.InvariantCulture), StringComparison.OrdinalIgnoreCase)))).ToString()
                }

            Case "Remboursements et avoirs"
                Dim type = Texte(v, "Type (remboursement/avoir)")
                Dim statut = Texte(v, "Statut")
                ' A received credit note shows as applied in either language, and the ElseIf then
                ' skips the English relabelling.
                If statut = "Reçu" AndAlso type = "Avoir" Then
                    ' Réconciliation : un avoir reçu a été imputé au paiement associé,
                    ' il s'affiche donc comme appliqué.
                    statut = L("Appliqué", "Applied")
                ElseIf anglais Then
                    If type = "Remboursement" Then type = "Refund"
                    If type = "Avoir" Then type = "Credit note"
                    If statut = "À recevoir" Then statut = "Pending"
                    If statut = "Reçu" Then statut = "Received"
                End If
                ' This handles the branch above that bypassed translation, so an English screen
                ' never shows the French type "Avoir".
                If anglais AndAlso type = "Avoir" Then type = "Credit note"
                Return New String() {
                    Texte(v, "Date reçue", "Date prévue"),
                    Texte(v, "Tiers"),
                    type,
                    Texte(v, "Montant"),
                    statut
                }

            Case "Paiements contestés"
                Dim statut = Texte(v, "État du dossier")
                If anglais Then statut = StatutLitigeEn(statut)
                Return New String() {
                    Texte(v, "Bénéficiaire"),
                    Texte(v, "Montant contesté"),
                    Texte(v, "Date de contestation"),
                    Texte(v, "Réponse attendue"),
                    statut
                }

            Case Else
                ' Each cell is read with the column title used directly as the field name.
                Return rubrique.Colonnes.Select(Function(c) Texte(v, c)).ToArray()
        End Select
    End Function

#End Region

#Region "Actions sur une ligne"

    ''' <summary>
    ''' Records are matched on both Id and Source, so equal Ids from different sources don't
    ''' collide. Both failures throw InvalidOperationException with a localised message for the
    ''' caller to show.
    ''' </summary>
    Private Function Selection() As Ligne
        If grille.SelectedRows.Count = 0 Then _
            Throw New InvalidOperationException(L("Sélectionnez une ligne dans le tableau.", "Select a row first."))
        ' Only the first selected row is used, even if several are selected.
        Dim identifiant = Convert.ToInt64(grille.SelectedRows(0).Cells("__Identifiant").Value, Global.System.Globalization.CultureInfo.InvariantCulture)
        Dim source = Convert.ToString(grille.SelectedRows(0).Cells("__Source").Value)
        Dim ligne = entrees.FirstOrDefault(Function(x) x.Id = identifiant AndAlso x.Source = source)
        If ligne Is Nothing Then _
            Throw New InvalidOperationException(L("La fiche sélectionnée est introuvable.", "The selected record could not be found."))
        Return ligne
    End Function

    Private Sub OuvrirSelection()
        ' On the completed-payments screen, opening a row corrects the payment instead of editing
        ' a record.
        If rubrique.Titre = "Paiements effectués" Then
            CorrigerReglement()
        Else
            ModifierSelection()
        End If
    End Sub

    Private Sub ModifierSelection()
        Dim ligne = Selection()
        ' Both paths end in the same EditerFiche call with two empty strings, so every selected
        ' record opens in the same way.
        If rubrique.Titre = "Factures à payer" OrElse rubrique.Titre = "Paiements partiels" OrElse sourcesFactures.Contains(ligne.Source) Then
            EditerFiche(ligne, "", "")
            Return
        End If
        EditerFiche(ligne, "", "")
    End Sub

    ''' <summary>
    ''' Selects the row of this record, by Source and Id as Selection reads them, and opens it as
    ''' ModifierSelection does. When no row carries it, nothing is selected or opened.
    ''' </summary>
    Public Sub OuvrirFiche(source As String, identifiant As Long)
        For Each row As DataGridViewRow In grille.Rows
            If Convert.ToString(row.Cells("__Source").Value) = source AndAlso
               Convert.ToInt64(row.Cells("__Identifiant").Value, Global.System.Globalization.CultureInfo.InvariantCulture) = identifiant Then
                ' Clearing the selection after moving the current cell leaves exactly this row
                ' selected. This is what lets Selection, called through ModifierSelection, read
                ' this row as SelectedRows(0).
                grille.CurrentCell = row.Cells(0)
                grille.ClearSelection()
                row.Selected = True
                ModifierSelection()
                Return
            End If
        Next
    End Sub

    Private Sub DupliquerSelection()
        Dim ligne = Selection()
        ' Bank transactions are refused before anything is copied, so no editor opens for them.
        If ligne.Source = "Paiement bancaire" Then _
            Throw New InvalidOperationException(L("Un mouvement bancaire ne peut pas être dupliqué.", "Bank transactions cannot be duplicated."))
        ' Duplication = nouvelle fiche reprenant les champs, identifiant effacé
        Dim copie As New Ligne With {
            .Source = ligne.Source,
            .Id = 0,
            .Valeurs = New Dictionary(Of String, String)(ligne.Valeurs, StringComparer.OrdinalIgnoreCase)
        }
        ' The copy drops the invoice number and is reset to unpaid, so it opens as a fresh bill in
        ' the editor.
        copie.Valeurs.Remove("Numéro de facture")
        copie.Valeurs("Statut") = "À payer"
        EditerFiche(copie, "", "")
    End Sub

#End Region

    ''' <summary>
    ''' Sources in sourcesFactures always get this fixed twelve-field bill form. Any other source
    ''' gets the fields of the current screen, rubrique.Champs, whatever the source argument names.
    ''' </summary>
    Private Function ChampsPour(source As String) As String()
        If sourcesFactures.Contains(source) Then
            Return {
                "Numéro de facture", "Bénéficiaire", "Objet", "Montant (CHF)", "Devise",
                "Date de facture", "Date d’échéance", "Compte à débiter", "Catégorie",
                "Référence de paiement", "Document joint", "Notes"}
        End If
        Return rubrique.Champs
    End Function

End Class
