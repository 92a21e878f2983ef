' A statistics screen that shows one report, chosen by the French title of the screen definition
' it is given. The constructor loads the account list, Construire lays out every control once, and
' Actualiser then runs. Construire builds a single-column grid: action buttons, filters, an
' optional row of four indicator cards, a chart, a data grid and a status line. Every filter
' change calls Actualiser. It filters movements by currency and account, hands them to one Rapport
' function, and binds the returned DataTable and chart points. The Rapport functions and
' Actualiser also fill the cards. The last table is kept so Exporter can write it to Excel or PDF,
' and the enChargement flag stops one refresh from starting inside another.
Imports System.Data
Imports System.Globalization

''' <summary>
''' Each instance serves a single screen, fixed at construction by rubrique.Titre. Titles are
''' compared as exact French strings everywhere below, so a title that matches none of the five
''' known ones gets no indicator row, no help button and an empty table.
''' </summary>
Public NotInheritable Class PanneauStatistiques
    Inherits UserControl

    ''' <summary>
    ''' Only its Chemin is used, passed to the statistics engine that supplies accounts, movements
    ''' and bills.
    ''' </summary>
    Private ReadOnly depot As BaseLocale
    Private ReadOnly rubrique As EcranDefinition
    ''' <summary>
    ''' True only when the language code is exactly "en". Any other code, including an empty one,
    ''' yields French text through L.
    ''' </summary>
    Private ReadOnly anglais As Boolean
    ''' <summary>
    ''' Receives the French title of another screen when a navigation button is clicked.
    ''' </summary>
    Private ReadOnly naviguer As Action(Of String)
    ''' <summary>
    ''' Accent colour shared by primary buttons, secondary button text and borders, and the grid
    ''' header background.
    ''' </summary>
    Private ReadOnly bleu As Color = Color.FromArgb(5, 118, 214)
    ''' <summary>
    ''' Root grid. Its rows are, in order: actions, filters, indicator cards (only on the five known
    ''' screens), chart, data grid, status line.
    ''' </summary>
    Private ReadOnly cadre As New TableLayoutPanel()
    Private ReadOnly actions As New FlowLayoutPanel()
    Private ReadOnly filtres As New FlowLayoutPanel()
    Private ReadOnly liste As New DataGridView()
    Private ReadOnly graphique As New GraphiqueStatistiques()
    Private ReadOnly info As New Label()
    ''' <summary>
    ''' Date range pickers. They default to 1 January of the current year through today, and are
    ''' hidden on the yearly comparison screen, which uses annee1 and annee2 instead.
    ''' </summary>
    Private ReadOnly debut As New DateTimePicker()
    Private ReadOnly fin As New DateTimePicker()
    Private ReadOnly comptes As New ComboBox()
    Private ReadOnly devises As New ComboBox()
    Private ReadOnly categories As New ComboBox()
    ''' <summary>
    ''' Year selectors, configured and placed in the filter bar only on the yearly comparison
    ''' screen.
    ''' </summary>
    Private ReadOnly annee1 As New NumericUpDown()
    Private ReadOnly annee2 As New NumericUpDown()
    Private ReadOnly indicateursGeneraux As New TableLayoutPanel()
    ''' <summary>
    ''' Value labels of the four overview cards, in card order. The update method indexes them 0 to
    ''' 3 and returns early unless exactly four exist, which happens only after the matching
    ''' Construire method ran.
    ''' </summary>
    Private ReadOnly chiffresGeneraux As New List(Of Label)()
    Private ReadOnly indicateursCategories As New TableLayoutPanel()
    Private ReadOnly chiffresCategories As New List(Of Label)()
    Private ReadOnly indicateursSoldes As New TableLayoutPanel()
    Private ReadOnly chiffresSoldes As New List(Of Label)()
    Private ReadOnly indicateursAnnuels As New TableLayoutPanel()
    Private ReadOnly chiffresAnnuels As New List(Of Label)()
    ''' <summary>
    ''' Title labels of the yearly cards, rewritten on each refresh because they contain the
    ''' selected years.
    ''' </summary>
    Private ReadOnly libellesAnnuels As New List(Of Label)()
    Private ReadOnly indicateursPonctualite As New TableLayoutPanel()
    Private ReadOnly chiffresPonctualite As New List(Of Label)()
    Private ReadOnly beneficiairesPonctualite As New ComboBox()
    Private ReadOnly categoriesPonctualite As New ComboBox()
    ''' <summary>
    ''' Supplies accounts, movements and bills. Mouvements() and Factures() are called anew on each
    ''' refresh rather than cached here.
    ''' </summary>
    Private ReadOnly moteur As StatistiquesLocale
    ''' <summary>
    ''' Loaded once in the constructor, so the account and currency lists and the account-based
    ''' filters reflect the accounts present at that moment.
    ''' </summary>
    Private ReadOnly compteListe As List(Of StatistiquesLocale.CompteInfo)
    ''' <summary>
    ''' Table last bound to the grid. It stays Nothing until Actualiser runs past its guard, and
    ''' Exporter refuses to run while it is Nothing.
    ''' </summary>
    Private derniereTable As DataTable
    ''' <summary>
    ''' Set for the duration of Actualiser so that a refresh triggered while another is running
    ''' returns immediately.
    ''' </summary>
    Private enChargement As Boolean

    ''' <summary>
    ''' The order matters. compteListe must be loaded before Construire fills the account and
    ''' currency lists, and Construire must leave both with a selection, or the final Actualiser
    ''' call exits at its guard.
    ''' </summary>
    Public Sub New(baseLocale As BaseLocale, definition As EcranDefinition, codeLangue As String, navigation As Action(Of String))
        depot = baseLocale
        rubrique = definition
        anglais = codeLangue = "en"
        naviguer = navigation
        Using banque As New BanqueLocale(depot.Chemin)
        End Using
        moteur = New StatistiquesLocale(depot.Chemin)
        compteListe = moteur.Comptes()
        Dock = DockStyle.Fill
        BackColor = Color.White
        ' Child controls inherit this font unless they set their own, as the buttons, cards and
        ' grid headers do.
        Font = New Font("Segoe UI", 10)
        Construire()
        Actualiser()
    End Sub

    ''' <summary>
    ''' Picks the French or English variant according to the language chosen at construction.
    ''' </summary>
    Private Function L(fr As String, en As String) As String
        Return If(anglais, en, fr)
    End Function

    ''' <summary>
    ''' Builds an action button: filled accent colour when primary, white with accent text when
    ''' secondary.
    ''' </summary>
    Private Function Bouton(fr As String, en As String, action As Action, Optional secondaire As Boolean = False) As Button
        Dim titre = L(fr, en)
        Dim resultat = New Button() With {.Text = titre, .Height = 46, .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 10, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleCenter,
            .BackColor = If(secondaire, Color.White, bleu), .ForeColor = If(secondaire, bleu, Color.White),
            .Cursor = Cursors.Hand, .Margin = New Padding(0, 4, 10, 4)}
        ' The width is at least 140 px, otherwise the measured text width plus 48 px of padding.
        ' For example, a caption measuring 120 px gives a 168 px button.
        resultat.Width = Math.Max(140, TextRenderer.MeasureText(titre, resultat.Font).Width + 48)
        resultat.FlatAppearance.BorderColor = bleu
        ' Any exception thrown by the action is caught here and shown in a dialog. Exporter relies
        ' on this to report "no data", while Actualiser catches its own errors and reports them in
        ' the status line instead.
        AddHandler resultat.Click, Sub(sender, args)
                                       Try
                                           action()
                                       Catch ex As Exception
                                           ' In English mode the exception text is passed through
                                           ' Traductions before being shown; in French it is shown
                                           ' as is.
                                           MessageBox.Show(If(anglais, New Traductions().T(ex.Message, "en"), ex.Message), L("Statistiques", "Statistics"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                                       End Try
                                   End Sub
        Return resultat
    End Function

    ''' <summary>
    ''' Runs once from the constructor. Most value-changed handlers are attached after the initial
    ''' values are set, so building the filters does not fire refreshes before the constructor's own
    ''' Actualiser call.
    ''' </summary>
    Private Sub Construire()
        cadre.Dock = DockStyle.Fill
        cadre.Padding = New Padding(12, 7, 12, 10)
        cadre.ColumnCount = 1
        ' Only these five screens get the 116 px indicator row. For any other title the grid has
        ' five rows, and the chart, list and status line each move up one row (see the
        ' If(avecIndicateurs, …) placements below).
        Dim avecIndicateurs = rubrique.Titre = "Vue générale" OrElse rubrique.Titre = "Dépenses par catégorie" OrElse rubrique.Titre = "Évolution des comptes" OrElse rubrique.Titre = "Comparaison annuelle" OrElse rubrique.Titre = "Ponctualité des paiements"
        cadre.RowCount = If(avecIndicateurs, 6, 5)
        ' Row styles are added in row order, so the conditional indicator style must stay between
        ' the filter row and the chart row.
        cadre.RowStyles.Add(New RowStyle(SizeType.Absolute, 65))
        cadre.RowStyles.Add(New RowStyle(SizeType.Absolute, 70))
        If avecIndicateurs Then cadre.RowStyles.Add(New RowStyle(SizeType.Absolute, 116))
        cadre.RowStyles.Add(New RowStyle(SizeType.Absolute, 225))
        ' The data grid row takes all remaining height; every other row is fixed.
        cadre.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        cadre.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))
        Controls.Add(cadre)

        actions.Dock = DockStyle.Fill
        actions.WrapContents = True
        actions.AutoScroll = False
        actions.Padding = New Padding(0, 2, 0, 2)
        cadre.Controls.Add(actions, 0, 0)
        ' Re-run when the button panel and when the whole control resize. Each call is given the
        ' panel, the root grid, the panel's row index and that row's base height as set above.
        AddHandler actions.SizeChanged, Sub(sender, args) AgencementActions.Ajuster(actions, cadre, 0, 65)
        AddHandler Me.SizeChanged, Sub(sender, args) AgencementActions.Ajuster(actions, cadre, 0, 65)
        ' Refresh first, then the two exports; Exporter(True) writes Excel and Exporter(False)
        ' writes PDF.
        actions.Controls.Add(Bouton("Actualiser", "Refresh", Sub() Actualiser()))
        actions.Controls.Add(Bouton("Exporter en PDF", "Export to PDF", Sub() Exporter(False), True))
        actions.Controls.Add(Bouton("Exporter vers Excel", "Export to Excel", Sub() Exporter(True), True))
        ' Each known screen gets a help button that opens the help centre on its own topic.
        If rubrique.Titre = "Vue générale" Then
            actions.Controls.Add(Bouton("Aide de la vue générale", "Overview help", Sub() OuvrirAideGenerale(), True))
        ElseIf rubrique.Titre = "Dépenses par catégorie" Then
            actions.Controls.Add(Bouton("Aide des dépenses par catégorie", "Spending by category help", Sub() OuvrirAideCategories(), True))
        ElseIf rubrique.Titre = "Évolution des comptes" Then
            actions.Controls.Add(Bouton("Aide de l'évolution des comptes", "Account balance trends help", Sub() OuvrirAideSoldes(), True))
        ElseIf rubrique.Titre = "Comparaison annuelle" Then
            actions.Controls.Add(Bouton("Aide de la comparaison annuelle", "Yearly comparison help", Sub() OuvrirAideAnnuelle(), True))
        ElseIf rubrique.Titre = "Ponctualité des paiements" Then
            actions.Controls.Add(Bouton("Aide de la ponctualité", "On-time payments help", Sub() OuvrirAidePonctualite(), True))
        End If

        ' Navigation buttons pass the French title of the related screen to the navigation
        ' callback.
        Select Case rubrique.Titre
            Case "Vue générale"
                actions.Controls.Add(Bouton("Revenus", "Income", Sub() naviguer.Invoke("Tous mes revenus"), True))
                actions.Controls.Add(Bouton("Dépenses par catégorie", "Spending by category", Sub() naviguer.Invoke("Dépenses par catégorie"), True))
            Case "Dépenses par catégorie"
                actions.Controls.Add(Bouton("Mouvements bancaires", "Bank transactions", Sub() naviguer.Invoke("Mouvements de comptes"), True))
            Case "Évolution des comptes"
                actions.Controls.Add(Bouton("Mes comptes", "My accounts", Sub() naviguer.Invoke("Mes comptes"), True))
            Case "Comparaison annuelle"
                actions.Controls.Add(Bouton("Budget annuel", "Annual budget", Sub() naviguer.Invoke("Budget annuel"), True))
            Case "Ponctualité des paiements"
                actions.Controls.Add(Bouton("Factures à payer", "Unpaid bills", Sub() naviguer.Invoke("Factures à payer"), True))
        End Select

        filtres.Dock = DockStyle.Fill
        filtres.WrapContents = True
        filtres.AutoScroll = False
        filtres.Padding = New Padding(0, 5, 0, 0)
        cadre.Controls.Add(filtres, 0, 1)
        ' The filter bar is handled like the action bar, with row index 1 and base height 70.
        AddHandler filtres.SizeChanged, Sub(sender, args) AgencementActions.Ajuster(filtres, cadre, 1, 70)
        ' Screens with indicators show dates as dd.MM.yyyy in wider pickers. Other screens use the
        ' short date format of the current culture at 145 px.
        debut.Format = If(avecIndicateurs, DateTimePickerFormat.Custom, DateTimePickerFormat.Short)
        If avecIndicateurs Then debut.CustomFormat = "dd.MM.yyyy"
        debut.Width = If(rubrique.Titre = "Vue générale", 165, If(rubrique.Titre = "Dépenses par catégorie" OrElse rubrique.Titre = "Évolution des comptes" OrElse rubrique.Titre = "Comparaison annuelle" OrElse rubrique.Titre = "Ponctualité des paiements", 175, 145))
        ' The default range runs from 1 January of the current year to today.
        debut.Value = New Date(Date.Today.Year, 1, 1)
        fin.Format = If(avecIndicateurs, DateTimePickerFormat.Custom, DateTimePickerFormat.Short)
        If avecIndicateurs Then fin.CustomFormat = "dd.MM.yyyy"
        fin.Width = If(rubrique.Titre = "Vue générale", 165, If(rubrique.Titre = "Dépenses par catégorie" OrElse rubrique.Titre = "Évolution des comptes" OrElse rubrique.Titre = "Comparaison annuelle" OrElse rubrique.Titre = "Ponctualité des paiements", 175, 145))
        fin.Value = Date.Today
        ' The yearly comparison screen shows no date pickers, but they keep their defaults, which
        ' still satisfy the start-before-end check in Actualiser.
        If rubrique.Titre <> "Comparaison annuelle" Then
            AjouterFiltre(L("Du", "From"), debut)
            AjouterFiltre(L("Au", "To"), fin)
            ' Attached only after the initial values are set above, so the defaults do not trigger
            ' a refresh.
            AddHandler debut.ValueChanged, Sub(sender, args) Actualiser()
            AddHandler fin.ValueChanged, Sub(sender, args) Actualiser()
        End If
        comptes.DropDownStyle = ComboBoxStyle.DropDownList
        comptes.Width = 230
        comptes.DisplayMember = "Value"
        ' Key 0 stands for all accounts. SelectionCompte returns it, and every account filter
        ' treats 0 as "no account restriction".
        comptes.Items.Add(New KeyValuePair(Of Long, String)(0, L("Tous les comptes", "All accounts")))
        For Each compte In compteListe
            ' Shown as the account name followed by its currency code in parentheses.
            comptes.Items.Add(New KeyValuePair(Of Long, String)(compte.Id, compte.Nom & " (" & compte.Devise & ")"))
        Next
        ' Selected before the handler is attached on the next lines, so building the list does not
        ' call ChangerCompte.
        comptes.SelectedIndex = 0
        AjouterFiltre(L("Compte", "Account"), comptes)
        AddHandler comptes.SelectedIndexChanged, Sub(sender, args) ChangerCompte()
        devises.Width = 88
        devises.DropDownStyle = ComboBoxStyle.DropDownList
        ' One entry per distinct currency among the loaded accounts, sorted.
        For Each code In compteListe.Select(Function(c) c.Devise).Distinct().OrderBy(Function(x) x)
            devises.Items.Add(code)
        Next
        ' With no accounts, CHF is added so the list always has a selection, which Actualiser
        ' requires.
        If devises.Items.Count = 0 Then devises.Items.Add("CHF")
        ' CHF is preferred when present, otherwise the first sorted code. For example, {EUR, USD}
        ' selects EUR.
        devises.SelectedIndex = If(devises.Items.Contains("CHF"), devises.Items.IndexOf("CHF"), 0)
        AjouterFiltre(L("Devise", "Currency"), devises)
        AddHandler devises.SelectedIndexChanged, Sub(sender, args) Actualiser()
        ' The category list is filled on every screen but placed in the filter bar only for
        ' spending by category and yearly comparison.
        categories.Width = 180
        categories.DropDownStyle = ComboBoxStyle.DropDownList
        categories.Items.Add(L("Toutes catégories", "All categories"))
        ' Categories come from all movements, whatever their currency, account or date. Spending
        ' by category keeps only non-transfer debits, and yearly comparison keeps only
        ' non-transfers.
        Try
            Dim toutesCategories = moteur.Mouvements()
            Dim source = toutesCategories
            If rubrique.Titre = "Dépenses par catégorie" Then
                source = source.Where(Function(m) m.Montant < 0D AndAlso Not m.Transfert).ToList()
            ElseIf rubrique.Titre = "Comparaison annuelle" Then
                source = source.Where(Function(m) Not m.Transfert).ToList()
            End If
            If rubrique.Titre = "Dépenses par catégorie" Then
                ' Names are trimmed, blanks dropped, duplicates merged and the rest sorted.
                For Each categorie In source.Select(Function(m) If(m.Categorie Is Nothing, "", m.Categorie.Trim())).Where(Function(s) Not String.IsNullOrWhiteSpace(s)).Distinct().OrderBy(Function(s) s)
                    categories.Items.Add(categorie)
                Next
            Else
                For Each categorie In source.Select(Function(m) If(m.Categorie Is Nothing, "", m.Categorie.Trim())).Where(Function(s) Not String.IsNullOrWhiteSpace(s)).Distinct().OrderBy(Function(s) s)
                    categories.Items.Add(categorie)
                Next
            End If
            ' The uncategorised entry is appended last. RapportCategories and RapportAnnees
            ' recognise it by comparing the selected text with the same L(...) string.
            If (rubrique.Titre = "Dépenses par catégorie" OrElse rubrique.Titre = "Comparaison annuelle") AndAlso source.Any(Function(m) String.IsNullOrWhiteSpace(m.Categorie)) Then
                categories.Items.Add(L("Sans catégorie", "Uncategorised"))
            End If
        Catch
        End Try
        ' Index 0 means no category filter in both report functions.
        categories.SelectedIndex = 0
        If rubrique.Titre = "Dépenses par catégorie" OrElse rubrique.Titre = "Comparaison annuelle" Then
            AjouterFiltre(L("Catégorie", "Category"), categories)
            AddHandler categories.SelectedIndexChanged, Sub(sender, args) Actualiser()
        End If
        ' Years are limited to 1900–2100 and default to last year against this year.
        If rubrique.Titre = "Comparaison annuelle" Then
            annee1.Minimum = 1900
            annee1.Maximum = 2100
            annee1.Value = Date.Today.Year - 1
            annee2.Minimum = 1900
            annee2.Maximum = 2100
            annee2.Value = Date.Today.Year
            annee1.Width = 120
            annee2.Width = 120
            annee1.Font = New Font("Segoe UI", 11, FontStyle.Bold)
            annee2.Font = New Font("Segoe UI", 11, FontStyle.Bold)
            annee1.TextAlign = HorizontalAlignment.Center
            annee2.TextAlign = HorizontalAlignment.Center
            AjouterFiltre(L("Année 1", "Year 1"), annee1)
            AjouterFiltre(L("Année 2", "Year 2"), annee2)
            AddHandler annee1.ValueChanged, Sub(sender, args) Actualiser()
            AddHandler annee2.ValueChanged, Sub(sender, args) Actualiser()
        End If

        ' Each known screen builds its own four cards in row 2. The punctuality screen first adds
        ' its payee and category filters, which therefore follow the account and currency filters
        ' in the bar.
        If rubrique.Titre = "Vue générale" Then ConstruireIndicateursGeneraux()
        If rubrique.Titre = "Dépenses par catégorie" Then ConstruireIndicateursCategories()
        If rubrique.Titre = "Évolution des comptes" Then ConstruireIndicateursSoldes()
        If rubrique.Titre = "Comparaison annuelle" Then ConstruireIndicateursAnnuels()
        If rubrique.Titre = "Ponctualité des paiements" Then
            InitialiserFiltresPonctualite()
            ConstruireIndicateursPonctualite()
        End If

        graphique.Dock = DockStyle.Fill
        graphique.Margin = New Padding(0, 4, 0, 8)
        ' The chart sits in row 3 when there is an indicator row, otherwise in row 2.
        cadre.Controls.Add(graphique, 0, If(avecIndicateurs, 3, 2))

        liste.Dock = DockStyle.Fill
        liste.ReadOnly = True
        liste.AllowUserToAddRows = False
        liste.AllowUserToDeleteRows = False
        liste.MultiSelect = False
        liste.RowHeadersVisible = False
        liste.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        liste.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        AgencementGrilles.Installer(liste, False)
        liste.ColumnHeadersHeight = 43
        liste.BackgroundColor = Color.White
        ' Must be False for the custom header colours below to show; with visual styles on,
        ' WinForms ignores the header style colours.
        liste.EnableHeadersVisualStyles = False
        liste.ColumnHeadersDefaultCellStyle.BackColor = bleu
        liste.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        liste.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 9.5F, FontStyle.Bold)
        liste.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(243, 248, 255)
        ' The grid takes the percentage row, so it grows and shrinks with the control.
        cadre.Controls.Add(liste, 0, If(avecIndicateurs, 4, 3))

        info.Dock = DockStyle.Fill
        info.TextAlign = ContentAlignment.MiddleLeft
        info.ForeColor = Color.FromArgb(51, 77, 105)
        cadre.Controls.Add(info, 0, If(avecIndicateurs, 5, 4))
    End Sub

    ''' <summary>
    ''' Opens the help centre modally on the overview topic, in the current language, owned by the
    ''' hosting form.
    ''' </summary>
    Private Sub OuvrirAideGenerale()
        Using aide As New CentreAide(If(anglais, "en", "fr"), "Vue générale", False)
            aide.ShowDialog(FindForm())
        End Using
    End Sub

    ''' <summary>
    ''' Builds four equal 25% columns. Each holds a card with a small title row and a large value
    ''' row, and the value labels are stored in card order for ActualiserIndicateursGeneraux.
    ''' </summary>
    Private Sub ConstruireIndicateursGeneraux()
        indicateursGeneraux.Dock = DockStyle.Fill
        indicateursGeneraux.RowCount = 1
        indicateursGeneraux.ColumnCount = 4
        indicateursGeneraux.Margin = New Padding(0, 3, 0, 5)
        indicateursGeneraux.Padding = New Padding(0)
        For tournant = 0 To 3
            indicateursGeneraux.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25))
        Next
        Dim titresFr = New String() {"REVENUS ENCAISSÉS", "DÉPENSES DÉBITÉES", "DIFFÉRENCE NETTE", "MOUVEMENTS COMPTÉS"}
        Dim titresEn = New String() {"RECORDED INCOME", "RECORDED EXPENSES", "NET DIFFERENCE", "COUNTED TRANSACTIONS"}

        For tournant = 0 To 3
            Dim carte As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .BackColor = Color.FromArgb(239, 246, 254), .ColumnCount = 1, .RowCount = 2, .Padding = New Padding(9, 6, 9, 6), .Margin = New Padding(4, 2, 7, 2)}
            carte.RowStyles.Add(New RowStyle(SizeType.Percent, 49))
            carte.RowStyles.Add(New RowStyle(SizeType.Percent, 51))
            Dim titre As New Label() With {.Text = L(titresFr(tournant), titresEn(tournant)), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = False, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .ForeColor = Color.FromArgb(22, 72, 128)}
            Dim valeur As New Label() With {.Text = "0", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = False, .Font = New Font("Segoe UI", 16, FontStyle.Bold), .ForeColor = Color.FromArgb(7, 92, 165)}
            carte.Controls.Add(titre, 0, 0)
            carte.Controls.Add(valeur, 0, 1)
            indicateursGeneraux.Controls.Add(carte, tournant, 0)
            chiffresGeneraux.Add(valeur)
        Next
        ' Placed in row 2, the indicator row that exists only on indicator screens.
        cadre.Controls.Add(indicateursGeneraux, 0, 2)
    End Sub

    ''' <summary>
    ''' Receives the same movements as the report: filtered by currency, account and date, with
    ''' transfers removed. Income sums positive amounts and expenses sum the magnitude of negative
    ''' ones. For example, +1000, −300, −50 and 0 give income 1,000.00, expenses 350.00, net 650.00
    ''' and a count of 4, because zero amounts still count.
    ''' </summary>
    Private Sub ActualiserIndicateursGeneraux(mouvements As List(Of StatistiquesLocale.LigneMouvement))
        If chiffresGeneraux.Count <> 4 Then Exit Sub
        Dim revenus = mouvements.Where(Function(m) m.Montant > 0D).Sum(Function(m) m.Montant)
        Dim depenses = -mouvements.Where(Function(m) m.Montant < 0D).Sum(Function(m) m.Montant)
        chiffresGeneraux(0).Text = Argent(revenus)
        chiffresGeneraux(1).Text = Argent(depenses)
        chiffresGeneraux(2).Text = Argent(revenus - depenses)
        ' A negative net difference is drawn in the alternate colour used across the cards for
        ' unfavourable values.
        chiffresGeneraux(2).ForeColor = If(revenus - depenses < 0D, Color.FromArgb(166, 60, 47), Color.FromArgb(7, 92, 165))
        chiffresGeneraux(3).Text = mouvements.Count.ToString(CultureInfo.InvariantCulture)
    End Sub

    Private Sub OuvrirAideCategories()
        Using aide As New CentreAide(If(anglais, "en", "fr"), "Dépenses par catégorie", False)
            aide.ShowDialog(FindForm())
        End Using
    End Sub

    ''' <summary>
    ''' Same four-card layout as the overview, filled later by ActualiserIndicateursCategories.
    ''' </summary>
    Private Sub ConstruireIndicateursCategories()
        indicateursCategories.Dock = DockStyle.Fill
        indicateursCategories.RowCount = 1
        indicateursCategories.ColumnCount = 4
        indicateursCategories.Margin = New Padding(0, 3, 0, 5)
        For tournant = 0 To 3
            indicateursCategories.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25))
        Next
        Dim titresFr = New String() {"TOTAL DES DÉPENSES", "CATÉGORIES", "PLUS GROS POSTE", "DÉBITS COMPTÉS"}
        Dim titresEn = New String() {"TOTAL SPENDING", "CATEGORIES", "LARGEST CATEGORY", "COUNTED DEBITS"}
        For tournant = 0 To 3
            Dim carte As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .BackColor = Color.FromArgb(239, 246, 254), .ColumnCount = 1, .RowCount = 2, .Padding = New Padding(9, 6, 9, 6), .Margin = New Padding(4, 2, 7, 2)}
            carte.RowStyles.Add(New RowStyle(SizeType.Percent, 49))
            carte.RowStyles.Add(New RowStyle(SizeType.Percent, 51))
            Dim titre As New Label() With {.Text = L(titresFr(tournant), titresEn(tournant)), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = False, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .ForeColor = Color.FromArgb(22, 72, 128)}
            Dim valeur As New Label() With {.Text = "0", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = False, .Font = New Font("Segoe UI", 16, FontStyle.Bold), .ForeColor = Color.FromArgb(7, 92, 165)}
            carte.Controls.Add(titre, 0, 0)
            carte.Controls.Add(valeur, 0, 1)
            indicateursCategories.Controls.Add(carte, tournant, 0)
            chiffresCategories.Add(valeur)
        Next
        cadre.Controls.Add(indicateursCategories, 0, 2)
    End Sub

    ''' <summary>
    ''' Called from RapportCategories with the debits left after the category filter. The total is
    ''' the magnitude of their sum, so it is positive. The largest category's name appears only in
    ''' the card's AccessibleDescription, while the card itself shows that category's amount.
    ''' </summary>
    Private Sub ActualiserIndicateursCategories(depenses As List(Of StatistiquesLocale.LigneMouvement), categoriePrincipale As String, montantPrincipal As Decimal, nombreCategories As Integer)
        If chiffresCategories.Count <> 4 Then Exit Sub
        Dim total = -depenses.Sum(Function(m) m.Montant)
        chiffresCategories(0).Text = Argent(total)
        chiffresCategories(1).Text = nombreCategories.ToString(CultureInfo.InvariantCulture)
        chiffresCategories(2).Text = Argent(montantPrincipal)
        chiffresCategories(3).Text = depenses.Count.ToString(CultureInfo.InvariantCulture)
        chiffresCategories(2).AccessibleDescription = If(String.IsNullOrEmpty(categoriePrincipale), L("Aucune dépense", "No spending"), categoriePrincipale)
    End Sub

    Private Sub OuvrirAideSoldes()
        Using aide As New CentreAide(If(anglais, "en", "fr"), "Évolution des comptes", False)
            aide.ShowDialog(FindForm())
        End Using
    End Sub

    ''' <summary>
    ''' Same four-card layout, filled by ActualiserIndicateursSoldes.
    ''' </summary>
    Private Sub ConstruireIndicateursSoldes()
        indicateursSoldes.Dock = DockStyle.Fill
        indicateursSoldes.RowCount = 1
        indicateursSoldes.ColumnCount = 4
        indicateursSoldes.Margin = New Padding(0, 3, 0, 5)
        For tournant = 0 To 3
            indicateursSoldes.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25))
        Next
        Dim titresFr = New String() {"SOLDE AU DÉPART", "SOLDE À LA FIN", "VARIATION NETTE", "COMPTES INCLUS"}
        Dim titresEn = New String() {"OPENING BALANCE", "CLOSING BALANCE", "NET CHANGE", "INCLUDED ACCOUNTS"}
        For tournant = 0 To 3
            Dim carte As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .BackColor = Color.FromArgb(239, 246, 254), .ColumnCount = 1, .RowCount = 2, .Padding = New Padding(9, 6, 9, 6), .Margin = New Padding(4, 2, 7, 2)}
            carte.RowStyles.Add(New RowStyle(SizeType.Percent, 49))
            carte.RowStyles.Add(New RowStyle(SizeType.Percent, 51))
            Dim titre As New Label() With {.Text = L(titresFr(tournant), titresEn(tournant)), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = False, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .ForeColor = Color.FromArgb(22, 72, 128)}
            Dim valeur As New Label() With {.Text = "0", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = False, .Font = New Font("Segoe UI", 16, FontStyle.Bold), .ForeColor = Color.FromArgb(7, 92, 165)}
            carte.Controls.Add(titre, 0, 0)
            carte.Controls.Add(valeur, 0, 1)
            indicateursSoldes.Controls.Add(carte, tournant, 0)
            chiffresSoldes.Add(valeur)
        Next
        cadre.Controls.Add(indicateursSoldes, 0, 2)
    End Sub

    ''' <summary>
    ''' Gets the balance at a cutoff date. It sums the opening balances of selected accounts in the
    ''' chosen currency that start on or before the cutoff, then adds every movement up to the
    ''' cutoff, transfers included. With avantMouvementsDuJour, that day's movements are left out,
    ''' giving an opening balance; otherwise they are included. Example: opening 1000, a movement of
    ''' −200 on 1 March; at 1 March this gives 1000 before and 800 after.
    ''' </summary>
    Private Function SoldePourDate(dateButoir As Date, avantMouvementsDuJour As Boolean) As Decimal
        Dim selection = SelectionCompte()
        Dim soldeInitial = compteListe.Where(Function(c) c.Devise = Devise() AndAlso (selection = 0 OrElse c.Id = selection) AndAlso c.DateInitiale.Date <= dateButoir.Date).Sum(Function(c) c.SoldeInitial)
        ' Transfers are kept because they move money between accounts and change each account's
        ' balance.
        Dim mouvements = MouvementsFiltres(False)
        Dim changement = If(avantMouvementsDuJour, mouvements.Where(Function(m) m.DateOperation.Date < dateButoir.Date).Sum(Function(m) m.Montant), mouvements.Where(Function(m) m.DateOperation.Date <= dateButoir.Date).Sum(Function(m) m.Montant))
        Return soldeInitial + changement
    End Function

    ''' <summary>
    ''' The opening value excludes movements dated on the start day and the closing value includes
    ''' those on the end day, so the net change covers exactly the selected days.
    ''' </summary>
    Private Sub ActualiserIndicateursSoldes(de As Date, jusque As Date)
        If chiffresSoldes.Count <> 4 Then Exit Sub
        Dim debutSolde = SoldePourDate(de, True)
        Dim finSolde = SoldePourDate(jusque, False)
        Dim variation = finSolde - debutSolde
        Dim selection = SelectionCompte()
        ' Counts the selected accounts in the chosen currency that already exist on the end date.
        Dim comptesInclus = compteListe.Where(Function(c) c.Devise = Devise() AndAlso (selection = 0 OrElse c.Id = selection) AndAlso c.DateInitiale.Date <= jusque.Date).Count()
        chiffresSoldes(0).Text = Argent(debutSolde)
        chiffresSoldes(1).Text = Argent(finSolde)
        chiffresSoldes(2).Text = Argent(variation)
        chiffresSoldes(2).ForeColor = If(variation < 0D, Color.FromArgb(166, 60, 47), Color.FromArgb(7, 92, 165))
        chiffresSoldes(3).Text = comptesInclus.ToString(CultureInfo.InvariantCulture)
    End Sub

    Private Sub OuvrirAideAnnuelle()
        Using aide As New CentreAide(If(anglais, "en", "fr"), "Comparaison annuelle", False)
            aide.ShowDialog(FindForm())
        End Using
    End Sub

    ''' <summary>
    ''' Built like the other card rows, but with empty titles, because ActualiserIndicateursAnnuels
    ''' writes titles that include the chosen years.
    ''' </summary>
    Private Sub ConstruireIndicateursAnnuels()
        indicateursAnnuels.Dock = DockStyle.Fill
        indicateursAnnuels.ColumnCount = 4
        indicateursAnnuels.RowCount = 1
        indicateursAnnuels.Margin = New Padding(0, 3, 0, 5)
        For tournant = 0 To 3
            indicateursAnnuels.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25))
        Next
        For tournant = 0 To 3
            Dim carte As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .BackColor = Color.FromArgb(239, 246, 254), .ColumnCount = 1, .RowCount = 2, .Padding = New Padding(9, 6, 9, 6), .Margin = New Padding(4, 2, 7, 2)}
            carte.RowStyles.Add(New RowStyle(SizeType.Percent, 49))
            carte.RowStyles.Add(New RowStyle(SizeType.Percent, 51))
            Dim titre As New Label() With {.Text = "", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = False, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .ForeColor = Color.FromArgb(22, 72, 128)}
            Dim valeur As New Label() With {.Text = "0", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = False, .Font = New Font("Segoe UI", 15, FontStyle.Bold), .ForeColor = Color.FromArgb(7, 92, 165)}
            carte.Controls.Add(titre, 0, 0)
            carte.Controls.Add(valeur, 0, 1)
            indicateursAnnuels.Controls.Add(carte, tournant, 0)
            libellesAnnuels.Add(titre)
            chiffresAnnuels.Add(valeur)
        Next
        cadre.Controls.Add(indicateursAnnuels, 0, 2)
    End Sub

    ''' <summary>
    ''' Differences are year 2 minus year 1. The spending difference is highlighted when year 2
    ''' spends more, and the net difference when year 2's net is lower. Example: spending of 12,000
    ''' then 13,500 shows 1,500 highlighted.
    ''' </summary>
    Private Sub ActualiserIndicateursAnnuels(depenses1 As Decimal, depenses2 As Decimal, solde1 As Decimal, solde2 As Decimal)
        If chiffresAnnuels.Count <> 4 Then Exit Sub
        Dim premiere = annee1.Value.ToString(CultureInfo.InvariantCulture)
        Dim seconde = annee2.Value.ToString(CultureInfo.InvariantCulture)
        libellesAnnuels(0).Text = L("DÉPENSES ", "SPENDING ") & premiere
        libellesAnnuels(1).Text = L("DÉPENSES ", "SPENDING ") & seconde
        libellesAnnuels(2).Text = L("ÉCART DES DÉPENSES", "SPENDING DIFFERENCE")
        libellesAnnuels(3).Text = L("ÉCART DU SOLDE NET", "NET BALANCE DIFFERENCE")
        chiffresAnnuels(0).Text = Argent(depenses1)
        chiffresAnnuels(1).Text = Argent(depenses2)
        chiffresAnnuels(2).Text = Argent(depenses2 - depenses1)
        chiffresAnnuels(3).Text = Argent(solde2 - solde1)
        chiffresAnnuels(2).ForeColor = If(depenses2 > depenses1, Color.FromArgb(166, 60, 47), Color.FromArgb(7, 92, 165))
        chiffresAnnuels(3).ForeColor = If(solde2 < solde1, Color.FromArgb(166, 60, 47), Color.FromArgb(7, 92, 165))
    End Sub


    Private Sub OuvrirAidePonctualite()
        Using aide As New CentreAide(If(anglais, "en", "fr"), "Ponctualité des paiements", False)
            aide.ShowDialog(FindForm())
        End Using
    End Sub

    ''' <summary>
    ''' Payee and category lists come from all non-cancelled bills, regardless of currency, date
    ''' range or account.
    ''' </summary>
    Private Sub InitialiserFiltresPonctualite()
        beneficiairesPonctualite.DropDownStyle = ComboBoxStyle.DropDownList
        beneficiairesPonctualite.Width = 230
        beneficiairesPonctualite.Items.Add(L("Tous les bénéficiaires", "All payees"))
        categoriesPonctualite.DropDownStyle = ComboBoxStyle.DropDownList
        categoriesPonctualite.Width = 195
        categoriesPonctualite.Items.Add(L("Toutes catégories", "All categories"))
        Try
            Dim factures = moteur.Factures().Where(Function(f) Not f.Annulee).ToList()
            ' Payees and categories are trimmed, blanks dropped, duplicates merged and the rest
            ' sorted.
            For Each beneficiaire In factures.Select(Function(f) If(f.Beneficiaire, "").Trim()).Where(Function(v) v.Length > 0).Distinct().OrderBy(Function(v) v)
                beneficiairesPonctualite.Items.Add(beneficiaire)
            Next
            For Each categorie In factures.Select(Function(f) If(f.Categorie, "").Trim()).Where(Function(v) v.Length > 0).Distinct().OrderBy(Function(v) v)
                categoriesPonctualite.Items.Add(categorie)
            Next
            ' Appended last. RapportPonctualite recognises it by its displayed text.
            If factures.Any(Function(f) String.IsNullOrWhiteSpace(f.Categorie)) Then categoriesPonctualite.Items.Add(L("Sans catégorie", "Uncategorised"))
        Catch
        End Try
        ' Selected before the handlers are attached, so setting up the filters does not trigger a
        ' refresh.
        beneficiairesPonctualite.SelectedIndex = 0
        categoriesPonctualite.SelectedIndex = 0
        AjouterFiltre(L("Bénéficiaire", "Payee"), beneficiairesPonctualite)
        AjouterFiltre(L("Catégorie", "Category"), categoriesPonctualite)
        AddHandler beneficiairesPonctualite.SelectedIndexChanged, Sub(sender, args) Actualiser()
        AddHandler categoriesPonctualite.SelectedIndexChanged, Sub(sender, args) Actualiser()
    End Sub

    ''' <summary>
    ''' Same four-card layout for the punctuality figures.
    ''' </summary>
    Private Sub ConstruireIndicateursPonctualite()
        indicateursPonctualite.Dock = DockStyle.Fill
        indicateursPonctualite.ColumnCount = 4
        indicateursPonctualite.RowCount = 1
        indicateursPonctualite.Margin = New Padding(0, 3, 0, 5)
        For tournant = 0 To 3
            indicateursPonctualite.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25))
        Next
        Dim titresFr = New String() {"RÉGLÉES À TEMPS", "RÉGLÉES EN RETARD", "IMPAYÉES EN RETARD", "TAUX DE PONCTUALITÉ"}
        Dim titresEn = New String() {"PAID ON TIME", "PAID LATE", "OVERDUE UNPAID", "ON-TIME RATE"}
        For tournant = 0 To 3
            Dim carte As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .BackColor = Color.FromArgb(239, 246, 254), .ColumnCount = 1, .RowCount = 2, .Padding = New Padding(9, 6, 9, 6), .Margin = New Padding(4, 2, 7, 2)}
            carte.RowStyles.Add(New RowStyle(SizeType.Percent, 49))
            carte.RowStyles.Add(New RowStyle(SizeType.Percent, 51))
            Dim titre As New Label() With {.Text = L(titresFr(tournant), titresEn(tournant)), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = False, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .ForeColor = Color.FromArgb(22, 72, 128)}
            Dim valeur As New Label() With {.Text = "0", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = False, .Font = New Font("Segoe UI", 16, FontStyle.Bold), .ForeColor = Color.FromArgb(7, 92, 165)}
            carte.Controls.Add(titre, 0, 0)
            carte.Controls.Add(valeur, 0, 1)
            indicateursPonctualite.Controls.Add(carte, tournant, 0)
            chiffresPonctualite.Add(valeur)
        Next
        cadre.Controls.Add(indicateursPonctualite, 0, 2)
    End Sub

    ''' <summary>
    ''' The rate is bills paid on time divided by bills fully paid with a payment date, times 100,
    ''' shown with one decimal. When nothing was settled the card shows a dash. Example: 7 on time
    ''' out of 8 settled gives 87.5 %.
    ''' </summary>
    Private Sub ActualiserIndicateursPonctualite(dansLesDelais As Integer, apresEcheance As Integer, impayees As Integer, reglees As Integer)
        If chiffresPonctualite.Count <> 4 Then Exit Sub
        chiffresPonctualite(0).Text = dansLesDelais.ToString(CultureInfo.InvariantCulture)
        chiffresPonctualite(1).Text = apresEcheance.ToString(CultureInfo.InvariantCulture)
        chiffresPonctualite(2).Text = impayees.ToString(CultureInfo.InvariantCulture)
        chiffresPonctualite(3).Text = If(reglees = 0, "—", ((CType(dansLesDelais, Decimal) / CType(Math.Max(1, reglees), Decimal)) * 100D).ToString("N1", If(anglais, CultureInfo.GetCultureInfo("en-GB"), CultureInfo.GetCultureInfo("fr-CH"))) & " %")
        ' Any overdue unpaid bill highlights the third card.
        chiffresPonctualite(2).ForeColor = If(impayees > 0, Color.FromArgb(166, 60, 47), Color.FromArgb(7, 92, 165))
    End Sub
    ''' <summary>
    ''' Adds a bold "Title :" label and then the control. The margins set the label's text level
    ''' next to the control, and the call order sets the order in the filter bar.
    ''' </summary>
    Private Sub AjouterFiltre(titre As String, controle As Control)
        filtres.Controls.Add(New Label() With {.Text = titre & " :", .AutoSize = True, .Font = New Font("Segoe UI", 9.2F, FontStyle.Bold), .Margin = New Padding(4, 14, 5, 5)})
        controle.Margin = New Padding(0, 6, 14, 5)
        filtres.Controls.Add(controle)
    End Sub

    ''' <summary>
    ''' A specific account locks the currency to its own. Changing devises may already refresh
    ''' through the currency handler; the explicit refresh below covers the case where the currency
    ''' did not change, and returning to all accounts unlocks the currency.
    ''' </summary>
    Private Sub ChangerCompte()
        If comptes.SelectedItem Is Nothing Then Exit Sub
        Dim selection = CType(comptes.SelectedItem, KeyValuePair(Of Long, String))
        If selection.Key > 0 Then
            ' The key came from compteListe when the list was filled, so a match always exists.
            Dim compte = compteListe.First(Function(c) c.Id = selection.Key)
            If devises.Items.Contains(compte.Devise) Then devises.SelectedItem = compte.Devise
            devises.Enabled = False
        Else
            devises.Enabled = True
        End If
        Actualiser()
    End Sub

    ''' <summary>
    ''' Returns 0 both when nothing is selected and when "all accounts" is selected.
    ''' </summary>
    Private Function SelectionCompte() As Long
        If comptes.SelectedItem Is Nothing Then Return 0
        Return CType(comptes.SelectedItem, KeyValuePair(Of Long, String)).Key
    End Function

    ''' <summary>
    ''' Convert.ToString returns an empty string when nothing is selected.
    ''' </summary>
    Private Function Devise() As String
        Return Convert.ToString(devises.SelectedItem)
    End Function

    ''' <summary>
    ''' Queries all movements again on each call and filters them by currency and account, dropping
    ''' internal transfers unless told otherwise. No date filter is applied here.
    ''' </summary>
    Private Function MouvementsFiltres(Optional exclureTransferts As Boolean = True) As List(Of StatistiquesLocale.LigneMouvement)
        Dim deviseChoisie = Devise()
        Dim selection = SelectionCompte()
        Return moteur.Mouvements().Where(Function(m) m.Devise = deviseChoisie AndAlso (selection = 0 OrElse m.CompteId = selection) AndAlso (Not exclureTransferts OrElse Not m.Transfert)).ToList()
    End Function

    ''' <summary>
    ''' Formats with two decimals and group separators in en-GB or fr-CH, then appends the current
    ''' currency code. For example, 1234.5 in English becomes "1,234.50 CHF".
    ''' </summary>
    Private Function Argent(montant As Decimal) As String
        Return montant.ToString("N2", If(anglais, CultureInfo.GetCultureInfo("en-GB"), CultureInfo.GetCultureInfo("fr-CH"))) & " " & Devise()
    End Function

    ''' <summary>
    ''' Exits without refreshing while a refresh is running, or while either list has no selection,
    ''' as during construction.
    ''' </summary>
    Private Sub Actualiser()
        If enChargement OrElse comptes.SelectedIndex < 0 OrElse devises.SelectedIndex < 0 Then Exit Sub
        enChargement = True
        Try
            ' The thrown message is caught below and shown in the status line.
            If debut.Value.Date > fin.Value.Date Then
                Throw New InvalidOperationException(L("La date de début doit précéder la date de fin.", "Start date must not be after end date."))
            End If
            ' Filtered by currency and account, with internal transfers dropped, but not yet by
            ' date. It holds income as well as spending.
            Dim tousMouvements = MouvementsFiltres()
            Dim series As New List(Of GraphiqueStatistiques.PointStat)()
            Dim de = debut.Value.Date
            Dim jusque = fin.Value.Date
            ' Bounds are inclusive. The yearly comparison ignores this list and works from
            ' tousMouvements instead.
            Dim mouvements = tousMouvements.Where(Function(m) m.DateOperation >= de AndAlso m.DateOperation <= jusque).ToList()
            Dim note As String = ""
            Dim tableau As DataTable
            ' Category, yearly and punctuality cards are filled inside their Rapport functions;
            ' overview and balance cards are filled here.
            Select Case rubrique.Titre
                Case "Vue générale"
                    tableau = RapportGeneral(mouvements, de, jusque, series, note)
                    ActualiserIndicateursGeneraux(mouvements)
                Case "Dépenses par catégorie"
                    tableau = RapportCategories(mouvements, series, note)
                Case "Évolution des comptes"
                    tableau = RapportSoldes(de, jusque, series, note)
                    ActualiserIndicateursSoldes(de, jusque)
                Case "Comparaison annuelle"
                    ' The full list is passed because the two selected years, not the date
                    ' pickers, define this report's range.
                    tableau = RapportAnnees(tousMouvements, series, note)
                Case "Ponctualité des paiements"
                    tableau = RapportPonctualite(de, jusque, series, note)
                Case Else
                    tableau = New DataTable()
            End Select
            ' Kept for Exporter, which writes exactly what the grid shows.
            derniereTable = tableau
            liste.DataSource = tableau
            ' Columns are generated from the DataTable when it is bound, so their sizing can only
            ' be set afterwards. Fill weights are relative: 42/27/16/15 sum to 100, giving the
            ' category column 42% of the width.
            If rubrique.Titre = "Dépenses par catégorie" AndAlso liste.Columns.Count >= 4 Then
                liste.Columns(0).FillWeight = 42
                liste.Columns(1).FillWeight = 27
                liste.Columns(2).FillWeight = 16
                liste.Columns(3).FillWeight = 15
                liste.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.True
                liste.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
            ElseIf rubrique.Titre = "Évolution des comptes" AndAlso liste.Columns.Count >= 3 Then
                liste.Columns(0).FillWeight = 23
                liste.Columns(1).FillWeight = 39
                liste.Columns(2).FillWeight = 38
                liste.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.True
                liste.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
            ElseIf rubrique.Titre = "Ponctualité des paiements" AndAlso liste.Columns.Count >= 6 Then
                ' Fill mode must be turned off first, or the fixed widths would be overridden.
                ' Wide tables then scroll both ways.
                liste.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
                liste.Columns(0).Width = 205
                For tournant = 1 To 4
                    liste.Columns(tournant).Width = 185
                Next
                liste.Columns(5).Width = 165
                liste.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.True
                liste.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
                liste.ScrollBars = ScrollBars.Both
            ElseIf rubrique.Titre = "Comparaison annuelle" AndAlso liste.Columns.Count >= 8 Then
                liste.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
                liste.Columns(0).Width = 145
                For tournant = 1 To 6
                    liste.Columns(tournant).Width = 165
                Next
                liste.Columns(7).Width = 190
                liste.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.True
                liste.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
                liste.ScrollBars = ScrollBars.Both
            End If
            ' The chart receives the same points the report produced, with up to two values per
            ' point.
            graphique.Donnees = series
            graphique.Titre = L(rubrique.Titre, If(rubrique.Titre = "Vue générale", "Overview", If(rubrique.Titre = "Dépenses par catégorie", "Spending by category", If(rubrique.Titre = "Évolution des comptes", "Account balance trends", If(rubrique.Titre = "Comparaison annuelle", "Yearly comparison", "On-time payments")))))
            Select Case rubrique.Titre
                Case "Vue générale"
                    graphique.Serie1 = L("Revenus", "Income")
                    graphique.Serie2 = L("Dépenses", "Expenses")
                Case "Dépenses par catégorie"
                    graphique.Serie1 = L("Dépenses", "Expenses")
                    graphique.Serie2 = ""
                Case "Évolution des comptes"
                    graphique.Serie1 = L("Solde", "Balance")
                    graphique.Serie2 = ""
                Case "Comparaison annuelle"
                    ' The yearly chart labels its two series with the selected years.
                    graphique.Serie1 = annee1.Value.ToString(CultureInfo.InvariantCulture)
                    graphique.Serie2 = annee2.Value.ToString(CultureInfo.InvariantCulture)
                Case "Ponctualité des paiements"
                    graphique.Serie1 = L("À temps", "On time")
                    graphique.Serie2 = L("En retard", "Late")
            End Select
            ' Forces the chart to repaint with the new data.
            graphique.Invalidate()
            ' The status line joins the report note, the currency and the row count.
            info.Text = note & "    |    " & L("Devise : ", "Currency: ") & Devise() & "    |    " & L("Lignes : ", "Rows: ") & tableau.Rows.Count.ToString(CultureInfo.InvariantCulture)
        Catch ex As Exception
            info.Text = ex.Message
            derniereTable = New DataTable()
            liste.DataSource = derniereTable
            graphique.Donnees = New List(Of GraphiqueStatistiques.PointStat)()
            graphique.Invalidate()
        Finally
            ' Always cleared so later filter changes can refresh again.
            enChargement = False
        End Try
    End Sub

    ''' <summary>
    ''' One row per calendar month, from the month of de to the month of jusque inclusive. Example:
    ''' 15 January to 10 March gives January, February and March rows. The first and last months
    ''' only hold movements inside the range, because the input is already date-filtered.
    ''' </summary>
    Private Function RapportGeneral(mouvements As List(Of StatistiquesLocale.LigneMouvement), de As Date, jusque As Date, series As List(Of GraphiqueStatistiques.PointStat), ByRef note As String) As DataTable
        Dim tableau As New DataTable()
        Dim titres = New String() {L("Mois", "Month"), L("Revenus", "Income"), L("Dépenses", "Expenses"), L("Différence", "Difference")}
        For Each titre In titres
            tableau.Columns.Add(titre)
        Next
        Dim mois = New Date(de.Year, de.Month, 1)
        Dim revenus As Decimal = 0
        Dim depenses As Decimal = 0
        While mois <= jusque
            ' Selects the movements of the current month by matching both year and month.
            Dim liste = mouvements.Where(Function(m) m.DateOperation.Year = mois.Year AndAlso m.DateOperation.Month = mois.Month).ToList()
            Dim revenusMois = liste.Where(Function(m) m.Montant > 0D).Sum(Function(m) m.Montant)
            Dim depensesMois = -liste.Where(Function(m) m.Montant < 0D).Sum(Function(m) m.Montant)
            revenus += revenusMois
            depenses += depensesMois
            tableau.Rows.Add(mois.ToString("MMM yyyy", If(anglais, CultureInfo.GetCultureInfo("en-GB"), CultureInfo.GetCultureInfo("fr-CH"))), Argent(revenusMois), Argent(depensesMois), Argent(revenusMois - depensesMois))
            series.Add(New GraphiqueStatistiques.PointStat(mois.ToString("MM/yy"), revenusMois, depensesMois))
            ' Stops at December 9999, because AddMonths beyond the last representable date throws.
            If mois.Year = 9999 AndAlso mois.Month = 12 Then Exit While
            mois = mois.AddMonths(1)
        End While
        ' The totals accumulated over all months feed the note.
        note = L("Revenus comptabilisés : ", "Recorded income: ") & Argent(revenus) & L("  ·  Dépenses débitées : ", "  ·  Debited expenses: ") & Argent(depenses) & L("  ·  Hors transferts internes", "  ·  Internal transfers excluded")
        Return tableau
    End Function

    ''' <summary>
    ''' Keeps debits only (transfers were already dropped by Actualiser), optionally narrows them to
    ''' the selected category, and groups them by trimmed category. Blank categories go into the
    ''' uncategorised group.
    ''' </summary>
    Private Function RapportCategories(mouvements As List(Of StatistiquesLocale.LigneMouvement), series As List(Of GraphiqueStatistiques.PointStat), ByRef note As String) As DataTable
        Dim tableau As New DataTable()
        For Each titre In New String() {L("Catégorie", "Category"), L("Montant", "Amount"), L("Part (%)", "Share (%)"), L("Nombre", "Count")}
            tableau.Columns.Add(titre)
        Next
        Dim depenses = mouvements.Where(Function(m) m.Montant < 0D).ToList()
        ' Index 0 ("all categories") or no selection means no category filter.
        Dim selection = If(categories.SelectedIndex <= 0, "", Convert.ToString(categories.SelectedItem))
        If selection <> "" Then
            If selection = L("Sans catégorie", "Uncategorised") Then
                depenses = depenses.Where(Function(m) String.IsNullOrWhiteSpace(m.Categorie)).ToList()
            Else
                depenses = depenses.Where(Function(m) m.Categorie IsNot Nothing AndAlso m.Categorie.Trim() = selection).ToList()
            End If
        End If
        Dim total = -depenses.Sum(Function(m) m.Montant)
        ' Sorting by the negated sum orders groups by spending magnitude, largest first.
        Dim groupes As List(Of IGrouping(Of String, StatistiquesLocale.LigneMouvement)) = depenses.GroupBy(Function(m) If(String.IsNullOrWhiteSpace(m.Categorie), L("Sans catégorie", "Uncategorised"), m.Categorie.Trim())).OrderByDescending(Function(g) -g.Sum(Function(m) m.Montant)).ToList()

        Dim categoriePrincipale = ""
        Dim montantPrincipal As Decimal = 0D
        For Each groupe In groupes
            Dim montant = -groupe.Sum(Function(m) m.Montant)
            ' The share is rounded to one decimal. Example: 300 out of 1,200 gives 25.0 %. It is 0
            ' when there is no spending.
            Dim part = If(total > 0D, Math.Round(montant / total * 100D, 1), 0D)
            tableau.Rows.Add(groupe.Key, Argent(montant), part.ToString("N1") & " %", groupe.Count().ToString(CultureInfo.InvariantCulture))
            series.Add(New GraphiqueStatistiques.PointStat(groupe.Key, montant, 0D))
            ' Groups are sorted, so the first one is the largest and becomes the headline
            ' category.
            If categoriePrincipale = "" Then
                categoriePrincipale = groupe.Key
                montantPrincipal = montant
            End If
        Next
        ActualiserIndicateursCategories(depenses, categoriePrincipale, montantPrincipal, groupes.Count)
        note = L("Dépenses comptabilisées : ", "Recorded expenses: ") & Argent(total)
        ' The largest category is added to the note only when there was spending.
        If total > 0D Then note &= L("  ·  Premier poste : ", "  ·  Largest category: ") & categoriePrincipale & " (" & Math.Round(montantPrincipal / total * 100D, 1).ToString("N1", If(anglais, CultureInfo.GetCultureInfo("en-GB"), CultureInfo.GetCultureInfo("fr-CH"))) & " %)"
        Return tableau
    End Function

    ''' <summary>
    ''' Gets a closing balance per calendar month, transfers included, with each month's end clipped
    ''' to the end date. The first month's change is measured against the opening balance just
    ''' before de; later months against the previous month's close. Example: opening 1,000 and
    ''' January close 1,200 gives a change of 200.
    ''' </summary>
    Private Function RapportSoldes(de As Date, jusque As Date, series As List(Of GraphiqueStatistiques.PointStat), ByRef note As String) As DataTable
        Dim tableau As New DataTable()
        For Each titre In New String() {L("Mois", "Month"), L("Solde de clôture", "Closing balance"), L("Variation", "Change")}
            tableau.Columns.Add(titre)
        Next
        Dim selection = SelectionCompte()
        Dim comptesChoisis = compteListe.Where(Function(c) c.Devise = Devise() AndAlso (selection = 0 OrElse c.Id = selection)).ToList()
        Dim liste = MouvementsFiltres(False)
        Dim mois = New Date(de.Year, de.Month, 1)
        Dim precedent As Decimal? = Nothing
        Dim soldeDebut = SoldePourDate(de, True)
        While mois <= jusque
            ' Example: for February 2024 the month end is 29 February, or 10 February if that is
            ' the selected end date.
            Dim finMois = If(mois.AddMonths(1).AddDays(-1) > jusque, jusque, mois.AddMonths(1).AddDays(-1))
            Dim solde = comptesChoisis.Where(Function(c) c.DateInitiale <= finMois).Sum(Function(c) c.SoldeInitial) + liste.Where(Function(m) m.DateOperation <= finMois).Sum(Function(m) m.Montant)
            Dim variation = If(precedent.HasValue, solde - precedent.Value, solde - soldeDebut)
            tableau.Rows.Add(mois.ToString("MMM yyyy", If(anglais, CultureInfo.GetCultureInfo("en-GB"), CultureInfo.GetCultureInfo("fr-CH"))), Argent(solde), Argent(variation))
            series.Add(New GraphiqueStatistiques.PointStat(mois.ToString("MM/yy"), solde, 0D))
            precedent = solde
            ' Stops at December 9999, because AddMonths beyond the last representable date throws.
            If mois.Year = 9999 AndAlso mois.Month = 12 Then Exit While
            mois = mois.AddMonths(1)
        End While
        note = L("Soldes avec écritures comptabilisées, transferts compris. Variation : différence entre deux soldes.", "Balances include recorded entries and internal transfers. Change = difference between balances.")
        Return tableau
    End Function

    ''' <summary>
    ''' Produces twelve rows, January to December. Each compares the same month in both years, using
    ''' non-transfer movements in the chosen currency and account from any date; the category filter
    ''' is applied here.
    ''' </summary>
    Private Function RapportAnnees(mouvements As List(Of StatistiquesLocale.LigneMouvement), series As List(Of GraphiqueStatistiques.PointStat), ByRef note As String) As DataTable
        Dim tableau As New DataTable()
        Dim premiere = CInt(annee1.Value)
        Dim seconde = CInt(annee2.Value)
        For Each titre In New String() {L("Mois", "Month"), L("Revenus année 1", "Income year 1"), L("Dépenses année 1", "Expenses year 1"), L("Solde année 1", "Net year 1"), L("Revenus année 2", "Income year 2"), L("Dépenses année 2", "Expenses year 2"), L("Solde année 2", "Net year 2"), L("Écart de solde", "Net difference")}
            tableau.Columns.Add(titre)
        Next
        Dim selection = If(categories.SelectedIndex <= 0, "", Convert.ToString(categories.SelectedItem))
        Dim depensesPremiere As Decimal = 0D
        Dim depensesSeconde As Decimal = 0D
        Dim soldePremiere As Decimal = 0D
        Dim soldeSeconde As Decimal = 0D
        Dim transactionsPremiere As Integer = 0
        Dim transactionsSeconde As Integer = 0
        For mois = 1 To 12
            Dim numeroMois = mois
            ' A movement passes when no category is selected, when the uncategorised entry is
            ' selected and its category is blank, or when its trimmed category equals the
            ' selection.
            Dim duMois = mouvements.Where(Function(m) m.DateOperation.Month = numeroMois AndAlso (selection = "" OrElse (selection = L("Sans catégorie", "Uncategorised") AndAlso String.IsNullOrWhiteSpace(m.Categorie)) OrElse (m.Categorie IsNot Nothing AndAlso m.Categorie.Trim() = selection))).ToList()
            Dim premiereListe = duMois.Where(Function(m) m.DateOperation.Year = premiere).ToList()
            Dim secondeListe = duMois.Where(Function(m) m.DateOperation.Year = seconde).ToList()
            Dim revenu1 = premiereListe.Where(Function(m) m.Montant > 0D).Sum(Function(m) m.Montant)
            Dim depense1 = -premiereListe.Where(Function(m) m.Montant < 0D).Sum(Function(m) m.Montant)
            Dim revenu2 = secondeListe.Where(Function(m) m.Montant > 0D).Sum(Function(m) m.Montant)
            Dim depense2 = -secondeListe.Where(Function(m) m.Montant < 0D).Sum(Function(m) m.Montant)
            depensesPremiere += depense1
            depensesSeconde += depense2
            ' Net for each month is income minus spending, accumulated per year for the cards.
            soldePremiere += revenu1 - depense1
            soldeSeconde += revenu2 - depense2
            transactionsPremiere += premiereListe.Count
            transactionsSeconde += secondeListe.Count
            ' Month names are formatted from year 2, but any year gives the same name.
            tableau.Rows.Add(New Date(seconde, mois, 1).ToString("MMMM", If(anglais, CultureInfo.GetCultureInfo("en-GB"), CultureInfo.GetCultureInfo("fr-CH"))), Argent(revenu1), Argent(depense1), Argent(revenu1 - depense1), Argent(revenu2), Argent(depense2), Argent(revenu2 - depense2), Argent((revenu2 - depense2) - (revenu1 - depense1)))
            ' Chart points are labelled "01" to "12" and carry the spending of both years.
            series.Add(New GraphiqueStatistiques.PointStat(mois.ToString("00"), depense1, depense2))
        Next
        ActualiserIndicateursAnnuels(depensesPremiere, depensesSeconde, soldePremiere, soldeSeconde)
        note = L("Montants réellement comptabilisés, hors transferts internes. Graphique : dépenses des deux années.", "Recorded amounts only; internal transfers excluded. Chart: spending in both years.")
        ' Warns when both years are the same. Otherwise it warns when either year has no matching
        ' movement, so its zeros are not read as a forecast.
        If premiere = seconde Then
            note &= L(" Attention : les deux années sélectionnées sont identiques.", " Warning: both selected years are the same.")
        ElseIf transactionsPremiere = 0 OrElse transactionsSeconde = 0 Then
            note &= L(" Une année ne contient aucun mouvement pour ces filtres : zéro ne signifie pas prévision.", " One year has no transactions for these filters: zero does not mean a forecast.")
        End If
        Return tableau
    End Function

    ''' <summary>
    ''' Counts non-cancelled bills in the chosen currency whose due date falls in the range, month
    ''' by month. It splits them into paid on time, paid late, overdue unpaid and upcoming, and
    ''' fills the punctuality cards with the totals.
    ''' </summary>
    Private Function RapportPonctualite(de As Date, jusque As Date, series As List(Of GraphiqueStatistiques.PointStat), ByRef note As String) As DataTable
        Dim tableau As New DataTable()
        For Each titre In New String() {L("Mois d’échéance", "Due month"), L("Dans les délais", "On time"), L("Réglées en retard", "Paid late"), L("Impayées en retard", "Overdue unpaid"), L("À venir", "Upcoming"), L("Taux (%)", "Rate (%)")}
            tableau.Columns.Add(titre)
        Next
        Dim compteChoisi = SelectionCompte()
        ' The key came from compteListe when the account list was filled, so a match is found.
        Dim compteFiltre = If(compteChoisi > 0, compteListe.First(Function(c) c.Id = compteChoisi).Nom, "")
        Dim beneficiaireFiltre = If(beneficiairesPonctualite.SelectedIndex > 0, Convert.ToString(beneficiairesPonctualite.SelectedItem), "")
        Dim categorieFiltre = If(categoriesPonctualite.SelectedIndex > 0, Convert.ToString(categoriesPonctualite.SelectedItem), "")
        ' With an account selected, a bill matches by its payment account id, or by its planned
        ' account name alone or with the currency in parentheses, ignoring case. For example,
        ' "Courant" matches "courant (CHF)". Payee and category also match ignoring case, and the
        ' uncategorised entry matches blank categories.
        Dim factures = moteur.Factures().Where(Function(f) Not f.Annulee AndAlso f.Devise = Devise() AndAlso f.DateLimite >= de AndAlso f.DateLimite <= jusque AndAlso (compteChoisi = 0 OrElse f.CompteIdPaiement = compteChoisi OrElse String.Equals(f.ComptePrevu, compteFiltre, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(f.ComptePrevu, compteFiltre & " (" & Devise() & ")", StringComparison.OrdinalIgnoreCase)) AndAlso (beneficiaireFiltre = "" OrElse String.Equals(f.Beneficiaire, beneficiaireFiltre, StringComparison.OrdinalIgnoreCase)) AndAlso (categorieFiltre = "" OrElse (categorieFiltre = L("Sans catégorie", "Uncategorised") AndAlso String.IsNullOrWhiteSpace(f.Categorie)) OrElse String.Equals(If(f.Categorie, "").Trim(), categorieFiltre, StringComparison.OrdinalIgnoreCase))).ToList()
        Dim mois = New Date(de.Year, de.Month, 1)
        Dim reglees As Integer = 0
        Dim dansLesDelais As Integer = 0
        Dim apresEcheance As Integer = 0
        Dim impayees As Integer = 0
        Dim aVenir As Integer = 0
        ' Fully paid bills without a payment date cannot be judged on time or late, so they are
        ' only counted for the note.
        Dim payeesSansDate = factures.Where(Function(f) f.Paye >= f.Montant AndAlso Not f.DatePaiement.HasValue).Count()
        While mois <= jusque
            Dim liste = factures.Where(Function(f) f.DateLimite.Year = mois.Year AndAlso f.DateLimite.Month = mois.Month).ToList()
            ' A bill counts as settled only when fully paid and dated; partial payments stay
            ' unpaid.
            Dim reglesMois = liste.Where(Function(f) f.Paye >= f.Montant AndAlso f.DatePaiement.HasValue).ToList()
            ' On time means paid on or before the due day, comparing dates only. Every other
            ' settled bill counts as late.
            Dim dansLesDelaisMois = reglesMois.Where(Function(f) f.DatePaiement.Value.Date <= f.DateLimite.Date).Count()
            Dim apresEcheanceMois = reglesMois.Count() - dansLesDelaisMois
            ' Unpaid bills due before today are overdue; those due today or later are upcoming.
            Dim impayeesMois = liste.Where(Function(f) f.Paye < f.Montant AndAlso f.DateLimite.Date < Date.Today).Count()
            Dim aVenirMois = liste.Where(Function(f) f.Paye < f.Montant AndAlso f.DateLimite.Date >= Date.Today).Count()
            ' Monthly rate, computed like the card rate; it shows a dash when nothing was settled
            ' that month.
            Dim taux = If(reglesMois.Count() = 0, "—", ((CType(dansLesDelaisMois, Decimal) / CType(Math.Max(1, reglesMois.Count()), Decimal)) * 100D).ToString("N1", If(anglais, CultureInfo.GetCultureInfo("en-GB"), CultureInfo.GetCultureInfo("fr-CH"))) & " %")
            tableau.Rows.Add(mois.ToString("MMM yyyy", If(anglais, CultureInfo.GetCultureInfo("en-GB"), CultureInfo.GetCultureInfo("fr-CH"))), dansLesDelaisMois, apresEcheanceMois, impayeesMois, aVenirMois, taux)
            ' The chart compares on-time bills against late and overdue bills combined.
            series.Add(New GraphiqueStatistiques.PointStat(mois.ToString("MM/yy"), New Decimal(dansLesDelaisMois), New Decimal(apresEcheanceMois + impayeesMois)))
            reglees += reglesMois.Count()
            dansLesDelais += dansLesDelaisMois
            apresEcheance += apresEcheanceMois
            impayees += impayeesMois
            aVenir += aVenirMois
            If mois.Year = 9999 AndAlso mois.Month = 12 Then Exit While
            mois = mois.AddMonths(1)
        End While
        ' The accumulated totals feed the four cards.
        ActualiserIndicateursPonctualite(dansLesDelais, apresEcheance, impayees, reglees)
        note = L("Factures à venir : ", "Upcoming bills: ") & aVenir.ToString(CultureInfo.InvariantCulture) & L(" · Taux sur les factures entièrement réglées (hors annulées).", " · Rate based on fully paid bills (cancelled excluded).")
        If payeesSansDate > 0 Then note &= L(" · Réglées sans date bancaire : ", " · Settled without bank payment date: ") & payeesSansDate.ToString(CultureInfo.InvariantCulture)
        ' Added when no bill matches the filters at all.
        If factures.Count() = 0 Then note &= L(" · Aucune facture pour les filtres sélectionnés.", " · No bills match the selected filters.")
        Return tableau
    End Function

    ''' <summary>
    ''' Throws when no refresh has produced a table yet. The button handler shows the message in a
    ''' dialog.
    ''' </summary>
    Private Sub Exporter(excel As Boolean)
        If derniereTable Is Nothing Then Throw New InvalidOperationException(L("Aucune donnée à exporter.", "No data to export."))
        Dim extension = If(excel, "xlsx", "pdf")
        Using dialogue As New SaveFileDialog()
            dialogue.Title = L("Exporter les statistiques", "Export statistics")
            dialogue.Filter = If(excel, "Excel (*.xlsx)|*.xlsx", "PDF (*.pdf)|*.pdf")
            dialogue.DefaultExt = extension
            ' The default file name carries a timestamp down to the second.
            dialogue.FileName = "PaiementsPro_Statistiques_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & "." & extension
            ' A cancelled dialog exports nothing.
            If dialogue.ShowDialog(FindForm()) <> DialogResult.OK Then Exit Sub
            Dim columns = derniereTable.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName).ToList()
            Dim lignes As New List(Of List(Of String))()
            For Each row As DataRow In derniereTable.Rows
                ' Cells are mostly already formatted strings (amounts, rates). Other values, such
                ' as the punctuality counts, are converted with the current culture.
                lignes.Add(row.ItemArray.Select(Function(v) Convert.ToString(v, CultureInfo.CurrentCulture)).ToList())
            Next
            ' The report title holds the screen, the date range and the currency. The yearly
            ' comparison uses the two years instead, since its date pickers are hidden.
            Dim titre = rubrique.Titre & " · " & debut.Value.ToString("dd.MM.yyyy") & " - " & fin.Value.ToString("dd.MM.yyyy") & " · " & Devise()
            If rubrique.Titre = "Comparaison annuelle" Then titre = rubrique.Titre & " · " & annee1.Value.ToString(CultureInfo.InvariantCulture) & " / " & annee2.Value.ToString(CultureInfo.InvariantCulture) & " · " & Devise()
            If excel Then
                ' The column names, rows, title and language flag go to the shared report writer
                ' for the chosen format.
                RapportsBureautiques.CreerExcel(dialogue.FileName, titre, columns, lignes, anglais)
            Else
                RapportsBureautiques.CreerPdf(dialogue.FileName, titre, columns, lignes, anglais)
            End If
            MessageBox.Show(L("Rapport créé : ", "Report created: ") & dialogue.FileName, "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Using
    End Sub
End Class
