' Checks and completes a record's field values before it is saved, with rules chosen by the title
' of the current rubrique. ValiderValeurs switches on that title, rejects missing or out-of-range
' fields, and looks for duplicates among the records that depot returns for the same title. It
' skips the record whose Id equals the id argument, so editing a record never clashes with itself.
' For shared expenses it hands off to CalculerRemboursementPartage, which writes derived share and
' repayment fields; SaisiesPartageUniquement removes those same fields again. Each failure throws
' InvalidOperationException with a bilingual message built by L.
Imports System.Globalization
Imports System.IO.Compression
Imports System.Text.Json
Imports Microsoft.Data.Sqlite
Imports PDFtoImage
Imports ZXing
Imports ZXing.Common

Partial Public NotInheritable Class PanneauBudget
    Inherits UserControl

    ''' <summary>
    ''' Two budgets clash when their categories match ignoring case and their years match. For a
    ''' monthly budget the month must also match. The method returns at once for any other rubrique,
    ''' and it runs after ValiderValeurs has checked year and month.
    ''' </summary>
    Private Sub VerifierUnicite(valeurs As Dictionary(Of String, String), id As Long)
        ' Empêche de créer deux fois le même budget pour une même catégorie et une même période.
        If rubrique.Titre <> "Mon budget mensuel" AndAlso rubrique.Titre <> "Budget annuel" Then Return
        For Each autre In depot.Lire(rubrique.Titre)
            ' Skipping the record being edited lets it be saved again with unchanged category and
            ' period.
            If autre.Id = id Then Continue For
            If Texte(autre.Valeurs, "Catégorie").Equals(Texte(valeurs, "Catégorie"), StringComparison.OrdinalIgnoreCase) AndAlso
                CType(Nombre(Texte(autre.Valeurs, "Année")), Integer) = CType(Nombre(Texte(valeurs, "Année")), Integer) Then
                ' An annual budget has no month, so category and year alone decide the clash.
                If rubrique.Titre = "Budget annuel" OrElse CType(Nombre(Texte(autre.Valeurs, "Mois")), Integer) = CType(Nombre(Texte(valeurs, "Mois")), Integer) Then
                    Throw New InvalidOperationException(L("Budget déjà présent pour cette catégorie et cette période.", "A budget already exists for that category and period."))
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds a new dictionary from the input, so the caller's dictionary keeps its derived fields.
    ''' Removing a key that is absent does nothing, so records that never got these fields go
    ''' through unchanged.
    ''' </summary>
    Private Function SaisiesPartageUniquement(valeurs As Dictionary(Of String, String)) As Dictionary(Of String, String)
        ' Enlève les valeurs calculées automatiquement.
        Dim saisie As New Dictionary(Of String, String)(valeurs)
        For Each champ In {"Part CHF personne 1", "Part CHF personne 2", "Qui rembourse", "À rembourser à", "Reste à rembourser", "Remboursement à effectuer", "Reste non payé"}
            saisie.Remove(champ)
        Next
        Return saisie
    End Function

    ''' <summary>
    ''' Splits Montant between two people by their percentages, then works out who owes whom from
    ''' what each actually paid. When the paid fields are missing, exigerPaiements decides whether
    ''' that is an error or the method stops after computing the shares.
    ''' </summary>
    Private Sub CalculerRemboursementPartage(valeurs As Dictionary(Of String, String), exigerPaiements As Boolean)
        Dim personne1 = Texte(valeurs, "Personne 1")
        Dim personne2 = Texte(valeurs, "Personne 2")
        ' Names are compared ignoring case, so "Anna" and "anna" count as the same person.
        If String.IsNullOrWhiteSpace(personne1) OrElse String.IsNullOrWhiteSpace(personne2) OrElse personne1.Equals(personne2, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException(L("Indiquez deux personnes différentes.", "Enter two different people."))
        Dim montant = Nombre(Texte(valeurs, "Montant"))
        Dim part1 = Nombre(Texte(valeurs, "Part personne 1 (%)"))
        Dim part2 = Nombre(Texte(valeurs, "Part personne 2 (%)"))
        ' A tolerance of 0.01 allows percentages such as 33.33 + 66.66 (off by exactly 0.01) but
        ' rejects 33.3 + 66.6.
        If montant <= 0 OrElse part1 < 0 OrElse part2 < 0 OrElse Math.Abs(part1 + part2 - 100D) > 0.01D Then Throw New InvalidOperationException(L("Vérifiez le montant et les parts (total 100 %).", "Check amount and shares (total 100%)."))
        ' Only person 1's share is rounded; person 2 gets the remainder, so the two shares always
        ' add up to Montant exactly. Example: 100.01 at 50 % gives 50.005, rounded to 50.01,
        ' leaving 50.00 for person 2.
        Dim centimesPart1 = Decimal.Round(montant * part1 / 100D, 2, MidpointRounding.AwayFromZero)
        Dim centimesPart2 = montant - centimesPart1
        valeurs("Part CHF personne 1") = centimesPart1.ToString(CultureInfo.InvariantCulture)
        valeurs("Part CHF personne 2") = centimesPart2.ToString(CultureInfo.InvariantCulture)
        ' The derived fields are cleared first, so no stale result stays behind after the early
        ' return below or after an exception.
        valeurs("Qui rembourse") = ""
        valeurs("À rembourser à") = ""
        valeurs("Reste à rembourser") = ""
        valeurs("Remboursement à effectuer") = ""
        valeurs("Reste non payé") = ""

        ' Records without either paid key are legacy entries; with exigerPaiements False they keep
        ' only the computed shares.
        If Not valeurs.ContainsKey("Payé personne 1") OrElse Not valeurs.ContainsKey("Payé personne 2") Then
            If exigerPaiements Then Throw New InvalidOperationException(L("Ancienne dépense : renseignez les montants réellement payés par chaque personne.", "Legacy expense: enter the amounts actually paid by each person."))
            Return
        End If

        Dim paye1 = Nombre(Texte(valeurs, "Payé personne 1"))
        Dim paye2 = Nombre(Texte(valeurs, "Payé personne 2"))
        Dim dejaRembourse = Nombre(Texte(valeurs, "Déjà remboursé"))
        If paye1 < 0 OrElse paye2 < 0 OrElse dejaRembourse < 0 Then Throw New InvalidOperationException(L("Les montants doivent être positifs ou nuls.", "Amounts must be non-negative."))

        Dim totalPaye = paye1 + paye2
        ' Paying more than the expense is refused, and the message shows each payment and the
        ' excess.
        If totalPaye > montant Then
            Throw New InvalidOperationException(
                L("PAIEMENT AU BÉNÉFICIAIRE REFUSÉ : ", "BENEFICIARY PAYMENT REJECTED: ") &
                personne1 & " : " & paye1.ToString("N2", CultureInfo.CurrentCulture) & " CHF ; " &
                personne2 & " : " & paye2.ToString("N2", CultureInfo.CurrentCulture) & " CHF. " &
                L("Le total versé (", "The total paid (") & totalPaye.ToString("N2", CultureInfo.CurrentCulture) & L(" CHF) dépasse la dépense (", " CHF) exceeds the expense (") & montant.ToString("N2", CultureInfo.CurrentCulture) & " CHF). " & L("Dépassement : ", "Excess: ") & (totalPaye - montant).ToString("N2", CultureInfo.CurrentCulture) & " CHF.")
        End If

        ' Whatever is not yet paid to the beneficiary stays recorded even when no repayment is
        ' due.
        valeurs("Reste non payé") = (montant - totalPaye).ToString(CultureInfo.InvariantCulture)

        ' Each person's overpayment is what they paid beyond their own share. Since total paid is
        ' at most Montant and the shares sum to Montant, at most one of the two can be positive.
        ' Example: Montant 100 at 60/40, person 1 pays 100 and person 2 pays 0, so doitPersonne1 =
        ' 40, and person 2 repays 40 to person 1.
        Dim doitPersonne1 = Math.Max(0D, paye1 - centimesPart1)
        Dim doitPersonne2 = Math.Max(0D, paye2 - centimesPart2)
        ' With at most one positive value, Max simply picks the amount owed, or 0 when nobody
        ' overpaid.
        Dim remboursementEffectif = Math.Max(doitPersonne1, doitPersonne2)
        If doitPersonne1 > 0D Then
            valeurs("Qui rembourse") = personne2
            valeurs("À rembourser à") = personne1
        ElseIf doitPersonne2 > 0D Then
            valeurs("Qui rembourse") = personne1
            valeurs("À rembourser à") = personne2
        End If

        ' An amount already repaid that is larger than what is owed is refused. When nothing is
        ' owed, the message says so instead of naming a debtor.
        If dejaRembourse > remboursementEffectif Then
            Dim depassement = dejaRembourse - remboursementEffectif

            Dim rappelRemboursement As String
            If remboursementEffectif = 0D Then
                rappelRemboursement = L("Aucun remboursement entre personnes n'est dû. ", "No repayment between people is due. ")
            Else
                rappelRemboursement = Texte(valeurs, "Qui rembourse") & L(" doit au maximum ", " owes at most ") & remboursementEffectif.ToString("N2", CultureInfo.CurrentCulture) & L(" CHF à ", " CHF to ") & Texte(valeurs, "À rembourser à") & ". "
            End If

            Throw New InvalidOperationException(
                L("REMBOURSEMENT REFUSÉ. ", "REPAYMENT REJECTED. ") &
                rappelRemboursement &
                L("Montant déjà remboursé : ", "Amount already repaid: ") & dejaRembourse.ToString("N2", CultureInfo.CurrentCulture) & " CHF. " &
                L("Dépassement : ", "Excess: ") & depassement.ToString("N2", CultureInfo.CurrentCulture) & " CHF. " &
                L("Corrigez cette saisie avant d'enregistrer.", "Correct this entry before saving."))
        End If
        valeurs("Remboursement à effectuer") = remboursementEffectif.ToString(CultureInfo.InvariantCulture)
        ' The check above keeps this remainder at zero or more.
        valeurs("Reste à rembourser") = (remboursementEffectif - dejaRembourse).ToString(CultureInfo.InvariantCulture)
    End Sub

    ''' <summary>
    ''' Runs the checks for the current rubrique; in some cases it also writes computed values into
    ''' valeurs. Titles not listed here pass without any check.
    ''' </summary>
    Private Sub ValiderValeurs(valeurs As Dictionary(Of String, String), id As Long)
        ' Vérifie les champs obligatoires et la cohérence des valeurs selon la rubrique.
        Select Case rubrique.Titre
            Case "Mon budget mensuel", "Budget annuel"
                If Texte(valeurs, "Catégorie").Length = 0 Then Throw New InvalidOperationException(L("Catégorie obligatoire.", "Category is required."))
                Dim budgetAnnee = CType(Nombre(Texte(valeurs, "Année")), Integer)
                ' Year must be between 1900 and 2100 inclusive; month, for monthly budgets only,
                ' between 1 and 12.
                If budgetAnnee < 1900 OrElse budgetAnnee > 2100 Then Throw New InvalidOperationException(L("Année invalide.", "Invalid year."))
                If rubrique.Titre = "Mon budget mensuel" Then
                    Dim budgetMois = CType(Nombre(Texte(valeurs, "Mois")), Integer)
                    If budgetMois < 1 OrElse budgetMois > 12 Then Throw New InvalidOperationException(L("Mois entre 1 et 12 obligatoire.", "Month must be between 1 and 12."))
                End If
                ' Uniqueness is checked only after the category, year and month are known to be
                ' valid.
                VerifierUnicite(valeurs, id)
            ' Provision mensuelle is stored as the annual amount divided by 12, rounded to the
            ' cent with midpoints away from zero. Example: 1000 gives 83.333…, stored as 83.33.
            Case "Dépenses annuelles à prévoir"
                If Texte(valeurs, "Dépense").Length = 0 Then Throw New InvalidOperationException(L("Nom de la dépense obligatoire.", "Expense name is required."))
                If Texte(valeurs, "Catégorie").Length = 0 Then Throw New InvalidOperationException(L("Catégorie obligatoire.", "Category is required."))
                If Nombre(Texte(valeurs, "Montant annuel")) <= 0 Then Throw New InvalidOperationException(L("Montant annuel supérieur à zéro obligatoire.", "Annual amount must be positive."))
                Dim echeance = Jour(Texte(valeurs, "Date d’échéance"))
                ' Jour returning Date.MinValue is treated as an unreadable or missing date.
                If echeance = Date.MinValue Then Throw New InvalidOperationException(L("Une date d'échéance valide est obligatoire.", "A valid due date is required."))
                For Each autre In depot.Lire("Dépenses annuelles à prévoir")
                    If autre.Id = id Then Continue For
                    ' A duplicate needs the same name ignoring case and the same due date, so one
                    ' expense may recur at different due dates.
                    If Texte(autre.Valeurs, "Dépense").Equals(Texte(valeurs, "Dépense"), StringComparison.OrdinalIgnoreCase) AndAlso Jour(Texte(autre.Valeurs, "Date d’échéance")) = echeance Then Throw New InvalidOperationException(L("Cette dépense existe déjà à cette échéance. Changez la date ou modifiez la fiche existante.", "This expense already exists for that due date. Choose another date or edit the existing record."))
                Next
                ' La provision mensuelle est calculée et enregistrée dans la fiche.
                valeurs("Provision mensuelle") = Decimal.Round(Nombre(Texte(valeurs, "Montant annuel")) / 12D, 2, MidpointRounding.AwayFromZero).ToString(CultureInfo.InvariantCulture)
            Case "Objectifs d’épargne"
                If Texte(valeurs, "Nom de l’objectif").Length = 0 Then Throw New InvalidOperationException(L("Nom de l’objectif obligatoire.", "Goal name is required."))
                Dim cible = Nombre(Texte(valeurs, "Montant cible"))
                Dim deja = Nombre(Texte(valeurs, "Montant déjà épargné"))
                Dim mensuel = Nombre(Texte(valeurs, "Versement mensuel"))
                If cible <= 0 Then Throw New InvalidOperationException(L("Le montant cible doit être supérieur à zéro.", "Target amount must be positive."))
                If deja < 0 OrElse mensuel < 0 Then Throw New InvalidOperationException(L("Les montants épargnés et mensuels ne peuvent pas être négatifs.", "Saved and monthly amounts cannot be negative."))
                If Jour(Texte(valeurs, "Date cible")) = Date.MinValue Then Throw New InvalidOperationException(L("Une date cible valide est obligatoire.", "A valid target date is required."))
                For Each autre In depot.Lire("Objectifs d’épargne")
                    If autre.Id = id Then Continue For
                    ' Savings goals must have distinct names ignoring case, whatever their dates
                    ' or amounts.
                    If Texte(autre.Valeurs, "Nom de l’objectif").Equals(Texte(valeurs, "Nom de l’objectif"), StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException(L("Cet objectif existe déjà. Modifiez la fiche existante ou choisissez un nom distinct.", "This goal already exists. Edit its record or choose a distinct name."))
                Next
            Case "Dépenses partagées"
                If Texte(valeurs, "Dépense").Length = 0 Then Throw New InvalidOperationException(L("Libellé obligatoire.", "Description required."))
                If Nombre(Texte(valeurs, "Montant")) <= 0 Then Throw New InvalidOperationException(L("Montant positif obligatoire.", "Positive amount required."))
                Dim partPersonne1 = Nombre(Texte(valeurs, "Part personne 1 (%)"))
                Dim partPersonne2 = Nombre(Texte(valeurs, "Part personne 2 (%)"))
                ' The same share rule is checked again inside CalculerRemboursementPartage;
                ' failing here gives the more specific message.
                If partPersonne1 < 0 OrElse partPersonne2 < 0 OrElse Math.Abs(partPersonne1 + partPersonne2 - 100D) > 0.01D Then Throw New InvalidOperationException(L("Les deux parts doivent totaliser 100 %.", "Both shares must add up to 100%."))
                ' Passing True means any shared expense saved through this path must carry both
                ' paid amounts.
                CalculerRemboursementPartage(valeurs, True)
            Case "Scénarios de budget"
                Dim nomScenario = Texte(valeurs, "Nom du scénario")
                If nomScenario.Length = 0 Then Throw New InvalidOperationException(L("Nom du scénario obligatoire.", "Scenario name is required."))
                For Each autre In depot.Lire("Scénarios de budget")
                    If autre.Id = id Then Continue For
                    ' Scenario names are unique ignoring case; the effective date is checked only
                    ' after this.
                    If Texte(autre.Valeurs, "Nom du scénario").Equals(nomScenario, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException(L("Ce nom de scénario existe déjà. Choisissez un nom distinct.", "This scenario name already exists. Choose a different name."))
                Next
                If Jour(Texte(valeurs, "Date d’application")) = Date.MinValue Then Throw New InvalidOperationException(L("Indiquez une date d'application valide.", "Enter a valid effective date."))
        End Select
    End Sub

End Class
