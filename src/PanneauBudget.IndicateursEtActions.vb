' Builds the indicator cards, the action bar and the month navigation of a budget panel, choosing
' what to show from the current section title in rubrique.Titre. Two builders set aside a
' fixed-height top row for four indicator cards. ActualiserIndicateursResume later refills those
' cards from the filtered DataView, counting calendar rows or summing budget columns through
' ValeurVueResume, Nombre and Geld. AjouterActions fills the action bar with localized buttons,
' each bound to a panel operation or a navigation call. The month selectors, the visual calendar
' and periode are kept in step through ChangerMois, and two flags block feedback while one control
' is updated from another.
Partial Public NotInheritable Class PanneauBudget
    Inherits UserControl

    ''' <summary>
    ''' Lays out a two-row body: a 125-pixel strip of four equal cards above the shared grid,
    ''' tableau, which fills the rest. The caller owns the indicateurs panel and the four value
    ''' labels, and keeps references to them so it can update the labels later. This method only
    ''' restyles them and places them in cards.
    ''' </summary>
    Private Function CreerCorpsIndicateursBudgetMenage(indicateurs As TableLayoutPanel, titresCartes() As String, valeursCartes() As Label) As TableLayoutPanel
        ' Exactly four titles and four labels are required, because the loop below fills indexes 0
        ' to 3 of both arrays. A null array fails here instead of inside the loop.
        If titresCartes Is Nothing OrElse valeursCartes Is Nothing OrElse
           titresCartes.Length <> 4 OrElse valeursCartes.Length <> 4 Then
            Throw New ArgumentException("Quatre indicateurs de budget sont requis.")
        End If

        Dim corps As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2
        }
        corps.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        corps.RowStyles.Add(New RowStyle(SizeType.Absolute, 125F))
        corps.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))

        indicateurs.Dock = DockStyle.Fill
        indicateurs.ColumnCount = 4
        indicateurs.RowCount = 1
        indicateurs.AutoScroll = False
        indicateurs.Padding = New Padding(0, 0, 0, 8)
        ' FixedSize keeps the panel at 4 columns by 1 row, so adding a fifth card throws instead
        ' of silently adding a row.
        indicateurs.GrowStyle = TableLayoutPanelGrowStyle.FixedSize
        indicateurs.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))

        ' Each pass adds one 25% column style, so the four passes give four equal columns that
        ' span the full width.
        For indexCarte As Integer = 0 To 3
            indicateurs.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25F))

            Dim carte As New TableLayoutPanel With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 1,
                .RowCount = 2,
                .BackColor = Color.FromArgb(239, 246, 254),
                .Padding = New Padding(12, 6, 9, 6),
                .Margin = New Padding(3, 2, 8, 3)
            }
            carte.RowStyles.Add(New RowStyle(SizeType.Percent, 48F))
            carte.RowStyles.Add(New RowStyle(SizeType.Percent, 52F))

            Dim titreCarte As New Label With {
                .Text = titresCartes(indexCarte),
                .AccessibleDescription = titresCartes(indexCarte),
                .Dock = DockStyle.Fill,
                .AutoEllipsis = False,
                .Font = New Font("Segoe UI", 9, FontStyle.Bold),
                .ForeColor = Color.FromArgb(22, 72, 128),
                .TextAlign = ContentAlignment.MiddleLeft
            }

            ' The caller's label is reused, not replaced. Any reference the caller keeps to it
            ' still points at the label that is displayed.
            Dim valeurCarte = valeursCartes(indexCarte)
            valeurCarte.AutoSize = False
            valeurCarte.Dock = DockStyle.Fill
            valeurCarte.AutoEllipsis = False
            valeurCarte.Font = New Font("Segoe UI", 16, FontStyle.Bold)
            valeurCarte.ForeColor = Color.FromArgb(7, 7, 182)
            valeurCarte.TextAlign = ContentAlignment.MiddleLeft
            valeurCarte.Padding = New Padding(0)
            ' Scenario budgets start with a zero amount shown in CHF; every other section shows a
            ' dash until values are computed.
            valeurCarte.Text = If(rubrique.Titre = "Scénarios de budget", "0,00 CHF", "—")

            carte.Controls.Add(titreCarte, 0, 0)
            carte.Controls.Add(valeurCarte, 0, 1)
            indicateurs.Controls.Add(carte, indexCarte, 0)
        Next

        corps.Controls.Add(indicateurs, 0, 0)
        corps.Controls.Add(tableau, 0, 1)
        Return corps
    End Function

    ''' <summary>
    ''' Builds the summary body for the three sections that have indicators; any other title throws.
    ''' In each title set, the first card is a row count and the other three match the three values
    ''' that ActualiserIndicateursResume passes to MettreAJour, in the same order.
    ''' </summary>
    Private Function CreerCorpsAvecIndicateurs() As TableLayoutPanel
        Dim titres() As String
        Select Case rubrique.Titre
            Case "Mon budget mensuel"
                titres = {
                    L("CATÉGORIES AFFICHÉES", "VISIBLE CATEGORIES"),
                    L("BUDGET PRÉVU", "PLANNED BUDGET"),
                    L("DÉPENSES RÉELLES", "ACTUAL EXPENSES"),
                    L("ENCORE DISPONIBLE", "STILL AVAILABLE")
                }
            Case "Budget annuel"
                titres = {
                    L("CATÉGORIES AFFICHÉES", "VISIBLE CATEGORIES"),
                    L("PRÉVU SUR L'ANNÉE", "ANNUAL PLAN"),
                    L("RÉEL SUR L'ANNÉE", "ANNUAL ACTUAL"),
                    L("ÉCART DU BUDGET", "BUDGET DIFFERENCE")
                }
            Case "Calendrier"
                titres = {
                    L("ÉLÉMENTS AFFICHÉS", "VISIBLE ITEMS"),
                    L("FACTURES", "BILLS"),
                    L("REVENUS", "INCOME"),
                    L("TÂCHES", "TASKS")
                }
            Case Else
                Throw New InvalidOperationException("Aucun indicateur à ajouter pour cette rubrique.")
        End Select

        Dim corps As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2
        }
        corps.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        ' The top row is 116 pixels, a little shorter than the 125 used by the household budget
        ' layout. The percent row below is left for content added by other code.
        corps.RowStyles.Add(New RowStyle(SizeType.Absolute, 116F))
        corps.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))

        ' Stores the cards in indicateursResume. ActualiserIndicateursResume returns early until
        ' this has run.
        indicateursResume = New IndicateursProfessionnels(titres)
        indicateursResume.Installer(corps, 0)
        Return corps
    End Function

    ''' <summary>
    ''' Reads one cell of a view row as text in the current culture, so Nombre's current-culture
    ''' attempt matches the format. In fr-CH, for example, a decimal 1234.5 becomes "1234,5".
    ''' </summary>
    Private Shared Function ValeurVueResume(
        ligne As DataRowView,
        nom As String) As String

        ' A missing column gives an empty string. That string matches no calendar type, and Nombre
        ' turns it into 0, so an absent column adds nothing to a sum.
        If Not ligne.Row.Table.Columns.Contains(nom) Then Return ""

        Return Convert.ToString(
            ligne(nom),
            Globalization.CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' Refreshes the four cards from the rows visible in the view. The calendar counts rows by
    ''' type; the two budget sections sum three money columns. Any other section reaches the summing
    ''' loop, matches neither branch and shows zero sums.
    ''' </summary>
    Private Sub ActualiserIndicateursResume(vue As DataView)
        If indicateursResume Is Nothing OrElse vue Is Nothing Then Return

        Dim lignes = vue.Cast(Of DataRowView) _
            .ToList()

        ' Types are compared with the text for the current language. A Type cell written in the
        ' other language is counted only in the first card's total.
        If rubrique.Titre = "Calendrier" Then
            Dim factures = Enumerable.Count(lignes, Function(r) _
                ValeurVueResume(r, "Type") = L("Facture", "Bill"))
            Dim revenus = Enumerable.Count(lignes, Function(r) _
                ValeurVueResume(r, "Type") = L("Revenu", "Income"))
            Dim taches = Enumerable.Count(lignes, Function(r) _
                ValeurVueResume(r, "Type") = L("Tâche", "Task"))

            indicateursResume.MettreAJour(
                lignes.Count.ToString("N0"),
                factures.ToString("N0"),
                revenus.ToString("N0"),
                taches.ToString("N0"))
            Return
        End If

        ' Example for the monthly budget: two rows with Prévu 500 and 300, Dépensé 200 and 350,
        ' and Disponible 300 and -50 give 800, 550 and 250.
        Dim premier As Decimal = 0
        Dim seconde As Decimal = 0
        Dim troisieme As Decimal = 0
        For Each r In lignes
            If rubrique.Titre = "Mon budget mensuel" Then
                premier += Nombre(ValeurVueResume(r, "Prévu"))
                seconde += Nombre(ValeurVueResume(r, "Dépensé"))
                troisieme += Nombre(ValeurVueResume(r, "Disponible"))
            ElseIf rubrique.Titre = "Budget annuel" Then
                premier += Nombre(ValeurVueResume(r, "Annuel prévu"))
                seconde += Nombre(ValeurVueResume(r, "Annuel réel"))
                troisieme += Nombre(ValeurVueResume(r, "Écart"))
            End If
        Next

        ' Each sum is formatted by Geld, and the currency code is appended. With an en-US culture,
        ' 800 becomes "800.00 CHF".
        indicateursResume.MettreAJour(
            lignes.Count.ToString("N0"),
            Geld(premier) & " CHF",
            Geld(seconde) & " CHF",
            Geld(troisieme) & " CHF")
        ' The attention flag goes on index 3, the position of the third sum in the call above. It
        ' is raised only when the remaining amount or difference is negative: 250 leaves it off,
        ' -20 sets it.
        indicateursResume.SignalerAttention(
            3,
            troisieme < 0)
    End Sub

    ''' <summary>
    ''' Picks the English or French text according to the anglais field.
    ''' </summary>
    Private Function L(fr As String, en As String) As String
        Return If(anglais, en, fr)
    End Function

    ''' <summary>
    ''' Returns the first key whose value is not blank, trimmed. For keys "Nom" and "Titre", with
    ''' Nom = "  " and Titre = " Loyer ", the result is "Loyer". A null dictionary or no usable key
    ''' gives "".
    ''' </summary>
    Private Shared Function Texte(valeurs As Dictionary(Of String, String), ParamArray cles() As String) As String
        If valeurs Is Nothing Then Return ""
        For Each cle In cles
            Dim trouve As String = Nothing
            If valeurs.TryGetValue(cle, trouve) AndAlso
               Not String.IsNullOrWhiteSpace(trouve) Then
                Return trouve.Trim()
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Parses an amount leniently and returns 0 when nothing parses, including for Nothing or "".
    ''' </summary>
    Private Shared Function Nombre(valeur As String) As Decimal
        Dim montant As Decimal
        ' A value with a dot and no comma is read with the invariant culture first. "1.5" then
        ' gives 1.5, even where the current culture uses the dot as a group separator.
        If valeur IsNot Nothing AndAlso valeur.Contains(".") AndAlso
           Not valeur.Contains(",") AndAlso
           Decimal.TryParse(valeur, Globalization.NumberStyles.Number,
                            Globalization.CultureInfo.InvariantCulture, montant) Then
            Return montant
        End If

        ' Otherwise the cultures are tried in order: current, fr-CH, then invariant. The first
        ' successful parse wins, so the current culture decides ambiguous input.
        Dim cultures() As Globalization.CultureInfo = {
            Globalization.CultureInfo.CurrentCulture,
            Globalization.CultureInfo.GetCultureInfo("fr-CH"),
            Globalization.CultureInfo.InvariantCulture
        }
        For Each culture In cultures
            If Decimal.TryParse(valeur, Globalization.NumberStyles.Number, culture, montant) Then Return montant
        Next
        Return 0D
    End Function

    ''' <summary>
    ''' Reads a date and returns Nothing when every attempt fails. For a Date that is the default
    ''' value, so callers must treat it as "no date".
    ''' </summary>
    Private Shared Function Jour(valeur As String) As Date
        Dim dateLue As Date
        ' The dd.MM.yyyy that the bill form saves is read first, whatever the culture's date order.
        If Date.TryParseExact(valeur, "dd.MM.yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dateLue) Then Return dateLue
        ' The culture-based attempts keep only the date part, so a value with a time of day
        ' compares as that whole day.
        If Date.TryParse(valeur, Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, dateLue) Then Return dateLue.Date
        If Date.TryParse(valeur, Globalization.CultureInfo.GetCultureInfo("fr-CH"), Globalization.DateTimeStyles.None, dateLue) Then Return dateLue.Date
        If Date.TryParse(valeur, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dateLue) Then Return dateLue.Date
        Return Nothing
    End Function

    ''' <summary>
    ''' Two decimals with the current culture's separators; the currency code is added by callers.
    ''' </summary>
    Private Shared Function Geld(valeur As Decimal) As String
        Return valeur.ToString("N2", Globalization.CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' Builds a flat action button. A secondary button is white with blue text; a primary one is
    ''' blue with white text.
    ''' </summary>
    Private Function Bouton(titre As String, operation As Action, Optional secondaire As Boolean = False) As Button
        Dim resultat As New Button With {
            .Text = titre,
            .Height = 48,
            .AutoSize = False,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = If(secondaire, Color.White, bleu),
            .ForeColor = If(secondaire, bleu, Color.White),
            .Font = New Font("Segoe UI", 10, FontStyle.Bold),
            .Margin = New Padding(0, 2, 9, 5),
            .TextAlign = ContentAlignment.MiddleCenter,
            .Cursor = Cursors.Hand
        }
        ' The width is the text width plus 58 pixels of padding, but never under 152. A text 80
        ' pixels wide gives 152; one 120 pixels wide gives 178.
        resultat.Width = Math.Max(152, TextRenderer.MeasureText(titre, resultat.Font).Width + 58)
        resultat.FlatAppearance.BorderColor = bleu
        resultat.FlatAppearance.BorderSize = 1
        ' The handler wraps the delegate, so the button's sender and event arguments are not
        ' passed to the operation.
        AddHandler resultat.Click, Sub() operation()
        Return resultat
    End Function

    Private Sub ActionBouton(fr As String, en As String, operation As Action, Optional secondaire As Boolean = False)
        actions.Controls.Add(Bouton(L(fr, en), operation, secondaire))
    End Sub

    ''' <summary>
    ''' Fills the action bar for the current section. Buttons appear in the order they are added,
    ''' and that order is what the layout call at the end arranges.
    ''' </summary>
    Private Sub AjouterActions()
        Select Case rubrique.Titre
            Case "Mon budget mensuel"
                ActionBouton("Nouveau budget", "New budget", Sub() Editer(Nothing, Nothing))
                ActionBouton("Modifier", "Edit", AddressOf Modifier, True)
                ActionBouton("Dupliquer le mois", "Copy to next month", AddressOf DupliquerBudget)
                ActionBouton("Supprimer", "Delete", AddressOf Supprimer, True)
                ActionBouton("Budget annuel", "Annual budget", Sub() naviguer("Budget annuel"), True)
                ActionBouton("Aide du budget mensuel", "Monthly budget help",
                             AddressOf OuvrirAideBudgetMensuel, True)
            Case "Budget annuel"
                ActionBouton("Nouveau budget", "New budget", Sub() Editer(Nothing, Nothing))
                ActionBouton("Modifier", "Edit", AddressOf Modifier, True)
                ActionBouton("Répartir sur 12 mois", "Spread over 12 months", AddressOf RepartirBudget)
                ActionBouton("Supprimer", "Delete", AddressOf Supprimer, True)
                ActionBouton("Budget mensuel", "Monthly budget", Sub() naviguer("Mon budget mensuel"), True)
            Case "Calendrier"
                ActionBouton("Aujourd’hui", "Today", AddressOf AllerAujourdhuiCalendrier)
                ActionBouton("Mois précédent", "Previous month", Sub() ChangerMois(periode.Value.AddMonths(-1)), True)
                ActionBouton("Mois suivant", "Next month", Sub() ChangerMois(periode.Value.AddMonths(1)), True)
                ActionBouton("Nouvel événement", "New event", Sub() EditerEvenement(Nothing))
                ActionBouton("Modifier la sélection", "Edit selected item", AddressOf ModifierSelectionCalendrier, True)
                ActionBouton("Supprimer l’événement", "Delete event", AddressOf SupprimerEvenement, True)
                ActionBouton("Ouvrir l’élément", "Open selected item", AddressOf OuvrirSelection)
                ActionBouton("À payer bientôt", "Due soon", Sub() naviguer("À payer bientôt"), True)
                ActionBouton("Aide du calendrier", "Calendar help",
                             AddressOf OuvrirAideCalendrier, True)
            Case "Prévisions de trésorerie"
                ActionBouton("Recalculer", "Recalculate", AddressOf Actualiser)
                ActionBouton("Aujourd’hui", "Today", AddressOf RevenirAujourdhuiPrevisions, True)
                ActionBouton("Calendrier", "Calendar", Sub() naviguer("Calendrier"), True)
                ActionBouton("Comparer les scénarios", "Compare scenarios", Sub() naviguer("Scénarios de budget"), True)
                ActionBouton("Mes comptes", "My accounts", Sub() naviguer("Mes comptes"), True)
                ActionBouton("Aide des prévisions", "Forecast help",
                             AddressOf OuvrirAidePrevisions, True)
            Case "Dépenses annuelles à prévoir"
                ActionBouton("Nouvelle dépense", "New planned expense", Sub() Editer(Nothing, Nothing))
                ActionBouton("Modifier", "Edit", AddressOf Modifier, True)
                ActionBouton("Dupliquer", "Duplicate", AddressOf Dupliquer)
                ActionBouton("Supprimer", "Delete", AddressOf Supprimer, True)
                ActionBouton("Calendrier", "Calendar", Sub() naviguer("Calendrier"), True)
                ActionBouton("Aide des dépenses annuelles", "Annual expense help",
                             AddressOf OuvrirAideDepensesAnnuelles, True)
            Case "Objectifs d’épargne"
                ActionBouton("Nouvel objectif", "New goal", Sub() Editer(Nothing, Nothing))
                ActionBouton("Modifier", "Edit", AddressOf Modifier, True)
                ActionBouton("Enregistrer un apport", "Record a contribution", AddressOf ApportEpargne)
                ActionBouton("Dupliquer", "Duplicate", AddressOf DupliquerObjectif, True)
                ActionBouton("Supprimer", "Delete", AddressOf Supprimer, True)
                ActionBouton("Mes comptes", "My accounts", Sub() naviguer("Mes comptes"), True)
                ActionBouton("Aide des objectifs", "Savings goals help",
                             AddressOf OuvrirAideEpargne, True)
            Case "Dépenses partagées"
                ActionBouton("Nouvelle dépense", "New shared expense", Sub() Editer(Nothing, Nothing))
                ActionBouton("Modifier", "Edit", AddressOf Modifier, True)
                ActionBouton("Répartition 50/50", "Split 50/50", AddressOf PartagerMoities)
                ActionBouton("Noter un remboursement", "Record a repayment", AddressOf NoterRemboursement)
                ActionBouton("Détails du partage", "Split details", AddressOf VoirDetailsPartage, True)
                ActionBouton("Aide des dépenses partagées", "Shared expense help",
                             AddressOf OuvrirAidePartage, True)
                ActionBouton("Dupliquer", "Duplicate", AddressOf Dupliquer)
                ActionBouton("Supprimer", "Delete", AddressOf Supprimer, True)
                ActionBouton("Mouvements de comptes", "Account transactions",
                             Sub() naviguer("Mouvements de comptes"), True)
            Case "Scénarios de budget"
                ActionBouton("Nouveau scénario", "New scenario", Sub() Editer(Nothing, Nothing))
                ActionBouton("Modifier", "Edit", AddressOf Modifier, True)
                ActionBouton("Comparer les scénarios", "Compare scenarios", AddressOf ComparerScenarios)
                ActionBouton("Dupliquer", "Duplicate", AddressOf Dupliquer)
                ActionBouton("Supprimer", "Delete", AddressOf Supprimer, True)
                ActionBouton("Prévisions", "Forecasts", Sub() naviguer("Prévisions de trésorerie"), True)
                ActionBouton("Aide des scénarios", "Scenario help",
                             AddressOf OuvrirAideScenarios, True)
        End Select
        ' The PDF and Excel export buttons are added for every section, including a title not
        ' listed above.
        ActionBouton("PDF", "PDF", Sub() Exporter(False), True)
        ActionBouton("Excel", "Excel", Sub() Exporter(True), True)
        AgencementActions.Ajuster(actions, disposition, 0, 90)
    End Sub

    ''' <summary>
    ''' Each help method returns without action unless the panel is on its own section. This keeps a
    ''' stale handler from opening the wrong page.
    ''' </summary>
    Private Sub OuvrirAideBudgetMensuel()
        If rubrique.Titre <> "Mon budget mensuel" Then Return

        ' The dialog is modal and owned by the containing form. Using disposes it once it closes.
        Using aide As New CentreAide(If(anglais, "en", "fr"), "Mon budget mensuel", False)
            aide.ShowDialog(FindForm())
        End Using
    End Sub

    Private Sub OuvrirAideCalendrier()
        If rubrique.Titre <> "Calendrier" Then Return

        Using aide As New CentreAide(If(anglais, "en", "fr"), "Calendrier", False)
            aide.ShowDialog(FindForm())
        End Using
    End Sub

    Private Sub OuvrirAidePrevisions()
        If rubrique.Titre <> "Prévisions de trésorerie" Then Return

        Using aide As New CentreAide(If(anglais, "en", "fr"), "Prévisions de trésorerie", False)
            aide.ShowDialog(FindForm())
        End Using
    End Sub

    Private Sub OuvrirAideDepensesAnnuelles()
        If rubrique.Titre <> "Dépenses annuelles à prévoir" Then Return

        Using aide As New CentreAide(If(anglais, "en", "fr"), "Dépenses annuelles à prévoir", False)
            aide.ShowDialog(FindForm())
        End Using
    End Sub

    Private Sub OuvrirAideEpargne()
        If rubrique.Titre <> "Objectifs d’épargne" Then Return

        Using aide As New CentreAide(If(anglais, "en", "fr"), "Objectifs d’épargne", False)
            aide.ShowDialog(FindForm())
        End Using
    End Sub

    ''' <summary>
    ''' When periode already holds today, it recalculates directly instead of assigning an unchanged
    ''' date; otherwise it moves periode to today.
    ''' </summary>
    Private Sub RevenirAujourdhuiPrevisions()
        If rubrique.Titre <> "Prévisions de trésorerie" Then Return
        If periode.Value.Date = Date.Today Then Actualiser() Else periode.Value = Date.Today
    End Sub

    ''' <summary>
    ''' Applies the month and year chosen in the calendar selectors. It does nothing during
    ''' synchronisation or when no month is selected, and it changes periode only when the month
    ''' really differs.
    ''' </summary>
    Private Sub AppliquerFiltresCalendrier()
        If synchronisationCalendrier OrElse selectionMoisCalendrier.SelectedIndex < 0 Then Return

        ' The month index is zero-based, so index 0 with year 2024 gives 1 January 2024.
        Dim choix As New Date(CInt(selectionAnneeCalendrier.Value),
                              selectionMoisCalendrier.SelectedIndex + 1, 1)
        If periode.Value.Year <> choix.Year OrElse periode.Value.Month <> choix.Month Then
            ChangerMois(choix)
        End If
    End Sub

    ''' <summary>
    ''' Copies periode into the calendar selectors. While the flag is set,
    ''' AppliquerFiltresCalendrier and SelectionnerJourCalendrier return early, so these assignments
    ''' are not fed back as a new choice.
    ''' </summary>
    Private Sub SynchroniserFiltresCalendrier()
        If rubrique.Titre <> "Calendrier" Then Return

        ' Try/Finally clears the flag even if an assignment throws; otherwise later choices would
        ' be ignored.
        synchronisationCalendrier = True
        Try
            If selectionMoisCalendrier.SelectedIndex <> periode.Value.Month - 1 Then
                selectionMoisCalendrier.SelectedIndex = periode.Value.Month - 1
            End If
            If selectionAnneeCalendrier.Value <> periode.Value.Year Then
                selectionAnneeCalendrier.Value = periode.Value.Year
            End If
        Finally
            synchronisationCalendrier = False
        End Try
    End Sub

    ''' <summary>
    ''' Selects one day, first moving to its month if needed, then filters to that day. It is
    ''' ignored outside the calendar section and while synchronising.
    ''' </summary>
    Private Sub SelectionnerJourCalendrier(jour As Date)
        If synchronisationCalendrier OrElse
           rubrique.Titre <> "Calendrier" Then Return

        If jour.Year <> periode.Value.Year OrElse
           jour.Month <> periode.Value.Month Then
            ChangerMois(jour)
        End If

        jourCalendrierChoisi = jour.Date
        Filtrer()
    End Sub

    ''' <summary>
    ''' Clearing the chosen day makes Filtrer show the whole month again.
    ''' </summary>
    Private Sub AfficherToutMoisCalendrier()
        jourCalendrierChoisi = Nothing
        Filtrer()
    End Sub

    ''' <summary>
    ''' Jumps to today: it clears the day filter, moves periode to the current month, then sets the
    ''' visual calendar.
    ''' </summary>
    Private Sub AllerAujourdhuiCalendrier()
        jourCalendrierChoisi = Nothing
        ChangerMois(Date.Today)
        ' The flag makes SelectionnerJourCalendrier ignore this programmatic date change, so no
        ' single day is chosen.
        synchronisationCalendrier = True
        Try
            calendrierVisuel.SetDate(Date.Today)
        Finally
            synchronisationCalendrier = False
        End Try
        Filtrer()
    End Sub

    ''' <summary>
    ''' Applies the budget month and year selectors. Unlike the calendar version, it calls
    ''' ChangerMois even when the month has not changed.
    ''' </summary>
    Private Sub AppliquerFiltresBudget()
        If synchronisationFiltresBudget OrElse selectionMoisBudget.SelectedIndex < 0 Then Return

        Dim choix As New Date(CInt(selectionAnneeBudget.Value),
                              selectionMoisBudget.SelectedIndex + 1, 1)
        ChangerMois(choix)
    End Sub

    ''' <summary>
    ''' Copies periode into the budget selectors, only for the monthly and annual budget sections.
    ''' The flag keeps AppliquerFiltresBudget from acting on these assignments.
    ''' </summary>
    Private Sub SynchroniserFiltresBudget()
        If rubrique.Titre <> "Mon budget mensuel" AndAlso
           rubrique.Titre <> "Budget annuel" Then Return

        synchronisationFiltresBudget = True
        Try
            If selectionMoisBudget.SelectedIndex <> periode.Value.Month - 1 Then
                selectionMoisBudget.SelectedIndex = periode.Value.Month - 1
            End If
            If selectionAnneeBudget.Value <> periode.Value.Year Then
                selectionAnneeBudget.Value = periode.Value.Year
            End If
        Finally
            synchronisationFiltresBudget = False
        End Try
    End Sub

    ''' <summary>
    ''' Moves periode to the first day of the given month, with the year held between 1900 and 2100.
    ''' For example, 15 March 2150 becomes 1 March 2100, and stepping back from January 1900 gives
    ''' December 1899, held to 1 December 1900.
    ''' </summary>
    Private Sub ChangerMois(dateChoisie As Date)
        periode.Value = New Date(
            Math.Max(1900, Math.Min(2100, dateChoisie.Year)),
            dateChoisie.Month,
            1)
    End Sub

End Class
