' Builds the tab contents of the main window: a list screen with a search and filter bar, a row of
' action buttons and a read-only grid; an entry form whose input controls are chosen from each
' field's label; and a help tab. The form keeps each control in champsActifs under its visible
' field name. ValeurDuChamp and RenseignerChamp convert those controls to and from strings, and
' ReinitialiserSaisie empties them and clears ligneEnEdition. Every button click goes to
' ActionUtilisateur with the button's label, and a grid double-click is routed according to the
' current screen.
Imports Microsoft.Data.Sqlite

Partial Public Class FenetrePrincipale
    Inherits Form

    ' Styles visuels et chargement des différents blocs de l’interface.

    ' Mémoire du formulaire courant : nom visible du champ -> contrôle utilisé à l'écran.

    ' Éléments mis à jour depuis la barre de recherche et de filtre.

    ' Onglet courant et ligne en cours de modification pour la gestion CRUD.
    ' Ligne de la base en cours de modification ; vide = nouvelle saisie.

    Private Sub ConstruireListe(page As TabPage, e As EcranDefinition)
        ' Row 0 is the 62 px filter bar, row 1 the 86 px button row, and row 2 the grid, which
        ' takes the remaining height; the same 62 and 86 are passed to AgencementActions.Ajuster
        ' for rows 0 and 1.
        Dim principal As New TableLayoutPanel With {.Dock = DockStyle.Fill, .RowCount = 3, .ColumnCount = 1, .Padding = New Padding(12, 18, 12, 12)}
        principal.RowStyles.Add(New RowStyle(SizeType.Absolute, 62))
        principal.RowStyles.Add(New RowStyle(SizeType.Absolute, 86))
        principal.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        page.Controls.Add(principal)

        Dim barre As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = True}
        barre.AutoScroll = False
        barre.Controls.Add(Etiquette("Rechercher :", 10, True, Nothing))
        recherche = (New TextBox With {.Width = 400, .Margin = New Padding(7, 3, 15, 5)}).DefinirIndice(If(e.Titre = "Mon ménage", T("Rechercher une personne ou un rôle..."), "Nom, référence ou montant..."))
        ' Every keystroke in the search box re-runs ActualiserFiltre, just as a change of filter
        ' choice does.
        AddHandler recherche.TextChanged, Sub() ActualiserFiltre()
        barre.Controls.Add(recherche)
        barre.Controls.Add(Etiquette("Afficher :", 10, True, Nothing))
        filtre = New ComboBox With {.Width = 320, .DropDownStyle = ComboBoxStyle.DropDownList, .Margin = New Padding(7, 2, 0, 5)}
        ' The household screen filters people by active state, and every other list filters by
        ' payment status or the current month; item 0 is always the "show all" choice.
        If e.Titre = "Mon ménage" Then filtre.Items.AddRange(New Object() {T("Toutes les personnes"), T("Personnes actives"), T("Personnes inactives")}) Else filtre.Items.AddRange(New Object() {"Tous les éléments", "À payer", "Payé", "En retard", "Ce mois-ci"})
        ' Index 0 is selected before SelectedIndexChanged is hooked, so building the bar does not
        ' run ActualiserFiltre.
        filtre.SelectedIndex = 0
        AddHandler filtre.SelectedIndexChanged, Sub() ActualiserFiltre()
        barre.Controls.Add(filtre)
        principal.Controls.Add(barre, 0, 0)

        AddHandler barre.SizeChanged, AddressOf AdapterFiltresDisposition

        Dim actions As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = True, .Padding = New Padding(0, 5, 0, 5)}
        actions.AutoScroll = False
        ' The household screen uses its own fixed button set; every other screen takes its labels
        ' from e.Actions.
        For Each libelle In If(e.Titre = "Mon ménage", New String() {"Ajouter une personne", "Modifier", "Supprimer", "Configurer le ménage", "Aide du ménage"}, e.Actions)
            ' The only labels passed False as Bouton's second argument are "Nouveau", "Ajouter"
            ' and "Enregistrer".
            Dim boutonAction = Bouton(libelle, libelle <> "Nouveau" AndAlso libelle <> "Ajouter" AndAlso libelle <> "Enregistrer")
            If libelle = "Enregistrer en Excel" Then
                ' The Excel export button gets the larger of 260 px and its translated text width
                ' plus 78 px.
                boutonAction.Width = Math.Max(260, TextRenderer.MeasureText(T(libelle), boutonAction.Font).Width + 78)
            End If
            conseils.SetToolTip(boutonAction, T("Action") & " « " & T(libelle) & " » " & T("sur") & " « " & T(e.Titre) & " »")
            ' Each iteration of a VB For Each has its own libelle, so every button passes its own
            ' label to ActionUtilisateur.
            AddHandler boutonAction.Click, Sub() ActionUtilisateur(libelle)
            actions.Controls.Add(boutonAction)

        Next

        ' Centring runs once the handle exists and again on each resize. The handlers are attached
        ' before the row is added, which creates the handle at once under Mono.
        AddHandler actions.SizeChanged, AddressOf CentrerTexteActions
        AddHandler actions.HandleCreated, AddressOf CentrerTexteActions
        principal.Controls.Add(actions, 0, 1)

        ' The grid is read-only and allows only single full-row selection, so LigneSelectionnee
        ' can take SelectedRows(0) as the one chosen record.
        tableau = New DataGridView With {.Dock = DockStyle.Fill, .BackgroundColor = Color.White, .BorderStyle = BorderStyle.FixedSingle, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .ReadOnly = True, .MultiSelect = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill, .RowHeadersVisible = False, .ColumnHeadersHeight = 42, .RowTemplate = New DataGridViewRow With {.Height = 35}, .EnableHeadersVisualStyles = False}
        AgencementGrilles.Installer(tableau, False)
        tableau.ColumnHeadersDefaultCellStyle.BackColor = bleu
        tableau.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        tableau.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 9, FontStyle.Bold)
        tableau.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(243, 248, 255)
        If e.Titre = "Mon ménage" Then
            ' On the household screen, header text wraps and the header row grows to fit it,
            ' instead of keeping the fixed 42 px.
            tableau.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.True
            tableau.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        End If
        ' Binding to the table's DefaultView makes each row's DataBoundItem a DataRowView, which
        ' is what LigneSelectionnee casts to.
        tableau.DataSource = TableauPour(e).DefaultView
        AddHandler tableau.CellDoubleClick, Sub() DoubleClicTableau()
        principal.Controls.Add(tableau, 0, 2)
    End Sub

    ''' <summary>
    ''' Whenever the filter bar is resized, it, its parent table, row index 0 and the base height 62
    ''' are handed to AgencementActions.Ajuster; TryCast gives Nothing if the parent is not a
    ''' TableLayoutPanel.
    ''' </summary>
    Private Sub AdapterFiltresDisposition(sender As Object, e As EventArgs)
        Dim barre = DirectCast(sender, FlowLayoutPanel)
        AgencementActions.Ajuster(barre, TryCast(barre.Parent, TableLayoutPanel), 0, 62)
    End Sub

    ''' <summary>
    ''' After a translation the buttons keep their text centred and wide enough for it, and row 1
    ''' grows with the wrapped buttons.
    ''' </summary>
    Private Sub CentrerTexteActions(sender As Object, e As EventArgs)
        Dim actions = DirectCast(sender, FlowLayoutPanel)
        ' BeginInvoke on a control without a handle throws, so calls made before the handle exists
        ' are ignored; the HandleCreated hook runs this again afterwards.
        If Not actions.IsHandleCreated Then Return
        ' Queued behind the current message, so the screen's translation is already applied.
        actions.BeginInvoke(New Action(Sub()
                                           ' The queued delegate may run after the panel has been
                                           ' disposed, for example when the tab is rebuilt, so it
                                           ' stops early in that case.
                                           If actions.IsDisposed Then Return
                                           For Each boutonAction In actions.Controls.OfType(Of Button)()
                                               boutonAction.TextAlign = ContentAlignment.MiddleCenter
                                               ' Width only ever grows: a 120 px button whose text
                                               ' measures 140 px becomes max(120, 140 + 38) = 178
                                               ' px, while a 200 px button keeps 200.
                                               boutonAction.Width = Math.Max(boutonAction.Width, TextRenderer.MeasureText(boutonAction.Text, boutonAction.Font).Width + 38)
                                           Next
                                           ' Once the buttons have their final widths, row 1 is
                                           ' re-fitted with base height 86.
                                           AgencementActions.Ajuster(actions, TryCast(actions.Parent, TableLayoutPanel), 1, 86)
                                       End Sub))
    End Sub

    ''' <summary>
    ''' FormD splits an accented letter into its base letter plus a combining mark, the marks are
    ''' dropped, and FormC recomposes the rest, so "Réglé" becomes "Regle"; a Nothing argument
    ''' yields an empty string.
    ''' </summary>
    Private Shared Function SupprimerAccents(texte As String) As String
        Dim decompose = If(texte, "").Normalize(System.Text.NormalizationForm.FormD)
        Return New String(decompose.Where(Function(c) Globalization.CharUnicodeInfo.GetUnicodeCategory(c) <> Globalization.UnicodeCategory.NonSpacingMark).ToArray()).Normalize(System.Text.NormalizationForm.FormC)
    End Function

    Private Sub DoubleClicTableau()
        If ecranActuel Is Nothing Then Return

        ' On the help screen, the first column of the selected row is an import title; it is
        ' matched against the "Importations" screens of the catalogue, ignoring accents and case.
        If ecranActuel.Titre = "Aide et guide utilisateur" Then
            Dim ligne = LigneSelectionnee()
            If ligne Is Nothing Then Return
            Dim titreImportation = Convert.ToString(ligne.Row(0))
            Dim ecranImporte = catalogueEcrans.FirstOrDefault(Function(item) item.Groupe = "Importations" AndAlso SupprimerAccents(item.Titre).Equals(SupprimerAccents(titreImportation), StringComparison.OrdinalIgnoreCase))
            ' When no import screen matches, the help centre is opened with no screen title.
            OuvrirCentreAide(If(ecranImporte Is Nothing, Nothing, ecranImporte.Titre))
            Return
        End If

        ' A double-click on the dashboard does nothing.
        If ecranActuel.Titre = "Tableau de bord" Then Return

        ' The household list opens its own person editor; every other list behaves as if
        ' "Modifier" had been clicked.
        If ecranActuel.Titre = "Mon ménage" Then
            EditerPersonneMenage(True)
        Else
            ActionUtilisateur("Modifier")
        End If
    End Sub

    ''' <summary>
    ''' The branches are tested in order and the first match wins: "Frais de dossier" contains
    ''' "frais" and gets a number box before the "dossier" file branch is reached, and "Prochain
    ''' versement" gets a date picker. Only case is ignored, so accents must match exactly.
    ''' </summary>
    Private Function ChampApproprie(nom As String) As Control
        ' Adapte le contrôle au type d'information (date, montant, catégorie, statut, notes...).
        Dim n = nom.ToLowerInvariant()
        If n.Contains("date") OrElse n.Contains("échéance") OrElse n.Contains("renouvellement") OrElse (n.Contains("versement") AndAlso n.Contains("prochain")) Then
            Return New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Width = 220, .Height = 32, .Value = Date.Today}
        ElseIf n.Contains("montant") OrElse n.Contains("solde") OrElse n.Contains("prix") OrElse n.Contains("capital") OrElse n.Contains("mensualité") OrElse n.Contains("budget") OrElse n.Contains("épargne") OrElse n.Contains("revenu") OrElse n.Contains("dépense") OrElse n.Contains("taux") OrElse n.Contains("frais") OrElse n.Contains("écart") OrElse n.Contains("seuil") OrElse n.Contains("provision") OrElse n.Contains("reste") OrElse n.Contains("coût") Then
            ' Amounts accept two decimals within ±999 999 999, shown with thousands separators.
            Return New NumericUpDown With {.DecimalPlaces = 2, .Maximum = 999999999, .Minimum = -999999999, .ThousandsSeparator = True, .Width = 260, .Height = 32}
        ElseIf n.Contains("actif") OrElse n.Contains("inclure") OrElse n.Contains("automatique") OrElse n.Contains("notifications") OrElse n.Contains("chiffrer") OrElse n.Contains("alerte") OrElse n.Contains("mémoriser") OrElse n.Contains("principal") OrElse n.Contains("validé") OrElse n.Contains("prévue") OrElse n.Contains("rappels") OrElse n.Contains("afficher") OrElse n.Contains("protéger") Then
            Return New CheckBox With {.Text = "Oui", .AutoSize = True}
        ElseIf n.Contains("fréquence") OrElse n.Contains("périodicité") OrElse n.Contains("répétition") Then
            Return Choix("Une seule fois", "Chaque semaine", "Chaque mois", "Tous les 3 mois", "Tous les 6 mois", "Chaque année", "Autre")
        ElseIf n.Contains("devise") Then
            Return Choix("CHF", "EUR", "USD", "GBP", "Autre")
        ElseIf n.Contains("statut") OrElse n.Contains("état") Then
            Return Choix("À payer", "Payé", "Partiellement payé", "En retard", "Annulé", "En attente")
        ElseIf n.Contains("catégorie") Then
            Return Choix("Logement", "Assurances", "Électricité et énergie", "Eau et chauffage", "Téléphone et Internet", "Alimentation", "Transports", "Impôts", "Santé", "Loisirs", "Éducation", "Épargne", "Revenus", "Autres")
        ElseIf n.Contains("type de rapport") Then
            Return Choix("Résumé mensuel", "Factures à payer", "Paiements effectués", "Rapport annuel", "Budget", "Statistiques", "Rapport complet")
        ElseIf n.Contains("langue") Then
            Return Choix("Français", "English")
        ElseIf n.Contains("orientation") Then
            Return Choix("Portrait", "Paysage")
        ElseIf n.Contains("année") Then
            Return Choix("2026", "2027", "2028", "2029")
        ElseIf n.Contains("mois") Then
            Return Choix("Janvier", "Février", "Mars", "Avril", "Mai", "Juin", "Juillet", "Août", "Septembre", "Octobre", "Novembre", "Décembre")
        ElseIf n.Contains("fichier") OrElse n.Contains("document") OrElse n.Contains("dossier") OrElse n.Contains("justificatif") Then
            ' The file field is a panel holding a read-only text box and a browse button.
            ' ValeurDuChamp, RenseignerChamp and ReinitialiserSaisie all work on the first TextBox
            ' inside the panel.
            Dim ligne = New Panel With {.Height = 70, .Width = 710, .AutoSize = False, .Margin = Padding.Empty}
            Dim saisie = (New TextBox With {.Width = 460, .Height = 36, .Location = New Point(0, 12), .ReadOnly = True, .Font = New Font("Segoe UI", 10.5F, FontStyle.Regular)}).DefinirIndice("Aucun fichier sélectionné")
            Dim parcourir = Bouton("Parcourir...", True)
            parcourir.Width = 205
            parcourir.Height = 48
            parcourir.TextAlign = ContentAlignment.MiddleCenter
            parcourir.Margin = Padding.Empty
            parcourir.Location = New Point(478, 6)
            AddHandler parcourir.Click, Sub()
                                             ' Only PDF files can be chosen; cancelling the dialog
                                             ' keeps the previously chosen path.
                                             Using fichier As New OpenFileDialog With {
                                                 .Title = "Choisir un document PDF à associer",
                                                 .CheckFileExists = True,
                                                 .Filter = "Document PDF (*.pdf)|*.pdf"
                                             }
                                                 If fichier.ShowDialog(Me) = DialogResult.OK Then
                                                     saisie.Text = fichier.FileName
                                                 End If
                                             End Using
                                         End Sub
            ligne.Controls.Add(saisie)
            ligne.Controls.Add(parcourir)
            Return ligne
        ElseIf n.Contains("notes") OrElse n.Contains("description") OrElse n.Contains("motif") OrElse n.Contains("informations supplémentaires") OrElse n.Contains("raison") Then
            ' Free-text fields such as notes, descriptions and reasons get a multi-line box with a
            ' vertical scroll bar.
            Return New TextBox With {.Multiline = True, .Height = 67, .Width = 460, .ScrollBars = ScrollBars.Vertical}
        End If
        ' Any label that matches no keyword falls back to a single-line box whose hint repeats the
        ' field name.
        Return (New TextBox With {.Width = 460, .Height = 30}).DefinirIndice("Saisir " & nom & "...")
    End Function

    ''' <summary>
    ''' Builds a read-only drop-down list that preselects its first entry when there is one; no Tag
    ''' is set here, so ValeurDuChamp returns the displayed text for these lists.
    ''' </summary>
    Private Function Choix(ParamArray valeurs As String()) As ComboBox
        Dim liste As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 360, .Height = 32}
        liste.Items.AddRange(valeurs.Cast(Of Object)().ToArray())
        If liste.Items.Count > 0 Then liste.SelectedIndex = 0
        Return liste
    End Function

    Private Sub ConstruireFiche(page As TabPage, e As EcranDefinition)
        ' Crée une feuille de saisie simple ; la Sauvegarde écrit dans la base SQLite interne.
        Dim defilement As New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True, .BackColor = Color.White, .Padding = New Padding(12, 12, 12, 16)}
        page.Controls.Add(defilement)

        ' The row count is the number of fields plus 3: with 5 fields, row 0 holds the title, rows
        ' 1–5 the fields, row 6 the buttons and row 7 the notice.
        Dim grille As New TableLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .ColumnCount = 2, .RowCount = e.Champs.Length + 3, .Padding = New Padding(0, 4, 0, 18)}
        ' The wide layout is used only for the household screen in the settings group; it widens
        ' the label column from 240 to 620 px and every input to 660 px.
        Dim saisieLarge = e.Groupe = "Paramètres et aide" AndAlso e.Titre = "Mon ménage"
        grille.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, If(saisieLarge, 620, 240)))
        grille.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, If(saisieLarge, 735, 735)))
        defilement.Controls.Add(grille)

        Dim titre = Etiquette("Fiche de saisie — " & e.Titre, 13, True, bleu)
        titre.Margin = New Padding(3, 3, 0, 17)
        grille.Controls.Add(titre, 0, 0)
        grille.SetColumnSpan(titre, 2)

        For i As Integer = 0 To e.Champs.Length - 1
            Dim nom = e.Champs(i)
            Dim libelle = Etiquette(nom, If(e.Groupe = "Factures et paiements" OrElse (e.Groupe = "Paramètres et aide" AndAlso saisieLarge), 9.4F, 9.1F))
            libelle.Margin = New Padding(3, 11, 9, 8)
            libelle.MaximumSize = New Size(If(saisieLarge, 600, 232), 0)
            grille.Controls.Add(libelle, 0, i + 1)

            ' In the wide layout, "Début de l’exercice" (with the typographic apostrophe, which
            ' must match exactly) gets a date picker fixed to dd.MM.yyyy instead of the
            ' keyword-based control.
            Dim controle As Control = If(saisieLarge AndAlso nom = "Début de l’exercice",
                CType(New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "dd.MM.yyyy", .Width = 225, .Value = Date.Today}, Control),
                ChampApproprie(nom))
            controle.Margin = New Padding(3, 5, 0, 10)
            If saisieLarge Then controle.Width = 660
            grille.Controls.Add(controle, 1, i + 1)
            ' Controls are stored by their visible label; if two fields share a name, the indexer
            ' keeps only the last control.
            champsActifs(nom) = controle
        Next

        Dim actions As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = True, .Width = 745, .Height = 80}
        ' The wide layout has no "Nouveau" button.
        Dim libellesActions = If(saisieLarge, {"Enregistrer", "Annuler", "Retour à la liste"}, {"Nouveau", "Enregistrer", "Annuler", "Retour à la liste"})
        For Each libelle In libellesActions
            ' Only "Annuler" and "Retour à la liste" are passed True as Bouton's second argument.
            Dim boutonAction = Bouton(libelle, libelle = "Annuler" OrElse libelle = "Retour à la liste")
            AddHandler boutonAction.Click, Sub() ActionUtilisateur(libelle)
            actions.Controls.Add(boutonAction)
        Next
        grille.Controls.Add(actions, 0, e.Champs.Length + 1)
        grille.SetColumnSpan(actions, 2)

        Dim avis = Etiquette("Les fiches sont enregistrées dans Data\PaiementsPro.sqlite, dans votre projet Visual Studio. Aucun virement bancaire n’est déclenché.", 9, False, New Nullable(Of Color)(Color.FromArgb(150, 89, 30)))
        avis.MaximumSize = New Size(700, 0)
        grille.Controls.Add(avis, 0, e.Champs.Length + 2)
        grille.SetColumnSpan(avis, 2)
    End Sub

    Private Sub ConstruireAide(page As TabPage, e As EcranDefinition)
        ' Cet onglet ne propose pas d'informations techniques ; il sert uniquement
        ' à lancer le centre d'aide utilisateur.
        Dim [structure] As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .Padding = New Padding(22)}
        ' Rows are a 78 px title, a description that takes the remaining height, and a 64 px
        ' button row.
        [structure].RowStyles.Add(New RowStyle(SizeType.Absolute, 78))
        [structure].RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        [structure].RowStyles.Add(New RowStyle(SizeType.Absolute, 64))
        page.Controls.Add([structure])

        Dim titreIntitule = "Aide et guide utilisateur : " & e.Titre
        ' The untranslated text is kept in AccessibleDescription, while Text shows the result of
        ' T.
        Dim titre As New Label With {.Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 17, FontStyle.Bold), .ForeColor = bleu, .AccessibleDescription = titreIntitule, .Text = T(titreIntitule), .TextAlign = ContentAlignment.MiddleLeft}
        [structure].Controls.Add(titre, 0, 0)
        Dim descriptionIntitulee = e.Description & Environment.NewLine & Environment.NewLine & "Ouvrez l'aide complète pour retrouver les étapes détaillées, les champs à renseigner et les boutons de cet écran."
        Dim description As New Label With {.Dock = DockStyle.Fill, .AutoSize = False, .Font = New Font("Segoe UI", 11), .ForeColor = Color.FromArgb(45, 56, 70), .TextAlign = ContentAlignment.TopLeft, .AccessibleDescription = descriptionIntitulee, .Text = T(descriptionIntitulee)}
        [structure].Controls.Add(description, 0, 1)

        Dim libelleBouton = "OUVRIR L'AIDE DÉTAILLÉE"
        Dim boutonAide = Bouton(T(libelleBouton), False)
        boutonAide.AccessibleDescription = libelleBouton
        ' The help button is at least 300 px wide, or its text width plus 60 px.
        boutonAide.Width = Math.Max(300, TextRenderer.MeasureText(boutonAide.Text, boutonAide.Font).Width + 60)
        ' The help centre opens on this screen's title.
        AddHandler boutonAide.Click, Sub() OuvrirCentreAide(e.Titre)
        Dim ligneAction As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = True}
        ligneAction.Controls.Add(boutonAide)
        [structure].Controls.Add(ligneAction, 0, 2)
    End Sub


    Private Sub OuvrirCentreAide(Optional titre As String = Nothing)
        ' Ouvre le centre d'aide en modal (1 seule fenêtre d’aide active à la fois).
        ' Si un titre d'écran est fourni, le guide s'ouvre directement sur cet écran.
        Try
            ' The dialog is modal, so only one help window can be open; Using disposes it after it
            ' closes, and any exception is shown in an error message box rather than passed on.
            Using aide As New CentreAide(langueCourante, titre, False)
                aide.ShowDialog(Me)
            End Using
        Catch ex As Exception
            AfficherMessage(T("Impossible d'ouvrir le centre d'aide : ") & ex.Message, "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Function ValeurDuChamp(ctrl As Control) As String
        ' Select Case True runs the first case whose type test succeeds.
        Select Case True
            Case TypeOf ctrl Is TextBox : Return DirectCast(ctrl, TextBox).Text
            ' Amounts are formatted with N2 under the current culture, including group separators;
            ' RenseignerChamp's Decimal.TryParse accepts those separators, so the value reads back
            ' under the same culture.
            Case TypeOf ctrl Is NumericUpDown : Return DirectCast(ctrl, NumericUpDown).Value.ToString("N2")
            Case TypeOf ctrl Is DateTimePicker : Return DirectCast(ctrl, DateTimePicker).Value.ToString("dd.MM.yyyy")
            Case TypeOf ctrl Is ComboBox
                Dim combo = DirectCast(ctrl, ComboBox)
                ' When the Tag holds a String array that parallels the items, the stored value at
                ' the selected index is returned instead of the displayed text: with Tag {"A",
                ' "B"} and index 1, the result is "B".
                Dim valeurs = TryCast(combo.Tag, String())
                If valeurs IsNot Nothing AndAlso combo.SelectedIndex >= 0 AndAlso combo.SelectedIndex < valeurs.Length Then Return valeurs(combo.SelectedIndex)
                Return combo.Text
            Case TypeOf ctrl Is CheckBox : Return If(DirectCast(ctrl, CheckBox).Checked, "Oui", "Non")
            Case TypeOf ctrl Is Panel
                Dim saisie = ctrl.Controls.OfType(Of TextBox)().FirstOrDefault()
                If saisie IsNot Nothing Then Return saisie.Text
        End Select
        ' Any other control, or a panel without a text box, returns its Text.
        Return ctrl.Text
    End Function

    Private Sub RenseignerChamp(ctrl As Control, valeur As String)
        Select Case True
            Case TypeOf ctrl Is TextBox
                DirectCast(ctrl, TextBox).Text = valeur
            Case TypeOf ctrl Is ComboBox
                Dim combo = DirectCast(ctrl, ComboBox)
                ' The value is first matched against the displayed items and then against the Tag
                ' array; if neither matches, the current selection is left as it is.
                Dim index = combo.FindStringExact(valeur)
                Dim valeurs = TryCast(combo.Tag, String())
                If index < 0 AndAlso valeurs IsNot Nothing Then index = Array.IndexOf(valeurs, valeur)
                If index >= 0 Then combo.SelectedIndex = index
            Case TypeOf ctrl Is NumericUpDown
                Dim montant As Decimal
                If Decimal.TryParse(valeur, montant) Then
                    Dim champ = DirectCast(ctrl, NumericUpDown)
                    ' A parsed amount is clamped into the control's range, and text that does not
                    ' parse leaves the value unchanged.
                    champ.Value = Math.Min(champ.Maximum, Math.Max(champ.Minimum, montant))
                End If
            Case TypeOf ctrl Is DateTimePicker
                Dim jour As Date
                ' The dd.MM.yyyy that ValeurDuChamp saves is read first, whatever the culture's
                ' date order; other text is parsed under the current culture. Unparseable text
                ' leaves the picker's date unchanged.
                If Date.TryParseExact(valeur, "dd.MM.yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, jour) OrElse Date.TryParse(valeur, jour) Then DirectCast(ctrl, DateTimePicker).Value = jour
            ' Only the exact string "Oui" ticks the box; any other value, including "oui", leaves
            ' it unticked.
            Case TypeOf ctrl Is CheckBox : DirectCast(ctrl, CheckBox).Checked = (valeur = "Oui")
            Case TypeOf ctrl Is Panel
                Dim saisie = ctrl.Controls.OfType(Of TextBox)().FirstOrDefault()
                If saisie IsNot Nothing Then saisie.Text = valeur
        End Select
    End Sub

    Private Sub ReinitialiserSaisie()
        ' Ligne vide = création d'un nouvel enregistrement si l'utilisateur valide.
        ligneEnEdition = Nothing
        ' Each control is reset to the same default ChampApproprie gives it: text emptied, amount
        ' 0, today's date, first list entry, box unticked.
        For Each ctrl In champsActifs.Values
            Select Case True
                Case TypeOf ctrl Is TextBox : DirectCast(ctrl, TextBox).Clear()
                Case TypeOf ctrl Is NumericUpDown : DirectCast(ctrl, NumericUpDown).Value = 0D
                Case TypeOf ctrl Is DateTimePicker : DirectCast(ctrl, DateTimePicker).Value = Date.Today
                Case TypeOf ctrl Is ComboBox
                    Dim combo = DirectCast(ctrl, ComboBox)
                    If combo.Items.Count > 0 Then combo.SelectedIndex = 0
                Case TypeOf ctrl Is CheckBox : DirectCast(ctrl, CheckBox).Checked = False
                Case TypeOf ctrl Is Panel
                    Dim saisie = ctrl.Controls.OfType(Of TextBox)().FirstOrDefault()
                    If saisie IsNot Nothing Then saisie.Clear()
            End Select
        Next
    End Sub

    Private Function LigneSelectionnee() As DataRowView
        ' Returns Nothing when the grid has not been built or no row is selected; otherwise it
        ' returns the bound DataRowView.
        If tableau Is Nothing OrElse tableau.SelectedRows.Count = 0 Then Return Nothing
        Return TryCast(tableau.SelectedRows(0).DataBoundItem, DataRowView)
    End Function

End Class
