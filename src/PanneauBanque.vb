''' <summary>
''' Builds one of four banking screens, chosen by the section title passed to the constructor: the
''' account list, account transactions, internal transfers, or statement review and matching. The
''' constructor lays out five stacked rows (action buttons, input cards, an indicator strip, a
''' read-only grid and a help line). CreerInterface then fills the buttons and inputs for the chosen
''' section, and Rafraichir reloads the account lists before ChargerGrille rebinds the grid and
''' recomputes the indicators. Every header button runs its action through Executer, which turns any
''' thrown exception into a warning box, so the action methods report invalid input by throwing. All
''' reads and writes go through one BanqueLocale instance opened on the database path and disposed
''' with the control.
''' </summary>
Public Class PanneauBanque
    Inherits UserControl

    ''' <summary>
    ''' Combo box item that pairs an account id with its display name; lists hold these objects so
    ''' that the id can be read back from the selection.
    ''' </summary>
    Private NotInheritable Class OptionCompte
        Public ReadOnly Id As Long
        Public ReadOnly Nom As String

        Public Sub New(numero As Long, libelleCompte As String)
            Id = numero
            Nom = libelleCompte
        End Sub

        ''' <summary>
        ''' ComboBox shows an item through ToString, and EnregistrerTransfert reuses it to name both
        ''' accounts in its confirmation text.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Nom
        End Function
    End Class

    ''' <summary>
    ''' Repository created in the constructor from the database path and disposed by the Disposed
    ''' handler; every load, save, import and delete in this control goes through it.
    ''' </summary>
    Private ReadOnly depot As BanqueLocale
    Private ReadOnly baseApp As BaseLocale
    ''' <summary>
    ''' Must equal one of the four exact French section titles: TitresIndicateursPro throws for any
    ''' other value while the constructor runs, so no screen is ever built for an unknown section.
    ''' </summary>
    Private ReadOnly rubrique As String
    ''' <summary>
    ''' True only when the language code is exactly "en"; any other code, including "EN", falls back
    ''' to French texts.
    ''' </summary>
    Private ReadOnly anglais As Boolean
    Private ReadOnly bleu As Color = Color.FromArgb(5, 118, 214)
    Private ReadOnly zone As New TableLayoutPanel()
    Private ReadOnly grille As New DataGridView()
    Private ReadOnly entete As New FlowLayoutPanel()
    Private ReadOnly saisie As New FlowLayoutPanel()

    ''' <summary>
    ''' These input controls are created only by the sections that use them and stay Nothing
    ''' elsewhere: compte is absent from the account list, destination exists only for transfers,
    ''' and afficherTousComptes only for transactions and review. Code shared by all sections checks
    ''' for Nothing before touching them.
    ''' </summary>
    Private compte, destination As ComboBox
    Private afficherTousComptes As CheckBox
    Private montant As NumericUpDown
    Private libelle, banque, iban, categorie, reference As TextBox
    Private devise As ComboBox
    Private dateSaisie As DateTimePicker
    Private ReadOnly aide As New Label()
    Private ReadOnly indicateursPro As IndicateursProfessionnels
    ''' <summary>
    ''' Id of the account loaded into the inline fields by ModifierCompte; 0 means the next save
    ''' creates a new account. ReinitialiserCompte puts it back to 0 after every save or delete.
    ''' </summary>
    Private compteEnEdition As Long = 0
    ''' <summary>
    ''' Re-entrancy guards: changing a row height resizes the panels, which raises SizeChanged and
    ''' calls the same adjust method again while the first call is still running.
    ''' </summary>
    Private ajustementEnteteEnCours As Boolean = False
    Private ajustementSaisieEnCours As Boolean = False

    ''' <summary>
    ''' Picks the French or English version of a text from the language flag; both versions are
    ''' always written side by side at the call site.
    ''' </summary>
    Private Function L(fr As String, en As String) As String
        Return If(anglais, en, fr)
    End Function

    Public Sub New(baseSqlite As BaseLocale, titre As String, codeLangue As String)
        ' In VB the first "=" assigns and the second compares, so anglais receives the result of
        ' codeLangue = "en". rubrique and anglais must be set here, before TitresIndicateursPro
        ' and L are first used below.
        baseApp = baseSqlite : rubrique = titre : anglais = codeLangue = "en" : depot = New BanqueLocale(baseSqlite.Chemin)
        BackColor = Color.White : Dock = DockStyle.Fill : Font = New Font("Segoe UI", 10)
        zone.Dock = DockStyle.Fill : zone.ColumnCount = 1 : zone.RowCount = 5 : zone.Padding = New Padding(12,10,12,12)
        ' Row heights: 88 for the buttons, 145 for the inputs, 116 for the indicators, the rest
        ' for the grid and 50 for the help line. Rows 0 and 1 are later resized to fit their
        ' content; row 4 is raised to 90 for the sections with longer help texts.
        zone.RowStyles.Add(New RowStyle(SizeType.Absolute,88)) : zone.RowStyles.Add(New RowStyle(SizeType.Absolute,145)) : zone.RowStyles.Add(New RowStyle(SizeType.Absolute,116)) : zone.RowStyles.Add(New RowStyle(SizeType.Percent,100)) : zone.RowStyles.Add(New RowStyle(SizeType.Absolute,50)) : Controls.Add(zone)
        entete.Dock = DockStyle.Fill : entete.WrapContents = True : entete.AutoScroll = False : entete.Padding = New Padding(0,7,0,7) : zone.Controls.Add(entete,0,0)
        ' The header is re-measured both when the header panel and when the whole control changes
        ' size, because its button rows wrap differently as the width changes.
        AddHandler entete.SizeChanged, AddressOf AjusterHauteurEntete
        AddHandler SizeChanged, AddressOf AjusterHauteurEntete
        saisie.Dock = DockStyle.Fill : saisie.AutoScroll = True : saisie.WrapContents = True : saisie.Padding = New Padding(1,7,1,0) : zone.Controls.Add(saisie,0,1)
        indicateursPro = New IndicateursProfessionnels(TitresIndicateursPro())
        indicateursPro.Installer(zone, 2)
        ' Read-only grid with single full-row selection; the review section later switches
        ' MultiSelect on, because matching needs two rows at once.
        grille.Dock = DockStyle.Fill : grille.ReadOnly = True : grille.AllowUserToAddRows = False : grille.AllowUserToDeleteRows = False : grille.SelectionMode = DataGridViewSelectionMode.FullRowSelect : grille.MultiSelect = False : grille.RowHeadersVisible = False : grille.BackgroundColor = Color.White : grille.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells : AgencementGrilles.Installer(grille, False) : grille.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize : grille.EnableHeadersVisualStyles = False : grille.ColumnHeadersDefaultCellStyle.BackColor = bleu : grille.ColumnHeadersDefaultCellStyle.ForeColor = Color.White : grille.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(239,247,255) : zone.Controls.Add(grille,0,3)
        aide.Dock = DockStyle.Fill : aide.ForeColor = Color.FromArgb(79,91,112) : aide.TextAlign = ContentAlignment.MiddleLeft : aide.Font = New Font("Segoe UI", 9.3F) : zone.Controls.Add(aide,0,4)
        ' Ties the repository's lifetime to this control.
        AddHandler Disposed, Sub() depot.Dispose()
        ' The inputs and buttons must exist before the header can be measured, and Rafraichir
        ' needs the account combo boxes that CreerInterface creates.
        CreerInterface() : AjusterHauteurEntete() : Rafraichir()
    End Sub

    ''' <summary>
    ''' Returns the four indicator titles for the section; ActualiserIndicateursPro always passes
    ''' the total row count first, so the first title of each section names that count.
    ''' </summary>
    Private Function TitresIndicateursPro() As String()
        Select Case rubrique
            Case "Mes comptes" : Return {L("COMPTES ENREGISTRÉS","REGISTERED ACCOUNTS"), L("COMPTES ACTIFS","ACTIVE ACCOUNTS"), L("COMPTES INACTIFS","INACTIVE ACCOUNTS"), L("DEVISES DISTINCTES","DISTINCT CURRENCIES")}
            Case "Mouvements de comptes" : Return {L("ÉCRITURES AFFICHÉES","VISIBLE ENTRIES"), L("ENTRÉES","MONEY IN"), L("SORTIES","MONEY OUT"), L("VÉRIFIÉES","REVIEWED")}
            Case "Transferts entre comptes" : Return {L("TRANSFERTS AFFICHÉS","VISIBLE TRANSFERS"), L("CE MOIS","THIS MONTH"), L("COMPTES D'ORIGINE","SOURCE ACCOUNTS"), L("DEVISES UTILISÉES","CURRENCIES USED")}
            Case "Vérifier mes opérations" : Return {L("ÉCRITURES AFFICHÉES","VISIBLE ENTRIES"), L("VÉRIFIÉES","REVIEWED"), L("À VÉRIFIER","TO REVIEW"), L("HORS SOLDE RAPPROCHÉES","MATCHED OFF-BALANCE")}
            Case Else : Throw New InvalidOperationException("Rubrique bancaire inconnue : " & rubrique)
        End Select
    End Function
    ''' <summary>
    ''' Reads a row value as text, giving "" when the column does not exist or when the value is
    ''' DBNull, so a count over a missing column is simply 0.
    ''' </summary>
    Private Shared Function TexteLigne(ligne As DataRow, nom As String) As String
        Return If(ligne.Table.Columns.Contains(nom), Convert.ToString(ligne(nom), Globalization.CultureInfo.CurrentCulture), "")
    End Function
    ''' <summary>
    ''' True only for text in exact yyyy-MM-dd form whose month and year match today's; any other
    ''' form, such as a date followed by a time, counts as not this month.
    ''' </summary>
    Private Shared Function DateCeMoisBanque(texte As String) As Boolean
        Dim dateLue As Date
        Return DateTime.TryParseExact(texte, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dateLue) AndAlso dateLue.Month = DateTime.Today.Month AndAlso dateLue.Year = DateTime.Today.Year
    End Function
    ''' <summary>
    ''' Recomputes the four indicators from the DataTable currently bound to the grid, so they
    ''' always match the visible filter. Example for the account list: five rows, three marked Oui
    ''' and two marked Non, with currencies CHF, chf and EUR, give 5, 3, 2 and 2, because the
    ''' currency count ignores case. When nothing is bound yet, the indicators keep their previous
    ''' values.
    ''' </summary>
    Private Sub ActualiserIndicateursPro()
        Dim tableAffichee = TryCast(grille.DataSource, DataTable)
        If tableAffichee Is Nothing Then
            Return
        End If
        Dim lignes = tableAffichee.Rows.Cast(Of DataRow)().ToArray()
        Dim indicateur2 = 0
        Dim indicateur3 = 0
        Dim indicateur4 = 0

        Select Case rubrique
            Case "Mes comptes"
                ' Compares against the stored literals "Oui" and "Non", whatever the display
                ' language.
                indicateur2 = lignes.Count(Function(r) TexteLigne(r, "Actif") = "Oui")
                indicateur3 = lignes.Count(Function(r) TexteLigne(r, "Actif") = "Non")
                indicateur4 = lignes.Select(Function(r) TexteLigne(r, "Devise")).Where(Function(x) x <> "").Distinct(StringComparer.OrdinalIgnoreCase).Count()
            Case "Mouvements de comptes"
                indicateur2 = lignes.Count(Function(r) TexteLigne(r, "Entrée") <> "")
                indicateur3 = lignes.Count(Function(r) TexteLigne(r, "Sortie") <> "")
                indicateur4 = lignes.Count(Function(r) TexteLigne(r, "Vérifié") = "Oui")
            Case "Transferts entre comptes"
                indicateur2 = lignes.Count(Function(r) DateCeMoisBanque(TexteLigne(r, "Date")))
                ' Source account names are made distinct with the current culture's
                ' case-insensitive comparer, while currency codes use the ordinal one.
                indicateur3 = lignes.Select(Function(r) TexteLigne(r, "Depuis")).Where(Function(x) x <> "").Distinct(StringComparer.CurrentCultureIgnoreCase).Count()
                indicateur4 = lignes.Select(Function(r) TexteLigne(r, "Devise")).Where(Function(x) x <> "").Distinct(StringComparer.OrdinalIgnoreCase).Count()
            Case "Vérifier mes opérations"
                indicateur2 = lignes.Count(Function(r) TexteLigne(r, "Vérifié") = "Oui")
                indicateur3 = lignes.Count(Function(r) TexteLigne(r, "Vérifié") = "Non")
                ' Counts rows whose origin text contains this phrase anywhere, ignoring case.
                indicateur4 = lignes.Count(Function(r) TexteLigne(r, "Origine").IndexOf("rapproché (hors solde)", StringComparison.OrdinalIgnoreCase) >= 0)
        End Select
        ' N0 adds thousands separators in the current culture, for example 1234 shows as 1,234
        ' under an English culture.
        indicateursPro.MettreAJour(lignes.Count.ToString("N0"), indicateur2.ToString("N0"), indicateur3.ToString("N0"), indicateur4.ToString("N0"))
    End Sub
    ''' <summary>
    ''' Reproduces the header's wrapping to find how many button rows it needs. Example: 900 pixels
    ''' available and seven buttons each 166 wide (158 plus an 8 margin) and 50 high (44 plus 6):
    ''' five fit in 830, the sixth would reach 996 and starts a second row, giving 14 padding plus
    ''' 50 plus 50 plus 8, that is 122.
    ''' </summary>
    Private Sub AjusterHauteurEntete()
        If ajustementEnteteEnCours OrElse entete.Controls.Count = 0 Then
            Return
        End If
        ' On mesure les lignes réellement occupées par les boutons.
        Dim largeurDisponible = entete.ClientSize.Width - entete.Padding.Horizontal
        ' Skips the measurement before the panel has a real width, since a very narrow width would
        ' wrap every button onto its own row and inflate the height.
        If largeurDisponible < 100 Then
            Return
        End If
        Dim hauteurContenu = entete.Padding.Vertical
        Dim largeurLigne = 0 : Dim hauteurLigne = 0
        For Each controleEntete As Control In entete.Controls
            If Not controleEntete.Visible Then Continue For
            Dim largeurControle = controleEntete.Width + controleEntete.Margin.Horizontal
            Dim hauteurControle = controleEntete.Height + controleEntete.Margin.Vertical
            ' The largeurLigne > 0 test keeps a control wider than the whole panel on a row of its
            ' own instead of starting an empty row before it.
            If largeurLigne > 0 AndAlso largeurLigne + largeurControle > largeurDisponible Then
                hauteurContenu += hauteurLigne : largeurLigne = 0 : hauteurLigne = 0
            End If
            largeurLigne += largeurControle : hauteurLigne = Math.Max(hauteurLigne, hauteurControle)
        Next
        hauteurContenu += hauteurLigne + 8
        ' Never shrinks below 78 pixels, even with a single short row of buttons.
        Dim hauteurDemandee = Math.Max(78, hauteurContenu)
        ' A difference of one pixel or less is ignored, so rounding alone never triggers another
        ' layout pass.
        If Math.Abs(zone.RowStyles(0).Height - hauteurDemandee) <= 1 Then
            Return
        End If
        ' The flag is raised only around the assignment, and Finally clears it even if the layout
        ' code throws.
        ajustementEnteteEnCours = True
        Try
            zone.RowStyles(0).Height = hauteurDemandee
        Finally
            ajustementEnteteEnCours = False
        End Try
    End Sub

    ''' <summary>
    ''' Button at least 158 pixels wide, or the bold text width plus 40 when that is larger. Primary
    ''' buttons are blue with white text and secondary ones the reverse. Clicks go through Executer,
    ''' so an exception thrown by the action becomes a warning box instead of escaping the event
    ''' handler.
    ''' </summary>
    Private Function Bouton(texte As String, action As Action, Optional secondaire As Boolean = False) As Button
        Dim largeur = Math.Max(158, TextRenderer.MeasureText(texte, New Font("Segoe UI", 10, FontStyle.Bold)).Width + 40)
        Dim b As New Button With {.Text = texte, .Width = largeur, .Height = 44, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10, FontStyle.Bold), .ForeColor = If(secondaire, bleu, Color.White), .BackColor = If(secondaire, Color.White, bleu), .Margin = New Padding(0, 0, 8, 6), .TextAlign = ContentAlignment.MiddleCenter}
        b.FlatAppearance.BorderColor = bleu
        AddHandler b.Click, Sub() Executer(action)
        Return b
    End Function

    ''' <summary>
    ''' Wraps a control in a labelled card 115 high and largeur + 18 wide: a 39-pixel caption row
    ''' above a 64-pixel row holding the control. The card, not the control, is what callers add to
    ''' the input panel.
    ''' </summary>
    Private Function Champ(legende As String, ctrl As Control, Optional largeur As Integer = 190) As Control
        Dim carte As New TableLayoutPanel With {.Width = largeur + 18, .Height = 115, .RowCount = 2, .ColumnCount = 1, .Margin = New Padding(2, 0, 9, 0), .Padding = Padding.Empty}
        carte.RowStyles.Add(New RowStyle(SizeType.Absolute, 39)) : carte.RowStyles.Add(New RowStyle(SizeType.Absolute, 64))
        Dim etiquette As New Label With {.Text = legende, .Font = New Font("Segoe UI", 9.4F, FontStyle.Bold), .ForeColor = Color.FromArgb(30, 50, 70), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.BottomLeft}
        ctrl.Dock = DockStyle.Top : ctrl.Width = largeur : ctrl.Margin = New Padding(0, 7, 0, 0) : carte.Controls.Add(etiquette, 0, 0) : carte.Controls.Add(ctrl, 0, 1) : Return carte
    End Function
    Private Function CompteChoix() As ComboBox
        Return New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Height = 36, .Width = 200}
    End Function
    ''' <summary>
    ''' Reloads the active-account list while keeping the chosen account: the id is read before
    ''' Clear, then the item with the same id is selected again. If that account is gone, or none
    ''' was chosen, the first item is selected; an empty list leaves nothing selected. The index
    ''' change can trigger the grid reload wired in CreerInterface.
    ''' </summary>
    Private Sub ChargerComptes(cb As ComboBox)
        Dim identifiantSelectionne = SelectionCompte(cb)
        cb.Items.Clear()
        For Each c In depot.ListeComptes(True)
            cb.Items.Add(New OptionCompte(c.Key, c.Value))
        Next
        If cb.Items.Count > 0 Then
            Dim indexSelectionne = 0
            For i = 0 To cb.Items.Count - 1
                If CType(cb.Items(i), OptionCompte).Id = identifiantSelectionne Then indexSelectionne = i : Exit For
            Next
            cb.SelectedIndex = indexSelectionne
        End If
    End Sub
    ''' <summary>
    ''' Returns 0 when the combo box is Nothing or its selection is not an account; every caller
    ''' treats 0 as "no account chosen".
    ''' </summary>
    Private Shared Function SelectionCompte(cb As ComboBox) As Long
        Return If(cb Is Nothing OrElse Not TypeOf cb.SelectedItem Is OptionCompte, 0L, CType(cb.SelectedItem, OptionCompte).Id)
    End Function
    ''' <summary>
    ''' Two decimals within ±999,999,999; negatif allows signed amounts, otherwise the minimum is 0.
    ''' </summary>
    Private Function ChoisirMontant(Optional negatif As Boolean = False) As NumericUpDown
        Return New NumericUpDown With {.DecimalPlaces = 2, .Maximum = 999999999, .Minimum = If(negatif, -999999999, 0), .ThousandsSeparator = True, .Width = 170, .Height = 34}
    End Function
    ''' <summary>
    ''' Adds the all-accounts checkbox, ticked by default so the grid first shows every account;
    ''' each toggle reloads the grid. Its width is at least 430 or the text width plus 65.
    ''' </summary>
    Private Sub InstallerFiltreTousComptes()
        Dim libelleTousComptes = L("Afficher tous les comptes", "Show all accounts")
        Dim politiqueFiltre As New Font("Segoe UI", 10, FontStyle.Bold)
        Dim largeurFiltre = Math.Max(430, TextRenderer.MeasureText(libelleTousComptes, politiqueFiltre).Width + 65)
        afficherTousComptes = New CheckBox With {.Text = libelleTousComptes, .Checked = True, .AutoSize = False, .Width = largeurFiltre, .Height = 44, .Margin = New Padding(10, 42, 8, 0), .ForeColor = bleu, .Font = politiqueFiltre, .TextAlign = ContentAlignment.MiddleLeft}
        saisie.Controls.Add(afficherTousComptes)
        AddHandler afficherTousComptes.CheckedChanged, Sub() ChargerGrille()
    End Sub
    Private Sub CreerInterface()
        Select Case rubrique
            Case "Mes comptes"
                libelle = New TextBox With {.Width = 195} : banque = New TextBox With {.Width = 185} : iban = New TextBox With {.Width = 230}
                ' The four currency codes are fixed here; index 0 is selected first so that a
                ' saved preference missing from this list still leaves a valid choice.
                devise = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 100} : devise.Items.AddRange({"CHF", "EUR", "USD", "GBP"}) : devise.SelectedIndex = 0
                ' Selects the saved currency preference when it matches one of the listed codes
                ' exactly; otherwise the first code stays selected.
                Dim deviseEnregistree = baseApp.LirePreference("reglage_devise", "CHF") : Dim indexDevise = devise.FindStringExact(deviseEnregistree) : If indexDevise >= 0 Then devise.SelectedIndex = indexDevise
                montant = ChoisirMontant(True) : dateSaisie = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Width = 155}
                saisie.Controls.Add(Champ(L("Nom du compte *","Account name *"), libelle, 205)) : saisie.Controls.Add(Champ(L("Établissement","Bank"), banque, 190)) : saisie.Controls.Add(Champ("IBAN", iban, 230)) : saisie.Controls.Add(Champ(L("Devise","Currency"), devise, 108)) : saisie.Controls.Add(Champ(L("Solde de départ","Opening balance"), montant, 165)) : saisie.Controls.Add(Champ(L("Date du solde initial","Opening balance date"), dateSaisie, 176))
                entete.Controls.Add(Bouton(L("Enregistrer le compte","Save account"), AddressOf EnregistrerCompte)) : entete.Controls.Add(Bouton(L("Modifier le compte","Edit account"), AddressOf ModifierCompte, True)) : entete.Controls.Add(Bouton(L("Supprimer le compte","Delete account"), AddressOf SupprimerCompteSelectionne, True)) : entete.Controls.Add(Bouton(L("Désactiver","Deactivate"), AddressOf DesactiverCompte, True)) : entete.Controls.Add(Bouton(L("Réactiver","Reactivate"), AddressOf ReactiverCompte, True)) : entete.Controls.Add(Bouton(L("Nouveau","New"), AddressOf OuvrirNouvelleFicheCompte, True)) : entete.Controls.Add(Bouton(L("Importer anciens comptes","Import previous accounts"), AddressOf ImporterAnciensComptes, True))
                aide.Text = L("Nouveau crée un compte. Supprimer le compte : sélectionnez sa ligne et confirmez l’alerte. Tous ses mouvements et les deux côtés des transferts liés seront supprimés ; les justificatifs restent conservés. Suppression irréversible.", "New creates an account. To delete, select its row and confirm the warning. All its transactions and both sides of linked transfers are deleted; source records are kept. Deletion cannot be undone.")
            Case "Mouvements de comptes"
                compte = CompteChoix() : dateSaisie = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Width = 155} : libelle = New TextBox With {.Width = 270} : montant = ChoisirMontant(True) : categorie = New TextBox With {.Width = 150} : reference = New TextBox With {.Width = 160}
                saisie.Controls.Add(Champ(L("Compte *","Account *"), compte, 215)) : saisie.Controls.Add(Champ(L("Date *","Date *"), dateSaisie, 155)) : saisie.Controls.Add(Champ(L("Libellé *","Description *"), libelle, 260)) : saisie.Controls.Add(Champ(L("Montant signé *","Signed amount *"), montant, 170)) : saisie.Controls.Add(Champ(L("Catégorie","Category"), categorie, 155)) : saisie.Controls.Add(Champ(L("Référence","Reference"), reference, 160))
                InstallerFiltreTousComptes()
                ' The money in and money out buttons open a dialog that applies the sign itself,
                ' while the save button uses the signed amount typed in the inline field as it
                ' stands.
                entete.Controls.Add(Bouton(L("Entrée d'argent","Money in"), Sub() SaisirMouvement(True))) : entete.Controls.Add(Bouton(L("Sortie d'argent","Money out"), Sub() SaisirMouvement(False))) : entete.Controls.Add(Bouton(L("Enregistrer mouvement","Save transaction"), AddressOf EnregistrerMouvement)) : entete.Controls.Add(Bouton(L("Régler une facture","Record bill payment"), Sub() ComptabiliserFiche(False), True)) : entete.Controls.Add(Bouton(L("Encaisser un revenu","Record income"), Sub() ComptabiliserFiche(True), True)) : entete.Controls.Add(Bouton(L("Contre-écriture","Reversal entry"), AddressOf ContreEcriture, True)) : entete.Controls.Add(Bouton(L("Actualiser","Refresh"), AddressOf Rafraichir, True))
                ' When the all-accounts box is unticked, choosing another account re-filters the
                ' grid; when it is ticked, the reload still happens but shows the same rows.
                AddHandler compte.SelectedIndexChanged, Sub() ChargerGrille()
                aide.Text = L("Cochez « Afficher tous les comptes » pour voir les DEUX écritures d'un transfert ; décochez pour filtrer le tableau sur le compte choisi. Les opérations sont toujours saisies sur le compte sélectionné. Entrée = crédit (+) ; sortie = débit (−), sans saisir le signe moins. Contre-écriture conserve l'historique. Aucun transfert bancaire réel.", "Check 'Show all accounts' to see BOTH sides of transfers; uncheck to show only the selected account. New transactions still use the selected account. Money in = credit (+); money out = debit (−), no minus sign needed. Reversal keeps history. No real bank payment.")
            Case "Transferts entre comptes"
                compte = CompteChoix() : destination = CompteChoix() : montant = ChoisirMontant(False) : dateSaisie = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Width = 155} : libelle = New TextBox With {.Text = L("Transfert interne", "Internal transfer"), .Width = 240}
                saisie.Controls.Add(Champ(L("Depuis le compte *","From account *"), compte, 230)) : saisie.Controls.Add(Champ(L("Vers le compte *","To account *"), destination, 230)) : saisie.Controls.Add(Champ(L("Montant *","Amount *"), montant, 160)) : saisie.Controls.Add(Champ(L("Date *","Date *"), dateSaisie, 155)) : saisie.Controls.Add(Champ(L("Description","Description"), libelle, 250))
                entete.Controls.Add(Bouton(L("Enregistrer le transfert","Record transfer"), AddressOf EnregistrerTransfert)) : entete.Controls.Add(Bouton(L("Actualiser","Refresh"), AddressOf Rafraichir, True))
                ' The taller help row gives room for the longer help text of this section.
                zone.RowStyles(4).Height = 90
                aide.Text = L("Choisissez deux comptes différents dans la même devise, puis indiquez un montant positif SANS signe moins. Confirmez les deux écritures : débit sur le compte source et crédit sur le compte destination. Contrôlez ensuite les soldes dans Mes comptes et les lignes dans Mouvements de comptes. Aucun virement réel n'est envoyé.", "Choose two different accounts in the same currency, then enter a positive amount WITHOUT a minus sign. Confirm both entries: debit from the source and credit to the destination. Then check balances in My accounts and entries in Account transactions. No real bank transfer is sent.")
            Case "Vérifier mes opérations"
                compte = CompteChoix() : saisie.Controls.Add(Champ(L("Compte du relevé *","Statement account *"), compte, 260)) : InstallerFiltreTousComptes()
                ' Reflects a stored preference, "1" meaning ticked; any other stored value shows
                ' it unticked.
                Dim connexionFuture As New CheckBox With {.Text = L("Connexion bancaire future (non active)","Future bank connection (inactive)"), .AutoSize = True, .Checked = baseApp.LirePreference("banque_connexion_autorisee", "0") = "1", .Margin = New Padding(15,45,15,0), .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
                ' Only saves the preference as "1" or "0" and shows an information message;
                ' nothing else in this control reads it.
                AddHandler connexionFuture.CheckedChanged, Sub()
                                                               baseApp.EnregistrerPreference("banque_connexion_autorisee", If(connexionFuture.Checked, "1", "0"))
                                                               MessageBox.Show(L("Préférence enregistrée. Aucun fournisseur n'est connecté et aucun accès au compte bancaire n'a été donné.","Preference saved. No bank provider is connected; no access to a bank account has been granted."),"Paiements Pro",MessageBoxButtons.OK,MessageBoxIcon.Information)
                                                           End Sub
                saisie.Controls.Add(connexionFuture)
                entete.Controls.Add(Bouton(L("Importer CSV / camt.053","Import CSV / camt.053"), AddressOf ImporterReleve)) : entete.Controls.Add(Bouton(L("Marquer vérifié","Mark reviewed"), AddressOf MarquerVerifie, True)) : entete.Controls.Add(Bouton(L("Retirer vérification","Unmark reviewed"), AddressOf RetirerVerification, True)) : entete.Controls.Add(Bouton(L("Rapprocher 2 lignes","Match 2 entries"), AddressOf Rapprocher, True)) : entete.Controls.Add(Bouton(L("Annuler rapprochement","Undo matching"), AddressOf DefaireRapprochement, True)) : entete.Controls.Add(Bouton(L("Actualiser","Refresh"), AddressOf Rafraichir, True))
                AddHandler compte.SelectedIndexChanged, Sub() ChargerGrille()
                zone.RowStyles(4).Height = 90
                aide.Text = L("Sélectionnez test1 avant d'importer son relevé CSV. « Afficher tous les comptes » montre les deux côtés des transferts ; décochez pour limiter le tableau au compte choisi. Rapprochez avec Ctrl une ligne importée et une ligne existante du MÊME compte et montant. Vérifier et retirer la vérification nécessitent une seule ligne. Aucune banque n'est connectée.", "Select test1 before importing its CSV statement. 'Show all accounts' shows both sides of transfers; uncheck to limit the table to one account. Ctrl-select one imported and one existing transaction from the SAME account and amount to match them. Review/unreview requires one row. No bank is connected.")
                ' Only this section lets the grid select more than one row.
                grille.MultiSelect = True ' Seul le rapprochement a besoin de deux lignes (import CSV + saisie existante).
        End Select
        ' PDF and Excel export buttons are added to every section, after the section-specific
        ' buttons.
        entete.Controls.Add(Bouton("PDF", Sub() ExporterBanque(False), True)) : entete.Controls.Add(Bouton("Excel", Sub() ExporterBanque(True), True))
        ' Only the transactions and review sections wrap their input cards onto several rows, so
        ' only they re-fit the input row height on resize.
        If rubrique = "Mouvements de comptes" Then
            entete.Controls.Add(Bouton(L("Aide des mouvements","Transactions help"), AddressOf OuvrirAideMouvements, True))
            AddHandler saisie.SizeChanged, AddressOf AjusterHauteurSaisieMouvements
            AddHandler SizeChanged, AddressOf AjusterHauteurSaisieMouvements
        ElseIf rubrique = "Transferts entre comptes" Then
            entete.Controls.Add(Bouton(L("Aide des transferts","Transfer help"), AddressOf OuvrirAideTransferts, True))
        ElseIf rubrique = "Vérifier mes opérations" Then
            entete.Controls.Add(Bouton(L("Aide des vérifications","Reconciliation help"), AddressOf OuvrirAideVerification, True))
            AddHandler saisie.SizeChanged, AddressOf AjusterHauteurSaisieMouvements
            AddHandler SizeChanged, AddressOf AjusterHauteurSaisieMouvements
        Else
            entete.Controls.Add(Bouton(L("Guide bancaire PDF","Banking PDF guide"), AddressOf OuvrirGuide, True))
        End If
        ' Both heights are re-measured now that every control exists, since the calls made earlier
        ' in the constructor ran on empty panels.
        AjusterHauteurEntete()
        AjusterHauteurSaisieMouvements()
    End Sub
    Private Sub AjusterHauteurSaisieMouvements()
        ' Les champs de saisie passent sur plusieurs rangées ; la hauteur de la zone suit le contenu, entre un minimum et un maximum.
        If (rubrique <> "Mouvements de comptes" AndAlso rubrique <> "Vérifier mes opérations") OrElse ajustementSaisieEnCours OrElse saisie.Controls.Count = 0 Then
            Return
        End If
        ' Reserves the width of a vertical scrollbar, because the input panel scrolls
        ' automatically when its content overflows.
        Dim largeurDisponible = saisie.ClientSize.Width - saisie.Padding.Horizontal - SystemInformation.VerticalScrollBarWidth
        ' Below 200 pixels the panel has not been laid out yet and the measurement would be
        ' meaningless.
        If largeurDisponible < 200 Then
            Return
        End If
        Dim largeurLigne = 0 : Dim hauteurLigne = 0 : Dim hauteurContenu = saisie.Padding.Vertical
        For Each c As Control In saisie.Controls
            If Not c.Visible Then Continue For
            Dim largeur = c.Width + c.Margin.Horizontal
            Dim hauteur = c.Height + c.Margin.Vertical
            ' Example for the transactions section with 1000 pixels available: cards take 244,
            ' 184, 289, 199, 184 and 189 (card width plus 11 of margin) and the checkbox 448. The
            ' first four fill 916, the fifth would reach 1100 and wraps, and the rest fit on a
            ' second row of 821.
            If largeurLigne > 0 AndAlso largeurLigne + largeur > largeurDisponible Then
                hauteurContenu += hauteurLigne : largeurLigne = 0 : hauteurLigne = 0
            End If
            largeurLigne += largeur : hauteurLigne = Math.Max(hauteurLigne, hauteur)
        Next
        hauteurContenu += hauteurLigne + 10
        ' With that example, 7 padding plus two rows of 115 plus 10 gives 247, which lies inside
        ' the 145 to 370 range; 145 matches the row's starting height.
        Dim hauteurDemandee = Math.Min(370, Math.Max(145, hauteurContenu))
        ' Same one-pixel tolerance as the header, to avoid a loop of layout passes.
        If Math.Abs(zone.RowStyles(1).Height - hauteurDemandee) <= 1 Then Return
        ajustementSaisieEnCours = True
        Try
            zone.RowStyles(1).Height = hauteurDemandee
        Finally
            ajustementSaisieEnCours = False
        End Try
    End Sub
    Private Sub OuvrirAideMouvements()
        Using aideRubrique As New CentreAide(If(anglais, "en", "fr"), "Mouvements de comptes", False)
            aideRubrique.ShowDialog(Me)
        End Using
    End Sub

    Private Sub OuvrirAideTransferts()
        Using aideRubrique As New CentreAide(If(anglais, "en", "fr"), "Transferts entre comptes", False)
            aideRubrique.ShowDialog(Me)
        End Using
    End Sub

    Private Sub OuvrirAideVerification()
        ' Each help window is modal and disposed by Using when it closes; the help topic passed is
        ' the section title, in the current language.
        Using aideRubrique As New CentreAide(If(anglais, "en", "fr"), "Vérifier mes opérations", True)
            aideRubrique.ShowDialog(Me)
        End Using
    End Sub
    ''' <summary>
    ''' Opens a modal dialog for one money in or money out entry. It is prefilled from the inline
    ''' fields and has its own account list. On save, the sign comes from the button that opened it:
    ''' typing 120.50 after Money out stores -120.50, after Money in +120.50.
    ''' </summary>
    Private Sub SaisirMouvement(entree As Boolean)
        ' Thrown before any dialog opens, so Executer shows it as a warning.
        If compte Is Nothing OrElse compte.Items.Count = 0 Then Throw New InvalidOperationException(L("Créez d'abord un compte dans Revenus et comptes → Mes comptes.","Create an account first in Income and accounts → My accounts."))
        Using saisieMouvement As New Form With {.Text = If(entree, L("Nouvelle entrée d'argent","New money in"), L("Nouvelle sortie d'argent","New money out")), .StartPosition = FormStartPosition.CenterParent, .ClientSize = New Size(705, 475), .MinimumSize = New Size(660, 520), .FormBorderStyle = FormBorderStyle.FixedDialog, .MaximizeBox = False, .MinimizeBox = False}
            saisieMouvement.AutoScaleMode = AutoScaleMode.Dpi
            saisieMouvement.Font = New Font("Segoe UI", 10)
            Dim tableau As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 8, .Padding = New Padding(22, 14, 22, 12)}
            tableau.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 195)) : tableau.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            For i = 0 To 5
                tableau.RowStyles.Add(New RowStyle(SizeType.Absolute, 49))
            Next
            tableau.RowStyles.Add(New RowStyle(SizeType.Absolute, 75)) : tableau.RowStyles.Add(New RowStyle(SizeType.Percent, 100)) : saisieMouvement.Controls.Add(tableau)
            ' The new list has no previous selection, so ChargerComptes selects its first account;
            ' the loop below then aligns it with the account chosen on the main screen.
            Dim listeModale = CompteChoix() : listeModale.Dock = DockStyle.Fill : ChargerComptes(listeModale)
            Dim compteCourant = SelectionCompte(compte) : For i = 0 To listeModale.Items.Count - 1 : If CType(listeModale.Items(i), OptionCompte).Id = compteCourant Then listeModale.SelectedIndex = i : Exit For
            Next
            Dim dateMouvement As New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Value = dateSaisie.Value.Date, .Dock = DockStyle.Left, .Width = 200}
            Dim libelleLocal As New TextBox With {.Dock = DockStyle.Fill, .Text = libelle.Text}
            ' Valeur absolue : l'utilisateur choisit le sens via le bouton cliqué, jamais via le signe + ou −. Le signe du mouvement est déterminé par la porte d’entrée utilisée.
            Dim montantLocal As New NumericUpDown With {.DecimalPlaces = 2, .Minimum = 0, .Maximum = 999999999, .ThousandsSeparator = True, .Dock = DockStyle.Left, .Width = 220, .Value = Math.Abs(montant.Value)}
            Dim categorieLocale As New TextBox With {.Dock = DockStyle.Fill, .Text = categorie.Text}
            Dim referenceLocale As New TextBox With {.Dock = DockStyle.Fill, .Text = reference.Text}
            ' Controls and captions are paired by index, so both arrays must keep the same order
            ' and length.
            Dim champLocal() As Control = {listeModale, dateMouvement, libelleLocal, montantLocal, categorieLocale, referenceLocale}
            Dim champsLocaux() As String = {L("Compte *","Account *"), L("Date *","Date *"), L("Libellé *","Description *"), If(entree, L("Montant positif *","Positive amount *"), L("Montant (sans signe moins) *","Amount (no minus sign) *")), L("Catégorie","Category"), L("Référence","Reference")}
            For i = 0 To champLocal.Length - 1 : tableau.Controls.Add(New Label With {.Text = champsLocaux(i), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Segoe UI", 9.7F, FontStyle.Bold)}, 0, i) : champLocal(i).Margin = New Padding(0, 7, 0, 4) : tableau.Controls.Add(champLocal(i), 1, i) : Next
            Dim conseil As New Label With {.Text = (If(entree, L("Cette somme augmentera le solde du compte sélectionné (+).","This amount increases the selected account balance (+)."), L("Saisissez un montant positif, SANS le signe moins (-). La sortie est enregistrée automatiquement en débit et diminue le solde du compte.","Enter a positive amount WITHOUT a minus sign (-). The money out is automatically posted as a debit and reduces the account balance."))) & vbCrLf & L("Écriture locale uniquement : aucune opération n’est envoyée à la banque.","Local entry only: no transaction is sent to the bank."), .ForeColor = bleu, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = False} : tableau.Controls.Add(conseil, 0, 6) : tableau.SetColumnSpan(conseil, 2)
            Dim boutons As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False, .Padding = New Padding(0, 9, 0, 0)}
            Dim boutonValider = New Button With {.Text = If(entree, L("Enregistrer l'entrée","Save money in"), L("Enregistrer la sortie","Save money out")), .Width = 220, .Height = 43, .BackColor = bleu, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9.7F, FontStyle.Bold)} : boutonValider.FlatAppearance.BorderColor = bleu
            Dim boutonAnnuler = New Button With {.Text = L("Annuler","Cancel"), .Width = 185, .Height = 43, .DialogResult = DialogResult.Cancel, .FlatStyle = FlatStyle.Flat}
            boutons.Controls.Add(boutonValider) : boutons.Controls.Add(boutonAnnuler) : tableau.Controls.Add(boutons, 0, 7) : tableau.SetColumnSpan(boutons, 2) : saisieMouvement.AcceptButton = boutonValider : saisieMouvement.CancelButton = boutonAnnuler
            AddHandler boutonValider.Click, Sub()
                                               Try
                                                   ' An exception here is caught below and shown with
                                                   ' the save title, leaving the dialog open.
                                                   Dim compteSelectionne = SelectionCompte(listeModale) : If compteSelectionne = 0 Then Throw New InvalidOperationException(L("Sélectionnez un compte.","Select an account."))
                                                   ' Validation failures show a warning, move focus to
                                                   ' the faulty field and return, so the dialog stays
                                                   ' open with the typed values.
                                                   If String.IsNullOrWhiteSpace(libelleLocal.Text) Then MessageBox.Show(L("Saisissez un libellé.","Enter a description."), "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Warning) : libelleLocal.Focus() : Return
                                                   If montantLocal.Value <= 0 Then MessageBox.Show(L("Saisissez un montant supérieur à zéro.","Enter an amount greater than zero."), "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Warning) : montantLocal.Focus() : Return
                                                   ' The amount is already checked to be above zero, so
                                                   ' money in is always stored positive and money out
                                                   ' always negative.
                                                   Dim montantSigne = If(entree, montantLocal.Value, -montantLocal.Value)
                                                   depot.AjouterMouvement(compteSelectionne, dateMouvement.Value.Date, libelleLocal.Text, montantSigne, categorieLocale.Text, referenceLocale.Text)
                                                   ' Selects the saved account on the main screen
                                                   ' first, so that the reload in Rafraichir keeps it
                                                   ' selected and the filtered grid shows the new
                                                   ' entry.
                                                   For i = 0 To compte.Items.Count - 1 : If CType(compte.Items(i), OptionCompte).Id = compteSelectionne Then compte.SelectedIndex = i : Exit For
                                                   Next
                                                   Rafraichir()
                                                   ' DialogResult and Close end the modal loop; the
                                                   ' information box that follows appears after the
                                                   ' dialog has closed.
                                                   saisieMouvement.DialogResult = DialogResult.OK
                                                   saisieMouvement.Close()
                                                   MessageBox.Show(L("Mouvement enregistré dans la base locale. Aucun paiement bancaire n'a été exécuté.", "Transaction saved in the local database. No bank payment was executed."), "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                               Catch ex As Exception
                                                   ' In English the exception text goes through
                                                   ' Traductions before display; in French it is shown
                                                   ' unchanged.
                                                   MessageBox.Show(If(anglais, New Traductions().T(ex.Message, "en"), ex.Message), L("Enregistrement impossible","Unable to save"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                               End Try
                                           End Sub
            ' Focus goes to the description once the dialog is visible, since the account and date
            ' are usually already right.
            AddHandler saisieMouvement.Shown, Sub() libelleLocal.Focus()
            saisieMouvement.ShowDialog(Me)
        End Using
    End Sub
    ''' <summary>
    ''' Opens the language-specific guide from an "Aide" folder next to the application; a missing
    ''' file throws, and Executer reports it.
    ''' </summary>
    Private Sub OuvrirGuide()
        Dim nom = If(anglais, "Banking_Operations_Guide_EN.pdf", "Guide_Operations_Bancaires_FR.pdf")
        Dim chemin = IO.Path.Combine(AppContext.BaseDirectory, "Aide", nom)
        If Not IO.File.Exists(chemin) Then Throw New IO.IOException(L("Guide bancaire introuvable.","Banking guide not found."))
        OuvertureSysteme.Ouvrir(New ProcessStartInfo With {.FileName = chemin, .UseShellExecute = True})
    End Sub
    ''' <summary>
    ''' Exports exactly the DataTable bound to the grid, including any account filter, without the
    ''' internal ID column. Each value is converted to text with the current culture, and a
    ''' timestamped file name down to the second is suggested.
    ''' </summary>
    Private Sub ExporterBanque(excel As Boolean)
        Dim table = TryCast(grille.DataSource, DataTable)
        If table Is Nothing Then
            Throw New InvalidOperationException(L("Aucune donnée à exporter.", "No data to export."))
        End If
        Dim colonnes As New List(Of String)()
        For Each colonne As DataColumn In table.Columns
            If colonne.ColumnName <> "ID" Then colonnes.Add(colonne.ColumnName)
        Next
        Dim donnees As New List(Of List(Of String))()
        For Each ligne As DataRow In table.Rows
            Dim valeurs As New List(Of String)()
            For Each nomColonne In colonnes
                valeurs.Add(Convert.ToString(ligne(nomColonne)))
            Next
            donnees.Add(valeurs)
        Next
        ' The dialog title and filter follow the chosen format; cancelling returns before any file
        ' is written.
        Using fichier As New SaveFileDialog() With {.Title = If(excel, "Excel", "PDF") & " · " & rubrique, .Filter = If(excel, "Excel (*.xlsx)|*.xlsx", "PDF (*.pdf)|*.pdf"), .FileName = "PaiementsPro_Banque_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & If(excel, ".xlsx", ".pdf")}
            If fichier.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If
            If excel Then
                RapportsBureautiques.CreerExcel(fichier.FileName, rubrique, colonnes, donnees, anglais)
            Else
                RapportsBureautiques.CreerPdf(fichier.FileName, rubrique, colonnes, donnees, anglais)
            End If
            MessageBox.Show(L("Rapport créé : ", "Report created: ") & fichier.FileName, "Paiements Pro")
        End Using
    End Sub
    ''' <summary>
    ''' Single error boundary for header buttons: any exception from the action is shown as a
    ''' warning, translated when the screen is in English, and the control keeps running.
    ''' </summary>
    Private Sub Executer(action As Action)
        Try
            action.Invoke()
        Catch ex As Exception
            MessageBox.Show(If(anglais, New Traductions().T(ex.Message, "en"), ex.Message), L("Opération bancaire impossible","Bank operation failed"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
    ''' <summary>
    ''' Reads the hidden ID column of the first selected row; with no selection it throws so
    ''' Executer can report it.
    ''' </summary>
    Private Function LigneId() As Long
        If grille.SelectedRows.Count = 0 Then
            Throw New InvalidOperationException(L("Sélectionnez d'abord une ligne.", "Select a row first."))
        End If
        Return Convert.ToInt64(grille.SelectedRows(0).Cells("ID").Value, Globalization.CultureInfo.InvariantCulture)
    End Function
    ''' <summary>
    ''' Creates an account through a separate dialog rather than the inline fields. It passes id 0,
    ''' which asks for a new account, then reloads and selects the first grid row whose account name
    ''' equals the trimmed name, ignoring case, scrolling to it.
    ''' </summary>
    Private Sub OuvrirNouvelleFicheCompte()
        Using fenetreCompte As New Form With {.Text = L("Nouveau compte","New account"), .StartPosition = FormStartPosition.CenterParent, .ClientSize = New Size(820, 430), .MinimumSize = New Size(790, 470), .FormBorderStyle = FormBorderStyle.FixedDialog, .MaximizeBox = False, .MinimizeBox = False}
            fenetreCompte.AutoScaleMode = AutoScaleMode.Dpi : fenetreCompte.Font = New Font("Segoe UI", 10)
            Dim tableau As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 7, .Padding = New Padding(22, 14, 22, 12)}
            tableau.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 275)) : tableau.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            For i = 0 To 5 : tableau.RowStyles.Add(New RowStyle(SizeType.Absolute, 49)) : Next
            tableau.RowStyles.Add(New RowStyle(SizeType.Percent, 100)) : fenetreCompte.Controls.Add(tableau)
            Dim nomLocal As New TextBox With {.Dock = DockStyle.Fill}
            Dim banqueLocale As New TextBox With {.Dock = DockStyle.Fill}
            Dim ibanLocal As New TextBox With {.Dock = DockStyle.Fill}
            Dim deviseLocale As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Left, .Width = 155}
            ' Defaults to the saved currency preference when it is one of the listed codes,
            ' otherwise to the first code.
            deviseLocale.Items.AddRange({"CHF","EUR","USD","GBP"}) : Dim devisePreferee = baseApp.LirePreference("reglage_devise","CHF") : Dim indexDevise = deviseLocale.FindStringExact(devisePreferee) : deviseLocale.SelectedIndex = If(indexDevise >= 0, indexDevise, 0)
            Dim soldeLocal As New NumericUpDown With {.DecimalPlaces = 2, .Minimum = -999999999, .Maximum = 999999999, .ThousandsSeparator = True, .Dock = DockStyle.Left, .Width = 220}
            Dim dateLocale As New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Value = DateTime.Today, .Dock = DockStyle.Left, .Width = 200}
            Dim champs() As String = {L("Nom du compte *", "Account name *"), L("Établissement", "Bank"), "IBAN", L("Devise", "Currency"), L("Solde de départ", "Opening balance"), L("Date du solde initial", "Opening balance date")}
            Dim controles() As Control = {nomLocal, banqueLocale, ibanLocal, deviseLocale, soldeLocal, dateLocale}
            For i = 0 To controles.Length - 1
                Dim etiquette As New Label With {.Text = champs(i), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Segoe UI", 9.8F, FontStyle.Bold)}
                controles(i).Margin = New Padding(0, 8, 0, 5)
                tableau.Controls.Add(etiquette, 0, i) : tableau.Controls.Add(controles(i), 1, i)
            Next
            Dim boutons As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False, .Padding = New Padding(0, 10, 0, 0)}
            Dim boutonEnregistrer = New Button With {.Text = L("Enregistrer le compte", "Save account"), .Width = 260, .Height = 42, .BackColor = bleu, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9.8F, FontStyle.Bold)} : boutonEnregistrer.FlatAppearance.BorderColor = bleu
            Dim boutonAnnuler = New Button With {.Text = L("Annuler","Cancel"), .Width = 135, .Height = 42, .DialogResult = DialogResult.Cancel, .FlatStyle = FlatStyle.Flat}
            boutons.Controls.Add(boutonEnregistrer) : boutons.Controls.Add(boutonAnnuler) : tableau.Controls.Add(boutons, 0, 6) : tableau.SetColumnSpan(boutons, 2)
            fenetreCompte.AcceptButton = boutonEnregistrer : fenetreCompte.CancelButton = boutonAnnuler
            AddHandler boutonEnregistrer.Click, Sub()
                                     Try
                                         If String.IsNullOrWhiteSpace(nomLocal.Text) Then MessageBox.Show(L("Indiquez le nom du compte.","Enter an account name."),"Paiements Pro",MessageBoxButtons.OK,MessageBoxIcon.Warning) : nomLocal.Focus() : Return
                                         ' Id 0 here follows the same rule as compteEnEdition: no
                                         ' existing account is being updated.
                                         depot.EnregistrerCompte(nomLocal.Text, banqueLocale.Text, ibanLocal.Text, Convert.ToString(deviseLocale.SelectedItem), soldeLocal.Value, 0, dateLocale.Value.Date)
                                         ReinitialiserCompte() : Rafraichir()
                                         ' Clears the reloaded grid's selection so that only the
                                         ' new account's row ends up selected.
                                         grille.ClearSelection()
                                         For Each ligne As DataGridViewRow In grille.Rows
                                             If String.Equals(Convert.ToString(ligne.Cells("Compte").Value), nomLocal.Text.Trim(), StringComparison.OrdinalIgnoreCase) Then
                                                 ligne.Selected = True
                                                 If ligne.Index >= 0 Then grille.FirstDisplayedScrollingRowIndex = ligne.Index
                                                 Exit For
                                             End If
                                         Next
                                         fenetreCompte.DialogResult = DialogResult.OK
                                         fenetreCompte.Close()
                                     Catch ex As Exception
                                         MessageBox.Show(If(anglais, New Traductions().T(ex.Message, "en"), ex.Message), L("Enregistrement impossible","Cannot save account"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                     End Try
                                 End Sub
            AddHandler fenetreCompte.Shown, Sub() nomLocal.Focus()
            fenetreCompte.ShowDialog(Me)
        End Using
    End Sub
    ''' <summary>
    ''' Clears the inline account fields and leaves edit mode; it uses fields that exist only in the
    ''' account list section, which is the only section that calls it. The currency returns to the
    ''' first listed code, not to the saved preference.
    ''' </summary>
    Private Sub ReinitialiserCompte()
        compteEnEdition = 0 : libelle.Clear() : banque.Clear() : iban.Clear() : montant.Value = 0 : dateSaisie.Value = DateTime.Today : devise.SelectedIndex = 0
    End Sub
    ''' <summary>
    ''' Loads the selected account into the inline fields and remembers its id, so the next Save
    ''' updates it instead of creating one. A balance that cannot be parsed leaves the previous
    ''' amount, and a date not in yyyy-MM-dd form makes ParseExact throw.
    ''' </summary>
    Private Sub ModifierCompte()
        If grille.SelectedRows.Count = 0 Then Throw New InvalidOperationException(L("Sélectionnez un compte.","Select an account."))
        Dim r = grille.SelectedRows(0) : compteEnEdition = Convert.ToInt64(r.Cells("ID").Value, Globalization.CultureInfo.InvariantCulture) : libelle.Text = Convert.ToString(r.Cells("Compte").Value) : banque.Text = Convert.ToString(r.Cells("Banque").Value) : iban.Text = Convert.ToString(r.Cells("IBAN").Value) : devise.SelectedItem = Convert.ToString(r.Cells("Devise").Value)
        Dim s As Decimal : If Decimal.TryParse(Convert.ToString(r.Cells("Solde initial").Value), Globalization.NumberStyles.Number, Globalization.CultureInfo.CurrentCulture, s) Then montant.Value = s
        dateSaisie.Value = DateTime.ParseExact(Convert.ToString(r.Cells("Date solde initial").Value), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
    End Sub
    ''' <summary>
    ''' When an account is being edited, the stored currency is compared, case-sensitively, with the
    ''' chosen one and any change is refused before saving; new accounts skip this check. After
    ''' saving, edit mode ends and everything reloads.
    ''' </summary>
    Private Sub EnregistrerCompte()
        If compteEnEdition <> 0 Then
            ' Reads the stored account table to find the edited row; if it is no longer there, the
            ' currency check is skipped.
            Dim ancien = depot.Comptes().Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) CLng(r("ID")) = compteEnEdition)
            If ancien IsNot Nothing AndAlso Convert.ToString(ancien("Devise")) <> Convert.ToString(devise.SelectedItem) Then Throw New InvalidOperationException(L("Pour éviter de convertir silencieusement les anciens mouvements, la devise d'un compte existant ne peut pas être modifiée.","To avoid silently converting previous entries, an existing account's currency cannot be changed."))
        End If
        depot.EnregistrerCompte(libelle.Text, banque.Text, iban.Text, Convert.ToString(devise.SelectedItem), montant.Value, compteEnEdition, dateSaisie.Value.Date) : ReinitialiserCompte() : Rafraichir()
    End Sub
    Private Sub SupprimerCompteSelectionne()
        Dim numero = LigneId()
        ' Gets the counts shown in the warning, on this account and on linked entries in other
        ' accounts, before anything is deleted.
        Dim bilan = depot.ApercuSuppressionCompte(numero)
        ' The default button is No (Button2), so pressing Enter on this warning never deletes.
        Dim reponse = MessageBox.Show(L("SUPPRESSION DÉFINITIVE DU COMPTE : " & bilan.Nom & Environment.NewLine & Environment.NewLine & "Écritures supprimées sur ce compte : " & bilan.OperationsCompte.ToString() & Environment.NewLine & "Écritures liées supprimées sur les AUTRES comptes (transferts et corrections) : " & bilan.OperationsAutresComptes.ToString() & Environment.NewLine & Environment.NewLine & "Les rapprochements et les annulations associés seront retirés. Les factures, revenus et justificatifs seront conservés, mais leurs statuts et références de compte seront actualisés." & Environment.NewLine & Environment.NewLine & "ATTENTION : cette suppression est irréversible. Voulez-vous vraiment continuer ?", "PERMANENTLY DELETE ACCOUNT: " & bilan.Nom & Environment.NewLine & Environment.NewLine & "Entries deleted from this account: " & bilan.OperationsCompte.ToString() & Environment.NewLine & "Related entries deleted from OTHER accounts (transfers and reversals): " & bilan.OperationsAutresComptes.ToString() & Environment.NewLine & Environment.NewLine & "Associated reconciliations and reversals will be removed. Bills, income and source documents will be kept, but payment statuses and account references will be updated." & Environment.NewLine & Environment.NewLine & "WARNING: this cannot be undone. Do you really want to continue?"), L("Confirmer la suppression définitive", "Confirm permanent deletion"), MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2)
        ' Any answer other than Yes leaves the data untouched.
        If reponse <> DialogResult.Yes Then Return
        depot.SupprimerCompteAvecOperations(numero)
        ReinitialiserCompte()
        Rafraichir()
        MessageBox.Show(L("Compte et opérations liées supprimés.","Account and related entries deleted."),"Paiements Pro",MessageBoxButtons.OK,MessageBoxIcon.Information)
    End Sub
    ''' <summary>
    ''' Asks for confirmation before deactivating; reactivation below runs without a prompt.
    ''' </summary>
    Private Sub DesactiverCompte()
        Dim id = LigneId() : If MessageBox.Show(L("Désactiver ce compte ? Les opérations seront conservées.","Deactivate this account? Entries will be preserved."), "Paiements Pro", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then depot.DesactiverCompte(id) : Rafraichir()
    End Sub
    Private Sub ReactiverCompte()
        depot.ReactiverCompte(LigneId()) : Rafraichir()
    End Sub
    ''' <summary>
    ''' Copies accounts only after Yes, then shows the count returned by the repository and reloads.
    ''' </summary>
    Private Sub ImporterAnciensComptes()
        If MessageBox.Show(L("Copier les comptes des anciennes fiches dans le journal bancaire ? Les anciennes fiches resteront intactes. Vérifiez les soldes avant de saisir des mouvements.","Copy accounts from old records into the bank ledger? Original records are preserved. Review opening balances before posting entries."), "Paiements Pro", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            Dim nombre = depot.ImporterAnciensComptes() : MessageBox.Show(L("Comptes copiés : ","Accounts copied: ") & nombre.ToString(), "Paiements Pro") : Rafraichir()
        End If
    End Sub
    ''' <summary>
    ''' Posts a bill payment or an income record to the selected account. Records from one or
    ''' several categories are collected into two lists kept in step by index, a display list and a
    ''' category list, so the index chosen in the dialog gives both the record id and its category.
    ''' </summary>
    Private Sub ComptabiliserFiche(revenu As Boolean)
        Dim compteChoisi = SelectionCompte(compte)
        If compteChoisi = 0 Then Throw New InvalidOperationException(L("Créez et sélectionnez un compte avant de comptabiliser une fiche.","Create and select an account before posting a record."))
        Dim fiches As New List(Of KeyValuePair(Of Long, String)) : Dim types As New List(Of String)
        ' Pour une dépense, la liste des factures unifiée est proposée en priorité.
        For Each categorieFiche In If(revenu, {"Tous mes revenus"}, {"Toutes mes factures", "Ajouter une facture", "Factures à payer"})
            For Each fiche In depot.FichesComptabilisables(categorieFiche)
                fiches.Add(New KeyValuePair(Of Long, String)(fiche.Key, categorieFiche & " · " & fiche.Value)) : types.Add(categorieFiche)
            Next
        Next
        ' Thrown before the dialog opens when no category has any record to post.
        If fiches.Count = 0 Then Throw New InvalidOperationException(L("Aucune fiche avec un montant positif n'est disponible. Saisissez d'abord la facture ou le revenu dans le menu correspondant.","No record with a positive amount was found. Enter a bill or income record first."))
        Using fenetre As New Form With {.Text = L("Choisir une fiche à comptabiliser", "Select a record to post"), .StartPosition = FormStartPosition.CenterParent, .ClientSize = New Size(740, 265), .MinimumSize = New Size(670, 290), .FormBorderStyle = FormBorderStyle.FixedDialog, .MaximizeBox = False, .MinimizeBox = False}
            fenetre.AutoScaleMode = AutoScaleMode.Dpi : fenetre.Font = New Font("Segoe UI", 11)
            Dim tableau As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 4, .Padding = New Padding(22, 18, 22, 18)}
            tableau.RowStyles.Add(New RowStyle(SizeType.Absolute, 50)) : tableau.RowStyles.Add(New RowStyle(SizeType.Absolute, 58)) : tableau.RowStyles.Add(New RowStyle(SizeType.Absolute, 64)) : tableau.RowStyles.Add(New RowStyle(SizeType.Percent, 100)) : fenetre.Controls.Add(tableau)
            tableau.Controls.Add(New Label With {.Text = L("Facture ou revenu à enregistrer dans le journal :","Bill or income to post in the ledger:"), .Dock = DockStyle.Fill, .ForeColor = bleu, .Font = New Font("Segoe UI", 13, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleLeft}, 0, 0)
            Dim choixFiche As New ComboBox With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList}
            ' The combo box receives the labels in the same order as the lists, which keeps its
            ' index equal to theirs.
            For Each f In fiches : choixFiche.Items.Add(f.Value) : Next
            choixFiche.SelectedIndex = 0 : tableau.Controls.Add(choixFiche, 0, 1)
            Dim dateComptable As New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Width = 185, .Height = 38, .Margin = New Padding(0,5,24,5)}
            Dim montantFactureSelectionnee As New NumericUpDown With {.DecimalPlaces = 2, .Minimum = 0, .Maximum = 999999999, .ThousandsSeparator = True, .Width = 185, .Height = 38, .Margin = New Padding(0,5,0,5)}
            ' Each new choice refills the payment amount with the record's remaining balance,
            ' which the user can still change.
            AddHandler choixFiche.SelectedIndexChanged, Sub()
                                                       If choixFiche.SelectedIndex >= 0 Then montantFactureSelectionnee.Value = depot.ResteFiche(types(choixFiche.SelectedIndex), fiches(choixFiche.SelectedIndex).Key)
                                                   End Sub
            ' The first record was selected before the handler above was attached, so its
            ' remaining balance is loaded explicitly here.
            montantFactureSelectionnee.Value = depot.ResteFiche(types(0), fiches(0).Key)
            Dim rangeeMontant As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = False}
            rangeeMontant.Controls.Add(dateComptable)
            rangeeMontant.Controls.Add(New Label With {.Text = L("Versement : ", "Payment: "), .AutoSize = True, .Margin = New Padding(0,10,6,0)})
            rangeeMontant.Controls.Add(montantFactureSelectionnee)
            tableau.Controls.Add(rangeeMontant, 0, 2)
            Dim valider As New Button With {.Text = L("Enregistrer l'opération", "Post transaction"), .DialogResult = DialogResult.OK, .Width = 300, .Height = 50, .Dock = DockStyle.Right, .BackColor = bleu, .ForeColor = Color.White, .Font = New Font("Segoe UI", 11, FontStyle.Bold)}
            tableau.Controls.Add(valider, 0, 3) : fenetre.AcceptButton = valider
            ' Closing the dialog any other way leaves without posting; the Using block still
            ' disposes the window.
            If fenetre.ShowDialog(Me) <> DialogResult.OK OrElse choixFiche.SelectedIndex < 0 Then Return
            ' A second confirmation, because posting changes the record's payment status.
            If MessageBox.Show(L("Enregistrer ce versement ? Une facture passera en statut Partiellement payé ou Payé selon le reste dû. Aucun virement n'est exécuté.","Post this amount? A bill will become Partially paid or Paid according to its balance. No real bank transfer is executed."), "Paiements Pro", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
            depot.ComptabiliserFiche(types(choixFiche.SelectedIndex), fiches(choixFiche.SelectedIndex).Key, compteChoisi, dateComptable.Value.Date, montantFactureSelectionnee.Value)
        End Using
        ' Runs after the dialog has been disposed, and only when the posting above did not throw.
        Rafraichir() : MessageBox.Show(L("Écriture bancaire enregistrée. Aucune instruction envoyée à une banque.","Bank entry recorded. No payment instruction sent to a bank."), "Paiements Pro")
    End Sub
    ''' <summary>
    ''' Saves the inline entry with its signed amount as typed, for example -80 for an 80 debit. The
    ''' account, description and a non-zero amount are checked first. Afterwards the description,
    ''' amount, category and reference are cleared, while the account and date stay for the next
    ''' entry.
    ''' </summary>
    Private Sub EnregistrerMouvement()
        If SelectionCompte(compte) = 0 Then Throw New InvalidOperationException(L("Sélectionnez d'abord un compte.","Select an account first."))
        If String.IsNullOrWhiteSpace(libelle.Text) Then Throw New InvalidOperationException(L("Indiquez un libellé pour ce mouvement.","Enter a description for this transaction."))
        If montant.Value = 0 Then Throw New InvalidOperationException(L("Le montant signé doit être différent de zéro. Utilisez + pour une entrée, − pour une sortie, ou les boutons dédiés.","Signed amount cannot be zero. Use + for money in, − for money out, or the dedicated buttons."))
        depot.AjouterMouvement(SelectionCompte(compte), dateSaisie.Value.Date,libelle.Text,montant.Value,categorie.Text,reference.Text) : libelle.Clear() : montant.Value=0 : categorie.Clear() : reference.Clear() : Rafraichir() : MessageBox.Show(L("Mouvement enregistré dans la base locale.", "Transaction saved in the local database."),"Paiements Pro",MessageBoxButtons.OK,MessageBoxIcon.Information)
    End Sub
    ''' <summary>
    ''' Asks before calling AnnulerMouvement for the selected row; the original entry is not removed
    ''' from the grid.
    ''' </summary>
    Private Sub ContreEcriture()
        Dim id = LigneId() : If MessageBox.Show(L("Créer une écriture de correction inverse ? L'historique restera visible.","Post a reversing correction? History will remain visible."), "Paiements Pro", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
            depot.AnnulerMouvement(id) : Rafraichir()
        End If
    End Sub
    ''' <summary>
    ''' Records an internal transfer after checking, in order: both accounts chosen, different
    ''' accounts, a positive amount, and the same currency. The currency codes are compared ignoring
    ''' case, so CHF and chf count as equal.
    ''' </summary>
    Private Sub EnregistrerTransfert()
        Dim depuis = SelectionCompte(compte)
        Dim vers = SelectionCompte(destination)
        If depuis = 0 OrElse vers = 0 Then Throw New InvalidOperationException(L("Créez et sélectionnez deux comptes actifs dans Revenus et comptes → Mes comptes.","Create and select two active accounts in Income and accounts → My accounts."))
        If depuis = vers Then Throw New InvalidOperationException(L("Le compte de départ et le compte d'arrivée doivent être différents.","Source and destination accounts must be different."))
        If montant.Value <= 0 Then Throw New InvalidOperationException(L("Saisissez un montant strictement positif, sans le signe moins.","Enter a positive amount, without a minus sign."))
        Dim deviseDepuis = depot.DeviseCompte(depuis), deviseVers = depot.DeviseCompte(vers)
        If Not String.Equals(deviseDepuis, deviseVers, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException(L("Les devises des deux comptes sont différentes. Ce panneau n'effectue aucune conversion automatique.","The two accounts have different currencies. This screen does not perform currency conversion."))
        End If
        ' Example: 1250.5 in an account held in CHF shows as "1,250.50 CHF" under an English
        ' culture; the separators follow the current culture, while the date below is always
        ' written dd.MM.yyyy.
        Dim libelleDepuis = compte.SelectedItem.ToString(), libelleVers = destination.SelectedItem.ToString(), montantFormate = montant.Value.ToString("N2", Globalization.CultureInfo.CurrentCulture) & " " & deviseDepuis
        Dim confirmation = MessageBox.Show(L("Confirmer le transfert INTERNE suivant ?" & Environment.NewLine & Environment.NewLine & "Compte débité : " & libelleDepuis & "   −" & montantFormate & Environment.NewLine & "Compte crédité : " & libelleVers & "   +" & montantFormate & Environment.NewLine & "Date : " & dateSaisie.Value.ToString("dd.MM.yyyy") & Environment.NewLine & Environment.NewLine & "Deux écritures seront enregistrées ensemble dans la base locale. Aucun virement bancaire réel ne sera effectué.", "Confirm this INTERNAL transfer?" & Environment.NewLine & Environment.NewLine & "Debit account: " & libelleDepuis & "   −" & montantFormate & Environment.NewLine & "Credit account: " & libelleVers & "   +" & montantFormate & Environment.NewLine & "Date: " & dateSaisie.Value.ToString("dd.MM.yyyy") & Environment.NewLine & Environment.NewLine & "Both entries will be saved together in the local database. No real bank transfer will be made."), "Paiements Pro", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If confirmation <> DialogResult.Yes Then Return
        ' Only the amount is reset afterwards; the accounts, date and description stay as they
        ' were for a similar transfer.
        depot.Transferer(depuis, vers, montant.Value, dateSaisie.Value.Date, libelle.Text) : montant.Value=0 : Rafraichir() : MessageBox.Show(L("Transfert enregistré. Vérifiez les deux soldes dans Revenus et comptes → Mes comptes, puis les deux écritures dans Mouvements de comptes.", "Transfer recorded. Check both balances under Income and accounts → My accounts, and both entries under Account transactions."), "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub
    ''' <summary>
    ''' Imports a bank statement for the selected account in two steps: a preview built from the
    ''' file, then, after confirmation, a separate import call that reads the same file again. The
    ''' result reports imported entries and skipped duplicates.
    ''' </summary>
    Private Sub ImporterReleve()
        If SelectionCompte(compte) = 0 Then
            Throw New InvalidOperationException(L("Sélectionnez le compte auquel appartient le relevé bancaire.",
                                                  "Select the account that the statement belongs to."))
        End If

        Using selection As New OpenFileDialog() With {
            .Title = L("Choisir un relevé bancaire", "Select a bank statement"),
            .Filter = "CSV / camt.053 (*.csv;*.xml)|*.csv;*.xml|CSV (*.csv)|*.csv|XML (*.xml)|*.xml"
        }
            If selection.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            ' Preview only; the returned table also carries the statement's total line count in
            ' its extended properties.
            Dim apercu = depot.PrevisualiserReleve(SelectionCompte(compte), selection.FileName)
            ' Aperçu des premières lignes du relevé, puis deux grands boutons,
            ' faciles à cliquer quelle que soit la mise à l'échelle Windows.
            Using fenetreApercu As New Form With {
                .Text = L("Prévisualisation du relevé bancaire", "Bank statement preview"),
                .StartPosition = FormStartPosition.CenterParent,
                .ClientSize = New Size(1020, 700),
                .MinimumSize = New Size(740, 500)
            }
                fenetreApercu.AutoScaleMode = AutoScaleMode.Dpi
                fenetreApercu.Font = New Font("Segoe UI", 10)

                Dim page As New TableLayoutPanel With {
                    .Dock = DockStyle.Fill,
                    .RowCount = 3,
                    .ColumnCount = 1,
                    .Padding = New Padding(22, 16, 22, 16)
                }
                page.RowStyles.Add(New RowStyle(SizeType.Absolute, 100))
                page.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
                page.RowStyles.Add(New RowStyle(SizeType.Absolute, 76))
                fenetreApercu.Controls.Add(page)

                ' The count is read from the "total" extended property of the preview table, next
                ' to the 50 lines shown.
                Dim consigne As New Label With {
                    .Text = L("Vérifiez le compte, la devise, les montants et les dates. Affichage des 50 premières lignes sur ", "Check the account, currency, amounts and dates. Showing first 50 lines out of ") & Convert.ToString(apercu.ExtendedProperties("total")) & Environment.NewLine & L("IMPORTANT : si ces écritures existent déjà manuellement, rapprochez-les après l'import.", "IMPORTANT: if these entries already exist manually, match them after importing."),
                    .Dock = DockStyle.Fill,
                    .ForeColor = bleu,
                    .Font = New Font("Segoe UI", 11, FontStyle.Bold)
                }
                page.Controls.Add(consigne, 0, 0)

                Dim table As New DataGridView With {
                    .Dock = DockStyle.Fill,
                    .DataSource = apercu,
                    .ReadOnly = True,
                    .AllowUserToAddRows = False,
                    .AllowUserToDeleteRows = False,
                    .RowHeadersVisible = False,
                    .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
                    .BackgroundColor = Color.White
                }
                ' The preview grid gets the same shared grid setup as the main grid.
                AgencementGrilles.Installer(table, False)
                page.Controls.Add(table, 0, 1)

                Dim actions As New FlowLayoutPanel With {
                    .Dock = DockStyle.Fill,
                    .FlowDirection = FlowDirection.RightToLeft,
                    .WrapContents = False,
                    .AutoScroll = False
                }
                Dim bImport As New Button With {
                    .Text = L("Confirmer l'importation", "Confirm import"),
                    .Width = 280,
                    .Height = 48,
                    .DialogResult = DialogResult.OK,
                    .BackColor = bleu,
                    .ForeColor = Color.White,
                    .Font = New Font("Segoe UI", 11, FontStyle.Bold)
                }
                Dim abandon As New Button With {
                    .Text = L("Annuler", "Cancel"),
                    .Width = 170,
                    .Height = 48,
                    .DialogResult = DialogResult.Cancel,
                    .FlatStyle = FlatStyle.Flat,
                    .Font = New Font("Segoe UI", 10, FontStyle.Bold)
                }
                actions.Controls.Add(bImport)
                actions.Controls.Add(abandon)
                page.Controls.Add(actions, 0, 2)

                fenetreApercu.AcceptButton = bImport
                fenetreApercu.CancelButton = abandon
                ' Return from inside both Using blocks disposes the preview window and the file
                ' dialog, and nothing is imported.
                If fenetreApercu.ShowDialog(Me) <> DialogResult.OK Then Return
            End Using

            ' Item1 is the number of imported entries and Item2 the number of duplicates skipped,
            ' as shown in the message below.
            Dim resultat = depot.ImporterReleve(SelectionCompte(compte), selection.FileName)
            MessageBox.Show(L("Mouvements importés : ", "Imported entries: ") & resultat.Item1.ToString() & Environment.NewLine & L("Doublons ignorés : ", "Duplicates skipped: ") & resultat.Item2.ToString(), "Paiements Pro")
            Rafraichir()
        End Using
    End Sub
    ''' <summary>
    ''' Review actions require exactly one selected row, even though the review grid allows several.
    ''' </summary>
    Private Function LigneUniqueVerification() As Long
        If grille.SelectedRows.Count <> 1 Then Throw New InvalidOperationException(L("Sélectionnez exactement UNE opération dans le tableau.","Select exactly ONE transaction in the table."))
        Return LigneId()
    End Function
    Private Sub MarquerVerifie()
        depot.MarquerVerifie(LigneUniqueVerification()) : Rafraichir() : MessageBox.Show(L("Opération marquée comme vérifiée.","Transaction marked as reviewed."),"Paiements Pro",MessageBoxButtons.OK,MessageBoxIcon.Information)
    End Sub
    Private Sub RetirerVerification()
        depot.RetirerVerification(LigneUniqueVerification()) : Rafraichir() : MessageBox.Show(L("Vérification retirée. L'opération et son montant sont conservés.","Review mark removed. The transaction and its amount remain unchanged."),"Paiements Pro",MessageBoxButtons.OK,MessageBoxIcon.Information)
    End Sub
    ''' <summary>
    ''' Matches one imported statement line with one existing entry. The checks run in order:
    ''' exactly two rows, one and only one of them from an import, the same account name, then
    ''' identical money in and money out texts. Only then is the imported id passed first to the
    ''' repository.
    ''' </summary>
    Private Sub Rapprocher()
        If grille.SelectedRows.Count <> 2 Then Throw New InvalidOperationException(L("Sélectionnez exactement deux lignes avec Ctrl : une ligne importée et une écriture existante du même compte et du même montant.","Ctrl-select exactly two rows: one imported and one existing entry from the same account and with the same amount."))
        Dim ligneA = grille.SelectedRows(0), ligneB = grille.SelectedRows(1)
        Dim origineA = Convert.ToString(ligneA.Cells("Origine").Value), origineB = Convert.ToString(ligneB.Cells("Origine").Value)
        ' A row counts as imported when its origin text starts with "import", ignoring case.
        Dim aEstImporte = origineA.StartsWith("import", StringComparison.OrdinalIgnoreCase), bEstImporte = origineB.StartsWith("import", StringComparison.OrdinalIgnoreCase)
        ' Equal flags mean both rows are imported or neither is, and both cases are refused.
        If aEstImporte = bEstImporte Then Throw New InvalidOperationException(L("Choisissez UNE ligne importée et UNE ligne déjà saisie dans Paiements Pro.","Select ONE imported row and ONE entry already recorded in Paiements Pro."))
        Dim compteA = Convert.ToString(ligneA.Cells("Compte").Value), compteB = Convert.ToString(ligneB.Cells("Compte").Value)
        If Not String.Equals(compteA, compteB, StringComparison.Ordinal) Then Throw New InvalidOperationException(L("Ces mouvements proviennent de comptes différents : aucun rapprochement possible.","These transactions belong to different accounts and cannot be matched."))
        Dim entreeA = Convert.ToString(ligneA.Cells("Entrée").Value), entreeB = Convert.ToString(ligneB.Cells("Entrée").Value), sortieA = Convert.ToString(ligneA.Cells("Sortie").Value), sortieB = Convert.ToString(ligneB.Cells("Sortie").Value)
        ' The amounts are compared as displayed text, ordinally: "100.00" against "100.0" is
        ' refused even though the numbers are equal.
        If Not String.Equals(entreeA, entreeB, StringComparison.Ordinal) OrElse Not String.Equals(sortieA, sortieB, StringComparison.Ordinal) Then Throw New InvalidOperationException(L("Les montants ou leur sens (entrée/sortie) sont différents : rapprochement refusé.","Amounts or direction (money in/out) differ: matching refused."))
        ' The grid's selection order is arbitrary, so the imported and existing rows are told
        ' apart by origin, not by position.
        Dim ligneImportee = If(aEstImporte, ligneA, ligneB), ligneExistante = If(aEstImporte, ligneB, ligneA)
        Dim idImporte = Convert.ToInt64(ligneImportee.Cells("ID").Value, Globalization.CultureInfo.InvariantCulture), idExistant = Convert.ToInt64(ligneExistante.Cells("ID").Value, Globalization.CultureInfo.InvariantCulture)
        If MessageBox.Show(L("Rapprocher ces deux écritures du compte ", "Match these two entries in account ") & compteA & " ?" & Environment.NewLine & L("La ligne importée ne comptera plus une deuxième fois dans le solde. Les deux lignes resteront visibles pour l'historique.", "The imported entry will no longer be counted twice in the balance. Both rows will remain visible in the history."), "Paiements Pro", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            depot.Rapprocher(idImporte, idExistant)
            Rafraichir()
        End If
    End Sub
    ''' <summary>
    ''' Undoes a match from one selected row; that row's id is passed to the repository after
    ''' confirmation.
    ''' </summary>
    Private Sub DefaireRapprochement()
        Dim id = LigneUniqueVerification()
        If MessageBox.Show(L("Annuler ce rapprochement ? La ligne importée sera à nouveau incluse dans le solde. Les deux lignes resteront enregistrées.","Undo this match? The imported entry will count towards the balance again. Both rows remain saved."),"Paiements Pro",MessageBoxButtons.YesNo,MessageBoxIcon.Warning)=DialogResult.Yes Then
            depot.DefaireRapprochement(id) : Rafraichir()
        End If
    End Sub
    Private Sub ChargerGrille()
        ' The grid can be reloaded from event handlers that may still fire while the control is
        ' being torn down, so nothing is done once it has been disposed.
        If Not IsDisposed Then
            Select Case rubrique
                Case "Mes comptes"
                    grille.DataSource = depot.Comptes()
                Case "Mouvements de comptes", "Vérifier mes opérations"
                    ' Account 0 asks for all accounts; it is used when the all-accounts box is
                    ' ticked, and also when no account is selected.
                    Dim compteAffiche As Long = If(afficherTousComptes IsNot Nothing AndAlso afficherTousComptes.Checked, 0L, SelectionCompte(compte))
                    grille.DataSource = depot.Mouvements(compteAffiche, False)
                Case "Transferts entre comptes"
                    grille.DataSource = depot.Transferts()
            End Select
            ' Binding a new table recreates the columns, so the ID column is hidden again after
            ' every load; the code still reads it for row actions.
            If grille.Columns.Contains("ID") Then
                grille.Columns("ID").Visible = False
            End If
            ' Indicators are recomputed after every binding, so they always describe the rows now
            ' shown.
            ActualiserIndicateursPro()
        End If
    End Sub
    ''' <summary>
    ''' Reloads both account lists, keeps the transfer source and destination apart, then rebinds
    ''' the grid.
    ''' </summary>
    Private Sub Rafraichir()
        If compte IsNot Nothing Then
            ChargerComptes(compte)
        End If
        If destination IsNot Nothing Then
            ChargerComptes(destination)
        End If
        ' When the source and destination point to the same account and a second one exists, the
        ' destination moves to the first other account. Example: accounts 1, 2 and 3, with both
        ' lists on 1: the destination becomes 2.
        If rubrique = "Transferts entre comptes" AndAlso compte IsNot Nothing AndAlso destination IsNot Nothing AndAlso SelectionCompte(compte) <> 0 AndAlso SelectionCompte(compte) = SelectionCompte(destination) AndAlso destination.Items.Count > 1 Then
            For i = 0 To destination.Items.Count - 1
                If CType(destination.Items(i), OptionCompte).Id <> SelectionCompte(compte) Then destination.SelectedIndex = i : Exit For
            Next
        End If
        ' Called last so that the grid and indicators use the account selections settled above.
        ChargerGrille()
    End Sub
End Class
