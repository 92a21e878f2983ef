' Computes the budget panel's figures: actual monthly spending read straight from the bank SQLite
' file, open incomes and bills for a month, a monthly calendar, monthly and annual budget tables,
' and a cash-flow forecast. Rows come from depot.Lire by section title, and open amounts come from
' BanqueLocale.ResteFiche, opened on the same depot.Chemin file. The selected period drives every
' table. The forecast also reads the account, horizon and reserve controls, then writes its totals
' into fields and labels as a side effect.
Imports System.Globalization

Partial Public NotInheritable Class PanneauBudget
    Inherits UserControl

    ''' <summary>
    ''' Returns one calendar month's spending as a positive amount, optionally for a single
    ''' category; an empty category matches every category. The query sums negated negative amounts
    ''' and skips several kinds of rows: those flagged exclu_solde, those in a transfer group, those
    ''' with an entry in banque_annulations, and corrections. Amounts are stored in cents, so
    ''' movements of -1250 and -750 give 2000, returned as 20.00.
    ''' </summary>
    Private Function DepensesReelles(mois As Integer, annee As Integer, Optional categorie As String = "") As Decimal
        ' A new read-only, unpooled connection is opened on every call, so TableBudgetAnnuel opens
        ' twelve per budget row.
        Using connexion = New Microsoft.Data.Sqlite.SqliteConnection("Data Source=" & depot.Chemin & ";Mode=ReadOnly;Pooling=False")
            connexion.Open() : Using commande = connexion.CreateCommand()
                ' Dates are compared as yyyy-MM-dd text, which sorts the same way as calendar
                ' order. The window is half-open, from the first of the month up to, but
                ' excluding, the first of the next.
                commande.CommandText = "SELECT COALESCE(SUM(-m.montant),0) FROM banque_mouvements m WHERE m.date_operation >= $deb AND m.date_operation < $fin AND m.montant < 0 AND m.exclu_solde=0 AND m.groupe_transfert IS NULL AND ($categorie='' OR m.categorie=$categorie) AND NOT EXISTS (SELECT 1 FROM banque_annulations a WHERE a.original_id=m.id) AND m.source <> 'correction'"
                ' For month 12, AddMonths(1) rolls $fin to January 1 of the next year, so December
                ' needs no special case; New Date throws if mois is outside 1..12.
                Dim debut = New Date(annee, mois, 1) : commande.Parameters.AddWithValue("$deb", debut.ToString("yyyy-MM-dd")) : commande.Parameters.AddWithValue("$fin", debut.AddMonths(1).ToString("yyyy-MM-dd")) : commande.Parameters.AddWithValue("$categorie", categorie)
                Dim centimes = Convert.ToDecimal(commande.ExecuteScalar(), CultureInfo.InvariantCulture) : Return centimes / 100D
            End Using
        End Using
    End Function
    ' Un revenu entre dans le prévisionnel de sa date prévue jusqu’à ce qu’il soit soldé : un revenu recevable en retard reste attendu.
    Private Function RevenuPrevu(mois As Integer, annee As Integer, Optional inclureEnRetard As Boolean = False) As Decimal
        Dim total As Decimal = 0
        Using banque = New BanqueLocale(depot.Chemin)
            For Each ligne In depot.Lire("Tous mes revenus")
                Dim echeance = Jour(Texte(ligne.Valeurs, "Date prévue", "Date encaissée")) : Dim deb = New Date(annee, mois, 1)
                ' Only the target month counts, unless inclureEnRetard also admits every earlier
                ' date. If Jour yields Nothing (Date.MinValue), the row lies before any month and
                ' counts only in overdue mode.
                If echeance >= deb.AddMonths(1) OrElse (echeance < deb AndAlso Not inclureEnRetard) Then Continue For
                ' The remainder is clamped at zero so an over-received income cannot lower the
                ' total; remainders of 300 and -50 give 300.
                total += Math.Max(0D, banque.ResteFiche("Tous mes revenus", ligne.Id))
            Next
        End Using
        Return total
    End Function
    ' Une facture entre dans le prévisionnel de son échéance jusqu’à ce qu’elle soit soldée : une facture restée impayée
    ' reste due, même après sa date d’échéance. N’entrent que les factures ordinaires qui restent vraiment à payer.
    Private Function FacturesPrevues(mois As Integer, annee As Integer, Optional inclureEnRetard As Boolean = False) As Decimal
        Dim total As Decimal = 0
        Using banque = New BanqueLocale(depot.Chemin)
            ' Bills from all three sections are summed together, with the same date window as
            ' RevenuPrevu.
            For Each rubriqueFacture In {"Toutes mes factures", "Ajouter une facture", "Factures à payer"}
                For Each ligne In depot.Lire(rubriqueFacture)
                    Dim echeance = Jour(Texte(ligne.Valeurs, "Date d’échéance", "Date limite", "Échéance")) : Dim deb = New Date(annee, mois, 1)
                    If echeance >= deb.AddMonths(1) OrElse (echeance < deb AndAlso Not inclureEnRetard) Then Continue For
                    Dim statut = Texte(ligne.Valeurs, "Statut", "État")
                    ' A cancelled status, in French or English, drops the bill even if a remainder
                    ' is still recorded.
                    If statut.Equals("Annulé", StringComparison.OrdinalIgnoreCase) OrElse statut.Equals("Annulée", StringComparison.OrdinalIgnoreCase) OrElse statut.Equals("Cancelled", StringComparison.OrdinalIgnoreCase) Then Continue For
                    ' Unlike RevenuPrevu, the remainder is added without clamping, so a negative
                    ' remainder reduces the total.
                    total += banque.ResteFiche(rubriqueFacture, ligne.Id)
                Next
            Next
        End Using
        Return total
    End Function
    ''' <summary>
    ''' Lists everything dated in the month of periode: bills, incomes, tasks, budget events and
    ''' annual expenses. The hidden __DateISO column exists because the displayed short date (en-US
    ''' or fr-CH) does not sort chronologically as text.
    ''' </summary>
    Private Function ListeCalendrier() As DataTable
        Dim tableau = TableResultats("Date", "Événement", "Montant", "Type", "Statut", "Source", "__DateISO")
        Dim mois = New Date(periode.Value.Year, periode.Value.Month, 1), suivant = mois.AddMonths(1), culture = If(anglais, CultureInfo.GetCultureInfo("en-US"), CultureInfo.GetCultureInfo("fr-CH"))
        Using banque = New BanqueLocale(depot.Chemin)
            For Each rubriqueFacture In {"Toutes mes factures", "Ajouter une facture", "Factures à payer"}
                For Each ligne In depot.Lire(rubriqueFacture)
                    ' Here bills also accept "Date prévue", a field FacturesPrevues does not read.
                    Dim echeance = Jour(Texte(ligne.Valeurs, "Date d’échéance", "Date limite", "Échéance", "Date prévue")) : If echeance < mois OrElse echeance >= suivant Then Continue For
                    Dim statut = Texte(ligne.Valeurs, "Statut", "État"), reste = banque.ResteFiche(rubriqueFacture, ligne.Id), etat As String
                    ' Order matters. A cancelled status wins first. Next, a remainder of zero or
                    ' less, or a "Payé" status, marks the bill paid even if another field says
                    ' partial. Only then is "Partiellement payé" checked, and anything else is to
                    ' pay.
                    If statut.Equals("Annulé", StringComparison.OrdinalIgnoreCase) OrElse statut.Equals("Annulée", StringComparison.OrdinalIgnoreCase) Then etat = L("Annulée", "Cancelled") Else If reste <= 0D OrElse statut.Equals("Payé", StringComparison.OrdinalIgnoreCase) Then etat = L("Payée", "Paid") Else If statut.Equals("Partiellement payé", StringComparison.OrdinalIgnoreCase) Then etat = L("Partiellement payée", "Partially paid") Else etat = L("À payer", "To pay")
                    Dim libelleFacture = Texte(ligne.Valeurs, "Objet", "Objet du paiement", "Bénéficiaire")
                    ' A bill with no subject, purpose or payee gets a label built from its id,
                    ' such as "Bill #42".
                    If libelleFacture.Length = 0 Then libelleFacture = L("Facture", "Bill") & " #" & ligne.Id.ToString
                    ' Cancelled bills show 0. The test calls the same L as above, so it matches in
                    ' either language.
                    NouvelleLigne(tableau, ligne.Id, echeance.ToString("d", culture), libelleFacture, Geld(If(etat = L("Annulée", "Cancelled"), 0D, reste)), L("Facture", "Bill"), etat, rubriqueFacture, echeance.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))
                Next
            Next
            For Each ligne In depot.Lire("Tous mes revenus")
                Dim prevue = Jour(Texte(ligne.Valeurs, "Date prévue", "Date encaissée")) : If prevue < mois OrElse prevue >= suivant Then Continue For
                Dim montant = Nombre(Texte(ligne.Valeurs, "Montant net", "Montant brut")), reste = banque.ResteFiche("Tous mes revenus", ligne.Id)
                ' With an amount of 1000, a remainder of 0 gives received, 400 gives partly
                ' received, and 1000 gives expected. An income with amount 0 and remainder 0 shows
                ' as expected, since the amount is not positive and 0 is not below 0.
                Dim etat = If(reste <= 0D AndAlso montant > 0D, L("Encaissé", "Received"), If(reste < montant, L("Partiellement encaissé", "Partly received"), L("Prévu", "Expected")))
                NouvelleLigne(tableau, ligne.Id, prevue.ToString("d", culture), Texte(ligne.Valeurs, "Source du revenu", "Personne"), Geld(montant), L("Revenu", "Income"), etat, "Tous mes revenus", prevue.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))
            Next
        End Using
        ' Tasks carry no amount, and their status column shows the stored status untranslated.
        For Each ligne In depot.Lire("Accueil - Tâches")
            Dim echeance = Jour(Texte(ligne.Valeurs, "Date", "Date limite")) : If echeance < mois OrElse echeance >= suivant Then Continue For
            NouvelleLigne(tableau, ligne.Id, echeance.ToString("d", culture), Texte(ligne.Valeurs, "Tâche", "Libellé", "Titre"), "", L("Tâche", "Task"), Texte(ligne.Valeurs, "Statut", "État"), "Accueil - Tâches", echeance.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))
        Next
        For Each ligne In depot.Lire("Budget - Événements")
            Dim echeance = Jour(Texte(ligne.Valeurs, "Date")) : If echeance < mois OrElse echeance >= suivant Then Continue For
            NouvelleLigne(tableau, ligne.Id, echeance.ToString("d", culture), Texte(ligne.Valeurs, "Événement"), Geld(Nombre(Texte(ligne.Valeurs, "Montant"))), L("Événement", "Event"), L("Planifié", "Planned"), "Budget - Événements", echeance.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))
        Next
        For Each ligne In depot.Lire("Dépenses annuelles à prévoir")
            Dim echeance = Jour(Texte(ligne.Valeurs, "Date d’échéance")) : If echeance < mois OrElse echeance >= suivant Then Continue For
            NouvelleLigne(tableau, ligne.Id, echeance.ToString("d", culture), Texte(ligne.Valeurs, "Dépense"), Geld(Nombre(Texte(ligne.Valeurs, "Montant annuel"))), L("Prévision annuelle", "Annual plan"), L("Prévision", "Forecast"), "Dépenses annuelles à prévoir", echeance.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))
        Next
        ' The sort applies to DefaultView only; tableau.Rows keeps insertion order.
        tableau.DefaultView.Sort = "[__DateISO] ASC, [Événement] ASC"
        Return tableau
    End Function

    ''' <summary>
    ''' Gives one row per budget line whose month and year match periode. Months outside 1..12 or
    ''' years outside 1900..2100 are skipped before they can reach New Date in DepensesReelles.
    ''' </summary>
    Private Function TableBudgetMensuel() As DataTable
        Dim tableau = TableResultats("Catégorie", "Mois", "Année", "Prévu", "Dépensé", "Disponible", "Utilisé (%)")
        For Each ligne In depot.Lire(rubrique.Titre)
            Dim valeurs = ligne.Valeurs, mois = Convert.ToInt32(Nombre(Texte(valeurs, "Mois"))), annee = Convert.ToInt32(Nombre(Texte(valeurs, "Année")))
            If mois < 1 OrElse mois > 12 OrElse annee < 1900 OrElse annee > 2100 OrElse mois <> periode.Value.Month OrElse annee <> periode.Value.Year Then Continue For
            Dim prevu = Nombre(Texte(valeurs, "Budget prévu")), depense = DepensesReelles(mois, annee, Texte(valeurs, "Catégorie"))
            ' Available is planned minus spent and goes negative on overspending. For example,
            ' planned 500 and spent 125 give 25 percent used; a plan of 0 shows "—" to avoid
            ' dividing by zero.
            NouvelleLigne(tableau, ligne.Id, Texte(valeurs, "Catégorie"), mois.ToString, annee.ToString, Geld(prevu), Geld(depense), Geld(prevu - depense), If(prevu = 0, "—", Geld(100D * depense / prevu)))
        Next
        Return tableau
    End Function
    Private Function TableBudgetAnnuel() As DataTable
        Dim tableau = TableResultats("Catégorie", "Année", "Annuel prévu", "Annuel réel", "Écart")
        Dim colonnes = {"Janvier", "Février", "Mars", "Avril", "Mai", "Juin", "Juillet", "Août", "Septembre", "Octobre", "Novembre", "Décembre"}
        For Each ligne In depot.Lire(rubrique.Titre)
            Dim valeurs = ligne.Valeurs, annee = Convert.ToInt32(Nombre(Texte(valeurs, "Année"))) : If annee <> periode.Value.Year Then Continue For
            Dim prevu As Decimal = 0, reel As Decimal = 0
            ' The plan is the sum of the twelve month columns. The actual is twelve separate
            ' DepensesReelles calls for the row's category.
            For mois = 1 To 12 : prevu += Nombre(Texte(valeurs, colonnes(mois - 1))) : reel += DepensesReelles(mois, annee, Texte(valeurs, "Catégorie")) : Next
            ' The gap is plan minus actual, so a positive value means under budget.
            NouvelleLigne(tableau, ligne.Id, Texte(valeurs, "Catégorie"), annee.ToString, Geld(prevu), Geld(reel), Geld(prevu - reel))
        Next
        Return tableau
    End Function
    ' Détermine si un flux prévisionnel (revenu ou facture encore ouvert) est affecté au compte du prévisionnel.
    ' Un compte non identifié (id = 0) conserve l’ancien comportement : tous les flux en franc suisse.
    Private Function FluxAffecteAuCompte(valeurs As Dictionary(Of String, String), source As String, idCompte As Long, nomCompte As String) As Boolean
        If idCompte = 0 Then Return True
        ' Le compte d’un revenu se lit sur son compte de réception ; celui d’une facture autorisée ou ponctuelle sur son
        ' compte à débiter (ou son ancien champ « Compte bancaire »). Une facture à virement multiple ne porte pas de
        ' compte unique et n’entre dans aucun prévisionnel mensuel.
        Dim compte = If(source = "Tous mes revenus", Texte(valeurs, "Compte de réception"), Texte(valeurs, "Compte à débiter", "Compte bancaire"))
        If String.IsNullOrWhiteSpace(compte) Then Return False
        ' Trimming lets " 7 " match id 7. With idCompte 7 and nomCompte "Savings", the values "7",
        ' "savings" and "Savings (CHF)" all match, but "Savings (EUR)" does not.
        compte = compte.Trim()
        ' Un même compte peut être identifié par son identifiant ou par son nom, avec ou sans le suffixe de devise.
        Return String.Equals(compte, idCompte.ToString(CultureInfo.InvariantCulture), StringComparison.OrdinalIgnoreCase) _
            OrElse String.Equals(compte, nomCompte, StringComparison.OrdinalIgnoreCase) _
            OrElse String.Equals(compte, nomCompte & " (CHF)", StringComparison.OrdinalIgnoreCase)
    End Function
    ' Rassemble les revenus et factures encore ouverts affectés au compte du prévisionnel, datés avec leur reste à
    ' encaisser ou à payer.
    Private Function LireFluxPrevisions(banque As BanqueLocale, idCompte As Long, nomCompte As String) As List(Of FluxPrevision)
        Dim flux As New List(Of FluxPrevision)
        For Each rubriqueFlux In {"Toutes mes factures", "Ajouter une facture", "Factures à payer", "Tous mes revenus"}
            Dim estRevenu = rubriqueFlux = "Tous mes revenus"
            For Each ligne In depot.Lire(rubriqueFlux)
                Dim valeurs = ligne.Valeurs
                ' Only CHF flows enter the forecast; a row with no currency is taken as CHF.
                Dim devise = Texte(valeurs, "Devise") : If devise.Length > 0 AndAlso Not String.Equals(devise, "CHF", StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim statut = Texte(valeurs, "Statut", "État")
                If statut.Equals("Annulé", StringComparison.OrdinalIgnoreCase) OrElse statut.Equals("Annulée", StringComparison.OrdinalIgnoreCase) OrElse statut.Equals("Cancelled", StringComparison.OrdinalIgnoreCase) OrElse Not FluxAffecteAuCompte(valeurs, rubriqueFlux, idCompte, nomCompte) Then Continue For
                Dim echeance = If(estRevenu, Jour(Texte(valeurs, "Date prévue", "Date encaissée")), Jour(Texte(valeurs, "Date d’échéance", "Date limite", "Échéance", "Date prévue")))
                ' Rows without a usable date are dropped, since they fit no month.
                If echeance = Nothing Then Continue For
                Dim reste = banque.ResteFiche(rubriqueFlux, ligne.Id)
                ' Settled or overpaid rows are left out, so the list holds only open amounts.
                If reste > 0D Then flux.Add(New FluxPrevision(echeance, reste, estRevenu))
            Next
        Next
        Return flux
    End Function
    ''' <summary>
    ''' Projects the CHF balance month by month over the chosen horizon. It starts from the current
    ''' balance, adds open incomes and subtracts open bills according to their dates. The hidden
    ''' __SoldeNombre column keeps each projected balance as a Decimal beside the formatted text.
    ''' </summary>
    Private Function TablePrevisions() As DataTable
        Dim tableau = TableResultats("Mois", "Solde de départ", "Revenus prévus", "Factures restantes", "Solde prévu", "Écart réserve", "Statut")
        tableau.Columns.Add("__SoldeNombre", GetType(Decimal))
        ' Le compte choisi donne son solde de départ en franc suisse et restreint son propre flux prévisionnel ;
        ' le prévisionnel consolide tous les comptes actifs en franc suisse lorsque aucun compte n’est choisi.
        Dim idCompte As Long = 0, nomCompte As String = ""
        ' The bounds check leaves idCompte at 0, the consolidated view, when the selected entry
        ' has no matching id.
        If comptesPrevision.SelectedIndex >= 0 AndAlso comptesPrevision.SelectedIndex < identifiantsComptesPrevision.Count Then idCompte = identifiantsComptesPrevision(comptesPrevision.SelectedIndex)
        Dim solde As Decimal = 0 : Dim flux As New List(Of FluxPrevision)
        Using banque = New BanqueLocale(depot.Chemin)
            For Each compte As DataRow In banque.Comptes().Rows
                ' Inactive and non-CHF accounts never contribute, even when chosen.
                If Not String.Equals(Convert.ToString(compte("Devise")), "CHF", StringComparison.OrdinalIgnoreCase) OrElse Not String.Equals(Convert.ToString(compte("Actif")), "Oui", StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim idLigne = Convert.ToInt64(compte("ID"), CultureInfo.InvariantCulture)
                If idCompte > 0 AndAlso idLigne <> idCompte Then Continue For
                solde += Nombre(Convert.ToString(compte("Solde actuel")))
                ' The account name is captured here because LireFluxPrevisions matches flows by
                ' name as well as id, so that call must stay after this loop.
                If idCompte = idLigne Then nomCompte = Convert.ToString(compte("Compte"))
            Next
            flux = LireFluxPrevisions(banque, idCompte, nomCompte)
        End Using
        Dim debutPeriode = periode.Value.Date
        ' Le solde de départ intègre les flux antérieurs au premier mois pour rester cohérent avec le réel au 1er du mois.
        For Each passe In flux
            ' Open flows dated before the period start are folded into the opening balance. A
            ' balance of 5000 with an overdue bill of 800 and an overdue income of 300 starts at
            ' 4500.
            If passe.Echeance >= debutPeriode Then Continue For
            solde += If(passe.EstRevenu, passe.Montant, -passe.Montant)
        Next
        ' These totals are reset on each call, so the labels reflect this run only.
        montantDepartPrevision = solde : totalRevenusPrevision = 0D : totalFacturesPrevision = 0D
        Dim horizons = {3, 6, 12, 18, 24}, nombreMois = 12
        ' Indexes 0..4 map to 3, 6, 12, 18 or 24 months; with no selection, 12 months are
        ' projected.
        If horizonPrevision.SelectedIndex >= 0 Then nombreMois = horizons(horizonPrevision.SelectedIndex)
        Dim premier = New Date(debutPeriode.Year, debutPeriode.Month, 1)
        Dim culture = If(anglais, CultureInfo.GetCultureInfo("en-US"), CultureInfo.GetCultureInfo("fr-CH"))
        For compteur = 0 To nombreMois - 1
            ' The first month starts at debutPeriode, possibly mid-month, because earlier flows
            ' are already in the balance. Later months cover their full calendar month, and flows
            ' after the last month's end are never counted.
            Dim mois = premier.AddMonths(compteur), debut = If(compteur = 0, debutPeriode, mois), fin = mois.AddMonths(1)
            Dim revenus As Decimal = 0, factures As Decimal = 0
            For Each passe In flux
                If passe.Echeance < debut OrElse passe.Echeance >= fin Then Continue For
                If passe.EstRevenu Then revenus += passe.Montant Else factures += passe.Montant
            Next
            ' The balance carries over, so each month starts from the previous month's projected
            ' end.
            Dim soldeDepart = solde : solde += revenus - factures : totalRevenusPrevision += revenus : totalFacturesPrevision += factures
            ' A projected balance of 1200 with a reserve of 1500 gives a gap of -300 and the
            ' below-reserve status.
            Dim ecartReserve = solde - reservePrevision.Value, statutReserve = If(ecartReserve < 0, L("Sous la réserve", "Below reserve"), L("Réserve respectée", "Reserve maintained"))
            NouvelleLigne(tableau, 0L, mois.ToString("MMMM yyyy", culture), Geld(soldeDepart), Geld(revenus), Geld(factures), Geld(solde), Geld(ecartReserve), statutReserve) : tableau.Rows(tableau.Rows.Count - 1)("__SoldeNombre") = solde
        Next
        soldeFinalPrevision = solde
        lblSoldeDepartPrevision.Text = Geld(montantDepartPrevision) & " CHF"
        lblRevenusPrevision.Text = Geld(totalRevenusPrevision) & " CHF"
        lblFacturesPrevision.Text = Geld(totalFacturesPrevision) & " CHF"
        lblSoldeFinalPrevision.Text = Geld(soldeFinalPrevision) & " CHF"
        ' The alert checks only the final month, so an earlier dip below the reserve does not
        ' change the summary colours.
        Dim soldeAlerte = soldeFinalPrevision < reservePrevision.Value
        If lblSoldeFinalPrevision.Parent IsNot Nothing Then lblSoldeFinalPrevision.Parent.BackColor = If(soldeAlerte, Color.FromArgb(255, 242, 234), Color.FromArgb(239, 246, 254))
        lblSoldeFinalPrevision.ForeColor = If(soldeAlerte, Color.FromArgb(155, 65, 35), bleu)
        Return tableau
    End Function
End Class
