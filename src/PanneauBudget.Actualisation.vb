' Rebuilds the budget grid for the current section (`rubrique`) from `ConstruireTable`, then
' dresses it for that section. The steps are: hide the helper columns, bold the calendar dates,
' set headers through `AnglaisColonne`, apply minimum widths, and colour rows from values in the
' hidden columns. The `enChargement` flag blocks nested refreshes and is cleared in `Finally`.
' `budgetsReconcilies` makes the budget reconciliation run once per instance. `Filtrer` is called
' last, so the filter acts on the freshly bound view.
Imports System.Globalization

Partial Public NotInheritable Class PanneauBudget
    Inherits UserControl

    Private Sub Actualiser()
        ' A call made while a refresh is already running returns here at once, so the grid is
        ' never rebuilt from inside its own rebuild.
        If enChargement Then Exit Sub
        enChargement = True
        Try
            ' Reconciliation runs only for the monthly and annual budget sections, and only until
            ' it first succeeds. If `ReconcilierBudgetsExistants` throws, `budgetsReconcilies`
            ' stays False and the next refresh tries again.
            If Not budgetsReconcilies AndAlso (rubrique.Titre = "Mon budget mensuel" OrElse rubrique.Titre = "Budget annuel") Then
                ReconcilierBudgetsExistants()
                budgetsReconcilies = True
            End If
            ' Binding the table's `DefaultView` makes each grid row's `DataBoundItem` a
            ' `DataRowView`, which the colouring loops below cast to and read hidden values from.
            tableau.DataSource = ConstruireTable().DefaultView
            ' The ID, Source and double-underscore columns stay in the data but are hidden; they
            ' hold ISO dates and raw numbers that the later checks compare. `Contains` is needed
            ' because each section's table has only some of them.
            If tableau.Columns.Contains("ID") Then tableau.Columns("ID").Visible = False
            If tableau.Columns.Contains("Source") Then tableau.Columns("Source").Visible = False
            If tableau.Columns.Contains("__DateISO") Then tableau.Columns("__DateISO").Visible = False
            If tableau.Columns.Contains("__SoldeNombre") Then tableau.Columns("__SoldeNombre").Visible = False
            If tableau.Columns.Contains("__EcheanceISO") Then tableau.Columns("__EcheanceISO").Visible = False
            If tableau.Columns.Contains("__MontantNombre") Then tableau.Columns("__MontantNombre").Visible = False
            If rubrique.Titre = "Objectifs d’épargne" Then
                ' These helper columns exist only in the savings-goal table, so they are hidden
                ' only for that section.
                For Each nomColonneTechnique In {"__EpargneNombre", "__RestantNombre", "__VersementNombre"}
                    If tableau.Columns.Contains(nomColonneTechnique) Then tableau.Columns(nomColonneTechnique).Visible = False
                Next
            End If
            If rubrique.Titre = "Scénarios de budget" Then
                For Each nomColonneTechnique In {"__ScenarioRevenus", "__ScenarioCharges", "__ScenarioEpargne", "__ScenarioDisponible"}
                    If tableau.Columns.Contains(nomColonneTechnique) Then tableau.Columns(nomColonneTechnique).Visible = False
                Next
            End If
            If rubrique.Titre = "Dépenses partagées" Then
                For Each nomColonneTechnique In {"__PartageMontant", "__PartagePaye", "__PartageNonPaye", "__PartageRemboursement"}
                    If tableau.Columns.Contains(nomColonneTechnique) Then tableau.Columns(nomColonneTechnique).Visible = False
                Next
            End If
            If rubrique.Titre = "Calendrier" Then
                ' The dates come from every row of the underlying table (`vue.Table.Rows`), not
                ' from the filtered view. Values that do not parse exactly as yyyy-MM-dd are
                ' skipped.
                Dim dates As New List(Of Date)
                Dim vue = TryCast(tableau.DataSource, DataView)
                If vue IsNot Nothing Then
                    For Each ligne As DataRow In vue.Table.Rows
                        Dim d As Date
                        If Date.TryParseExact(Convert.ToString(ligne("__DateISO")), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then dates.Add(d)
                    Next
                End If
                ' `Distinct` bolds a day once even when several entries fall on it;
                ' `UpdateBoldedDates` makes the calendar redraw with the new set.
                calendrierVisuel.BoldedDates = dates.Distinct().ToArray()
                calendrierVisuel.UpdateBoldedDates()
            End If
            ' Every column first gets its header from `AnglaisColonne`; the shared-expense section
            ' below overwrites some of these afterwards.
            For Each colonne As DataGridViewColumn In tableau.Columns
                colonne.HeaderText = AnglaisColonne(colonne.Name)
            Next
            If rubrique.Titre = "Prévisions de trésorerie" Then
                For Each ligne As DataGridViewRow In tableau.Rows
                    Dim vue = TryCast(ligne.DataBoundItem, DataRowView)
                    ' A row is highlighted only when its numeric balance is strictly below the
                    ' reserve threshold. With a reserve of 500, a balance of 420 is coloured and a
                    ' balance of exactly 500 is not.
                    If vue IsNot Nothing AndAlso Convert.ToDecimal(vue("__SoldeNombre"), CultureInfo.InvariantCulture) < reservePrevision.Value Then
                        ligne.DefaultCellStyle.BackColor = Color.FromArgb(255, 243, 234)
                        ligne.DefaultCellStyle.ForeColor = Color.FromArgb(126, 49, 32)
                    End If
                Next
            End If
            If rubrique.Titre = "Dépenses annuelles à prévoir" Then
                Dim largeursAnnuelles As New Dictionary(Of String, Integer) From {
                    {"Dépense", 220}, {"Catégorie", 170}, {"Montant annuel", 160},
                    {"À réserver / mois", 180}, {"Échéance", 155}, {"Délai", 165}, {"Compte de réserve", 190}
                }
                For Each colonne As DataGridViewColumn In tableau.Columns
                    ' Only columns named in the map get a minimum width; all others keep their
                    ' current sizing.
                    If largeursAnnuelles.ContainsKey(colonne.Name) Then colonne.MinimumWidth = largeursAnnuelles(colonne.Name)
                Next
                For Each ligne As DataGridViewRow In tableau.Rows
                    Dim vue = TryCast(ligne.DataBoundItem, DataRowView)
                    ' The due date is compared as text against today in yyyy-MM-dd form. That
                    ' fixed-width pattern sorts the same way as the calendar, so an ordinal result
                    ' below zero means the due date has passed. A due date of today is not
                    ' highlighted.
                    If vue IsNot Nothing AndAlso String.CompareOrdinal(Convert.ToString(vue("__EcheanceISO")), Date.Today.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)) < 0 Then
                        ligne.DefaultCellStyle.BackColor = Color.FromArgb(255, 243, 234)
                        ligne.DefaultCellStyle.ForeColor = Color.FromArgb(126, 49, 32)
                    End If
                Next
            End If
            If rubrique.Titre = "Objectifs d’épargne" Then
                Dim largeursObjectifs As New Dictionary(Of String, Integer) From {
                    {"Objectif", 220}, {"Cible", 140}, {"Épargné", 140}, {"Restant", 145},
                    {"Avancement (%)", 145}, {"Versement / mois", 185}, {"Date cible", 145},
                    {"Délai", 160}, {"Compte", 185}, {"État", 175}
                }
                For Each colonne As DataGridViewColumn In tableau.Columns
                    If largeursObjectifs.ContainsKey(colonne.Name) Then colonne.MinimumWidth = largeursObjectifs(colonne.Name)
                Next
                For Each ligne As DataGridViewRow In tableau.Rows
                    Dim vue = TryCast(ligne.DataBoundItem, DataRowView)
                    If vue IsNot Nothing Then
                        ' The state is read from the displayed text and compared with `L(...)`
                        ' labels, so it matches only when the table was filled with the same
                        ' localized wording.
                        Dim etat = Convert.ToString(vue("État"))
                        If etat = L("En retard", "Past target date") Then
                            ligne.DefaultCellStyle.BackColor = Color.FromArgb(255, 243, 234)
                            ligne.DefaultCellStyle.ForeColor = Color.FromArgb(126, 49, 32)
                        ElseIf etat = L("Atteint", "Reached") Then
                            ' Reached goals get only a green background; overdue goals also get
                            ' the dark red text.
                            ligne.DefaultCellStyle.BackColor = Color.FromArgb(232, 247, 238)
                        End If
                    End If
                Next
            End If
            If rubrique.Titre = "Scénarios de budget" Then
                Dim largeursScenarios As New Dictionary(Of String, Integer) From {
                    {"Scénario", 255}, {"Date d’application", 170}, {"Revenus", 155},
                    {"Loyer", 145}, {"Assurances", 145}, {"Autres charges", 165},
                    {"Dépenses", 160}, {"Épargne", 150}, {"Disponible", 165}
                }
                For Each colonne As DataGridViewColumn In tableau.Columns
                    If largeursScenarios.ContainsKey(colonne.Name) Then colonne.MinimumWidth = largeursScenarios(colonne.Name)
                Next
                For Each ligne As DataGridViewRow In tableau.Rows
                    Dim vue = TryCast(ligne.DataBoundItem, DataRowView)
                    ' Only a strictly negative available amount marks the scenario; a scenario
                    ' that ends at exactly zero keeps the default style.
                    If vue IsNot Nothing AndAlso Convert.ToDecimal(vue("__ScenarioDisponible"), CultureInfo.InvariantCulture) < 0 Then
                        ligne.DefaultCellStyle.BackColor = Color.FromArgb(255, 243, 234)
                        ligne.DefaultCellStyle.ForeColor = Color.FromArgb(126, 49, 32)
                    End If
                Next
            End If
            If rubrique.Titre = "Dépenses partagées" Then
                ' Keys are the data column names; the values replace the headers set by
                ' `AnglaisColonne` with longer localized labels for the two-person split.
                Dim entetesPartage As New Dictionary(Of String, String) From {
                    {"Dépense", L("Dépense", "Expense")},
                    {"Montant", L("Montant total", "Total amount")},
                    {"Personne 1", L("Personne 1", "Person 1")},
                    {"Personne 2", L("Personne 2", "Person 2")},
                    {"Part 1 (CHF)", L("Part à payer personne 1 (CHF)", "Share due person 1 (CHF)")},
                    {"Part 2 (CHF)", L("Part à payer personne 2 (CHF)", "Share due person 2 (CHF)")},
                    {"Payé 1 (CHF)", L("Payé au bénéficiaire par personne 1", "Paid to beneficiary by person 1")},
                    {"Payé 2 (CHF)", L("Payé au bénéficiaire par personne 2", "Paid to beneficiary by person 2")},
                    {"Reste part 1", L("Reste à financer personne 1", "Still to fund person 1")},
                    {"Reste part 2", L("Reste à financer personne 2", "Still to fund person 2")},
                    {"Non payé", L("Reste à payer au bénéficiaire", "Still due to beneficiary")},
                    {"Qui rembourse", L("Qui rembourse", "Who repays")},
                    {"À rembourser à", L("À qui rembourser", "Repay to whom")},
                    {"Déjà remboursé", L("Déjà remboursé", "Already repaid")},
                    {"Reste à rembourser", L("Reste à rembourser", "Still to repay")},
                    {"État", L("État", "Status")}
                }
                For Each colonne As DataGridViewColumn In tableau.Columns
                    If entetesPartage.ContainsKey(colonne.Name) Then colonne.HeaderText = entetesPartage(colonne.Name)
                Next
                ' This section calls `AgencementGrilles.Installer` with True, every other section
                ' with False; the minimum widths below are applied after that call.
                AgencementGrilles.Installer(tableau, True)
                Dim largeursPartage As New Dictionary(Of String, Integer) From {
                    {"Dépense", 230}, {"Montant", 170}, {"Personne 1", 165}, {"Personne 2", 165},
                    {"Part 1 (CHF)", 185}, {"Part 2 (CHF)", 185},
                    {"Payé 1 (CHF)", 210}, {"Payé 2 (CHF)", 210},
                    {"Reste part 1", 185}, {"Reste part 2", 185},
                    {"Non payé", 210}, {"Qui rembourse", 200},
                    {"À rembourser à", 200}, {"Déjà remboursé", 180}, {"Reste à rembourser", 190},
                    {"État", 185}
                }
                For Each colonne As DataGridViewColumn In tableau.Columns
                    If largeursPartage.ContainsKey(colonne.Name) Then colonne.MinimumWidth = largeursPartage(colonne.Name)
                Next
                For Each ligne As DataGridViewRow In tableau.Rows
                    Dim vue = TryCast(ligne.DataBoundItem, DataRowView)
                    If vue IsNot Nothing Then
                        Dim etat = Convert.ToString(vue("État"))
                        ' Rows needing review get a warm background and settled rows a green one.
                        ' Any other state text leaves the row unchanged.
                        If etat = L("À vérifier", "Needs review") Then
                            ligne.DefaultCellStyle.BackColor = Color.FromArgb(255, 243, 234)
                        ElseIf etat = L("Soldée", "Settled") Then
                            ligne.DefaultCellStyle.BackColor = Color.FromArgb(232, 247, 238)
                        End If
                    End If
                Next
            Else
                AgencementGrilles.Installer(tableau, False)
            End If
            ' Filtering runs last, on the newly bound view, while `enChargement` is still True, so
            ' any nested call to `Actualiser` it triggers returns at once.
            Filtrer()
        Finally
            ' Clearing the flag in `Finally` keeps a failed rebuild from leaving every later
            ' refresh stuck at the guard.
            enChargement = False
        End Try
    End Sub

End Class
