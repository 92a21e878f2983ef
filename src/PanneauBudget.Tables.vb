' Builds the DataTable that the panel shows for the current rubrique, picking a builder by the
' rubrique's title. ConstruireTable sends four titles to their own builders and every other title
' to TableFiches. TableFiches reads the stored records for that title from depot and turns each
' one into a row of display text through TableResultats and NouvelleLigne. Extra columns whose
' names start with "__" hold ISO dates or raw numbers, so the default view can sort on them and
' the amounts are still there after formatting. When anglais is set, AnglaisColonne maps the
' French column names to English captions and leaves the data as it is.
Partial Public NotInheritable Class PanneauBudget
    Inherits UserControl

    ''' <summary>
    ''' Handles three titles by name: annual expenses, savings goals and shared expenses. Any other
    ''' title that reaches this method gets the scenario layout from Case Else.
    ''' </summary>
    Private Function TableFiches() As DataTable
        Select Case rubrique.Titre
            Case "Dépenses annuelles à prévoir"
                ' The visible columns hold formatted text. __EcheanceISO and __MontantNombre keep
                ' a sortable date key and the invariant-culture amount.
                Dim table = TableResultats("Dépense", "Catégorie", "Montant annuel", "À réserver / mois", "Échéance", "Délai", "Compte de réserve", "__EcheanceISO", "__MontantNombre")
                For Each fiche In depot.Lire(rubrique.Titre)
                    Dim vals = fiche.Valeurs
                    Dim montant = Nombre(Texte(vals, "Montant annuel"))
                    Dim echeance = Jour(Texte(vals, "Date d’échéance"))
                    ' A missing date, which Jour gives back as Date.MinValue, becomes
                    ' "9999-12-31". The yyyy-MM-dd text sorts in date order, so undated rows end
                    ' up last in the ascending sort below.
                    Dim echeanceIso = If(echeance = Date.MinValue, "9999-12-31", echeance.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture))
                    ' The pattern depends on anglais, while InvariantCulture fixes the separators,
                    ' so the display does not follow the machine's regional settings.
                    Dim echeanceTexte = If(echeance = Date.MinValue, L("Non précisée", "Not set"), echeance.ToString(If(anglais, "MM/dd/yyyy", "dd.MM.yyyy"), Globalization.CultureInfo.InvariantCulture))
                    Dim delai = L("Sans date", "No date")
                    If echeance <> Date.MinValue Then
                        ' The count compares the due day with today's date. For example, jours =
                        ' -2 shows "Overdue 2 d", 0 shows "Today" and 3 shows "In 3 d".
                        Dim jours = CInt((echeance.Date - Date.Today).TotalDays)
                        If jours < 0 Then
                            delai = L("Dépassée de ", "Overdue ") & Math.Abs(jours).ToString(Globalization.CultureInfo.InvariantCulture) & L(" j", " d")
                        ElseIf jours = 0 Then
                            delai = L("Aujourd'hui", "Today")
                        Else
                            delai = L("Dans ", "In ") & jours.ToString(Globalization.CultureInfo.InvariantCulture) & L(" j", " d")
                        End If
                    End If
                    ' The monthly reserve is the annual amount divided by 12 and rounded to cents,
                    ' with halves rounded away from zero. So 1000 gives 83.33 and 0.30 gives 0.03,
                    ' from 0.025.
                    NouvelleLigne(table, fiche.Id,
                        Texte(vals, "Dépense"),
                        Texte(vals, "Catégorie"),
                        Geld(montant),
                        Geld(Decimal.Round(montant / 12D, 2, MidpointRounding.AwayFromZero)),
                        echeanceTexte,
                        delai,
                        Texte(vals, "Compte de réserve"),
                        echeanceIso,
                        montant.ToString(Globalization.CultureInfo.InvariantCulture))
                Next
                ' Only the view is sorted. The rows stay in the order depot returned them.
                table.DefaultView.Sort = "[__EcheanceISO] ASC"
                Return table
            Case "Objectifs d’épargne"
                Dim table = TableResultats("Objectif", "Cible", "Épargné", "Restant", "Avancement (%)", "Versement / mois", "Date cible", "Délai", "Compte", "État", "__EcheanceISO", "__MontantNombre", "__EpargneNombre", "__RestantNombre", "__VersementNombre")
                For Each fiche In depot.Lire(rubrique.Titre)
                    Dim vals = fiche.Valeurs
                    Dim cible = Nombre(Texte(vals, "Montant cible"))
                    Dim epargne = Nombre(Texte(vals, "Montant déjà épargné"))
                    Dim versement = Nombre(Texte(vals, "Versement mensuel"))
                    ' Saving more than the target clamps the remainder to zero. A target of 5000
                    ' with 6000 saved gives 0, and the goal is marked reached.
                    Dim restant = Math.Max(0D, cible - epargne)
                    ' A target of zero or less gives 0 % so nothing divides by zero. Negative
                    ' savings count as 0 and the result is capped at 100. For example, 1500 saved
                    ' of 6000 gives 25.0.
                    Dim avancement = If(cible > 0D, Math.Min(100D, Math.Max(0D, epargne) / cible * 100D), 0D)
                    Dim echeance = Jour(Texte(vals, "Date cible"))
                    Dim echeanceIso = If(echeance = Date.MinValue, "9999-12-31", echeance.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture))
                    Dim echeanceTexte = If(echeance = Date.MinValue, L("Non précisée", "Not set"), echeance.ToString(If(anglais, "MM/dd/yyyy", "dd.MM.yyyy"), Globalization.CultureInfo.InvariantCulture))
                    Dim delai = L("Sans date", "No date")
                    Dim etat = L("Date à définir", "Date needed")
                    ' Reaching the target outranks any date. A goal that is not reached and has no
                    ' date keeps the default "Date needed" state.
                    If restant = 0D Then
                        etat = L("Atteint", "Reached")
                        delai = "—"
                    ElseIf echeance <> Date.MinValue Then
                        Dim jours = CInt((echeance.Date - Date.Today).TotalDays)
                        If jours < 0 Then
                            etat = L("En retard", "Past target date")
                            delai = L("Dépassée de ", "Overdue ") & Math.Abs(jours).ToString(Globalization.CultureInfo.InvariantCulture) & L(" j", " d")
                        Else
                            etat = L("En cours", "In progress")
                            delai = If(jours = 0, L("Aujourd'hui", "Today"),
                                L("Dans ", "In ") & jours.ToString(Globalization.CultureInfo.InvariantCulture) & L(" j", " d"))
                        End If
                    End If
                    ' Progress is formatted in the current culture. The hidden numeric columns use
                    ' InvariantCulture so they read back the same way everywhere.
                    NouvelleLigne(table, fiche.Id,
                        Texte(vals, "Nom de l’objectif"), Geld(cible), Geld(epargne), Geld(restant),
                        avancement.ToString("N1", Globalization.CultureInfo.CurrentCulture),
                        Geld(versement), echeanceTexte, delai, Texte(vals, "Compte d’épargne"), etat, echeanceIso,
                        cible.ToString(Globalization.CultureInfo.InvariantCulture), epargne.ToString(Globalization.CultureInfo.InvariantCulture),
                        restant.ToString(Globalization.CultureInfo.InvariantCulture), versement.ToString(Globalization.CultureInfo.InvariantCulture))
                Next
                table.DefaultView.Sort = "[__EcheanceISO] ASC"
                Return table
            Case "Dépenses partagées"
                ' Display columns for splitting one expense between two people. Only the captions'
                ' "(CHF)" labels tie it to a currency.
                Dim table = TableResultats("Dépense", "Montant", "Personne 1", "Personne 2", "Part 1 (CHF)", "Part 2 (CHF)",
                    "Payé 1 (CHF)", "Payé 2 (CHF)", "Reste part 1", "Reste part 2", "Non payé",
                    "Qui rembourse", "À rembourser à", "Déjà remboursé", "Reste à rembourser", "État")
                ' These internal columns keep the amounts as numbers, before they are formatted for display.
                For Each nom In {"__PartageMontant", "__PartagePaye", "__PartageNonPaye", "__PartageRemboursement"}
                    ' These columns are typed Decimal, so they sort and compare as numbers and not
                    ' as text.
                    table.Columns.Add(nom, GetType(Decimal))
                Next
                For Each fiche In depot.Lire(rubrique.Titre)
                    ' The dictionary is copied, so anything CalculerRemboursementPartage writes
                    ' into vals does not reach fiche.Valeurs.
                    Dim vals = New Dictionary(Of String, String)(fiche.Valeurs)
                    ' These placeholders stay in the row when the calculation throws or when
                    ' either paid-amount key is missing.
                    Dim nonPaye = L("À préciser", "To specify")
                    Dim payeL1 = L("À préciser", "To specify")
                    Dim payeL2 = L("À préciser", "To specify")
                    Dim reste1 = L("À préciser", "To specify")
                    Dim reste2 = L("À préciser", "To specify")
                    Dim quiRembourse = L("À préciser", "To specify")
                    Dim aRembourserA = L("À préciser", "To specify")
                    Dim dejaPaye = L("À préciser", "To specify")
                    Dim resteRembourser = L("À préciser", "To specify")
                    Dim etat = L("À vérifier", "Needs review")
                    ' Convert the visible money texts back to numbers for calculations.
                    Dim montantInterne = Nombre(Texte(vals, "Montant"))
                    ' These are read before the calculation runs, so __PartagePaye shows the
                    ' stored payments.
                    Dim paye1Interne = Nombre(Texte(vals, "Payé personne 1"))
                    Dim paye2Interne = Nombre(Texte(vals, "Payé personne 2"))
                    Dim payeTotalInterne = paye1Interne + paye2Interne
                    Dim nonPayeInterne = 0D
                    Dim rembourseInterne = 0D
                    ' The displayed part values are rounded to two decimals.
                    Dim part1Interne = Decimal.Round(montantInterne * Nombre(Texte(vals, "Part personne 1 (%)")) / 100D, 2, MidpointRounding.AwayFromZero)
                    Dim part2Interne = Nombre(Texte(vals, "Montant")) - part1Interne

                    ' Only InvalidOperationException is caught. It marks the row for correction.
                    ' Any other exception from the calculation propagates out of the method.
                    Try
                        CalculerRemboursementPartage(vals, False)
                        ' The detailed columns are filled only when both paid-amount keys exist
                        ' after the calculation.
                        If vals.ContainsKey("Payé personne 1") AndAlso vals.ContainsKey("Payé personne 2") Then
                            payeL1 = Geld(Nombre(Texte(vals, "Payé personne 1")))
                            payeL2 = Geld(Nombre(Texte(vals, "Payé personne 2")))
                            nonPaye = Geld(Nombre(Texte(vals, "Reste non payé")))
                            ' What a person still has to fund is their share minus what they paid,
                            ' floored at zero. A share of 60 with 80 paid gives 0.
                            reste1 = Geld(Math.Max(0D, part1Interne - Nombre(Texte(vals, "Payé personne 1"))))
                            reste2 = Geld(Math.Max(0D, part2Interne - Nombre(Texte(vals, "Payé personne 2"))))
                            Dim montantRembourse = Nombre(Texte(vals, "Remboursement à effectuer"))
                            ' The repayer and the payee are shown only when a repayment is due.
                            ' Otherwise the column reads "None".
                            quiRembourse = If(montantRembourse > 0D, Texte(vals, "Qui rembourse"), L("Aucun", "None"))
                            aRembourserA = If(montantRembourse > 0D, Texte(vals, "À rembourser à"), L("Aucun", "None"))
                            dejaPaye = Geld(Nombre(Texte(vals, "Déjà remboursé")))
                            resteRembourser = Geld(Nombre(Texte(vals, "Reste à rembourser")))
                            nonPayeInterne = Nombre(Texte(vals, "Reste non payé"))
                            rembourseInterne = Nombre(Texte(vals, "Reste à rembourser"))
                            ' Priority goes to money still owed to the vendor, then to a repayment
                            ' between the two people. Only when both are zero is the expense
                            ' settled.
                            etat = If(nonPayeInterne > 0D, L("À payer", "Vendor payment due"),
                                If(rembourseInterne > 0D, L("À rembourser", "Repayment due"), L("Soldée", "Settled")))
                        End If
                    Catch ex As InvalidOperationException
                        resteRembourser = L("À corriger", "Needs correction")
                        etat = L("À vérifier", "Needs review")
                    End Try
                    NouvelleLigne(table, fiche.Id, Texte(vals, "Dépense"), Geld(montantInterne), Texte(vals, "Personne 1"), Texte(vals, "Personne 2"),
                        Geld(part1Interne), Geld(part2Interne), payeL1, payeL2, reste1, reste2, nonPaye,
                        quiRembourse, aRembourserA, dejaPaye, resteRembourser, etat)
                    ' The row read back here is taken as the last one in the table, which is the
                    ' row NouvelleLigne has just added. The typed columns are filled in on that
                    ' row.
                    Dim ligneTable = table.Rows(table.Rows.Count - 1)
                    ligneTable("__PartageMontant") = montantInterne
                    ligneTable("__PartagePaye") = payeTotalInterne
                    ligneTable("__PartageNonPaye") = nonPayeInterne
                    ligneTable("__PartageRemboursement") = rembourseInterne
                Next
                Return table
            Case Else
                ' Scenario layout. Any title that no Case above matched ends up here.
                Dim table = TableResultats("Scénario", "Date d’application", "Revenus", "Loyer", "Assurances",
                    "Autres charges", "Dépenses", "Épargne", "Disponible")
                table.Columns.Add("__ScenarioRevenus", GetType(Decimal))
                table.Columns.Add("__ScenarioCharges", GetType(Decimal))
                table.Columns.Add("__ScenarioEpargne", GetType(Decimal))
                table.Columns.Add("__ScenarioDisponible", GetType(Decimal))
                For Each fiche In depot.Lire(rubrique.Titre)
                    Dim vals = fiche.Valeurs
                    Dim revenus = Nombre(Texte(vals, "Revenus mensuels"))
                    Dim loyer = Nombre(Texte(vals, "Loyer"))
                    Dim assurances = Nombre(Texte(vals, "Assurances"))
                    Dim autresDepenses = Nombre(Texte(vals, "Autres dépenses"))
                    ' Charges are rent plus insurance plus other costs. Disponible subtracts those
                    ' and the savings from income and may be negative. For example, 5000 − (1800 +
                    ' 400 + 1200) − 500 gives 1100.
                    Dim charges = loyer + assurances + autresDepenses
                    Dim epargne = Nombre(Texte(vals, "Épargne souhaitée"))
                    Dim disponible = revenus - charges - epargne
                    Dim dateApplication = Jour(Texte(vals, "Date d’application"))
                    ' A missing effective date shows a dash. It is not sorted on, so no
                    ' placeholder date is needed.
                    Dim dateAffichee = If(dateApplication = Date.MinValue, "—", dateApplication.ToString(If(anglais, "MM/dd/yyyy", "dd.MM.yyyy"), Globalization.CultureInfo.InvariantCulture))
                    NouvelleLigne(table, fiche.Id,
                        Texte(vals, "Nom du scénario"), dateAffichee, Geld(revenus), Geld(loyer), Geld(assurances),
                        Geld(autresDepenses), Geld(charges), Geld(epargne), Geld(disponible))
                    Dim ligneTable = table.Rows(table.Rows.Count - 1)
                    ligneTable("__ScenarioRevenus") = revenus
                    ligneTable("__ScenarioCharges") = charges
                    ligneTable("__ScenarioEpargne") = epargne
                    ligneTable("__ScenarioDisponible") = disponible
                Next
                ' Sorting the Decimal column puts the scenarios from the most to the least money
                ' available, in numeric order.
                table.DefaultView.Sort = "[__ScenarioDisponible] DESC"
                Return table
        End Select
    End Function

    ''' <summary>
    ''' Four titles have their own builders. Every other title, including unknown ones, goes through
    ''' TableFiches.
    ''' </summary>
    Private Function ConstruireTable() As DataTable
        Select Case rubrique.Titre
            Case "Mon budget mensuel"
                Return TableBudgetMensuel()
            Case "Budget annuel"
                Return TableBudgetAnnuel()
            Case "Calendrier"
                Return ListeCalendrier()
            Case "Prévisions de trésorerie"
                Return TablePrevisions()
            Case Else
                Return TableFiches()
        End Select
    End Function


    ' Présente les colonnes existantes en anglais ; les données restent inchangées.
    Private Function AnglaisColonne(nom As String) As String
        ' In French mode every name, hidden "__" columns included, is returned unchanged.
        If Not anglais Then Return nom
        ' The savings-goal "État" column is handled here because the general table below has no
        ' entry for "État".
        If rubrique.Titre = "Objectifs d’épargne" AndAlso nom = "État" Then Return "Status"
        ' Scenario captions are kept separate because the scenario columns differ in meaning from
        ' the general list, for example "Dépenses" here is total costs.
        If rubrique.Titre = "Scénarios de budget" Then
            ' The dictionary is rebuilt on each call. A name it does not contain is returned as it
            ' stands.
            Dim scenario As New Dictionary(Of String, String) From {
                {"Scénario", "Scenario"}, {"Date d’application", "Effective date"},
                {"Revenus", "Income"}, {"Loyer", "Rent"}, {"Assurances", "Insurance"},
                {"Autres charges", "Other costs"}, {"Dépenses", "Expenses"},
                {"Épargne", "Savings"}, {"Disponible", "Available"}
            }
            Dim traduit As String = Nothing
            Return If(scenario.TryGetValue(nom, traduit), traduit, nom)
        End If
        ' Shared expenses have their own wording, such as "Total amount" instead of "Amount" and
        ' "Repay to whom" instead of "Repay to". This map must be checked before the general one.
        If rubrique.Titre = "Dépenses partagées" Then
            Dim partage As New Dictionary(Of String, String) From {
                {"Dépense", "Expense"}, {"Montant", "Total amount"},
                {"Personne 1", "Person 1"}, {"Personne 2", "Person 2"},
                {"Part 1 (CHF)", "Person 1 share (CHF)"}, {"Part 2 (CHF)", "Person 2 share (CHF)"},
                {"Payé 1 (CHF)", "Paid to vendor by person 1"}, {"Payé 2 (CHF)", "Paid to vendor by person 2"},
                {"Reste part 1", "Person 1 still to fund"}, {"Reste part 2", "Person 2 still to fund"},
                {"Non payé", "Still due to vendor"},
                {"Qui rembourse", "Who repays"}, {"À rembourser à", "Repay to whom"},
                {"Déjà remboursé", "Already repaid"}, {"Reste à rembourser", "Repayment outstanding"},
                {"État", "Status"}
            }
            Dim traduit As String = Nothing
            Return If(partage.TryGetValue(nom, traduit), traduit, nom)
        End If
        ' General captions for the other views. Any name not found here, such as the "__" sorting
        ' columns, comes back in French.
        Dim traductions As New Dictionary(Of String, String) From {
            {"Catégorie", "Category"}, {"Mois", "Month"}, {"Année", "Year"},
            {"Prévu", "Planned"}, {"Dépensé", "Spent"}, {"Disponible", "Available"},
            {"Utilisé (%)", "Used (%)"}, {"Annuel prévu", "Annual budget"}, {"Annuel réel", "Actual annual"},
            {"Écart", "Difference"}, {"Date", "Date"}, {"Événement", "Event"}, {"Montant", "Amount"},
            {"Type", "Type"}, {"Statut", "Status"}, {"Solde de départ", "Opening balance"},
            {"Revenus prévus", "Expected income"}, {"Factures restantes", "Outstanding bills"},
            {"Solde prévu", "Forecast balance"}, {"Écart réserve", "Reserve difference"},
            {"Dépense", "Expense"}, {"Montant annuel", "Annual amount"}, {"À réserver / mois", "Monthly reserve"},
            {"Échéance", "Due date"}, {"Délai", "Time remaining"}, {"Compte de réserve", "Reserve account"},
            {"Objectif", "Goal"}, {"Cible", "Target"}, {"Épargné", "Saved"}, {"Manquant", "Remaining"},
            {"Restant", "Remaining"}, {"Avancement (%)", "Progress (%)"}, {"Versement / mois", "Monthly contribution"},
            {"Compte", "Account"}, {"Date cible", "Target date"}, {"Personne 1", "Person 1"}, {"Personne 2", "Person 2"},
            {"Remboursement", "Reimbursement"}, {"Payé par", "Paid by"}, {"Qui rembourse", "Who repays"},
            {"À rembourser à", "Repay to"}, {"Déjà remboursé", "Already repaid"}, {"Reste à rembourser", "Remaining to repay"},
            {"Scénario", "Scenario"}, {"Revenus", "Income"}, {"Dépenses", "Expenses"}, {"Épargne", "Savings"}
        }
        Dim traduction As String = Nothing
        Return If(traductions.TryGetValue(nom, traduction), traduction, nom)
    End Function

End Class
