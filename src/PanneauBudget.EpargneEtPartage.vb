' Runs the panel's actions for savings goals, shared expenses and budget scenarios. Most handlers
' first compare rubrique.Titre with a section title and return quietly on a mismatch. The
' record-based actions follow one path: Selection() supplies the chosen record, or an
' InvalidOperationException with a bilingual message is thrown when nothing is selected. Its
' Valeurs are then copied into a new dictionary and changed there, and only that copy is passed to
' Editer or depot.Enregistrer with the record's Id, followed by Actualiser(). The scenario handler
' reads precomputed columns from the grid's current row instead of a record.
Imports System.Globalization

Partial Public NotInheritable Class PanneauBudget
    Inherits UserControl

    Private Sub DupliquerObjectif()
        ' The title is compared as an exact French string, so these buttons do nothing in any
        ' other section.
        If rubrique.Titre <> "Objectifs d’épargne" Then Exit Sub
        Dim fiche = Selection()
        If fiche Is Nothing Then Throw New InvalidOperationException(L("Sélectionnez un objectif à dupliquer.", "Select a goal to duplicate."))
        ' Copying the entries means the changes below do not alter the selected record's own
        ' dictionary.
        Dim valeurs As New Dictionary(Of String, String)(fiche.Valeurs)
        ' The old name is read before it is overwritten, so "Vacances" becomes "Vacances (copie)",
        ' or "Vacances (copy)" in English.
        valeurs("Nom de l’objectif") = Texte(valeurs, "Nom de l’objectif") & L(" (copie)", " (copy)")
        ' The copy starts with nothing saved, while its target and other fields are kept.
        valeurs("Montant déjà épargné") = "0"
        ' Nothing is passed instead of a record, together with the prefilled values, so the editor
        ' opens on them rather than on the original record.
        Editer(Nothing, valeurs)
    End Sub

    Private Sub ApportEpargne()
        If rubrique.Titre <> "Objectifs d’épargne" Then Exit Sub
        Dim fiche = Selection()
        If fiche Is Nothing Then Throw New InvalidOperationException(L("Sélectionnez un objectif pour enregistrer un apport.", "Select a savings goal before recording a contribution."))
        ' Both amounts come from the stored strings, so the dialog always starts from the last
        ' saved total.
        Dim cible = Nombre(Texte(fiche.Valeurs, "Montant cible"))
        Dim deja = Nombre(Texte(fiche.Valeurs, "Montant déjà épargné"))
        ' Math.Max clamps an overshoot to zero. For example, target 1000 and saved 1200 give -200,
        ' clamped to 0, so the goal counts as reached. Because of this, only the equality part of
        ' the next test can actually match.
        Dim reste = Math.Max(0D, cible - deja)
        If reste <= 0 Then
            MessageBox.Show(L("Cet objectif est déjà atteint. Vous pouvez modifier la fiche si vous souhaitez augmenter la cible.", "This goal has been reached. Edit the record if you want to increase its target."),
                            L("Objectif atteint", "Goal reached"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' The Using block disposes the dialog and its controls on every exit, including cancel.
        Using f As New Form() With {.Text = L("Apport à l’objectif", "Contribution to savings goal"), .StartPosition = FormStartPosition.CenterParent, .FormBorderStyle = FormBorderStyle.FixedDialog, .ClientSize = New Size(660, 350), .Font = New Font("Segoe UI", 11.0F), .MaximizeBox = False, .MinimizeBox = False, .AutoScaleMode = AutoScaleMode.Dpi}
            Dim mise As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 5, .Padding = New Padding(22, 15, 22, 14)}
            mise.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            ' Children fill the single column in the order they are added: summary 58, prompt 54,
            ' amount 50, a note that takes the leftover height, then buttons 61.
            mise.RowStyles.Add(New RowStyle(SizeType.Absolute, 58)) : mise.RowStyles.Add(New RowStyle(SizeType.Absolute, 54)) : mise.RowStyles.Add(New RowStyle(SizeType.Absolute, 50)) : mise.RowStyles.Add(New RowStyle(SizeType.Percent, 100)) : mise.RowStyles.Add(New RowStyle(SizeType.Absolute, 61))
            f.Controls.Add(mise)

            With mise.Controls
                .Add(New Label With {.Text = Texte(fiche.Valeurs, "Nom de l’objectif") & Environment.NewLine & L("Déjà épargné : ", "Already saved: ") & Geld(deja) & " CHF  •  " & L("Restant : ", "Remaining: ") & Geld(reste) & " CHF", .Dock = DockStyle.Fill, .ForeColor = Color.FromArgb(25, 75, 132), .Font = New Font("Segoe UI", 10.2F, FontStyle.Bold)})
                .Add(New Label With {.Text = L("Montant du nouvel apport (CHF)", "New contribution amount (CHF)"), .TextAlign = ContentAlignment.MiddleLeft, .Dock = DockStyle.Fill})
            End With
            ' The contribution cannot exceed what remains. With target 1000 and saved 950, reste
            ' is 50, so Maximum is min(999999999, 50) = 50 and the default is min(100, 50) = 50.
            Dim montant As New NumericUpDown With {.DecimalPlaces = 2, .Maximum = Math.Min(999999999D, reste), .Minimum = 0.01D, .Increment = 10D, .ThousandsSeparator = True, .Value = Math.Min(100D, reste), .Width = 300, .Font = New Font("Segoe UI", 12.0F, FontStyle.Bold)}
            ' The NumericUpDown sits in an undocked Panel so it keeps its 300-pixel width instead
            ' of stretching across the cell.
            Dim zone As New Panel With {.Dock = DockStyle.Fill} : zone.Controls.Add(montant) : mise.Controls.Add(zone)
            mise.Controls.Add(New Label With {.Text = L("Ce montant met à jour votre suivi, mais ne crée aucun transfert bancaire. Pour constater un virement réel, utilisez séparément Transferts entre comptes.", "This updates your savings tracking only; it does not transfer money. For an actual transfer, use Transfers between accounts separately."), .Dock = DockStyle.Fill, .AutoSize = False, .ForeColor = Color.FromArgb(70, 82, 100), .Font = New Font("Segoe UI", 9.2F)})

            ' Right-to-left flow puts the first button added, the save button, at the far right.
            Dim boutons As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False}
            Dim inscrire As New Button With {.Text = L("Enregistrer l’apport", "Record contribution"), .Width = 246, .Height = 48, .DialogResult = DialogResult.OK, .BackColor = bleu, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10.2F, FontStyle.Bold)}
            Dim annuler As New Button With {.Text = L("Annuler", "Cancel"), .Width = 153, .Height = 48, .DialogResult = DialogResult.Cancel, .Font = New Font("Segoe UI", 10.2F, FontStyle.Bold)}
            boutons.Controls.Add(inscrire) : boutons.Controls.Add(annuler) : mise.Controls.Add(boutons)
            f.AcceptButton = inscrire : f.CancelButton = annuler
            ' Cancel, Esc or closing the window returns without saving anything.
            If f.ShowDialog(FindForm) <> DialogResult.OK Then Exit Sub

            ' The fresh copy is taken from the record as it was loaded; only the saved amount is
            ' replaced.
            Dim valeurs As New Dictionary(Of String, String)(fiche.Valeurs)
            ' Invariant culture writes a period as the decimal separator whatever the user's
            ' locale, e.g. 950 plus 50.25 is stored as "1000.25".
            valeurs("Montant déjà épargné") = (deja + montant.Value).ToString(CultureInfo.InvariantCulture)
            depot.Enregistrer(rubrique.Titre, valeurs, fiche.Id)
            Actualiser()
        End Using
    End Sub

    Private Sub OuvrirAidePartage()
        If rubrique.Titre <> "Dépenses partagées" Then Exit Sub
        ' The help language follows the anglais flag, and the topic is the French section title.
        Using aide As New CentreAide(If(anglais, "en", "fr"), "Dépenses partagées", False) : aide.ShowDialog(FindForm) : End Using
    End Sub
    Private Sub VoirDetailsPartage()
        If rubrique.Titre <> "Dépenses partagées" Then Exit Sub
        Dim fiche = Selection()
        If fiche Is Nothing Then Throw New InvalidOperationException(L("Sélectionnez une dépense pour consulter ses détails.", "Select a shared expense to view its details."))
        ' Only a local copy is recalculated, and nothing in this method saves it, so viewing
        ' details never changes the stored expense.
        Dim valeurs As New Dictionary(Of String, String)(fiche.Valeurs)
        ' The repayment fields read into the lines below are read only after this call on the
        ' copy.
        CalculerRemboursementPartage(valeurs, True)
        ' An empty payer or payee is shown as "Aucun"/"None" rather than as a blank value.
        Dim lignes As New List(Of String) From {L("Dépense : ", "Expense: ") & Texte(valeurs, "Dépense"), L("Montant total : ", "Total: ") & Geld(Nombre(Texte(valeurs, "Montant"))) & " CHF", Texte(valeurs, "Personne 1") & L(" — part : ", " — share: ") & Geld(Nombre(Texte(valeurs, "Part CHF personne 1"))) & " CHF", Texte(valeurs, "Personne 2") & L(" — part : ", " — share: ") & Geld(Nombre(Texte(valeurs, "Part CHF personne 2"))) & " CHF", L("Payé par personne 1 : ", "Paid by person 1: ") & Geld(Nombre(Texte(valeurs, "Payé personne 1"))) & " CHF", L("Payé par personne 2 : ", "Paid by person 2: ") & Geld(Nombre(Texte(valeurs, "Payé personne 2"))) & " CHF", L("Encore dû au bénéficiaire : ", "Still owed to vendor: ") & Geld(Nombre(Texte(valeurs, "Reste non payé"))) & " CHF", L("Qui rembourse : ", "Who repays: ") & If(Texte(valeurs, "Qui rembourse") = "", L("Aucun", "None"), Texte(valeurs, "Qui rembourse")), L("À qui : ", "To whom: ") & If(Texte(valeurs, "À rembourser à") = "", L("Aucun", "None"), Texte(valeurs, "À rembourser à")), L("Remboursement calculé : ", "Calculated repayment: ") & Geld(Nombre(Texte(valeurs, "Remboursement à effectuer"))) & " CHF", L("Déjà remboursé : ", "Already repaid: ") & Geld(Nombre(Texte(valeurs, "Déjà remboursé"))) & " CHF", L("Reste à rembourser : ", "Repayment outstanding: ") & Geld(Nombre(Texte(valeurs, "Reste à rembourser"))) & " CHF"}
        Using f As New Form() With {.Text = L("Détails de la dépense partagée", "Shared expense details"), .StartPosition = FormStartPosition.CenterParent, .Size = New Size(800, 650), .MinimumSize = New Size(600, 490), .BackColor = Color.White, .Font = New Font("Segoe UI", 10.5F), .AutoScaleMode = AutoScaleMode.Dpi}
            Dim mise As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .Padding = New Padding(22, 18, 22, 18)}
            mise.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100)) : mise.RowStyles.Add(New RowStyle(SizeType.Absolute, 48)) : mise.RowStyles.Add(New RowStyle(SizeType.Percent, 100)) : mise.RowStyles.Add(New RowStyle(SizeType.Absolute, 58))
            f.Controls.Add(mise)
            mise.Controls.Add(New Label With {.Text = L("RÉPARTITION ET REMBOURSEMENTS", "SHARES AND REPAYMENTS"), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .ForeColor = Color.FromArgb(25, 75, 132), .Font = New Font("Segoe UI", 12.0F, FontStyle.Bold)}, 0, 0)
            ' The lines are joined with a blank line between them and shown read-only, with a
            ' scroll bar for small windows.
            mise.Controls.Add(New TextBox With {.Text = String.Join(Environment.NewLine & Environment.NewLine, lignes), .ReadOnly = True, .Multiline = True, .Dock = DockStyle.Fill, .ScrollBars = ScrollBars.Vertical, .Font = New Font("Segoe UI", 10.4F), .BackColor = Color.FromArgb(241, 247, 255)}, 0, 1)
            Dim fermer As New Button With {.Text = L("Fermer", "Close"), .Width = 180, .Height = 45, .Dock = DockStyle.Right, .DialogResult = DialogResult.OK, .BackColor = bleu, .ForeColor = Color.White, .Font = New Font("Segoe UI", 10.2F, FontStyle.Bold)} : mise.Controls.Add(fermer, 0, 2)
            ' The same button is both accept and cancel, so Enter and Esc both just close the
            ' window.
            f.AcceptButton = fermer : f.CancelButton = fermer : f.ShowDialog(FindForm)
        End Using
    End Sub
    Private Sub PartagerMoities()
        Dim fiche = Selection()
        If fiche Is Nothing Then Throw New InvalidOperationException(L("Sélectionnez une dépense.", "Select an expense."))
        Dim valeurs As New Dictionary(Of String, String)(fiche.Valeurs)
        ' The percentages and the rule label are overwritten together, so a later edit shows 50/50
        ' consistently.
        valeurs("Part personne 1 (%)") = "50" : valeurs("Part personne 2 (%)") = "50" : valeurs("Règle de partage") = "50/50"
        ' This is recalculated with False, unlike the details and repayment paths, which pass
        ' True.
        CalculerRemboursementPartage(valeurs, False)
        ' Only what SaisiesPartageUniquement returns from the dictionary is saved, not the whole
        ' working copy.
        depot.Enregistrer(rubrique.Titre, SaisiesPartageUniquement(valeurs), fiche.Id)
        Actualiser()
    End Sub
    Private Sub NoterRemboursement()
        Dim fiche = Selection()
        If fiche Is Nothing Then Throw New InvalidOperationException(L("Sélectionnez une dépense partagée.", "Select a shared expense."))
        Dim valeurs As New Dictionary(Of String, String)(fiche.Valeurs)
        ' The outstanding amount is taken after this call, so the check below uses freshly derived
        ' figures rather than the stored field.
        CalculerRemboursementPartage(valeurs, True)
        Dim reste = Nombre(Texte(valeurs, "Reste à rembourser"))
        ' Zero or a negative outstanding amount stops here, before any dialog is built.
        If reste <= 0 Then Throw New InvalidOperationException(L("Aucun remboursement ne reste à enregistrer.", "No repayment remains to be recorded."))
        Using f As New Form() With {.Text = L("Enregistrer un remboursement", "Record a repayment"), .StartPosition = FormStartPosition.CenterParent, .ClientSize = New Size(580, 250), .FormBorderStyle = FormBorderStyle.FixedDialog, .MaximizeBox = False, .MinimizeBox = False, .Font = New Font("Segoe UI", 11.0F), .AutoScaleMode = AutoScaleMode.Dpi}
            Dim boite As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .Padding = New Padding(18, 15, 18, 8)}
            f.Controls.Add(boite)
            With boite.Controls
                .Add(New Label With {.AutoSize = True, .Text = Texte(valeurs, "Qui rembourse") & " → " & Texte(valeurs, "À rembourser à") & "   |   " & L("Reste : ", "Remaining: ") & Geld(reste)})
                ' Bounding the input by reste prevents recording more than is owed. With 45.50
                ' outstanding, the field starts at 45.50 and accepts 0.01 to 45.50.
                Dim montant As New NumericUpDown With {.DecimalPlaces = 2, .Minimum = 0.01D, .Maximum = reste, .Value = reste, .Width = 320, .Height = 38, .ThousandsSeparator = True}
                .Add(montant)
                .Add(New Label With {.AutoSize = True, .Text = L("Suivi local uniquement : aucun virement bancaire n’est effectué.", "Local tracking only: no bank transfer is made.")})
                Dim valider As New Button With {.Text = L("Confirmer le remboursement", "Confirm repayment"), .Width = 290, .Height = 48, .DialogResult = DialogResult.OK}
                .Add(valider)
                f.AcceptButton = valider
                ' The dialog has no cancel button, so only closing the window skips the save.
                If f.ShowDialog(FindForm) <> DialogResult.OK Then Exit Sub
                ' The amount is added to any earlier repayments, e.g. 20 already plus 25.50 gives
                ' "45.50", written with invariant culture.
                valeurs("Déjà remboursé") = (Nombre(Texte(valeurs, "Déjà remboursé")) + montant.Value).ToString(CultureInfo.InvariantCulture)
            End With
            ' The repayment figures are derived again after the total changes, so the saved fields
            ' match the new total.
            CalculerRemboursementPartage(valeurs, True) : depot.Enregistrer(rubrique.Titre, SaisiesPartageUniquement(valeurs), fiche.Id) : Actualiser()
        End Using
    End Sub

    Private Sub OuvrirAideScenarios()
        If rubrique.Titre <> "Scénarios de budget" Then Exit Sub
        Using aide As New CentreAide(If(anglais, "en", "fr"), "Scénarios de budget", False) : aide.ShowDialog(FindForm) : End Using
    End Sub

    Private Sub AfficherIndicateursScenario()
        If rubrique.Titre <> "Scénarios de budget" Then Exit Sub
        ' Rows with no bound DataRowView, or no current row at all, give Nothing here.
        Dim ligne = TryCast(tableau.CurrentRow?.DataBoundItem, DataRowView)
        Dim vue = TryCast(tableau.DataSource, DataView)
        ' With no usable current row, the first row of the view is shown so the cards still
        ' reflect a scenario.
        If ligne Is Nothing AndAlso vue IsNot Nothing AndAlso vue.Count > 0 Then ligne = vue(0)
        ' An empty grid leaves all four figures at zero, and the cards then show 0 CHF.
        Dim revenus As Decimal = 0, charges As Decimal = 0, epargne As Decimal = 0, disponible As Decimal = 0
        If ligne IsNot Nothing Then
            ' These columns come from the bound DataView rather than from the record's Valeurs.
            ' Invariant culture must match how the values were written there.
            revenus = Convert.ToDecimal(ligne("__ScenarioRevenus"), CultureInfo.InvariantCulture)
            charges = Convert.ToDecimal(ligne("__ScenarioCharges"), CultureInfo.InvariantCulture)
            epargne = Convert.ToDecimal(ligne("__ScenarioEpargne"), CultureInfo.InvariantCulture)
            disponible = Convert.ToDecimal(ligne("__ScenarioDisponible"), CultureInfo.InvariantCulture)
        End If
        lblRevenusScenario.Text = Geld(revenus) & " CHF"
        lblChargesScenario.Text = Geld(charges) & " CHF"
        lblEpargneScenario.Text = Geld(epargne) & " CHF"
        lblDisponibleScenario.Text = Geld(disponible) & " CHF"
        ' A negative available amount switches the label to a warm warning color, and its parent's
        ' background is tinted to match.
        lblDisponibleScenario.ForeColor = If(disponible < 0, Color.FromArgb(155, 65, 35), bleu)
        ' The parent is checked first because the label may not be placed in a container yet.
        If lblDisponibleScenario.Parent IsNot Nothing Then
            lblDisponibleScenario.Parent.BackColor = If(disponible < 0, Color.FromArgb(255, 243, 234), Color.FromArgb(239, 246, 254))
        End If
    End Sub

End Class
