' Builds one of three home pages, picked by the page name given to the constructor: a dashboard of
' unpaid bills, a date-range list of bills, or a list of bills and household tasks due by a chosen
' day. Construire lays out four summary cards, a filter strip for the current page, a button strip
' and a read-only grid, and wires each filter's change event to Actualiser. Actualiser reloads
' every bill through ToutesFactures, and tasks through ToutesTaches, then applies the filters,
' fills the cards and rebuilds the grid. Each grid row is tagged with its LigneAccueil, so the
' actions can find the record behind the selected row. The actions open, pay, postpone, complete
' or delete that record in local storage and then call Actualiser again; an exception they throw
' is shown as a warning box.
Imports System.Globalization

''' <summary>Pages « Accueil », « À payer paiement automatique », « À payer bientôt » et « À faire aujourd’hui », restituées fidèlement depuis la maquette visuelle.</summary>
Public NotInheritable Class PanneauAccueil
    Inherits UserControl

    ''' <summary>
    ''' Table that holds household tasks. ToutesTaches reads it and the task actions write to it; it
    ''' is kept apart from the three bill tables.
    ''' </summary>
    Private Const TABLE_TACHES As String = "Accueil - Tâches"

    ''' <summary>Représentation interne d’un enregistrement affiché dans les listes.</summary>
    Private NotInheritable Class LigneAccueil
        ''' <summary>
        ''' One row of any list, either a bill or a task. Source and Id locate the stored record,
        ''' and Nature ("Facture" or "Tâche") decides which actions accept it. For tasks,
        ''' Beneficiaire, Categorie, Compte and both amounts are never set.
        ''' </summary>
        Public Property Source As String
        Public Property Id As Long
        Public Property Nature As String
        Public Property Libelle As String
        Public Property Beneficiaire As String
        Public Property Categorie As String
        Public Property Compte As String
        Public Property Montant As Decimal
        ''' <summary>
        ''' Amount still owed. It is 0 when the stored status reads Payé; otherwise it is the
        ''' remainder the local bank ledger reports for this table and id.
        ''' </summary>
        Public Property Restant As Decimal
        ''' <summary>
        ''' Date.MinValue marks a bill whose due date could not be read. A task with an unreadable
        ''' date gets today instead.
        ''' </summary>
        Public Property DateLimite As Date
        Public Property Statut As String
        ''' <summary>
        ''' The stored French value (Haute, Normale, Faible) or empty text. The to-do page filters
        ''' and displays empty text as Normale.
        ''' </summary>
        Public Property Priorite As String
        ''' <summary>
        ''' The raw stored fields. Rewrites copy this dictionary so that fields the action does not
        ''' touch are saved back unchanged.
        ''' </summary>
        Public Property Valeurs As Dictionary(Of String, String)
    End Class

    Private ReadOnly baseLocale As BaseLocale
    ''' <summary>
    ''' Compared as an exact string everywhere, so it must match "Tableau de bord", "À payer
    ''' bientôt" or "À faire aujourd’hui" character for character, typographic apostrophe included.
    ''' </summary>
    Private ReadOnly page As String
    ''' <summary>
    ''' True only when the language code is exactly "en"; any other code gives French.
    ''' </summary>
    Private ReadOnly anglais As Boolean
    ''' <summary>
    ''' Receives a page name. It is used for the dashboard shortcuts and to send the user to the
    ''' accounts page when no bank account exists.
    ''' </summary>
    Private ReadOnly naviguer As Action(Of String)
    ''' <summary>
    ''' Receives the source table and the record id of a bill to open.
    ''' </summary>
    Private ReadOnly ouvrirFiche As Action(Of String, Long)
    Private ReadOnly bleu As Color = Color.FromArgb(5, 118, 214)
    Private ReadOnly bleuFonce As Color = Color.FromArgb(9, 28, 105)

    ''' <summary>
    ''' Every control below is created for every page, but Construire adds only the current page's
    ''' filters to the form. Actualiser reads only those filters, so the others keep their defaults.
    ''' </summary>
    Private ReadOnly grille As New DataGridView()
    Private ReadOnly boutons As New FlowLayoutPanel()
    Private ReadOnly zoneFiltres As New FlowLayoutPanel()
    ''' <summary>
    ''' The value labels of the four cards, in display order. Carte indexes into this list, so it
    ''' must hold four entries before the first refresh.
    ''' </summary>
    Private ReadOnly cartes As New List(Of Label)

    Private ReadOnly debut As New DateTimePicker()
    Private ReadOnly fin As New DateTimePicker()
    Private ReadOnly jour As New DateTimePicker()
    Private ReadOnly recherche As New TextBox()
    Private ReadOnly filtreDashboard As New ComboBox()
    Private ReadOnly filtreStatut As New ComboBox()
    Private ReadOnly filtrePriorite As New ComboBox()
    Private ReadOnly filtreCategorie As New ComboBox()
    Private ReadOnly filtreCompte As New ComboBox()

    Private ReadOnly infoBulles As New ToolTip()
    Private ReadOnly lignes As New List(Of LigneAccueil)
    ''' <summary>
    ''' Stops Actualiser from re-entering itself. Refilling the category and account lists changes
    ''' their selection, which raises SelectedIndexChanged and would otherwise start a nested
    ''' refresh.
    ''' </summary>
    Private enActualisation As Boolean = False

    ''' <summary>
    ''' Construire must run before Actualiser, because Actualiser reads the filter controls and
    ''' writes into the cards and the grid that Construire creates.
    ''' </summary>
    Public Sub New(depot As BaseLocale, rubrique As String, codeLangue As String, navigation As Action(Of String), ouverture As Action(Of String, Long))
        baseLocale = depot
        page = rubrique
        anglais = codeLangue = "en"
        naviguer = navigation
        ouvrirFiche = ouverture

        Dock = DockStyle.Fill
        BackColor = Color.White
        Font = New Font("Segoe UI", 10!)

        Construire()
        Actualiser()
    End Sub

    ''' <summary>
    ''' Every visible text is chosen through this helper while the controls are built, and anglais
    ''' is read-only, so showing the other language requires a new panel.
    ''' </summary>
    Private Function L(fr As String, en As String) As String
        Return If(anglais, en, fr)
    End Function

    ''' <summary>Lit la première valeur non vide parmi plusieurs clés possibles, ce qui rend la lecture tolérante aux dictionnaires importés.</summary>
    Private Shared Function Valeur(v As Dictionary(Of String, String), ParamArray champs As String()) As String
        ' Keys are tried in the order given, and the first key holding text wins even when later
        ' keys also hold text. Example: with "Montant (CHF)" blank and "Montant" holding " 80.00
        ' ", the call returns "80.00". A value of spaces only counts as missing. When no key has
        ' text the result is an empty string, never Nothing, so callers can use Length and Equals
        ' on it without a null check.
        For Each champ In champs
            Dim texte As String = Nothing
            If v.TryGetValue(champ, texte) AndAlso Not String.IsNullOrWhiteSpace(texte) Then Return texte.Trim()
        Next
        Return ""
    End Function

    ''' <summary>Accepte aussi les montants importés avec séparateurs francophones.</summary>
    Private Shared Function Nombre(texte As String) As Decimal
        ' Plain invariant text without group separators, as amounts are stored, is read first.
        ' Otherwise the first culture that accepts the text wins, so an ambiguous text such as
        ' "1,5" is read with the machine culture before the others are tried. Text that no
        ' culture accepts becomes 0.
        Dim resultat As Decimal
        ' Example: "1250.50" is accepted by this first attempt and returned as 1250.50. Text with
        ' group separators or a comma decimal fails here, and the later culture attempts decide
        ' its value.
        If Decimal.TryParse(texte, NumberStyles.Number And Not NumberStyles.AllowThousands, CultureInfo.InvariantCulture, resultat) Then Return resultat
        If Decimal.TryParse(texte, NumberStyles.Number, CultureInfo.CurrentCulture, resultat) Then Return resultat
        If Decimal.TryParse(texte, NumberStyles.Number, CultureInfo.GetCultureInfo("fr-CH"), resultat) Then Return resultat
        If Decimal.TryParse(texte, NumberStyles.Number, CultureInfo.InvariantCulture, resultat) Then Return resultat
        ' Returning zero makes ToutesFactures leave the bill out, because only positive amounts
        ' are kept.
        Return 0D
    End Function

    ''' <summary>Lit les dates saisies ou importées sans dépendre exclusivement de la culture de l’ordinateur.</summary>
    Private Shared Function DateFiche(texte As String) As Date?
        ' Blank text gives Nothing. ToutesFactures turns Nothing into Date.MinValue, and
        ' ToutesTaches turns it into today.
        If String.IsNullOrWhiteSpace(texte) Then Return Nothing

        Dim resultat As Date
        ' The dd.MM.yyyy that the forms save is read first, whatever the culture's date order.
        If Date.TryParseExact(texte, "dd.MM.yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, resultat) Then Return resultat
        ' Fallback order is the machine culture, then fr-CH, then invariant, and the first culture
        ' that accepts the text decides. The time part is dropped so that comparisons with
        ' Date.Today work by whole days. The yyyy-MM-dd text written by the task and postpone
        ' actions does not match the first pattern, so it always goes through this loop.
        Dim cultures = {CultureInfo.CurrentCulture, CultureInfo.GetCultureInfo("fr-CH"), CultureInfo.InvariantCulture}
        For Each culture In cultures
            If Date.TryParse(texte, culture, DateTimeStyles.None, resultat) Then Return resultat.Date
        Next

        ' Text that no culture accepts is treated like blank text.
        Return Nothing
    End Function

    ''' <summary>
    ''' Secondary buttons are white with blue text, primary buttons are blue with white text, and
    ''' both share the blue border. The click handler runs the action inside a Try. An exception the
    ''' action throws, such as the InvalidOperationException raised when no row is selected, is
    ''' therefore shown as a warning box instead of escaping. In English the message is first passed
    ''' through Traductions.
    ''' </summary>
    Private Function Bouton(texte As String, action As Action, Optional secondaire As Boolean = False) As Button
        Dim b As New Button() With {
            .Text = texte,
            .AutoSize = False,
            .Height = 46,
            .Font = New Font("Segoe UI", 10.5!, FontStyle.Bold),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = If(secondaire, Color.White, bleu),
            .ForeColor = If(secondaire, bleu, Color.White),
            .Cursor = Cursors.Hand,
            .Margin = New Padding(0, 4, 10, 4),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        ' Width is the measured text width plus 43 pixels, and never less than 145. A label
        ' measuring 80 gives 145; one measuring 150 gives 193.
        b.Width = Math.Max(145, TextRenderer.MeasureText(texte, b.Font).Width + 43)
        b.FlatAppearance.BorderColor = bleu
        b.FlatAppearance.BorderSize = 1
        AddHandler b.Click, Sub()
                                Try
                                    action()
                                Catch ex As Exception
                                    MessageBox.Show(If(anglais, New Traductions().T(ex.Message, "en"), ex.Message), L("Opération impossible", "Action unavailable"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                End Try
                            End Sub
        Return b
    End Function

    Private Sub Construire()
        Dim corps As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 4,
            .Padding = New Padding(12, 8, 12, 8),
            .BackColor = Color.White
        }
        ' Four rows, top to bottom: cards, filters, buttons, grid. The first three rows have fixed
        ' heights, shorter on the dashboard (166, 116, 82) than on the list pages (172, 134, 122),
        ' and the grid takes whatever height remains.
        corps.RowStyles.Add(New RowStyle(SizeType.Absolute, If(page = "Tableau de bord", 166, 172)))
        corps.RowStyles.Add(New RowStyle(SizeType.Absolute, If(page = "Tableau de bord", 116, 134)))
        corps.RowStyles.Add(New RowStyle(SizeType.Absolute, If(page = "Tableau de bord", 82, 122)))
        corps.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        Controls.Add(corps)

        ' Données de synthèse.
        Dim indicateurs As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 4, .RowCount = 1, .Padding = New Padding(0, 0, 0, 9)}
        ' Four cards sit in equal 25 % columns and alternate between two pale blues. Only the
        ' value label of each card is kept in cartes; Carte finds the title again through its
        ' name.
        For i = 0 To 3
            indicateurs.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25))
            Dim carte As New Panel() With {.Dock = DockStyle.Fill, .BackColor = If(i Mod 2 = 0, Color.FromArgb(231, 242, 253), Color.FromArgb(242, 247, 251)), .Margin = New Padding(0, 0, 10, 0)}
            Dim titre As New Label() With {.Name = "TitreCarte", .Text = "", .Dock = DockStyle.Top, .Height = If(page = "Tableau de bord", 62, 64), .Font = New Font("Segoe UI", If(page = "Tableau de bord", 10!, 10.5!), FontStyle.Bold), .ForeColor = Color.FromArgb(68, 89, 115), .Padding = New Padding(14, 10, 10, 0), .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = False}
            Dim valeur As New Label() With {.Text = "—", .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", If(page = "Tableau de bord", 16!, 16!), FontStyle.Bold), .ForeColor = bleuFonce, .Padding = New Padding(14, 2, 10, 12), .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = False}
            ' The filling value label is added before the top title. The title is therefore docked
            ' first, and the value fills the space left below it.
            carte.Controls.Add(valeur)
            carte.Controls.Add(titre)
            cartes.Add(valeur)
            indicateurs.Controls.Add(carte, i, 0)
        Next
        corps.Controls.Add(indicateurs, 0, 0)

        ' Filtres : générés selon la rubrique afin de reprendre les priorités visuelles de chaque maquette.
        With zoneFiltres
            .Dock = DockStyle.Fill
            .WrapContents = True
            .AutoScroll = False
            .Padding = New Padding(1, 7, 0, 1)
        End With
        corps.Controls.Add(zoneFiltres, 0, 1)

        ' Due-soon page. The default date window runs 30 days either side of today;
        ' ReinitialiserFiltresAccueil restores the same values.
        If page = "À payer bientôt" Then
            debut.Format = DateTimePickerFormat.Short : debut.Width = 165 : debut.Value = Date.Today.AddDays(-30)
            fin.Format = DateTimePickerFormat.Short : fin.Width = 165 : fin.Value = Date.Today.AddDays(30)
            AjouterFiltre(L("Du :", "From:"), debut)
            AjouterFiltre(L("Au :", "To:"), fin)
            recherche.Width = 220 : recherche.DefinirIndice(L("Bénéficiaire, compte...", "Payee, account..."))
            AjouterFiltre(L("Recherche :", "Search:"), recherche)
            filtreStatut.DropDownStyle = ComboBoxStyle.DropDownList : filtreStatut.Width = 178
            ' Actualiser matches these items by index: 0 unpaid, 1 all, 2 overdue, 3 partially
            ' paid. Reordering the items changes what each choice filters.
            filtreStatut.Items.AddRange({L("Non payées", "Unpaid"), L("Toutes", "All"), L("En retard", "Overdue"), L("Partiellement payées", "Partially paid")})
            filtreStatut.SelectedIndex = 0
            AjouterFiltre(L("Statut :", "Status:"), filtreStatut)
            ' The category and account lists start empty. Every refresh fills them from the stored
            ' bills.
            filtreCategorie.DropDownStyle = ComboBoxStyle.DropDownList : filtreCategorie.Width = 185
            AjouterFiltre(L("Catégorie :", "Category:"), filtreCategorie)
            filtreCompte.DropDownStyle = ComboBoxStyle.DropDownList : filtreCompte.Width = 190
            AjouterFiltre(L("Compte :", "Account:"), filtreCompte)
            ' Each filter change refreshes at once. Typing in the search box therefore reloads
            ' every bill once per keystroke.
            AddHandler debut.ValueChanged, Sub() Actualiser()
            AddHandler fin.ValueChanged, Sub() Actualiser()
            AddHandler recherche.TextChanged, Sub() Actualiser()
            AddHandler filtreStatut.SelectedIndexChanged, Sub() Actualiser()
            AddHandler filtreCategorie.SelectedIndexChanged, Sub() Actualiser()
            AddHandler filtreCompte.SelectedIndexChanged, Sub() Actualiser()
        ElseIf page = "À faire aujourd’hui" Then
            ' The chosen day is the cut-off: the page lists bills and tasks due on or before it.
            jour.Format = DateTimePickerFormat.Short : jour.Width = 175 : jour.Value = Date.Today
            AjouterFiltre(L("Date :", "Date:"), jour)
            filtrePriorite.DropDownStyle = ComboBoxStyle.DropDownList : filtrePriorite.Width = 190
            ' Index 0 means no priority filter. Actualiser maps indices 1 to 3 to stored French
            ' values by position, so the order must stay High, Normal, Low.
            filtrePriorite.Items.AddRange({L("Toutes les priorités", "All priorities"), L("Haute", "High"), L("Normale", "Normal"), L("Faible", "Low")})
            filtrePriorite.SelectedIndex = 0
            AjouterFiltre(L("Priorité :", "Priority:"), filtrePriorite)
            recherche.Width = 270 : recherche.DefinirIndice(L("Rechercher une tâche...", "Search tasks..."))
            AjouterFiltre(L("Recherche :", "Search:"), recherche)
            AddHandler jour.ValueChanged, Sub() Actualiser()
            AddHandler filtrePriorite.SelectedIndexChanged, Sub() Actualiser()
            AddHandler recherche.TextChanged, Sub() Actualiser()
        Else
            ' Dashboard. The deadline combo is read by index: 0 shows all due dates, 1 shows dates
            ' before today, 2 shows dates from today to 30 days ahead.
            recherche.Width = 255 : recherche.DefinirIndice(L("Rechercher une facture ou un bénéficiaire...", "Search a bill or payee..."))
            AjouterFiltre(L("Recherche :", "Search:"), recherche)
            filtreDashboard.DropDownStyle = ComboBoxStyle.DropDownList : filtreDashboard.Width = 230
            filtreDashboard.Items.AddRange({L("Toutes les échéances", "All due dates"), L("En retard", "Overdue"), L("Dans les 30 jours", "Due within 30 days")})
            filtreDashboard.SelectedIndex = 0
            AjouterFiltre(L("Échéances :", "Due dates:"), filtreDashboard)
            Dim avertissement As New Label() With {.Text = L("Les indicateurs résument toutes les fiches ; les filtres agissent uniquement sur la liste. Aucun paiement bancaire n'est envoyé.", "The indicators cover all records; filters apply only to the list. No bank payment is sent."), .AutoSize = True, .ForeColor = Color.FromArgb(73, 91, 110), .Margin = New Padding(9, 10, 8, 0)}
            zoneFiltres.Controls.Add(avertissement)
            AddHandler recherche.TextChanged, Sub() Actualiser()
            AddHandler filtreDashboard.SelectedIndexChanged, Sub() Actualiser()
        End If

        ' Données affichées.
        With grille
            ' The grid is read-only with single full-row selection. The actions always take the
            ' first selected row, and each row's Tag carries its record.
            .Dock = DockStyle.Fill
            .ReadOnly = True
            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .MultiSelect = False
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .RowHeadersVisible = False
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        End With
        AgencementGrilles.Installer(grille, False)
        grille.BackgroundColor = Color.White
        grille.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        ' Header and row heights are smaller on the dashboard, to fit its shorter fixed layout
        ' rows.
        grille.ColumnHeadersHeight = If(page = "Tableau de bord", 56, 66)
        grille.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.True
        grille.RowTemplate.Height = If(page = "Tableau de bord", 36, 43)
        grille.EnableHeadersVisualStyles = False
        grille.ColumnHeadersDefaultCellStyle.BackColor = bleu
        grille.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        grille.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 10!, FontStyle.Bold)
        grille.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(239, 247, 254)
        grille.DefaultCellStyle.SelectionBackColor = Color.FromArgb(31, 122, 207)
        ' Double-clicking a row does the same as the open buttons and shows the same warning box
        ' on error.
        AddHandler grille.CellDoubleClick, Sub()
                                               Try
                                                   OuvrirSelection()
                                               Catch ex As Exception
                                                   MessageBox.Show(If(anglais, New Traductions().T(ex.Message, "en"), ex.Message), L("Opération impossible", "Action unavailable"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                               End Try
                                           End Sub
        corps.Controls.Add(grille, 0, 3)

        With boutons
            .Dock = DockStyle.Fill
            .WrapContents = True
            .AutoScroll = False
            .Padding = New Padding(2, 7, 0, 5)
        End With
        corps.Controls.Add(boutons, 0, 2)

        ' Refresh appears on every page. The page's own buttons follow it, and the two export
        ' buttons always come last.
        boutons.Controls.Add(Bouton(L("Actualiser", "Refresh"), Sub() Actualiser()))
        If page = "Tableau de bord" Then
            ' The dashboard shortcuts only pass a page name to the navigation callback; this panel
            ' does not switch pages itself.
            boutons.Controls.Add(Bouton(L("Voir les échéances", "View due dates"), Sub() naviguer("À payer bientôt"), True))
            boutons.Controls.Add(Bouton(L("À faire aujourd’hui", "To do today"), Sub() naviguer("À faire aujourd’hui"), True))
            boutons.Controls.Add(Bouton(L("Ajouter une facture", "Add a bill"), Sub() naviguer("Ajouter une facture"), True))
            boutons.Controls.Add(Bouton(L("Ouvrir la facture sélectionnée", "Open selected bill"), Sub() OuvrirSelection(), True))
            boutons.Controls.Add(Bouton(L("Aide du tableau de bord", "Dashboard help"), Sub() OuvrirAideTableauDeBord(), True))
        ElseIf page = "À payer bientôt" Then
            boutons.Controls.Add(Bouton(L("Ouvrir la facture", "Open bill"), Sub() OuvrirSelection(), True))
            boutons.Controls.Add(Bouton(L("Marquer payé", "Mark as paid"), Sub() PayerSelection()))
            boutons.Controls.Add(Bouton(L("Réinitialiser les filtres", "Reset filters"), Sub() ReinitialiserFiltresAccueil(), True))
            boutons.Controls.Add(Bouton(L("Aide — À payer bientôt", "Help — Due soon"), Sub() OuvrirAideAccueil(), True))
        Else
            ' On the to-do page, bills and tasks share the grid. Complete and Delete accept only
            ' tasks; Postpone accepts both.
            boutons.Controls.Add(Bouton(L("Nouvelle tâche", "New task"), Sub() AjouterTache()))
            boutons.Controls.Add(Bouton(L("Ouvrir la sélection", "Open selection"), Sub() OuvrirSelection(), True))
            boutons.Controls.Add(Bouton(L("Terminer", "Complete"), Sub() TerminerTache()))
            boutons.Controls.Add(Bouton(L("Reporter", "Postpone"), Sub() ReporterSelection(), True))
            boutons.Controls.Add(Bouton(L("Supprimer la tâche", "Delete task"), Sub() SupprimerTache(), True))
            boutons.Controls.Add(Bouton(L("Réinitialiser les filtres", "Reset filters"), Sub() ReinitialiserFiltresAccueil(), True))
            boutons.Controls.Add(Bouton(L("Aide — À faire aujourd’hui", "Help — To do today"), Sub() OuvrirAideAccueil(), True))
        End If
        boutons.Controls.Add(Bouton(L("Enregistrer en PDF", "Save as PDF"), Sub() ExporterPdf(), True))
        boutons.Controls.Add(Bouton(L("Enregistrer en Excel", "Save as Excel"), Sub() ExporterExcel(), True))
        ' AgencementActions.Ajuster receives the strip, the layout and the strip's row index (1
        ' for filters, 2 for buttons), together with 80 or 70. It is called when each strip's
        ' handle is created and again on every later resize.
        AddHandler zoneFiltres.SizeChanged, Sub() AgencementActions.Ajuster(zoneFiltres, corps, 1, 80)
        AddHandler boutons.SizeChanged, Sub() AgencementActions.Ajuster(boutons, corps, 2, 70)
        AddHandler zoneFiltres.HandleCreated, Sub() AgencementActions.Ajuster(zoneFiltres, corps, 1, 80)
        AddHandler boutons.HandleCreated, Sub() AgencementActions.Ajuster(boutons, corps, 2, 70)
    End Sub

    ''' <summary>
    ''' Always opens the dashboard help topic, whatever the page. OuvrirAideAccueil passes the
    ''' current page name as the topic instead. Each help dialog is modal and is disposed when it
    ''' closes.
    ''' </summary>
    Private Sub OuvrirAideTableauDeBord()
        Using aide As New CentreAide(If(anglais, "en", "fr"), "Tableau de bord", False)
            aide.ShowDialog(FindForm())
        End Using
    End Sub

    Private Sub OuvrirAideAccueil()
        Using aide As New CentreAide(If(anglais, "en", "fr"), page, False)
            aide.ShowDialog(FindForm())
        End Using
    End Sub

    ''' <summary>Ramène les filtres de la page courante à leur état initial sans modifier les données enregistrées.</summary>
    Private Sub ReinitialiserFiltresAccueil()
        ' Each assignment below raises its control's change handler, and that refresh runs to
        ' completion before the next assignment, so several refreshes may run. The final call
        ' ensures that at least one refresh runs even when no value changed.
        If page = "À payer bientôt" Then
            debut.Value = Date.Today.AddDays(-30)
            fin.Value = Date.Today.AddDays(30)
            recherche.Clear()
            filtreStatut.SelectedIndex = 0
            ' Index 0 is the "all" entry that Actualiser always inserts first. The count check
            ' covers lists that no refresh has filled yet.
            If filtreCategorie.Items.Count > 0 Then filtreCategorie.SelectedIndex = 0
            If filtreCompte.Items.Count > 0 Then filtreCompte.SelectedIndex = 0
        ElseIf page = "À faire aujourd’hui" Then
            jour.Value = Date.Today
            filtrePriorite.SelectedIndex = 0
            recherche.Clear()
        End If
        Actualiser()
    End Sub

    ''' <summary>Réduit localement la police des cartes de données pour éviter toute coupure du texte localisé.</summary>
    Private Sub AjusterValeurCarteAccueil(sender As Object, e As EventArgs)
        If page = "Tableau de bord" Then Return

        Dim carte = TryCast(sender, Label)
        If carte Is Nothing OrElse carte.IsDisposed OrElse carte.ClientSize.Width < 80 Then Return

        Dim largeurDisponible As Integer = Math.Max(32, carte.ClientSize.Width - carte.Padding.Horizontal - 12)
        Dim tailleChoisie As Single = 16.0F

        For Each taille As Single In {16.0F, 15.0F, 14.0F, 13.0F, 12.0F, 11.0F, 10.0F}
            Using police As New Font("Segoe UI", taille, FontStyle.Bold)
                If TextRenderer.MeasureText(carte.Text, police).Width <= largeurDisponible Then
                    tailleChoisie = taille
                    Exit For
                End If
            End Using
            tailleChoisie = taille
        Next

        If Math.Abs(carte.Font.Size - tailleChoisie) > 0.1F Then carte.Font = New Font("Segoe UI", tailleChoisie, FontStyle.Bold)
        infoBulles.SetToolTip(carte, carte.Text)
    End Sub

    ''' <summary>
    ''' On the dashboard, each filter is added to the strip as a bold label followed by its control.
    ''' On other pages the pair is wrapped in a non-wrapping block 46 pixels high, so the label
    ''' never wraps away from its control. The block is the title width plus the control width plus
    ''' 24. Example: a title measuring 50 gives a title width of 60, and with a 165-pixel picker the
    ''' block is 249 wide.
    ''' </summary>
    Private Sub AjouterFiltre(titre As String, controle As Control)
        If page = "Tableau de bord" Then
            zoneFiltres.Controls.Add(New Label() With {.Text = titre, .AutoSize = True, .Font = New Font("Segoe UI", 9.8!, FontStyle.Bold), .Margin = New Padding(8, 9, 6, 2), .ForeColor = bleuFonce})
            controle.Margin = New Padding(0, 3, 14, 5)
            zoneFiltres.Controls.Add(controle)
        Else
            Dim police As New Font("Segoe UI", 10!, FontStyle.Bold)
            Dim largeurTitre As Integer = TextRenderer.MeasureText(titre, police).Width + 10
            Dim bloc As New FlowLayoutPanel() With {.Width = largeurTitre + controle.Width + 24, .Height = 46, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False, .AutoScroll = False, .Margin = New Padding(3, 2, 6, 4), .BackColor = Color.Transparent}
            bloc.Controls.Add(New Label() With {.Text = titre, .Width = largeurTitre, .Height = 39, .Font = police, .TextAlign = ContentAlignment.MiddleLeft, .Margin = New Padding(0, 0, 5, 0), .ForeColor = bleuFonce})
            controle.Margin = New Padding(0, 4, 0, 2)
            bloc.Controls.Add(controle)
            zoneFiltres.Controls.Add(bloc)
        End If
    End Sub

    ''' <summary>
    ''' Reads the three bill tables one after another. Each table's name becomes the row's Source
    ''' and is used later to open, pay or postpone the record. One BanqueLocale serves the whole
    ''' pass and is disposed once the pass ends.
    ''' </summary>
    Private Function ToutesFactures() As List(Of LigneAccueil)
        Dim resultat As New List(Of LigneAccueil)
        Using banque As New BanqueLocale(baseLocale.Chemin)
            For Each table In {"Toutes mes factures", "Ajouter une facture", "Factures à payer"}
                For Each f In baseLocale.Lire(table)
                    Dim v = f.Valeurs
                    ' Each field is looked up under several possible names, and the first one with
                    ' text wins, so records saved by different forms are read the same way.
                    Dim echeance = DateFiche(Valeur(v, "Date d’échéance", "Échéance", "Date limite", "Date prévue"))
                    Dim montant = Nombre(Valeur(v, "Montant (CHF)", "Montant", "Montant restant", "Reste à payer"))
                    ' A bill whose amount is zero, negative or unreadable is left out of every
                    ' page and every card.
                    If montant > 0D Then
                        ' Restant is set to 0 for a Payé status without asking the ledger. Any
                        ' other status takes the ledger's remainder for this table and id. An
                        ' unreadable due date becomes Date.MinValue, which the lists treat as "no
                        ' date".
                        resultat.Add(New LigneAccueil() With {
                            .Source = table, .Id = f.Id, .Nature = "Facture", .Valeurs = v, .Libelle = Valeur(v, "Objet", "Objet du paiement", "Description", "Numéro de facture"),
                            .Beneficiaire = Valeur(v, "Bénéficiaire", "Nom du bénéficiaire"), .Categorie = Valeur(v, "Catégorie"),
                            .Compte = Valeur(v, "Compte à débiter", "Compte bancaire"), .Montant = montant,
                            .Restant = If(Valeur(v, "Statut", "État").Equals("Payé", StringComparison.OrdinalIgnoreCase), 0D, banque.ResteFiche(table, f.Id)),
                            .DateLimite = If(echeance, Date.MinValue), .Statut = Valeur(v, "Statut", "État"), .Priorite = Valeur(v, "Priorité")})
                    End If
                Next
            Next
        End Using
        Return resultat
    End Function

    ''' <summary>
    ''' Treats Payé, Paid and Annulé as settled, ignoring case. "Partiellement payé" is not
    ''' included, so partly paid bills still count as due. ToutesFactures forces Restant to 0 only
    ''' for Payé, so this check is what keeps Paid and cancelled bills out of the due lists.
    ''' </summary>
    Private Shared Function EstPayee(item As LigneAccueil) As Boolean
        Return String.Equals(item.Statut, "Payé", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(item.Statut, "Annulé", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(item.Statut, "Paid", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Tasks are read without any ledger lookup. A missing or unreadable Date places the task on
    ''' today, so it shows on today's to-do list instead of disappearing. Priority and status keep
    ''' their stored values, or empty text.
    ''' </summary>
    Private Function ToutesTaches() As List(Of LigneAccueil)
        Dim resultat As New List(Of LigneAccueil)
        For Each f In baseLocale.Lire(TABLE_TACHES)
            Dim v = f.Valeurs
            Dim jour = DateFiche(Valeur(v, "Date"))
            resultat.Add(New LigneAccueil() With {.Source = TABLE_TACHES, .Id = f.Id, .Nature = "Tâche", .Libelle = Valeur(v, "Titre"), .DateLimite = If(jour, Date.Today), .Priorite = Valeur(v, "Priorité"), .Statut = Valeur(v, "Statut"), .Valeurs = v})
        Next
        Return resultat
    End Function

    ''' <summary>
    ''' Clears the rows, then the columns, and rebuilds both on every refresh, so any column width
    ''' the user set is lost at the next refresh. Columns are named c0, c1 and so on, except the
    ''' last.
    ''' </summary>
    Private Sub InitialiserColonnes(ParamArray entetes As String())
        grille.Rows.Clear() : grille.Columns.Clear()
        For i = 0 To entetes.Length - 1
            ' The last column is the status; its name lets the main window translate its values.
            grille.Columns.Add(If(i = entetes.Length - 1, "Statut", "c" & i.ToString(CultureInfo.InvariantCulture)), entetes(i))
        Next
    End Sub

    ''' <summary>
    ''' Values must be given in column order. The record is stored in the row's Tag, which Selection
    ''' reads back. An unpaid bill with a known date before today is drawn in red. Tasks are never
    ''' drawn in red, and the check uses today, not the to-do page's chosen day.
    ''' </summary>
    Private Sub LigneVisible(item As LigneAccueil, ParamArray valeurs As String())
        Dim index = grille.Rows.Add(valeurs.Cast(Of Object)().ToArray())
        grille.Rows(index).Tag = item
        lignes.Add(item)
        If item.Nature = "Facture" AndAlso item.DateLimite <> Date.MinValue AndAlso item.DateLimite < Date.Today AndAlso Not EstPayee(item) Then
            grille.Rows(index).DefaultCellStyle.ForeColor = Color.FromArgb(175, 48, 37)
        End If
    End Sub

    ''' <summary>
    ''' Sets the value text of card i (0 to 3) and renames its title, which is found through the
    ''' parent panel by the name TitreCarte. Each page sets all four cards on every refresh, so the
    ''' titles always match the current page and language.
    ''' </summary>
    Private Sub Carte(i As Integer, nom As String, valeur As String)
        cartes(i).Text = valeur
        Dim parent = TryCast(cartes(i).Parent, Panel)
        If parent IsNot Nothing Then
            Dim titre = parent.Controls.OfType(Of Label)().FirstOrDefault(Function(c) c.Name = "TitreCarte")
            If titre IsNot Nothing Then titre.Text = nom
        End If
    End Sub

    ''' <summary>
    ''' The single refresh path for every page: reload the bills from storage, recompute the cards,
    ''' rebuild the grid. The flag is cleared in Finally, so an exception cannot leave refreshing
    ''' blocked. The grid layout helper runs after the guarded section and only on the list pages.
    ''' </summary>
    Private Sub Actualiser()
        If grille.IsDisposed OrElse enActualisation Then Return
        enActualisation = True
        Try
            Dim factures = ToutesFactures() : lignes.Clear()
            If page = "Tableau de bord" Then
                ' Income is the sum over every income record of the net amount, or the gross
                ' amount when net is missing. An unreadable amount adds 0.
                Dim revenus = baseLocale.Lire("Tous mes revenus").Sum(Function(f) Nombre(Valeur(f.Valeurs, "Montant net", "Montant brut")))
                ' As the notice on the page says, the cards ignore the list filters: they are
                ' computed from every bill before any filtering.
                Dim aPayer = factures.Where(Function(f) Not EstPayee(f) AndAlso f.Restant > 0D).ToList()
                Dim resteAvance = aPayer.Sum(Function(f) f.Restant)
                ' The paid total is the amount minus the remainder, summed over every bill that is
                ' not cancelled. Example: a 120.00 bill with 45.00 left adds 75.00. A 120.00 bill
                ' marked Payé adds the full 120.00, because its remainder is forced to 0.
                Dim payees = factures.Where(Function(f) Not f.Statut.Equals("Annulé", StringComparison.OrdinalIgnoreCase)).Sum(Function(f) f.Montant - f.Restant)
                Carte(0, L("Revenus saisis", "Recorded income"), $"{revenus:N2} CHF")
                Carte(1, L("Factures à payer", "Unpaid bills"), $"{resteAvance:N2} CHF")
                Carte(2, L("Factures payées", "Paid bills"), $"{payees:N2} CHF")
                ' Counts every bill read from the three tables, paid and cancelled ones included.
                Carte(3, L("Factures enregistrées", "Saved bills"), factures.Count.ToString(CultureInfo.InvariantCulture))
                InitialiserColonnes(L("Échéance", "Due date"), L("Bénéficiaire", "Payee"), L("Objet", "Description"), L("Reste à payer", "Outstanding"), L("État", "Status"))
                ' The dashboard uses fixed column widths instead of fill mode. The five widths
                ' match the five headers just created.
                grille.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
                Dim largeursDashboard = {140, 225, 340, 165, 155}
                For i = 0 To grille.Columns.Count - 1
                    grille.Columns(i).Width = largeursDashboard(i)
                    ' Each minimum width is the smaller of the column's width and 120. Every width
                    ' here is at least 140, so each minimum is 120.
                    grille.Columns(i).MinimumWidth = Math.Min(largeursDashboard(i), 120)
                Next

                ' The listed bills are unpaid, have a remainder and have a known date, sorted
                ' earliest first. A bill with no readable date still counts in the card total but
                ' is not listed.
                Dim liste = aPayer.Where(Function(x) x.DateLimite <> Date.MinValue).OrderBy(Function(x) x.DateLimite).ToList()
                Select Case filtreDashboard.SelectedIndex
                    Case 1 : liste = liste.Where(Function(x) x.DateLimite < Date.Today).ToList()
                    Case 2 : liste = liste.Where(Function(x) x.DateLimite >= Date.Today AndAlso x.DateLimite <= Date.Today.AddDays(30)).ToList()
                End Select
                Dim recherche As String = Me.recherche.Text.Trim()
                ' The search matches any part of the payee, description, category or account,
                ' ignoring case under the current culture.
                If recherche.Length > 0 Then liste = liste.Where(Function(x) (x.Beneficiaire & " " & x.Libelle & " " & x.Categorie & " " & x.Compte).IndexOf(recherche, StringComparison.CurrentCultureIgnoreCase) >= 0).ToList()
                ' Only the first 200 rows left after filtering are shown, and the exports copy
                ' only what the grid shows. A bill due today is labelled "À payer"; only earlier
                ' dates are labelled "En retard".
                For Each item In liste.Take(200)
                    LigneVisible(item, item.DateLimite.ToString("dd.MM.yyyy", CultureInfo.InvariantCulture), item.Beneficiaire, item.Libelle, $"{item.Restant:N2} CHF", If(item.DateLimite < Date.Today, L("En retard", "Overdue"), L("À payer", "Unpaid")))
                Next
            ElseIf page = "À payer bientôt" Then
                ' The date range includes both ends and compares whole days. Bills without a
                ' readable date never appear on this page.
                Dim echeances = factures.Where(Function(f) f.DateLimite <> Date.MinValue AndAlso f.DateLimite >= debut.Value.Date AndAlso f.DateLimite <= fin.Value.Date).ToList()
                ' The choice lists are built from every bill, not only those in the range, so
                ' choosing a category can leave the grid empty.
                Dim categories = factures.Select(Function(x) x.Categorie).Where(Function(x) x.Length > 0).Distinct().OrderBy(Function(x) x).ToList()
                ' The current choices are read before the lists are cleared, so they can be
                ' restored afterwards.
                Dim categorieSelectionnee As String = If(filtreCategorie.SelectedItem Is Nothing, "", filtreCategorie.SelectedItem.ToString())
                Dim compteSelectionne As String = If(filtreCompte.SelectedItem Is Nothing, "", filtreCompte.SelectedItem.ToString())
                Dim toutesCategories As String = L("Toutes les catégories", "All categories")
                Dim tousComptes As String = L("Tous les comptes", "All accounts")

                filtreCategorie.BeginUpdate()
                filtreCategorie.Items.Clear()
                filtreCategorie.Items.Add(toutesCategories)
                For Each categorie In categories
                    filtreCategorie.Items.Add(categorie)
                Next
                ' The previous choice is kept if it still exists; otherwise "all" is selected.
                ' Assigning SelectedItem raises SelectedIndexChanged, and enActualisation stops
                ' that event from starting a nested refresh.
                filtreCategorie.SelectedItem = If(categories.Contains(categorieSelectionnee), categorieSelectionnee, toutesCategories)
                filtreCategorie.EndUpdate()

                Dim comptes = factures.Select(Function(x) x.Compte).Where(Function(x) x.Length > 0).Distinct().OrderBy(Function(x) x).ToList()
                filtreCompte.BeginUpdate()
                filtreCompte.Items.Clear()
                filtreCompte.Items.Add(tousComptes)
                For Each compte In comptes
                    filtreCompte.Items.Add(compte)
                Next
                filtreCompte.SelectedItem = If(comptes.Contains(compteSelectionne), compteSelectionne, tousComptes)
                filtreCompte.EndUpdate()

                Select Case filtreStatut.SelectedIndex
                    ' Index 1 ("all") has no case and leaves the list unfiltered. The overdue
                    ' choice compares with today, whatever range is chosen.
                    Case 0 : echeances = echeances.Where(Function(f) Not EstPayee(f)).ToList()
                    Case 2 : echeances = echeances.Where(Function(f) Not EstPayee(f) AndAlso f.DateLimite < Date.Today).ToList()
                    Case 3 : echeances = echeances.Where(Function(f) f.Statut.Equals("Partiellement payé", StringComparison.OrdinalIgnoreCase)).ToList()
                End Select
                ' Index 0 is the "all" entry, so only a real choice filters. The comparison is
                ' exact and case-sensitive.
                If filtreCategorie.SelectedIndex > 0 Then echeances = echeances.Where(Function(f) f.Categorie = filtreCategorie.SelectedItem.ToString()).ToList()
                If filtreCompte.SelectedIndex > 0 Then echeances = echeances.Where(Function(f) f.Compte = filtreCompte.SelectedItem.ToString()).ToList()
                Dim recherche As String = Me.recherche.Text.Trim()
                If recherche.Length > 0 Then echeances = echeances.Where(Function(f) (f.Beneficiaire & " " & f.Libelle & " " & f.Compte & " " & f.Categorie).IndexOf(recherche, StringComparison.CurrentCultureIgnoreCase) >= 0).ToList()

                ' Unlike the dashboard, the cards here describe the filtered list.
                Carte(0, L("Factures affichées", "Visible bills"), echeances.Count.ToString(CultureInfo.InvariantCulture))
                Carte(1, L("Reste à payer", "Amount outstanding"), $"{echeances.Sum(Function(f) f.Restant):N2} CHF")
                Carte(2, L("En retard", "Overdue"), echeances.Where(Function(f) f.DateLimite < Date.Today AndAlso Not EstPayee(f)).Count().ToString(CultureInfo.InvariantCulture))
                Carte(3, L("Paiements partiels", "Partial payments"), echeances.Where(Function(f) f.Statut.Equals("Partiellement payé", StringComparison.OrdinalIgnoreCase)).Count().ToString(CultureInfo.InvariantCulture))
                InitialiserColonnes(L("Échéance", "Due date"), L("Bénéficiaire", "Payee"), L("Catégorie", "Category"), L("Reste à payer", "Outstanding"), L("Statut", "Status"))
                For Each f In echeances.OrderBy(Function(x) x.DateLimite)
                    ' An empty stored status is shown as "À payer" or "Unpaid"; any other status
                    ' is shown as stored. Dates are formatted with the machine culture here,
                    ' whereas the dashboard uses dd.MM.yyyy.
                    LigneVisible(f, f.DateLimite.ToShortDateString(), f.Beneficiaire, f.Categorie, $"{f.Restant:N2} CHF", If(f.Statut.Length > 0, f.Statut, L("À payer", "Unpaid")))
                Next
            Else
                ' The chosen day replaces today as the cut-off. The list holds unpaid bills with a
                ' remainder due on or before that day, plus tasks dated on or before it that are
                ' not Terminée. Tasks are never tested on their remainder.
                Dim jour = Me.jour.Value.Date
                Dim echeances = factures.Where(Function(f) Not EstPayee(f) AndAlso f.Restant > 0D AndAlso f.DateLimite <> Date.MinValue AndAlso f.DateLimite <= jour).ToList()
                Dim taches = ToutesTaches().Where(Function(f) f.DateLimite <= jour AndAlso Not f.Statut.Equals("Terminée", StringComparison.OrdinalIgnoreCase)).ToList()
                Dim aTraiter = echeances.Concat(taches).ToList()
                ' Empty priority counts as Normale. A bill with no stored priority therefore
                ' appears under Normal and is hidden under High or Low. Example: filter index 1
                ' maps to Haute through the array.
                If filtrePriorite.SelectedIndex > 0 Then
                    Dim priorites() As String = {"", "Haute", "Normale", "Faible"}
                    Dim priorite = priorites(filtrePriorite.SelectedIndex)
                    aTraiter = aTraiter.Where(Function(f) (If(f.Priorite.Length = 0, "Normale", f.Priorite)) = priorite).ToList()
                End If
                Dim texteRecherche As String = recherche.Text.Trim()
                ' The search covers only the title and the payee here. A task has no payee, which
                ' concatenates as empty text.
                If texteRecherche.Length > 0 Then aTraiter = aTraiter.Where(Function(f) (f.Libelle & " " & f.Beneficiaire).IndexOf(texteRecherche, StringComparison.CurrentCultureIgnoreCase) >= 0).ToList()

                Carte(0, L("À traiter", "To handle"), aTraiter.Count.ToString(CultureInfo.InvariantCulture))
                Carte(1, L("Factures", "Bills"), aTraiter.Where(Function(f) f.Nature = "Facture").Count().ToString(CultureInfo.InvariantCulture))
                Carte(2, L("Tâches", "Tasks"), aTraiter.Where(Function(f) f.Nature = "Tâche").Count().ToString(CultureInfo.InvariantCulture))
                ' Overdue means before the chosen day, so picking a later day marks more rows as
                ' overdue.
                Carte(3, L("En retard", "Overdue"), aTraiter.Where(Function(f) f.DateLimite < jour).Count().ToString(CultureInfo.InvariantCulture))
                InitialiserColonnes(L("Type", "Type"), L("Tâche / facture", "Task / bill"), L("Date limite", "Due date"), L("Importance", "Priority"), L("État", "Status"))
                For Each f In aTraiter.OrderBy(Function(x) x.DateLimite)
                    ' Stored values are French. In English only the known values are translated;
                    ' any other value is shown as stored.
                    Dim priorite = If(f.Priorite.Length > 0, f.Priorite, "Normale")
                    If anglais Then
                        Select Case priorite
                            Case "Haute" : priorite = "High"
                            Case "Normale" : priorite = "Normal"
                            Case "Faible" : priorite = "Low"
                        End Select
                    End If
                    Dim etat = If(f.Statut.Length > 0, f.Statut, "À faire")
                    If anglais Then
                        Select Case etat
                            Case "À faire" : etat = "To do"
                            Case "En cours" : etat = "In progress"
                            Case "Terminée" : etat = "Completed"
                            Case "Partiellement payé" : etat = "Partially paid"
                            Case "Payé" : etat = "Paid"
                        End Select
                    End If
                    ' The label column shows the description, or the payee when the description is
                    ' empty. In French the type column shows the stored nature, Facture or Tâche.
                    LigneVisible(f, L(f.Nature, If(f.Nature = "Facture", "Bill", "Task")), If(f.Libelle.Length > 0, f.Libelle, f.Beneficiaire), f.DateLimite.ToShortDateString(), priorite, etat)
                Next
            End If
        Finally
            enActualisation = False
        End Try

        If page <> "Tableau de bord" Then AgencementGrilles.Ajuster(grille)
    End Sub

    ''' <summary>
    ''' Returns Nothing when no row is selected or the selected row carries no record. The callers
    ''' turn Nothing into an InvalidOperationException.
    ''' </summary>
    Private Function Selection() As LigneAccueil
        If grille.SelectedRows.Count = 0 Then Return Nothing
        Return TryCast(grille.SelectedRows(0).Tag, LigneAccueil)
    End Function

    Private Sub OuvrirSelection()
        Dim item = Selection()
        If item Is Nothing Then Throw New InvalidOperationException(L("Sélectionnez une ligne.", "Select a row."))
        ' A bill is handed to the host through the callback, with its source table and id. A task
        ' opens the task editor directly in this panel.
        If item.Nature = "Facture" Then ouvrirFiche(item.Source, item.Id) Else ModifierTache(item)
    End Sub

    ''' <summary>Enregistre un versement sur l’une des factures déjà listées, sans envoyer de fichier bancaire.</summary>
    Private Sub PayerSelection()
        Dim item = Selection()
        If item Is Nothing OrElse item.Nature <> "Facture" Then Throw New InvalidOperationException(L("Sélectionnez une facture.", "Select a bill."))
        ' The bill is refused when it is paid or cancelled, or when its remainder is 0 or less.
        If EstPayee(item) OrElse item.Restant <= 0D Then Throw New InvalidOperationException(L("Cette facture est déjà payée ou annulée.", "This bill is already paid or cancelled."))

        Using banque As New BanqueLocale(baseLocale.Chemin)
            Dim comptes = banque.ListeComptes(True)
            ' With no bank account, the user is sent to the accounts page and nothing is recorded.
            ' This path returns before the refresh at the end.
            If comptes.Count = 0 Then MessageBox.Show(L("Créez d'abord un compte bancaire dans « Mes comptes ».", "Create a bank account in My accounts first."), "Paiements Pro") : naviguer("Mes comptes") : Return

            Using fenetre As New Form() With {.Text = L("Enregistrer un paiement bancaire", "Record a bank payment"), .StartPosition = FormStartPosition.CenterParent, .ClientSize = New Size(655, 365), .MinimumSize = New Size(655, 365), .Font = New Font("Segoe UI", 10.5!), .AutoScaleMode = AutoScaleMode.Dpi, .FormBorderStyle = FormBorderStyle.FixedDialog, .MaximizeBox = False, .MinimizeBox = False}
                Dim panneau As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 5, .Padding = New Padding(20, 15, 20, 16)}
                panneau.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 185))
                panneau.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
                For i = 0 To 3
                    panneau.RowStyles.Add(New RowStyle(SizeType.Absolute, 62))
                Next
                panneau.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
                fenetre.Controls.Add(panneau)

                Dim titre As New Label() With {.Text = $"{item.Beneficiaire} — {item.Montant:N2} CHF", .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 12.0F, FontStyle.Bold), .ForeColor = bleuFonce, .AutoEllipsis = True}
                panneau.Controls.Add(titre, 0, 0) : panneau.SetColumnSpan(titre, 2)

                Dim comptesListe As New ComboBox() With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList}
                ' Accounts are listed by their display value in list order, so the selected index
                ' maps straight back to the key passed to the ledger.
                For Each compte In comptes : comptesListe.Items.Add(compte.Value) : Next
                comptesListe.SelectedIndex = 0
                panneau.Controls.Add(New Label() With {.Text = L("Compte :", "Account:"), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 1)
                panneau.Controls.Add(comptesListe, 1, 1)

                Dim montant As New NumericUpDown() With {.DecimalPlaces = 2, .Maximum = 999999999, .Minimum = 0.01D, .Dock = DockStyle.Fill, .ThousandsSeparator = True}
                ' The amount is read again from the ledger rather than from the row, then kept
                ' between 0.01 and the control's maximum. Example: a remainder of 0.004 becomes
                ' 0.01, while 45.50 stays 45.50.
                montant.Value = Math.Max(0.01D, Math.Min(montant.Maximum, banque.ResteFiche(item.Source, item.Id)))
                panneau.Controls.Add(New Label() With {.Text = L("Versement :", "Payment:"), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 2)
                panneau.Controls.Add(montant, 1, 2)

                Dim datePaiement As New DateTimePicker() With {.Format = DateTimePickerFormat.Short, .Dock = DockStyle.Fill}
                panneau.Controls.Add(New Label() With {.Text = L("Date du paiement :", "Payment date:"), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 3)
                panneau.Controls.Add(datePaiement, 1, 3)

                Dim valider As New Button() With {.Text = L("Confirmer le règlement", "Confirm payment"), .Width = 260, .Height = 49, .DialogResult = DialogResult.OK, .Dock = DockStyle.Right, .BackColor = bleu, .ForeColor = Color.White}
                panneau.Controls.Add(valider, 1, 4) : fenetre.AcceptButton = valider
                ' Two steps must succeed before anything is written: the dialog must close with
                ' OK, and the follow-up question must be answered Yes. Otherwise the method
                ' returns without refreshing.
                If fenetre.ShowDialog(FindForm()) <> DialogResult.OK Then Return
                If MessageBox.Show(L("Confirmer ce débit dans le journal bancaire local ? Aucun paiement n'est envoyé à la banque.", "Record this debit in the local bank ledger? No payment is sent to the bank."), "Paiements Pro", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
                ' The ledger receives the bill's table and id, the chosen account key, the payment
                ' date without time, and the amount. The list is refreshed only after both Using
                ' blocks have closed.
                banque.ComptabiliserFiche(item.Source, item.Id, comptes(comptesListe.SelectedIndex).Key, datePaiement.Value.Date, montant.Value)
            End Using
        End Using
        Actualiser()
    End Sub

    Private Sub AjouterTache()
        ModifierTache(Nothing)
    End Sub

    ''' <summary>Crée ou modifie une tâche purement ménagère, distincte du système bancaire.</summary>
    Private Sub ModifierTache(existante As LigneAccueil)
        Using fenetre As New Form() With {.Text = L("Tâche du ménage", "Household task"), .StartPosition = FormStartPosition.CenterParent, .ClientSize = New Size(740, 398), .MinimumSize = New Size(740, 398), .Font = New Font("Segoe UI", 11.0F), .AutoScaleMode = AutoScaleMode.Dpi, .FormBorderStyle = FormBorderStyle.FixedDialog, .MaximizeBox = False, .MinimizeBox = False}
            Dim panneau As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 5, .Padding = New Padding(24, 20, 24, 20)}
            panneau.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 184))
            panneau.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            For i = 0 To 2
                panneau.RowStyles.Add(New RowStyle(SizeType.Absolute, 66))
            Next
            panneau.RowStyles.Add(New RowStyle(SizeType.Absolute, 60))
            panneau.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            fenetre.Controls.Add(panneau)

            Dim description As New TextBox() With {.Dock = DockStyle.Fill, .Margin = New Padding(0, 13, 0, 13), .Text = If(existante Is Nothing, "", existante.Libelle)}
            ' A new task has no existing record, and its date defaults to the day chosen on the
            ' page.
            Dim jour As New DateTimePicker() With {.Dock = DockStyle.Fill, .Margin = New Padding(0, 13, 0, 13), .Format = DateTimePickerFormat.Short, .Value = If(existante Is Nothing, Me.jour.Value.Date, existante.DateLimite)}
            Dim priorite As New ComboBox() With {.Dock = DockStyle.Fill, .Margin = New Padding(0, 13, 0, 13), .DropDownStyle = ComboBoxStyle.DropDownList}
            priorite.Items.AddRange({L("Normale", "Normal"), L("Haute", "High"), L("Faible", "Low")})
            Dim valeurPriorite = If(existante Is Nothing, "", existante.Priorite)
            ' The combo order is Normale, Haute, Faible, and the array written back below uses the
            ' same order. Any stored value other than Haute or Faible, empty included, opens as
            ' Normale.
            priorite.SelectedIndex = If(valeurPriorite = "Haute", 1, If(valeurPriorite = "Faible", 2, 0))

            panneau.Controls.Add(New Label() With {.Text = L("Description :", "Description:"), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Segoe UI", 10.5!, FontStyle.Bold)}, 0, 0)
            panneau.Controls.Add(description, 1, 0)
            panneau.Controls.Add(New Label() With {.Text = L("Date limite :", "Due date:"), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Segoe UI", 10.5!, FontStyle.Bold)}, 0, 1)
            panneau.Controls.Add(jour, 1, 1)
            panneau.Controls.Add(New Label() With {.Text = L("Priorité :", "Priority:"), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Segoe UI", 10.5!, FontStyle.Bold)}, 0, 2)
            panneau.Controls.Add(priorite, 1, 2)
            Dim note As New Label() With {.Text = L("La tâche est enregistrée localement et peut être terminée ou reportée.", "The task is stored locally and can be completed or postponed."), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .ForeColor = Color.FromArgb(72, 88, 112)}
            panneau.Controls.Add(note, 0, 3) : panneau.SetColumnSpan(note, 2)

            Dim valider As New Button() With {.Text = L("Enregistrer la tâche", "Save task"), .Dock = DockStyle.Right, .Width = 255, .Height = 49, .DialogResult = DialogResult.OK, .BackColor = bleu, .ForeColor = Color.White, .Font = New Font("Segoe UI", 10.5!, FontStyle.Bold)}
            panneau.Controls.Add(valider, 1, 4) : fenetre.AcceptButton = valider
            If fenetre.ShowDialog(FindForm()) <> DialogResult.OK Then Return
            ' The check runs after the dialog has closed, so an empty description discards what
            ' was typed and surfaces as a warning from the calling handler.
            If String.IsNullOrWhiteSpace(description.Text) Then Throw New InvalidOperationException(L("La description est obligatoire.", "Description is required."))

            ' Only the title, date, priority and status are written, all taken from the dialog. A
            ' new task starts at "À faire" and is saved with id 0. An edited task keeps its status
            ' and id. The date is saved as yyyy-MM-dd.
            Dim priorites() As String = {"Normale", "Haute", "Faible"}
            baseLocale.Enregistrer(TABLE_TACHES, New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                {"Titre", description.Text.Trim()}, {"Date", jour.Value.Date.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)},
                {"Priorité", priorites(priorite.SelectedIndex)}, {"Statut", If(existante Is Nothing, "À faire", existante.Statut)}
            }, If(existante Is Nothing, 0L, existante.Id))
        End Using
        Actualiser()
    End Sub

    ''' <summary>
    ''' A bill is refused, with a message that points to the payment action. The stored fields are
    ''' copied into a new case-insensitive dictionary, so the row's own dictionary is not changed
    ''' and every field other than Statut is saved back unchanged.
    ''' </summary>
    Private Sub TerminerTache()
        Dim t = Selection()
        If t Is Nothing OrElse t.Nature <> "Tâche" Then Throw New InvalidOperationException(L("Sélectionnez une tâche personnelle. Pour une facture, utilisez « Marquer payé » dans « À payer bientôt ».", "Select a personal task. For bills, use Mark as paid under Due soon."))
        Dim valeurs = New Dictionary(Of String, String)(t.Valeurs, StringComparer.OrdinalIgnoreCase)
        valeurs("Statut") = "Terminée"
        baseLocale.Enregistrer(TABLE_TACHES, valeurs, t.Id)
        Actualiser()
    End Sub

    ''' <summary>
    ''' Works for both bills and tasks. The proposed date is one day after the current one, and only
    ''' a strictly later day is accepted. That check runs after the dialog has closed.
    ''' </summary>
    Private Sub ReporterSelection()
        Dim item = Selection()
        If item Is Nothing Then Throw New InvalidOperationException(L("Sélectionnez une ligne.", "Select a row."))
        Using fenetre As New Form() With {.Text = L("Reporter l’échéance", "Postpone due date"), .StartPosition = FormStartPosition.CenterParent, .ClientSize = New Size(460, 165), .Font = New Font("Segoe UI", 11.0F), .AutoScaleMode = AutoScaleMode.Dpi}
            Dim nouvelleDate As New DateTimePicker() With {.Format = DateTimePickerFormat.Short, .Location = New Point(25, 26), .Width = 220, .Value = item.DateLimite.AddDays(1)}
            Dim valider As New Button() With {.Text = L("Confirmer", "Confirm"), .Location = New Point(265, 22), .Width = 155, .Height = 45, .DialogResult = DialogResult.OK}
            fenetre.Controls.Add(nouvelleDate) : fenetre.Controls.Add(valider) : fenetre.AcceptButton = valider
            If fenetre.ShowDialog(FindForm()) <> DialogResult.OK Then Return
            If nouvelleDate.Value.Date <= item.DateLimite Then Throw New InvalidOperationException(L("Choisissez une date postérieure à la date actuelle de la tâche.", "Choose a date after the current due date."))
            ' A bill needs an extra Yes before its tracking date is changed.
            If item.Nature = "Facture" AndAlso MessageBox.Show(L("Cette modification concerne uniquement la date de suivi dans Paiements Pro. Elle ne modifie pas l’échéance contractuelle auprès du créancier. Continuer ?", "This only changes the tracking date in Paiements Pro, not the creditor's contractual due date. Continue?"), "Paiements Pro", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return
            Dim valeurs = New Dictionary(Of String, String)(item.Valeurs, StringComparer.OrdinalIgnoreCase)
            ' A task stores its date under Date. A bill uses the first of the four due-date keys
            ' that exists in the record, or "Date d’échéance" when none exists. The value is
            ' written as yyyy-MM-dd.
            If item.Nature = "Tâche" Then
                valeurs("Date") = nouvelleDate.Value.Date.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            Else
                Dim datesFacture = {"Date d’échéance", "Échéance", "Date limite", "Date prévue"}
                Dim cle = datesFacture.FirstOrDefault(Function(k) valeurs.ContainsKey(k))
                If String.IsNullOrWhiteSpace(cle) Then cle = "Date d’échéance"
                valeurs(cle) = nouvelleDate.Value.Date.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            End If
            ' The record is saved to the table it came from, with all its other fields kept.
            baseLocale.Enregistrer(item.Source, valeurs, item.Id)
        End Using
        Actualiser()
    End Sub

    ''' <summary>
    ''' Only tasks can be deleted here, and only after a Yes. A bill is refused before any question
    ''' is asked.
    ''' </summary>
    Private Sub SupprimerTache()
        Dim t = Selection()
        If t Is Nothing OrElse t.Nature <> "Tâche" Then Throw New InvalidOperationException(L("Vous pouvez supprimer ici uniquement une tâche personnelle, pas une facture.", "Only personal tasks may be deleted here, not bills."))
        If MessageBox.Show(L("Supprimer cette tâche ?", "Delete this task?"), "Paiements Pro", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
            baseLocale.Supprimer(TABLE_TACHES, t.Id)
            Actualiser()
        End If
    End Sub

    ''' <summary>
    ''' Headers and values are taken from the grid as displayed, so the exports follow the current
    ''' filters, the dashboard's 200-row cap and the chosen language.
    ''' </summary>
    Private Function ColonnesExport() As List(Of String)
        Return grille.Columns.Cast(Of DataGridViewColumn)().Select(Function(col) col.HeaderText).ToList()
    End Function

    ''' <summary>
    ''' The new-row placeholder is skipped, and Convert.ToString turns an empty cell into an empty
    ''' string.
    ''' </summary>
    Private Function LignesExport() As List(Of List(Of String))
        Return grille.Rows.Cast(Of DataGridViewRow)().
            Where(Function(r) Not r.IsNewRow).
            Select(Function(r) r.Cells.Cast(Of DataGridViewCell)().Select(Function(c) Convert.ToString(c.Value)).ToList()).
            ToList()
    End Function

    ''' <summary>
    ''' The suggested file name carries the current date and time. The report title is the page
    ''' name, or its English label when English is on. A cancelled dialog writes nothing.
    ''' </summary>
    Private Sub ExporterExcel()
        Using sfd As New SaveFileDialog() With {.Title = L("Enregistrer un rapport Excel", "Save Excel report"), .Filter = "Excel (*.xlsx)|*.xlsx", .FileName = "PaiementsPro_Accueil_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".xlsx"}
            If sfd.ShowDialog(FindForm()) = DialogResult.OK Then
                RapportsBureautiques.CreerExcel(sfd.FileName, L(page, If(page = "Tableau de bord", "Dashboard", If(page = "À payer bientôt", "Due soon", "To do today"))), ColonnesExport(), LignesExport(), anglais)
                MessageBox.Show(L("Le classeur Excel a été enregistré.", "Excel workbook saved."), "Paiements Pro")
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Same flow as the Excel export: the same headers and rows are handed to the PDF writer.
    ''' </summary>
    Private Sub ExporterPdf()
        Using sfd As New SaveFileDialog() With {.Title = L("Enregistrer un rapport PDF", "Save PDF report"), .Filter = "PDF (*.pdf)|*.pdf", .FileName = "PaiementsPro_Accueil_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".pdf"}
            If sfd.ShowDialog(FindForm()) = DialogResult.OK Then
                RapportsBureautiques.CreerPdf(sfd.FileName, L(page, If(page = "Tableau de bord", "Dashboard", If(page = "À payer bientôt", "Due soon", "To do today"))), ColonnesExport(), LignesExport(), anglais)
                MessageBox.Show(L("Le rapport PDF a été enregistré.", "PDF report saved."), "Paiements Pro")
            End If
        End Using
    End Sub
End Class
