' Builds the command bar and the grid of the bills panel for whichever section `rubrique.Titre`
' names. `DefinirCommandes` picks the actions for that title and adds export and help commands at
' the end. `Actualiser` rebuilds the shared `entrees` list, either from bank movements through
' `BanqueLocale` or from the bill records in `depot`. For "Toutes mes factures" it also prunes
' `facturesCochees`, then hands off to `AfficherLignes`. `AfficherLignes` applies the filter index
' and the search text, binds a fresh `DataTable` to `grille` and refreshes the indicators and the
' batch summary. Every method branches on the same literal section titles, so a title must be
' spelled identically in each of them.
Imports System.Text.Json

Partial Public NotInheritable Class PanneauFactures
    Inherits UserControl

    ''' <summary>
    ''' Each command is registered as a French/English label pair with a lambda that runs when it is
    ''' invoked. Titles matched by no `Case` still get the export commands and the general help
    ''' command added after the `Select`.
    ''' </summary>
    Private Sub DefinirCommandes()
        Select Case rubrique.Titre
            ' Both bill sections share this command set. Only "Toutes mes factures" gets the
            ' tick-box batch commands, and only "Ajouter une facture" gets the single-bill
            ' e-banking PDF here.
            Case "Toutes mes factures", "Ajouter une facture"
                AjouterCommande("Nouvelle facture", "New bill", Sub() EditerFiche(Nothing, "", ""), False)
                AjouterCommande("Modifier", "Edit", Sub() ModifierSelection(), True)
                AjouterCommande("Dupliquer", "Duplicate", Sub() DupliquerSelection(), True)
                AjouterCommande("Régler", "Record payment", Sub() ReglerSelection(False), False)
                AjouterCommande("Paiement partiel", "Partial payment", Sub() ReglerSelection(True), False)
                If rubrique.Titre = "Toutes mes factures" Then
                    AjouterCommande("Tout sélectionner", "Select all", Sub() CocherToutesFactures(), True)
                    AjouterCommande("Tout désélectionner", "Clear selection", Sub() DecocherToutesFactures(), True)
                    AjouterCommande("Régler la sélection", "Pay selected", Sub() ReglerFacturesCochees(), False)
                End If
                If rubrique.Titre <> "Toutes mes factures" Then
                    AjouterCommande("PDF pour e-banking", "E-banking PDF",
                                    Sub() PreparerPdfSelection(), True)
                End If
                AjouterCommande("PDF du mois", "Monthly payment PDF",
                                Sub() PreparerPdfMois(), True)
                AjouterCommande("Document", "Attachment",
                                Sub() DocumentSelection(), True)
                ' Reading a Swiss QR bill is not handled in this panel; the command switches to
                ' the "QR-factures suisses" section through the navigation callback.
                AjouterCommande("Lire QR suisse", "Read Swiss QR",
                                Sub() NaviguerVers("QR-factures suisses"), True)
                AjouterCommande("Annuler facture", "Cancel bill", Sub() AnnulerFacture(), True)
                AjouterCommande("Supprimer", "Delete", Sub() SupprimerSelection(), True)

            ' The "Open bill" command reuses `ModifierSelection`, the same action the bill
            ' sections label "Edit".
            Case "Factures à payer"
                AjouterCommande("Ouvrir la facture", "Open bill", Sub() ModifierSelection(), True)
                AjouterCommande("Marquer payé", "Record payment", Sub() ReglerSelection(False), False)
                AjouterCommande("Paiement partiel", "Partial payment", Sub() ReglerSelection(True), False)
                AjouterCommande("PDF pour e-banking", "E-banking PDF", Sub() PreparerPdfSelection(), True)
                AjouterCommande("PDF du mois", "Monthly payment PDF", Sub() PreparerPdfMois(), True)
                AjouterCommande("Historique des PDF mensuels", "Monthly PDF history",
                                Sub() ConsulterHistoriquePdfMensuels(), True)
                AjouterCommande("Reporter l'échéance", "Postpone due date", Sub() ReporterSelection(), True)
            Case "Paiements partiels"
                AjouterCommande("Enregistrer un versement", "Record instalment", Sub() ReglerSelection(True), False)
                AjouterCommande("PDF pour e-banking", "E-banking PDF", Sub() PreparerPdfSelection(), True)
                AjouterCommande("PDF du mois", "Monthly payment PDF", Sub() PreparerPdfMois(), True)
                AjouterCommande("Ouvrir la facture", "Open bill", Sub() ModifierSelection(), True)

            Case "Paiements effectués"
                ' On this screen the rows are bank movements, not bill records, so these actions
                ' work on movement IDs carried in `__Identifiant`.
                AjouterCommande("Nouveau règlement", "New payment", Sub() ChoisirFacturePourPaiement(), False)
                AjouterCommande("Corriger un règlement", "Correct a payment", Sub() CorrigerReglement(), True)
                AjouterCommande("Annuler le règlement", "Reverse payment", Sub() AnnulerReglement(), True)
                AjouterCommande("Joindre un reçu", "Attach receipt", Sub() JoindreRecu(), True)
                AjouterCommande("Ouvrir le reçu", "Open receipt", Sub() OuvrirRecu(), True)

            Case "Paiements réguliers"
                AjouterCommande("Nouveau", "New", Sub() EditerFiche(Nothing, "", ""), False)
                AjouterCommande("Modifier", "Edit", Sub() ModifierSelection(), True)
                AjouterCommande("Générer l'échéance", "Generate due bill", Sub() GenererEcheance(), False)
                AjouterCommande("Préparer PDF du mois", "Prepare monthly PDF", Sub() PreparerPdfMois(), False)
                AjouterCommande("Activer / désactiver", "Enable / disable", Sub() BasculerRegulier(), True)
                AjouterCommande("Dupliquer", "Duplicate", Sub() DupliquerSelection(), True)
                AjouterCommande("Supprimer", "Delete", Sub() SupprimerSelection(), True)

            Case "Abonnements et contrats"
                AjouterCommande("Nouveau contrat", "New contract", Sub() EditerFiche(Nothing, "", ""), False)
                AjouterCommande("Modifier", "Edit", Sub() ModifierSelection(), True)
                AjouterCommande("Générer une facture", "Generate bill", Sub() GenererContrat(), False)
                AjouterCommande("Signaler une résiliation", "Mark cancelled", Sub() TerminerContrat(), True)
                AjouterCommande("Joindre un contrat", "Attach contract", Sub() DocumentSelection(), True)
                AjouterCommande("Supprimer", "Delete", Sub() SupprimerSelection(), True)

            Case "Bénéficiaires"
                AjouterCommande("Nouveau bénéficiaire", "New payee", Sub() EditerFiche(Nothing, "", ""), False)
                AjouterCommande("Modifier", "Edit", Sub() ModifierSelection(), True)
                AjouterCommande("Créer une facture", "Create bill", Sub() FactureBeneficiaire(), False)
                AjouterCommande("Dupliquer", "Duplicate", Sub() DupliquerSelection(), True)
                AjouterCommande("Supprimer", "Delete", Sub() SupprimerSelection(), True)

            Case "Remboursements et avoirs"
                AjouterCommande("Nouveau", "New", Sub() EditerFiche(Nothing, "", ""), False)
                AjouterCommande("Modifier", "Edit", Sub() ModifierSelection(), True)
                AjouterCommande("Encaisser remboursement", "Record refund received", Sub() EncaisserRemboursement(), False)
                AjouterCommande("Annuler l'encaissement", "Reverse refund", Sub() AnnulerRemboursement(), True)
                AjouterCommande("Joindre un document", "Attach document", Sub() DocumentSelection(), True)
                AjouterCommande("Supprimer", "Delete", Sub() SupprimerSelection(), True)

            Case "Paiements contestés"
                AjouterCommande("Nouveau litige", "New dispute", Sub() EditerFiche(Nothing, "", ""), False)
                AjouterCommande("Modifier", "Edit", Sub() ModifierSelection(), True)
                AjouterCommande("Ajouter une réponse", "Add response", Sub() AjouterReponse(), False)
                AjouterCommande("Clôturer", "Close case", Sub() CloturerLitige(), False)
                AjouterCommande("Joindre un courrier", "Attach letter", Sub() DocumentSelection(), True)
                AjouterCommande("Supprimer", "Delete", Sub() SupprimerSelection(), True)
        End Select

        ' PDF and Excel export are added for every section, and they differ only in the Boolean
        ' passed to `Exporter`.
        AjouterCommande("PDF", "PDF", Sub() Exporter(False), True)
        AjouterCommande("Excel", "Excel", Sub() Exporter(True), True)

        ' Each of these sections opens its own `CentreAide` topic as a modal dialog owned by the
        ' panel's form, and the dialog is disposed on close. "Paiements partiels" is the only one
        ' that passes `True` as the third argument. Any other title falls to the final branch,
        ' which navigates to the general help section instead.
        If rubrique.Titre = "Bénéficiaires" Then
            AjouterCommande("Aide des bénéficiaires", "Payee help",
                            Sub()
                                Using aide As New CentreAide(If(anglais, "en", "fr"), "Bénéficiaires", False)
                                    aide.ShowDialog(FindForm())
                                End Using
                            End Sub, True)
        ElseIf rubrique.Titre = "Paiements effectués" Then
            AjouterCommande("Aide des règlements", "Payment help",
                            Sub()
                                Using aide As New CentreAide(If(anglais, "en", "fr"), "Paiements effectués", False)
                                    aide.ShowDialog(FindForm())
                                End Using
                            End Sub, True)
        ElseIf rubrique.Titre = "Paiements réguliers" Then
            AjouterCommande("Aide des paiements réguliers", "Recurring payment help",
                            Sub()
                                Using aide As New CentreAide(If(anglais, "en", "fr"), "Paiements réguliers", False)
                                    aide.ShowDialog(FindForm())
                                End Using
                            End Sub, True)
        ElseIf rubrique.Titre = "Paiements contestés" Then
            AjouterCommande("Aide des litiges", "Dispute help",
                            Sub()
                                Using aide As New CentreAide(If(anglais, "en", "fr"), "Paiements contestés", False)
                                    aide.ShowDialog(FindForm())
                                End Using
                            End Sub, True)
        ElseIf rubrique.Titre = "Remboursements et avoirs" Then
            AjouterCommande("Aide des remboursements et avoirs", "Refund and credit note help",
                            Sub()
                                Using aide As New CentreAide(If(anglais, "en", "fr"), "Remboursements et avoirs", False)
                                    aide.ShowDialog(FindForm())
                                End Using
                            End Sub, True)
        ElseIf rubrique.Titre = "Paiements partiels" Then
            AjouterCommande("Aide des paiements partiels", "Partial payment help",
                            Sub()
                                Using aide As New CentreAide(If(anglais, "en", "fr"), "Paiements partiels", True)
                                    aide.ShowDialog(FindForm())
                                End Using
                            End Sub, True)
        ElseIf rubrique.Titre = "Factures à payer" Then
            AjouterCommande("Aide des factures à payer", "Unpaid bill help",
                            Sub()
                                Using aide As New CentreAide(If(anglais, "en", "fr"), "Factures à payer", False)
                                    aide.ShowDialog(FindForm())
                                End Using
                            End Sub, True)
        ElseIf rubrique.Titre = "Toutes mes factures" OrElse rubrique.Titre = "Ajouter une facture" Then
            AjouterCommande("Aide des factures", "Bill help",
                            Sub()
                                ' `rubrique.Titre` is read when the command runs, so each of the
                                ' two bill sections opens its own help topic.
                                Using aide As New CentreAide(If(anglais, "en", "fr"), rubrique.Titre, False)
                                    aide.ShowDialog(FindForm())
                                End Using
                            End Sub, True)
        Else
            AjouterCommande("Aide", "Help", Sub() NaviguerVers("Aide et guide utilisateur"), True)
        End If
    End Sub

    ''' <summary>
    ''' Delegates to the `naviguer` callback, which must be assigned before any command that
    ''' navigates is used, or the `Invoke` fails.
    ''' </summary>
    Private Sub NaviguerVers(titre As String)
        naviguer.Invoke(titre)
    End Sub

    ''' <summary>
    ''' Gathers the bills from every source listed in `sourcesFactures`, and one `BanqueLocale`
    ''' connection serves the whole loop. `Total` comes from `MontantFacture` and `Reste` from the
    ''' bank ledger. For example, a bill totalling 120 with 75 already paid gives `Total` 120 and
    ''' `Reste` 45, provided `ResteFiche` reports 45.
    ''' </summary>
    Private Function ToutesFactures() As List(Of Ligne)
        Dim lignes As New List(Of Ligne)
        Using banque As New BanqueLocale(depot.Chemin)
            For Each source In sourcesFactures
                For Each fiche In depot.Lire(source)
                    Dim total As Decimal = MontantFacture(fiche.Valeurs)
                    ' Records whose amount is zero or negative never appear in any bill section.
                    If total <= 0D Then Continue For
                    ' A bill whose status is "Annulé", in any letter case, is treated as owing
                    ' nothing, whatever the ledger holds for it.
                    Dim reste As Decimal = If(Texte(fiche.Valeurs, "Statut").Equals("Annulé",
                                  StringComparison.OrdinalIgnoreCase), 0D,
                                  banque.ResteFiche(source, fiche.Id))
                    lignes.Add(New Ligne With {.Source = source, .Id = fiche.Id,
                               .Valeurs = fiche.Valeurs, .Total = total, .Reste = reste})
                Next
            Next
        End Using
        Return lignes
    End Function

    ''' <summary>
    ''' Used for the non-bill sections, and it reads the store table named after the section title.
    ''' `Reste` is always 0 here, so the balance-based filters in `AfficherLignes` play no part for
    ''' these rows.
    ''' </summary>
    Private Function FichesRubrique() As List(Of Ligne)
        Return depot.Lire(rubrique.Titre).Select(Function(f) New Ligne With {
            .Source = rubrique.Titre, .Id = f.Id, .Valeurs = f.Valeurs,
            .Total = MontantFacture(f.Valeurs), .Reste = 0D}).ToList()
    End Function

    ''' <summary>
    ''' Clears and rebuilds `entrees` on every call, so changes saved elsewhere appear on the next
    ''' refresh.
    ''' </summary>
    Private Sub Actualiser()
        entrees.Clear()

        If rubrique.Titre = "Paiements effectués" Then
            ' Holds the movement IDs that a receipt record points to, and it decides the "Reçu"
            ' column below.
            Dim recus As New HashSet(Of String)(StringComparer.Ordinal)
            For Each j In depot.Lire("Justificatifs bancaires")
                Dim refMvt As String = Texte(j.Valeurs, "Mouvement bancaire")
                If refMvt.Length > 0 Then recus.Add(refMvt)
            Next
            Using banque As New BanqueLocale(depot.Chemin)
                Dim dt As DataTable = banque.Mouvements(0, False)
                For Each r As DataRow In dt.Rows
                    Dim origine As String = Convert.ToString(r("Origine"))
                    Dim reference As String = Convert.ToString(r("Référence"))
                    ' Only uncancelled movements created from a bill record are listed, and only
                    ' when their reference is "<bill source> #<id>", as ComptabiliserFiche writes
                    ' it. The "fiche" prefix test is case-sensitive.
                    If origine.StartsWith("fiche", StringComparison.Ordinal) AndAlso
                       sourcesFactures.Any(Function(src) reference.StartsWith(src & " #", StringComparison.Ordinal)) AndAlso
                       Not banque.EstAnnule(CLng(r("ID"))) Then
                        Dim valeurs As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                        valeurs("Date") = Convert.ToString(r("Date"))
                        valeurs("Bénéficiaire") = Convert.ToString(r("Libellé"))
                        valeurs("Compte") = Convert.ToString(r("Compte"))
                        ' `Montant` keeps the raw `Sortie` text for display, while `Total` below
                        ' is that same text parsed by `Nombre`.
                        valeurs("Montant") = Convert.ToString(r("Sortie"))
                        valeurs("Référence") = reference
                        valeurs("Devise") = Convert.ToString(r("Devise"))
                        ' The movement ID is compared as text, so a receipt links only when its
                        ' "Mouvement bancaire" field holds exactly that text, e.g. "42" but not "
                        ' 42". The label goes through `L`, the same way the filter in
                        ' `AfficherLignes` builds the value it compares.
                        valeurs("Reçu") = If(recus.Contains(Convert.ToString(r("ID"))), L("Oui", "Yes"), L("Non", "No"))
                        ' `Id` is the bank movement ID rather than a bill record ID, and `Source`
                        ' is a fixed marker.
                        entrees.Add(New Ligne With {.Source = "Paiement bancaire",
                                                    .Id = CLng(r("ID")),
                                                    .Valeurs = valeurs,
                                                    .Total = Nombre(Convert.ToString(r("Sortie"))),
                                                    .Reste = 0D})
                    End If
                Next
            End Using
        ElseIf rubrique.Titre = "Factures à payer" Then
            ' Any bill with money still owing. Cancelled bills already have `Reste` 0, and the
            ' status test here matches "Annulé" only in that exact case.
            entrees.AddRange(ToutesFactures().Where(Function(f) f.Reste > 0D AndAlso Texte(f.Valeurs, "Statut") <> "Annulé"))
        ElseIf rubrique.Titre = "Paiements partiels" Then
            ' Only bills that are partly paid. A bill of 300 with 120 left is listed. The same
            ' bill with 300 left, where nothing is paid, or with 0 left, is not.
            entrees.AddRange(ToutesFactures().Where(Function(f) f.Reste > 0D AndAlso f.Reste < f.Total AndAlso Texte(f.Valeurs, "Statut") <> "Annulé"))
        ElseIf rubrique.Titre = "Toutes mes factures" OrElse rubrique.Titre = "Ajouter une facture" Then
            entrees.AddRange(ToutesFactures())
        Else
            entrees.AddRange(FichesRubrique())
        End If

        ' Keeps only the ticked keys of bills that are still listed and still payable in a batch,
        ' so a bill that was paid, cancelled or removed since it was ticked drops out of the
        ' selection.
        If rubrique.Titre = "Toutes mes factures" Then
            Dim lotsActuels As New HashSet(Of String)(
                entrees.Where(Function(f) PayableEnLot(f)).Select(Function(f) CleLot(f)),
                StringComparer.Ordinal)
            facturesCochees.RemoveWhere(Function(cle) Not lotsActuels.Contains(cle))
        End If

        AfficherLignes()
    End Sub

    Private Sub AfficherLignes()
        ' Re-entry guard: a nested call made while the grid is being rebuilt returns at once, and
        ' the `Finally` block always clears the flag, even when binding throws.
        If enChargement Then Return
        enChargement = True
        Try
            Dim entreesVisibles As List(Of Ligne) = entrees.Where(
                Function(f)
                    ' Filter index 0 shows everything. Indices 1 and 2 do what the screen's items
                    ' say, reading the fields ActualiserIndicateursPro reads for that screen.
                    If filtre.SelectedIndex = 0 Then Return True
                    ' Index 1 selects the first meaning of each screen's filter. Any other
                    ' non-zero index is treated like index 2.
                    Dim premier As Boolean = filtre.SelectedIndex = 1
                    Select Case rubrique.Titre
                        Case "Paiements effectués"
                            Return Texte(f.Valeurs, "Reçu") = If(premier, L("Oui", "Yes"), L("Non", "No"))
                        Case "Paiements partiels"
                            ' A balance of exactly 50 shows under index 1, while 50.01 shows under
                            ' index 2.
                            Return (f.Reste <= 50D) = premier
                        Case "Toutes mes factures", "Ajouter une facture", "Factures à payer"
                            ' Index 1 lists open bills, meaning a balance is due and the bill is
                            ' not cancelled. Index 2 lists the paid or cancelled ones.
                            Return (f.Reste > 0D AndAlso Not Texte(f.Valeurs, "Statut").Equals("Annulé", StringComparison.OrdinalIgnoreCase)) = premier
                        Case "Paiements réguliers"
                            ' A record whose "Actif" field is empty, or holds anything other than
                            ' Oui/Non, matches neither index 1 nor index 2 and shows only under
                            ' index 0.
                            Return Texte(f.Valeurs, "Actif").Equals(If(premier, "Oui", "Non"), StringComparison.OrdinalIgnoreCase)
                        Case "Abonnements et contrats"
                            Return (Not Texte(f.Valeurs, "État").Equals("Résilié", StringComparison.OrdinalIgnoreCase)) = premier
                        Case "Remboursements et avoirs"
                            Return (Not Texte(f.Valeurs, "Statut").Equals("Reçu", StringComparison.OrdinalIgnoreCase)) = premier
                        Case "Paiements contestés"
                            Return (Not Texte(f.Valeurs, "État du dossier").Equals("Clôturé", StringComparison.OrdinalIgnoreCase)) = premier
                    End Select
                    ' Bénéficiaires: 1 shows only cancelled records and 2 only the others. This
                    ' status test is case-sensitive.
                    Dim statut As String = Texte(f.Valeurs, "Statut")
                    If filtre.SelectedIndex = 1 Then Return statut = "Annulé"
                    Return statut <> "Annulé"
                End Function).ToList()

            ' Search narrows the rows that are already filtered, and blank or whitespace-only text
            ' skips it.
            If recherche.Text.Trim().Length > 0 Then
                entreesVisibles = entreesVisibles.Where(Function(f) PasseRecherche(f)).ToList()
            End If

            ' A new table is built on each refresh. `__Source` and `__Identifiant` carry each
            ' row's origin and `Id` and are hidden after binding. `__ChoisirLot` exists only on
            ' "Toutes mes factures".
            Dim table As New DataTable()
            If rubrique.Titre = "Toutes mes factures" Then
                table.Columns.Add("__ChoisirLot", GetType(Boolean))
            End If
            Dim colonnes As String() = ColonnesAffichees()
            For Each colonne In colonnes
                table.Columns.Add(colonne, GetType(String))
            Next
            table.Columns.Add("__Source", GetType(String))
            table.Columns.Add("__Identifiant", GetType(Long))

            For Each entree In entreesVisibles
                Dim ligne As DataRow = table.NewRow()
                If rubrique.Titre = "Toutes mes factures" Then
                    ' A bill that is not payable in a batch is never shown ticked, even if its key
                    ' is still in the set.
                    ligne("__ChoisirLot") = PayableEnLot(entree) AndAlso
                        facturesCochees.Contains(CleLot(entree))
                End If

                ' `ColonnesLigne` must return at least as many values as `ColonnesAffichees`, and
                ' in the same order, or the copy loop reads past the end of the array.
                Dim valeurs As String() = ColonnesLigne(entree)
                For i = 0 To colonnes.Length - 1
                    ligne(colonnes(i)) = valeurs(i)
                Next
                ligne("__Source") = entree.Source
                ligne("__Identifiant") = entree.Id
                table.Rows.Add(ligne)
            Next

            ' The grid creates its columns from the table on binding, so the lookups by column
            ' name below only work after this assignment.
            grille.DataSource = table
            ActualiserIndicateursPro(entreesVisibles)
            grille.Columns("__Source").Visible = False
            grille.Columns("__Identifiant").Visible = False
            If rubrique.Titre = "Toutes mes factures" Then
                grille.Columns("__ChoisirLot").HeaderText = L("Choisir", "Select")
                grille.Columns("__ChoisirLot").FillWeight = 58
                ' Every column, the tick column included, is made read-only. The tick shown
                ' therefore comes only from `facturesCochees` and never from editing a cell in
                ' place.
                For Each colonne As DataGridViewColumn In grille.Columns
                    colonne.ReadOnly = True
                Next
                grille.Columns("__ChoisirLot").ToolTipText =
                    L("Cliquez pour cocher ou décocher cette facture.",
                      "Click to select or deselect this bill.")
            End If
            ' Runs after binding, so it sees the grid and the ticked set as they now stand.
            AfficherBilanLot()
        Finally
            enChargement = False
        End Try
    End Sub

    ''' <summary>
    ''' A row matches when the search text appears, ignoring case, in one of its values (name,
    ''' number, amount, reference...). The values are joined with spaces, as in the other screens.
    ''' </summary>
    Private Function PasseRecherche(f As Ligne) As Boolean
        ' Every stored value is searched, including fields that are not displayed. Because the
        ' values are joined with spaces, a query can span two adjacent values: "Dupont 120"
        ' matches a row whose values include "Dupont" followed by "120".
        Return String.Join(" ", f.Valeurs.Values).IndexOf(recherche.Text.Trim(), StringComparison.CurrentCultureIgnoreCase) >= 0
    End Function

End Class
