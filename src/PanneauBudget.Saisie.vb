' Editer builds and shows a modal entry dialog for one record of the current section, chosen by
' comparing rubrique.Titre with fixed titles. The values come from a copy source, an existing
' record or an empty set, with section defaults added for brand-new records. Each editable field
' gets a label and an editor in a two-column grid. For shared expenses, handlers keep the two
' percentage shares summing to 100 and refresh the payment labels and the summary box on every
' change. The dialog is shown in a loop until the values validate and are saved, or the user
' cancels. NouvelleLigne and TableResultats build result tables whose first column is always a
' Long "ID".
Imports System.Globalization

Partial Public NotInheritable Class PanneauBudget
    Inherits UserControl
    ''' <summary>
    ''' A Nothing fiche means a new record. When copier is given, its values seed the form instead
    ''' of the record's, but the save still uses fiche's Id (0 when fiche is Nothing).
    ''' </summary>
    Private Sub Editer(fiche As FicheLocale, Optional copier As Dictionary(Of String, String) = Nothing)
        ' The dictionary copy constructor gives the dialog its own set, so edits do not touch
        ' fiche.Valeurs until a save succeeds. The source is copier first, then fiche.Valeurs,
        ' then an empty set.
        Dim valeurs As New Dictionary(Of String, String)(If(copier, If(fiche Is Nothing, New Dictionary(Of String, String), fiche.Valeurs)))
        ' The section defaults below apply only when both fiche and copier are Nothing, so an
        ' edited or duplicated record keeps its own dates and shares.
        If rubrique.Titre = "Dépenses annuelles à prévoir" AndAlso fiche Is Nothing AndAlso copier Is Nothing Then
            ' Dates are stored as invariant yyyy-MM-dd text, the same form the save loop writes
            ' for every DateTimePicker.
            valeurs("Date d’échéance") = Date.Today.AddYears(1).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        End If
        If rubrique.Titre = "Objectifs d’épargne" AndAlso fiche Is Nothing AndAlso copier Is Nothing Then
            valeurs("Date cible") = Date.Today.AddYears(1).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        End If
        If rubrique.Titre = "Scénarios de budget" AndAlso fiche Is Nothing AndAlso copier Is Nothing Then
            valeurs("Date d’application") = Date.Today.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        End If
        If rubrique.Titre = "Dépenses partagées" AndAlso fiche Is Nothing AndAlso copier Is Nothing Then
            ' Starts at an even split with nothing paid. The ValueChanged handlers further down
            ' keep the two shares summing to 100.
            valeurs("Part personne 1 (%)") = "50"
            valeurs("Part personne 2 (%)") = "50"
            valeurs("Payé personne 1") = "0"
            valeurs("Payé personne 2") = "0"
            valeurs("Déjà remboursé") = "0"
        End If
        Dim fenetre As New Form With {
            .Text = L("Saisie — ", "Entry — ") & rubrique.Titre,
            .StartPosition = FormStartPosition.CenterParent,
            .MinimumSize = New Size(650, 530)
        }
        ' This is only the starting size. The three sections handled below replace it with a size
        ' fitted to the screen.
        fenetre.Size = If(rubrique.Titre = "Dépenses partagées", New Size(1260, 1000), New Size(870, 830))
        fenetre.Font = New Font("Segoe UI", 11)
        fenetre.BackColor = Color.White
        fenetre.AutoScaleMode = AutoScaleMode.Dpi
        Using fenetre
            Dim partage = rubrique.Titre = "Dépenses partagées"
            Dim objectif = rubrique.Titre = "Objectifs d’épargne"
            Dim scenario = rubrique.Titre = "Scénarios de budget"
            If scenario Then
                Dim zoneEcran = Screen.FromControl(FindForm()).WorkingArea
                ' Example: with a 1920×1040 working area, the width is Min(1040, Max(820, 1870)) =
                ' 1040 and the height is Min(780, Max(625, 990)) = 780. With a 800×600 area, the
                ' floors win and give 820×625.
                fenetre.Size = New Size(Math.Min(1040, Math.Max(820, zoneEcran.Width - 50)), Math.Min(780, Math.Max(625, zoneEcran.Height - 50)))
                ' The minimum is capped by the size just chosen, so MinimumSize never exceeds Size
                ' on a small screen.
                fenetre.MinimumSize = New Size(Math.Min(860, fenetre.Width), Math.Min(630, fenetre.Height))
            End If

            If objectif Then
                Dim zoneEcran = Screen.FromControl(FindForm()).WorkingArea
                fenetre.Size = New Size(Math.Min(1040, Math.Max(820, zoneEcran.Width - 50)), Math.Min(790, Math.Max(620, zoneEcran.Height - 50)))
                fenetre.MinimumSize = New Size(Math.Min(860, fenetre.Width), Math.Min(630, fenetre.Height))
            End If

            If partage Then
                Dim zoneEcran = Screen.FromControl(FindForm()).WorkingArea
                fenetre.Size = New Size(Math.Min(1260, Math.Max(760, zoneEcran.Width - 50)), Math.Min(1000, Math.Max(680, zoneEcran.Height - 50)))
                fenetre.MinimumSize = New Size(Math.Min(760, fenetre.Width), Math.Min(650, fenetre.Height))
            End If
            ' Rows: the form takes the remaining height, then a 160 px explanation row for shared
            ' expenses only, then a 75 px button row. This is why the buttons' row index depends
            ' on partage.
            Dim base As New TableLayoutPanel With {
                .Dock = DockStyle.Fill,
                .RowCount = If(partage, 3, 2),
                .ColumnCount = 1,
                .Padding = New Padding(22, 18, 22, 18)
            }
            base.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            If partage Then
                base.RowStyles.Add(New RowStyle(SizeType.Absolute, 160))
            End If
            base.RowStyles.Add(New RowStyle(SizeType.Absolute, 75))
            fenetre.Controls.Add(base)
            ' These computed fields get no editor, so the save loop never overwrites them;
            ' whatever valeurs already holds for them is kept.
            Dim champsSaisie = Champs().Where(Function(champ) champ <> "Dépenses réalisées" AndAlso champ <> "Reste disponible" AndAlso champ <> "Provision mensuelle" AndAlso champ <> "Remboursement à effectuer" AndAlso champ <> "Reste à rembourser").ToList()
            ' GrowStyle FixedSize makes the panel throw once RowCount is exceeded, so RowCount
            ' must equal the number of field rows plus the filler row added for goals and
            ' scenarios.
            Dim formulaire As New TableLayoutPanel With {
                .Dock = DockStyle.Fill,
                .AutoScroll = True,
                .ColumnCount = 2,
                .RowCount = champsSaisie.Count + If(objectif OrElse scenario, 1, 0),
                .GrowStyle = TableLayoutPanelGrowStyle.FixedSize,
                .Padding = New Padding(4, 3, 12, 5)
            }
            If objectif OrElse scenario Then
                formulaire.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 340))
                formulaire.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            Else
                ' Shared expenses split the width 50/50; the other sections give labels 37% and
                ' editors 63%.
                formulaire.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, If(partage, 50, 37)))
                formulaire.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, If(partage, 50, 63)))
            End If
            For Each champ In champsSaisie
                ' Row heights by field: Notes and Description get 100, and shared payment rows 92
                ' to fit their two-line labels. Example: an ordinary field in a non-shared section
                ' gets 57 px.
                Dim espace As Single =
                    If(champ = "Notes" OrElse champ = "Description", 100S,
                    If(partage AndAlso (champ = "Payé personne 1" OrElse champ = "Payé personne 2"), 92S,
                    If(partage AndAlso champ = "Déjà remboursé", 90S,
                    If(partage, 66S, 57S))))
                formulaire.RowStyles.Add(New RowStyle(SizeType.Absolute, espace))
            Next
            If objectif OrElse scenario Then
                ' The percent-sized filler row absorbs leftover height, so the fixed rows stay
                ' packed at the top.
                formulaire.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            End If
            base.Controls.Add(formulaire, 0, 0)

            Dim controles As New Dictionary(Of String, Control)
            Dim etiquettesPaies As New Dictionary(Of String, Label)
            Dim indexRangee = 0
            ' Layout is suspended while every label and editor is added, then recomputed once by
            ' ResumeLayout(True).
            formulaire.SuspendLayout()
            For Each champ In champsSaisie
                ' Shared-expense payment rows get a two-line label here;
                ' MettreAJourEtiquettesPayes replaces it with the typed names once the handlers
                ' run.
                Dim libelleColonneGauche = If(partage AndAlso champ = "Déjà remboursé",
                    L("Remboursement déjà versé à l'autre (CHF)", "Already repaid to the other person (CHF)"),
                    If(partage AndAlso champ = "Payé personne 1",
                        L("Payé au bénéficiaire" & Environment.NewLine & "par personne 1 (CHF)", "Paid to beneficiary" & Environment.NewLine & "by person 1 (CHF)"),
                        If(partage AndAlso champ = "Payé personne 2",
                            L("Payé au bénéficiaire" & Environment.NewLine & "par personne 2 (CHF)", "Paid to beneficiary" & Environment.NewLine & "by person 2 (CHF)"),
                            Libelle(champ))))
                Dim etiquette As New Label With {
                    .Text = libelleColonneGauche,
                    .Dock = DockStyle.Fill,
                    .AutoSize = False,
                    .AutoEllipsis = False,
                    .Font = New Font("Segoe UI", 10, FontStyle.Bold),
                    .TextAlign = If((objectif AndAlso champ <> "Description") OrElse partage OrElse scenario, ContentAlignment.MiddleLeft, ContentAlignment.TopLeft),
                    .Margin = If(objectif OrElse scenario, New Padding(3, 6, 10, 4), New Padding(3, 8, 8, 4)),
                    .Padding = New Padding(0, If(objectif OrElse scenario, 0, 2), 0, 0)
                }
                formulaire.Controls.Add(etiquette, 0, indexRangee)
                ' Only the two payment labels are kept, so their text can follow the names typed
                ' in "Personne 1" and "Personne 2".
                If partage AndAlso (champ = "Payé personne 1" OrElse champ = "Payé personne 2") Then etiquettesPaies(champ) = etiquette

                Dim controle As Control
                ' The first matching test picks the editor: date picker, numeric box, category
                ' combo, account list, or a text box for everything else.
                If EstChampDate(champ) Then
                    Dim dates As New DateTimePicker
                    dates.Format = DateTimePickerFormat.Short
                    dates.Width = 260
                    ' When the stored text gives no date (the default Date), the picker opens on
                    ' today.
                    dates.Value = If(Jour(Texte(valeurs, champ)) = Nothing, Date.Today, Jour(Texte(valeurs, champ)))
                    If rubrique.Titre = "Objectifs d’épargne" OrElse rubrique.Titre = "Scénarios de budget" Then
                        dates.Format = DateTimePickerFormat.Custom
                        ' Goals and scenarios show an explicit day/month order that follows the
                        ' interface language rather than the system short format.
                        dates.CustomFormat = If(anglais, "MM/dd/yyyy", "dd.MM.yyyy")
                    End If
                    controle = dates
                ElseIf champ = "Mois" OrElse champ = "Année" OrElse champ.Contains("(%)") OrElse EstChampMontant(champ) Then
                    ' A Decimal set to Nothing is 0, so amounts and percentages cannot go below
                    ' zero. Months are limited to 1–12, years to 1900–2100, percentages to 0–100,
                    ' and other amounts to 999999999.
                    Dim minimum As Decimal = Nothing
                    Dim maximum As Decimal = 999999999
                    If champ = "Mois" Then
                        minimum = 1
                        maximum = 12
                    End If
                    If champ = "Année" Then
                        minimum = 1900
                        maximum = 2100
                    End If
                    If champ.Contains("(%)") Then
                        maximum = 100
                    End If
                    Dim montant = Nombre(Texte(valeurs, champ))
                    ' A missing month or year is taken from the period currently shown, so a new
                    ' monthly entry opens on the displayed month.
                    If champ = "Mois" AndAlso montant = Nothing Then montant = periode.Value.Month
                    If champ = "Année" AndAlso montant = Nothing Then montant = periode.Value.Year
                    controle = New NumericUpDown With {
                        .DecimalPlaces = If(champ = "Mois" OrElse champ = "Année", 0, 2),
                        .Minimum = minimum,
                        .Maximum = maximum,
                        .Value = Math.Max(minimum, Math.Min(maximum, montant)),
                        .Width = 320,
                        .Height = 38,
                        .ThousandsSeparator = True
                    }
                ElseIf champ = "Catégorie" Then
                    ' DropDown lets the user type a category that is not in the suggested list.
                    Dim liste As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDown, .Width = 410}
                    For Each choix In OptionsSaisie.CategoriesDepenses(depot) : liste.Items.Add(choix) : Next
                    liste.Text = Texte(valeurs, champ)
                    controle = liste
                ElseIf champ = "Compte d’épargne" OrElse champ = "Compte de réserve" Then
                    ' DropDownList allows only listed accounts. The blank first entry stands for
                    ' "no account", and the BanqueLocale is disposed as soon as the list is
                    ' filled.
                    Dim liste As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 370}
                    liste.Items.Add("")
                    Using banque As New BanqueLocale(depot.Chemin)
                        For Each compte In banque.ListeComptes(False)
                            liste.Items.Add(compte.Value)
                        Next
                    End Using
                    Dim index = liste.FindStringExact(Texte(valeurs, champ))
                    ' A stored account name that is no longer listed falls back to the blank
                    ' entry, so saving would clear it.
                    liste.SelectedIndex = If(index >= 0, index, 0)
                    controle = liste
                Else
                    Dim zone As New TextBox With {
                        .Width = 410,
                        .Height = If(champ = "Notes" OrElse champ = "Description", 80, 38),
                        .Multiline = (champ = "Notes" OrElse champ = "Description")
                    }
                    zone.Text = Texte(valeurs, champ)
                    controle = zone
                End If
                controle.Margin = New Padding(2, 6, 3, 5)
                controle.Anchor = AnchorStyles.Left Or AnchorStyles.Right
                If partage Then
                    ' Shared-expense editors are also anchored to the top and pushed down, to line
                    ' up with the taller two-line labels.
                    controle.Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top
                    controle.Margin = New Padding(2, 11, 3, 5)
                End If
                If objectif AndAlso champ = "Description" Then
                    controle.Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top
                    controle.Margin = New Padding(2, 6, 3, 4)
                End If
                If TypeOf controle Is TextBox Then
                    Dim zone = CType(controle, TextBox)
                    ' Single-line text boxes get height 40, overriding the 38 set at creation;
                    ' multiline boxes keep 80.
                    If Not zone.Multiline Then zone.Height = 40
                End If
                formulaire.Controls.Add(controle, 1, indexRangee)
                ' Editors are keyed by field name. The save loop and the shared-expense handlers
                ' look them up by that name.
                controles(champ) = controle
                indexRangee += 1
            Next
            formulaire.ResumeLayout(True)

            If partage Then
                ' Renaming a person immediately relabels that person's payment row.
                Dim actualiserInterface As Action = Sub() MettreAJourEtiquettesPayes(controles, etiquettesPaies)
                AddHandler controles("Personne 1").TextChanged, Sub(expediteur, ea)
                                                                    actualiserInterface()
                                                                End Sub
                AddHandler controles("Personne 2").TextChanged, Sub(expediteur, ea)
                                                                    actualiserInterface()
                                                                End Sub
                actualiserInterface()
                Dim part1 = CType(controles("Part personne 1 (%)"), NumericUpDown)
                Dim part2 = CType(controles("Part personne 2 (%)"), NumericUpDown)
                ' Setting one share raises the other box's ValueChanged. The aTerminer flag stops
                ' that handler from writing back, which would otherwise recurse. Example: set
                ' share 1 to 70, share 2 becomes 30, and its handler returns at once.
                Dim aTerminer = False
                AddHandler part1.ValueChanged, Sub(expediteur, ea)
                                                   If aTerminer Then Return
                                                   aTerminer = True
                                                   part2.Value = 100 - part1.Value
                                                   aTerminer = False
                                                   actualiserInterface()
                                               End Sub
                AddHandler part2.ValueChanged, Sub(expediteur, ea)
                                                   If aTerminer Then Return
                                                   aTerminer = True
                                                   part1.Value = 100 - part2.Value
                                                   aTerminer = False
                                                   actualiserInterface()
                                               End Sub
                ' A read-only, borderless box in the 160 px row shows the live split summary and
                ' warnings; TabStop is off so keyboard navigation skips it.
                Dim explication As New TextBox With {
                    .Dock = DockStyle.Fill,
                    .Multiline = True,
                    .ReadOnly = True,
                    .TabStop = False,
                    .ScrollBars = ScrollBars.Vertical,
                    .WordWrap = True,
                    .BorderStyle = BorderStyle.None,
                    .Font = New Font("Segoe UI", 10, FontStyle.Bold),
                    .Margin = New Padding(8, 5, 8, 5),
                    .BackColor = Color.FromArgb(237, 246, 255),
                    .ForeColor = Color.FromArgb(25, 62, 105)
                }
                base.Controls.Add(explication, 0, 1)
                Dim actualiserExplication As Action = Sub() MettreAJourExplicationPartage(controles, explication)
                ' Every editor triggers a recomputation. Numeric boxes use ValueChanged, which
                ' also fires when the share handlers change values in code.
                For Each paire In controles
                    Dim numerique = TryCast(paire.Value, NumericUpDown)
                    If numerique IsNot Nothing Then
                        AddHandler numerique.ValueChanged, Sub(expediteur, ea)
                                                               actualiserExplication()
                                                           End Sub
                    Else
                        AddHandler paire.Value.TextChanged, Sub(expediteur, ea)
                                                                actualiserExplication()
                                                            End Sub
                    End If
                Next
                ' Called once so the summary is filled before the dialog first appears.
                actualiserExplication()
            End If

            ' With RightToLeft flow, the first button added (Save) sits at the far right.
            Dim actions As New FlowLayoutPanel With {
                .Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False,
                .Padding = New Padding(0, 9, 6, 0)
            }
            Dim enregistrer As New Button With {
                .Text = L("Enregistrer", "Save"), .Width = 210, .Height = 48, .DialogResult = DialogResult.OK,
                .BackColor = bleu, .ForeColor = Color.White, .Font = New Font("Segoe UI", 11, FontStyle.Bold)
            }
            Dim annuler As New Button With {
                .Text = L("Annuler", "Cancel"), .Width = 170, .Height = 48, .DialogResult = DialogResult.Cancel,
                .Font = New Font("Segoe UI", 11, FontStyle.Bold)
            }
            actions.Controls.Add(enregistrer)
            actions.Controls.Add(annuler)
            base.Controls.Add(actions, 0, If(partage, 2, 1))
            ' Enter triggers Save and Escape triggers Cancel; each button's DialogResult closes
            ' the dialog.
            fenetre.AcceptButton = enregistrer
            fenetre.CancelButton = annuler

            ' A form closed by a DialogResult is only hidden, so each pass reshows the same
            ' controls with the user's input intact. Only a successful save exits; Cancel ends the
            ' loop, and Using disposes the form afterwards.
            Do While fenetre.ShowDialog(FindForm()) = DialogResult.OK
                ' Numbers are written in invariant culture (a dot as decimal separator), dates as
                ' yyyy-MM-dd, and any other text trimmed.
                For Each controle In controles
                    If TypeOf controle.Value Is NumericUpDown Then
                        Dim montant = CType(controle.Value, NumericUpDown)
                        valeurs(controle.Key) = montant.Value.ToString(CultureInfo.InvariantCulture)
                    ElseIf TypeOf controle.Value Is DateTimePicker Then
                        Dim dates = CType(controle.Value, DateTimePicker)
                        valeurs(controle.Key) = dates.Value.Date.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
                    Else
                        valeurs(controle.Key) = controle.Value.Text.Trim()
                    End If
                Next
                Try
                    ' Any exception from validation or saving lands in the Catch below, which
                    ' shows the message and lets the loop reopen the dialog.
                    ValiderValeurs(valeurs, If(fiche Is Nothing, 0, fiche.Id))
                    If partage Then
                        Dim personne1AZeroPourCent = Nombre(Texte(valeurs, "Part personne 1 (%)")) = Nothing
                        Dim personne2AZeroPourCent = Nombre(Texte(valeurs, "Part personne 2 (%)")) = Nothing
                        ' montantAvance is what the zero-share person paid. It stays 0 when
                        ' neither share is 0.
                        Dim montantAvance = If(personne1AZeroPourCent, Nombre(Texte(valeurs, "Payé personne 1")), If(personne2AZeroPourCent, Nombre(Texte(valeurs, "Payé personne 2")), Nothing))
                        If (personne1AZeroPourCent OrElse personne2AZeroPourCent) AndAlso montantAvance > Nothing Then
                            Dim personneSansPart = Texte(valeurs, If(personne1AZeroPourCent, "Personne 1", "Personne 2"))
                            ' The default button is No, and anything other than Yes returns to the
                            ' dialog without saving.
                            If MessageBox.Show(L("ATTENTION : ", "WARNING: ") & personneSansPart & L(" supporte 0 % de la dépense mais a payé ", " bears 0% of the expense but paid ") & Geld(montantAvance) & L(" CHF au bénéficiaire.", " CHF to the beneficiary.") & Environment.NewLine & Environment.NewLine & L("Si seule l'autre personne paie, remettez ce paiement à 0 CHF. Si cette somme est une avance réelle faite à sa place, vous pouvez la conserver : le remboursement entre personnes sera calculé séparément.", "If only the other person pays, set this payment to CHF 0. If this was a real advance made on their behalf, you may keep it: the repayment between people will be calculated separately.") & Environment.NewLine & Environment.NewLine & L("Confirmez-vous cette avance et l'enregistrement ?", "Do you confirm this advance and want to save?"), L("Vérification de la part à 0 %", "Check 0% share"), MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                                Continue Do
                            End If
                        End If
                    End If
                    ' Monthly and annual budgets are saved through EnregistrerBudgetSynchronise.
                    ' Other sections go to depot.Enregistrer with Id 0 for a new record, and
                    ' shared expenses pass only the values returned by SaisiesPartageUniquement.
                    If rubrique.Titre = "Mon budget mensuel" OrElse rubrique.Titre = "Budget annuel" Then
                        EnregistrerBudgetSynchronise(valeurs, fiche)
                    Else
                        depot.Enregistrer(rubrique.Titre, If(partage, SaisiesPartageUniquement(valeurs), valeurs), If(fiche Is Nothing, 0, fiche.Id))
                    End If
                    If rubrique.Titre = "Mon budget mensuel" Then
                        ' After a save, the view moves to the saved month. For the annual budget,
                        ' the year changes but the current month is kept.
                        ChangerMois(New Date(CInt(Nombre(Texte(valeurs, "Année"))), CInt(Nombre(Texte(valeurs, "Mois"))), 1))
                    ElseIf rubrique.Titre = "Budget annuel" Then
                        ChangerMois(New Date(CInt(Nombre(Texte(valeurs, "Année"))), periode.Value.Month, 1))
                    End If
                    Actualiser()
                    Exit Do
                Catch ex As Exception
                    ' Exception messages are shown as raised, or passed through Traductions when
                    ' the interface is in English.
                    MessageBox.Show(If(anglais, New Traductions().T(ex.Message, "en"), ex.Message), L("Vérifiez les informations", "Check the information"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End Try
            Loop
        End Using
    End Sub

    ''' <summary>
    ''' The payment labels name the persons typed in "Personne 1" and "Personne 2"; an empty name
    ''' keeps the base text.
    ''' </summary>
    Private Sub MettreAJourEtiquettesPayes(controles As Dictionary(Of String, Control), etiquettes As Dictionary(Of String, Label))
        ' Example: an empty "Personne 2" name produces "par personne 2 (CHF)"; a typed name
        ' replaces "personne 2".
        For Each numero In {"1", "2"}
            Dim nom = controles("Personne " & numero).Text.Trim()
            etiquettes("Payé personne " & numero).Text = L("Payé au bénéficiaire" & Environment.NewLine & "par " & If(nom = "", "personne " & numero, nom) & " (CHF)", "Paid to beneficiary" & Environment.NewLine & "by " & If(nom = "", "person " & numero, nom) & " (CHF)")
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds a value set from the live editors, as the save loop does, so the summary reflects
    ''' unsaved input. It writes only to the explanation box.
    ''' </summary>
    Private Sub MettreAJourExplicationPartage(controles As Dictionary(Of String, Control), explication As TextBox)
        Dim valeurs As New Dictionary(Of String, String)()

        For Each paire In controles
            Dim ctrl = paire.Value

            If TypeOf ctrl Is NumericUpDown Then
                Dim nud = DirectCast(ctrl, NumericUpDown)
                valeurs(paire.Key) = nud.Value.ToString(CultureInfo.InvariantCulture)
            Else
                valeurs(paire.Key) = ctrl.Text.Trim()
            End If
        Next

        Try
            ' La preview passe par le même contrôle final, donc il n'y a plus de calcul caché.
            CalculerRemboursementPartage(valeurs, True)

            ' "Reste non payé", "Part CHF personne 1/2", "Qui rembourse" and "À rembourser à" have
            ' no editor, so their values can only come from the call above filling valeurs.
            Dim montant = Nombre(Texte(valeurs, "Montant"))
            Dim payePersonne1 = Nombre(Texte(valeurs, "Payé personne 1"))
            Dim payePersonne2 = Nombre(Texte(valeurs, "Payé personne 2"))
            Dim resteNonPaye = Nombre(Texte(valeurs, "Reste non payé"))

            Dim personne1 = controles("Personne 1").Text.Trim()
            Dim personne2 = controles("Personne 2").Text.Trim()
            Dim part1 = Nombre(Texte(valeurs, "Part CHF personne 1"))
            Dim part2 = Nombre(Texte(valeurs, "Part CHF personne 2"))
            ' What each person still has to fund is their share minus what they paid, floored at
            ' zero. Example: share 60 and paid 20 gives 40; paid 80 gives 0.
            Dim solde1 = Math.Max(0D, part1 - payePersonne1)
            Dim solde2 = Math.Max(0D, part2 - payePersonne2)

            Dim [resume] As String = L("Dépense : ", "Expense: ") & Geld(montant) _
                                  & L(" | Déjà payé au bénéficiaire : ", " | Already paid to vendor: ") & Geld(payePersonne1 + payePersonne2) _
                                  & L(" | Non payé : ", " | Unpaid: ") & Geld(resteNonPaye) & Environment.NewLine _
                                  & personne1 & L(" : part ", ": share ") & Geld(part1) & L(", payé ", ", paid ") & Geld(payePersonne1) & L(", reste à financer ", ", still to fund ") & Geld(solde1) & Environment.NewLine _
                                  & personne2 & L(" : part ", ": share ") & Geld(part2) & L(", payé ", ", paid ") & Geld(payePersonne2) & L(", reste à financer ", ", still to fund ") & Geld(solde2) & Environment.NewLine

            Dim remboursementAEffectuer = Nombre(Texte(valeurs, "Remboursement à effectuer"))
            Dim dejaRembourse = Nombre(Texte(valeurs, "Déjà remboursé"))
            Dim resteARembourser = Nombre(Texte(valeurs, "Reste à rembourser"))
            Dim debiteur = Texte(valeurs, "Qui rembourse")

            ' The repayment line appears only for a positive amount; otherwise an explicit "no
            ' repayment" line is shown.
            If remboursementAEffectuer > 0D Then
                [resume] &= debiteur & L(" rembourse ", " repays ") & Texte(valeurs, "À rembourser à") & " : " & Geld(remboursementAEffectuer) & L(" | Déjà remboursé : ", " | Already repaid: ") & Geld(dejaRembourse) & L(" | Reste : ", " | Remaining: ") & Geld(resteARembourser)
            Else
                [resume] &= L("Aucun remboursement entre personnes (0,00).", "No reimbursement between people (0.00).")
            End If

            ' Cas 100% / 0% : voir CalculerRemboursementPartage. Quand une seule
            ' personne supporte la dépense (part = 0), la personne concernée peut ou non avoir
            ' réellement avancé des fonds ; tout montant non nul doit donc attirer l'attention.
            Dim partUneEstNulle = CType(controles("Part personne 1 (%)"), NumericUpDown).Value = 0D
            ' The zero-share test reads the numeric boxes directly, so it matches the boxes the
            ' share handlers keep at a sum of 100.
            Dim partDeuxEstNulle = CType(controles("Part personne 2 (%)"), NumericUpDown).Value = 0D

            If partUneEstNulle OrElse partDeuxEstNulle Then
                Dim personneNulle = If(partUneEstNulle, personne1, personne2)
                Dim montantNulle = If(partUneEstNulle, payePersonne1, payePersonne2)
                Dim messageNul As String

                ' A zero-share person who paid something turns the box orange. Otherwise it stays
                ' blue and only notes the 100/0 split.
                If montantNulle > 0D Then
                    messageNul = L("ATTENTION : ", "WARNING: ") & personneNulle & L(" a une part de 0 %, mais a payé ", " has a 0% share, but paid ") & Geld(montantNulle) & L(" CHF au bénéficiaire. Vérifiez cette avance avant d'enregistrer.", " CHF to the beneficiary. Confirm this advance before saving.")
                    explication.BackColor = Color.FromArgb(255, 241, 213)
                Else
                    messageNul = L("UNE SEULE PERSONNE SUPPORTE LA DÉPENSE (100 % / 0 %) : ", "ONE PERSON BEARS THE EXPENSE (100% / 0%): ") & personneNulle & L(" est à 0 % et son paiement est à 0 CHF.", " has a 0% share and paid CHF 0.")
                    explication.BackColor = Color.FromArgb(237, 246, 255)
                End If
                ' The warning or tip is placed before the figures so it is read first.
                [resume] = messageNul & Environment.NewLine & [resume]
            Else
                explication.BackColor = Color.FromArgb(237, 246, 255)
                [resume] = L("CONSEIL : si une seule personne supporte la dépense, mettez sa part à 100 % et l'autre à 0 % ; le paiement de la personne à 0 % reste à 0 CHF sauf avance réelle.", "TIP: if one person alone bears the expense, set their share to 100% and the other to 0%; the 0%-share person's payment stays at CHF 0 unless they truly advanced funds.") & Environment.NewLine & [resume]
            End If

            explication.Text = [resume]
        Catch ex As InvalidOperationException
            explication.BackColor = Color.FromArgb(255, 241, 213)
            explication.Text = L("SAISIE INVALIDE — ", "INVALID ENTRY — ") & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Cells fill columns 1 onward, after the ID column. Extra cells are dropped and missing ones
    ''' stay empty. Example: with ID plus 3 columns and 5 cells, Min(5, 3) limits the loop to
    ''' indices 0–2.
    ''' </summary>
    Private Sub NouvelleLigne(t As DataTable, identifiant As Long, ParamArray cellules As String())
        Dim ligne = t.NewRow()
        ligne("ID") = identifiant
        For i = 0 To Math.Min(cellules.Length, t.Columns.Count - 1) - 1
            ligne(i + 1) = cellules(i)
        Next
        t.Rows.Add(ligne)
    End Sub

    ''' <summary>
    ''' Builds a table whose column 0 is a Long "ID", as NouvelleLigne expects, followed by the
    ''' named columns typed as String by default. A repeated name makes Columns.Add throw.
    ''' </summary>
    Private Function TableResultats(ParamArray colonnes As String()) As DataTable
        Dim t As New DataTable
        t.Columns.Add("ID", GetType(Long))
        For Each colonne In colonnes : t.Columns.Add(colonne) : Next
        Return t
    End Function
End Class
