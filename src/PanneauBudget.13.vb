' Holds the state and callbacks behind the budget panel's shared-expense preview, its guarded
' actions and its record filters. One nested class reads the entry controls into a string
' dictionary, runs the panel's reimbursement calculation on it, and writes a bilingual summary
' into a text box; its two handlers only call a stored action. Another wraps an action so that any
' exception shows as a warning box. The remaining classes are predicates over FicheLocale records
' that compare the record's Id, year, category or month against values held in their fields, so
' those fields must be set before the predicate is used.
Partial Public NotInheritable Class PanneauBudget
    Inherits UserControl

    Partial Friend NotInheritable Class cj
        Public anm As NumericUpDown
        Public ann As NumericUpDown
        Public ano As TextBox
        Public anp As Action
        Public anq As PanneauBudget.ci

        ''' <summary>
        ''' Rebuilds the preview text from the current control values, using the same calculation
        ''' that the final save uses, and colours the text box to match the case.
        ''' </summary>
        Friend Sub anx()
            Dim valeurs As New Dictionary(Of String, String)()

            ' Each control's key in anq.ang becomes the dictionary key, so the labels read below
            ' must match those keys exactly.
            For Each paire In Me.anq.ang
                Dim ctrl = paire.Value

                If TypeOf ctrl Is NumericUpDown Then
                    Dim nud = DirectCast(ctrl, NumericUpDown)
                    ' Invariant culture keeps the decimal separator as a period whatever the UI
                    ' culture is, so that Nombre parses numeric fields the same way on every
                    ' machine.
                    valeurs(paire.Key) = nud.Value.ToString(Globalization.CultureInfo.InvariantCulture)
                Else
                    valeurs(paire.Key) = ctrl.Text.Trim()
                End If
            Next

            ' Only InvalidOperationException is caught, so the calculation's rejection of bad
            ' input becomes a message in the preview. Any other exception leaves the method.
            Try
                ' La preview passe par le même contrôle final, donc il n'y a plus de calcul caché.
                Me.anq.ani.CalculerRemboursementPartage(valeurs, True)

                Dim montant = PanneauBudget.Nombre(PanneauBudget.Texte(valeurs, "Montant"))
                Dim payePersonne1 = PanneauBudget.Nombre(PanneauBudget.Texte(valeurs, "Payé personne 1"))
                Dim payePersonne2 = PanneauBudget.Nombre(PanneauBudget.Texte(valeurs, "Payé personne 2"))
                Dim resteNonPaye = PanneauBudget.Nombre(PanneauBudget.Texte(valeurs, "Reste non payé"))

                Dim personne1 = Me.anq.ang("Personne 1").Text.Trim()
                Dim personne2 = Me.anq.ang("Personne 2").Text.Trim()
                Dim part1 = PanneauBudget.Nombre(PanneauBudget.Texte(valeurs, "Part CHF personne 1"))
                Dim part2 = PanneauBudget.Nombre(PanneauBudget.Texte(valeurs, "Part CHF personne 2"))
                ' The remaining amount never goes below zero. With a share of 60 and 80 paid the
                ' result is 0; with a share of 60 and 20 paid it is 40.
                Dim solde1 = Math.Max(0D, part1 - payePersonne1)
                Dim solde2 = Math.Max(0D, part2 - payePersonne2)

                Dim [resume] As String = Me.anq.ani.L("Dépense : ", "Expense: ") & PanneauBudget.Geld(montant) _
                                      & Me.anq.ani.L(" | Déjà payé au bénéficiaire : ", " | Already paid to vendor: ") & PanneauBudget.Geld(payePersonne1 + payePersonne2) _
                                      & Me.anq.ani.L(" | Non payé : ", " | Unpaid: ") & PanneauBudget.Geld(resteNonPaye) & Environment.NewLine _
                                      & personne1 & Me.anq.ani.L(" : part ", ": share ") & PanneauBudget.Geld(part1) & Me.anq.ani.L(", payé ", ", paid ") & PanneauBudget.Geld(payePersonne1) & Me.anq.ani.L(", reste à financer ", ", still to fund ") & PanneauBudget.Geld(solde1) & Environment.NewLine _
                                      & personne2 & Me.anq.ani.L(" : part ", ": share ") & PanneauBudget.Geld(part2) & Me.anq.ani.L(", payé ", ", paid ") & PanneauBudget.Geld(payePersonne2) & Me.anq.ani.L(", reste à financer ", ", still to fund ") & PanneauBudget.Geld(solde2) & Environment.NewLine

                Dim remboursementAEffectuer = PanneauBudget.Nombre(PanneauBudget.Texte(valeurs, "Remboursement à effectuer"))
                Dim dejaRembourse = PanneauBudget.Nombre(PanneauBudget.Texte(valeurs, "Déjà remboursé"))
                Dim resteARembourser = PanneauBudget.Nombre(PanneauBudget.Texte(valeurs, "Reste à rembourser"))
                Dim debiteur = PanneauBudget.Texte(valeurs, "Qui rembourse")

                ' A zero or negative reimbursement takes the fixed "no reimbursement" line instead
                ' of naming a debtor.
                If remboursementAEffectuer > 0D Then
                    [resume] &= debiteur & Me.anq.ani.L(" rembourse ", " repays ") & PanneauBudget.Texte(valeurs, "À rembourser à") & " : " & PanneauBudget.Geld(remboursementAEffectuer) & Me.anq.ani.L(" | Déjà remboursé : ", " | Already repaid: ") & PanneauBudget.Geld(dejaRembourse) & Me.anq.ani.L(" | Reste : ", " | Remaining: ") & PanneauBudget.Geld(resteARembourser)
                Else
                    [resume] &= Me.anq.ani.L("Aucun remboursement entre personnes (0,00).", "No reimbursement between people (0.00).")
                End If

                ' Cas 100% / 0% : voir CalculerRemboursementPartage. Quand une seule
                ' personne supporte la dépense (part = 0), la personne concernée peut ou non avoir
                ' réellement avancé des fonds ; tout montant non nul doit donc attirer l'attention.
                Dim partUneEstNulle = Me.ann.Value = 0D
                ' ann is checked for person 1's share and anm for person 2's. If both are zero,
                ' person 1 is the one reported.
                Dim partDeuxEstNulle = Me.anm.Value = 0D

                If partUneEstNulle OrElse partDeuxEstNulle Then
                    Dim personneNulle = If(partUneEstNulle, personne1, personne2)
                    Dim montantNulle = If(partUneEstNulle, payePersonne1, payePersonne2)
                    Dim messageNul As String

                    If montantNulle > 0D Then
                        messageNul = Me.anq.ani.L("ATTENTION : ", "WARNING: ") & personneNulle & Me.anq.ani.L(" a une part de 0 %, mais a payé ", " has a 0% share, but paid ") & PanneauBudget.Geld(montantNulle) & Me.anq.ani.L(" CHF au bénéficiaire. Vérifiez cette avance avant d'enregistrer.", " CHF to the beneficiary. Confirm this advance before saving.")
                        ' This uses the same background as the invalid-entry case, which marks the
                        ' advance as needing confirmation.
                        Me.ano.BackColor = Color.FromArgb(255, 241, 213)
                    Else
                        messageNul = Me.anq.ani.L("UNE SEULE PERSONNE SUPPORTE LA DÉPENSE (100 % / 0 %) : ", "ONE PERSON BEARS THE EXPENSE (100% / 0%): ") & personneNulle & Me.anq.ani.L(" est à 0 % et son paiement est à 0 CHF.", " has a 0% share and paid CHF 0.")
                        Me.ano.BackColor = Color.FromArgb(237, 246, 255)
                    End If
                    ' Both the zero-share message and the tip below are put before the summary, so
                    ' the first line of the preview is always the notice.
                    [resume] = messageNul & Environment.NewLine & [resume]
                Else
                    Me.ano.BackColor = Color.FromArgb(237, 246, 255)
                    [resume] = Me.anq.ani.L("CONSEIL : si une seule personne supporte la dépense, mettez sa part à 100 % et l'autre à 0 % ; le paiement de la personne à 0 % reste à 0 CHF sauf avance réelle.", "TIP: if one person alone bears the expense, set their share to 100% and the other to 0%; the 0%-share person's payment stays at CHF 0 unless they truly advanced funds.") & Environment.NewLine & [resume]
                End If

                Me.ano.Text = [resume]
            Catch ex As InvalidOperationException
                Me.ano.BackColor = Color.FromArgb(255, 241, 213)
                Me.ano.Text = Me.anq.ani.L("SAISIE INVALIDE — ", "INVALID ENTRY — ") & ex.Message
            End Try
        End Sub

        Friend Sub any(sender As Object, args As EventArgs)
            ' any and anz both forward to the same stored action, so two different control events
            ' trigger one refresh path.
            Me.anp.Invoke()
        End Sub

        Friend Sub anz(sender As Object, args As EventArgs)
            Me.anp.Invoke()
        End Sub
    End Class

    Friend NotInheritable Class ck
        Public aoa As Action
        Public aob As PanneauBudget

        Friend Sub aoc(sender As Object, args As EventArgs)
            Try
                ' Any exception from the action is caught here and shown as a warning, so it does
                ' not reach the caller.
                Me.aoa.Invoke()
            Catch ex As Exception
                ' When aob.anglais is set, the message is passed through Traductions.T with "en"
                ' before it is shown. Otherwise the original text appears.
                MessageBox.Show(If(Me.aob.anglais, New Traductions().T(ex.Message, "en"), ex.Message), Me.aob.L("Action impossible", "Unable to complete action"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Sub
    End Class

    Friend NotInheritable Class cl
        Public aod As Long

        Friend Function aoe(f As FicheLocale) As Boolean
            ' Matches only the record whose Id equals aod.
            Return f.Id = Me.aod
        End Function
    End Class

    Friend NotInheritable Class cm
        Public aof As FicheLocale
    End Class

    Friend NotInheritable Class co
        Public aog As Integer
        Public aoh As String
        Public aoi As PanneauBudget.cm

        Friend Function aoj(f As FicheLocale) As Boolean
            ' Excludes the record held in aoi.aof, read at call time through aoi, then requires a
            ' valid month, a year equal to aog and a category equal to aoh ignoring case.
            Return f.Id <> Me.aoi.aof.Id AndAlso PanneauBudget.EstMoisValide(f.Valeurs) AndAlso Convert.ToInt32(PanneauBudget.Nombre(PanneauBudget.Texte(f.Valeurs, "Année"))) = Me.aog AndAlso PanneauBudget.Texte(f.Valeurs, "Catégorie").Equals(Me.aoh, StringComparison.OrdinalIgnoreCase)
        End Function

        Friend Function aok(f As FicheLocale) As Boolean
            ' Unlike aoj, this does not exclude any record by Id, and it checks EstAnneeValide
            ' rather than EstMoisValide.
            Return PanneauBudget.EstAnneeValide(f.Valeurs) AndAlso Convert.ToInt32(PanneauBudget.Nombre(PanneauBudget.Texte(f.Valeurs, "Année"))) = Me.aog AndAlso PanneauBudget.Texte(f.Valeurs, "Catégorie").Equals(Me.aoh, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    Friend NotInheritable Class cp
        Public aol As Integer
        Public aom As String
        Public aon As Integer
        Public aoo As String

        Friend Function aop(f As FicheLocale) As Boolean
            ' aop and aoq apply the same test against two independent year and category pairs, so
            ' one instance can filter for two periods.
            Return PanneauBudget.EstMoisValide(f.Valeurs) AndAlso Convert.ToInt32(PanneauBudget.Nombre(PanneauBudget.Texte(f.Valeurs, "Année"))) = Me.aol AndAlso PanneauBudget.Texte(f.Valeurs, "Catégorie").Equals(Me.aom, StringComparison.OrdinalIgnoreCase)
        End Function

        Friend Function aoq(f As FicheLocale) As Boolean
            Return PanneauBudget.EstMoisValide(f.Valeurs) AndAlso Convert.ToInt32(PanneauBudget.Nombre(PanneauBudget.Texte(f.Valeurs, "Année"))) = Me.aon AndAlso PanneauBudget.Texte(f.Valeurs, "Catégorie").Equals(Me.aoo, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    Friend NotInheritable Class cq
        Public aor As FicheLocale
    End Class

    Friend NotInheritable Class cr
        Public aos As Integer
        Public aot As PanneauBudget.cq

        Friend Function aou(t As FicheLocale) As Boolean
            ' Excludes the record in aot.aor and keeps records whose "Mois" value, converted to an
            ' integer, equals aos.
            Return t.Id <> Me.aot.aor.Id AndAlso Convert.ToInt32(PanneauBudget.Nombre(PanneauBudget.Texte(t.Valeurs, "Mois"))) = Me.aos
        End Function
    End Class

    Friend NotInheritable Class cs
        Public aov As Integer

        Friend Function aow(t As FicheLocale) As Boolean
            ' Same month test as aou, but with no record excluded.
            Return Convert.ToInt32(PanneauBudget.Nombre(PanneauBudget.Texte(t.Valeurs, "Mois"))) = Me.aov
        End Function
    End Class
End Class
