' Batch payment of ticked bills in the bill panel: the grid's hidden __Identifiant and __Source
' cells tie each row to an entry in entrees, and the ticks live in facturesCochees, keyed by
' CleLot. Toggling or ticking changes that collection and then refreshes the summary line or the
' grid. ReglerFacturesCochees refreshes the data and builds one card per ticked bill with an
' amount box and a same-currency account list. Confirming books every card through BanqueLocale,
' and CreerRecu can first write one PDF receipt. ColonnesAffichees picks the grid headers for the
' current section.
Imports System.Globalization
Imports System.Security.Cryptography
Imports PDFtoImage
Imports ZXing
Imports ZXing.Common
Imports ZXing.QrCode.Internal

Partial Public NotInheritable Class PanneauFactures
    Inherits UserControl

    ''' <summary>
    ''' Builds the status line under the grid. The outstanding total is computed only in bill
    ''' sections and sums Reste over the visible grid rows, so rows hidden by a filter are not
    ''' counted. For example, two visible bills with 120.50 and 79.50 remaining give a total of
    ''' 200.00 CHF.
    ''' </summary>
    Private Sub AfficherBilanLot()
        Dim total As Decimal = 0D
        Dim nbLignes As Integer = grille.Rows.Count
        If sourcesFactures.Contains(rubrique.Titre) OrElse rubrique.Titre = "Paiements partiels" Then
            For Each row As DataGridViewRow In grille.Rows
                If Not row.IsNewRow Then
                    ' A row matches an entry only when both the identifier and the source agree,
                    ' so records from different sources that share an Id stay apart. A row with no
                    ' matching entry adds nothing to the total.
                    Dim idRow As Long = Convert.ToInt64(row.Cells("__Identifiant").Value)
                    Dim srcRow As String = Convert.ToString(row.Cells("__Source").Value)
                    Dim entree As Ligne = entrees.FirstOrDefault(Function(f) f.Id = idRow AndAlso f.Source = srcRow)
                    If entree IsNot Nothing Then total += entree.Reste
                End If
            Next
        End If
        ' The count is formatted with the invariant culture, while the total uses "N2" in the
        ' current culture, so its separators follow the user's settings.
        bilan.Text = L("Fiches affichées : ", "Visible records: ") & nbLignes.ToString(CultureInfo.InvariantCulture) &
                     If(sourcesFactures.Contains(rubrique.Titre) OrElse rubrique.Titre = "Paiements partiels",
                        L("  ·  Reste dû : ", "  ·  Outstanding: ") & total.ToString("N2") & " CHF", "")
        ' The ticked count appears only in the all-bills section, the only section where
        ' ReglerFacturesCochees accepts a payment.
        If rubrique.Titre = "Toutes mes factures" Then
            ' This counts across all of entrees rather than the visible rows, so a ticked bill
            ' hidden by the current filter is still counted, and only bills that PayableEnLot
            ' accepts are included.
            Dim nbCochees As Integer = entrees.Where(Function(f) PayableEnLot(f) AndAlso facturesCochees.Contains(CleLot(f))).ToList().Count
            bilan.Text &= L("  ·  Factures cochées : ", "  ·  Selected bills: ") & nbCochees.ToString(CultureInfo.InvariantCulture) &
                          L(" (détail et total avant validation)", " (details and total before confirmation)")
        End If
    End Sub

    ''' <summary>
    ''' Flips the tick of one grid row. It does nothing while enChargement is set, for an index
    ''' outside the grid, or for an entry that PayableEnLot rejects.
    ''' </summary>
    Private Sub BasculerFactureCochee(indexLigne As Integer)
        If enChargement OrElse indexLigne < 0 OrElse indexLigne >= grille.Rows.Count Then Return
        Dim row As DataGridViewRow = grille.Rows(indexLigne)
        Dim idRow As Long = Convert.ToInt64(row.Cells("__Identifiant").Value, CultureInfo.InvariantCulture)
        Dim srcRow As String = Convert.ToString(row.Cells("__Source").Value)
        Dim entree As Ligne = entrees.FirstOrDefault(Function(f) f.Id = idRow AndAlso f.Source = srcRow)
        If Not PayableEnLot(entree) Then Return
        Dim cle As String = CleLot(entree)
        ' valeur is the new state: True when the key was not yet ticked, so it is added; otherwise
        ' it is removed.
        Dim valeur As Boolean = Not facturesCochees.Contains(cle)
        If valeur Then facturesCochees.Add(cle) Else facturesCochees.Remove(cle)
        Dim drv As DataRowView = TryCast(row.DataBoundItem, DataRowView)
        ' The new state is written into the bound DataRow so the checkbox cell shows it without
        ' rebuilding the grid. A row not bound to a DataRowView only changes the collection.
        If drv IsNot Nothing Then drv.Row("__ChoisirLot") = valeur
        grille.InvalidateCell(row.Cells("__ChoisirLot"))
        ' The summary is redone because the ticked count has just changed.
        AfficherBilanLot()
    End Sub

    ''' <summary>
    ''' Ticks only the rows currently in the grid, and among them only those PayableEnLot accepts,
    ''' then redraws through AfficherLignes instead of editing each checkbox cell.
    ''' </summary>
    Private Sub CocherToutesFactures()
        For Each row As DataGridViewRow In grille.Rows
            If Not row.IsNewRow Then
                Dim idRow As Long = Convert.ToInt64(row.Cells("__Identifiant").Value)
                Dim srcRow As String = Convert.ToString(row.Cells("__Source").Value)
                Dim entree As Ligne = entrees.FirstOrDefault(Function(f) f.Id = idRow AndAlso f.Source = srcRow)
                If PayableEnLot(entree) Then facturesCochees.Add(CleLot(entree))
            End If
        Next
        AfficherLignes()
    End Sub

    ''' <summary>
    ''' Clears every tick, including those of bills hidden by a filter, unlike CocherToutesFactures,
    ''' which only adds visible rows.
    ''' </summary>
    Private Sub DecocherToutesFactures()
        facturesCochees.Clear()
        AfficherLignes()
    End Sub

    ''' <summary>
    ''' Sums the amounts per currency and joins them in alphabetical currency order. Currencies
    ''' compare case-insensitively, and the spelling seen first is kept: CHF 100, chf 50 and EUR 20
    ''' give "150.00 CHF  |  20.00 EUR". An empty list gives an empty string.
    ''' </summary>
    Private Function TotalPaiementsGroupe(lignes As IEnumerable(Of LignePaiementGroupe)) As String
        Dim totaux As New SortedDictionary(Of String, Decimal)(StringComparer.OrdinalIgnoreCase)
        For Each ligne As LignePaiementGroupe In lignes
            If Not totaux.ContainsKey(ligne.Devise) Then totaux.Add(ligne.Devise, 0D)
            ' Each amount is read live from the card's NumericUpDown, so the result always
            ' reflects what the user has currently entered.
            totaux(ligne.Devise) += ligne.Montant.Value
        Next
        Return String.Join("  |  ", totaux.Select(Function(x) x.Value.ToString("N2") & " " & x.Key))
    End Function

    ''' <summary>
    ''' Works only in the all-bills section. The data is refreshed first, so the selection uses
    ''' current remaining amounts, and ticks on bills no longer payable drop out through the
    ''' PayableEnLot filter.
    ''' </summary>
    Private Sub ReglerFacturesCochees()
        If rubrique.Titre <> "Toutes mes factures" Then Return
        Actualiser()
        Dim selection As List(Of Ligne) = entrees.Where(Function(f) PayableEnLot(f) AndAlso facturesCochees.Contains(CleLot(f))).ToList()
        ' With nothing ticked, the user is told and the method returns before the account store is
        ' opened.
        If selection.Count = 0 Then
            MessageBox.Show(L("Cochez une ou plusieurs factures à régler dans la colonne Choisir.", "Tick one or more bills in the Select column."), "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' The account store stays open for the whole dialog because the confirm handler calls
        ' banque.ComptabiliserFacturesGroupees; disposing it any earlier would break confirmation.
        Using banque As New BanqueLocale(depot.Chemin)
            Dim comptes As List(Of KeyValuePair(Of Long, String)) = banque.ListeComptes(True)
            ' With no account at all, an exception is thrown instead of showing a message, so it
            ' reaches this method's caller.
            If comptes.Count = 0 Then Throw New InvalidOperationException(L("Créez d'abord un compte dans Mes comptes.", "Set up an account in My accounts first."))
            Using fenetre As New Form With {.Text = L("Régler les factures cochées", "Pay selected bills"), .StartPosition = FormStartPosition.CenterParent, .ClientSize = New Size(1240, 675), .MinimumSize = New Size(1060, 560)}
                fenetre.Font = New Font("Segoe UI", 10.0F)
                fenetre.AutoScaleMode = AutoScaleMode.Dpi

                ' Three rows: a fixed 94-pixel header, a card list that takes the remaining
                ' height, and a fixed 126-pixel footer for the total and the buttons.
                Dim racine As New TableLayoutPanel With {.Dock = DockStyle.Fill, .RowCount = 3, .ColumnCount = 1, .Padding = New Padding(22, 15, 22, 14)}
                racine.RowStyles.Add(New RowStyle(SizeType.Absolute, 94.0F))
                racine.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
                racine.RowStyles.Add(New RowStyle(SizeType.Absolute, 126.0F))
                fenetre.Controls.Add(racine)

                Dim barre As New TableLayoutPanel With {.Dock = DockStyle.Fill, .RowCount = 1, .ColumnCount = 3, .Margin = New Padding(0, 0, 0, 10)}
                barre.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
                barre.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 92.0F))
                barre.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 228.0F))
                Dim explication As New Label With {.Text = L("Pour chaque facture, ajustez le montant avec les flèches (partiel ou total). Aucun virement bancaire réel.", "Adjust each bill amount with the arrows (partial or full). No real bank transfer."), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Margin = New Padding(0, 0, 22, 0)}
                Dim libelleDate As New Label With {.Text = L("Date :", "Date:"), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleRight, .Margin = New Padding(0, 0, 10, 0)}
                Dim dateReglement As New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Dock = DockStyle.Fill, .Margin = New Padding(0, 22, 0, 22)}
                barre.Controls.Add(explication, 0, 0)
                barre.Controls.Add(libelleDate, 1, 0)
                barre.Controls.Add(dateReglement, 2, 0)
                racine.Controls.Add(barre, 0, 0)

                Dim zoneFactures As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .Padding = New Padding(3, 6, 3, 6), .Margin = New Padding(0, 0, 0, 12)}
                racine.Controls.Add(zoneFactures, 0, 1)
                ' Every card follows the list's width, minus the scroll bar and 14 pixels, and
                ' never goes below 740. A 1196-pixel client area with a 17-pixel scroll bar gives
                ' 1165-pixel cards.
                AddHandler zoneFactures.SizeChanged, Sub(sender As Object, e As EventArgs)
                                                          Dim zone As FlowLayoutPanel = CType(sender, FlowLayoutPanel)
                                                          For Each control As Control In zone.Controls
                                                              control.Width = Math.Max(740, zone.ClientSize.Width - SystemInformation.VerticalScrollBarWidth - 14)
                                                          Next
                                                      End Sub
                Dim lignesReglement As New List(Of LignePaiementGroupe)
                For Each facture As Ligne In selection
                    ' A bill with no currency is treated as CHF, both for the account filter and
                    ' for the totals.
                    Dim devise As String = Texte(facture.Valeurs, "Devise")
                    If devise.Length = 0 Then devise = "CHF"
                    ' Only accounts in the bill's currency are offered, so a bill is never booked
                    ' against an account in another currency. The currency is looked up once per
                    ' account for each bill.
                    Dim comptesEnDevise As List(Of KeyValuePair(Of Long, String)) = comptes.Where(Function(c) banque.DeviseCompte(c.Key).Equals(devise, StringComparison.OrdinalIgnoreCase)).ToList()
                    Dim carte As New TableLayoutPanel With {.Width = 1130, .Height = 130, .RowCount = 1, .ColumnCount = 4, .Margin = New Padding(0, 0, 0, 10), .Padding = New Padding(5, 9, 5, 9)}
                    carte.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
                    carte.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 215.0F))
                    carte.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 190.0F))
                    carte.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 305.0F))
                    Dim numeroFacture As String = Texte(facture.Valeurs, "Numéro de facture")
                    Dim beneficiaire As String = Texte(facture.Valeurs, "Bénéficiaire")
                    ' Without an invoice number, the card shows "#" and the Id, so record 42
                    ' appears as "#42".
                    Dim referenceFacture As String = If(numeroFacture.Length > 0, numeroFacture, "#" & facture.Id.ToString(CultureInfo.InvariantCulture))
                    Dim etiquette As String = referenceFacture & " · " & beneficiaire
                    Dim libelleFacture As New Label With {.Dock = DockStyle.Fill, .Text = etiquette, .AutoEllipsis = True, .TextAlign = ContentAlignment.MiddleLeft, .Margin = New Padding(4, 0, 14, 0)}
                    Dim libelleReste As New Label With {.Dock = DockStyle.Fill, .Text = L("Reste dû : ", "Outstanding: ") & facture.Reste.ToString("N2") & " " & devise, .TextAlign = ContentAlignment.MiddleLeft, .Margin = New Padding(0, 0, 5, 0)}
                    Dim conteneurMontant As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .Margin = New Padding(2, 0, 6, 0)}
                    conteneurMontant.RowStyles.Add(New RowStyle(SizeType.Absolute, 36.0F))
                    conteneurMontant.RowStyles.Add(New RowStyle(SizeType.Absolute, 9.0F))
                    conteneurMontant.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
                    Dim libelleMontant As New Label With {.Dock = DockStyle.Fill, .Text = L("À payer (" & devise & ")", "Pay (" & devise & ")"), .TextAlign = ContentAlignment.TopLeft, .Margin = New Padding(3, 0, 0, 0)}
                    ' The amount ranges from 0.01 up to the remaining amount rounded to cents away
                    ' from zero, and starts at that full value. For example, 120.555 remaining
                    ' gives a maximum and start value of 120.56; lowering it makes a partial
                    ' payment.
                    Dim montant As New NumericUpDown With {.Dock = DockStyle.Top, .AutoSize = False, .Height = 35, .DecimalPlaces = 2, .ThousandsSeparator = True, .Minimum = 0.01D, .Maximum = Decimal.Round(facture.Reste, 2, MidpointRounding.AwayFromZero), .Increment = 1D, .Value = Decimal.Round(facture.Reste, 2, MidpointRounding.AwayFromZero), .TextAlign = HorizontalAlignment.Right, .Margin = New Padding(2, 3, 7, 0)}
                    conteneurMontant.Controls.Add(libelleMontant, 0, 0)
                    conteneurMontant.Controls.Add(montant, 0, 2)
                    Dim conteneurCompte As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .Margin = New Padding(2, 0, 1, 0)}
                    conteneurCompte.RowStyles.Add(New RowStyle(SizeType.Absolute, 36.0F))
                    conteneurCompte.RowStyles.Add(New RowStyle(SizeType.Absolute, 9.0F))
                    conteneurCompte.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
                    Dim libelleCompte As New Label With {.Text = L("Compte bancaire", "Bank account"), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.TopLeft, .Margin = New Padding(8, 0, 0, 0)}
                    Dim choix As New ComboBox With {.Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDownList, .Margin = New Padding(8, 3, 6, 0)}
                    conteneurCompte.Controls.Add(libelleCompte, 0, 0)
                    conteneurCompte.Controls.Add(choix, 0, 2)
                    For Each compte As KeyValuePair(Of Long, String) In comptesEnDevise
                        choix.Items.Add(compte.Value)
                    Next
                    ' The bill's own account is preselected when its name matches a same-currency
                    ' account; otherwise the first one is chosen. With no same-currency account
                    ' nothing is selected, and the confirm handler then refuses to proceed.
                    Dim compteFacture As String = Texte(facture.Valeurs, "Compte à débiter", "Compte bancaire")
                    Dim indexCompte As Integer = comptesEnDevise.FindIndex(Function(x) x.Value = compteFacture)
                    If comptesEnDevise.Count > 0 Then choix.SelectedIndex = If(indexCompte >= 0, indexCompte, 0)
                    carte.Controls.Add(libelleFacture, 0, 0)
                    carte.Controls.Add(libelleReste, 1, 0)
                    carte.Controls.Add(conteneurMontant, 2, 0)
                    carte.Controls.Add(conteneurCompte, 3, 0)
                    zoneFactures.Controls.Add(carte)
                    ' Each line keeps references to its live controls, so the total and the
                    ' confirm handler read the amount and account chosen at click time, not at
                    ' build time.
                    lignesReglement.Add(New LignePaiementGroupe With {.Facture = facture, .Compte = choix, .Montant = montant, .Devise = devise, .Comptes = comptesEnDevise})
                Next
                ' Each card needs 140 pixels (130 of height plus a 10-pixel bottom margin), plus
                ' the list's 12 pixels of vertical padding, so three bills need 432 pixels of
                ' scroll height.
                zoneFactures.AutoScrollMinSize = New Size(0, selection.Count * 140 + zoneFactures.Padding.Vertical)
                ' The width is also set once here, because the SizeChanged handler only runs on
                ' later resizes.
                For Each control As Control In zoneFactures.Controls
                    control.Width = Math.Max(740, zoneFactures.ClientSize.Width - SystemInformation.VerticalScrollBarWidth - 14)
                Next

                Dim barreBas As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2, .Padding = New Padding(0, 9, 0, 0)}
                barreBas.RowStyles.Add(New RowStyle(SizeType.Absolute, 45.0F))
                barreBas.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
                Dim actions As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False, .Padding = New Padding(0, 4, 0, 0)}
                Dim total As New Label With {.Dock = DockStyle.Fill, .AutoSize = False, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold)}
                ' The total label is recomputed on every amount change and once right away, so it
                ' is filled before the dialog opens.
                Dim mettreAJourTotal As Action = Sub()
                                                      total.Text = "Total : " & TotalPaiementsGroupe(lignesReglement)
                                                  End Sub
                For Each ligne As LignePaiementGroupe In lignesReglement
                    AddHandler ligne.Montant.ValueChanged, Sub() mettreAJourTotal()
                Next
                mettreAJourTotal()
                Dim confirmer As Button = Bouton(L("Confirmer le règlement", "Confirm payment"), Sub()
                                                                                                    Dim recu As String = Nothing
                                                                                                    ' Checking the accounts first means nothing is
                                                                                                    ' written, and no receipt is created, when any card
                                                                                                    ' has no account.
                                                                                                    If lignesReglement.Any(Function(x) x.Compte.SelectedItem Is Nothing) Then
                                                                                                        MessageBox.Show(L("Choisissez un compte pour chaque facture.", "Choose an account for each bill."), "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                                                                                        Return
                                                                                                    End If
                                                                                                    ' One receipt is created before any payment is
                                                                                                    ' written. It is created only when the option is
                                                                                                    ' set and at least one selected bill comes from the
                                                                                                    ' "factures" source.
                                                                                                    If rubrique.AQualifieSelection("Créer un reçu pour chaque facture payée") AndAlso lignesReglement.Any(Function(x) x.Facture.Source = "factures") Then
                                                                                                        ' The receipt goes into the attachments folder
                                                                                                        ' beside the database (dossier is Nothing), is not
                                                                                                        ' opened, and lists every card, including bills from
                                                                                                        ' other sources.
                                                                                                        recu = CreerRecu(lignesReglement, dateReglement.Value.Date, L("Règlement des factures cochées", "Settlement of selected bills"), False, Nothing)
                                                                                                    End If
                                                                                                    ' Every ticked bill is paid in one transaction, all or nothing, on the date without its
                                                                                                    ' time part. Each card's account list holds its accounts in the same order as Comptes.
                                                                                                    banque.ComptabiliserFacturesGroupees(lignesReglement.Select(Function(x) New BanqueLocale.OrdrePaiementGroupe With {.Ecran = x.Facture.Source, .FicheId = x.Facture.Id, .CompteId = x.Comptes(x.Compte.SelectedIndex).Key, .Montant = x.Montant.Value}), dateReglement.Value.Date)
                                                                                                    ' This message names the receipt path only when a
                                                                                                    ' receipt was actually written above.
                                                                                                    If rubrique.AQualifieSelection("Créer un reçu pour chaque facture payée") AndAlso recu IsNot Nothing Then
                                                                                                        MessageBox.Show(L("Paiement enregistré et reçu créé : ", "Payment recorded and receipt created: ") & recu, "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                                                                                    Else
                                                                                                        MessageBox.Show(L("Paiement enregistré.", "Payment recorded."), "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                                                                                    End If
                                                                                                    ' Closing ends ShowDialog, so the form and then the
                                                                                                    ' account store are disposed by the Using blocks.
                                                                                                    fenetre.Close()
                                                                                                End Sub, False)
                ' Cancel closes the dialog without writing anything.
                Dim annuler As Button = Bouton(L("Annuler", "Cancel"), AddressOf fenetre.Close, True)
                confirmer.Width = Math.Max(350, confirmer.Width)
                annuler.Width = Math.Max(165, annuler.Width)
                actions.Controls.Add(confirmer)
                actions.Controls.Add(annuler)
                barreBas.Controls.Add(total, 0, 0)
                barreBas.Controls.Add(actions, 0, 1)
                racine.Controls.Add(barreBas, 0, 2)
                ' The dialog is modal and owned by the panel's form, so the code below runs only
                ' after it closes.
                fenetre.ShowDialog(FindForm())
            End Using
        End Using
        ' The data is refreshed after both confirm and cancel, so the grid shows the new remaining
        ' amounts. The ticks in facturesCochees are not cleared here.
        Actualiser()
    End Sub

    ''' <summary>
    ''' Writes a PDF receipt for the paid lines, dated jour, into dossier or, when it is Nothing,
    ''' the attachments folder beside the database, and returns its path. ouvrir opens it.
    ''' </summary>
    Private Function CreerRecu(lignes As List(Of LignePaiementGroupe), jour As Date, titre As String, ouvrir As Boolean, dossier As String) As String
        ' The file name is "Recu_", the day as eight digits, "_", and a 32-hex-digit Guid without
        ' hyphens, so several receipts for the same day never overwrite each other.
        Dim chemin = IO.Path.Combine(If(dossier, IO.Path.Combine(IO.Path.GetDirectoryName(depot.Chemin), "PiecesJointes")), "Recu_" & jour.ToString("yyyyMMdd", CultureInfo.InvariantCulture) & "_" & Guid.NewGuid().ToString("N") & ".pdf")
        ' Creates the target folder, which may not exist yet, before the PDF is written into it.
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(chemin))
        ' The title carries the day in dd.MM.yyyy form. The four columns hold the bill number,
        ' payee, the selected account's display text, and the amount with its currency.
        RapportsBureautiques.CreerPdf(chemin, titre & " — " & jour.ToString("dd.MM.yyyy", CultureInfo.InvariantCulture),
            New List(Of String) From {L("Facture", "Bill"), L("Bénéficiaire", "Payee"), L("Compte", "Account"), L("Montant", "Amount")},
            lignes.Select(Function(x) New List(Of String) From {Texte(x.Facture.Valeurs, "Numéro de facture"), Texte(x.Facture.Valeurs, "Bénéficiaire"), Convert.ToString(x.Compte.SelectedItem), x.Montant.Value.ToString("N2") & " " & x.Devise}).ToList(), anglais)
        ' Opening goes through the shell, so the system's default PDF viewer handles the file.
        If ouvrir Then OuvertureSysteme.Ouvrir(New ProcessStartInfo(chemin) With {.UseShellExecute = True})
        Return chemin
    End Function

    ''' <summary>
    ''' The bill sections share one fixed header set and the payments section has its own. Any other
    ''' section uses its own column names, passed through traducteur.T with "en" when anglais is set
    ''' and left unchanged otherwise.
    ''' </summary>
    Private Function ColonnesAffichees() As String()
        Select Case rubrique.Titre
            Case "Toutes mes factures", "Ajouter une facture", "Factures à payer", "Paiements partiels"
                Return {L("N°", "No."), L("Bénéficiaire", "Payee"), L("Objet", "Description"), L("Échéance", "Due date"), L("Montant", "Amount"), L("Reste dû", "Outstanding"), L("État", "Status")}
            Case "Paiements effectués"
                Return {L("Date", "Date"), L("Bénéficiaire / objet", "Payee / description"), L("Compte", "Account"), L("Débit", "Debit"), L("Référence", "Reference"), L("Reçu", "Receipt")}
            Case Else
                Return rubrique.Colonnes.Select(Function(x) If(anglais, traducteur.T(x, "en"), x)).ToArray()
        End Select
    End Function

End Class
