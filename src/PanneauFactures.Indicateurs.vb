' Recomputes the four counters of the professional indicator panel from the rows currently shown
' in the invoice panel. The first counter is always the number of visible rows. The meaning of the
' other three depends on the active section's title, and each is a count of rows matching a
' predicate on the row's amounts, text fields or dates. The results are formatted and pushed to
' the panel in one call, then the highlighted slot is set for a few sections.
Imports ZXing
Imports ZXing.Common
Imports System.IO.Compression

Partial Public NotInheritable Class PanneauFactures
    Inherits UserControl

    Private Sub ActualiserIndicateursPro(visibles As List(Of Ligne))
        ' Without a panel there is nothing to update, so no counting is done.
        If indicateursPro Is Nothing Then Return

        ' The first counter is the visible row count whatever the section, so an empty list gives
        ' zero everywhere.
        Dim cloture = visibles.Count
        Dim attente = 0
        Dim attention = 0
        Dim probleme = 0

        ' Titles are compared exactly. A section whose title is not listed leaves the last three
        ' counters at zero.
        Select Case rubrique.Titre
            Case "Toutes mes factures"
                ' Cancelled rows are left out of the first two counts. For example, Total 50 and
                ' Reste 0 with a paid status count under attention, while Reste 20 with status
                ' Annulé counts only under probleme.
                attente = visibles.AsEnumerable().Count(Function(f) f.Reste > 0 AndAlso Not Texte(f.Valeurs, "Statut").Equals("Annulé", StringComparison.OrdinalIgnoreCase))
                attention = visibles.AsEnumerable().Count(Function(f) f.Total > 0 AndAlso f.Reste <= 0 AndAlso Not Texte(f.Valeurs, "Statut").Equals("Annulé", StringComparison.OrdinalIgnoreCase))
                probleme = visibles.AsEnumerable().Count(Function(f) Texte(f.Valeurs, "Statut").Equals("Annulé", StringComparison.OrdinalIgnoreCase))
            Case "Factures à payer", "Paiements partiels"
                attente = visibles.AsEnumerable().Count(Function(f) DateEnRetard(DateValeur(Texte(f.Valeurs, "Date d’échéance", "Date limite", "Échéance"))))
                attention = visibles.AsEnumerable().Count(Function(f) DateProche(DateValeur(Texte(f.Valeurs, "Date d’échéance", "Date limite", "Échéance"))))
                ' For Factures à payer, only partly paid rows count, so Total 100 with Reste 40
                ' counts but Reste 100 does not. For Paiements partiels, rows whose due date value
                ' equals Nothing are counted instead.
                probleme = If(rubrique.Titre = "Factures à payer",
                    visibles.AsEnumerable().Count(Function(f) f.Reste > 0 AndAlso f.Reste < f.Total),
                    visibles.AsEnumerable().Count(Function(f) DateValeur(Texte(f.Valeurs, "Date d’échéance", "Date limite", "Échéance")) = Nothing))
            Case "Paiements effectués"
                ' This is an exact, case-sensitive match against the localized word, unlike the
                ' OrdinalIgnoreCase tests elsewhere.
                attente = visibles.AsEnumerable().Count(Function(f) Texte(f.Valeurs, "Reçu") = L("Oui", "Yes"))
                attention = visibles.AsEnumerable().Count(Function(f) Texte(f.Valeurs, "Reçu") = L("Non", "No"))
                probleme = visibles.AsEnumerable().Count(Function(f) DateCeMois(DateValeur(Texte(f.Valeurs, "Date"))))
            Case "Paiements réguliers"
                attente = visibles.AsEnumerable().Count(Function(f) Texte(f.Valeurs, "Actif").Equals("Oui", StringComparison.OrdinalIgnoreCase))
                attention = visibles.AsEnumerable().Count(Function(f) Texte(f.Valeurs, "Actif").Equals("Non", StringComparison.OrdinalIgnoreCase))
                probleme = visibles.AsEnumerable().Count(Function(f) Texte(f.Valeurs, "Catégorie").Length > 0)
            Case "Abonnements et contrats"
                attente = visibles.AsEnumerable().Count(Function(f) Texte(f.Valeurs, "État").Equals("Résilié", StringComparison.OrdinalIgnoreCase))
                attention = visibles.AsEnumerable().Count(Function(f) Not Texte(f.Valeurs, "État").Equals("Résilié", StringComparison.OrdinalIgnoreCase) AndAlso DateProche(DateValeur(Texte(f.Valeurs, "Prochain renouvellement"))))
                probleme = visibles.AsEnumerable().Count(Function(f) Texte(f.Valeurs, "Document").Length > 0)
            Case "Remboursements et avoirs"
                attente = visibles.AsEnumerable().Count(Function(f) Texte(f.Valeurs, "Statut").Equals("Reçu", StringComparison.OrdinalIgnoreCase))
                attention = visibles.AsEnumerable().Count(Function(f) Not Texte(f.Valeurs, "Statut").Equals("Reçu", StringComparison.OrdinalIgnoreCase))
                probleme = visibles.AsEnumerable().Count(Function(f) Not Texte(f.Valeurs, "Statut").Equals("Reçu", StringComparison.OrdinalIgnoreCase) AndAlso DateProche(DateValeur(Texte(f.Valeurs, "Date prévue"))))
            Case "Paiements contestés"
                attente = visibles.AsEnumerable().Count(Function(f) Not Texte(f.Valeurs, "État du dossier").Equals("Clôturé", StringComparison.OrdinalIgnoreCase))
                attention = visibles.AsEnumerable().Count(Function(f) Texte(f.Valeurs, "État du dossier").Equals("Clôturé", StringComparison.OrdinalIgnoreCase))
                probleme = visibles.AsEnumerable().Count(Function(f) Not Texte(f.Valeurs, "État du dossier").Equals("Clôturé", StringComparison.OrdinalIgnoreCase) AndAlso DateEnRetard(DateValeur(Texte(f.Valeurs, "Réponse attendue"))))
        End Select

        ' N0 formats with the current culture's group separator, so 1234 becomes "1,234" in en-US
        ' or "1 234" in fr-FR.
        indicateursPro.MettreAJour(cloture.ToString("N0"), attente.ToString("N0"), attention.ToString("N0"), probleme.ToString("N0"))
        ' Slot 1 is highlighted when overdue rows exist, and slot 3 when contested cases are
        ' overdue. Other sections leave the highlighting unchanged.
        If rubrique.Titre = "Factures à payer" OrElse rubrique.Titre = "Paiements partiels" Then
            indicateursPro.SignalerAttention(1, attente > 0)
        ElseIf rubrique.Titre = "Paiements contestés" Then
            indicateursPro.SignalerAttention(3, probleme > 0)
        End If
    End Sub

End Class
