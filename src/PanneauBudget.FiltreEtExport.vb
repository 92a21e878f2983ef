' Filters the budget grid's DataView from the search box and the section dropdowns, refreshes the
' section's summary labels and information line, and exports the visible rows to Excel or PDF.
' Filtrer rebuilds one RowFilter string and then reads the filtered view back, so every total
' covers exactly the rows on screen. Exporter skips the same helper columns as the search (ID,
' Source, the listed ISO and number columns, and the __Partage and __Scenario prefixes), so they
' are neither searched nor exported. Each section is recognised by comparing rubrique.Titre with
' its literal French title.
Imports System.Globalization

Partial Public NotInheritable Class PanneauBudget
    Inherits UserControl

    ''' <summary>
    ''' Builds the whole filter from scratch on each call, so no earlier condition survives. If the
    ''' grid is not bound to a DataView, nothing changes.
    ''' </summary>
    Private Sub Filtrer()

        Dim vue As DataView = TryCast(tableau.DataSource, DataView)

        If vue Is Nothing Then
            Return
        End If

        ' Escapes the search text so it is matched literally inside LIKE: quotes are doubled, and
        ' brackets, percent signs and asterisks are wrapped in brackets. For example, typing 50%
        ' gives LIKE '%50[%]%', which matches a literal percent sign.
        Dim texte As String = recherche.Text.Trim().Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")

        Dim conditions As New List(Of String)()

        If texte <> "" Then

            Dim recherches As New List(Of String)()

            For Each colonne As DataColumn In vue.Table.Columns

                ' This exclusion list must stay in step with the one in Exporter, so that
                ' searchable and exported columns stay the same.
                If colonne.ColumnName <> "ID" AndAlso
                   colonne.ColumnName <> "Source" AndAlso
                   colonne.ColumnName <> "__DateISO" AndAlso
                   colonne.ColumnName <> "__SoldeNombre" AndAlso
                   colonne.ColumnName <> "__EcheanceISO" AndAlso
                   colonne.ColumnName <> "__MontantNombre" AndAlso
                   colonne.ColumnName <> "__EpargneNombre" AndAlso
                   colonne.ColumnName <> "__RestantNombre" AndAlso
                   colonne.ColumnName <> "__VersementNombre" AndAlso
                   Not colonne.ColumnName.StartsWith("__Partage", StringComparison.Ordinal) AndAlso
                   Not colonne.ColumnName.StartsWith("__Scenario", StringComparison.Ordinal) Then

                    ' Each column is converted to text so that number and date columns can also be
                    ' matched. A closing bracket in the column name is doubled so the [ ] quoting
                    ' stays valid.
                    recherches.Add("Convert([" & colonne.ColumnName.Replace("]", "]]") & "], 'System.String') LIKE '%" & texte & "%'")

                End If

            Next

            If recherches.Count > 0 Then
                ' The OR group is wrapped in parentheses so that the section conditions added
                ' later are ANDed with the whole search rather than with its last term.
                conditions.Add("(" & String.Join(" OR ", recherches) & ")")
            End If

        End If

        If rubrique.Titre = "Dépenses partagées" Then

            ' Index 0 adds no condition, so all rows stay visible. The compared state texts go
            ' through L, so they must match the language the rows were filled in.
            Select Case filtreDepensesPartagees.SelectedIndex
                Case 1
                    conditions.Add("[__PartageNonPaye] > 0")
                Case 2
                    conditions.Add("[__PartageRemboursement] > 0")
                Case 3
                    conditions.Add("[État] = '" & L("Soldée", "Settled") & "'")
                Case 4
                    conditions.Add("[État] = '" & L("À vérifier", "Needs review") & "'")
            End Select

        End If


        If rubrique.Titre = "Calendrier" AndAlso jourCalendrierChoisi.HasValue Then
            ' The chosen day is written in the same invariant yyyy-MM-dd form as __DateISO, so
            ' plain string equality selects that day's rows.
            conditions.Add("[__DateISO] = '" & jourCalendrierChoisi.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "'")
        End If

        If rubrique.Titre = "Scénarios de budget" Then

            Select Case filtreScenarios.SelectedIndex
                Case 1
                    conditions.Add("[__ScenarioDisponible] >= 0")
                Case 2
                    conditions.Add("[__ScenarioDisponible] < 0")
            End Select


        End If

        If rubrique.Titre = "Dépenses annuelles à prévoir" Then

            ' Dates in fixed-width, year-first ISO form sort the same way as text and as dates, so
            ' the filter can compare them as strings.
            Dim aujourdHui As String = Date.Today.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            Dim sous90Jours As String = Date.Today.AddDays(90).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)

            Select Case filtreEcheancesAnnuelles.SelectedIndex
                Case 1
                    ' Case 1 keeps due dates from today onward except 9999-12-31. Case 2 keeps
                    ' today up to today plus 90 days, both ends included. Case 3 keeps only past
                    ' due dates.
                    conditions.Add("[__EcheanceISO] >= '" & aujourdHui & "' AND [__EcheanceISO] <> '9999-12-31'")
                Case 2
                    conditions.Add("[__EcheanceISO] >= '" & aujourdHui & "' AND [__EcheanceISO] <= '" & sous90Jours & "'")
                Case 3
                    conditions.Add("[__EcheanceISO] < '" & aujourdHui & "'")
            End Select

        End If


        If rubrique.Titre = "Objectifs d’épargne" Then

            Select Case filtreObjectifsEpargne.SelectedIndex
                Case 1
                    conditions.Add("[État] = '" & L("En cours", "In progress") & "'")
                Case 2
                    conditions.Add("[État] = '" & L("Atteint", "Reached") & "'")
                Case 3
                    conditions.Add("[État] = '" & L("En retard", "Past target date") & "'")
            End Select

        End If

        ' With no conditions, Join gives an empty string, which removes the filter and shows every
        ' row.
        vue.RowFilter = String.Join(" AND ", conditions)

        ' Runs after the filter is set, so the summary indicators read only the visible rows.
        ActualiserIndicateursResume(vue)

        If rubrique.Titre = "Scénarios de budget" Then
            AfficherIndicateursScenario()
        End If

        If rubrique.Titre = "Dépenses partagées" Then

            Dim total As Decimal = 0D
            Dim paye As Decimal = 0D
            Dim nonPaye As Decimal = 0D
            Dim aRembourser As Decimal = 0D

            ' Iterating the DataView visits only rows that pass RowFilter, so the four totals
            ' follow the current search and dropdown.
            For Each ligne As DataRowView In vue

                total += Convert.ToDecimal(ligne("__PartageMontant"), CultureInfo.InvariantCulture)
                paye += Convert.ToDecimal(ligne("__PartagePaye"), CultureInfo.InvariantCulture)
                nonPaye += Convert.ToDecimal(ligne("__PartageNonPaye"), CultureInfo.InvariantCulture)
                aRembourser += Convert.ToDecimal(ligne("__PartageRemboursement"), CultureInfo.InvariantCulture)

            Next

            lblPartageTotal.Text = Geld(total) & " CHF"
            lblPartagePaye.Text = Geld(paye) & " CHF"
            lblPartageNonPaye.Text = Geld(nonPaye) & " CHF"
            lblPartageRemboursement.Text = Geld(aRembourser) & " CHF"

        End If

        If rubrique.Titre = "Objectifs d’épargne" Then

            Dim budget As Decimal = 0D
            Dim deja As Decimal = 0D
            Dim reste As Decimal = 0D
            Dim verse As Decimal = 0D

            For Each ligne As DataRowView In vue
                budget += Nombre(Convert.ToString(ligne("__MontantNombre")))
                deja += Nombre(Convert.ToString(ligne("__EpargneNombre")))
                reste += Nombre(Convert.ToString(ligne("__RestantNombre")))
                verse += Nombre(Convert.ToString(ligne("__VersementNombre")))
            Next

            lblCiblesEpargne.Text = Geld(budget) & " CHF"
            lblDejaEpargne.Text = Geld(deja) & " CHF"
            lblResteEpargne.Text = Geld(reste) & " CHF"
            lblVersementsEpargne.Text = Geld(verse) & " CHF"

        End If

        If rubrique.Titre = "Dépenses annuelles à prévoir" Then

            Dim coutTotal As Decimal = 0D
            Dim provisionMensuelle As Decimal = 0D
            Dim sur90Jours As Decimal = 0D
            Dim depassementsBudget As Decimal = 0D
            Dim aujourdHui As String = Date.Today.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            Dim sous90Jours As String = Date.Today.AddDays(90).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)

            For Each ligne As DataRowView In vue
                Dim montant As Decimal = Nombre(Convert.ToString(ligne("__MontantNombre")))
                Dim echeance As String = Convert.ToString(ligne("__EcheanceISO"))
                coutTotal += montant
                ' Each row's twelfth is rounded to cents before summing, with midpoints rounded
                ' away from zero. For example, 100 gives 8.33 and 0.06 gives 0.005, which rounds
                ' to 0.01. The total can therefore differ from rounding the annual sum once.
                provisionMensuelle += Math.Round(montant / 12D, 2, MidpointRounding.AwayFromZero)
                ' The two tests use the same ISO bounds as filter case 2. A row lands in the
                ' 90-day total or the overdue total, never both, because its date is either on or
                ' after today or before it.
                If String.CompareOrdinal(echeance, aujourdHui) >= 0 AndAlso String.CompareOrdinal(echeance, sous90Jours) <= 0 Then sur90Jours += montant
                If String.CompareOrdinal(echeance, aujourdHui) < 0 Then depassementsBudget += montant
            Next

            lblCoutAnnuel.Text = Geld(coutTotal) & " CHF"
            lblProvisionAnnuelle.Text = Geld(provisionMensuelle) & " CHF"
            lblMontantProche.Text = Geld(sur90Jours) & " CHF"
            lblMontantDepasse.Text = Geld(depassementsBudget) & " CHF"
            ' The card behind the overdue amount turns warm when anything is overdue and pale blue
            ' otherwise. The Parent check avoids touching a label that is not yet placed in a
            ' container.
            If lblMontantDepasse.Parent IsNot Nothing Then
                lblMontantDepasse.Parent.BackColor = If(depassementsBudget > 0D, Color.FromArgb(255, 243, 234), Color.FromArgb(239, 246, 254))
            End If
            lblMontantDepasse.ForeColor = If(depassementsBudget > 0D, Color.FromArgb(155, 65, 35), bleu)

        End If

        ' The selected-day suffix is used only by the default branch below, which is where the
        ' calendar section ends up.
        Dim contexte As String = ""

        If rubrique.Titre = "Calendrier" AndAlso jourCalendrierChoisi.HasValue Then
            ' The short date pattern follows en-US or fr-CH to match the interface language.
            contexte = "   ·   " & L("Jour sélectionné : ", "Selected day: ") & jourCalendrierChoisi.Value.ToString("d", If(anglais, CultureInfo.GetCultureInfo("en-US"), CultureInfo.GetCultureInfo("fr-CH")))
        End If

        If rubrique.Titre = "Scénarios de budget" Then
            information.Text = L("Scénarios affichés : ", "Scenarios shown: ") & vue.Count.ToString() &
                               L("  ·  Les quatre cadres reflètent uniquement la ligne sélectionnée ; simulation sans effet bancaire.", "  ·  The four indicators refer only to the selected row; simulations do not change bank accounts.")
        ElseIf rubrique.Titre = "Dépenses partagées" Then
            information.Text = L("Dépenses affichées : ", "Shared expenses shown: ") & vue.Count.ToString() &
                               L("  ·  Suivi local des paiements aux bénéficiaires et remboursements ; aucun débit bancaire automatique.", "  ·  Local tracking of vendor payments and repayments; no automatic bank debit.")
        ElseIf rubrique.Titre = "Objectifs d’épargne" Then
            information.Text = L("Objectifs affichés : ", "Goals shown: ") & vue.Count.ToString() &
                               L("  ·  Les sommes déclarées et versements mensuels sont indicatifs ; aucun argent n'est transféré automatiquement.", "  ·  Saved amounts and monthly contributions are tracked only; no money is transferred automatically.")
        ElseIf rubrique.Titre = "Dépenses annuelles à prévoir" Then
            information.Text = L("Dépenses affichées : ", "Expenses shown: ") & vue.Count.ToString() &
                               L("  ·  Provision mensuelle = coût / 12, non épargnée automatiquement. Aucune écriture bancaire.", "  ·  Monthly reserve = cost / 12; no automatic savings or bank entries.")
        ElseIf rubrique.Titre = "Prévisions de trésorerie" Then
            ' The forecast section shows fixed explanatory text instead of a row count.
            information.Text = L("Projection indicative en CHF · Aucune écriture bancaire.", "Indicative CHF forecast · No banking entries.") & Environment.NewLine &
                               L("Fiches sans date et échéances futures non générées exclues ; pour un compte seul, fiches sans compte exclues.", "Undated and not-yet-created future entries excluded; unassigned entries excluded for individual accounts.")
        Else
            information.Text = L("Lignes affichées : ", "Displayed records: ") & vue.Count.ToString() & contexte &
                               "   ·   " & L("Les prévisions ne déplacent aucun argent.", "Forecasts do not move money.")
        End If
    End Sub


    ''' <summary>
    ''' Returns the French title unless English is active. The English title is looked up by the
    ''' section's position in titres, and an unknown title falls back to the French one.
    ''' </summary>
    Private Function TitrePourExport() As String
        If Not anglais Then Return rubrique.Titre
        Dim index As Integer = titres.IndexOf(rubrique.Titre)
        ' These names are matched by position, so their order must follow titres exactly.
        Dim traduits() = {"Monthly budget", "Annual budget", "Calendar", "Cash-flow forecast", "Annual expenses to plan", "Savings goals", "Shared expenses", "Budget scenarios"}
        Return If(index >= 0, traduits(index), rubrique.Titre)
    End Function

    ''' <summary>
    ''' Captures the filtered, sorted rows as text before the save dialog opens, using the same
    ''' column exclusions as the search. Cancelling the dialog writes nothing.
    ''' </summary>
    Private Sub Exporter(excel As Boolean)
        Dim vue As DataView = TryCast(tableau.DataSource, DataView)
        If vue Is Nothing Then Return

        Dim colonnes As New List(Of String)()
        For Each colonne As DataColumn In vue.Table.Columns
            If colonne.ColumnName <> "ID" AndAlso colonne.ColumnName <> "Source" AndAlso
                   colonne.ColumnName <> "__DateISO" AndAlso
                   colonne.ColumnName <> "__SoldeNombre" AndAlso colonne.ColumnName <> "__EcheanceISO" AndAlso colonne.ColumnName <> "__MontantNombre" AndAlso
                   colonne.ColumnName <> "__EpargneNombre" AndAlso colonne.ColumnName <> "__RestantNombre" AndAlso colonne.ColumnName <> "__VersementNombre" AndAlso
                   Not colonne.ColumnName.StartsWith("__Partage", StringComparison.Ordinal) AndAlso
                   Not colonne.ColumnName.StartsWith("__Scenario", StringComparison.Ordinal) Then colonnes.Add(colonne.ColumnName)
        Next

        Dim lignes As New List(Of List(Of String))()
        For Each ligne As DataRowView In vue
            Dim valeurs As New List(Of String)()
            For Each colonne As String In colonnes
                ' Values are read by their original column names. Convert.ToString turns DBNull
                ' into an empty string, so blank cells export as empty text.
                valeurs.Add(Convert.ToString(ligne(colonne)))
            Next
            lignes.Add(valeurs)
        Next

        Using dialogue As New SaveFileDialog()
            ' The dialog title translates through Traductions, while the document title comes from
            ' TitrePourExport.
            dialogue.Title = If(excel, "Excel", "PDF") & " — " & If(anglais, New Traductions().T(rubrique.Titre, "en"), rubrique.Titre)
            dialogue.Filter = If(excel, "Excel (*.xlsx)|*.xlsx", "PDF (*.pdf)|*.pdf")
            ' The timestamp in the file name keeps repeated exports from proposing the same name.
            dialogue.FileName = "PaiementsPro_Budget_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & If(excel, ".xlsx", ".pdf")
            If dialogue.ShowDialog(FindForm()) <> DialogResult.OK Then Return
            If excel Then
                ' Only the header names are passed through AnglaisColonne. The cell values keep
                ' the text already shown in the grid.
                RapportsBureautiques.CreerExcel(dialogue.FileName, TitrePourExport(), colonnes.Select(Function(c) AnglaisColonne(c)).ToList(), lignes, anglais)
            Else
                RapportsBureautiques.CreerPdf(dialogue.FileName, TitrePourExport(), colonnes.Select(Function(c) AnglaisColonne(c)).ToList(), lignes, anglais)
            End If
            MessageBox.Show(L("Export enregistré : ", "Export saved: ") & dialogue.FileName, "Paiements Pro")
        End Using
    End Sub

    ''' <summary>
    ''' Holds one expected cash movement for the forecast: its due date, the amount still due and
    ''' whether it is income.
    ''' </summary>
    Private NotInheritable Class FluxPrevision
        Public Property Echeance As Date
        Public Property Montant As Decimal
        Public Property EstRevenu As Boolean

        Public Sub New(datePrevue As Date, montantRestant As Decimal, revenu As Boolean)
            ' A past due date is moved to today, so overdue amounts count as due now. For example,
            ' a date three days ago becomes today, while a future date is kept.
            Echeance = If(datePrevue < Date.Today, Date.Today, datePrevue)
            Montant = montantRestant
            EstRevenu = revenu
        End Sub
    End Class


End Class
