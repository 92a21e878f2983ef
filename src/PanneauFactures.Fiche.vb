' Builds and shows a modal editing form for one record in the bills panel, then refreshes the
' panel once the form closes. EditerFiche works out the record's source, asks ChampsPour for its
' field names, and picks an editor control for each field from the field's name and the source. It
' fills each control from the record's values and keeps every control in one dictionary keyed by
' field name. That dictionary is what the save handler receives and what the payee, category and
' linked-bill wiring looks up. Contenu turns each kind of control back into the text that gets
' stored.
Option Strict On

Imports System.Globalization

Partial Public NotInheritable Class PanneauFactures
    Inherits UserControl


    ''' <summary>
    ''' Opens the form for an existing record, or for a new one when item is Nothing;
    ''' beneficiaireInitial pre-fills the payee field and sourceForcee overrides how the source is
    ''' chosen.
    ''' </summary>
    Private Sub EditerFiche(item As Ligne, Optional beneficiaireInitial As String = "",
        Optional sourceForcee As String = "")
        ' Source is chosen in this order: a forced source, then the source of a saved record (Id >
        ' 0), then the current section title. A bill source or "Factures à payer" maps to "Toutes
        ' mes factures", so a new record opened from "Factures à payer" is edited as "Toutes mes
        ' factures".
        Dim source = If(sourceForcee.Length > 0, sourceForcee,
            If(item IsNot Nothing AndAlso item.Id > 0, item.Source,
            If(sourcesFactures.Contains(rubrique.Titre) OrElse rubrique.Titre = "Factures à payer", "Toutes mes factures", rubrique.Titre)))
        ' Bank payment records are refused before any window is built, so the caller gets the
        ' exception and no form appears.
        If source = "Paiement bancaire" Then Throw New InvalidOperationException(L("Corrigez ce paiement par une contre-écriture.", "Reverse this payment to correct it."))
        Dim champs = ChampsPour(source)
        ' A new record gets an empty case-insensitive map, so every Texte lookup below finds
        ' nothing and each control falls back to its own default.
        Dim valeurs = If(item Is Nothing, New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase), item.Valeurs)

        ' These flags pick the window size, the label column width and several per-field variants
        ' further down; ajoutFacture is true only when adding from the "Ajouter une facture"
        ' section with a bill source.
        Dim ajoutFacture = rubrique.Titre = "Ajouter une facture" AndAlso sourcesFactures.Contains(source)
        Dim paiementRegulier = source = "Paiements réguliers"
        Dim abonnement = source = "Abonnements et contrats"
        Dim remboursement = source = "Remboursements et avoirs"
        Dim litige = source = "Paiements contestés"

        ' Fenêtre de saisie
        Dim fiche As New Form With {
            .Text = L("Fiche — ", "Record — ") & If(sourcesFactures.Contains(source), L("Facture", "Bill"), If(anglais, traducteur.T(rubrique.Titre, "en"), rubrique.Titre)),
            .StartPosition = FormStartPosition.CenterParent,
            .ClientSize = If(ajoutFacture, New Size(1230, 820), If(paiementRegulier OrElse abonnement OrElse remboursement OrElse litige, New Size(1040, 790), If(sourcesFactures.Contains(source), New Size(1060, 750), New Size(900, 710)))),
            .MinimumSize = If(ajoutFacture, New Size(1100, 710), If(paiementRegulier OrElse abonnement OrElse remboursement OrElse litige, New Size(980, 710), If(sourcesFactures.Contains(source), New Size(920, 610), New Size(760, 550)))),
            .Font = New Font("Segoe UI", 10.5F),
            .AutoScaleMode = AutoScaleMode.Dpi
        }

        ' Try/Finally disposes the form even if building a control throws part-way through.
        Try

            ' Grille 2 colonnes: libellé à gauche, champ principal à droite
            Dim grille As New TableLayoutPanel With {
            .Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 2,
            .RowCount = champs.Length + 1, .Padding = New Padding(20, 18, 25, 18)
        }
            ' The label column width uses the same tiers as the window size: 430 when adding a
            ' bill, 350 for the four specialised sources, 310 for other bill sources and 240
            ' otherwise. The value column takes the remaining width.
            grille.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, If(ajoutFacture, 430, If(paiementRegulier OrElse abonnement OrElse remboursement OrElse litige, 350, If(sourcesFactures.Contains(source), 310, 240)))))
            grille.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

            ' Conteneur avec ascenseur : évite qu'un texte multiligne (notes, objet)
            ' ne force la fiche au-dessus de la largeur de l'écran
            Dim defile As New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True}
            ' The grid is top-docked and auto-sized inside a scrolling panel, so a tall grid adds
            ' a scrollbar instead of growing the window.
            defile.Controls.Add(grille)
            fiche.Controls.Add(defile)
            ' Keys are case-insensitive, matching the values map, so lookups such as
            ' controles("Bénéficiaire") don't depend on letter case.
            Dim controles As New Dictionary(Of String, Control)(StringComparer.OrdinalIgnoreCase)

            ' Field i takes row i, with the label in column 0 and the editor in column 1; row
            ' champs.Length is kept for the buttons.
            For i = 0 To champs.Length - 1
                Dim nom = champs(i)
                Dim etiquette As New Label With {
                .Text = If(anglais, traducteur.T(nom, "en"), nom),
                .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Margin = New Padding(0, 8, 10, 8)
            }
                grille.Controls.Add(etiquette, 0, i)

                Dim ctrl As Control
                ' This branch is tested first, so any field whose name contains "Date", "échéance"
                ' or "renouvellement" becomes a date picker even if a later branch also names it.
                ' A few subscription and dispute fields are added to it by exact name.
                If nom.Contains("Date", StringComparison.OrdinalIgnoreCase) OrElse
               nom.Contains("échéance", StringComparison.OrdinalIgnoreCase) OrElse
               nom.Contains("renouvellement", StringComparison.OrdinalIgnoreCase) OrElse
               (abonnement AndAlso (nom = "Fin du contrat" OrElse nom = "Résiliation prévue")) OrElse
               (litige AndAlso nom = "Réponse attendue") Then
                    Dim dtp As New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Width = 220}
                    ' Date.MinValue from DateValeur is treated as "no stored date" throughout this
                    ' branch.
                    Dim dateInitiale = DateValeur(Texte(valeurs, {nom}))
                    ' Champ optionnel: on laisse le choix d'autoriser la date
                    If (paiementRegulier AndAlso nom = "Dernière échéance") OrElse
                   (abonnement AndAlso (nom = "Fin du contrat" OrElse nom = "Résiliation prévue")) OrElse
                   (remboursement AndAlso nom = "Date reçue") OrElse
                   (litige AndAlso nom = "Réponse attendue") Then
                        ' Optional dates show a checkbox that starts ticked only when a date is
                        ' stored.
                        dtp.ShowCheckBox = True
                        dtp.Checked = (dateInitiale <> Date.MinValue)
                        If remboursement AndAlso nom = "Date reçue" Then
                            ' The refund's received date is shown but cannot be changed here.
                            dtp.Enabled = False
                        End If
                    End If
                    ' A stored date always wins. An empty dispute reply date starts seven days
                    ' from today but unticked, and other empty dates keep the picker's default of
                    ' today.
                    If dateInitiale <> Date.MinValue Then
                        dtp.Value = dateInitiale
                    ElseIf litige AndAlso nom = "Réponse attendue" Then
                        dtp.Value = Date.Today.AddDays(7)
                        dtp.Checked = False
                    End If
                    ctrl = dtp
                ElseIf nom = "Fournisseur" AndAlso abonnement Then
                    ' Subscription suppliers must come from the payee list, with a placeholder at
                    ' index 0 and payee names added once each.
                    Dim combo As New ComboBox With {.Width = 510, .DropDownStyle = ComboBoxStyle.DropDownList}
                    combo.Items.Add(L("Choisir un bénéficiaire", "Select a payee"))
                    For Each beneficiaire In depot.Lire("Bénéficiaires")
                        Dim nomBeneficiaire = Texte(beneficiaire.Valeurs, {"Nom du bénéficiaire"})
                        If nomBeneficiaire.Length > 0 AndAlso Not combo.Items.Contains(nomBeneficiaire) Then combo.Items.Add(nomBeneficiaire)
                    Next
                    Dim cur = Texte(valeurs, {nom})
                    ' A stored supplier missing from the payee list is appended, so opening and
                    ' saving a record keeps it.
                    If cur.Length > 0 AndAlso Not combo.Items.Contains(cur) Then combo.Items.Add(cur)
                    Dim idx = combo.FindStringExact(cur)
                    ' Only an index above 0 counts as a match, so an empty or unmatched value
                    ' leaves the placeholder selected.
                    combo.SelectedIndex = If(idx > 0, idx, 0)
                    ctrl = combo
                ElseIf nom = "Bénéficiaire" AndAlso (sourcesFactures.Contains(source) OrElse source = "Paiements réguliers" OrElse source = "Paiements contestés") OrElse
               (nom = "Tiers" AndAlso source = "Remboursements et avoirs") Then
                    ' The payee box accepts free typing for bills, regular payments and refunds
                    ' (the "Tiers" field). For disputes it is a fixed list with a placeholder
                    ' first.
                    Dim combo As New ComboBox With {.Width = 455, .DropDownStyle = If(litige, ComboBoxStyle.DropDownList, ComboBoxStyle.DropDown)}
                    If litige Then combo.Items.Add(L("Choisir un bénéficiaire", "Select a payee"))
                    For Each beneficiaire In depot.Lire("Bénéficiaires")
                        Dim nomBeneficiaire = Texte(beneficiaire.Valeurs, {"Nom du bénéficiaire"})
                        If nomBeneficiaire.Length > 0 AndAlso Not combo.Items.Contains(nomBeneficiaire) Then combo.Items.Add(nomBeneficiaire)
                    Next
                    ' A payee passed in by the caller takes priority over the stored one.
                    Dim cur = If(beneficiaireInitial.Length > 0, beneficiaireInitial, Texte(valeurs, {nom}))
                    ' Dispute payees not in the list are appended and selected; with no value at
                    ' all, Math.Max falls back to the placeholder at index 0.
                    If litige Then
                        Dim idx = combo.FindStringExact(cur)
                        If idx < 0 AndAlso cur.Length > 0 Then
                            combo.Items.Add(cur)
                            idx = combo.Items.Count - 1
                        End If
                        combo.SelectedIndex = Math.Max(0, idx)
                    Else
                        combo.Text = cur
                    End If
                    ctrl = combo
                ElseIf nom = "Facture liée" AndAlso
                   (source = "Remboursements et avoirs" OrElse
                    source = "Paiements contestés") Then
                    ' Lists every bill as "<source> #<id>", the same label stored in the field.
                    ' For disputes, the displayed item also carries the bill number and the total
                    ' with two decimals and "CHF", separated by "—".
                    Dim combo As New ComboBox With {.Width = 520, .DropDownStyle = If(litige, ComboBoxStyle.DropDownList, ComboBoxStyle.DropDown)}
                    If litige Then combo.Items.Add(L("Aucune facture liée (facultatif)", "No linked bill (optional)"))
                    Dim cur = Texte(valeurs, {nom})
                    Dim idx = -1
                    For Each facture In ToutesFactures()
                        Dim libelle = facture.Source & " #" & facture.Id.ToString(CultureInfo.InvariantCulture)
                        Dim affichage = libelle
                        If litige Then affichage &= " — " & Texte(facture.Valeurs, {"Numéro de facture"}) & " — " & facture.Total.ToString("N2") & " CHF"
                        combo.Items.Add(affichage)
                        ' Matching compares the bare "<source> #<id>" label, not the longer
                        ' dispute display text, against the stored value.
                        If libelle = cur Then idx = combo.Items.Count - 1
                    Next
                    If litige Then
                        If idx < 0 AndAlso cur.Length > 0 Then
                            combo.Items.Add(cur)
                            idx = combo.Items.Count - 1
                        End If
                        combo.SelectedIndex = Math.Max(0, idx)
                    Else
                        combo.Text = cur
                    End If
                    ctrl = combo
                ElseIf nom = "Compte à débiter" AndAlso sourcesFactures.Contains(source) Then
                    Dim combo As New ComboBox With {.Width = 495, .DropDownStyle = ComboBoxStyle.DropDownList}
                    combo.Items.Add(L("Choisir un compte (facultatif)", "Select an account (optional)"))
                    ' Accounts are read from the local bank store at the repository path, and the
                    ' store is disposed as soon as the names are copied into the list.
                    Using banque As New BanqueLocale(depot.Chemin)
                        For Each compte In banque.ListeComptes(True)
                            combo.Items.Add(compte.Value)
                        Next
                    End Using
                    ' Both "Compte à débiter" and "Compte bancaire" are passed to Texte, so either
                    ' stored key can fill this field.
                    Dim cur = Texte(valeurs, {nom, "Compte bancaire"})
                    Dim idx = combo.FindStringExact(cur)
                    ' An account that is no longer listed is appended and selected rather than
                    ' lost; an empty value selects the placeholder.
                    If idx < 0 AndAlso cur.Length > 0 Then combo.Items.Add(cur) : idx = combo.Items.Count - 1
                    combo.SelectedIndex = Math.Max(0, idx)
                    ctrl = combo
                ElseIf nom = "Compte" AndAlso (source = "Paiements réguliers" OrElse source = "Remboursements et avoirs") Then
                    Dim combo As New ComboBox With {.Width = 495, .DropDownStyle = ComboBoxStyle.DropDownList}
                    combo.Items.Add(L("Choisir un compte (facultatif)", "Select an account (optional)"))
                    Using banque As New BanqueLocale(depot.Chemin)
                        For Each compte In banque.ListeComptes(True)
                            combo.Items.Add(compte.Value)
                        Next
                    End Using
                    Dim cur = Texte(valeurs, {nom})
                    Dim idx = combo.FindStringExact(cur)
                    If idx < 0 AndAlso cur.Length > 0 Then combo.Items.Add(cur) : idx = combo.Items.Count - 1
                    combo.SelectedIndex = Math.Max(0, idx)
                    ctrl = combo
                ElseIf nom = "Catégorie" Then
                    ' Categories are suggestions only; the DropDown style still allows any typed
                    ' category.
                    Dim combo As New ComboBox With {.Width = 440, .DropDownStyle = ComboBoxStyle.DropDown}
                    For Each categorie In OptionsSaisie.CategoriesDepenses(depot)
                        combo.Items.Add(categorie)
                    Next
                    combo.Text = Texte(valeurs, {nom})
                    ctrl = combo
                ElseIf litige AndAlso nom = "Montant contesté" Then
                    Dim montant As New NumericUpDown With {.Width = 270, .DecimalPlaces = 2, .Minimum = 0D, .Maximum = 999999999D, .Increment = 1D, .ThousandsSeparator = True}
                    ' Clamped before assignment because setting NumericUpDown.Value outside
                    ' Minimum..Maximum throws. A stored -5 shows as 0, and 2,000,000,000 shows as
                    ' 999,999,999.
                    montant.Value = Math.Min(montant.Maximum, Math.Max(0D, Nombre(Texte(valeurs, {nom}))))
                    ctrl = montant
                ElseIf nom = "Devise" Then
                    Dim combo As New ComboBox With {.Width = 190, .DropDownStyle = ComboBoxStyle.DropDownList}
                    combo.Items.AddRange({"CHF", "EUR", "USD", "GBP"})
                    Dim devise = Texte(valeurs, {nom})
                    combo.SelectedItem = If(devise.Length > 0, devise, "CHF")
                    ' A currency outside the four listed leaves SelectedIndex at -1, so it falls
                    ' back to CHF. A stored "JPY" is therefore shown, and saved again, as "CHF".
                    If combo.SelectedIndex < 0 Then combo.SelectedIndex = 0
                    ctrl = combo
                ElseIf nom = "Fréquence" OrElse nom = "Périodicité" OrElse nom = "Type (remboursement/avoir)" Then
                    Dim combo As New ComboBox With {.Width = 360, .DropDownStyle = ComboBoxStyle.DropDownList}
                    ' One combo handles both the frequency fields and the refund type. English
                    ' labels are used only for the refund type in refunds and for frequencies in
                    ' regular payments and subscriptions; every other case keeps the French
                    ' options.
                    Dim optionsFrequence = If(nom = "Type (remboursement/avoir)", {"Remboursement", "Avoir"}, {"Une seule fois", "Chaque semaine", "Chaque mois", "Tous les 3 mois", "Tous les 6 mois", "Chaque année"})
                    If remboursement AndAlso nom = "Type (remboursement/avoir)" AndAlso anglais Then
                        combo.Items.AddRange({"Refund", "Credit note"})
                    Else
                        If paiementRegulier OrElse abonnement Then
                            If anglais AndAlso (nom = "Fréquence" OrElse nom = "Périodicité") Then
                                For Each [option] In optionsFrequence
                                    combo.Items.Add(FrequenceEn([option]))
                                Next
                            Else
                                combo.Items.AddRange(optionsFrequence)
                            End If
                        Else
                            combo.Items.AddRange(optionsFrequence)
                        End If
                    End If
                    Dim valeurFrequence = Texte(valeurs, {nom})
                    If paiementRegulier OrElse abonnement Then
                        If (nom = "Fréquence" OrElse nom = "Périodicité") Then
                            ' An empty frequency for regular payments and subscriptions defaults
                            ' to monthly, and is translated in English so it matches the
                            ' translated items.
                            If valeurFrequence.Length = 0 Then valeurFrequence = "Chaque mois"
                            If anglais Then valeurFrequence = FrequenceEn(valeurFrequence)
                        End If
                    End If
                    If remboursement AndAlso nom = "Type (remboursement/avoir)" AndAlso anglais Then
                        If valeurFrequence = "Remboursement" Then valeurFrequence = "Refund"
                        If valeurFrequence = "Avoir" Then valeurFrequence = "Credit note"
                    End If
                    ' An empty value selects "Refund" for English refunds, otherwise the first
                    ' option ("Une seule fois" or "Remboursement"). Any unmatched value then falls
                    ' to index 0 on the next line.
                    combo.SelectedItem = If(valeurFrequence.Length > 0, valeurFrequence, If(remboursement AndAlso anglais, "Refund", optionsFrequence(0)))
                    If combo.SelectedIndex < 0 Then combo.SelectedIndex = 0
                    ctrl = combo
                ElseIf nom = "Actif" Then
                    ' The box stays ticked unless the stored value is "Non" in any case, so an
                    ' empty value means enabled; Contenu writes back "Oui" or "Non".
                    Dim box As New CheckBox With {.Text = L("Activé", "Enabled"), .Checked = Not Texte(valeurs, {nom}).Equals("Non", StringComparison.OrdinalIgnoreCase), .AutoSize = True}
                    ctrl = box
                ElseIf nom = "Statut" OrElse nom = "État du dossier" Then
                    Dim combo As New ComboBox With {.Width = 310, .DropDownStyle = ComboBoxStyle.DropDownList}
                    ' "Statut" holds bill payment states and "État du dossier" holds dispute case
                    ' states; only the dispute states are translated for English.
                    Dim options = If(nom = "Statut", {"À payer", "Partiellement payé", "Payé", "Annulé"}, {"Ouvert", "En cours", "En attente", "Clôturé"})
                    If litige AndAlso nom = "État du dossier" AndAlso anglais Then
                        For Each opt In options
                            combo.Items.Add(StatutLitigeEn(opt))
                        Next
                    Else
                        combo.Items.AddRange(options)
                    End If
                    Dim statutCourant = Texte(valeurs, {nom})
                    If litige AndAlso nom = "État du dossier" AndAlso anglais Then statutCourant = StatutLitigeEn(statutCourant)
                    ' An empty status selects "Open" for English disputes, otherwise the first
                    ' option.
                    combo.SelectedItem = If(statutCourant.Length > 0, statutCourant, If(litige AndAlso anglais, "Open", options(0)))
                    If combo.SelectedIndex < 0 Then combo.SelectedIndex = 0
                    ' The dispute case state is shown but locked in this form.
                    If litige AndAlso nom = "État du dossier" Then combo.Enabled = False
                    ctrl = combo
                ElseIf (nom = "Document joint" OrElse nom = "Document" OrElse nom = "Courrier joint") Then
                    ' The path box is read-only, so the path only changes through the Browse
                    ' dialog, which filters on PDF and common image types with an all-files
                    ' option.
                    Dim ligne As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False, .Width = 580, .Height = 48}
                    Dim chemin As New TextBox With {.Width = 390, .Text = Texte(valeurs, {nom}), .ReadOnly = True}
                    Dim boutonParcourir = Bouton(L("Parcourir...", "Browse..."), Sub()
                                                                                    Using dlg As New OpenFileDialog() With {.Filter = L("PDF et images", "PDF and images") & "|*.pdf;*.png;*.jpg;*.jpeg;*.webp|" & L("Tous les fichiers", "All files") & "|*.*"}
                                                                                        If dlg.ShowDialog(fiche) = DialogResult.OK Then chemin.Text = dlg.FileName
                                                                                    End Using
                                                                                End Sub, True)
                    ligne.Controls.Add(chemin)
                    ligne.Controls.Add(boutonParcourir)
                    ctrl = ligne
                ElseIf nom = "Notes" OrElse nom = "Raison" OrElse nom = "Motif" OrElse nom = "Description" Then
                    ' Long text fields get a fixed-height multiline box inside the scrolling
                    ' panel.
                    Dim zone As New TextBox With {.Multiline = True, .Height = 72, .Width = 510, .Text = Texte(valeurs, {nom})}
                    ctrl = zone
                Else
                    Dim valeur = Texte(valeurs, {nom})
                    ' An empty "Objet" takes the value stored under "Objet du paiement", and the
                    ' next two lines do the same for the reference and debit-account fields.
                    If valeur.Length = 0 AndAlso nom = "Objet" Then valeur = Texte(valeurs, {"Objet du paiement"})
                    If valeur.Length = 0 AndAlso nom = "Référence de paiement" Then valeur = Texte(valeurs, {"Numéro de référence", "Référence QR"})
                    ' Reached only for sources outside the bill list, because bill sources take
                    ' the account combo above.
                    If valeur.Length = 0 AndAlso nom = "Compte à débiter" Then valeur = Texte(valeurs, {"Compte bancaire"})
                    ctrl = New TextBox With {.Width = 510, .Text = valeur}
                End If
                ctrl.Margin = New Padding(2, 5, 0, 9)
                grille.Controls.Add(ctrl, 1, i)
                ' If a field name repeats, the later control replaces the earlier one here while
                ' both stay in the grid.
                controles(nom) = ctrl
            Next

            If sourcesFactures.Contains(source) Then
                ' The indexer requires both fields in ChampsPour's list for bill sources. TryCast
                ' gives Nothing when a field isn't a combo, and that skips the wiring.
                Dim benef = TryCast(controles("Bénéficiaire"), ComboBox)
                Dim categ = TryCast(controles("Catégorie"), ComboBox)
                If benef IsNot Nothing AndAlso categ IsNot Nothing Then
                    ' Copies the chosen payee's stored category into the category box. It runs
                    ' once right away, so opening a record also takes the category of a known
                    ' payee.
                    Dim choixBenef As Action = Sub()
                                                   Dim infos = depot.Lire("Bénéficiaires").
                                                  FirstOrDefault(Function(r) Texte(r.Valeurs, {"Nom du bénéficiaire"}) = benef.Text)
                                                   If infos IsNot Nothing Then categ.Text = Texte(infos.Valeurs, {"Catégorie"})
                                               End Sub
                    ' Only picking an item raises SelectedIndexChanged; typing a payee name
                    ' without picking it leaves the category unchanged.
                    AddHandler benef.SelectedIndexChanged, Sub() choixBenef()
                    choixBenef()
                End If
            End If
            If litige Then
                Dim facture = TryCast(controles("Facture liée"), ComboBox)
                Dim benefLitige = TryCast(controles("Bénéficiaire"), ComboBox)
                Dim contesteLitige = TryCast(controles("Montant contesté"), NumericUpDown)
                If facture IsNot Nothing AndAlso benefLitige IsNot Nothing AndAlso contesteLitige IsNot Nothing Then
                    AddHandler facture.SelectedIndexChanged, Sub()
                                                                 ' Keeps the text before the first "—", so "X #12 — …
                                                                 ' — 150.00 CHF" becomes "X #12" and is matched
                                                                 ' against the same label built when the list was
                                                                 ' filled. The placeholder matches no bill and
                                                                 ' changes nothing.
                                                                 Dim libelle = facture.SelectedItem?.ToString().Split("—"c)(0).Trim()
                                                                 Dim liee = ToutesFactures().
                                                  FirstOrDefault(Function(f) f.Source & " #" & f.Id.ToString(CultureInfo.InvariantCulture) = libelle)
                                                                 If liee IsNot Nothing Then
                                                                     Dim nomBeneficiaire = Texte(liee.Valeurs, {"Bénéficiaire"})
                                                                     Dim idx = benefLitige.FindStringExact(nomBeneficiaire)
                                                                     ' The linked bill's payee is selected, and appended
                                                                     ' first if it is missing from the list.
                                                                     If idx < 0 AndAlso nomBeneficiaire.Length > 0 Then benefLitige.Items.Add(nomBeneficiaire) : idx = benefLitige.Items.Count - 1
                                                                     benefLitige.SelectedIndex = Math.Max(0, idx)
                                                                     ' The amount due is held between 0 and the field Maximum
                                                                     ' so an out-of-range amount does not throw.
                                                                     contesteLitige.Value = Math.Min(contesteLitige.Maximum, Math.Max(0D, Nombre(Texte(liee.Valeurs, {"Montant dû"}))))
                                                                 End If
                                                             End Sub
                End If
            End If

            ' Boutons d'action
            ' Saving goes through LierAction, so a broken rule shows as a message and the form
            ' stays open.
            Dim enregistrer = Bouton(L("Enregistrer", "Save"), Sub() Return, False)
            ' The button's own handler does nothing; saving runs ValiderFormulaire with the
            ' source, the record, the name-keyed controls and the form itself.
            LierAction(enregistrer, Sub() ValiderFormulaire(source, item, controles, fiche))
            ' Cancel closes the dialog without saving, so ShowDialog returns.
            Dim annuler = Bouton(L("Annuler", "Cancel"), AddressOf fiche.Close, True)
            Dim ligneBoutons As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False, .Padding = New Padding(0, 12, 0, 0)}
            ligneBoutons.Controls.Add(enregistrer)
            ligneBoutons.Controls.Add(annuler)
            ' The button row goes in the extra last row and spans both columns.
            grille.Controls.Add(ligneBoutons, 0, champs.Length)
            grille.SetColumnSpan(ligneBoutons, 2)

            ' Blocks until the form closes, with the panel's form as owner.
            fiche.ShowDialog(FindForm())
        Finally
            ' Disposing the form also disposes every control created above.
            If fiche IsNot Nothing Then fiche.Dispose()
        End Try

        ' The panel is refreshed after a normal close, whether the user saved or cancelled.
        Actualiser()
    End Sub

    ''' <summary>Valeur saisie dans un contrôle</summary>

    Private Shared Function Contenu(ctrl As Control) As String
        ' Dates are written as two-digit day and month and four-digit year, separated by dots, in
        ' the invariant culture.
        If TypeOf ctrl Is DateTimePicker Then Return DirectCast(ctrl, DateTimePicker).Value.ToString("dd.MM.yyyy", CultureInfo.InvariantCulture)
        ' Returns the displayed text, so English labels chosen in the combos are returned as
        ' shown.
        If TypeOf ctrl Is ComboBox Then Return DirectCast(ctrl, ComboBox).Text.Trim()
        ' The invariant culture always writes the decimal separator as a period, whatever the
        ' interface language.
        If TypeOf ctrl Is NumericUpDown Then Return DirectCast(ctrl, NumericUpDown).Value.ToString(CultureInfo.InvariantCulture)
        If TypeOf ctrl Is CheckBox Then Return If(DirectCast(ctrl, CheckBox).Checked, "Oui", "Non")
        ' Document fields are a panel holding a path box; the first TextBox in it is the path.
        If TypeOf ctrl Is FlowLayoutPanel Then Return DirectCast(ctrl, FlowLayoutPanel).Controls.OfType(Of TextBox)().First().Text
        ' Plain text boxes, including multiline ones, are returned trimmed.
        Return ctrl.Text.Trim()
    End Function
End Class
