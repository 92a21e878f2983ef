' Lists, edits and posts records for one of four finance sections: all income, recurring income,
' credit card purchases, or loans and debts. The section is chosen by the title of the
' EcranDefinition passed in. Records come from BaseLocale as string dictionaries and are flattened
' into a DataTable for the grid. The search box filters that table, and four indicator tiles are
' recomputed on every filter change. Editing uses a form built at run time, where each field's
' input control is picked from its name. Bank effects (receipts, card postings, transfers,
' instalments) go through short-lived BanqueLocale instances, and action handlers refuse an
' operation by throwing InvalidOperationException, which the button wrapper shows as a message
' box.
Imports Microsoft.Data.Sqlite
Imports System.Data
Imports System.Windows.Forms
Imports System.Globalization

''' <summary>
''' Any title other than the four handled in TitresIndicateursPro makes the constructor throw, so
''' every Select Case on rubrique.Titre in the rest of the class only ever sees those four values.
''' </summary>
Public NotInheritable Class PanneauRevenus
    Inherits UserControl
    Private ReadOnly depot As BaseLocale
    Private ReadOnly rubrique As EcranDefinition
    ''' <summary>
    ''' True only for the exact code "en"; any other code, including "EN" or "en-GB", keeps French
    ''' texts and labels.
    ''' </summary>
    Private ReadOnly anglais As Boolean
    ''' <summary>
    ''' Callback that receives a French section title; used by the shortcut buttons and, after
    ''' generating a recurring income, to switch to the all-income screen.
    ''' </summary>
    Private ReadOnly naviguer As Action(Of String)
    Private ReadOnly bleu As Color = Color.FromArgb(5, 118, 214)
    ''' <summary>
    ''' Bound to a DataTable that Actualiser rebuilds each time; Filtrer, Selection and Exporter all
    ''' reach the data through grille.DataSource.
    ''' </summary>
    Private ReadOnly grille As New DataGridView
    Private ReadOnly barre As New FlowLayoutPanel
    Private ReadOnly recherche As New TextBox
    Private ReadOnly indication As New Label
    Private ReadOnly disposition As New TableLayoutPanel
    ''' <summary>
    ''' Four tiles: the visible row count first, then three section-specific counts, titled by
    ''' TitresIndicateursPro and filled by ActualiserIndicateursPro in that same order.
    ''' </summary>
    Private ReadOnly indicateursPro As IndicateursProfessionnels
    Private ajustement As Boolean

    ''' <summary>
    ''' Builds a five-row layout: action bar, search row, indicator tiles, grid (the only row that
    ''' stretches) and a hint line. CreerBoutons must run before Actualiser, because Actualiser
    ''' appends the record count to the hint text that CreerBoutons sets.
    ''' </summary>
    Public Sub New(donnees As BaseLocale, definition As EcranDefinition, codeLangue As String, aller As Action(Of String))
        depot = donnees
        rubrique = definition
        anglais = codeLangue = "en"
        naviguer = aller
        Dock = DockStyle.Fill
        BackColor = Color.White
        Font = New Font("Segoe UI", 10)
        ' TitresIndicateursPro runs here, so an unknown section title fails construction before
        ' any control is built.
        indicateursPro = New IndicateursProfessionnels(TitresIndicateursPro())

        disposition.Dock = DockStyle.Fill
        disposition.Padding = New Padding(12, 8, 12, 10)
        disposition.ColumnCount = 1
        disposition.RowCount = 5
        disposition.RowStyles.Add(New RowStyle(SizeType.Absolute, 100))
        disposition.RowStyles.Add(New RowStyle(SizeType.Absolute, 52))
        disposition.RowStyles.Add(New RowStyle(SizeType.Absolute, 116))
        disposition.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        disposition.RowStyles.Add(New RowStyle(SizeType.Absolute, 42))
        Controls.Add(disposition)

        barre.Dock = DockStyle.Fill
        barre.WrapContents = True
        barre.AutoScroll = False
        barre.Padding = New Padding(0, 6, 0, 5)
        disposition.Controls.Add(barre, 0, 0)
        ' AgencementActions.Ajuster gets the bar, the layout and row index 0 on every resize of
        ' the bar or of the whole control, and once more at the end of CreerBoutons.
        AddHandler barre.SizeChanged, Sub() AgencementActions.Ajuster(barre, disposition, 0, 92)
        AddHandler SizeChanged, Sub() AgencementActions.Ajuster(barre, disposition, 0, 92)
        Dim outilsRecherche As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = True}
        recherche.Width = 420
        recherche.DefinirIndice(L("Rechercher dans la liste...", "Search records..."))
        ' Every keystroke re-applies the row filter and recomputes the indicator tiles.
        AddHandler recherche.TextChanged, Sub() Filtrer()
        outilsRecherche.Controls.Add(recherche)
        outilsRecherche.Controls.Add(Bouton(L("Actualiser", "Refresh"), AddressOf Actualiser, True))
        disposition.Controls.Add(outilsRecherche, 0, 1)
        ' The indicator tiles take layout row 2, between the search row and the grid.
        indicateursPro.Installer(disposition, 2)

        grille.Dock = DockStyle.Fill
        ' The grid is display-only: changes go through the edit dialog or the action buttons,
        ' after which Actualiser rebuilds the table.
        grille.ReadOnly = True
        grille.AllowUserToAddRows = False
        grille.AllowUserToDeleteRows = False
        grille.MultiSelect = False
        grille.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grille.RowHeadersVisible = False
        grille.BackgroundColor = Color.White
        grille.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        AgencementGrilles.Installer(grille, False)
        grille.ColumnHeadersHeight = 42
        grille.EnableHeadersVisualStyles = False
        grille.ColumnHeadersDefaultCellStyle.BackColor = bleu
        grille.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        grille.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 10, FontStyle.Bold)
        grille.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(240, 247, 255)
        ' Double-clicking opens the editor for the current row. The exception handling is written
        ' out here because this handler is not built by Bouton, which gives button clicks the same
        ' message box.
        AddHandler grille.CellDoubleClick, Sub()
                                               Try
                                                   Modifier()
                                               Catch ex As Exception
                                                   MessageBox.Show(If(anglais, New Traductions().T(ex.Message, "en"), ex.Message), L("Opération impossible", "Operation could not be completed"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                                               End Try
                                           End Sub
        disposition.Controls.Add(grille, 0, 3)

        indication.Dock = DockStyle.Fill
        indication.ForeColor = Color.FromArgb(76, 90, 110)
        indication.TextAlign = ContentAlignment.MiddleLeft
        disposition.Controls.Add(indication, 0, 4)
        CreerBoutons()
        Actualiser()
    End Sub

    ''' <summary>
    ''' Every user-facing string in the class goes through this pair choice on the anglais flag
    ''' rather than through a resource lookup.
    ''' </summary>
    Private Function L(fr As String, en As String) As String
        If Not anglais Then Return fr
        Return en
    End Function

    ''' <summary>
    ''' Returns the four tile titles in the order MettreAJour later fills them, the first always
    ''' being the visible row count. Throwing for any other title is what limits the control to four
    ''' sections.
    ''' </summary>
    Private Function TitresIndicateursPro() As String()
        Select Case rubrique.Titre
            Case "Tous mes revenus"
                Return {L("REVENUS AFFICHÉS", "VISIBLE INCOME"), L("ENCAISSÉS", "RECEIVED"), L("PARTIELLEMENT REÇUS", "PARTLY RECEIVED"), L("ENCORE PRÉVUS", "STILL EXPECTED")}
            Case "Revenus réguliers"
                Return {L("REVENUS RÉGULIERS", "RECURRING INCOME"), L("ACTIFS", "ACTIVE"), L("EN PAUSE", "PAUSED"), L("À RECEVOIR SOUS 30 J", "DUE WITHIN 30 DAYS")}
            Case "Cartes de crédit"
                Return {L("ACHATS AFFICHÉS", "VISIBLE PURCHASES"), L("ACHATS CE MOIS", "PURCHASES THIS MONTH"), L("CARTES UTILISÉES", "CARDS USED"), L("ACHATS COMPTABILISÉS", "POSTED PURCHASES")}
            Case "Crédits et dettes"
                Return {L("CRÉDITS ET DETTES", "LOANS AND DEBTS"), L("NON SOLDÉS", "STILL OUTSTANDING"), L("SOLDÉS", "PAID OFF"), L("ÉCHÉANCES 30 J", "DUE WITHIN 30 DAYS")}
            Case Else
                Throw New InvalidOperationException("Rubrique inconnue : " & rubrique.Titre)
        End Select
    End Function

    ''' <summary>
    ''' Returns the cell as text, or an empty string when the section's table has no such column, so
    ''' a count predicate on a missing column matches nothing instead of throwing.
    ''' </summary>
    Private Shared Function ValeurVue(ligne As DataRowView, colonne As String) As String
        If Not ligne.Row.Table.Columns.Contains(colonne) Then Return ""
        Return Convert.ToString(ligne(colonne), CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' Counts are taken over the filtered DataView, so the tiles follow the search text. Status
    ''' comparisons use the same L(...) text that Actualiser wrote into the grid, so they match in
    ''' either language. Example for all income: three visible rows shown as Received, Received and
    ''' Scheduled give the tiles 3, 2, 0 and 1.
    ''' </summary>
    Private Sub ActualiserIndicateursPro(vue As DataView)
        If vue Is Nothing Then Exit Sub
        Dim lignes = vue.Cast(Of DataRowView)().ToList()
        Dim principal As Integer = 0
        Dim secondaire As Integer = 0
        Dim tertiaire As Integer = 0

        Select Case rubrique.Titre
            Case "Tous mes revenus"
                principal = lignes.AsEnumerable().Count(Function(r) ValeurVue(r, "Statut") = L("Encaissé", "Received"))
                secondaire = lignes.AsEnumerable().Count(Function(r) ValeurVue(r, "Statut") = L("Partiellement encaissé", "Partially received"))
                tertiaire = lignes.AsEnumerable().Count(Function(r) ValeurVue(r, "Statut") = L("Prévu", "Scheduled"))
            Case "Revenus réguliers"
                principal = lignes.AsEnumerable().Count(Function(r) ValeurVue(r, "État") = L("Actif", "Active"))
                secondaire = lignes.AsEnumerable().Count(Function(r) ValeurVue(r, "État") = L("En pause", "Paused"))
                ' A rule counts as due within 30 days only when it is active and its next payment
                ' date falls from today to today plus 30 days, both ends included; an unreadable
                ' date becomes Date.MinValue and fails the lower bound.
                tertiaire = lignes.AsEnumerable().Count(Function(r) ValeurVue(r, "État") = L("Actif", "Active") AndAlso Jour(ValeurVue(r, "Prochain versement")) >= Date.Today AndAlso Jour(ValeurVue(r, "Prochain versement")) <= Date.Today.AddDays(30))
            Case "Cartes de crédit"
                ' Purchases this month compare the year and month of the purchase date with today;
                ' the MinValue test drops rows whose date could not be read.
                principal = lignes.AsEnumerable().Count(Function(r) Jour(ValeurVue(r, "Date")) <> Date.MinValue AndAlso Jour(ValeurVue(r, "Date")).Year = Date.Today.Year AndAlso Jour(ValeurVue(r, "Date")).Month = Date.Today.Month)
                ' Cards used counts distinct non-empty card names, as resolved by NomCompte,
                ' compared without regard to case.
                secondaire = lignes.Select(Function(r) ValeurVue(r, "Carte")).Where(Function(carte) carte.Length > 0).Distinct(StringComparer.CurrentCultureIgnoreCase).Count()
                ' The stored French code is compared directly, because Actualiser copies the card
                ' status into the grid untranslated.
                tertiaire = lignes.AsEnumerable().Count(Function(r) ValeurVue(r, "Statut") = "Comptabilisé")
            Case "Crédits et dettes"
                ' "Capital restant" is written with "N2" in the current culture. Nombre falls back
                ' to the current culture, so it reads it back. Unparseable text gives 0 and counts
                ' as paid off.
                principal = lignes.AsEnumerable().Count(Function(r) Nombre(ValeurVue(r, "Capital restant")) > 0D)
                secondaire = lignes.AsEnumerable().Count(Function(r) Nombre(ValeurVue(r, "Capital restant")) <= 0D)
                ' Loans due within 30 days are judged on the next due date alone, whether or not
                ' the loan is paid off.
                tertiaire = lignes.AsEnumerable().Count(Function(r) Jour(ValeurVue(r, "Prochaine date")) >= Date.Today AndAlso Jour(ValeurVue(r, "Prochaine date")) <= Date.Today.AddDays(30))
        End Select
        ' All four values are formatted with N0 in the current culture.
        indicateursPro.MettreAJour({lignes.Count.ToString("N0"), principal.ToString("N0"), secondaire.ToString("N0"), tertiaire.ToString("N0")})
    End Sub

    ''' <summary>
    ''' Display title for the dialog header and the exports; a title outside the four known ones is
    ''' returned unchanged.
    ''' </summary>
    Private Function TitreRubrique() As String
        Select Case rubrique.Titre
            Case "Tous mes revenus" : Return L("Tous mes revenus", "All income")
            Case "Revenus réguliers" : Return L("Revenus réguliers", "Recurring income")
            Case "Cartes de crédit" : Return L("Cartes de crédit", "Credit cards")
            Case "Crédits et dettes" : Return L("Crédits et dettes", "Loans and debts")
            Case Else : Return rubrique.Titre
        End Select
    End Function

    ''' <summary>
    ''' Translates both edit-form field names and grid column names, which is why several French
    ''' aliases, such as "Répétition" and "Périodicité", share one English label. An unknown name is
    ''' returned as is, so a new field shows its French name in English mode until it is added here.
    ''' </summary>
    Private Function EtiquetteChamp(nom As String) As String
        If Not anglais Then Return nom
        Select Case nom
            Case "Personne" : Return "Person"
            Case "Source du revenu", "Source" : Return "Income source"
            Case "Type de revenu" : Return "Income type"
            Case "Montant net" : Return "Net amount"
            Case "Montant brut" : Return "Gross amount"
            Case "Montant" : Return "Amount"
            Case "Date prévue" : Return "Expected date"
            Case "Date encaissée" : Return "Received date"
            Case "Compte de réception" : Return "Receiving account"
            Case "Répétition", "Périodicité" : Return "Frequency"
            Case "Notes" : Return "Notes"
            Case "Compte" : Return "Account"
            Case "Date du prochain versement", "Prochain versement" : Return "Next payment date"
            Case "Date de fin" : Return "End date"
            Case "État", "Statut" : Return "Status"
            Case "Carte" : Return "Credit card"
            Case "Compte associé" : Return "Linked account"
            ' The key uses a typographic apostrophe, as does every use of "Date de l’achat" in
            ' this class; a straight apostrophe would not match.
            Case "Date de l’achat" : Return "Purchase date"
            Case "Commerçant" : Return "Merchant"
            Case "Date du relevé", "Relevé" : Return "Statement date"
            Case "Date de prélèvement" : Return "Debit date"
            Case "Justificatif" : Return "Receipt / supporting file"
            Case "Organisme" : Return "Lender"
            Case "Nature de la dette", "Dette" : Return "Loan / debt description"
            Case "Capital initial" : Return "Original principal"
            Case "Capital restant" : Return "Outstanding principal"
            Case "Taux annuel (%)" : Return "Annual interest rate (%)"
            Case "Mensualité" : Return "Monthly instalment"
            Case "Date de début" : Return "Start date"
            Case "Prochaine échéance", "Prochaine date" : Return "Next due date"
            Case "Document" : Return "Document"
            Case "Montant payé" : Return "Amount paid"
            Case "Date" : Return "Date"
            Case Else : Return nom
        End Select
    End Function

    ''' <summary>
    ''' A missing dictionary, a missing key and a null value all come back as an empty string, which
    ''' callers treat as "not filled". Key matching follows the dictionary's own comparer.
    ''' </summary>
    Private Shared Function Valeur(d As Dictionary(Of String, String), nom As String) As String
        Dim r As String = Nothing
        Return If(d IsNot Nothing AndAlso d.TryGetValue(nom, r), If(r, ""), "")
    End Function

    Private Shared Function Nombre(raw As String) As Decimal
        Dim montant As Decimal
        ' Plain invariant text without group separators is read first, as amounts are stored.
        ' Otherwise the first culture that parses wins, in this order: current, fr-CH, invariant.
        ' Empty or unparseable text returns 0, which every caller's "> 0" check then treats as missing.
        If Decimal.TryParse(raw, NumberStyles.Number And Not NumberStyles.AllowThousands, CultureInfo.InvariantCulture, montant) Then Return montant
        ' NumberStyles.Number accepts a sign, surrounding whitespace, a decimal separator and
        ' group separators, so text written with ToString("N2") in a culture reads back through
        ' that same culture.
        For Each culture In New CultureInfo() {CultureInfo.CurrentCulture, CultureInfo.GetCultureInfo("fr-CH"), CultureInfo.InvariantCulture}
            If Decimal.TryParse(raw, NumberStyles.Number, culture, montant) Then Return montant
        Next
        Return 0D
    End Function

    ''' <summary>
    ''' Tries the current culture, then fr-CH, then invariant, and keeps only the date part.
    ''' Date.MinValue is the class-wide marker for a missing or unreadable date: the edit form
    ''' unchecks its picker, validation refuses it where a date is required, and the 30-day windows
    ''' exclude it.
    ''' </summary>
    Private Shared Function Jour(raw As String) As Date
        Dim dt As Date
        If Date.TryParse(raw, CultureInfo.CurrentCulture, DateTimeStyles.None, dt) Then Return dt.Date
        If Date.TryParse(raw, CultureInfo.GetCultureInfo("fr-CH"), DateTimeStyles.None, dt) Then Return dt.Date
        If Date.TryParse(raw, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then Return dt.Date
        Return Date.MinValue
    End Function

    ''' <summary>
    ''' Every action button is built here, with a width equal to the larger of 154 and the measured
    ''' text width plus 58. The click wrapper catches any exception and shows its message, so action
    ''' methods refuse an operation simply by throwing InvalidOperationException with a localised
    ''' text. In the edit dialog this also keeps the form open, because DialogResult is set only
    ''' after all checks pass.
    ''' </summary>
    Private Function Bouton(titre As String, traitement As Action, Optional secondaire As Boolean = False) As Button
        Dim b As New Button With {.Text = titre, .Height = 46, .Font = New Font("Segoe UI", 10, FontStyle.Bold), .FlatStyle = FlatStyle.Flat, .BackColor = If(secondaire, Color.White, bleu), .ForeColor = If(secondaire, bleu, Color.White), .TextAlign = ContentAlignment.MiddleCenter, .Margin = New Padding(0, 2, 9, 5), .Cursor = Cursors.Hand}
        b.Width = Math.Max(154, TextRenderer.MeasureText(titre, b.Font).Width + 58)
        b.FlatAppearance.BorderColor = bleu
        AddHandler b.Click, Sub()
                                Try
                                    traitement()
                                Catch ex As Exception
                                    MessageBox.Show(If(anglais, New Traductions().T(ex.Message, "en"), ex.Message), L("Opération impossible", "Operation could not be completed"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End Try
                            End Sub
        Return b
    End Function

    ''' <summary>
    ''' Appends to the action bar in call order, which is therefore the order on screen.
    ''' </summary>
    Private Sub AjouterBouton(fr As String, en As String, act As Action, Optional secondaire As Boolean = False)
        barre.Controls.Add(Bouton(L(fr, en), act, secondaire))
    End Sub

    ''' <summary>
    ''' Adds the four common buttons, then the section's actions and navigation shortcuts, then the
    ''' two exports, and sets the hint text that Actualiser later extends with the record count.
    ''' </summary>
    Private Sub CreerBoutons()
        AjouterBouton("Nouveau", "New", Sub() Editer(Nothing))
        AjouterBouton("Modifier", "Edit", AddressOf Modifier, True)
        AjouterBouton("Dupliquer", "Duplicate", AddressOf Dupliquer, True)
        AjouterBouton("Supprimer", "Delete", AddressOf Supprimer, True)
        Select Case rubrique.Titre
            Case "Tous mes revenus"
                AjouterBouton("Encaisser le revenu", "Receive income", AddressOf Encaisser)
                ' Navigation buttons pass French section titles to the callback whatever the
                ' display language.
                AjouterBouton("Revenus réguliers", "Recurring income", Sub() naviguer.Invoke("Revenus réguliers"), True)
                AjouterBouton("Mes comptes", "My accounts", Sub() naviguer.Invoke("Mes comptes"), True)
                AjouterBouton("Aide des revenus", "Income help", AddressOf OuvrirAideRevenus, True)
                indication.Text = L("Un revenu n'est crédité au compte qu'après confirmation de son encaissement.", "Income is credited to an account only after you confirm receipt.")
            Case "Revenus réguliers"
                AjouterBouton("Générer le prochain revenu", "Generate next income", AddressOf GenererRevenu)
                AjouterBouton("Tous mes revenus", "All income", Sub() naviguer.Invoke("Tous mes revenus"), True)
                AjouterBouton("Mes comptes", "My accounts", Sub() naviguer.Invoke("Mes comptes"), True)
                AjouterBouton("Aide des revenus réguliers", "Recurring income help", AddressOf OuvrirAideRevenusReguliers, True)
                indication.Text = L("Générez l'échéance pour créer une fiche dans Tous mes revenus. Aucun crédit bancaire avant encaissement.", "Generate the instalment to create a record in All income. No bank credit until receipt.")
            Case "Cartes de crédit"
                AjouterBouton("Comptabiliser l'achat", "Post card purchase", AddressOf ComptabiliserCarte)
                AjouterBouton("Annuler l'achat", "Reverse purchase", AddressOf AnnulerCarte, True)
                AjouterBouton("Régler la carte", "Pay card balance", AddressOf ReglerCarte, True)
                AjouterBouton("Mes comptes", "My accounts", Sub() naviguer.Invoke("Mes comptes"), True)
                AjouterBouton("Aide des cartes", "Card help", AddressOf OuvrirAideCartes, True)
                indication.Text = L("Créez un compte distinct pour la carte. L'achat débite la carte ; son règlement est un transfert entre comptes, pas une seconde dépense.", "Use a separate card account. Purchases debit the card; paying it transfers money between accounts, not a second expense.")
            Case "Crédits et dettes"
                AjouterBouton("Enregistrer mensualité", "Record instalment", AddressOf Mensualite)
                AjouterBouton("Annuler dernière mensualité", "Reverse last instalment", AddressOf AnnulerMensualite, True)
                AjouterBouton("Mouvements de comptes", "Account transactions", Sub() naviguer.Invoke("Mouvements de comptes"), True)
                AjouterBouton("Mes comptes", "My accounts", Sub() naviguer.Invoke("Mes comptes"), True)
                AjouterBouton("Aide des crédits", "Loans and debts help", AddressOf OuvrirAideCredits, True)
                indication.Text = L("Chaque mensualité saisie est considérée comme du capital remboursé. Intérêts et frais sont à suivre à part ; aucun ordre bancaire réel.", "Each posted instalment reduces tracked principal. Track interest and fees separately; no actual bank payment.")
        End Select
        AjouterBouton("PDF", "PDF", Sub() Exporter(False), True)
        AjouterBouton("Excel", "Excel", Sub() Exporter(True), True)
        ' Runs once after all buttons exist, because the resize handlers fire only on later size
        ' changes.
        AgencementActions.Ajuster(barre, disposition, 0, 92)
    End Sub

    ''' <summary>
    ''' Opens the help centre on the income topic as a modal dialog owned by the containing form;
    ''' the three other help methods below differ only in the topic title.
    ''' </summary>
    Private Sub OuvrirAideRevenus()
        Using dialogue As New CentreAide(If(anglais, "en", "fr"), "Tous mes revenus", True)
            dialogue.ShowDialog(FindForm())
        End Using
    End Sub

    Private Sub OuvrirAideRevenusReguliers()
        Using dialogue As New CentreAide(If(anglais, "en", "fr"), "Revenus réguliers", True)
            dialogue.ShowDialog(FindForm())
        End Using
    End Sub

    Private Sub OuvrirAideCartes()
        Using dialogue As New CentreAide(If(anglais, "en", "fr"), "Cartes de crédit", True)
            dialogue.ShowDialog(FindForm())
        End Using
    End Sub

    Private Sub OuvrirAideCredits()
        Using dialogue As New CentreAide(If(anglais, "en", "fr"), "Crédits et dettes", True)
            dialogue.ShowDialog(FindForm())
        End Using
    End Sub

    ''' <summary>
    ''' Reads every record of the section from the store on each call; Selection and Actualiser both
    ''' rely on it, so no record objects are kept between refreshes.
    ''' </summary>
    Private Function Fiches() As List(Of FicheLocale)
        Return depot.Lire(rubrique.Titre)
    End Function
    ''' <summary>
    ''' Maps the current grid row back to a stored record through the hidden ID column, re-reading
    ''' the store so the caller acts on current values rather than on grid text. Throws when no row
    ''' is current or when the record has disappeared since the last refresh.
    ''' </summary>
    Private Function Selection() As FicheLocale
        If grille.CurrentRow Is Nothing OrElse grille.CurrentRow.IsNewRow Then Throw New InvalidOperationException(L("Sélectionnez une ligne.", "Select a row."))
        Dim id = Convert.ToInt64(grille.CurrentRow.Cells("ID").Value, CultureInfo.InvariantCulture)
        Dim ligne = Fiches().FirstOrDefault(Function(f) f.Id = id)
        If ligne Is Nothing Then Throw New InvalidOperationException(L("Fiche introuvable. Actualisez la liste.", "Record not found. Refresh the list."))
        Return ligne
    End Function
    ''' <summary>
    ''' Rebuilds the grid from scratch: a Long ID column, then one text column per entry of
    ''' rubrique.Colonnes, skipping duplicates. Each cell starts as the stored value of the same
    ''' name and is then remapped per section from the stored field it displays; columns that are
    ''' not remapped keep that default. Setting a new DataSource loses the previous filter, so
    ''' Filtrer is re-applied at the end.
    ''' </summary>
    Private Sub Actualiser()
        Dim source = Fiches()
        Dim t As New DataTable : t.Columns.Add("ID", GetType(Long))
        For Each c In rubrique.Colonnes
            If Not t.Columns.Contains(c) Then t.Columns.Add(c)
        Next
        For Each f In source
            Dim r = t.NewRow() : r("ID") = f.Id
            Dim v = f.Valeurs
            For Each c In rubrique.Colonnes
                Dim value = Valeur(v, c)
                Select Case rubrique.Titre
                    Case "Tous mes revenus"
                        Select Case c
                            ' The date shown is the received date when it is set, otherwise the
                            ' expected date.
                            Case "Date" : value = Valeur(v, "Date encaissée") : If value.Length = 0 Then value = Valeur(v, "Date prévue")
                            Case "Personne" : value = Valeur(v, "Personne")
                            Case "Source" : value = Valeur(v, "Source du revenu")
                            Case "Montant" : value = Valeur(v, "Montant net")
                            ' Account fields hold an account id as text; NomCompte turns it into
                            ' the account name for display.
                            Case "Compte" : value = NomCompte(Valeur(v, "Compte de réception"))
                            Case "Statut"
                                ' The status is derived, not stored. With ResteFiche giving the
                                ' amount still to receive, zero or less shows Received, anything
                                ' below the net amount shows Partially received, and anything else
                                ' shows Scheduled. Example: a net of 1000 with 400 left shows
                                ' Partially received, and 1000 left shows Scheduled. One
                                ' BanqueLocale is opened per row.
                                Using banque As New BanqueLocale(depot.Chemin)
                                    Dim reste = banque.ResteFiche("Tous mes revenus", f.Id)
                                    value = If(reste <= 0D, L("Encaissé", "Received"), If(reste < Nombre(Valeur(v, "Montant net")), L("Partiellement encaissé", "Partially received"), L("Prévu", "Scheduled")))
                                End Using
                        End Select
                    Case "Revenus réguliers"
                        Select Case c
                            Case "Source" : value = Valeur(v, "Source")
                            Case "Personne" : value = Valeur(v, "Personne")
                            Case "Montant" : value = Valeur(v, "Montant")
                            Case "Prochain versement" : value = Valeur(v, "Date du prochain versement")
                            Case "Périodicité"
                                ' Frequency and state are translated for display only; the stored
                                ' French codes stay unchanged.
                                If anglais Then value = TraduirePeriodicite(value)
                            Case "État"
                                If anglais Then
                                    value = If(value = "Actif", "Active", If(value = "En pause", "Paused", If(value = "Clôturé", "Closed", value)))
                                End If
                        End Select
                    Case "Cartes de crédit"
                        ' Card columns are copied as stored, apart from the account name, so dates
                        ' and status codes appear untranslated in the grid.
                        If c = "Commerçant" Then value = Valeur(v, "Commerçant")
                        If c = "Montant" Then value = Valeur(v, "Montant")
                        If c = "Date" Then value = Valeur(v, "Date de l’achat")
                        If c = "Carte" Then value = NomCompte(Valeur(v, "Carte"))
                        If c = "Relevé" Then value = Valeur(v, "Date du relevé")
                        If c = "Statut" Then value = Valeur(v, "Statut")
                    Case "Crédits et dettes"
                        Select Case c
                            Case "Dette" : value = Valeur(v, "Nature de la dette")
                            Case "Organisme" : value = Valeur(v, "Organisme")
                            Case "Capital restant"
                                Using banque As New BanqueLocale(depot.Chemin)
                                    ' Outstanding principal is the original principal minus all
                                    ' payments BanqueLocale reports, floored at zero. Example:
                                    ' 10000 with 2500 paid shows 7500 formatted as N2 in the
                                    ' current culture, and an overpayment shows 0.00.
                                    Dim restant = Math.Max(0D, Nombre(Valeur(v, "Capital initial")) - banque.VersementsCredit(f.Id))
                                    value = restant.ToString("N2")
                                End Using
                            Case "Mensualité" : value = Valeur(v, "Mensualité")
                            Case "Prochaine date" : value = Valeur(v, "Prochaine échéance")
                        End Select
                End Select
                r(c) = value
            Next
            t.Rows.Add(r)
        Next
        grille.DataSource = t
        ' The ID column stays in the table for Selection but is hidden from the user.
        If grille.Columns.Contains("ID") Then grille.Columns("ID").Visible = False

        ' L’anglais change les libellés uniquement : aucune donnée métier n’est déplacée.
        For Each colonne As DataGridViewColumn In grille.Columns
            colonne.HeaderText = EtiquetteChamp(colonne.Name)
        Next
        Filtrer()
        ' Only the text before the first "  |  " separator is kept, so repeated refreshes replace
        ' the count instead of appending another. The count is the number of stored records, not
        ' the number of rows left visible by the search.
        indication.Text = indication.Text.Split(New String() {"  |  "}, StringSplitOptions.None)(0) & "  |  " & source.Count.ToString(CultureInfo.InvariantCulture) & " " & L("fiches", "records")
    End Sub
    ''' <summary>
    ''' Display-only translation of stored frequency codes; unknown codes, including an empty one,
    ''' pass through.
    ''' </summary>
    Private Shared Function TraduirePeriodicite(codeFr As String) As String
        Select Case codeFr
            Case "Une seule fois" : Return "Once"
            Case "Chaque semaine" : Return "Every week"
            Case "Chaque mois" : Return "Every month"
            Case "Tous les 3 mois" : Return "Every 3 months"
            Case "Tous les 6 mois" : Return "Every 6 months"
            Case "Chaque année" : Return "Every year"
            Case Else : Return codeFr
        End Select
    End Function

    ''' <summary>
    ''' Non-numeric text is returned as is. A numeric id is looked up among the accounts, and the
    ''' Key &gt; 0 test sends an unknown id back as its raw text. Each call opens its own
    ''' BanqueLocale.
    ''' </summary>
    Private Function NomCompte(raw As String) As String
        Dim identifiant As Long
        If Not Long.TryParse(raw, identifiant) Then Return raw
        Using banque As New BanqueLocale(depot.Chemin)
            Dim compte = banque.ListeComptes(False).FirstOrDefault(Function(x) x.Key = identifiant)
            Return If(compte.Key > 0, compte.Value, raw)
        End Using
    End Function

    ''' <summary>
    ''' Builds a DataView RowFilter that ORs a LIKE test over every column except ID, each converted
    ''' to text, so the search matches in any column. An empty search clears the filter, and the
    ''' tiles are recomputed after every change.
    ''' </summary>
    Private Sub Filtrer()
        Dim vue = TryCast(grille.DataSource, DataTable)?.DefaultView
        If vue Is Nothing Then Exit Sub
        ' Escapes the search text for the RowFilter expression language: quotes are doubled, and
        ' "[", "%" and "*" are wrapped in brackets so they match literally instead of acting as
        ' wildcards. Example: "50%" becomes "50[%]" inside the '%…%' pattern.
        Dim valeur = recherche.Text.Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
        If valeur.Length = 0 Then
            vue.RowFilter = ""
        Else
            Dim conditions As New List(Of String)
            For Each column As DataColumn In vue.Table.Columns
                ' Column names are bracketed with "]" doubled, so names with spaces, accents or
                ' parentheses, such as "Taux annuel (%)", are valid in the expression.
                If column.ColumnName <> "ID" Then conditions.Add("Convert([" & column.ColumnName.Replace("]", "]]") & "], 'System.String') LIKE '%" & valeur & "%'")
            Next
            vue.RowFilter = String.Join(" OR ", conditions)
        End If
        ActualiserIndicateursPro(vue)
    End Sub
    Private Sub Modifier()
        Editer(Selection())
    End Sub
    ''' <summary>
    ''' Opens the editor for a new record, pre-filled with a copy of the selected values minus the
    ''' fields that tie a record to bank postings or to a recurring rule, so the copy starts
    ''' unposted and unlinked. For income, the received date is also dropped, so the copy is not
    ''' shown as received.
    ''' </summary>
    Private Sub Dupliquer()
        Dim f = Selection()
        ' The copy compares keys without case, whatever the source dictionary's comparer, so the
        ' Remove calls match any casing.
        Dim v As New Dictionary(Of String, String)(f.Valeurs, StringComparer.OrdinalIgnoreCase)
        v.Remove("Mouvement bancaire ID") : v.Remove("Statut") : v.Remove("Source régulière ID") : v.Remove("Échéance régulière")
        If rubrique.Titre = "Tous mes revenus" Then v.Remove("Date encaissée")
        Editer(Nothing, v)
    End Sub
    ''' <summary>
    ''' Shows the dependency preview (linked records, bank entries, their types) before asking.
    ''' Deletion and linked cleanup are left to SuppressionLiee.Executer, and the grid is rebuilt
    ''' only when the user confirms.
    ''' </summary>
    Private Sub Supprimer()
        Dim fiche = Selection()
        Dim rapport = SuppressionLiee.Apercu(depot.Chemin, rubrique.Titre, fiche.Id)
        If MessageBox.Show(L("Supprimer définitivement la fiche et toutes ses données liées ?", "Permanently delete this record and its linked data?") & Environment.NewLine &
                           L("Fiches dépendantes : ", "Dependent records: ") & rapport.Dependances.ToString(CultureInfo.InvariantCulture) & Environment.NewLine &
                           L("Écritures bancaires : ", "Bank transactions: ") & rapport.Mouvements.ToString(CultureInfo.InvariantCulture) & Environment.NewLine & rapport.TypesDependants & Environment.NewLine &
                           L("Cette suppression est irréversible et les soldes seront recalculés.", "This cannot be undone and account balances will be recalculated."), "Paiements Pro",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
            SuppressionLiee.Executer(depot.Chemin, rubrique.Titre, fiche.Id) : Actualiser()
        End If
    End Sub
    ''' <summary>
    ''' Field-name tests that Editer uses to pick an input control. Contains is case-sensitive here,
    ''' so only the lower-case spellings match.
    ''' </summary>
    Private Function ChampDate(nom As String) As Boolean
        Return nom.StartsWith("Date", StringComparison.OrdinalIgnoreCase) OrElse nom.Contains("échéance") OrElse nom.Contains("renouvellement")
    End Function
    ''' <summary>
    ''' Any name containing one of these words gets a two-decimal numeric box, the interest rate
    ''' field included.
    ''' </summary>
    Private Function ChampArgent(nom As String) As Boolean
        Return nom.Contains("Montant") OrElse nom.Contains("Capital") OrElse nom.Contains("Mensualité") OrElse nom.Contains("Taux")
    End Function
    ''' <summary>
    ''' Exact names only; these fields store an account id.
    ''' </summary>
    Private Function ChampCompte(nom As String) As Boolean
        Return nom = "Compte de réception" OrElse nom = "Compte" OrElse nom = "Compte associé" OrElse nom = "Carte"
    End Function

    ''' <summary>
    ''' Shared editor for new, duplicated and existing records. Values come from the record, from
    ''' valeursInitiales when creating, or from an empty dictionary. For an existing record, it
    ''' first decides whether bank activity locks key fields: a posted card purchase, any recorded
    ''' loan instalment, or income whose remaining amount is below its net amount. It then builds
    ''' one labelled input per field of rubrique.Champs, validates on save, writes the merged
    ''' dictionary through depot.Enregistrer and refreshes.
    ''' </summary>
    Private Sub Editer(fiche As FicheLocale, Optional valeursInitiales As Dictionary(Of String, String) = Nothing)
        Dim v = If(fiche Is Nothing, valeursInitiales, fiche.Valeurs)
        If v Is Nothing Then v = New Dictionary(Of String, String)
        Dim operationsVerrouillees As Boolean = False
        If fiche IsNot Nothing Then
            Using banque As New BanqueLocale(depot.Chemin)
                If rubrique.Titre = "Cartes de crédit" Then operationsVerrouillees = banque.AchatCarteComptabilise(fiche.Id)
                If rubrique.Titre = "Crédits et dettes" Then operationsVerrouillees = banque.VersementsCredit(fiche.Id) > 0D
                ' Example: a net of 1000 with 1000 still to receive stays unlocked, while 600
                ' still to receive means a receipt exists, so the net amount is locked.
                If rubrique.Titre = "Tous mes revenus" Then operationsVerrouillees = banque.ResteFiche("Tous mes revenus", fiche.Id) < Nombre(Valeur(fiche.Valeurs, "Montant net"))
            End Using
        End If
        ' Dialog and label-column widths are set per section; the last fallback values apply only
        ' to titles the constructor already refuses.
        Dim dialogue As New Form With {
            .Text = L("Saisie", "Edit") & " — " & TitreRubrique(), .StartPosition = FormStartPosition.CenterParent,
            .ClientSize = New Size(If(rubrique.Titre = "Tous mes revenus", 950, If(rubrique.Titre = "Revenus réguliers", 940, If(rubrique.Titre = "Cartes de crédit", 980, If(rubrique.Titre = "Crédits et dettes", 1000, 850)))), 730),
            .MinimumSize = New Size(If(rubrique.Titre = "Tous mes revenus", 800, If(rubrique.Titre = "Revenus réguliers", 800, If(rubrique.Titre = "Cartes de crédit", 860, If(rubrique.Titre = "Crédits et dettes", 850, 720)))), 580), .Font = New Font("Segoe UI", 10.8!),
            .AutoScaleMode = AutoScaleMode.Dpi, .FormBorderStyle = FormBorderStyle.Sizable
        }
        Using dialogue
            Dim disposition As New TableLayoutPanel With {.Dock = DockStyle.Fill, .RowCount = 3, .ColumnCount = 1, .Padding = New Padding(22, 12, 22, 16)}
            disposition.RowStyles.Add(New RowStyle(SizeType.Absolute, 56)) : disposition.RowStyles.Add(New RowStyle(SizeType.Percent, 100)) : disposition.RowStyles.Add(New RowStyle(SizeType.Absolute, 80))
            dialogue.Controls.Add(disposition)
            disposition.Controls.Add(New Label With {.Text = TitreRubrique(), .Font = New Font("Segoe UI", 19, FontStyle.Bold), .ForeColor = bleu, .Dock = DockStyle.Fill}, 0, 0)

            Dim formulaire As New TableLayoutPanel With {.AutoScroll = True, .Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = rubrique.Champs.Length, .Padding = New Padding(8, 5, 12, 8)}
            formulaire.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, If(rubrique.Titre = "Tous mes revenus", 360, If(rubrique.Titre = "Revenus réguliers", 345, If(rubrique.Titre = "Cartes de crédit", 380, If(rubrique.Titre = "Crédits et dettes", 360, 275)))))) : formulaire.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            disposition.Controls.Add(formulaire, 0, 1)
            ' Maps each field name to its input control. Reading values back at save time depends
            ' on the control's type, so each branch below fixes how its field is stored.
            Dim champs As New Dictionary(Of String, Control)(StringComparer.OrdinalIgnoreCase)
            For ligne = 0 To rubrique.Champs.Length - 1
                Dim nom = rubrique.Champs(ligne) : formulaire.RowStyles.Add(New RowStyle(SizeType.Absolute, 64))
                formulaire.Controls.Add(New Label With {.Text = EtiquetteChamp(nom), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Segoe UI", 10.5!, FontStyle.Bold)}, 0, ligne)
                Dim saisie As Control
                ' Branch order matters: account fields are tested first, and the loan's "Capital
                ' restant" is caught before ChampArgent, which would otherwise match it through
                ' "Capital" and make it editable.
                If ChampCompte(nom) Then
                    Dim combo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
                    ' Item 0 is a placeholder with id 0. Saving without choosing stores "0", which
                    ' card validation refuses and income generation treats as no account.
                    combo.Items.Add(New CompteOption(0, L("Choisir un compte", "Select an account")))
                    Using banque As New BanqueLocale(depot.Chemin)
                        For Each compte In banque.ListeComptes(False) : combo.Items.Add(New CompteOption(compte.Key, compte.Value)) : Next
                    End Using
                    combo.SelectedIndex = 0
                    Dim identifiant As Long
                    ' A stored id that matches no listed account leaves the placeholder selected.
                    If Long.TryParse(Valeur(v, nom), identifiant) Then
                        For i = 0 To combo.Items.Count - 1
                            If DirectCast(combo.Items(i), CompteOption).Id = identifiant Then combo.SelectedIndex = i : Exit For
                        Next
                    End If
                    saisie = combo
                ElseIf nom = "Capital restant" AndAlso rubrique.Titre = "Crédits et dettes" Then
                    ' Read-only, because its text is computed further down from the original
                    ' principal rather than typed.
                    Dim resteCapital As New TextBox With {.Dock = DockStyle.Fill, .ReadOnly = True, .BackColor = Color.FromArgb(240, 245, 252)}
                    saisie = resteCapital
                ElseIf ChampArgent(nom) Then
                    Dim montant As New NumericUpDown With {.Dock = DockStyle.Fill, .DecimalPlaces = 2, .Minimum = 0, .Maximum = 999999999, .ThousandsSeparator = True}
                    ' Stored text is parsed with Nombre and clamped to the control's range, so
                    ' empty or unreadable text shows 0.
                    montant.Value = Math.Max(0D, Math.Min(montant.Maximum, Nombre(Valeur(v, nom))))
                    saisie = montant
                ElseIf ChampDate(nom) Then
                    ' The check box means "has a date": unchecked is saved as an empty string,
                    ' checked as yyyy-MM-dd.
                    Dim [date] As New DateTimePicker With {.Dock = DockStyle.Fill, .Format = DateTimePickerFormat.Short, .ShowCheckBox = True}
                    Dim dt = Jour(Valeur(v, nom))
                    [date].Checked = dt <> Date.MinValue
                    If [date].Checked Then [date].Value = dt
                    saisie = [date]
                ElseIf nom = "Périodicité" AndAlso rubrique.Titre = "Revenus réguliers" Then
                    Dim combo As New ComboBox With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList}
                    ' Recurring rules get a placeholder with an empty code and no one-off option.
                    ' The search starts at index 1, so an empty stored value stays on the
                    ' placeholder, which validation then refuses.
                    combo.Items.Add(New FrequenceOption("", L("Choisir une périodicité", "Select a frequency")))
                    For Each code In {"Chaque semaine", "Chaque mois", "Tous les 3 mois", "Tous les 6 mois", "Chaque année"}
                        combo.Items.Add(New FrequenceOption(code, If(anglais, TraduirePeriodicite(code), code)))
                    Next
                    combo.SelectedIndex = 0
                    For i = 1 To combo.Items.Count - 1
                        If DirectCast(combo.Items(i), FrequenceOption).Code = Valeur(v, nom) Then combo.SelectedIndex = i : Exit For
                    Next
                    saisie = combo
                ElseIf nom = "État" AndAlso rubrique.Titre = "Revenus réguliers" Then
                    Dim combo As New ComboBox With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList}
                    ' A rule's state can only be active, paused or closed; any other stored state
                    ' falls back to the first entry, Active.
                    combo.Items.Add(New FrequenceOption("Actif", L("Actif", "Active"))) : combo.Items.Add(New FrequenceOption("En pause", L("En pause", "Paused"))) : combo.Items.Add(New FrequenceOption("Clôturé", L("Clôturé", "Closed"))) : combo.SelectedIndex = 0
                    For i = 0 To combo.Items.Count - 1
                        If DirectCast(combo.Items(i), FrequenceOption).Code = Valeur(v, nom) Then combo.SelectedIndex = i : Exit For
                    Next
                    saisie = combo
                ElseIf nom = "Périodicité" OrElse nom = "Répétition" Then
                    Dim combo As New ComboBox With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList}
                    ' Frequency fields of other sections include the one-off option, which is also
                    ' the default for an empty value.
                    For Each code In {"Une seule fois", "Chaque semaine", "Chaque mois", "Tous les 3 mois", "Tous les 6 mois", "Chaque année"}
                        combo.Items.Add(New FrequenceOption(code, If(anglais, TraduirePeriodicite(code), code)))
                    Next
                    combo.SelectedIndex = 0
                    For i = 0 To combo.Items.Count - 1
                        If DirectCast(combo.Items(i), FrequenceOption).Code = Valeur(v, nom) Then combo.SelectedIndex = i : Exit For
                    Next
                    saisie = combo
                ElseIf nom = "Statut" AndAlso rubrique.Titre = "Cartes de crédit" Then
                    ' Champ automatique : jamais modifiable à la main pour éviter
                    ' une incohérence entre la fiche et le journal du compte de carte.
                    Dim statutAchat = Valeur(v, nom)
                    If nom = "Statut" AndAlso rubrique.Titre = "Cartes de crédit" AndAlso statutAchat.Length = 0 Then statutAchat = "Prévu"
                    ' The box only displays the status. On save, both readers take the stored
                    ' value, or "Prévu", instead of this text, so the English display label never
                    ' reaches storage.
                    Dim statutCarte As New TextBox With {.Dock = DockStyle.Fill}
                    statutCarte.Text = If(anglais, StatutAfficheAnglais(statutAchat), statutAchat)
                    statutCarte.ReadOnly = True
                    statutCarte.BackColor = Color.FromArgb(240, 245, 252)
                    saisie = statutCarte
                ElseIf nom = "Statut" OrElse nom = "État" Then
                    Dim combo As New ComboBox With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList}
                    ' A stored status outside this list is shown as the first entry, and saving
                    ' the form writes that entry back.
                    For Each code In {"Prévu", "En attente", "Comptabilisé", "Annulé", "Clôturé"}
                        combo.Items.Add(New FrequenceOption(code, If(anglais, StatutAfficheAnglais(code), code)))
                    Next
                    combo.SelectedIndex = 0
                    For i = 0 To combo.Items.Count - 1
                        If DirectCast(combo.Items(i), FrequenceOption).Code = Valeur(v, nom) Then combo.SelectedIndex = i : Exit For
                    Next
                    saisie = combo
                Else
                    saisie = New TextBox With {.Dock = DockStyle.Fill, .Text = Valeur(v, nom)}
                End If
                saisie.Margin = New Padding(2, 10, 2, 10)
                champs(nom) = saisie
                formulaire.Controls.Add(saisie, 1, ligne)
            Next

            ' Loans show outstanding principal live: existing instalments are read once, then each
            ' change of the original principal recomputes the read-only box. Both field names must
            ' be in rubrique.Champs, because the dictionary indexer throws for a missing key.
            If rubrique.Titre = "Crédits et dettes" Then
                Dim nouveauCapital = TryCast(champs("Capital initial"), NumericUpDown)
                Dim resteCapital = TryCast(champs("Capital restant"), TextBox)
                Dim versementsExistants As Decimal = 0D
                If fiche IsNot Nothing Then
                    Using banque As New BanqueLocale(depot.Chemin)
                        versementsExistants = banque.VersementsCredit(fiche.Id)
                    End Using
                End If

                If nouveauCapital IsNot Nothing AndAlso resteCapital IsNot Nothing Then
                    ' Example: a principal of 10000 with 2500 already paid shows 7500.00, and
                    ' lowering the principal to 2000 shows 0.00. The text is saved as displayed,
                    ' in the current culture.
                    Dim recalculerResteCapital = Sub() resteCapital.Text = Math.Max(0D, nouveauCapital.Value - versementsExistants).ToString("N2", CultureInfo.CurrentCulture)
                    AddHandler nouveauCapital.ValueChanged, Sub() recalculerResteCapital()
                    recalculerResteCapital()
                End If
            End If

            Dim boutons As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False}
            ' Save runs the same conversion and checks as the code after ShowDialog, but inside
            ' the click handler. A thrown exception is shown by Bouton and the dialog stays open
            ' for correction; DialogResult is set only once everything passes, which closes the
            ' form. The outer title test holds for every section the constructor accepts.
            Dim confirmer = Bouton(L("Enregistrer", "Save"), Sub()
                                                                    If rubrique.Titre = "Tous mes revenus" OrElse rubrique.Titre = "Revenus réguliers" OrElse rubrique.Titre = "Cartes de crédit" OrElse rubrique.Titre = "Crédits et dettes" Then
                                                                        Dim saisieExistante = New Dictionary(Of String, String)(v, StringComparer.OrdinalIgnoreCase)
                                                                        For Each paire In champs
                                                                            ' TextBoxes store trimmed text, except the card
                                                                            ' status, which keeps the stored code or "Prévu".
                                                                            If TypeOf paire.Value Is TextBox Then saisieExistante(paire.Key) = If(rubrique.Titre = "Cartes de crédit" AndAlso paire.Key = "Statut", If(Valeur(v, paire.Key) = "", "Prévu", Valeur(v, paire.Key)), DirectCast(paire.Value, TextBox).Text.Trim())
                                                                            If TypeOf paire.Value Is NumericUpDown Then saisieExistante(paire.Key) = DirectCast(paire.Value, NumericUpDown).Value.ToString(CultureInfo.InvariantCulture)
                                                                            If TypeOf paire.Value Is DateTimePicker Then
                                                                                Dim [date] = DirectCast(paire.Value, DateTimePicker)
                                                                                saisieExistante(paire.Key) = If(Not [date].Checked, "", [date].Value.Date.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))
                                                                            End If
                                                                            If TypeOf paire.Value Is ComboBox Then
                                                                                Dim combo = DirectCast(paire.Value, ComboBox)
                                                                                ' Combo items store their id or code, never the
                                                                                ' translated label.
                                                                                saisieExistante(paire.Key) = If(TypeOf combo.SelectedItem Is CompteOption, DirectCast(combo.SelectedItem, CompteOption).Id.ToString(CultureInfo.InvariantCulture), If(TypeOf combo.SelectedItem Is FrequenceOption, DirectCast(combo.SelectedItem, FrequenceOption).Code, Convert.ToString(combo.SelectedItem)))
                                                                            End If
                                                                        Next
                                                                        ValiderValeurs(saisieExistante)
                                                                        If rubrique.Titre = "Cartes de crédit" AndAlso operationsVerrouillees AndAlso fiche IsNot Nothing Then
                                                                            For Each champVerrouille In {"Carte", "Montant", "Date de l’achat"}
                                                                                ' A posted card purchase cannot change its card,
                                                                                ' amount or purchase date; these are compared as
                                                                                ' stored text.
                                                                                If Valeur(fiche.Valeurs, champVerrouille) <> Valeur(saisieExistante, champVerrouille) Then Throw New InvalidOperationException(L("Cet achat est déjà comptabilisé. Annulez l'écriture avant de changer sa carte, sa date ou son montant.", "This purchase is already posted. Reverse the entry before changing its account, date or amount."))
                                                                            Next
                                                                        End If
                                                                        ' For income with receipts, the net amount is
                                                                        ' compared as a number, so "1000" and "1000.00"
                                                                        ' count as unchanged.
                                                                        If rubrique.Titre = "Tous mes revenus" AndAlso operationsVerrouillees AndAlso fiche IsNot Nothing AndAlso Nombre(Valeur(fiche.Valeurs, "Montant net")) <> Nombre(Valeur(saisieExistante, "Montant net")) Then Throw New InvalidOperationException(L("Ce revenu possède déjà des encaissements. Annulez d'abord les écritures bancaires avant de changer son montant.", "This income already has receipts. Reverse its bank entries before changing the amount."))
                                                                        If rubrique.Titre = "Crédits et dettes" AndAlso operationsVerrouillees AndAlso fiche IsNot Nothing AndAlso Valeur(fiche.Valeurs, "Capital initial") <> Valeur(saisieExistante, "Capital initial") Then Throw New InvalidOperationException(L("Ce crédit possède déjà des mensualités. Annulez-les avant de changer son capital initial.", "This loan already has recorded instalments. Reverse them before changing the original principal."))
                                                                    End If
                                                                    dialogue.DialogResult = DialogResult.OK
                                                                End Sub)
            Dim annuler = Bouton(L("Annuler", "Cancel"), Sub() dialogue.DialogResult = DialogResult.Cancel, True)
            confirmer.Width = 210 : annuler.Width = 170
            boutons.Controls.Add(annuler) : boutons.Controls.Add(confirmer)
            disposition.Controls.Add(boutons, 0, 2)
            ' Enter triggers Save, with all its checks, and Escape triggers Cancel.
            dialogue.AcceptButton = confirmer : dialogue.CancelButton = annuler
            If dialogue.ShowDialog(FindForm()) <> DialogResult.OK Then Exit Sub
            ' Starts from all original values, so fields that are not in the form survive the
            ' save, and form fields then overwrite their entries. This block must convert values
            ' exactly as the Save handler does, since it re-reads the same controls after the
            ' dialog has closed.
            Dim resultat As New Dictionary(Of String, String)(v, StringComparer.OrdinalIgnoreCase)
            For Each controle In champs
                Dim saisie = controle.Value
                If TypeOf saisie Is TextBox Then resultat(controle.Key) = If(rubrique.Titre = "Cartes de crédit" AndAlso controle.Key = "Statut", If(Valeur(v, controle.Key) = "", "Prévu", Valeur(v, controle.Key)), DirectCast(saisie, TextBox).Text.Trim())
                If TypeOf saisie Is NumericUpDown Then resultat(controle.Key) = DirectCast(saisie, NumericUpDown).Value.ToString(CultureInfo.InvariantCulture)
                If TypeOf saisie Is DateTimePicker Then
                    Dim [date] = DirectCast(saisie, DateTimePicker)
                    resultat(controle.Key) = If(Not [date].Checked, "", [date].Value.Date.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))
                End If
                If TypeOf saisie Is ComboBox Then
                    Dim combo = DirectCast(saisie, ComboBox)
                    resultat(controle.Key) = If(TypeOf combo.SelectedItem Is CompteOption, DirectCast(combo.SelectedItem, CompteOption).Id.ToString(CultureInfo.InvariantCulture), If(TypeOf combo.SelectedItem Is FrequenceOption, DirectCast(combo.SelectedItem, FrequenceOption).Code, Convert.ToString(combo.SelectedItem)))
                End If
            Next
            ' Validation and the locked-field checks run again on the final dictionary before
            ' anything is written.
            ValiderValeurs(resultat)
            If operationsVerrouillees AndAlso fiche IsNot Nothing Then
                ' Locked fields per section: card, amount and purchase date for cards, net amount
                ' for income, and the original principal otherwise. Because the lock flag is only
                ' ever set for those three sections, "otherwise" means loans.
                Dim champsVerrouilles = If(rubrique.Titre = "Cartes de crédit", {"Carte", "Montant", "Date de l’achat"}, If(rubrique.Titre = "Tous mes revenus", {"Montant net"}, {"Capital initial"}))
                For Each champVerrouille In champsVerrouilles
                    If (rubrique.Titre = "Tous mes revenus" AndAlso Nombre(Valeur(fiche.Valeurs, champVerrouille)) <> Nombre(Valeur(resultat, champVerrouille))) OrElse (rubrique.Titre <> "Tous mes revenus" AndAlso Valeur(fiche.Valeurs, champVerrouille) <> Valeur(resultat, champVerrouille)) Then Throw New InvalidOperationException(L("Cette écriture est déjà comptabilisée : annulez-la avant de modifier son montant, sa date ou son compte.", "This transaction is already posted: reverse it before changing its amount, date or account."))
                Next
            End If
            ' An id of 0 asks the store to create a record; the returned id is needed to generate
            ' the first income of a new rule.
            Dim identifiantEnregistre As Long = depot.Enregistrer(rubrique.Titre, resultat, If(fiche Is Nothing, 0L, fiche.Id))
            Actualiser()
            ' Only a new rule saved as Active offers to create its first income at once.
            ' Generation then skips its own confirmation, since the user has just answered this
            ' one.
            If rubrique.Titre = "Revenus réguliers" AndAlso fiche Is Nothing AndAlso Valeur(resultat, "État") = "Actif" AndAlso MessageBox.Show(L("La règle est enregistrée. Voulez-vous créer maintenant sa première fiche dans « Tous mes revenus » ?", "The schedule has been saved. Create its first record in All income now?") & Environment.NewLine & L("Aucun montant ne sera encaissé automatiquement.", "No money will be received automatically."), "Paiements Pro", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then GenererRevenuPourRegle(identifiantEnregistre, False)
        End Using
    End Sub
    ''' <summary>
    ''' Display-only English labels for stored status codes; unknown codes pass through.
    ''' </summary>
    Private Shared Function StatutAfficheAnglais(codeFr As String) As String
        Select Case codeFr
            Case "Prévu" : Return "Planned"
            Case "En attente" : Return "Pending"
            Case "Comptabilisé" : Return "Posted"
            Case "Annulé" : Return "Cancelled"
            Case "Clôturé" : Return "Closed"
            Case Else : Return codeFr
        End Select
    End Function
    ''' <summary>
    ''' Throws a localised InvalidOperationException on the first broken rule for the section.
    ''' Amounts are read with Nombre, so empty or unreadable amounts count as zero and fail the
    ''' positive checks.
    ''' </summary>
    Private Sub ValiderValeurs(v As Dictionary(Of String, String))
        Select Case rubrique.Titre
            Case "Tous mes revenus"
                If String.IsNullOrWhiteSpace(Valeur(v, "Source du revenu")) OrElse Nombre(Valeur(v, "Montant net")) <= 0D Then Throw New InvalidOperationException(L("Indiquez une source du revenu et un montant net supérieur à zéro.", "Enter an income source and a net amount greater than zero."))
            Case "Revenus réguliers"
                ' Recurring rules need a source, a positive amount, a next payment date and one of
                ' the five recurring frequencies. An end date before the next payment is accepted
                ' only when the rule is closed.
                Dim prochain = Jour(Valeur(v, "Date du prochain versement")), fin = Jour(Valeur(v, "Date de fin"))
                If String.IsNullOrWhiteSpace(Valeur(v, "Source")) OrElse Nombre(Valeur(v, "Montant")) <= 0D OrElse prochain = Date.MinValue Then Throw New InvalidOperationException(L("Source, montant positif et date du prochain versement obligatoires.", "An income source, positive amount and next payment date are required."))
                If Not {"Chaque semaine", "Chaque mois", "Tous les 3 mois", "Tous les 6 mois", "Chaque année"}.Contains(Valeur(v, "Périodicité")) Then Throw New InvalidOperationException(L("Choisissez une périodicité récurrente (semaine, mois, trimestre, semestre ou année).", "Select a recurring frequency (weekly, monthly, quarterly, half-yearly or yearly)."))
                If fin <> Date.MinValue AndAlso fin < prochain AndAlso Valeur(v, "État") <> "Clôturé" Then Throw New InvalidOperationException(L("La date de fin ne peut pas précéder le prochain versement.", "The end date cannot be earlier than the next payment date."))
            Case "Cartes de crédit"
                Dim carte As Long = 0, comptePaye As Long = 0
                ' Card purchases need an account id above zero, so the placeholder "0" fails, plus
                ' a merchant, a positive amount and a readable purchase date.
                If Not Long.TryParse(Valeur(v, "Carte"), carte) OrElse carte <= 0 OrElse String.IsNullOrWhiteSpace(Valeur(v, "Commerçant")) OrElse Nombre(Valeur(v, "Montant")) <= 0D OrElse Jour(Valeur(v, "Date de l’achat")) = Date.MinValue Then Throw New InvalidOperationException(L("Choisissez un compte de carte et indiquez un commerçant, un montant positif et une date d'achat.", "Select a card account and enter a merchant, positive amount and purchase date."))
                ' The linked payment account must be a real account, different from the card, and
                ' the two must share one currency, as reported by BanqueLocale.
                If Not Long.TryParse(Valeur(v, "Compte associé"), comptePaye) OrElse comptePaye <= 0 OrElse comptePaye = carte Then Throw New InvalidOperationException(L("Choisissez un compte associé différent du compte de carte pour régler les relevés.", "Choose a linked payment account different from the card account."))
                Using banque As New BanqueLocale(depot.Chemin)
                    If banque.DeviseCompte(carte) <> banque.DeviseCompte(comptePaye) Then Throw New InvalidOperationException(L("La carte et le compte associé doivent utiliser la même devise.", "The card and linked payment account must use the same currency."))
                End Using
            Case "Crédits et dettes"
                Dim capital = Nombre(Valeur(v, "Capital initial")), mensualite = Nombre(Valeur(v, "Mensualité")), taux = Nombre(Valeur(v, "Taux annuel (%)"))
                If String.IsNullOrWhiteSpace(Valeur(v, "Organisme")) OrElse String.IsNullOrWhiteSpace(Valeur(v, "Nature de la dette")) OrElse capital <= 0D Then Throw New InvalidOperationException(L("Indiquez l'organisme, la nature de la dette et un capital initial supérieur à zéro.", "Enter the lender, loan description and an original principal above zero."))
                ' Example: a principal of 5000 allows an instalment above 0 up to 5000, and 5001
                ' is refused.
                If mensualite <= 0D OrElse mensualite > capital Then Throw New InvalidOperationException(L("La mensualité doit être positive et ne pas dépasser le capital initial.", "The instalment must be positive and must not exceed the original principal."))
                If taux < 0D OrElse taux > 100D Then Throw New InvalidOperationException(L("Le taux annuel doit être compris entre 0 et 100 %.", "The annual interest rate must be between 0 and 100%."))
                Dim debut = Jour(Valeur(v, "Date de début")), prochaine = Jour(Valeur(v, "Prochaine échéance")), fin = Jour(Valeur(v, "Date de fin"))
                ' Date order is checked only when both dates of a pair are filled.
                If debut <> Date.MinValue AndAlso prochaine <> Date.MinValue AndAlso prochaine < debut Then Throw New InvalidOperationException(L("La prochaine échéance ne peut pas précéder le début du crédit.", "The next due date cannot be earlier than the loan start date."))
                If debut <> Date.MinValue AndAlso fin <> Date.MinValue AndAlso fin < debut Then Throw New InvalidOperationException(L("La date de fin ne peut pas précéder le début du crédit.", "The end date cannot be earlier than the loan start date."))
        End Select
    End Sub
    ''' <summary>
    ''' Records a receipt for the selected income. The remaining amount is both the guard, since
    ''' nothing left means fully received, and the amount proposed in the dialog. Example: a net of
    ''' 1000 with 300 received leaves 700; entering 800 is refused, while 500 leaves 200 and the row
    ''' then shows Partially received.
    ''' </summary>
    Private Sub Encaisser()
        Dim revenu = Selection()
        Dim restant As Decimal
        Dim compte As Long
        Dim [date] As Date
        Dim montant As Decimal
        ' One BanqueLocale serves both the check and the posting, with the dialog shown in
        ' between.
        Using banque As New BanqueLocale(depot.Chemin)
            restant = banque.ResteFiche("Tous mes revenus", revenu.Id)
            If restant <= 0D Then Throw New InvalidOperationException(L("Revenu déjà entièrement encaissé.", "Income has already been received in full."))
            If Not DemanderOperation(L("Encaisser un revenu", "Receive income"), restant, compte, [date], montant) Then Exit Sub
            If montant > restant Then Throw New InvalidOperationException(L("Le versement dépasse le montant restant.", "Payment exceeds outstanding income."))
            banque.ComptabiliserFiche("Tous mes revenus", revenu.Id, compte, [date], montant)
        End Using
        Actualiser()
    End Sub
    ''' <summary>
    ''' Generates from the selected rule, asking for confirmation first.
    ''' </summary>
    Private Sub GenererRevenu()
        GenererRevenuPourRegle(Selection().Id, True)
    End Sub

    ''' <summary>
    ''' Creates the next income record from a recurring rule and advances the rule by one period.
    ''' Checks on the loaded copy come first: the rule exists, the next date is set, the state is
    ''' usable, the date is not past the end, the amount is positive and the frequency is recurring.
    ''' One SQLite transaction then re-reads the rule, refuses duplicates, inserts the income,
    ''' updates the rule and logs both events. Only after commit is the new record read back, the
    ''' grid refreshed and the screen switched.
    ''' </summary>
    Private Sub GenererRevenuPourRegle(regleId As Long, demanderConfirmation As Boolean)
        Dim regle = depot.Lire("Revenus réguliers").FirstOrDefault(Function(fiche) fiche.Id = regleId)
        If regle Is Nothing Then Throw New InvalidOperationException(L("Règle introuvable. Actualisez le tableau.", "Schedule not found. Refresh the list."))
        Dim valeurs = regle.Valeurs
        Dim prochain = Jour(Valeur(valeurs, "Date du prochain versement"))
        If prochain = Date.MinValue Then Throw New InvalidOperationException(L("Saisissez d'abord la prochaine date.", "Enter the next due date first."))
        Dim fin = Jour(Valeur(valeurs, "Date de fin"))
        If Valeur(valeurs, "État") = "Clôturé" OrElse Valeur(valeurs, "État") = "Annulé" OrElse Valeur(valeurs, "État") = "En pause" Then Throw New InvalidOperationException(L("Cette règle est en pause ou clôturée.", "This schedule is paused or closed."))
        If fin <> Date.MinValue AndAlso prochain > fin Then Throw New InvalidOperationException(L("Cette date dépasse la fin de la règle.", "This date is after the schedule end date."))
        Dim montant = Nombre(Valeur(valeurs, "Montant"))
        If montant <= 0 Then Throw New InvalidOperationException(L("Le montant doit être positif.", "The amount must be positive."))
        ' For any frequency not listed, EcheanceSuivante returns the input date unchanged. The
        ' "suivant <= prochain" test below relies on that to reject one-off or empty frequencies.
        Dim suivant = EcheanceSuivante(prochain, Valeur(valeurs, "Périodicité"))
        ' Example: a next date on the 31st with "Chaque mois" moves to the last day of a shorter
        ' following month, because AddMonths clamps the day.
        If suivant <= prochain Then Throw New InvalidOperationException(L("Choisissez une périodicité récurrente valide.", "Choose a valid recurring frequency."))
        Dim echeance = prochain.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)

        If demanderConfirmation AndAlso MessageBox.Show(L("Créer une fiche de revenu de ", "Create an income record for ") & montant.ToString("N2") & " CHF " & L("prévue le ", "scheduled for ") & prochain.ToShortDateString() & " ?" & Environment.NewLine & L("Elle sera visible dans Tous mes revenus, sans écriture bancaire.", "It will appear in All income, without a bank entry."), "Paiements Pro", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub

        ' The rule copy keeps all its fields; only the next date moves forward, and the state
        ' becomes closed when that new date passes the end date.
        Dim revenuRegle As New Dictionary(Of String, String)(valeurs, StringComparer.OrdinalIgnoreCase)
        revenuRegle("Date du prochain versement") = suivant.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        If fin <> Date.MinValue AndAlso suivant > fin Then revenuRegle("État") = "Clôturé"
        ' A stored "0" is the unselected placeholder from the edit form, so it becomes an empty
        ' account.
        Dim compte = Valeur(valeurs, "Compte") : If compte = "0" Then compte = ""
        ' The income is a one-off record that carries the rule id and the due date it came from.
        ' Those two fields are what the duplicate check below queries, and what Dupliquer strips
        ' from copies.
        Dim revenu As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"Personne", Valeur(valeurs, "Personne")}, {"Source du revenu", Valeur(valeurs, "Source")}, {"Type de revenu", "Régulier"},
            {"Montant net", montant.ToString(CultureInfo.InvariantCulture)}, {"Montant brut", montant.ToString(CultureInfo.InvariantCulture)},
            {"Date prévue", echeance}, {"Date encaissée", ""}, {"Compte de réception", compte}, {"Répétition", "Une seule fois"},
            {"Source régulière ID", regleId.ToString(CultureInfo.InvariantCulture)}, {"Échéance régulière", echeance}
        }
        Dim revenuCreeId = 0L

        ' Même connexion et même transaction SQL pour éviter tout état partiel :
        ' soit la fiche et la règle avancent ensemble, soit rien n'est modifié.
        Dim chaineConnexion As New SqliteConnectionStringBuilder With {.DataSource = depot.Chemin, .Mode = SqliteOpenMode.ReadWrite, .Pooling = False}
        Using connexion As New SqliteConnection(chaineConnexion.ToString())
            connexion.Open()
            ' If anything throws before Commit, disposing the uncommitted transaction rolls back
            ' every step below.
            Using transaction = connexion.BeginTransaction()
                Using lecture = connexion.CreateCommand()
                    lecture.Transaction = transaction
                    lecture.CommandText = "SELECT donnees FROM fiches WHERE ecran='Revenus réguliers' AND id=$id LIMIT 1"
                    lecture.Parameters.AddWithValue("$id", regleId)
                    Dim json = lecture.ExecuteScalar()
                    If json Is Nothing OrElse json Is DBNull.Value Then Throw New InvalidOperationException(L("Règle introuvable.", "Schedule not found."))
                    Dim actuelle = System.Text.Json.JsonSerializer.Deserialize(Of Dictionary(Of String, String))(Convert.ToString(json, CultureInfo.InvariantCulture))
                    ' Optimistic check: if the stored next date differs from the one read earlier,
                    ' another generation or edit has happened in between, and nothing is written.
                    If Valeur(actuelle, "Date du prochain versement") <> echeance Then Throw New InvalidOperationException(L("La prochaine date a changé. Actualisez le tableau avant de générer.", "The next date has changed. Refresh before generating."))
                    If Valeur(actuelle, "État") = "En pause" OrElse Valeur(actuelle, "État") = "Clôturé" Then Throw New InvalidOperationException(L("Cette règle n'est plus active.", "This schedule is no longer active."))
                End Using
                Using controle = connexion.CreateCommand()
                    controle.Transaction = transaction
                    ' The key must be quoted inside the json_extract path because it contains
                    ' spaces and accents. Values in the JSON are strings, so the rule id is bound
                    ' as text to compare equal.
                    controle.CommandText = "SELECT COUNT(*) FROM fiches WHERE ecran='Tous mes revenus' AND json_extract(donnees, '$.""Source régulière ID""')=$id AND json_extract(donnees, '$.""Échéance régulière""')=$jour"
                    controle.Parameters.AddWithValue("$id", regleId.ToString(CultureInfo.InvariantCulture))
                    controle.Parameters.AddWithValue("$jour", echeance)
                    If Convert.ToInt64(controle.ExecuteScalar(), CultureInfo.InvariantCulture) <> 0L Then Throw New InvalidOperationException(L("Cette échéance existe déjà dans Tous mes revenus : aucun doublon créé.", "This due date already exists in All income: no duplicate created."))
                End Using
                Using insertion = connexion.CreateCommand()
                    insertion.Transaction = transaction
                    ' Both statements run in one command on this connection, so last_insert_rowid
                    ' returns the id of this insert.
                    insertion.CommandText = "INSERT INTO fiches(ecran,donnees) VALUES('Tous mes revenus',$json); SELECT last_insert_rowid();"
                    insertion.Parameters.AddWithValue("$json", System.Text.Json.JsonSerializer.Serialize(revenu))
                    revenuCreeId = Convert.ToInt64(insertion.ExecuteScalar(), CultureInfo.InvariantCulture)
                End Using
                Using miseAJour = connexion.CreateCommand()
                    miseAJour.Transaction = transaction
                    miseAJour.CommandText = "UPDATE fiches SET donnees=$json,modifie_le=CURRENT_TIMESTAMP WHERE ecran='Revenus réguliers' AND id=$id"
                    miseAJour.Parameters.AddWithValue("$json", System.Text.Json.JsonSerializer.Serialize(revenuRegle))
                    miseAJour.Parameters.AddWithValue("$id", regleId)
                    ' Exactly one row must be updated; any other count aborts the transaction.
                    If miseAJour.ExecuteNonQuery() <> 1 Then Throw New InvalidOperationException(L("Échec de mise à jour de la règle.", "Unable to update the schedule."))
                End Using
                Using historique = connexion.CreateCommand()
                    historique.Transaction = transaction
                    ' One statement writes two history rows: the creation of the income and the
                    ' modification of the rule.
                    historique.CommandText = "INSERT INTO historique(evenement,ecran,fiche_id) VALUES('Création','Tous mes revenus',$revenu),('Modification','Revenus réguliers',$regle)"
                    historique.Parameters.AddWithValue("$revenu", revenuCreeId)
                    historique.Parameters.AddWithValue("$regle", regleId)
                    historique.ExecuteNonQuery()
                End Using
                transaction.Commit()
            End Using
        End Using
        ' The read-back after commit goes through the normal store, to confirm that the record
        ' exists and carries this rule id.
        Dim revenuCree = depot.Lire("Tous mes revenus").FirstOrDefault(Function(fiche) fiche.Id = revenuCreeId)
        If revenuCree Is Nothing OrElse Valeur(revenuCree.Valeurs, "Source régulière ID") <> regleId.ToString(CultureInfo.InvariantCulture) Then Throw New InvalidOperationException(L("Le revenu n'a pas été retrouvé après enregistrement. Vérifiez la base avant de recommencer.", "The income record could not be read after saving. Check the database before retrying."))
        Actualiser()
        MessageBox.Show(L("Fiche n°", "Record #") & revenuCreeId.ToString(CultureInfo.InvariantCulture) & " : " & montant.ToString("N2") & " CHF" & Environment.NewLine &
                        L("Créée dans Revenus et comptes → Tous mes revenus. Ce panneau va s'ouvrir pour la vérifier.", "Created in Income and accounts → All income. This screen will open so you can verify it.") & Environment.NewLine &
                        L("Aucun encaissement bancaire n'a été enregistré.", "No bank receipt has been posted."), "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' Switches to the all-income section so the new record can be checked.
        naviguer.Invoke("Tous mes revenus")
    End Sub
    ''' <summary>
    ''' A week adds 7 days; months and years use AddMonths and AddYears, which clamp to the last
    ''' valid day of the target month.
    ''' </summary>
    Private Shared Function EcheanceSuivante(d As Date, frequence As String) As Date
        Select Case frequence
            Case "Chaque semaine" : Return d.AddDays(7)
            Case "Chaque mois" : Return d.AddMonths(1)
            Case "Tous les 3 mois" : Return d.AddMonths(3)
            Case "Tous les 6 mois" : Return d.AddMonths(6)
            Case "Chaque année" : Return d.AddYears(1)
            Case Else : Return d
        End Select
    End Function
    ''' <summary>
    ''' Posts the selected purchase to its card account once: the stored card id must be valid and
    ''' the purchase must not already be posted. The confirmation shows the stored amount with the
    ''' card account's currency.
    ''' </summary>
    Private Sub ComptabiliserCarte()
        Dim achat = Selection(), carte As Long
        If Not Long.TryParse(Valeur(achat.Valeurs, "Carte"), carte) OrElse carte <= 0 Then Throw New InvalidOperationException(L("Choisissez un compte de carte valide.", "Select a valid card account."))
        Using banque As New BanqueLocale(depot.Chemin)
            If banque.AchatCarteComptabilise(achat.Id) Then Throw New InvalidOperationException(L("Cet achat est déjà comptabilisé.", "This purchase is already posted."))
            If MessageBox.Show(L("Comptabiliser un achat de ", "Post a purchase of ") & Nombre(Valeur(achat.Valeurs, "Montant")).ToString("N2") & " " & banque.DeviseCompte(carte) & L(" sur le compte de carte ? Aucune transaction bancaire réelle ne sera envoyée.", " to the card account? No actual bank transaction will be sent."), "Paiements Pro", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub
            banque.ComptabiliserAchatCarte(achat.Id, carte)
        End Using
        Actualiser()
    End Sub

    ''' <summary>
    ''' Asks first, then lets BanqueLocale write the reversing entry for the selected purchase; any
    ''' refusal it throws surfaces through Bouton's message box.
    ''' </summary>
    Private Sub AnnulerCarte()
        Dim achat = Selection()
        If MessageBox.Show(L("Annuler cet achat dans le journal bancaire par une contre-écriture ?", "Reverse this purchase in the bank ledger?"), "Paiements Pro", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
            Using banque As New BanqueLocale(depot.Chemin) : banque.AnnulerAchatCarte(achat.Id) : End Using
            Actualiser()
        End If
    End Sub
    ''' <summary>
    ''' Pays the card from another account as a transfer. The card's current balance is read from
    ''' the accounts table and negated, so a debit balance becomes a positive amount due. Example: a
    ''' balance of -450 proposes 450, paying 500 is refused, and a zero or credit balance is refused
    ''' outright. The linked account stored on the purchase is preselected but can be changed,
    ''' except to the card itself.
    ''' </summary>
    Private Sub ReglerCarte()
        Dim fiche = Selection(), carte As Long
        If Not Long.TryParse(Valeur(fiche.Valeurs, "Carte"), carte) OrElse carte <= 0 Then Throw New InvalidOperationException(L("Choisissez une carte.", "Select a card."))
        Dim comptePrefere As Long = 0
        ' TryParse leaves 0 on failure, which means no preferred account.
        Long.TryParse(Valeur(fiche.Valeurs, "Compte associé"), comptePrefere)
        Dim solde As Decimal, compte As Long, [date] As Date, montant As Decimal
        Using banque As New BanqueLocale(depot.Chemin)
            Dim ligne = banque.Comptes().AsEnumerable().FirstOrDefault(Function(r) r.Field(Of Long)("ID") = carte)
            If ligne Is Nothing Then
                Throw New InvalidOperationException(L("Le compte de carte n'existe plus.", "The card account no longer exists."))
            End If
            ' The balance cell is turned into text in the current culture and parsed back with
            ' Nombre.
            solde = -Nombre(Convert.ToString(ligne("Solde actuel")))
        End Using
        If solde <= 0D Then Throw New InvalidOperationException(L("Le compte de carte ne présente aucun solde débiteur à régler.", "The card account has no outstanding debit balance to pay."))
        If Not DemanderOperation(L("Payer le solde de la carte depuis un compte", "Pay card from another account"), solde, compte, [date], montant, comptePrefere) Then Exit Sub
        If carte = compte Then Throw New InvalidOperationException(L("Le compte de paiement doit être différent du compte de carte.", "Payment account must differ from the card account."))
        If montant > solde Then Throw New InvalidOperationException(L("Le montant dépasse le solde débiteur de la carte.", "The amount exceeds the outstanding card debit."))
        ' Transfers from the chosen account to the card, in that order, with a localised label.
        Using banque As New BanqueLocale(depot.Chemin) : banque.Transferer(compte, carte, montant, [date], L("Règlement de carte", "Card repayment")) : End Using
        Actualiser()
    End Sub
    ''' <summary>
    ''' Records a loan instalment. Outstanding principal is the original principal minus recorded
    ''' payments, floored at zero, and a loan with nothing left is refused.
    ''' </summary>
    Private Sub Mensualite()
        Dim credit = Selection()
        Dim capitalInitial As Decimal, capitalRestant As Decimal, versementsAvantOperation As Decimal, compte As Long, [date] As Date, montant As Decimal
        Using banque As New BanqueLocale(depot.Chemin)
            capitalInitial = Nombre(Valeur(credit.Valeurs, "Capital initial"))
            versementsAvantOperation = banque.VersementsCredit(credit.Id)
            capitalRestant = Math.Max(0D, capitalInitial - versementsAvantOperation)
            If capitalRestant <= 0D Then Throw New InvalidOperationException(L("Ce crédit est déjà soldé.", "This loan is fully repaid."))
            ' Example: a principal of 10000 with 9700 paid leaves 300, so a 500 instalment
            ' proposes 300. With no usable instalment amount, the whole remainder is proposed.
            Dim mensualiteReference As Decimal = Nombre(Valeur(credit.Valeurs, "Mensualité"))
            ' Proposition utile : le montant proposé ne peut jamais dépasser
            ' le capital restant, pour ne pas saisir d’avance une mensualité fictive.
            If Not DemanderOperation(L("Enregistrer une mensualité", "Record an instalment"), Math.Min(capitalRestant, If(mensualiteReference > 0D, mensualiteReference, capitalRestant)), compte, [date], montant) Then Exit Sub
            banque.ComptabiliserMensualiteCredit(credit.Id, compte, [date], montant)
        End Using
        Actualiser()
    End Sub
    ''' <summary>
    ''' Asks first, then lets BanqueLocale reverse the latest instalment of the selected loan, and
    ''' refreshes the grid.
    ''' </summary>
    Private Sub AnnulerMensualite()
        Dim credit = Selection()
        If MessageBox.Show(L("Créer une contre-écriture pour la dernière mensualité ?", "Reverse the last instalment?"), "Paiements Pro", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
            Using banque As New BanqueLocale(depot.Chemin) : banque.AnnulerDerniereMensualiteCredit(credit.Id) : End Using
            Actualiser()
        End If
    End Sub
    ''' <summary>
    ''' Modal prompt for account, date and amount, shared by receipts, card payments and
    ''' instalments. Returns True only when the user confirms both the form and the follow-up ledger
    ''' question. The ByRef outputs are assigned before that second question, so callers must read
    ''' them only after a True result. Throws when no account is listed.
    ''' </summary>
    Private Function DemanderOperation(titre As String, valeurProposee As Decimal, ByRef idCompte As Long, ByRef dateOperation As Date, ByRef somme As Decimal, Optional comptePrefere As Long = 0) As Boolean
        Using banque As New BanqueLocale(depot.Chemin)
            Dim comptes = banque.ListeComptes(True)
            If comptes.Count = 0 Then Throw New InvalidOperationException(L("Créez d'abord un compte dans Mes comptes.", "Create an account in My accounts first."))
            Using dialogue As New Form With {.Text = titre, .StartPosition = FormStartPosition.CenterParent, .ClientSize = New Size(710, 345), .MinimumSize = New Size(650, 330), .Font = New Font("Segoe UI", 11), .AutoScaleMode = AutoScaleMode.Dpi}
                Dim disposition As New TableLayoutPanel With {.Dock = DockStyle.Fill, .RowCount = 4, .ColumnCount = 2, .Padding = New Padding(24, 15, 24, 20)}
                disposition.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 230)) : disposition.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
                For i = 0 To 2 : disposition.RowStyles.Add(New RowStyle(SizeType.Absolute, 66)) : Next
                disposition.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
                dialogue.Controls.Add(disposition)
                Dim combo As New ComboBox With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList}
                For Each compte In comptes : combo.Items.Add(New CompteOption(compte.Key, compte.Value)) : Next
                combo.SelectedIndex = 0
                ' A preferred account missing from the list leaves the first account selected.
                If comptePrefere > 0 Then
                    For i = 0 To combo.Items.Count - 1
                        If DirectCast(combo.Items(i), CompteOption).Id = comptePrefere Then combo.SelectedIndex = i : Exit For
                    Next
                End If
                Dim dateChoisie As New DateTimePicker With {.Dock = DockStyle.Fill, .Format = DateTimePickerFormat.Short}
                ' The proposed value is clamped to the control's range of 0.01 to 999999999, so a
                ' zero proposal shows 0.01.
                Dim montant As New NumericUpDown With {.Dock = DockStyle.Fill, .DecimalPlaces = 2, .Minimum = 0.01D, .Maximum = 999999999, .ThousandsSeparator = True, .Value = Math.Max(0.01D, Math.Min(999999999D, valeurProposee))}
                disposition.Controls.Add(New Label With {.Text = L("Compte", "Account"), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 0)
                disposition.Controls.Add(combo, 1, 0)
                disposition.Controls.Add(New Label With {.Text = L("Date", "Date"), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 1)
                disposition.Controls.Add(dateChoisie, 1, 1)
                disposition.Controls.Add(New Label With {.Text = L("Montant", "Amount"), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 2)
                disposition.Controls.Add(montant, 1, 2)
                Dim boutons As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False}
                ' Both buttons carry a DialogResult, so clicking either closes the modal form
                ' without a handler.
                Dim confirmer = New Button With {.Text = L("Confirmer", "Confirm"), .DialogResult = DialogResult.OK, .Width = 180, .Height = 45, .BackColor = bleu, .ForeColor = Color.White}
                Dim annuler = New Button With {.Text = L("Annuler", "Cancel"), .DialogResult = DialogResult.Cancel, .Width = 150, .Height = 45}
                boutons.Controls.Add(annuler) : boutons.Controls.Add(confirmer)
                disposition.Controls.Add(boutons, 0, 3) : disposition.SetColumnSpan(boutons, 2)
                dialogue.AcceptButton = confirmer : dialogue.CancelButton = annuler
                If dialogue.ShowDialog(FindForm()) <> DialogResult.OK Then Return False
                ' The date keeps only the day part, dropping the picker's time.
                idCompte = DirectCast(combo.SelectedItem, CompteOption).Id : dateOperation = dateChoisie.Value.Date : somme = montant.Value
                Return MessageBox.Show(L("Confirmer l'enregistrement dans le journal bancaire local ? Aucun virement réel.", "Post to the local bank ledger? No actual bank transfer."), "Paiements Pro", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Exports every column except ID and every table row as text. Rows hidden by the search filter
    ''' are included, because table.Rows ignores the view's RowFilter. The file name carries a
    ''' timestamp, and in English mode the dialog title uses the translated section name.
    ''' </summary>
    Private Sub Exporter(excel As Boolean)
        Dim table = TryCast(grille.DataSource, DataTable) : If table Is Nothing Then Exit Sub
        Dim colonnes As New List(Of String)
        For Each c As DataColumn In table.Columns
            If c.ColumnName <> "ID" Then colonnes.Add(c.ColumnName)
        Next
        Dim lignes As New List(Of List(Of String))
        For Each r As DataRow In table.Rows : Dim l As New List(Of String) : For Each c In colonnes : l.Add(Convert.ToString(r(c))) : Next : lignes.Add(l) : Next
        Using fichier As New SaveFileDialog With {.Title = If(excel, "Excel", "PDF") & " — " & If(anglais, New Traductions().T(rubrique.Titre, "en"), rubrique.Titre), .Filter = If(excel, "Excel (*.xlsx)|*.xlsx", "PDF (*.pdf)|*.pdf"), .FileName = "PaiementsPro_" & Date.Now.ToString("yyyyMMdd_HHmmss") & If(excel, ".xlsx", ".pdf")}
            If fichier.ShowDialog(FindForm()) = DialogResult.OK Then
                If excel Then RapportsBureautiques.CreerExcel(fichier.FileName, TitreRubrique(), colonnes, lignes, anglais) Else RapportsBureautiques.CreerPdf(fichier.FileName, TitreRubrique(), colonnes, lignes, anglais)
                MessageBox.Show(L("Export enregistré : ", "Export saved: ") & fichier.FileName, "Paiements Pro")
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Combo item pairing a stored code with a display label. ToString supplies the text the
    ''' ComboBox shows, so the code is saved while the label is shown. It also serves for rule
    ''' states and statuses.
    ''' </summary>
    Private NotInheritable Class FrequenceOption
        Public ReadOnly Code As String
        Private ReadOnly libelle As String
        Public Sub New(codeValeur As String, titre As String)
            Code = codeValeur
            libelle = titre
        End Sub
        Public Overrides Function ToString() As String
            Return libelle
        End Function
    End Class
    ''' <summary>
    ''' Combo item for an account id and its name; id 0 marks the "choose an account" placeholder.
    ''' </summary>
    Private NotInheritable Class CompteOption
        Public ReadOnly Id As Long
        Private ReadOnly designation As String
        Public Sub New(identifiant As Long, texte As String)
            Id = identifiant
            designation = texte
        End Sub
        Public Overrides Function ToString() As String
            Return designation
        End Function
    End Class
End Class
