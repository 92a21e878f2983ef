' Builds a monthly budget-scenario comparison dialog, routes calendar rows to their editor or
' source section, edits personal calendar events, and classifies and translates field names.
' ComparerScenarios reads every stored scenario from depot and computes each one's available
' amount. It binds the rows to a grid through a view sorted by that amount, and
' ColorierDeficitsComparaisonScenarios then tints rows with a negative amount. On the calendar,
' OuvrirSelection and ModifierSelectionCalendrier read the row's "Source" cell and either open
' EditerEvenement through ModifierEvenement or call naviguer with a section title. EditerEvenement
' saves through depot and then refreshes the month, the chosen day and the panel, in that order.
Imports System.Globalization

Partial Public NotInheritable Class PanneauBudget
    Inherits UserControl

    ''' <summary>
    ''' Runs only in the "Scénarios de budget" section and throws when no scenario is stored. The
    ''' reference is the selected record, or the first stored scenario when nothing is selected.
    ''' </summary>
    Private Sub ComparerScenarios()
        If rubrique.Titre <> "Scénarios de budget" Then Return
        Dim scenarios = depot.Lire("Scénarios de budget")
        If scenarios.Count = 0 Then Throw New InvalidOperationException(L("Créez d’abord un scénario.", "Create a scenario first."))
        Dim actif = Selection()
        If actif Is Nothing Then actif = scenarios(0)
        Dim valeursReference = actif.Valeurs
        ' Reference available amount = income − (rent + insurance + other) − savings. For example,
        ' 6000 − (1800 + 400 + 1200) − 500 = 2100, so a scenario with 1900 available shows a
        ' difference of −200.
        Dim chargesRef = Nombre(Texte(valeursReference, "Loyer")) + Nombre(Texte(valeursReference, "Assurances")) + Nombre(Texte(valeursReference, "Autres dépenses"))
        Dim disponibleRef = Nombre(Texte(valeursReference, "Revenus mensuels")) - chargesRef - Nombre(Texte(valeursReference, "Épargne souhaitée"))
        Dim comparaison As New Form With {
            .Text = L("Comparer les scénarios de budget", "Compare budget scenarios"),
            .StartPosition = FormStartPosition.CenterParent,
            .BackColor = Color.White
        }
        ' The form is created before the Using block, and the block disposes it once ShowDialog
        ' returns.
        comparaison.AutoScaleMode = AutoScaleMode.Dpi
        comparaison.Font = New Font("Segoe UI", 10.0F)
        Using comparaison
            Dim ecran = Screen.FromControl(FindForm()).WorkingArea
            ' Width is the working area minus 70, kept between 760 and 1350. A 1280-wide screen
            ' gives 1210, and a 700-wide screen still gives 760. Height is clamped the same way,
            ' between 530 and 780.
            comparaison.Size = New Size(Math.Min(1350, Math.Max(760, ecran.Width - 70)), Math.Min(780, Math.Max(530, ecran.Height - 70)))
            ' The minimum size is capped at the size just computed, so the dialog never opens
            ' smaller than its own minimum. Since width is at least 760, the minimum width is 760
            ' or 780.
            comparaison.MinimumSize = New Size(Math.Min(780, comparaison.Width), Math.Min(530, comparaison.Height))
            Dim root As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .Padding = New Padding(20, 16, 20, 16)}
            ' Fixed explanation row on top, a grid row that takes all remaining height, then a
            ' fixed button row.
            root.RowStyles.Add(New RowStyle(SizeType.Absolute, 108.0F))
            root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
            root.RowStyles.Add(New RowStyle(SizeType.Absolute, 68.0F))
            comparaison.Controls.Add(root)
            Dim explication As Label = New Label With {
                .Dock = DockStyle.Fill,
                .AutoSize = False,
                .Text = L("Comparaison mensuelle en CHF — référence : ", "Monthly comparison in CHF — reference: ") & Texte(valeursReference, "Nom du scénario") & Environment.NewLine & L("Écart = disponible du scénario − disponible de la référence. Montants hypothétiques : aucun mouvement bancaire.", "Difference = available amount minus reference. Hypothetical amounts: no bank transaction."),
                .Font = New Font("Segoe UI", 10.5F, FontStyle.Bold),
                .ForeColor = Color.FromArgb(25, 75, 132),
                .BackColor = Color.FromArgb(241, 247, 255),
                .Padding = New Padding(13, 10, 13, 10),
                .TextAlign = ContentAlignment.MiddleLeft
            }
            root.Controls.Add(explication, 0, 0)
            Dim grille As New DataGridView With {
                .Dock = DockStyle.Fill,
                .ReadOnly = True,
                .AllowUserToAddRows = False,
                .AllowUserToDeleteRows = False,
                .MultiSelect = False,
                .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                .RowHeadersVisible = False,
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None,
                .BackgroundColor = Color.White,
                .EnableHeadersVisualStyles = False,
                .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
            }
            grille.ColumnHeadersDefaultCellStyle.BackColor = bleu
            grille.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
            grille.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 9.8F, FontStyle.Bold)
            grille.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.True
            grille.ColumnHeadersDefaultCellStyle.Padding = New Padding(6, 9, 6, 9)
            grille.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(241, 247, 255)
            ' The eight visible columns hold text, so the Geld results are stored as strings. The
            ' two trailing Decimal columns keep the raw values, which sorting and deficit
            ' colouring need.
            Dim resultat As New DataTable
            resultat.Columns.Add(L("Scénario", "Scenario"))
            resultat.Columns.Add(L("Revenus", "Income"))
            resultat.Columns.Add(L("Loyer", "Rent"))
            resultat.Columns.Add(L("Assurances", "Insurance"))
            resultat.Columns.Add(L("Autres charges", "Other costs"))
            resultat.Columns.Add(L("Épargne", "Savings"))
            resultat.Columns.Add(L("Disponible", "Available"))
            resultat.Columns.Add(L("Écart / référence", "Difference / reference"))
            resultat.Columns.Add("__Diff", GetType(Decimal))
            resultat.Columns.Add("__Disponible", GetType(Decimal))
            For Each scenario In scenarios
                Dim v = scenario.Valeurs
                Dim revenus = Nombre(Texte(v, "Revenus mensuels"))
                Dim loyer = Nombre(Texte(v, "Loyer"))
                Dim assurances = Nombre(Texte(v, "Assurances"))
                Dim autres = Nombre(Texte(v, "Autres dépenses"))
                Dim epargne = Nombre(Texte(v, "Épargne souhaitée"))
                ' Uses the same formula as the reference, so a scenario whose values equal the
                ' reference shows a difference of zero.
                Dim disponible = revenus - loyer - assurances - autres - epargne
                Dim ligne = resultat.NewRow()
                ligne(0) = Texte(v, "Nom du scénario") : ligne(1) = Geld(revenus) : ligne(2) = Geld(loyer) : ligne(3) = Geld(assurances) : ligne(4) = Geld(autres) : ligne(5) = Geld(epargne) : ligne(6) = Geld(disponible)
                ligne(7) = Geld(disponible - disponibleRef)
                ligne("__Diff") = disponible - disponibleRef
                ligne("__Disponible") = disponible
                resultat.Rows.Add(ligne)
            Next
            ' Turning auto-generation off keeps the hidden Decimal columns out of the grid. The
            ' loop stops at Count − 3, which covers indexes 0 to 7 of the ten columns.
            grille.AutoGenerateColumns = False
            For i = 0 To resultat.Columns.Count - 3
                Dim nom = resultat.Columns(i).ColumnName
                Dim largeur As Integer = 170
                ' Widths are matched on the localized column name, so each Case must use the same
                ' L pair as the matching Columns.Add call.
                Select Case nom
                    Case L("Scénario", "Scenario") : largeur = 255
                    Case L("Autres charges", "Other costs") : largeur = 185
                    Case L("Écart / référence", "Difference / reference") : largeur = 225
                    Case Else : largeur = 170
                End Select
                Dim titre = nom
                ' Index 7 is the difference column. Its header gets a line break so it wraps
                ' instead of widening the column.
                If i = 7 Then titre = L("Écart /" & Environment.NewLine & "référence", "Difference /" & Environment.NewLine & "reference")
                ' DataPropertyName binds each grid column to the DataTable column with the same
                ' name. NotSortable stops header clicks from replacing the sort by available
                ' amount.
                Dim colonne = New DataGridViewTextBoxColumn With {.Name = nom, .DataPropertyName = nom, .HeaderText = titre, .Width = largeur, .SortMode = DataGridViewColumnSortMode.NotSortable}
                colonne.HeaderCell.Style.WrapMode = DataGridViewTriState.True
                ' Every column except the scenario name holds an amount and is right-aligned.
                If i > 0 Then colonne.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                grille.Columns.Add(colonne)
            Next
            root.Controls.Add(grille, 0, 1)
            ' The handler is attached before DataSource is set, so the colouring runs on the first
            ' binding.
            AddHandler grille.DataBindingComplete, AddressOf ColorierDeficitsComparaisonScenarios
            ' Sorts on the hidden Decimal column, highest available amount first. Sorting on the
            ' formatted text column would compare strings, not numbers.
            resultat.DefaultView.Sort = "[__Disponible] DESC"
            grille.DataSource = resultat.DefaultView
            Dim boutons As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False, .Padding = New Padding(0, 10, 8, 0)}
            Dim fermer = New Button With {.Text = L("Fermer", "Close"), .Width = 190, .Height = 45, .DialogResult = DialogResult.OK, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold)}
            fermer.FlatAppearance.BorderColor = bleu
            boutons.Controls.Add(fermer)
            root.Controls.Add(boutons, 0, 2)
            ' With AcceptButton set and DialogResult OK on the button, Enter closes the dialog.
            comparaison.AcceptButton = fermer
            comparaison.ShowDialog(FindForm())
        End Using
    End Sub

    ''' <summary>
    ''' Reads the hidden "__Disponible" value behind each bound row and gives a light orange
    ''' background to rows below zero. Rows at exactly zero keep their normal style. Rows without a
    ''' DataRowView are skipped.
    ''' </summary>
    Private Shared Sub ColorierDeficitsComparaisonScenarios(ByVal sender As Object, ByVal e As DataGridViewBindingCompleteEventArgs)
        Dim grille = TryCast(sender, DataGridView)
        If grille Is Nothing Then Return
        For Each ligne As DataGridViewRow In grille.Rows
            Dim vue = TryCast(ligne.DataBoundItem, DataRowView)
            If vue Is Nothing Then Continue For
            Dim disponible = Convert.ToDecimal(vue("__Disponible"), CultureInfo.InvariantCulture)
            If disponible < 0 Then ligne.DefaultCellStyle.BackColor = Color.FromArgb(255, 243, 234)
        Next
    End Sub

    ''' <summary>
    ''' On the calendar, personal events open the event editor and rows from known sections navigate
    ''' to that section. "Accueil - Tâches" maps to "À faire aujourd’hui", and any other source, or
    ''' no current row, does nothing. In cash-flow forecasts nothing happens; everywhere else the
    ''' generic Modifier runs.
    ''' </summary>
    Private Sub OuvrirSelection()
        If rubrique.Titre = "Calendrier" Then
            If tableau.CurrentRow IsNot Nothing Then
                Dim origine As String = Convert.ToString(tableau.CurrentRow.Cells("Source").Value)
                If origine = "Budget - Événements" Then
                    ModifierEvenement()
                    Return
                End If
                If titres.Contains(origine) OrElse origine = "Toutes mes factures" OrElse origine = "Ajouter une facture" OrElse origine = "Factures à payer" OrElse origine = "Tous mes revenus" OrElse origine = "Accueil - Tâches" Then
                    If origine = "Accueil - Tâches" Then origine = "À faire aujourd’hui"
                    naviguer.Invoke(origine)
                    Return
                End If
            End If
            Return
        End If
        If rubrique.Titre = "Prévisions de trésorerie" Then Return
        Modifier()
    End Sub

    ''' <summary>
    ''' Returns Nothing when there is no current row, no "Source" column, the source is not "Budget
    ''' - Événements", the "ID" cell does not parse as a Long, or no stored event has that Id.
    ''' </summary>
    Private Function EvenementSelectionne() As FicheLocale
        If tableau.CurrentRow Is Nothing OrElse Not tableau.Columns.Contains("Source") Then Return Nothing
        If Convert.ToString(tableau.CurrentRow.Cells("Source").Value) <> "Budget - Événements" Then Return Nothing
        Dim id As Long
        If Not Long.TryParse(Convert.ToString(tableau.CurrentRow.Cells("ID").Value), id) Then Return Nothing
        Return depot.Lire("Budget - Événements").FirstOrDefault(Function(x) x.Id = id)
    End Function

    ''' <summary>
    ''' Unlike OuvrirSelection, this throws when there is no row or the source is unknown. It also
    ''' shows an explanation before switching sections, because rows from other sections must be
    ''' edited in their own panel.
    ''' </summary>
    Private Sub ModifierSelectionCalendrier()
        If tableau.CurrentRow Is Nothing OrElse Not tableau.Columns.Contains("Source") Then
            Throw New InvalidOperationException(L("Sélectionnez d’abord une ligne du calendrier.", "First select a row in the calendar."))
        End If
        Dim origine = Convert.ToString(tableau.CurrentRow.Cells("Source").Value)
        If origine = "Budget - Événements" Then
            ModifierEvenement()
            Return
        End If
        Dim section = origine
        ' The mapping runs before the membership test, so task rows pass the test through the "À
        ' faire aujourd’hui" branch.
        If section = "Accueil - Tâches" Then section = "À faire aujourd’hui"
        If titres.Contains(section) OrElse section = "Toutes mes factures" OrElse section = "Ajouter une facture" OrElse section = "Factures à payer" OrElse section = "Tous mes revenus" OrElse section = "À faire aujourd’hui" Then
            MessageBox.Show(L("La ligne sélectionnée n’est pas un événement personnel. Elle provient de « " & section & " »." & Environment.NewLine & Environment.NewLine & "Pour préserver les données et les mouvements liés, modifiez-la dans son panneau d’origine." & Environment.NewLine & "Le panneau va s’ouvrir : sélectionnez la fiche concernée, puis cliquez sur Modifier.",
                              "The selected row is not a personal event. It comes from the '" & section & "' section." & Environment.NewLine & Environment.NewLine & "To preserve related data and transactions, edit it in its original section." & Environment.NewLine & "That section will open: select the matching record, then click Edit."),
                            L("Modifier la sélection", "Edit selected item"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            naviguer.Invoke(section)
            Return
        End If
        ' Reached for sources that are neither personal events nor listed sections.
        Throw New InvalidOperationException(L("Cette ligne ne peut pas être modifiée depuis le calendrier.", "This row cannot be edited from the calendar."))
    End Sub

    Private Sub ModifierEvenement()
        Dim fiche = EvenementSelectionne()
        ' Throws for the same cases that make EvenementSelectionne return Nothing, including a row
        ' that came from another section.
        If fiche Is Nothing Then Throw New InvalidOperationException(L("Sélectionnez un événement personnel.", "Select a personal event."))
        EditerEvenement(fiche)
    End Sub

    Private Sub SupprimerEvenement()
        Dim fiche = EvenementSelectionne()
        If fiche Is Nothing Then Throw New InvalidOperationException(L("Sélectionnez un événement personnel.", "Select a personal event."))
        ' Deletes and reloads only after the user answers Yes. Any other answer leaves the store
        ' untouched.
        If MessageBox.Show(L("Supprimer cet événement ?", "Delete this event?"), "Paiements Pro", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            depot.Supprimer("Budget - Événements", fiche.Id)
            Actualiser()
        End If
    End Sub

    ''' <summary>
    ''' A Nothing argument means a new event: the fields start empty and the save passes Id 0 to
    ''' depot.Enregistrer.
    ''' </summary>
    Private Sub EditerEvenement(fiche As FicheLocale)
        Dim formulaire = New Form With {
            .Text = L("Événement du calendrier", "Calendar event"),
            .StartPosition = FormStartPosition.CenterParent,
            .ClientSize = New Size(680, 390),
            .MinimumSize = New Size(620, 370)
        }
        formulaire.Font = New Font("Segoe UI", 11.0F)
        formulaire.AutoScaleMode = AutoScaleMode.Dpi
        Using formulaire
            Dim layout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 4, .Padding = New Padding(24, 18, 24, 12)}
            layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 40.0F))
            layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 60.0F))
            For i = 0 To 2
                layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 68.0F))
            Next
            layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
            formulaire.Controls.Add(layout)
            Dim valeurs = If(fiche Is Nothing, New Dictionary(Of String, String), fiche.Valeurs)
            Dim texteEvenement As New TextBox With {.Text = Texte(valeurs, "Événement"), .Dock = DockStyle.Fill}
            ' Uses the stored date when Jour returns a value other than Date.MinValue. Otherwise
            ' it uses the day chosen on the calendar, or periode.Value when no day is chosen.
            Dim datePicker As New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Dock = DockStyle.Fill, .Value = If(Jour(Texte(valeurs, "Date")) = Date.MinValue, If(jourCalendrierChoisi.HasValue, jourCalendrierChoisi.Value, periode.Value), Jour(Texte(valeurs, "Date")))}
            ' The control's minimum is 0, so a negative stored amount is raised to 0 before it is
            ' assigned.
            Dim montant As New NumericUpDown With {.DecimalPlaces = 2, .Minimum = 0D, .Maximum = 999999999D, .Value = Math.Max(0D, Nombre(Texte(valeurs, "Montant"))), .Dock = DockStyle.Fill}
            Dim lignes = {L("Événement", "Event"), L("Date", "Date"), L("Montant facultatif", "Optional amount")}
            ' Parallel to lignes: label i and control i share row i of the layout.
            Dim controles = {CType(texteEvenement, Control), CType(datePicker, Control), CType(montant, Control)}
            For i = 0 To 2
                layout.Controls.Add(New Label With {.Text = lignes(i), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, i)
                controles(i).Margin = New Padding(3, 8, 3, 8)
                layout.Controls.Add(controles(i), 1, i)
            Next
            Dim boutons As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft}
            Dim boutonEnregistrer = New Button With {.Text = L("Enregistrer", "Save"), .Width = 165, .Height = 50, .DialogResult = DialogResult.OK}
            Dim annuler = New Button With {.Text = L("Annuler", "Cancel"), .Width = 140, .Height = 50, .DialogResult = DialogResult.Cancel}
            boutons.Controls.Add(boutonEnregistrer) : boutons.Controls.Add(annuler)
            layout.Controls.Add(boutons, 0, 3) : layout.SetColumnSpan(boutons, 2)
            formulaire.AcceptButton = boutonEnregistrer : formulaire.CancelButton = annuler
            ' Cancel or closing the window returns without saving anything.
            If formulaire.ShowDialog(FindForm()) <> DialogResult.OK Then Return
            ' The label is checked only after the dialog closes. A blank or whitespace-only label
            ' throws, and nothing is saved.
            If texteEvenement.Text.Trim.Length = 0 Then Throw New InvalidOperationException(L("Le libellé est obligatoire.", "Event name is required."))
            ' Values are stored with invariant formatting: the date as year-month-day digits and
            ' the amount with a period as the decimal separator. This keeps them independent of
            ' the user's regional settings.
            Dim nouvellesValeurs As New Dictionary(Of String, String) From {
                {"Événement", texteEvenement.Text.Trim},
                {"Date", datePicker.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)},
                {"Montant", montant.Value.ToString(CultureInfo.InvariantCulture)}
            }
            depot.Enregistrer("Budget - Événements", nouvellesValeurs, If(fiche Is Nothing, 0, fiche.Id))
            ' Moves the view to the saved event's month, selects its day, then reloads. The
            ' refresh therefore shows the event that was just saved.
            ChangerMois(datePicker.Value)
            jourCalendrierChoisi = datePicker.Value.Date
            Actualiser()
        End Using
    End Sub
    ''' <summary>
    ''' Returns the current section's field names. For "Dépenses partagées" it returns a fixed list
    ''' of nine fields instead.
    ''' </summary>
    Private Function Champs() As List(Of String)
        Dim colonnes = New List(Of String)(rubrique.Champs)
        If rubrique.Titre = "Dépenses partagées" Then
            Return New List(Of String) From {"Dépense", "Montant", "Personne 1", "Personne 2", "Part personne 1 (%)", "Part personne 2 (%)", "Payé personne 1", "Payé personne 2", "Déjà remboursé"}
        End If
        Return colonnes
    End Function

    ''' <summary>
    ''' Uses substring matching, so any name containing "Date", "date" or "échéance" counts as a
    ''' date field; "Date d’échéance" and "Date cible" both match.
    ''' </summary>
    Private Function EstChampDate(nom As String) As Boolean
        Return nom.Contains("Date") OrElse nom.Contains("date") OrElse nom.Contains("échéance") OrElse nom = "Date cible"
    End Function

    ''' <summary>
    ''' "Montant", "Budget", "Épargne souhaitée" and "Revenus mensuels" match as substrings, so
    ''' "Budget prévu" and "Montant annuel" count as amount fields. All other names must match
    ''' exactly. The twelve month names count as amount fields.
    ''' </summary>
    Private Function EstChampMontant(nom As String) As Boolean
        Return nom.Contains("Montant") OrElse nom.Contains("Budget") OrElse nom.Contains("Épargne souhaitée") OrElse nom.Contains("Revenus mensuels") OrElse nom = "Loyer" OrElse nom = "Assurances" OrElse nom = "Autres dépenses" OrElse nom = "Provision mensuelle" OrElse nom = "Versement mensuel" OrElse nom = "Remboursement à effectuer" OrElse nom = "Déjà remboursé" OrElse nom = "Payé personne 1" OrElse nom = "Payé personne 2" OrElse nom = "Capital" OrElse nom = "Dépenses réalisées" OrElse nom = "Reste disponible" OrElse nom = "Montant déjà épargné" OrElse nom = "Montant cible" OrElse nom = "Janvier" OrElse nom = "Février" OrElse nom = "Mars" OrElse nom = "Avril" OrElse nom = "Mai" OrElse nom = "Juin" OrElse nom = "Juillet" OrElse nom = "Août" OrElse nom = "Septembre" OrElse nom = "Octobre" OrElse nom = "Novembre" OrElse nom = "Décembre"
    End Function

    ''' <summary>
    ''' Returns the French name unchanged unless anglais is set. In English mode, names without an
    ''' entry in the table are also returned unchanged. The table is rebuilt on every call.
    ''' </summary>
    Private Function Libelle(nom As String) As String
        If Not anglais Then Return nom
        Dim traductions As New Dictionary(Of String, String) From {
            {"Mois", "Month"}, {"Année", "Year"}, {"Catégorie", "Category"}, {"Budget prévu", "Planned budget"}, {"Notes", "Notes"},
            {"Dépense", "Expense"}, {"Montant annuel", "Annual amount"}, {"Date d’échéance", "Due date"}, {"Provision mensuelle", "Monthly reserve"}, {"Compte de réserve", "Reserve account"},
            {"Nom de l’objectif", "Goal name"}, {"Montant cible", "Target amount"}, {"Montant déjà épargné", "Already saved"}, {"Versement mensuel", "Monthly contribution"}, {"Date cible", "Target date"}, {"Compte d’épargne", "Savings account"},
            {"Description", "Description"}, {"Personne 1", "Person 1"}, {"Personne 2", "Person 2"}, {"Règle de partage", "Split rule"}, {"Part personne 1 (%)", "Person 1 share (%)"}, {"Part personne 2 (%)", "Person 2 share (%)"},
            {"Payé personne 1", "Paid by person 1"}, {"Payé personne 2", "Paid by person 2"}, {"Payé par", "Paid by"}, {"Déjà remboursé", "Already repaid"}, {"Reste à rembourser", "Remaining to repay"}, {"Remboursement à effectuer", "Amount to reimburse"},
            {"Nom du scénario", "Scenario name"}, {"Revenus mensuels", "Monthly income"}, {"Loyer", "Rent"}, {"Assurances", "Insurance"}, {"Autres dépenses", "Other expenses"}, {"Épargne souhaitée", "Desired savings"}, {"Date d’application", "Effective date"},
            {"Janvier", "January"}, {"Février", "February"}, {"Mars", "March"}, {"Avril", "April"}, {"Mai", "May"}, {"Juin", "June"}, {"Juillet", "July"}, {"Août", "August"}, {"Septembre", "September"}, {"Octobre", "October"}, {"Novembre", "November"}, {"Décembre", "December"}, {"Montant", "Amount"}
        }
        Dim traduction As String = Nothing
        Return If(traductions.TryGetValue(nom, traduction), traduction, nom)
    End Function

End Class
