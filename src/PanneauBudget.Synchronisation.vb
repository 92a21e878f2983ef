' Keeps the panel's annual budget records and monthly budget records in step, and handles
' selecting, editing, deleting and duplicating the row under the grid cursor. A monthly record
' belongs to the annual record with the same year and category. That annual record's month column,
' indexed by month minus one in NomsMoisBudget, mirrors the monthly "Budget prévu" amount. Each
' synchronising method reads current records from depot, collects MutationBudget entries, and
' passes the whole list to AppliquerMutationsBudgets in one final call, so a method that throws or
' returns early writes nothing. Annual records built by the code carry MarqueAutoBudget = "1",
' which lets later deletions drop them once their last monthly record is gone.
Option Strict On

Partial Public NotInheritable Class PanneauBudget
    Inherits UserControl




    ''' <summary>
    ''' Returns Nothing when there is no current row, no "ID" column, an ID that is not a number, or
    ''' an ID of zero or less. Otherwise the record is looked up again in depot under the current
    ''' rubrique, so callers get the stored values rather than what the grid cells show.
    ''' </summary>
    Private Function Selection() As FicheLocale
        If tableau.CurrentRow Is Nothing OrElse Not tableau.Columns.Contains("ID") Then Return Nothing
        Dim id As Long
        If Not Long.TryParse(Convert.ToString(tableau.CurrentRow.Cells("ID").Value), id) OrElse id <= 0 Then Return Nothing
        Return depot.Lire(rubrique.Titre).FirstOrDefault(Function(f) f.Id = id)
    End Function

    ''' <summary>
    ''' Passes the selected record and no preset values to Editer. Dupliquer does the reverse: it
    ''' passes preset values and no record.
    ''' </summary>
    Private Sub Modifier()
        Dim f = Selection()
        If f Is Nothing Then Throw New InvalidOperationException(L("Sélectionnez une ligne.", "Select a row."))
        Editer(f, Nothing)
    End Sub


    ''' <summary>
    ''' Builds the key that links the annual and monthly records of one class. Year 2030 with
    ''' category " Loyer " gives "2030|Loyer". The category is trimmed, and every dictionary or
    ''' comparison using these keys ignores case, so "loyer" and "Loyer" fall into the same class.
    ''' </summary>
    Private Shared Function CleAnnuelle(annee As Integer, categorie As String) As String
        Return annee.ToString(Globalization.CultureInfo.InvariantCulture) & "|" & categorie.Trim()
    End Function

    ''' <summary>
    ''' Extends the annual key with the month. Year 2030, category "Loyer" and month 4 give
    ''' "2030|Loyer|4", which identifies a single monthly cell.
    ''' </summary>
    Private Shared Function CleMensuelle(annee As Integer, categorie As String, mois As Integer) As String
        Return CleAnnuelle(annee, categorie) & "|" & mois.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Every month column starts at "0". The marker set to "1" is what SupprimerBudgetSynchronise
    ''' and EnregistrerBudgetSynchronise test before removing an annual record left with no monthly
    ''' records.
    ''' </summary>
    Private Shared Function NouveauBudgetAnnuel(annee As Integer, categorie As String) As Dictionary(Of String, String)
        Dim valeurs As New Dictionary(Of String, String) From {
            {"Année", annee.ToString(Globalization.CultureInfo.InvariantCulture)},
            {"Catégorie", categorie},
            {MarqueAutoBudget, "1"}
        }
        For Each nom In NomsMoisBudget
            valeurs(nom) = "0"
        Next
        Return valeurs
    End Function

    ''' <summary>
    ''' A record is only synchronised when its year lies in 1900 to 2100 and its category is
    ''' non-empty. Records failing this test are skipped by the reconciliation and never get a key.
    ''' </summary>
    Private Shared Function EstAnneeValide(v As Dictionary(Of String, String)) As Boolean
        Dim annee = Convert.ToInt32(Nombre(Texte(v, "Année")))
        Return annee >= 1900 AndAlso annee <= 2100 AndAlso Texte(v, "Catégorie").Length > 0
    End Function

    ''' <summary>
    ''' Adds a month range check of 1 to 12 on top of the annual check, so month minus one is always
    ''' a usable index into NomsMoisBudget.
    ''' </summary>
    Private Shared Function EstMoisValide(v As Dictionary(Of String, String)) As Boolean
        Dim mois = Convert.ToInt32(Nombre(Texte(v, "Mois")))
        Return EstAnneeValide(v) AndAlso mois >= 1 AndAlso mois <= 12
    End Function

    ''' <summary>
    ''' Rebuilds consistency across all stored budgets in three passes: index the records, align
    ''' each annual record with its monthly records, then create annual records for monthly records
    ''' that have none. When several records share a key, only the first one read is used as the
    ''' reference; the others are neither changed nor deleted.
    ''' </summary>
    Private Sub ReconcilierBudgetsExistants()
        Dim annuels = depot.Lire("Budget annuel")
        Dim mensuels = depot.Lire("Mon budget mensuel")
        Dim premierAnnuelParCle As New Dictionary(Of String, FicheLocale)(StringComparer.OrdinalIgnoreCase)
        Dim premierMensuelParCle As New Dictionary(Of String, FicheLocale)(StringComparer.OrdinalIgnoreCase)

        ' The first valid annual record seen for each year and category becomes the only one the
        ' later passes edit.
        For Each budgetAnnuel In annuels
            If EstAnneeValide(budgetAnnuel.Valeurs) Then
                Dim cle = CleAnnuelle(Convert.ToInt32(Nombre(Texte(budgetAnnuel.Valeurs, "Année"))), Texte(budgetAnnuel.Valeurs, "Catégorie"))
                If Not premierAnnuelParCle.ContainsKey(cle) Then premierAnnuelParCle.Add(cle, budgetAnnuel)
            End If
        Next

        For Each budget In mensuels
            If EstMoisValide(budget.Valeurs) Then
                Dim cle = CleMensuelle(Convert.ToInt32(Nombre(Texte(budget.Valeurs, "Année"))), Texte(budget.Valeurs, "Catégorie"), Convert.ToInt32(Nombre(Texte(budget.Valeurs, "Mois"))))
                If Not premierMensuelParCle.ContainsKey(cle) Then premierMensuelParCle.Add(cle, budget)
            End If
        Next

        ' All changes are gathered here and applied together at the end.
        Dim mutations As New List(Of BaseLocale.MutationBudget)

        ' Chaque fiche annuelle est reconstruite depuis les fiches mensuelles existantes.
        ' Un mois absent est créé ; un mois déjà présent est corrigé ; un montant incorrect est remis à jour.
        For Each budgetAnnuel In annuels
            If EstAnneeValide(budgetAnnuel.Valeurs) Then
                Dim cle = CleAnnuelle(Convert.ToInt32(Nombre(Texte(budgetAnnuel.Valeurs, "Année"))), Texte(budgetAnnuel.Valeurs, "Catégorie"))
                ' The lookup cannot fail, because the first pass added a key for every valid
                ' annual record. Comparing Ids lets only the reference record through.
                If premierAnnuelParCle(cle).Id = budgetAnnuel.Id Then
                    Dim annee = Convert.ToInt32(Nombre(Texte(budgetAnnuel.Valeurs, "Année")))
                    Dim categorie = Texte(budgetAnnuel.Valeurs, "Catégorie")
                    Dim valeursCorrigees As New Dictionary(Of String, String)(budgetAnnuel.Valeurs)
                    Dim annuelModifie = False
                    For mois = 1 To 12
                        Dim cleMois = CleMensuelle(annee, categorie, mois)
                        Dim mensuelExistant As FicheLocale = Nothing
                        ' The monthly amount is authoritative. If the monthly record holds 150 and
                        ' the annual column holds 100, the column is rewritten to 150 and the
                        ' annual record is queued once, after all twelve months are checked.
                        If premierMensuelParCle.TryGetValue(cleMois, mensuelExistant) Then
                            Dim montantAttendu = Nombre(Texte(mensuelExistant.Valeurs, "Budget prévu"))
                            If Nombre(Texte(valeursCorrigees, NomsMoisBudget(mois - 1))) <> montantAttendu Then
                                valeursCorrigees(NomsMoisBudget(mois - 1)) = montantAttendu.ToString(Globalization.CultureInfo.InvariantCulture)
                                annuelModifie = True
                            End If
                        Else
                            Dim montantPresent = Nombre(Texte(valeursCorrigees, NomsMoisBudget(mois - 1)))
                            ' A zero column with no monthly record stays as it is. Only non-zero
                            ' amounts produce a new monthly record, queued with Id 0 as a new
                            ' record.
                            If montantPresent <> 0D Then
                                Dim nouveauMensuel As New Dictionary(Of String, String) From {
                                    {"Mois", mois.ToString(Globalization.CultureInfo.InvariantCulture)},
                                    {"Année", annee.ToString(Globalization.CultureInfo.InvariantCulture)},
                                    {"Catégorie", categorie},
                                    {"Budget prévu", montantPresent.ToString(Globalization.CultureInfo.InvariantCulture)},
                                    {"Notes", String.Empty}
                                }
                                mutations.Add(New BaseLocale.MutationBudget("Mon budget mensuel", nouveauMensuel, 0L, False))
                            End If
                        End If
                    Next
                    If annuelModifie Then mutations.Add(New BaseLocale.MutationBudget("Budget annuel", valeursCorrigees, budgetAnnuel.Id, False))
                End If
            End If
        Next

        ' Les mois orphelins récupèrent leur fiche annuelle.
        Dim annuelsCrees As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
        ' Each valid monthly record is visited here, not only the first per key. For a class with
        ' no annual record, every such record writes its amount into the month column of a single
        ' new auto-marked annual record, so a later record for the same month overwrites an
        ' earlier one.
        For Each budget In mensuels
            If EstMoisValide(budget.Valeurs) Then
                Dim annee = Convert.ToInt32(Nombre(Texte(budget.Valeurs, "Année")))
                Dim mois = Convert.ToInt32(Nombre(Texte(budget.Valeurs, "Mois")))
                Dim categorie = Texte(budget.Valeurs, "Catégorie")
                Dim cleAnnee = CleAnnuelle(annee, categorie)
                If Not premierAnnuelParCle.ContainsKey(cleAnnee) Then
                    If Not annuelsCrees.ContainsKey(cleAnnee) Then annuelsCrees.Add(cleAnnee, NouveauBudgetAnnuel(annee, categorie))
                    annuelsCrees(cleAnnee)(NomsMoisBudget(mois - 1)) = Nombre(Texte(budget.Valeurs, "Budget prévu")).ToString(Globalization.CultureInfo.InvariantCulture)
                End If
            End If
        Next
        For Each nouveauAnnuel In annuelsCrees.Values
            mutations.Add(New BaseLocale.MutationBudget("Budget annuel", nouveauAnnuel, 0L, False))
        Next

        depot.AppliquerMutationsBudgets(mutations)
    End Sub

    ''' <summary>
    ''' Saves one record of the current rubrique and applies the matching change to the other budget
    ''' table. fiche is the record being edited, or Nothing for a new record. In that case the Id is
    ''' 0 and no old position needs clearing.
    ''' </summary>
    Private Sub EnregistrerBudgetSynchronise(valeurs As Dictionary(Of String, String), fiche As FicheLocale)
        Dim id = If(fiche Is Nothing, 0L, fiche.Id)
        Dim mutations As New List(Of BaseLocale.MutationBudget)

        If rubrique.Titre = "Mon budget mensuel" Then
            Dim annuels = depot.Lire("Budget annuel")
            ' Les colonnes de chaque fiche annuelle sont uniques ; un simple dictionnaire sert donc d’index léger.
            Dim annuelsParCle As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
            Dim ids As New Dictionary(Of String, Long)(StringComparer.OrdinalIgnoreCase)
            ' Les fiches annuelles créées automatiquement doivent être retirées si elles deviennent vides.
            Dim annuelsCrees As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim annee = Convert.ToInt32(Nombre(Texte(valeurs, "Année")))
            Dim mois = Convert.ToInt32(Nombre(Texte(valeurs, "Mois")))
            Dim categorie = Texte(valeurs, "Catégorie")
            ' The old position is only cleared when the stored record was valid. An invalid old
            ' record never had a column to clear.
            If fiche IsNot Nothing AndAlso EstMoisValide(fiche.Valeurs) Then
                Dim ancienneAnnee = Convert.ToInt32(Nombre(Texte(fiche.Valeurs, "Année")))
                Dim ancienMois = Convert.ToInt32(Nombre(Texte(fiche.Valeurs, "Mois")))
                Dim ancienneCategorie = Texte(fiche.Valeurs, "Catégorie")
                ' Si l’enregistrement change de mois, l’année ou la catégorie, l’ancienne case doit être neutralisée.
                If Not CleMensuelle(ancienneAnnee, ancienneCategorie, ancienMois).Equals(CleMensuelle(annee, categorie, mois), StringComparison.OrdinalIgnoreCase) Then
                    ' creerSiAbsent is False, so zeroing an old column never creates an annual
                    ' record that did not exist.
                    ModifierMontantAnnuel(annuels, annuelsParCle, ids, ancienneAnnee, ancienneCategorie, ancienMois, 0D, False)
                    Dim autresBudgets = depot.Lire("Mon budget mensuel").Any(Function(f) f.Id <> fiche.Id AndAlso CleAnnuelle(Convert.ToInt32(Nombre(Texte(f.Valeurs, "Année"))), Texte(f.Valeurs, "Catégorie")).Equals(CleAnnuelle(ancienneAnnee, ancienneCategorie), StringComparison.OrdinalIgnoreCase))
                    Dim ancienAnnuel = annuels.FirstOrDefault(Function(b) CleAnnuelle(Convert.ToInt32(Nombre(Texte(b.Valeurs, "Année"))), Texte(b.Valeurs, "Catégorie")).Equals(CleAnnuelle(ancienneAnnee, ancienneCategorie), StringComparison.OrdinalIgnoreCase))
                    ' The old annual record is queued for removal only when the year or category
                    ' changed, no other monthly record remains in the old class, and the annual
                    ' record carries the auto marker. Manually saved annual records are kept even
                    ' when empty.
                    If Not CleAnnuelle(ancienneAnnee, ancienneCategorie).Equals(CleAnnuelle(annee, categorie), StringComparison.OrdinalIgnoreCase) AndAlso Not autresBudgets AndAlso ancienAnnuel IsNot Nothing AndAlso Texte(ancienAnnuel.Valeurs, MarqueAutoBudget) = "1" Then annuelsCrees.Add(CleAnnuelle(ancienneAnnee, ancienneCategorie))
                End If
            End If
            ' The new position always exists after this call: an auto-marked annual record is
            ' created if the class had none.
            ModifierMontantAnnuel(annuels, annuelsParCle, ids, annee, categorie, mois, Nombre(Texte(valeurs, "Budget prévu")), True)
            mutations.Add(New BaseLocale.MutationBudget("Mon budget mensuel", valeurs, id, False))
            ' Keys marked for removal become deletions. Every other touched key becomes an update,
            ' or a creation when its id is 0.
            For Each cle In annuelsParCle.Keys
                If annuelsCrees.Contains(cle) Then
                    mutations.Add(New BaseLocale.MutationBudget("Budget annuel", Nothing, ids(cle), True))
                Else
                    mutations.Add(New BaseLocale.MutationBudget("Budget annuel", annuelsParCle(cle), ids(cle), False))
                End If
            Next
        ElseIf rubrique.Titre = "Budget annuel" Then
            Dim annee = Convert.ToInt32(Nombre(Texte(valeurs, "Année")))
            Dim categorie = Texte(valeurs, "Catégorie")
            Dim mensuels = depot.Lire("Mon budget mensuel")
            ' For a new annual record, the old class is taken to be the new class, so the loop
            ' below simply adopts any monthly records already in that class.
            Dim ancienneAnnee = If(fiche Is Nothing, annee, Convert.ToInt32(Nombre(Texte(fiche.Valeurs, "Année"))))
            Dim ancienneCategorie = If(fiche Is Nothing, categorie, Texte(fiche.Valeurs, "Catégorie"))
            ' Les budgets mensuels de l’ancienne classe sont déplacés mois par mois.
            Dim classeExistante = mensuels.Where(Function(f) CleAnnuelle(Convert.ToInt32(Nombre(Texte(f.Valeurs, "Année"))), Texte(f.Valeurs, "Catégorie")).Equals(CleAnnuelle(ancienneAnnee, ancienneCategorie), StringComparison.OrdinalIgnoreCase)).ToList()
            Dim moisDeplaces As New HashSet(Of Integer)
            Dim fichesClasseCible = mensuels.Where(Function(f) CleAnnuelle(Convert.ToInt32(Nombre(Texte(f.Valeurs, "Année"))), Texte(f.Valeurs, "Catégorie")).Equals(CleAnnuelle(annee, categorie), StringComparison.OrdinalIgnoreCase)).ToList()
            ' Each monthly record of the old class is rewritten into the new year and category,
            ' with its amount taken from the annual month column being saved. Only the first
            ' record per month is moved. A column of 0 still moves the record, with an amount of
            ' 0.
            For Each ancien In classeExistante
                Dim mois = Convert.ToInt32(Nombre(Texte(ancien.Valeurs, "Mois")))
                If mois >= 1 AndAlso mois <= 12 AndAlso Not moisDeplaces.Contains(mois) Then
                    ' The Id test excludes the record itself, which is in both lists when the
                    ' class is unchanged. The exception is thrown before AppliquerMutationsBudgets
                    ' runs, so nothing is saved.
                    If fichesClasseCible.Any(Function(f) f.Id <> ancien.Id AndAlso Convert.ToInt32(Nombre(Texte(f.Valeurs, "Mois"))) = mois) Then
                        Throw New InvalidOperationException(L("Un budget mensuel existe déjà dans la nouvelle catégorie ou période : changement annulé.", "A monthly budget already exists in the new category or period: change cancelled."))
                    End If
                    Dim valeursMensuel = New Dictionary(Of String, String)(ancien.Valeurs)
                    valeursMensuel("Année") = annee.ToString(Globalization.CultureInfo.InvariantCulture)
                    valeursMensuel("Catégorie") = categorie
                    valeursMensuel("Budget prévu") = Nombre(Texte(valeurs, NomsMoisBudget(mois - 1))).ToString(Globalization.CultureInfo.InvariantCulture)
                    mutations.Add(New BaseLocale.MutationBudget("Mon budget mensuel", valeursMensuel, ancien.Id, False))
                    moisDeplaces.Add(mois)
                End If
            Next
            ' Les mois renseignés mais orphelins recevront une fiche mensuelle.
            ' Avant de les créer, on vérifie qu’aucun budget ne se trouve déjà dans la nouvelle case Mois/Année/Catégorie.
            For mois = 1 To 12
                ' When the class is unchanged, every valid month already present was moved above.
                ' A conflict here can therefore only come from a monthly record already in a
                ' different target class, for example a category renamed onto one that already has
                ' month 5.
                If Not moisDeplaces.Contains(mois) Then
                    Dim montantMoisCourant = Nombre(Texte(valeurs, NomsMoisBudget(mois - 1)))
                    If montantMoisCourant <> 0D Then
                        If fichesClasseCible.Any(Function(f) Convert.ToInt32(Nombre(Texte(f.Valeurs, "Mois"))) = mois) Then
                            Throw New InvalidOperationException(L("Un budget mensuel existe déjà dans la catégorie ou période cible : aucun doublon créé.", "A monthly budget already exists in the target category or period: no duplicate created."))
                        End If
                        Dim nouveauMensuel As New Dictionary(Of String, String) From {
                            {"Mois", mois.ToString(Globalization.CultureInfo.InvariantCulture)},
                            {"Année", annee.ToString(Globalization.CultureInfo.InvariantCulture)},
                            {"Catégorie", categorie},
                            {"Budget prévu", montantMoisCourant.ToString(Globalization.CultureInfo.InvariantCulture)},
                            {"Notes", String.Empty}
                        }
                        mutations.Add(New BaseLocale.MutationBudget("Mon budget mensuel", nouveauMensuel, 0L, False))
                    End If
                End If
            Next

            ' Removing the marker means an annual record saved through this form is no longer
            ' treated as auto-created and will not be dropped when its monthly records disappear.
            Dim annuelModifie = New Dictionary(Of String, String)(valeurs)
            annuelModifie.Remove(MarqueAutoBudget)
            mutations.Add(New BaseLocale.MutationBudget("Budget annuel", annuelModifie, id, False))
        Else
            Throw New InvalidOperationException("Rubrique budgétaire incorrecte.")
        End If

        depot.AppliquerMutationsBudgets(mutations)
    End Sub

    ' Chaque fiche annuelle stocke ses douze colonnes mensuelles.
    ' Quand un budget mensuel change de mois ou de catégorie, son ancienne case est remise à 0 ;
    ' la nouvelle case reçoit ensuite le montant saisi.
    Private Sub ModifierMontantAnnuel(annuels As List(Of FicheLocale), changements As Dictionary(Of String, Dictionary(Of String, String)), ids As Dictionary(Of String, Long), annee As Integer, categorie As String, mois As Integer, montant As Decimal, creerSiAbsent As Boolean)
        Dim cle = CleAnnuelle(annee, categorie)
        If Not changements.ContainsKey(cle) Then
            Dim annuelExistant = annuels.FirstOrDefault(Function(b) CleAnnuelle(Convert.ToInt32(Nombre(Texte(b.Valeurs, "Année"))), Texte(b.Valeurs, "Catégorie")).Equals(CleAnnuelle(annee, categorie), StringComparison.OrdinalIgnoreCase))
            If annuelExistant Is Nothing AndAlso Not creerSiAbsent Then Return
            changements(cle) = If(annuelExistant Is Nothing, NouveauBudgetAnnuel(annee, categorie), New Dictionary(Of String, String)(annuelExistant.Valeurs))
            ids(cle) = If(annuelExistant Is Nothing, 0L, annuelExistant.Id)
        End If
        Dim valeurs = changements(cle)
        valeurs(NomsMoisBudget(mois - 1)) = montant.ToString(Globalization.CultureInfo.InvariantCulture)
    End Sub

    ''' <summary>
    ''' Both branches ask for confirmation with No as the default button. Answering anything but Yes
    ''' returns before AppliquerMutationsBudgets, so no record is removed.
    ''' </summary>
    Private Sub SupprimerBudgetSynchronise(fiche As FicheLocale)
        Dim mutations As New List(Of BaseLocale.MutationBudget)
        Dim annee = Convert.ToInt32(Nombre(Texte(fiche.Valeurs, "Année")))
        Dim categorie = Texte(fiche.Valeurs, "Catégorie")

        If rubrique.Titre = "Budget annuel" Then
            ' La fiche annuelle regroupe la classe annuelle : elle ne supprime que les budgets mensuels reliés, pas les transactions.
            Dim mensuels = depot.Lire("Mon budget mensuel").Where(Function(f) CleAnnuelle(Convert.ToInt32(Nombre(Texte(f.Valeurs, "Année"))), Texte(f.Valeurs, "Catégorie")).Equals(CleAnnuelle(annee, categorie), StringComparison.OrdinalIgnoreCase)).ToList()
            If MessageBox.Show(L("Supprimer ce budget annuel et ses ", "Delete this annual budget and its ") & mensuels.Count.ToString() & L(" budget(s) mensuel(s) liés ? Les opérations bancaires seront conservées.", " linked monthly budget(s)? Bank transactions will be retained."), "Paiements Pro", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
            For Each budgetMensuel In mensuels
                mutations.Add(New BaseLocale.MutationBudget("Mon budget mensuel", Nothing, budgetMensuel.Id, True))
            Next
            mutations.Add(New BaseLocale.MutationBudget("Budget annuel", Nothing, fiche.Id, True))
        Else
            If MessageBox.Show(L("Supprimer ce budget mensuel et retirer son montant du récapitulatif annuel ? Les mouvements bancaires resteront inchangés.", "Delete this monthly budget and remove its amount from the annual summary? Bank transactions will not change."), "Paiements Pro", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
            mutations.Add(New BaseLocale.MutationBudget("Mon budget mensuel", Nothing, fiche.Id, True))
            Dim annuel = depot.Lire("Budget annuel").FirstOrDefault(Function(b) CleAnnuelle(Convert.ToInt32(Nombre(Texte(b.Valeurs, "Année"))), Texte(b.Valeurs, "Catégorie")).Equals(CleAnnuelle(annee, categorie), StringComparison.OrdinalIgnoreCase))
            If annuel IsNot Nothing Then
                ' Si c’était le dernier mois renseigné d’une fiche créée automatiquement, on supprime aussi l’enveloppe annuelle orpheline.
                Dim derniereFicheMensuelle = Not depot.Lire("Mon budget mensuel").Any(Function(f) f.Id <> fiche.Id AndAlso CleAnnuelle(Convert.ToInt32(Nombre(Texte(f.Valeurs, "Année"))), Texte(f.Valeurs, "Catégorie")).Equals(CleAnnuelle(annee, categorie), StringComparison.OrdinalIgnoreCase))
                If derniereFicheMensuelle AndAlso Texte(annuel.Valeurs, MarqueAutoBudget) = "1" Then
                    mutations.Add(New BaseLocale.MutationBudget("Budget annuel", Nothing, annuel.Id, True))
                Else
                    ' When the annual record is kept, only the deleted record's month column is
                    ' reset to "0". The other months are unchanged.
                    Dim annuelModifie = New Dictionary(Of String, String)(annuel.Valeurs)
                    Dim mois = Convert.ToInt32(Nombre(Texte(fiche.Valeurs, "Mois")))
                    annuelModifie(NomsMoisBudget(mois - 1)) = "0"
                    mutations.Add(New BaseLocale.MutationBudget("Budget annuel", annuelModifie, annuel.Id, False))
                End If
            End If
        End If

        depot.AppliquerMutationsBudgets(mutations)
    End Sub

    Private Sub Supprimer()
        Dim f = Selection()
        If f Is Nothing Then Throw New InvalidOperationException(L("Sélectionnez une ligne.", "Select a row."))
        ' The two budget rubriques go through the synchronised deletion, which does its own
        ' confirmation. All other rubriques delete the single record after one question.
        If rubrique.Titre = "Mon budget mensuel" OrElse rubrique.Titre = "Budget annuel" Then
            SupprimerBudgetSynchronise(f)
            Actualiser()
            Return
        End If
        Dim message = If(rubrique.Titre = "Objectifs d’épargne", L("Supprimer cet objectif d’épargne ? Le suivi enregistré sera effacé, sans modifier les comptes bancaires.", "Delete this savings goal? Its tracking record will be removed without changing bank accounts."), L("Supprimer cette fiche budgétaire ? Les mouvements bancaires ne seront pas modifiés.", "Delete this budget record? Bank transactions will not be changed."))
        If MessageBox.Show(message, "Paiements Pro", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        depot.Supprimer(rubrique.Titre, f.Id)
        Actualiser()
    End Sub


    Private Sub Dupliquer()
        Dim f = Selection()
        If f Is Nothing Then Throw New InvalidOperationException(L("Sélectionnez une ligne.", "Select a row."))
        Dim copie As New Dictionary(Of String, String)(f.Valeurs)
        ' Duplicated shared expenses start with nothing repaid. Removing "Reste à rembourser"
        ' leaves that field to be produced by whatever handles the copy.
        If rubrique.Titre = "Dépenses partagées" Then
            copie("Déjà remboursé") = "0" : copie("Payé personne 1") = "0" : copie("Payé personne 2") = "0" : copie.Remove("Reste à rembourser")
        ElseIf rubrique.Titre = "Scénarios de budget" Then
            Dim nomBase = Texte(copie, "Nom du scénario") & L(" (copie)", " (copy)")
            Dim nom = nomBase
            Dim compteur = 2
            Dim scenarios = depot.Lire("Scénarios de budget")
            ' Names are compared exactly, including case. If "Base (copy)" exists, the loop tries
            ' "Base (copy) 2", then "Base (copy) 3", until a name is free.
            While scenarios.Any(Function(s) Texte(s.Valeurs, "Nom du scénario") = nom)
                nom = nomBase & " " & compteur.ToString(Globalization.CultureInfo.InvariantCulture)
                compteur += 1
            End While
            copie("Nom du scénario") = nom
        End If
        ' The copy is passed as preset values for a new record and is not saved here.
        Editer(Nothing, copie)
    End Sub

    ''' <summary>
    ''' Copies the selected monthly record into the following month and saves it with its annual
    ''' counterpart. Selection and EnregistrerBudgetSynchronise both branch on rubrique.Titre, so
    ''' this relies on the monthly rubrique being current.
    ''' </summary>
    Private Sub DupliquerBudget()
        Dim f = Selection()
        If f Is Nothing Then Throw New InvalidOperationException(L("Sélectionnez un budget mensuel.", "Select a monthly budget."))
        Dim copie As New Dictionary(Of String, String)(f.Valeurs)
        Dim mois = Convert.ToInt32(Nombre(Texte(copie, "Mois")))
        Dim annee = Convert.ToInt32(Nombre(Texte(copie, "Année")))
        If mois < 1 OrElse mois > 12 OrElse annee < 1900 Then Throw New InvalidOperationException(L("Mois ou année incorrect.", "Invalid month or year."))
        ' Going through a date handles the year change: month 12 of year N becomes month 1 of year
        ' N+1.
        Dim suivant = New Date(annee, mois, 1).AddMonths(1)
        copie("Mois") = suivant.Month.ToString(Globalization.CultureInfo.InvariantCulture)
        copie("Année") = suivant.Year.ToString(Globalization.CultureInfo.InvariantCulture)
        ' Checked with Id 0 as a new record before EnregistrerBudgetSynchronise writes the monthly
        ' record and the month column of the target year's annual record.
        VerifierUnicite(copie, 0L)
        EnregistrerBudgetSynchronise(copie, Nothing)
        ' The view moves to the new month before it is refreshed, so the created copy is what the
        ' user sees.
        ChangerMois(suivant)
        Actualiser()
    End Sub

    ''' <summary>
    ''' Creates a monthly record for each month of the selected annual record's class that has none,
    ''' using the annual month column as the amount. Unlike the reconciliation, months whose column
    ''' is 0 are created too. Existing monthly records and the annual record itself are left
    ''' unchanged.
    ''' </summary>
    Private Sub RepartirBudget()
        Dim fiche = Selection()
        If fiche Is Nothing Then Throw New InvalidOperationException(L("Sélectionnez une ligne du budget annuel.", "Select an annual budget."))
        Dim valeurs = fiche.Valeurs
        Dim annee = Convert.ToInt32(Nombre(Texte(valeurs, "Année"))) : If annee < 1900 OrElse annee > 2100 Then Throw New InvalidOperationException(L("Année incorrecte.", "Invalid year."))
        Dim categorie = Texte(valeurs, "Catégorie")
        Dim mensuels = depot.Lire("Mon budget mensuel")
        Dim mutations As New List(Of BaseLocale.MutationBudget)
        For mois = 1 To 12
            ' A month counts as present if any monthly record in the class has that month number.
            ' Duplicates are not counted, so the number of mutations equals the number of missing
            ' months.
            If Not mensuels.Any(Function(f) Convert.ToInt32(Nombre(Texte(f.Valeurs, "Mois"))) = mois AndAlso CleAnnuelle(Convert.ToInt32(Nombre(Texte(f.Valeurs, "Année"))), Texte(f.Valeurs, "Catégorie")).Equals(CleAnnuelle(annee, categorie), StringComparison.OrdinalIgnoreCase)) Then mutations.Add(New BaseLocale.MutationBudget("Mon budget mensuel", New Dictionary(Of String, String) From {{"Mois", mois.ToString(Globalization.CultureInfo.InvariantCulture)}, {"Année", annee.ToString(Globalization.CultureInfo.InvariantCulture)}, {"Catégorie", categorie}, {"Budget prévu", Nombre(Texte(valeurs, NomsMoisBudget(mois - 1))).ToString(Globalization.CultureInfo.InvariantCulture)}, {"Notes", ""}}, 0L, False))
        Next
        ' With no month missing, the user is told so and nothing is written.
        If mutations.Count = 0 Then MessageBox.Show(L("Les 12 mois existent déjà pour cette catégorie : aucun doublon créé.", "All 12 months already exist for this category: no duplicates created."), "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Information) : Return
        ' The count shown in the question is the number of records that will be created. Only a
        ' Yes applies them and switches to the monthly budget rubrique.
        If MessageBox.Show(L("Compléter les ", "Add the ") & mutations.Count.ToString() & L(" mois manquants sans modifier les budgets mensuels existants ?", " missing months without changing existing monthly budgets?"), "Paiements Pro", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then depot.AppliquerMutationsBudgets(mutations) : naviguer("Mon budget mensuel")
    End Sub

End Class
