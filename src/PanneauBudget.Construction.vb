' Builds one budget screen whose filter bar and body layout are chosen by the section title in the
' definition it receives. A four-row table stacks, from top to bottom, an action toolbar, a filter
' bar, the body and a status line. The title decides which filter controls exist and what each one
' triggers: a full reload through Actualiser, a re-filter through Filtrer, or a sync between
' visible month/year selectors and a hidden period picker. The body is one of four layouts: the
' grid alone, the grid under an indicator band, a month calendar beside the grid, or a
' four-indicator body. The constructor ends by adding the actions and running one first load.
Imports System.Globalization

Partial Public NotInheritable Class PanneauBudget
    Inherits UserControl

    ''' <summary>
    ''' Accent colour for the grid's column header background. It only shows because header visual
    ''' styles are turned off further down.
    ''' </summary>
    Private ReadOnly bleu As Color = Color.FromArgb(5, 118, 214)
    ''' <summary>
    ''' Root grid of the control, with four rows from top to bottom: action buttons, filter bar,
    ''' body and status label.
    ''' </summary>
    Private ReadOnly disposition As New TableLayoutPanel()
    Private ReadOnly actions As New FlowLayoutPanel()
    Private ReadOnly filtres As New FlowLayoutPanel()
    Private ReadOnly tableau As New DataGridView()
    ''' <summary>
    ''' Free-text search box; every keystroke calls Filtrer. It is hidden in the cash-flow forecast
    ''' section, where the filter bar holds other inputs.
    ''' </summary>
    Private ReadOnly recherche As New TextBox()
    ''' <summary>
    ''' Reference date for the section. The monthly budget, annual budget and calendar sections keep
    ''' it hidden and driven by month/year selectors. The forecast section shows it as a start-day
    ''' picker, and unmatched titles show it as a month-year up-down picker. The four list sections
    ''' never place it on screen.
    ''' </summary>
    Private ReadOnly periode As New DateTimePicker()
    Private ReadOnly selectionMoisBudget As New ComboBox()
    Private ReadOnly selectionAnneeBudget As New NumericUpDown()
    Private ReadOnly selectionMoisCalendrier As New ComboBox()
    Private ReadOnly selectionAnneeCalendrier As New NumericUpDown()
    Private ReadOnly calendrierVisuel As New MonthCalendar()
    Private ReadOnly comptesPrevision As New ComboBox()
    Private ReadOnly horizonPrevision As New ComboBox()
    Private ReadOnly reservePrevision As New NumericUpDown()
    ''' <summary>
    ''' Account IDs kept in step with the items of comptesPrevision. Index 0 holds 0 for the
    ''' all-accounts entry, and each later index holds the ID of the account at the same position in
    ''' the combo box, so a selected index can be looked up here directly.
    ''' </summary>
    Private ReadOnly identifiantsComptesPrevision As New List(Of Long)
    Private ReadOnly indicateursPrevision As New TableLayoutPanel()
    Private ReadOnly lblSoldeDepartPrevision As New Label()
    Private ReadOnly lblRevenusPrevision As New Label()
    Private ReadOnly lblFacturesPrevision As New Label()
    Private ReadOnly lblSoldeFinalPrevision As New Label()
    Private ReadOnly filtreEcheancesAnnuelles As New ComboBox()
    Private ReadOnly indicateursDepensesAnnuelles As New TableLayoutPanel()
    Private ReadOnly lblCoutAnnuel As New Label()
    Private ReadOnly lblProvisionAnnuelle As New Label()
    Private ReadOnly lblMontantProche As New Label()
    Private ReadOnly lblMontantDepasse As New Label()
    Private ReadOnly filtreObjectifsEpargne As New ComboBox()
    Private ReadOnly indicateursObjectifsEpargne As New TableLayoutPanel()
    Private ReadOnly lblCiblesEpargne As New Label()
    Private ReadOnly lblDejaEpargne As New Label()
    Private ReadOnly lblResteEpargne As New Label()
    Private ReadOnly lblVersementsEpargne As New Label()
    Private ReadOnly filtreDepensesPartagees As New ComboBox()
    Private ReadOnly indicateursDepensesPartagees As New TableLayoutPanel()
    Private ReadOnly lblPartageTotal As New Label()
    Private ReadOnly lblPartagePaye As New Label()
    Private ReadOnly lblPartageNonPaye As New Label()
    Private ReadOnly lblPartageRemboursement As New Label()
    Private ReadOnly filtreScenarios As New ComboBox()
    Private ReadOnly indicateursScenarios As New TableLayoutPanel()
    Private ReadOnly lblRevenusScenario As New Label()
    Private ReadOnly lblChargesScenario As New Label()
    Private ReadOnly lblEpargneScenario As New Label()
    Private ReadOnly lblDisponibleScenario As New Label()
    Private ReadOnly information As New Label()

    ''' <summary>
    ''' The eight section titles. The constructor compares rubrique.Titre against these same literal
    ''' strings. A title matching none of those comparisons gets the generic filter bar and the bare
    ''' grid.
    ''' </summary>
    Private ReadOnly titres As New List(Of String) From {
        "Mon budget mensuel",
        "Budget annuel",
        "Calendrier",
        "Prévisions de trésorerie",
        "Dépenses annuelles à prévoir",
        "Objectifs d’épargne",
        "Dépenses partagées",
        "Scénarios de budget"
    }

    ''' <summary>
    ''' Stores the data source, section definition, language flag and navigation callback, then
    ''' builds the whole UI. anglais is True only when codeLangue equals "en"; any other value,
    ''' "en-US" included, selects the fr-CH month names below.
    ''' </summary>
    Public Sub New(baseLocale As BaseLocale, definition As EcranDefinition, codeLangue As String, navigation As Action(Of String))
        depot = baseLocale
        rubrique = definition
        anglais = codeLangue = "en"
        naviguer = navigation
        Dock = DockStyle.Fill
        BackColor = Color.White
        Font = New Font("Segoe UI", 10)

        disposition.Dock = DockStyle.Fill
        disposition.Padding = New Padding(12, 7, 12, 10)
        disposition.RowCount = 4
        disposition.ColumnCount = 1
        ' Rows 0, 1 and 3 have fixed heights (95, 60 and 45 px) and row 2 takes all the remaining
        ' height, so only the body grows or shrinks when the control is resized.
        disposition.RowStyles.Add(New RowStyle(SizeType.Absolute, 95))
        disposition.RowStyles.Add(New RowStyle(SizeType.Absolute, 60))
        disposition.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        disposition.RowStyles.Add(New RowStyle(SizeType.Absolute, 45))
        Controls.Add(disposition)

        actions.Dock = DockStyle.Fill
        actions.WrapContents = True
        actions.AutoScroll = False
        actions.Padding = New Padding(0, 5, 0, 4)
        disposition.Controls.Add(actions, 0, 0)
        ' AgencementActions.Ajuster is re-run with row index 0 and the value 90 when either the
        ' toolbar itself or the whole control changes size. The filter bar gets the same call
        ' further down with row 1 and 60.
        AddHandler actions.SizeChanged, Sub() AgencementActions.Ajuster(actions, disposition, 0, 90)
        AddHandler SizeChanged, Sub() AgencementActions.Ajuster(actions, disposition, 0, 90)

        filtres.Dock = DockStyle.Fill
        filtres.WrapContents = True
        filtres.AutoScroll = False

        recherche.Width = 330
        recherche.DefinirIndice(L("Rechercher une catégorie ou une opération...", "Search a category or transaction..."))
        AddHandler recherche.TextChanged, Sub() Filtrer()
        filtres.Controls.Add(recherche)

        ' Default look is month and year only, with up-down arrows. The forecast branch overrides
        ' it with a day-level drop-down picker, and the other branches keep it.
        periode.Format = DateTimePickerFormat.Custom
        periode.CustomFormat = "MMMM yyyy"
        periode.ShowUpDown = True
        periode.Width = 200
        periode.Value = Date.Today
        ' The monthly budget and the annual budget share the same month/year filter. This flag is
        ' tested only after every other specific title, which is harmless because none of those
        ' titles equals either of these two.
        Dim filtreMoisAnnee As Boolean = rubrique.Titre = "Mon budget mensuel" OrElse rubrique.Titre = "Budget annuel"
        If rubrique.Titre = "Prévisions de trésorerie" Then
            recherche.Visible = False
            filtres.Controls.Add(New Label() With {.Text = L("Départ :", "Start:"), .AutoSize = True, .TextAlign = ContentAlignment.MiddleLeft, .Margin = New Padding(8, 10, 6, 0)})
            ' The forecast needs a real start day, so the format changes to a day-level pattern in
            ' the UI language and the drop-down calendar is restored. Value was already set to
            ' today above, so MinDate = today does not move it.
            periode.CustomFormat = L("dd.MM.yyyy", "MM/dd/yyyy")
            periode.ShowUpDown = False
            periode.Width = 168
            periode.MinDate = Date.Today
            periode.Margin = New Padding(0, 5, 12, 0)
            filtres.Controls.Add(periode)
            filtres.Controls.Add(New Label() With {.Text = L("Horizon :", "Horizon:"), .AutoSize = True, .TextAlign = ContentAlignment.MiddleLeft, .Margin = New Padding(2, 10, 6, 0)})
            horizonPrevision.DropDownStyle = ComboBoxStyle.DropDownList
            horizonPrevision.Width = 130
            horizonPrevision.Font = New Font("Segoe UI", 10, FontStyle.Bold)
            horizonPrevision.Margin = New Padding(0, 5, 12, 0)
            ' Horizon choices in months, in ascending order. SelectedIndex 2 makes 12 months the
            ' default (3 is index 0, 6 is 1, 12 is 2).
            For Each mois In {3, 6, 12, 18, 24}
                horizonPrevision.Items.Add(mois.ToString(Globalization.CultureInfo.InvariantCulture) & L(" mois", " months"))
            Next
            horizonPrevision.SelectedIndex = 2
            filtres.Controls.Add(horizonPrevision)
            filtres.Controls.Add(New Label() With {.Text = L("Compte :", "Account:"), .AutoSize = True, .TextAlign = ContentAlignment.MiddleLeft, .Margin = New Padding(2, 10, 6, 0)})
            comptesPrevision.DropDownStyle = ComboBoxStyle.DropDownList
            comptesPrevision.Width = 225
            comptesPrevision.Font = New Font("Segoe UI", 10)
            comptesPrevision.Margin = New Padding(0, 5, 12, 0)
            ' Entry 0 stands for every active CHF account and is paired with ID 0 in
            ' identifiantsComptesPrevision, so both lists keep the same length.
            comptesPrevision.Items.Add(L("Tous les comptes CHF actifs", "All active CHF accounts"))
            identifiantsComptesPrevision.Add(0)
            ' Only accounts whose Devise is CHF and whose Actif text is Oui, both compared
            ' case-insensitively, are offered. Example: rows (ID 4, CHF, Oui) and (ID 7, EUR, Oui)
            ' give the items [all, account 4 (CHF)] and the IDs [0, 4]. The BanqueLocale is
            ' disposed as soon as the loop ends.
            Using banque As New BanqueLocale(depot.Chemin)
                For Each ligne As DataRow In banque.Comptes().Rows
                    If String.Equals(Convert.ToString(ligne("Devise")), "CHF", StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(Convert.ToString(ligne("Actif")), "Oui", StringComparison.OrdinalIgnoreCase) Then
                        identifiantsComptesPrevision.Add(Convert.ToInt64(ligne("ID"), Globalization.CultureInfo.InvariantCulture))
                        comptesPrevision.Items.Add(Convert.ToString(ligne("Compte")) & " (CHF)")
                    End If
                Next
            End Using
            comptesPrevision.SelectedIndex = 0
            filtres.Controls.Add(comptesPrevision)
            filtres.Controls.Add(New Label() With {.Text = L("Réserve CHF :", "Reserve CHF:"), .AutoSize = True, .TextAlign = ContentAlignment.MiddleLeft, .Margin = New Padding(2, 10, 6, 0)})
            ' Reserve amount in CHF, from 0 to one billion with two decimals; the arrows step by
            ' 100.
            reservePrevision.Minimum = 0
            reservePrevision.Maximum = 1000000000D
            reservePrevision.DecimalPlaces = 2
            reservePrevision.ThousandsSeparator = True
            reservePrevision.Increment = 100
            reservePrevision.Width = 160
            reservePrevision.Font = New Font("Segoe UI", 10, FontStyle.Bold)
            reservePrevision.Margin = New Padding(0, 5, 12, 0)
            filtres.Controls.Add(reservePrevision)
            ' These handlers are attached only after every default value is set, so building the
            ' forecast bar does not trigger a reload. Each later change of start date, horizon,
            ' account or reserve calls Actualiser.
            AddHandler periode.ValueChanged, Sub() Actualiser()
            AddHandler horizonPrevision.SelectedIndexChanged, Sub() Actualiser()
            AddHandler comptesPrevision.SelectedIndexChanged, Sub() Actualiser()
            AddHandler reservePrevision.ValueChanged, Sub() Actualiser()
        ElseIf rubrique.Titre = "Dépenses annuelles à prévoir" Then
            ' In the four list sections (annual expenses, savings goals, shared expenses,
            ' scenarios), the status combo box calls Filtrer like the search box, not Actualiser,
            ' and the period picker is never added to the filter bar.
            recherche.DefinirIndice(L("Rechercher une dépense ou catégorie...", "Search an expense or category..."))
            filtres.Controls.Add(New Label() With {.Text = L("Échéances :", "Due dates:"), .AutoSize = True, .TextAlign = ContentAlignment.MiddleLeft, .Margin = New Padding(8, 10, 6, 0)})
            filtreEcheancesAnnuelles.DropDownStyle = ComboBoxStyle.DropDownList
            filtreEcheancesAnnuelles.Width = 265
            filtreEcheancesAnnuelles.Font = New Font("Segoe UI", 10, FontStyle.Bold)
            filtreEcheancesAnnuelles.Margin = New Padding(0, 5, 14, 0)
            ' The four choices are added in a fixed order, and index 0 (all due dates) is the
            ' starting selection. The handler is attached afterwards, so that initial selection
            ' does not call Filtrer.
            filtreEcheancesAnnuelles.Items.Add(L("Toutes les échéances", "All due dates"))
            filtreEcheancesAnnuelles.Items.Add(L("À venir", "Upcoming"))
            filtreEcheancesAnnuelles.Items.Add(L("Dans les 90 jours", "Within 90 days"))
            filtreEcheancesAnnuelles.Items.Add(L("Échéances dépassées", "Overdue dates"))
            filtreEcheancesAnnuelles.SelectedIndex = 0
            filtres.Controls.Add(filtreEcheancesAnnuelles)
            AddHandler filtreEcheancesAnnuelles.SelectedIndexChanged, Sub() Filtrer()
        ElseIf rubrique.Titre = "Objectifs d’épargne" Then
            recherche.DefinirIndice(L("Rechercher un objectif, un compte...", "Search goals or accounts..."))
            filtres.Controls.Add(New Label() With {.Text = L("État :", "Status:"), .AutoSize = True, .TextAlign = ContentAlignment.MiddleLeft, .Margin = New Padding(8, 10, 6, 0)})
            filtreObjectifsEpargne.DropDownStyle = ComboBoxStyle.DropDownList
            filtreObjectifsEpargne.Width = 258
            filtreObjectifsEpargne.Font = New Font("Segoe UI", 10, FontStyle.Bold)
            filtreObjectifsEpargne.Margin = New Padding(0, 5, 14, 0)
            ' Four goal states; "all goals" is preselected before the handler is attached.
            filtreObjectifsEpargne.Items.Add(L("Tous les objectifs", "All goals"))
            filtreObjectifsEpargne.Items.Add(L("En cours", "In progress"))
            filtreObjectifsEpargne.Items.Add(L("Objectifs atteints", "Reached goals"))
            filtreObjectifsEpargne.Items.Add(L("Échéances dépassées", "Past target dates"))
            filtreObjectifsEpargne.SelectedIndex = 0
            filtres.Controls.Add(filtreObjectifsEpargne)
            AddHandler filtreObjectifsEpargne.SelectedIndexChanged, Sub() Filtrer()
        ElseIf rubrique.Titre = "Dépenses partagées" Then
            recherche.DefinirIndice(L("Rechercher une dépense ou une personne...", "Search an expense or person..."))
            filtres.Controls.Add(New Label() With {.Text = L("Suivi :", "Tracking:"), .AutoSize = True, .TextAlign = ContentAlignment.MiddleLeft, .Margin = New Padding(8, 10, 6, 0)})
            filtreDepensesPartagees.DropDownStyle = ComboBoxStyle.DropDownList
            filtreDepensesPartagees.Font = New Font("Segoe UI", 10, FontStyle.Bold)
            filtreDepensesPartagees.Width = 266
            filtreDepensesPartagees.Margin = New Padding(0, 5, 14, 0)
            ' Five tracking states, the last one for records needing review; index 0 (all) is
            ' preselected before the handler is attached.
            filtreDepensesPartagees.Items.Add(L("Toutes les dépenses", "All shared expenses"))
            filtreDepensesPartagees.Items.Add(L("À payer au bénéficiaire", "Outstanding vendor payment"))
            filtreDepensesPartagees.Items.Add(L("Remboursement en attente", "Repayment pending"))
            filtreDepensesPartagees.Items.Add(L("Dépenses soldées", "Settled expenses"))
            filtreDepensesPartagees.Items.Add(L("Fiches à vérifier", "Records to review"))
            filtreDepensesPartagees.SelectedIndex = 0
            filtres.Controls.Add(filtreDepensesPartagees)
            AddHandler filtreDepensesPartagees.SelectedIndexChanged, Sub() Filtrer()
        ElseIf rubrique.Titre = "Scénarios de budget" Then
            recherche.DefinirIndice(L("Rechercher un scénario...", "Search for a scenario..."))
            filtres.Controls.Add(New Label() With {.Text = L("Résultat :", "Result:"), .AutoSize = True, .TextAlign = ContentAlignment.MiddleLeft, .Margin = New Padding(8, 10, 6, 0)})
            filtreScenarios.DropDownStyle = ComboBoxStyle.DropDownList
            filtreScenarios.Width = 245
            filtreScenarios.Font = New Font("Segoe UI", 10, FontStyle.Bold)
            filtreScenarios.Margin = New Padding(0, 5, 14, 0)
            ' Three result filters: all scenarios, an available amount of zero or more, and a
            ' monthly deficit. "All" is preselected.
            filtreScenarios.Items.Add(L("Tous les scénarios", "All scenarios"))
            filtreScenarios.Items.Add(L("Disponible positif ou nul", "Non-negative available"))
            filtreScenarios.Items.Add(L("Déficit mensuel", "Monthly deficit"))
            filtreScenarios.SelectedIndex = 0
            filtres.Controls.Add(filtreScenarios)
            AddHandler filtreScenarios.SelectedIndexChanged, Sub() Filtrer()
        ElseIf filtreMoisAnnee Then
            ' periode stays hidden but is still added to the filter bar. The visible month combo
            ' and year spinner call AppliquerFiltresBudget, and a change of periode calls
            ' SynchroniserFiltresBudget before Actualiser.
            periode.Visible = False
            filtres.Controls.Add(periode)
            Dim libelleMois As New Label() With {.Text = L("Mois :", "Month:"), .AutoSize = True, .TextAlign = ContentAlignment.MiddleLeft, .Margin = New Padding(8, 10, 5, 0)}
            filtres.Controls.Add(libelleMois)
            selectionMoisBudget.DropDownStyle = ComboBoxStyle.DropDownList
            selectionMoisBudget.Width = 180
            selectionMoisBudget.Font = New Font("Segoe UI", 10, FontStyle.Bold)
            selectionMoisBudget.Margin = New Padding(0, 5, 12, 0)
            ' Month names come from en-US or fr-CH whatever the machine culture is. Items are
            ' added for months 1 to 12, so the combo index is month - 1; for example, March is
            ' index 2.
            Dim culture As CultureInfo = If(anglais, Globalization.CultureInfo.GetCultureInfo("en-US"), Globalization.CultureInfo.GetCultureInfo("fr-CH"))
            For mois = 1 To 12
                selectionMoisBudget.Items.Add(culture.DateTimeFormat.GetMonthName(mois))
            Next
            selectionMoisBudget.SelectedIndex = periode.Value.Month - 1
            filtres.Controls.Add(selectionMoisBudget)
            Dim libelleAnnee As New Label() With {.Text = L("Année :", "Year:"), .AutoSize = True, .TextAlign = ContentAlignment.MiddleLeft, .Margin = New Padding(2, 10, 5, 0)}
            filtres.Controls.Add(libelleAnnee)
            ' The year range 1900–2100 matches the MonthCalendar bounds set in the calendar
            ' section. Assigning a Value outside the range throws, so today's year must lie inside
            ' it.
            selectionAnneeBudget.Minimum = 1900
            selectionAnneeBudget.Maximum = 2100
            selectionAnneeBudget.DecimalPlaces = 0
            selectionAnneeBudget.ThousandsSeparator = False
            selectionAnneeBudget.Width = 125
            selectionAnneeBudget.Font = New Font("Segoe UI", 11, FontStyle.Bold)
            selectionAnneeBudget.Margin = New Padding(0, 5, 12, 0)
            selectionAnneeBudget.Value = periode.Value.Year
            filtres.Controls.Add(selectionAnneeBudget)
            ' Handlers are attached after the initial month and year are set, so construction does
            ' not call AppliquerFiltresBudget. A change of periode first resynchronises the
            ' selectors and only then reloads.
            AddHandler selectionMoisBudget.SelectedIndexChanged, Sub() AppliquerFiltresBudget()
            AddHandler selectionAnneeBudget.ValueChanged, Sub() AppliquerFiltresBudget()
            AddHandler periode.ValueChanged, Sub()
                                                 SynchroniserFiltresBudget()
                                                 Actualiser()
                                             End Sub
        ElseIf rubrique.Titre = "Calendrier" Then
            ' Same hidden-periode arrangement as the budget sections, but with separate selectors
            ' that call AppliquerFiltresCalendrier.
            periode.Visible = False
            filtres.Controls.Add(periode)
            filtres.Controls.Add(New Label() With {.Text = L("Mois :", "Month:"), .AutoSize = True, .TextAlign = ContentAlignment.MiddleLeft, .Margin = New Padding(8, 10, 5, 0)})
            selectionMoisCalendrier.DropDownStyle = ComboBoxStyle.DropDownList
            selectionMoisCalendrier.Width = 180
            selectionMoisCalendrier.Font = New Font("Segoe UI", 10, FontStyle.Bold)
            selectionMoisCalendrier.Margin = New Padding(0, 5, 12, 0)
            Dim cultureCalendrier As CultureInfo = If(anglais, Globalization.CultureInfo.GetCultureInfo("en-US"), Globalization.CultureInfo.GetCultureInfo("fr-CH"))
            For mois = 1 To 12
                selectionMoisCalendrier.Items.Add(cultureCalendrier.DateTimeFormat.GetMonthName(mois))
            Next
            selectionMoisCalendrier.SelectedIndex = periode.Value.Month - 1
            filtres.Controls.Add(selectionMoisCalendrier)
            filtres.Controls.Add(New Label() With {.Text = L("Année :", "Year:"), .AutoSize = True, .TextAlign = ContentAlignment.MiddleLeft, .Margin = New Padding(2, 10, 5, 0)})
            selectionAnneeCalendrier.Minimum = 1900
            selectionAnneeCalendrier.Maximum = 2100
            selectionAnneeCalendrier.DecimalPlaces = 0
            selectionAnneeCalendrier.ThousandsSeparator = False
            selectionAnneeCalendrier.Width = 125
            selectionAnneeCalendrier.Font = New Font("Segoe UI", 11, FontStyle.Bold)
            selectionAnneeCalendrier.Margin = New Padding(0, 5, 12, 0)
            selectionAnneeCalendrier.Value = periode.Value.Year
            filtres.Controls.Add(selectionAnneeCalendrier)
            AddHandler selectionMoisCalendrier.SelectedIndexChanged, Sub() AppliquerFiltresCalendrier()
            AddHandler selectionAnneeCalendrier.ValueChanged, Sub() AppliquerFiltresCalendrier()
            AddHandler periode.ValueChanged, Sub()
                                                 ' synchronisationCalendrier is raised while the
                                                 ' selectors and the visual calendar are moved from
                                                 ' code, and Finally lowers it even if one of those
                                                 ' calls throws. The calendar jumps to day 1 of the
                                                 ' chosen month; for example, a periode of 17 August
                                                 ' gives 1 August.
                                                 synchronisationCalendrier = True
                                                 Try
                                                     SynchroniserFiltresCalendrier()
                                                     calendrierVisuel.SetDate(New Date(periode.Value.Year, periode.Value.Month, 1))
                                                 Finally
                                                     synchronisationCalendrier = False
                                                 End Try
                                                 ' A day picked earlier may belong to another month,
                                                 ' so it is cleared before Actualiser reloads.
                                                 jourCalendrierChoisi = Nothing
                                                 Actualiser()
                                             End Sub
        Else
            ' Any other title keeps periode visible as the month-year up-down picker, and each
            ' change reloads.
            AddHandler periode.ValueChanged, Sub() Actualiser()
            filtres.Controls.Add(periode)
        End If
        ' The refresh button is added after every branch, so it always ends the filter bar.
        filtres.Controls.Add(Bouton(L("Actualiser", "Refresh"), Sub() Actualiser(), True))
        disposition.Controls.Add(filtres, 0, 1)
        AddHandler filtres.SizeChanged, Sub() AgencementActions.Ajuster(filtres, disposition, 1, 60)

        ' The grid is display-only: no editing, no adding or deleting rows, and one full row
        ' selected at a time. OuvrirSelection and the scenario handler therefore see at most one
        ' selected row.
        tableau.Dock = DockStyle.Fill
        tableau.ReadOnly = True
        tableau.AllowUserToAddRows = False
        tableau.AllowUserToDeleteRows = False
        tableau.MultiSelect = False
        tableau.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        tableau.RowHeadersVisible = False
        tableau.BackgroundColor = Color.White
        tableau.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        ' The header settings below run after AgencementGrilles.Installer, so they replace any
        ' header height, colour or font values it assigned during this call.
        AgencementGrilles.Installer(tableau, True)
        tableau.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        ' Header height is fixed at 62 px with wrapping on, which leaves room for two lines of
        ' header text. Turning visual styles off lets the blue background and white bold text
        ' show.
        tableau.ColumnHeadersHeight = 62
        tableau.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.True
        tableau.EnableHeadersVisualStyles = False
        tableau.ColumnHeadersDefaultCellStyle.BackColor = bleu
        tableau.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        tableau.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 9.8F, FontStyle.Bold)
        tableau.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(241, 247, 255)
        AddHandler tableau.CellDoubleClick, Sub() OuvrirSelection()
        ' Only the scenario section refreshes its indicators when the selected row changes.
        If rubrique.Titre = "Scénarios de budget" Then AddHandler tableau.SelectionChanged, Sub() AfficherIndicateursScenario()
        If rubrique.Titre = "Calendrier" Then
            ' The left column holds the month calendar, the guide text and the show-month button
            ' at a fixed width; the right column takes the rest for the grid.
            Dim vueCalendrier As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1}
            vueCalendrier.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            Dim blocCalendrier As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False}
            blocCalendrier.AutoScroll = True
            blocCalendrier.Padding = New Padding(4, 0, 4, 6)
            With calendrierVisuel
                .MaxSelectionCount = 1
                .CalendarDimensions = New Size(1, 1)
                .ShowTodayCircle = True
                .ShowWeekNumbers = False
                .MaxDate = New Date(2100, 12, 31)
                .MinDate = New Date(1900, 1, 1)
                .SetDate(Date.Today)
                .Margin = New Padding(0, 0, 0, 10)
                ' Picking a day passes its date, with the time part dropped, to
                ' SelectionnerJourCalendrier. MaxSelectionCount 1 makes Start the only selected
                ' day.
                AddHandler .DateSelected, Sub(sender, args) SelectionnerJourCalendrier(args.Start.Date)
                blocCalendrier.Controls.Add(calendrierVisuel)
            End With
            Dim guide As New Label() With {.AutoSize = False, .Height = 58, .Text = L("Cliquez sur un jour pour voir ses opérations. Les dates en gras contiennent des éléments.", "Click a day to see its entries. Bold dates contain entries."), .Font = New Font("Segoe UI", 9), .ForeColor = Color.FromArgb(65, 80, 105), .Margin = New Padding(0, 0, 0, 10)}
            Dim boutonMois As Button = Bouton(L("Afficher tout le mois", "Show full month"), Sub() AfficherToutMoisCalendrier(), True)
            ' The left column is at least 380 px wide, or wider if the calendar or the button
            ' needs more plus 32 px. Example: a 227 px calendar and a 200 px button give max(227,
            ' 200) + 32 = 259, so 380 is used. The guide and button are then set 30 px narrower
            ' than the column.
            Dim largeurCalendrier As Integer = Math.Max(380, Math.Max(calendrierVisuel.SingleMonthSize.Width, boutonMois.Width) + 32)
            vueCalendrier.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, largeurCalendrier))
            vueCalendrier.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            guide.Width = largeurCalendrier - 30
            boutonMois.Width = largeurCalendrier - 30
            blocCalendrier.Controls.Add(guide)
            blocCalendrier.Controls.Add(boutonMois)
            vueCalendrier.Controls.Add(blocCalendrier, 0, 0)
            vueCalendrier.Controls.Add(tableau, 1, 0)
            ' Row 1 of the panel returned by CreerCorpsAvecIndicateurs receives the content. The
            ' monthly and annual sections below use the same helper with the grid alone.
            Dim corpsCalendrier As TableLayoutPanel = CreerCorpsAvecIndicateurs()
            corpsCalendrier.Controls.Add(vueCalendrier, 0, 1)
            disposition.Controls.Add(corpsCalendrier, 0, 2)
        ElseIf rubrique.Titre = "Prévisions de trésorerie" Then
            ' Each indicator section passes four titles and four labels paired by position; for
            ' example, the first title goes with lblSoldeDepartPrevision.
            Dim titresIndicateurs = {L("SOLDE AU DÉPART", "OPENING BALANCE"), L("REVENUS ATTENDUS", "EXPECTED INCOME"), L("FACTURES À PAYER", "OUTSTANDING BILLS"), L("SOLDE FINAL PRÉVU", "FORECAST CLOSING BALANCE")}
            disposition.Controls.Add(CreerCorpsIndicateursBudgetMenage(indicateursPrevision, titresIndicateurs, {lblSoldeDepartPrevision, lblRevenusPrevision, lblFacturesPrevision, lblSoldeFinalPrevision}), 0, 2)
        ElseIf rubrique.Titre = "Dépenses annuelles à prévoir" Then
            Dim titresIndicateurs = {L("TOTAL ANNUEL PRÉVU", "TOTAL ANNUAL COST"), L("PROVISION / MOIS", "MONTHLY RESERVE"), L("À PAYER DANS 90 JOURS", "DUE WITHIN 90 DAYS"), L("ÉCHÉANCES DÉPASSÉES", "OVERDUE AMOUNT")}
            disposition.Controls.Add(CreerCorpsIndicateursBudgetMenage(indicateursDepensesAnnuelles, titresIndicateurs, {lblCoutAnnuel, lblProvisionAnnuelle, lblMontantProche, lblMontantDepasse}), 0, 2)
        ElseIf rubrique.Titre = "Objectifs d’épargne" Then
            Dim titresIndicateurs = {L("TOTAL DES OBJECTIFS", "TOTAL GOAL TARGETS"), L("DÉJÀ ÉPARGNÉ", "ALREADY SAVED"), L("ENCORE À ÉPARGNER", "STILL TO SAVE"), L("VERSEMENTS / MOIS", "MONTHLY CONTRIBUTIONS")}
            disposition.Controls.Add(CreerCorpsIndicateursBudgetMenage(indicateursObjectifsEpargne, titresIndicateurs, {lblCiblesEpargne, lblDejaEpargne, lblResteEpargne, lblVersementsEpargne}), 0, 2)
        ElseIf rubrique.Titre = "Dépenses partagées" Then
            Dim titresIndicateurs = {L("TOTAL DES DÉPENSES", "TOTAL SHARED EXPENSES"), L("PAYÉ AU BÉNÉFICIAIRE", "PAID TO THE VENDOR"), L("ENCORE À PAYER", "STILL TO PAY VENDOR"), L("REMBOURSEMENTS ATTENDUS", "REPAYMENTS OUTSTANDING")}
            disposition.Controls.Add(CreerCorpsIndicateursBudgetMenage(indicateursDepensesPartagees, titresIndicateurs, {lblPartageTotal, lblPartagePaye, lblPartageNonPaye, lblPartageRemboursement}), 0, 2)
        ElseIf rubrique.Titre = "Scénarios de budget" Then
            Dim titresIndicateurs = {L("REVENUS MENSUELS", "MONTHLY INCOME"), L("CHARGES MENSUELLES", "MONTHLY EXPENSES"), L("ÉPARGNE SOUHAITÉE", "DESIRED SAVINGS"), L("DISPONIBLE APRÈS ÉPARGNE", "AVAILABLE AFTER SAVINGS")}
            disposition.Controls.Add(CreerCorpsIndicateursBudgetMenage(indicateursScenarios, titresIndicateurs, {lblRevenusScenario, lblChargesScenario, lblEpargneScenario, lblDisponibleScenario}), 0, 2)
        ElseIf rubrique.Titre = "Mon budget mensuel" OrElse rubrique.Titre = "Budget annuel" Then
            Dim corps As TableLayoutPanel = CreerCorpsAvecIndicateurs()
            corps.Controls.Add(tableau, 0, 1)
            disposition.Controls.Add(corps, 0, 2)
        Else
            ' Titles not handled above get the grid alone in the body row.
            disposition.Controls.Add(tableau, 0, 2)
        End If

        ' Status line in the fixed 45 px bottom row.
        information.Dock = DockStyle.Fill
        information.TextAlign = ContentAlignment.MiddleLeft
        information.ForeColor = Color.FromArgb(65, 80, 105)
        disposition.Controls.Add(information, 0, 3)

        ' AjouterActions fills the toolbar, and Actualiser does the first load only after every
        ' control exists and all defaults are set, so that load reads the final filter values.
        AjouterActions()
        Actualiser()
    End Sub

End Class
