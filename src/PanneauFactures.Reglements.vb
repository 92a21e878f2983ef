' Handles the actions a user can run on the selected bill, bank payment or recurring rule:
' cancelling a bill, attaching and opening documents or receipts, paying a bill against a local
' bank ledger, reversing or redoing a payment, postponing a due date, and turning a recurring rule
' into an unpaid bill. Most actions start from Selection(). They copy the row's field dictionary,
' change it, and write it back through depot.Enregistrer under the row's own source and id. They
' then call Actualiser to reload the view. Payments and reversals go through a BanqueLocale opened
' on depot.Chemin, which stays open until its modal dialog returns.
Option Strict On
Option Explicit On

Partial Public NotInheritable Class PanneauFactures
    Inherits UserControl

    ''' <summary>
    ''' Cancellation is allowed only while nothing has been settled against the bill, and it sets a
    ''' status rather than deleting the record.
    ''' </summary>
    Private Sub AnnulerFacture()
        Dim item As Ligne = Selection()
        If Not sourcesFactures.Contains(item.Source) Then
            Throw New InvalidOperationException(L("Sélectionnez une facture.", "Select a bill."))
        End If
        ' Any payment or credit note lowers Reste below Total. For example, with Total 120 and
        ' Reste 120 the bill can be cancelled, but after a 50 payment Reste is 70 and the bill is
        ' refused.
        If item.Reste <> item.Total Then
            Throw New InvalidOperationException(L("La facture est liée à un paiement ou à un avoir. Annulez les écritures associées avant d'annuler la facture.", "This bill has payments or credit notes. Reverse the related entries before cancelling it."))
        End If
        If MessageBox.Show(L("Annuler cette facture ? Elle restera enregistrée dans l'historique.", "Cancel this bill? It will remain in the records."), "Paiements Pro", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return
        ' Works on a case-insensitive copy, so item.Valeurs is never modified and every other
        ' field is written back unchanged.
        Dim valeurs As New Dictionary(Of String, String)(item.Valeurs, StringComparer.OrdinalIgnoreCase)
        valeurs("Statut") = "Annulé"
        ' Passing the row's own id rewrites that record, whereas 0L is used elsewhere in this file
        ' to add a new one.
        depot.Enregistrer(item.Source, valeurs, item.Id)
        Actualiser()
    End Sub

    Private Sub DocumentSelection()
        Dim item As Ligne = Selection()
        ' The three field names cover the record kinds that store their attachment under different
        ' keys. The same names are chosen per source on the save path below.
        Dim doc = Texte(item.Valeurs, "Document joint", "Document", "Courrier joint")
        ' An empty or stale path falls through to the offer to attach a new file instead of
        ' failing.
        If doc.Length > 0 AndAlso IO.File.Exists(doc) Then
            OuvertureSysteme.Ouvrir(New ProcessStartInfo With {.FileName = doc, .UseShellExecute = True})
            Return
        End If
        If MessageBox.Show(L("Aucun document associé. En ajouter un ?", "No attached document. Add one?"), "Paiements Pro", MessageBoxButtons.YesNo) <> DialogResult.Yes Then Return
        Using dlg = New OpenFileDialog() With {.Filter = L("PDF et images", "PDF and images") & "|*.pdf;*.png;*.jpg;*.jpeg;*.webp|" & L("Tous les fichiers", "All files") & "|*.*"}
            If dlg.ShowDialog(FindForm()) <> DialogResult.OK Then Return
            Dim valeurs As New Dictionary(Of String, String)(item.Valeurs, StringComparer.OrdinalIgnoreCase)
            ' Disputed payments use "Courrier joint", contracts use "Document", and every other
            ' source uses "Document joint", so a later open finds the file under the key it reads.
            Dim champ = If(item.Source = "Paiements contestés", "Courrier joint", If(item.Source = "Abonnements et contrats", "Document", "Document joint"))
            ' The field stores whatever path CopierPiece returns, not necessarily the path the
            ' user picked.
            valeurs(champ) = CopierPiece(dlg.FileName)
            depot.Enregistrer(item.Source, valeurs, item.Id)
        End Using
        ' Reached only after a save, because each refusal above returns early.
        Actualiser()
    End Sub

    Private Sub ChoisirFacturePourPaiement()
        ' Offers only bills that still owe something and are not cancelled, so Regler's own checks
        ' should not reject the choice.
        Dim invoices = ToutesFactures().Where(Function(f) f.Reste > 0 AndAlso Texte(f.Valeurs, "Statut") <> "Annulé").ToList()
        If invoices.Count = 0 Then Throw New InvalidOperationException(L("Aucune facture à régler.", "No unpaid bills."))
        Using fenetre = New Form() With {.Text = L("Choisir une facture", "Choose a bill"), .StartPosition = FormStartPosition.CenterParent, .ClientSize = New Size(780, 195)}
            fenetre.Font = New Font("Segoe UI", 11)
            Dim root = New FlowLayoutPanel With {.Dock = DockStyle.Fill, .Padding = New Padding(18), .WrapContents = True}
            Dim combo = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 660}
            For Each item In invoices
                ' Each entry reads like "#12 · payee · 1,250.00 CHF". N2 follows the current
                ' culture's separators.
                combo.Items.Add("#" & item.Id.ToString() & " · " & Texte(item.Valeurs, "Bénéficiaire") & " · " & item.Reste.ToString("N2") & " CHF")
            Next
            ' Index 0 exists because an empty list was rejected above.
            combo.SelectedIndex = 0
            root.Controls.Add(combo)
            root.Controls.Add(Bouton(L("Continuer", "Continue"),
                Sub()
                    ' The combo items were added in the same order as invoices, so SelectedIndex
                    ' maps directly to the bill. Regler opens its own modal dialog before this
                    ' window closes.
                    Regler(invoices(combo.SelectedIndex), False)
                    fenetre.Close()
                End Sub, False))
            fenetre.Controls.Add(root)
            fenetre.ShowDialog(FindForm())
        End Using
        Actualiser()
    End Sub

    Private Sub ReglerSelection(partiel As Boolean)
        Regler(Selection(), partiel)
        Actualiser()
    End Sub

    ''' <summary>
    ''' Validates the record, then takes the amount still due from the bank ledger at call time
    ''' rather than from item.Reste. It then asks for account, amount and date, and posts one
    ''' movement when the user confirms.
    ''' </summary>
    Private Sub Regler(item As Ligne, partiel As Boolean)
        If Not sourcesFactures.Contains(item.Source) Then Throw New InvalidOperationException(L("Choisissez une facture, pas un autre type de fiche.", "Select a bill, not another type of record."))
        If Texte(item.Valeurs, "Statut") = "Annulé" Then Throw New InvalidOperationException(L("Cette facture est annulée.", "This bill is cancelled."))
        Using bank = New BanqueLocale(depot.Chemin)
            Dim reste = bank.ResteFiche(item.Source, item.Id)
            ' Zero or less means the ledger already covers the bill, so no dialog is shown.
            If reste <= 0D Then Throw New InvalidOperationException(L("Facture déjà entièrement réglée.", "Bill already paid in full."))
            Dim accounts = bank.ListeComptes(True)
            ' With no accounts the method offers to navigate to the account section and returns
            ' without raising an error, so nothing is posted.
            If accounts.Count = 0 Then
                If MessageBox.Show(L("Créez d'abord un compte dans « Mes comptes ». Voulez-vous ouvrir ce menu ?", "Set up an account in My accounts first. Open that section?"), "Paiements Pro", MessageBoxButtons.YesNo) = DialogResult.Yes Then NaviguerVers("Mes comptes")
                Return
            End If
            Using fenetre = New Form() With {.Text = L("Règlement bancaire local", "Local bank payment"), .StartPosition = FormStartPosition.CenterParent, .ClientSize = New Size(740, 345)}
                fenetre.Font = New Font("Segoe UI", 11)
                fenetre.AutoScaleMode = AutoScaleMode.Dpi
                fenetre.FormBorderStyle = FormBorderStyle.FixedDialog
                fenetre.MaximizeBox = False
                fenetre.MinimizeBox = False
                ' Four fixed 56-pixel rows hold the title and the three inputs. The last row takes
                ' the remaining height and holds the confirm button.
                Dim grid = New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 5, .Padding = New Padding(20)}
                grid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 210))
                grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
                For i = 0 To 3
                    grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 56))
                Next
                grid.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
                fenetre.Controls.Add(grid)
                Dim title = New Label() With {.Text = Texte(item.Valeurs, "Bénéficiaire") & " · " & reste.ToString("N2") & " CHF", .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 12, FontStyle.Bold), .ForeColor = bleu}
                grid.Controls.Add(title, 0, 0)
                grid.SetColumnSpan(title, 2)
                Dim compteCombo = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
                For Each account In accounts
                    compteCombo.Items.Add(account.Value)
                Next
                Dim compte = Texte(item.Valeurs, "Compte à débiter", "Compte bancaire")
                ' Preselects the account whose display text equals the bill's stored account. It
                ' falls back to the first account when nothing matches or the field is empty.
                Dim selected = accounts.FindIndex(Function(c) c.Value = compte)
                compteCombo.SelectedIndex = If(selected >= 0, selected, 0)
                grid.Controls.Add(New Label() With {.Text = L("Compte bancaire", "Bank account"), .Dock = DockStyle.Fill}, 0, 1) : grid.Controls.Add(compteCombo, 1, 1)
                ' The initializer sets Maximum and Minimum before Value. With the default maximum
                ' of 100, assigning a remainder of 500 first would throw. The amount starts at the
                ' full remainder, and the 0.01 minimum keeps a zero payment from being confirmed.
                Dim montant = New NumericUpDown() With {.DecimalPlaces = 2, .Maximum = 999999999, .Minimum = 0.01D, .Dock = DockStyle.Fill, .Value = Math.Min(999999999D, reste), .ThousandsSeparator = True}
                grid.Controls.Add(New Label() With {.Text = L("Montant versé", "Payment amount"), .Dock = DockStyle.Fill}, 0, 2) : grid.Controls.Add(montant, 1, 2)
                ' The picker starts on today's date. Only the date part is posted.
                Dim dateBanque = New DateTimePicker() With {.Format = DateTimePickerFormat.Short, .Dock = DockStyle.Fill}
                grid.Controls.Add(New Label() With {.Text = L("Date du paiement", "Payment date"), .Dock = DockStyle.Fill}, 0, 3) : grid.Controls.Add(dateBanque, 1, 3)
                grid.Controls.Add(Bouton(L("Confirmer le débit", "Confirm debit"),
                    Sub()
                        ' Runs while bank is still open, because the outer Using ends only after
                        ' ShowDialog returns. The combo items follow the order of accounts.
                        bank.ComptabiliserFiche(item.Source, item.Id, accounts(compteCombo.SelectedIndex).Key, dateBanque.Value.Date, montant.Value)
                        fenetre.DialogResult = DialogResult.OK
                        fenetre.Close()
                    End Sub, False), 1, 4)
                ' Closing the window without pressing the button posts nothing, and the ledger is
                ' disposed when the Using ends.
                fenetre.ShowDialog(FindForm())
            End Using
        End Using
    End Sub

    Private Sub ReporterSelection()
        Dim item As Ligne = Selection()
        If Not sourcesFactures.Contains(item.Source) Then Throw New InvalidOperationException(L("Choisissez une facture.", "Select a bill."))
        Using fenetre = New Form() With {.Text = L("Reporter l'échéance", "Postpone due date"), .ClientSize = New Size(470, 180), .StartPosition = FormStartPosition.CenterParent}
            Dim root = New FlowLayoutPanel With {.Dock = DockStyle.Fill, .Padding = New Padding(18), .WrapContents = True}
            Dim picker = New DateTimePicker With {.Width = 200, .Format = DateTimePickerFormat.Short}
            ' The key uses the typographic apostrophe, matching the key written on save and by
            ' GenererEcheance.
            Dim due = DateValeur(Texte(item.Valeurs, "Date d’échéance"))
            ' An unreadable or missing date comes back as Nothing, and the picker then keeps
            ' today's date.
            If due <> Nothing Then picker.Value = due
            root.Controls.Add(picker)
            root.Controls.Add(Bouton(L("Enregistrer", "Save"),
                Sub()
                    Dim valeurs As New Dictionary(Of String, String)(item.Valeurs, StringComparer.OrdinalIgnoreCase)
                    ' Written as dd.MM.yyyy, the same format GenererEcheance uses for due dates.
                    valeurs("Date d’échéance") = picker.Value.ToString("dd.MM.yyyy")
                    depot.Enregistrer(item.Source, valeurs, item.Id)
                    fenetre.DialogResult = DialogResult.OK
                    fenetre.Close()
                End Sub, False))
            fenetre.Controls.Add(root)
            fenetre.ShowDialog(FindForm())
        End Using
        Actualiser()
    End Sub

    ''' <summary>
    ''' Finds the bill a bank payment belongs to by parsing its "Référence", which has the form
    ''' "&lt;bill source&gt; #&lt;id&gt;". For example, "S #42" with S in sourcesFactures yields
    ''' bill 42 of source S.
    ''' </summary>
    Private Function FactureDuReglement(item As Ligne) As Ligne
        If item.Source <> "Paiement bancaire" Then Throw New InvalidOperationException(L("Sélectionnez un règlement de facture.", "Select a bill payment."))
        Dim reference = Texte(item.Valeurs, "Référence")
        For Each source In sourcesFactures
            Dim prefixe = source & " #"
            ' The first source whose prefix matches decides the outcome. Exit For then stops the
            ' search and leads to the throw below when the id cannot be parsed or the bill is
            ' gone.
            If reference.StartsWith(prefixe, StringComparison.Ordinal) Then
                Dim numero As Long
                ' Invariant integer parsing, so "S #4a2" fails and nothing is matched.
                If Not Long.TryParse(reference.Substring(prefixe.Length), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, numero) Then Exit For
                Dim facture = ToutesFactures().FirstOrDefault(Function(f) f.Source = source AndAlso f.Id = numero)
                If facture IsNot Nothing Then Return facture
                Exit For
            End If
        Next
        Throw New InvalidOperationException(L("La facture d'origine n'est plus disponible. Aucune écriture n'a été modifiée.", "The original bill is no longer available. No transaction was changed."))
    End Function

    ''' <summary>
    ''' Reverses a payment and immediately reopens the payment dialog for the same bill.
    ''' </summary>
    Private Sub CorrigerReglement()
        Dim item As Ligne = Selection()
        If item.Source <> "Paiement bancaire" Then Return
        ' The bill is resolved before anything is reversed. If it no longer exists, the exception
        ' leaves the ledger untouched, as the message states.
        Dim facture = FactureDuReglement(item)
        If MessageBox.Show(L("Contre-passer le règlement de ", "Reverse the payment of ") & Texte(item.Valeurs, "Montant") & " " & Texte(item.Valeurs, "Devise") & L(" pour la facture ", " for bill ") & "#" & facture.Id.ToString(Globalization.CultureInfo.InvariantCulture) & " ?" & Environment.NewLine & L("Le solde sera recalculé et vous pourrez ressaisir le paiement de CETTE facture. L'historique restera conservé.", "The balance will be recalculated and you can re-enter payment for THIS bill. The audit history will be kept."), "Paiements Pro", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return
        Using bank = New BanqueLocale(depot.Chemin)
            bank.AnnulerMouvement(item.Id)
        End Using
        ' The view is refreshed between the reversal and the new payment. Regler itself rereads
        ' the remainder from the ledger, so it sees the restored amount.
        Actualiser()
        ' If the user cancels this dialog, the reversal stays in place and the bill is simply
        ' unpaid again.
        Regler(facture, False)
        Actualiser()
    End Sub

    Private Sub AnnulerReglement()
        Dim item As Ligne = Selection()
        If item.Source <> "Paiement bancaire" Then Return
        If MessageBox.Show(L("Contre-passer ce règlement de ", "Reverse this payment of ") & Texte(item.Valeurs, "Montant") & " " & Texte(item.Valeurs, "Devise") & " (" & Texte(item.Valeurs, "Compte") & ") ?" & Environment.NewLine & L("La facture et le solde seront recalculés. L'écriture originale restera dans l'historique.", "The bill and balance will be recalculated. The original entry will remain in the audit trail."), "Paiements Pro", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return
        Using bank = New BanqueLocale(depot.Chemin)
            bank.AnnulerMouvement(item.Id)
        End Using
        Actualiser()
    End Sub

    Private Sub JoindreRecu()
        Dim item As Ligne = Selection()
        If item.Source <> "Paiement bancaire" Then Return
        Dim recu As New OpenFileDialog() With {.Filter = L("PDF et images", "PDF and images") & "|*.pdf;*.png;*.jpg;*.jpeg;*.webp|" & L("Tous les fichiers", "All files") & "|*.*"}
        Using recu
            If recu.ShowDialog(FindForm()) <> DialogResult.OK Then Return
            ' Each receipt is a new record in "Justificatifs bancaires" linked by the movement id
            ' as an invariant string. Attaching twice adds a second record rather than replacing
            ' the first.
            depot.Enregistrer("Justificatifs bancaires", New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                {"Mouvement bancaire", item.Id.ToString(Globalization.CultureInfo.InvariantCulture)},
                {"Fichier", CopierPiece(recu.FileName)},
                {"Date", Date.Today.ToString("yyyy-MM-dd")}}, 0L)
        End Using
        Actualiser()
        MessageBox.Show(L("Reçu enregistré dans le dossier local des justificatifs.", "Receipt saved in the local attachments folder."), "Paiements Pro")
    End Sub

    Private Sub OuvrirRecu()
        Dim item = Selection()
        If item.Source <> "Paiement bancaire" Then Return
        Dim ref = item.Id.ToString(Globalization.CultureInfo.InvariantCulture)
        ' With several receipts for one movement, the last match in the order depot.Lire returns
        ' is opened.
        Dim fiche = depot.Lire("Justificatifs bancaires").LastOrDefault(Function(f) Texte(f.Valeurs, "Mouvement bancaire") = ref)
        If fiche Is Nothing Then Throw New InvalidOperationException(L("Aucun reçu associé à ce règlement.", "No receipt attached to this payment."))
        Dim fichier = Texte(fiche.Valeurs, "Fichier")
        ' The record can outlive its file, so existence is checked before handing the path to the
        ' shell.
        If Not IO.File.Exists(fichier) Then Throw New IO.FileNotFoundException(L("Fichier du reçu introuvable.", "Receipt file not found."), fichier)
        OuvertureSysteme.Ouvrir(New ProcessStartInfo With {.FileName = fichier, .UseShellExecute = True})
    End Sub

    ''' <summary>
    ''' Turns a recurring rule into one unpaid bill for its next due date, then advances the rule.
    ''' No bank movement is created.
    ''' </summary>
    Private Sub GenererEcheance()
        Dim item As Ligne = Selection()
        If item.Source <> "Paiements réguliers" Then Return
        If Texte(item.Valeurs, "Actif") = "Non" Then Throw New InvalidOperationException(L("Cette règle de paiement est désactivée.", "This recurring payment rule is disabled."))
        ' "Première échéance" acts as the next due date. It is moved forward each time a bill is
        ' generated.
        Dim prochain = DateValeur(Texte(item.Valeurs, "Première échéance"))
        Dim fin = DateValeur(Texte(item.Valeurs, "Dernière échéance"))
        If prochain = Nothing Then Throw New InvalidOperationException(L("Indiquez la prochaine échéance.", "Enter the next due date."))
        ' An empty end date means the rule has no end.
        If fin <> Nothing AndAlso prochain > fin Then Throw New InvalidOperationException(L("La prochaine échéance dépasse la date de fin. Modifiez ou désactivez la règle.", "The next due date is after the end date. Update or disable the rule."))
        Dim montant = Nombre(Texte(item.Valeurs, "Montant habituel"))
        If montant <= 0D Then Throw New InvalidOperationException(L("Montant invalide.", "Invalid amount."))
        Dim nomBeneficiaire = Texte(item.Valeurs, "Bénéficiaire")
        Dim beneficiaire As FicheLocale = Nothing
        ' The payee must still exist, matched by name ignoring case. The first match supplies the
        ' id stored on the bill.
        For Each payee In depot.Lire("Bénéficiaires")
            If String.Equals(Texte(payee.Valeurs, "Nom du bénéficiaire"), nomBeneficiaire, StringComparison.OrdinalIgnoreCase) Then beneficiaire = payee : Exit For
        Next
        If beneficiaire Is Nothing Then Throw New InvalidOperationException(L("Ce bénéficiaire n'existe plus. Vérifiez la règle avant de créer une facture.", "This payee no longer exists. Check the rule before generating a bill."))
        ' For rule 7 the key is "regular:7:" followed by the due date as eight digits. This makes
        ' one bill per rule and due date detectable.
        Dim origine = "regular:" & item.Id.ToString(Globalization.CultureInfo.InvariantCulture) & ":" & prochain.ToString("yyyyMMdd")
        If ToutesFactures().Any(Function(f) Texte(f.Valeurs, "Origine automatique") = origine) Then Throw New InvalidOperationException(L("Une facture existe déjà pour cette échéance.", "A bill already exists for this due date."))
        If MessageBox.Show(L("Créer une facture à payer de ", "Create an unpaid bill for ") & montant.ToString("N2") & " CHF - " & nomBeneficiaire & " - " & prochain.ToString("dd.MM.yyyy") & " ?" & Environment.NewLine & L("Aucun paiement bancaire ne sera enregistré.", "No bank payment will be recorded."), "Paiements Pro", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Dim facture As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        facture.Add("Numéro de facture", "REG-" & item.Id.ToString(Globalization.CultureInfo.InvariantCulture) & "-" & prochain.ToString("yyyyMMdd"))
        facture.Add("Bénéficiaire", nomBeneficiaire)
        facture.Add("Bénéficiaire ID", beneficiaire.Id.ToString(Globalization.CultureInfo.InvariantCulture))
        facture.Add("Objet", Texte(item.Valeurs, "Description"))
        ' Invariant "0.00" stores the amount with a dot whatever the user's culture.
        facture.Add("Montant (CHF)", montant.ToString("0.00", Globalization.CultureInfo.InvariantCulture))
        facture.Add("Devise", "CHF")
        facture.Add("Date de facture", Date.Today.ToString("dd.MM.yyyy"))
        facture.Add("Date d’échéance", prochain.ToString("dd.MM.yyyy"))
        facture.Add("Compte à débiter", Texte(item.Valeurs, "Compte"))
        facture.Add("Catégorie", Texte(item.Valeurs, "Catégorie"))
        facture.Add("Statut", "À payer")
        facture.Add("Origine automatique", origine)
        ' Passing 0L creates a new bill, and the returned id is what the rollback below deletes.
        Dim factureId = depot.Enregistrer("Toutes mes factures", facture, 0L)
        ' The rule is advanced only after the bill exists. If that update fails, the bill is
        ' removed and the error rethrown, so the bill and the rule's next date stay in step.
        Try
            Dim valeursRegle = New Dictionary(Of String, String)(item.Valeurs, StringComparer.OrdinalIgnoreCase)
            Dim frequence = FrequenceFr(Texte(item.Valeurs, "Fréquence"))
            ' One-off rules are switched off rather than advanced, so they cannot generate a
            ' second bill.
            If frequence = "Une seule fois" Then
                valeursRegle("Actif") = "Non"
            Else
                Dim suivant = AvancerDate(prochain, frequence)
                valeursRegle("Première échéance") = suivant.ToString("dd.MM.yyyy")
                If fin <> Nothing AndAlso suivant > fin Then valeursRegle("Actif") = "Non"
            End If
            depot.Enregistrer(item.Source, valeursRegle, item.Id)
        Catch
            depot.Supprimer("Toutes mes factures", factureId)
            Throw
        End Try
        Actualiser()
        MessageBox.Show(L("La facture à payer a été créée dans Toutes mes factures / Factures à payer. Aucun compte bancaire n'a été débité.", "The unpaid bill is available under All my bills / Bills to pay. No bank account was debited."), "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' AddMonths clamps to the end of a shorter month. A due date on day 31 moved into a 30-day
    ''' month lands on day 30, and later steps continue from day 30.
    ''' </summary>
    Private Shared Function AvancerDate(dateOriginale As Date, frequence As String) As Date
        Select Case frequence
            Case "Chaque semaine" : Return dateOriginale.AddDays(7)
            Case "Chaque mois" : Return dateOriginale.AddMonths(1)
            Case "Tous les 3 mois" : Return dateOriginale.AddMonths(3)
            Case "Tous les 6 mois" : Return dateOriginale.AddMonths(6)
            Case "Chaque année" : Return dateOriginale.AddYears(1)
            ' Any unrecognised frequency advances by one year, the same as yearly.
            Case Else : Return dateOriginale.AddYears(1)
        End Select
    End Function

End Class
