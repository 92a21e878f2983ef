Imports System.Globalization
Imports System.IO

Public NotInheritable Class PanneauParametres
    Inherits UserControl

    ''' <summary>
    ''' Store for screen records and preferences. Its Chemin path is also used here to find the data
    ''' folder that holds the document folders, to open the SQLite file directly for the audit log,
    ''' and to open the banking data for balance checks.
    ''' </summary>
    Private ReadOnly depot As BaseLocale
    ''' <summary>
    ''' Screen definition whose French Titre is matched exactly in Construire to choose which
    ''' builder runs.
    ''' </summary>
    Private ReadOnly rubrique As EcranDefinition
    ''' <summary>
    ''' True only when the constructor received exactly "en". L and all bilingual messages choose
    ''' their text from this flag, and it also decides which language code is passed to help windows
    ''' and to the language switch.
    ''' </summary>
    Private ReadOnly anglais As Boolean
    ''' <summary>
    ''' Host callbacks kept as given: naviguer receives a French screen title, changerLangue
    ''' receives the new language code, verrouiller is invoked by the lock button and ouvrirAide by
    ''' the help-centre button. This control only invokes them and never replaces them.
    ''' </summary>
    Private ReadOnly naviguer As Action(Of String)
    Private ReadOnly changerLangue As Action(Of String)
    Private ReadOnly verrouiller As Action
    Private ReadOnly ouvrirAide As Action
    ''' <summary>
    ''' Accent colour reused for primary buttons, grid headers, button borders and the large numbers
    ''' on summary cards, so changing it here restyles the whole panel.
    ''' </summary>
    Private ReadOnly bleu As Color = Color.FromArgb(5, 118, 214)
    ''' <summary>
    ''' Outer three-row frame, the action bar, the scrollable content zone and the status label;
    ''' builders only ever write into actions, zone and etat, never into the frame itself.
    ''' </summary>
    Private ReadOnly disposition As New TableLayoutPanel()
    Private ReadOnly actions As New FlowLayoutPanel()
    Private ReadOnly zone As New Panel()
    Private ReadOnly etat As New Label()
    ''' <summary>
    ''' Inputs of the current form by key, compared without regard to case. ContenuFormulaire
    ''' empties it, so it holds only the fields of the rubrique being shown. Looking up a key that
    ''' Champ never registered throws KeyNotFoundException in ChargerPreferences, SauverPreferences
    ''' and the handlers that index it directly, while Regler simply ignores such a key.
    ''' </summary>
    Private ReadOnly champs As New Dictionary(Of String, Control)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Grid of the Categories rubrique. It is created once with the control, styled in
    ''' PreparerTableau, restyled and re-parented in Categories, and rebound to a fresh DataView by
    ''' every call to AfficherCategories.
    ''' </summary>
    Private ReadOnly tableau As New DataGridView()
    Private selection As Long = 0

    ' Rubrique Catégories.
    Private rechercheCategories As TextBox
    ''' <summary>
    ''' Category filter controls and the four number labels of the summary cards. They stay Nothing
    ''' outside the Categories rubrique, and AfficherCategories checks for that before reading or
    ''' writing them.
    ''' </summary>
    Private filtreTypeCategories As ComboBox
    Private filtreEtatCategories As ComboBox
    Private cartesCategories() As Label

    ' Rubrique Alertes et rappels.
    Private cartesAlertes() As Label
    ''' <summary>
    ''' Preview grid of the alerts rubrique; ActualiserApercuAlertes exits early while it or the
    ''' cards are Nothing.
    ''' </summary>
    Private grilleAlertes As DataGridView

    ' Rubrique Sauvegarde et restauration.
    Private cartesSauvegardes() As Label
    ''' <summary>
    ''' Backup list grid; ActualiserListeSauvegardes exits early while it or the cards are Nothing,
    ''' so handlers firing before the rubrique is built do nothing.
    ''' </summary>
    Private grilleSauvegardes As DataGridView

    ' Rubrique Aide et guide utilisateur.
    Private ReadOnly sujetsAide As New List(Of SujetAideRapide)()
    Private rechercheAide As TextBox
    Private groupeAide As ComboBox
    Private grilleAideRapide As DataGridView
    Private resultatAide As Label

    ''' <summary>
    ''' One help catalogue entry holding French and English pairs for group, title, summary and
    ''' steps. Numero is used both for ordering and for the card counts in Aide, where 1 to 47
    ''' counts as a documented panel and 48 or more as a practical case.
    ''' </summary>
    Private NotInheritable Class SujetAideRapide
        Public Property Numero As Integer
        Public Property GroupeFr As String
        Public Property GroupeEn As String
        Public Property TitreFr As String
        Public Property TitreEn As String
        Public Property ResumeFr As String
        Public Property ResumeEn As String
        Public Property EtapesFr As String
        Public Property EtapesEn As String
    End Class

    ''' <summary>
    ''' Stores the collaborators, builds the frame and calls Construire last, so every field and
    ''' layout container exists before a builder adds buttons and content. The frame has an 84 px
    ''' row for the action bar, a percent row that takes all remaining height for the scrollable
    ''' zone, and a 46 px status row.
    ''' </summary>
    Public Sub New(baseLocale As BaseLocale, definition As EcranDefinition, codeLangue As String, navigation As Action(Of String), changementLangue As Action(Of String), actionVerrouiller As Action, actionOuvrirAide As Action)
        depot = baseLocale
        rubrique = definition
        anglais = codeLangue = "en"
        naviguer = navigation
        changerLangue = changementLangue
        verrouiller = actionVerrouiller
        ouvrirAide = actionOuvrirAide

        Dock = DockStyle.Fill
        BackColor = Color.White
        Font = New Font("Segoe UI", 10.2!)
        disposition.Dock = DockStyle.Fill
        disposition.Padding = New Padding(12, 7, 12, 7)
        disposition.RowCount = 3
        disposition.ColumnCount = 1
        disposition.RowStyles.Add(New RowStyle(SizeType.Absolute, 84))
        disposition.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        disposition.RowStyles.Add(New RowStyle(SizeType.Absolute, 46))
        Controls.Add(disposition)
        actions.Dock = DockStyle.Fill
        actions.WrapContents = True
        ' Wrapping without scrolling means buttons move onto extra lines of the action bar instead
        ' of scrolling sideways out of view.
        actions.AutoScroll = False
        actions.Padding = New Padding(0, 4, 0, 4)
        disposition.Controls.Add(actions, 0, 0)
        ' Les boutons reçoivent leur largeur définitive avant que FlowLayout ne
        ' choisisse le nombre de lignes, sans quoi ils peuvent être masqués.
        AddHandler actions.SizeChanged, Sub() AgencementActions.Ajuster(actions, disposition, 0, 84)
        AddHandler SizeChanged, Sub() AgencementActions.Ajuster(actions, disposition, 0, 84)
        zone.Dock = DockStyle.Fill
        ' Content larger than the zone scrolls here; the forms set minimum widths and rely on this
        ' scrolling when the window is narrower.
        zone.AutoScroll = True
        disposition.Controls.Add(zone, 0, 1)
        etat.Dock = DockStyle.Fill
        etat.TextAlign = ContentAlignment.MiddleLeft
        etat.ForeColor = Color.FromArgb(60, 78, 104)
        disposition.Controls.Add(etat, 0, 2)

        ' Must come after the frame is built, because every builder appends buttons to actions and
        ' content to zone.
        Construire()
    End Sub

    ''' <summary>
    ''' Chooses between the French and English versions of a text; for example L("Modifier", "Edit")
    ''' gives "Edit" when anglais is True and "Modifier" otherwise.
    ''' </summary>
    Private Function L(fr As String, en As String) As String
        Return If(anglais, en, fr)
    End Function

    ''' <summary>
    ''' Writes the status line in the current language. Each call overwrites the previous text, so
    ''' in a sequence of steps the last Statut is the one the user sees.
    ''' </summary>
    Private Sub Statut(fr As String, en As String)
        etat.Text = L(fr, en)
    End Sub

    ''' <summary>
    ''' Creates one action button and appends it to the action bar, so the order of Bouton calls in
    ''' a builder is the order on screen. The handler is wrapped so that any exception becomes an
    ''' error dialog instead of leaving the click event; handlers therefore report refused input by
    ''' throwing an exception with a bilingual message. secondaire gives a white button with blue
    ''' text instead of the filled blue style.
    ''' </summary>
    Private Function Bouton(fr As String, en As String, traitement As Action, Optional secondaire As Boolean = False) As Button
        Dim texte As String = L(fr, en)
        Dim b As New Button()
        b.Text = texte
        b.Height = 48
        b.FlatStyle = FlatStyle.Flat
        b.BackColor = If(secondaire, Color.White, bleu)
        b.ForeColor = If(secondaire, bleu, Color.White)
        b.TextAlign = ContentAlignment.MiddleCenter
        b.Font = New Font("Segoe UI", 10.0!, FontStyle.Bold)
        b.Margin = New Padding(0, 2, 11, 7)
        b.Cursor = Cursors.Hand
        ' Garde des boutons lisibles dans les langues plus longues : le texte ne
        ' doit jamais être coupé par une largeur historique trop courte.
        b.Width = Math.Max(156, TextRenderer.MeasureText(texte, b.Font).Width + 65)
        b.FlatAppearance.BorderColor = bleu
        b.FlatAppearance.BorderSize = 1
        AddHandler b.Click, Sub(sender, args)
                                Try
                                    traitement()
                                Catch ex As Exception
                                    ' In English the exception text is passed through
                                    ' Traductions.T with "en" before it is shown; the dialog title
                                    ' still comes from L, so it follows the current language
                                    ' either way.
                                    MessageBox.Show(FindForm(), If(anglais, New Traductions().T(ex.Message, "en"), ex.Message), L("Opération impossible", "Operation failed"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End Try
                            End Sub
        actions.Controls.Add(b)
        Return b
    End Function

    ''' <summary>
    ''' Matches the exact French title, accents included, whatever the display language. A title
    ''' that matches none of the cases leaves the action bar and the zone empty, with no error.
    ''' </summary>
    Private Sub Construire()
        Select Case rubrique.Titre
            Case "Catégories" : Categories()
            Case "Alertes et rappels" : Alertes()
            Case "Sauvegarder et restaurer" : Sauvegardes()
            Case "Affichage et langues" : Affichage()
            Case "Sécurité et confidentialité" : Securite()
            Case "Aide et guide utilisateur" : Aide()
        End Select
    End Sub

    ''' <summary>
    ''' Starts a fresh two-column form: clears the zone and the champs dictionary, then returns an
    ''' auto-sizing panel docked to the top with no rows. Callers append rows themselves by reading
    ''' RowCount, incrementing it and adding a RowStyle, or through Champ, and may raise MinimumSize
    ''' or replace the column styles afterwards.
    ''' </summary>
    Private Function ContenuFormulaire() As TableLayoutPanel
        zone.Controls.Clear()
        champs.Clear()

        Dim panel As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 2,
            .RowCount = 0,
            .Padding = New Padding(12, 16, 12, 16)
        }
        panel.MinimumSize = New Size(0, 0)
        ' Travaille dans la vraie largeur disponible. Un minimum fixe de grande
        ' taille créait les barres de défilement vu sur les écrans Alertes et
        ' Sauvegarde ; ces rubriques doivent rester entièrement lisibles.
        panel.Width = Math.Max(550, zone.ClientSize.Width - 35)
        panel.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
        panel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        panel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        ' Conserve un formulaire confortable quand l'utilisateur agrandit la fenêtre.
        AddHandler zone.SizeChanged, Sub() panel.Width = Math.Max(550, zone.ClientSize.Width - 35)
        zone.Controls.Add(panel)
        Return panel
    End Function

    ''' <summary>
    ''' Appends one 88 px row with a bold label in column 0 and the input in column 1, then records
    ''' the input under cle. The row index is taken from RowCount before it is incremented, which
    ''' keeps label, input and style on the same row as long as every row is added the same way.
    ''' Check boxes keep a fixed 34×32 size anchored left; other inputs stretch with the column up
    ''' to 1100×48.
    ''' </summary>
    Private Sub Champ(panel As TableLayoutPanel, cle As String, fr As String, en As String, ctrl As Control)
        Dim i As Integer = panel.RowCount
        panel.RowCount += 1
        panel.RowStyles.Add(New RowStyle(SizeType.Absolute, 88))
        Dim etiquette As New Label() With {.Text = L(fr, en), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = False, .Padding = New Padding(0, 0, 12, 0), .Font = New Font("Segoe UI", 10.2!, FontStyle.Bold)}
        ctrl.Dock = If(TypeOf ctrl Is CheckBox, DockStyle.None, DockStyle.Fill)
        ctrl.Anchor = If(TypeOf ctrl Is CheckBox, AnchorStyles.Left, AnchorStyles.Left Or AnchorStyles.Right)
        ctrl.Width = If(TypeOf ctrl Is CheckBox, 34, 480)
        ctrl.Height = If(TypeOf ctrl Is CheckBox, 32, 42)
        ctrl.MaximumSize = If(TypeOf ctrl Is CheckBox, New Size(34, 32), New Size(1100, 48))
        ctrl.Margin = New Padding(10, 19, 12, 19)
        panel.Controls.Add(etiquette, 0, i)
        panel.Controls.Add(ctrl, 1, i)
        ' Indexer assignment, so registering a key a second time replaces the earlier control
        ' instead of throwing.
        champs(cle) = ctrl
    End Sub

    ''' <summary>
    ''' Read-only drop-down whose first item is preselected, so a combo with items never starts
    ''' without a selection. Regler and the category editor later pick other items by their exact
    ''' text.
    ''' </summary>
    Private Shared Function Choix(ParamArray elements() As String) As ComboBox
        Dim combo As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
        combo.Items.AddRange(elements.Cast(Of Object)().ToArray())
        If combo.Items.Count > 0 Then combo.SelectedIndex = 0
        Return combo
    End Function

    ''' <summary>
    ''' Converts a control to the text stored in preferences: check boxes become "1" or "0", numeric
    ''' boxes use the invariant culture so a decimal point is written whatever the user's culture,
    ''' combos give their displayed text and other controls their trimmed text. Regler reads these
    ''' same forms back.
    ''' </summary>
    Private Shared Function Lire(ctrl As Control) As String
        If TypeOf ctrl Is CheckBox Then Return If(DirectCast(ctrl, CheckBox).Checked, "1", "0")
        If TypeOf ctrl Is ComboBox Then Return DirectCast(ctrl, ComboBox).Text
        If TypeOf ctrl Is NumericUpDown Then Return DirectCast(ctrl, NumericUpDown).Value.ToString(CultureInfo.InvariantCulture)
        Return ctrl.Text.Trim()
    End Function

    ''' <summary>
    ''' Inverse of Lire. Unknown keys are ignored. A check box is ticked by "1" or "Oui" and
    ''' unticked by anything else; a combo keeps its selection when the text has no exact match;
    ''' numbers are parsed invariantly and clamped, so "500" in a 0–365 box becomes 365 while "abc"
    ''' leaves the value as it was; other controls receive the text unchanged.
    ''' </summary>
    Private Sub Regler(cle As String, texte As String)
        Dim ctrl As Control = Nothing
        If Not champs.TryGetValue(cle, ctrl) Then Exit Sub
        If TypeOf ctrl Is CheckBox Then
            DirectCast(ctrl, CheckBox).Checked = texte = "1" OrElse texte = "Oui"
        ElseIf TypeOf ctrl Is ComboBox Then
            Dim combo As ComboBox = DirectCast(ctrl, ComboBox)
            Dim index As Integer = combo.FindStringExact(texte)
            If index >= 0 Then combo.SelectedIndex = index
        ElseIf TypeOf ctrl Is NumericUpDown Then
            Dim nombre As Decimal
            If Decimal.TryParse(texte, NumberStyles.Number, CultureInfo.InvariantCulture, nombre) Then
                Dim numerique As NumericUpDown = DirectCast(ctrl, NumericUpDown)
                numerique.Value = Math.Max(numerique.Minimum, Math.Min(numerique.Maximum, nombre))
            End If
        Else
            ctrl.Text = texte
        End If
    End Sub

    ''' <summary>
    ''' For each key, reads the preference "reglage_" plus the key, passing the control's current
    ''' value, which is the default set when the field was created, as the second argument, and
    ''' applies the result through Regler. The keys must already be registered by Champ because
    ''' champs is indexed directly here.
    ''' </summary>
    Private Sub ChargerPreferences(ParamArray cles() As String)
        For Each cle As String In cles
            Regler(cle, depot.LirePreference("reglage_" & cle, Lire(champs(cle))))
        Next
    End Sub

    ''' <summary>
    ''' Writes each listed control under "reglage_" plus its key with no checks of its own; callers
    ''' validate first, as the reminder save does before calling it.
    ''' </summary>
    Private Sub SauverPreferences(ParamArray cles() As String)
        For Each cle As String In cles
            depot.EnregistrerPreference("reglage_" & cle, Lire(champs(cle)))
        Next
    End Sub

    ''' <summary>
    ''' Generic read-only grid styling with one selectable row at a time and blue headers;
    ''' Categories calls this first and then changes the column sizing and header height for its own
    ''' layout.
    ''' </summary>
    Private Sub PreparerTableau()
        zone.Controls.Clear()
        tableau.Dock = DockStyle.Fill
        tableau.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        AgencementGrilles.Installer(tableau, False)
        tableau.ReadOnly = True
        tableau.AllowUserToAddRows = False
        tableau.AllowUserToDeleteRows = False
        tableau.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        tableau.MultiSelect = False
        tableau.RowHeadersVisible = False
        tableau.BackgroundColor = Color.White
        tableau.ColumnHeadersHeight = 43
        tableau.EnableHeadersVisualStyles = False
        tableau.ColumnHeadersDefaultCellStyle.BackColor = bleu
        tableau.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        tableau.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(240, 247, 255)
        zone.Controls.Add(tableau)
    End Sub

    ''' <summary>
    ''' Reads the hidden ID from the first cell of the selected row and looks it up in a fresh read
    ''' of the categories. It returns Nothing when no row is selected, when the cell is not a whole
    ''' number or when the record no longer exists, and callers decide whether that is an error or a
    ''' silent no-op.
    ''' </summary>
    Private Function SelectionnerFiche() As FicheLocale
        If tableau.SelectedRows.Count = 0 Then Return Nothing
        Dim id As Long
        If Not Long.TryParse(Convert.ToString(tableau.SelectedRows(0).Cells(0).Value), id) Then Return Nothing
        Return depot.Lire("Catégories").FirstOrDefault(Function(f) f.Id = id)
    End Function

    ''' <summary>
    ''' Adds the category buttons, then lays out a page with three rows: 164 px summary cards, a 66
    ''' px search bar and the grid taking the rest. The search box and both filters rerun
    ''' AfficherCategories on every change, and a double-click on a data row opens the editor for
    ''' that record.
    ''' </summary>
    Private Sub Categories()
        Bouton("Nouvelle catégorie", "New category", Sub() ModifierCategorie(Nothing))
        Bouton("Modifier", "Edit", Sub()
                                       Dim fiche As FicheLocale = SelectionnerFiche()
                                       If fiche Is Nothing Then Throw New InvalidOperationException(L("Sélectionnez une catégorie.", "Select a category."))
                                       ModifierCategorie(fiche)
                                   End Sub, True)
        Bouton("Dupliquer", "Duplicate", Sub() DupliquerCategorie(), True)
        Bouton("Supprimer", "Delete", Sub() SupprimerCategorie(), True)
        Bouton("Actualiser", "Refresh", Sub() AfficherCategories(), True)
        Bouton("PDF", "PDF", Sub() ExporterCategories(False), True)
        Bouton("Excel", "Excel", Sub() ExporterCategories(True), True)
        Bouton("Budget mensuel", "Monthly budget", Sub() naviguer.Invoke("Mon budget mensuel"), True)
        Bouton("Aide des catégories", "Category help", Sub()
                                                           Using a As New CentreAide(If(anglais, "en", "fr"), "Catégories", False)
                                                               a.ShowDialog(FindForm())
                                                           End Using
                                                       End Sub, True)

        PreparerTableau()

        ' Le moteur générique CRUD reste disponible, mais la rubrique Catégories est
        ' montrée dès l'ouverture comme un tableau de gestion prêt à l'emploi.
        zone.Controls.Clear()
        ' The grid styled just above was removed from the zone by this Clear and is added back as
        ' the third row of the page further down.
        Dim page As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .Padding = New Padding(4, 3, 5, 2)}
        page.RowStyles.Add(New RowStyle(SizeType.Absolute, 164))
        page.RowStyles.Add(New RowStyle(SizeType.Absolute, 66))
        page.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        zone.Controls.Add(page)

        Dim cartes As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 4, .RowCount = 1}
        cartes.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        cartesCategories = New Label(3) {}
        Dim titres() As String = {L("CATÉGORIES", "CATEGORIES"), L("DÉPENSES", "EXPENSE"), L("REVENUS", "INCOME"), L("ACTIVES", "ACTIVE")}
        For i As Integer = 0 To 3
            cartes.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25))
            Dim carte As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2, .BackColor = Color.FromArgb(238, 246, 254), .Margin = New Padding(3, 2, 10, 4), .Padding = New Padding(12, 10, 9, 14)}
            carte.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))
            carte.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            Dim titre As New Label() With {.Text = titres(i), .Dock = DockStyle.Fill, .AutoEllipsis = False, .Font = New Font("Segoe UI", 9.5!, FontStyle.Bold), .ForeColor = Color.FromArgb(23, 71, 129), .TextAlign = ContentAlignment.MiddleLeft}
            Dim nombre As New Label() With {.Text = "0", .Dock = DockStyle.Fill, .AutoEllipsis = False, .Font = New Font("Segoe UI", 17.0!, FontStyle.Bold), .ForeColor = bleu, .TextAlign = ContentAlignment.MiddleLeft}
            ' Only the number labels are kept. Their order must stay total, expenses, income,
            ' active, because AfficherCategories writes its counts by index in that order.
            cartesCategories(i) = nombre
            carte.Controls.Add(titre, 0, 0)
            carte.Controls.Add(nombre, 0, 1)
            cartes.Controls.Add(carte, i, 0)
        Next
        page.Controls.Add(cartes, 0, 0)

        Dim recherche As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = True}
        recherche.AutoScroll = True
        recherche.Padding = New Padding(0, 6, 0, 4)
        ' DefinirIndice is applied to the new text box and its result is stored, so the field
        ' refers to whatever that call returns.
        rechercheCategories = (New TextBox() With {.Width = 345, .Height = 43, .Margin = New Padding(3, 4, 15, 3)}).DefinirIndice(L("Rechercher une catégorie ou un groupe...", "Search category or group..."))
        filtreTypeCategories = Choix(L("Tous les types", "All types"), L("Dépenses", "Expenses"), L("Revenus", "Income"))
        filtreTypeCategories.Width = 215 : filtreTypeCategories.Height = 42 : filtreTypeCategories.Margin = New Padding(2, 4, 15, 3)
        filtreEtatCategories = Choix(L("Tous les états", "All statuses"), L("Actives", "Active"), L("Inactives", "Inactive"))
        filtreEtatCategories.Width = 215 : filtreEtatCategories.Height = 42 : filtreEtatCategories.Margin = New Padding(2, 4, 8, 3)
        recherche.Controls.Add(rechercheCategories) : recherche.Controls.Add(filtreTypeCategories) : recherche.Controls.Add(filtreEtatCategories)
        page.Controls.Add(recherche, 0, 1)

        tableau.Dock = DockStyle.Fill
        ' Turns off the fill sizing set by PreparerTableau so the fixed widths assigned in
        ' AfficherCategories take effect, with horizontal scrolling when their total exceeds the
        ' grid width.
        tableau.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        tableau.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.True
        tableau.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        tableau.ColumnHeadersHeight = 58
        tableau.ScrollBars = ScrollBars.Both
        page.Controls.Add(tableau, 0, 2)

        ' Every keystroke in the search box and every filter change rereads the categories and
        ' rebuilds the whole table.
        AddHandler rechercheCategories.TextChanged, Sub() AfficherCategories()
        AddHandler filtreTypeCategories.SelectedIndexChanged, Sub() AfficherCategories()
        AddHandler filtreEtatCategories.SelectedIndexChanged, Sub() AfficherCategories()
        AddHandler tableau.CellDoubleClick, Sub(sender, e)
                                              If e.RowIndex >= 0 Then
                                                  Dim fiche As FicheLocale = SelectionnerFiche()
                                                  If fiche IsNot Nothing Then ModifierCategorie(fiche)
                                              End If
                                          End Sub
        AfficherCategories()
    End Sub

    ''' <summary>
    ''' Rereads all categories, computes the card counts over every record, builds a fresh DataTable
    ''' with only the rows that pass the search and filters, and binds its default view. A type of
    ''' "Revenu" or "Income" counts as income and anything else, empty included, as expense; a
    ''' record with no Actif value counts as active. Example: 10 records with 3 income and the
    ''' Income filter chosen give cards 10, 7, 3 and the active total, while the grid shows 3 rows.
    ''' </summary>
    Private Sub AfficherCategories()
        Dim fiches As List(Of FicheLocale) = depot.Lire("Catégories")
        Dim depenses As Integer = 0
        Dim revenus As Integer = 0
        Dim actives As Integer = 0
        For Each fiche As FicheLocale In fiches
            Dim type As String = Valeur(fiche.Valeurs, "Type", "")
            If type = "Revenu" OrElse type = "Income" Then
                revenus += 1
            Else
                depenses += 1
            End If
            If String.Equals(Valeur(fiche.Valeurs, "Actif", "Oui"), "Oui", StringComparison.OrdinalIgnoreCase) Then actives += 1
        Next
        If cartesCategories IsNot Nothing Then
            Dim valeurs() As Integer = {fiches.Count, depenses, revenus, actives}
            For i As Integer = 0 To 3
                cartesCategories(i).Text = valeurs(i).ToString(CultureInfo.InvariantCulture)
            Next
        End If

        ' These controls are created in Categories before its first call here; the Nothing checks
        ' fall back to no search text and filter index 0.
        Dim texteRecherche As String = If(rechercheCategories Is Nothing, "", rechercheCategories.Text.Trim())
        Dim typeFiltre As Integer = If(filtreTypeCategories Is Nothing, 0, filtreTypeCategories.SelectedIndex)
        Dim etatFiltre As Integer = If(filtreEtatCategories Is Nothing, 0, filtreEtatCategories.SelectedIndex)

        Dim table As New DataTable()
        ' Column 0 holds the numeric ID and is hidden after binding. SelectionnerFiche reads it
        ' from the first cell and ExporterCategories skips it, so it must stay first.
        table.Columns.Add("ID", GetType(Long))
        For Each title As String In {L("Catégorie", "Category"), L("Type", "Type"), L("Groupe", "Group"), L("Couleur", "Colour"), L("Budget par défaut", "Default budget"), L("État", "Status")}
            table.Columns.Add(title)
        Next
        For Each fiche As FicheLocale In fiches
            Dim valeurs As Dictionary(Of String, String) = fiche.Valeurs
            Dim nom As String = Valeur(valeurs, "Nom de la catégorie", "")
            Dim groupe As String = Valeur(valeurs, "Catégorie parente", "")
            Dim estRevenu As Boolean = Valeur(valeurs, "Type", "") = "Revenu" OrElse Valeur(valeurs, "Type", "") = "Income"
            Dim estActif As Boolean = String.Equals(Valeur(valeurs, "Actif", "Oui"), "Oui", StringComparison.OrdinalIgnoreCase)
            ' A non-empty search keeps a record only when its name or its group contains the text,
            ' ignoring case; "lo" keeps a category named "Loyer" or one whose group is "Logement".
            If texteRecherche.Length > 0 AndAlso nom.IndexOf(texteRecherche, StringComparison.OrdinalIgnoreCase) < 0 AndAlso groupe.IndexOf(texteRecherche, StringComparison.OrdinalIgnoreCase) < 0 Then Continue For
            ' Type index 1 keeps expenses only and index 2 income only; in the status filter index
            ' 1 keeps active and index 2 inactive categories. Index 0 keeps everything. These
            ' indices follow the item order given to Choix, so reordering those items changes the
            ' filters.
            If typeFiltre = 1 AndAlso estRevenu Then Continue For
            If typeFiltre = 2 AndAlso Not estRevenu Then Continue For
            If etatFiltre = 1 AndAlso Not estActif Then Continue For
            If etatFiltre = 2 AndAlso estActif Then Continue For
            Dim typeAffiche As String = If(estRevenu, L("Revenu", "Income"), L("Dépense", "Expense"))
            table.Rows.Add(fiche.Id, nom, typeAffiche, groupe, Valeur(valeurs, "Couleur", ""), Valeur(valeurs, "Budget par défaut", ""), If(estActif, L("Active", "Active"), L("Inactive", "Inactive")))
        Next
        ' Sorts ascending on the second column, the category name under its translated title. The
        ' grid columns are then made not sortable, so this is the only order shown and the one
        ' exports follow.
        table.DefaultView.Sort = "[" & table.Columns(1).ColumnName & "] ASC"
        tableau.DataSource = table.DefaultView
        If tableau.Columns.Contains("ID") Then tableau.Columns("ID").Visible = False
        Dim largeurs() As Integer = {270, 155, 220, 145, 210, 140}
        ' Widths start at column 1 because column 0 is the hidden ID; Math.Min keeps the loop
        ' inside the columns the grid really has.
        For i As Integer = 1 To Math.Min(6, tableau.Columns.Count - 1)
            tableau.Columns(i).Width = largeurs(i - 1)
            tableau.Columns(i).SortMode = DataGridViewColumnSortMode.NotSortable
        Next
        ' The cards count all records, while this status line reports both the saved total and the
        ' number of rows left after filtering.
        Statut("Catégories enregistrées : " & fiches.Count.ToString(CultureInfo.InvariantCulture) & " ; lignes affichées : " & table.Rows.Count.ToString(CultureInfo.InvariantCulture) & ". Aucune écriture bancaire n'est créée.",
               "Saved categories: " & fiches.Count.ToString(CultureInfo.InvariantCulture) & "; displayed rows: " & table.Rows.Count.ToString(CultureInfo.InvariantCulture) & ". No bank transaction is created.")
    End Sub

    ''' <summary>
    ''' Exports what the grid shows: it walks the bound DataView, so the current filters and the
    ''' name sort carry over, and it skips column 0 so the ID is not written. Cell values are
    ''' converted with the current culture. Nothing is written when the view is empty or the save
    ''' dialog is cancelled; the suggested name is a fixed prefix plus today's date as yyyyMMdd.
    ''' </summary>
    Private Sub ExporterCategories(versExcel As Boolean)
        Dim vue As DataView = TryCast(tableau.DataSource, DataView)
        If vue Is Nothing OrElse vue.Count = 0 Then
            MessageBox.Show(FindForm(), L("Aucune catégorie à exporter avec ces filtres.", "No category matches the current filters."), L("Export des catégories", "Category export"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        Dim titres As New List(Of String)()
        For i As Integer = 1 To vue.Table.Columns.Count - 1
            titres.Add(vue.Table.Columns(i).ColumnName)
        Next
        Dim lignes As New List(Of List(Of String))()
        For Each ligne As DataRowView In vue
            Dim valeurs As New List(Of String)()
            For i As Integer = 1 To vue.Table.Columns.Count - 1
                valeurs.Add(Convert.ToString(ligne(i), CultureInfo.CurrentCulture))
            Next
            lignes.Add(valeurs)
        Next
        Using dlg As New SaveFileDialog()
            dlg.Title = L("Exporter la liste des catégories", "Export category list")
            dlg.Filter = If(versExcel, "Excel (*.xlsx)|*.xlsx", "PDF (*.pdf)|*.pdf")
            dlg.DefaultExt = If(versExcel, "xlsx", "pdf")
            dlg.AddExtension = True
            dlg.FileName = "PaiementsPro_Categories_" & DateTime.Today.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
            If dlg.ShowDialog(FindForm()) <> DialogResult.OK Then Exit Sub
            If versExcel Then
                RapportsBureautiques.CreerExcel(dlg.FileName, L("Catégories", "Categories"), titres, lignes, anglais)
            Else
                RapportsBureautiques.CreerPdf(dlg.FileName, L("Catégories", "Categories"), titres, lignes, anglais)
            End If
            Statut("Export enregistré : " & dlg.FileName, "Export saved: " & dlg.FileName)
        End Using
    End Sub

    ''' <summary>
    ''' Lookup that tolerates missing data: a Nothing dictionary, a missing key or a stored Nothing
    ''' all give valeurDefaut. Key matching follows the dictionary's own comparer.
    ''' </summary>
    Private Shared Function Valeur(v As Dictionary(Of String, String), cle As String, Optional valeurDefaut As String = "") As String
        Dim trouve As String = Nothing
        If v Is Nothing OrElse Not v.TryGetValue(cle, trouve) Then Return valeurDefaut
        Return If(trouve Is Nothing, valeurDefaut, trouve)
    End Function

    ''' <summary>
    ''' Copies the selected record's values into a new dictionary, appends " (copie)" to the name
    ''' and opens the editor on a record with id 0, the same id the editor uses for a new category.
    ''' The suffix keeps the duplicate-name check from refusing the copy on save; the original
    ''' record is not changed. Without a selection nothing happens.
    ''' </summary>
    Private Sub DupliquerCategorie()
        Dim fiche As FicheLocale = SelectionnerFiche()
        If fiche Is Nothing Then Exit Sub
        Dim valeurs As New Dictionary(Of String, String)(fiche.Valeurs)
        valeurs("Nom de la catégorie") = Valeur(fiche.Valeurs, "Nom de la catégorie", "") & " (copie)"
        ModifierCategorie(New FicheLocale(0, valeurs))
    End Sub

    ''' <summary>
    ''' Modal editor shared by creation (fiche is Nothing), editing and duplication. Fields are
    ''' prefilled from the record when one is given; the save handler checks the name and uniqueness
    ''' before storing, and the list is refreshed only when the dialog closes with OK.
    ''' </summary>
    Private Sub ModifierCategorie(fiche As FicheLocale)
        Using dlg As New Form() With {.Text = L("Catégorie", "Category"), .Size = New Size(1120, 650), .MinimumSize = New Size(1000, 580), .StartPosition = FormStartPosition.CenterParent}
            dlg.Font = Font
            dlg.AutoScaleMode = AutoScaleMode.Dpi
            Dim formulaire As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .Padding = New Padding(20), .ColumnCount = 2, .RowCount = 7}
            formulaire.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 420))
            formulaire.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            ' Six 64 px rows for the fields, the sixth widened to 82 px for the check box, then a
            ' percent row that receives the buttons.
            For i As Integer = 0 To 5 : formulaire.RowStyles.Add(New RowStyle(SizeType.Absolute, 64)) : Next
            formulaire.RowStyles(5).Height = 82
            formulaire.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            Dim nom As New TextBox() With {.Text = If(fiche Is Nothing, "", Valeur(fiche.Valeurs, "Nom de la catégorie", ""))}
            Dim type As ComboBox = Choix(L("Dépense", "Expense"), L("Revenu", "Income"))
            Dim parente As New TextBox() With {.Text = If(fiche Is Nothing, "", Valeur(fiche.Valeurs, "Catégorie parente", ""))}
            ' Fixed palette of hex strings. A stored colour outside this list is not found by
            ' FindStringExact, so the first entry stays selected and is what gets saved.
            Dim couleur As ComboBox = Choix("#087BDE", "#0E7490", "#15803D", "#E87912", "#7C3AED", "#BE123C")
            Dim budget As New NumericUpDown() With {.Minimum = 0D, .Maximum = 999999999D, .DecimalPlaces = 2, .ThousandsSeparator = True}
            Dim actif As CheckBox = New CheckBox() With {.Text = L("Catégorie active", "Category enabled"), .Checked = True, .AutoSize = False, .TextAlign = ContentAlignment.MiddleLeft, .CheckAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = False}
            If fiche IsNot Nothing Then
                Dim typeExistant As String = Valeur(fiche.Valeurs, "Type", "")
                ' Either language's income word selects index 1; any other stored type opens as an
                ' expense.
                type.SelectedIndex = If(typeExistant = "Revenu" OrElse typeExistant = "Income", 1, 0)
                Dim indexCouleur As Integer = couleur.FindStringExact(Valeur(fiche.Valeurs, "Couleur", ""))
                If indexCouleur >= 0 Then couleur.SelectedIndex = indexCouleur
                Dim montant As Decimal
                ' Stored budgets are invariant-culture strings. The parsed amount is clamped to
                ' 0–999 999 999; text that does not parse leaves the box at 0.
                If Decimal.TryParse(Valeur(fiche.Valeurs, "Budget par défaut", ""), NumberStyles.Number, CultureInfo.InvariantCulture, montant) Then
                    budget.Value = Math.Max(budget.Minimum, Math.Min(budget.Maximum, montant))
                End If
                ' A record without an Actif value opens as active; any stored value other than
                ' exactly "Oui" opens unticked.
                actif.Checked = Valeur(fiche.Valeurs, "Actif", "Oui") = "Oui"
            End If
            Dim controles() As Control = {nom, type, parente, couleur, budget, actif}
            Dim titres() As String = {L("Nom de la catégorie *", "Category name *"), L("Type *", "Type *"), L("Groupe", "Group"), L("Couleur", "Colour"), L("Budget par défaut", "Default budget"), L("État", "Status")}
            For i As Integer = 0 To controles.Length - 1
                formulaire.Controls.Add(New Label() With {.Text = titres(i), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = False, .Font = New Font("Segoe UI", 10.2!, FontStyle.Bold)}, 0, i)
                ' Inputs are anchored left at fixed widths instead of filling the 420 px label
                ' column's neighbour, so they keep the same size when the dialog grows.
                controles(i).Dock = DockStyle.None
                controles(i).Anchor = AnchorStyles.Left
                controles(i).Width = If(TypeOf controles(i) Is CheckBox, 440, 560)
                controles(i).Height = If(TypeOf controles(i) Is CheckBox, 54, 38)
                controles(i).Margin = If(TypeOf controles(i) Is CheckBox, New Padding(6, 8, 6, 8), New Padding(6, 10, 6, 10))
                formulaire.Controls.Add(controles(i), 1, i)
            Next
            Dim boutons As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft}
            Dim btOk As New Button() With {.Text = L("Enregistrer", "Save"), .Width = 180, .Height = 48}
            Dim btCancel As New Button() With {.Text = L("Annuler", "Cancel"), .Width = 150, .Height = 48, .DialogResult = DialogResult.Cancel}
            AddHandler btOk.Click, Sub()
                                      If String.IsNullOrWhiteSpace(nom.Text) Then
                                          MessageBox.Show(dlg, L("Le nom est obligatoire.", "A name is required."))
                                          Exit Sub
                                      End If
                                      ' The stored type is the French word whatever the display
                                      ' language, so later comparisons and the summary counts work
                                      ' on one vocabulary.
                                      Dim typeReference As String = If(type.SelectedIndex = 0, "Dépense", "Revenu")
                                      ' Refuses the save when another record, meaning a different
                                      ' id, has the same trimmed name ignoring case and the same
                                      ' stored type; "Loyer" as an expense and "Loyer" as income
                                      ' may both exist. A new or duplicated category compares
                                      ' against id 0, so no existing record is excluded from the
                                      ' check.
                                      If depot.Lire("Catégories").Any(Function(f) f.Id <> (If(fiche Is Nothing, 0, fiche.Id)) AndAlso String.Equals(Valeur(f.Valeurs, "Nom de la catégorie", ""), nom.Text.Trim(), StringComparison.OrdinalIgnoreCase) AndAlso Valeur(f.Valeurs, "Type", "") = typeReference) Then
                                          MessageBox.Show(dlg, L("Cette catégorie existe déjà pour ce type.", "This category already exists for this type."))
                                          Exit Sub
                                      End If
                                      ' Stores all six fields under the id of the record being
                                      ' edited, or id 0 for a new or duplicated category, with the
                                      ' budget written invariantly and Actif as "Oui" or "Non".
                                      depot.Enregistrer("Catégories", New Dictionary(Of String, String)() From {
                                          {"Nom de la catégorie", nom.Text.Trim()},
                                          {"Type", typeReference},
                                          {"Catégorie parente", parente.Text.Trim()},
                                          {"Couleur", couleur.Text},
                                          {"Budget par défaut", budget.Value.ToString(CultureInfo.InvariantCulture)},
                                          {"Actif", If(actif.Checked, "Oui", "Non")}
                                      }, If(fiche Is Nothing, 0, fiche.Id))
                                      ' Setting DialogResult before closing makes ShowDialog
                                      ' return OK, which is what triggers the list refresh after
                                      ' the dialog.
                                      dlg.DialogResult = DialogResult.OK
                                      dlg.Close()
                                  End Sub
            boutons.Controls.Add(btCancel)
            boutons.Controls.Add(btOk)
            formulaire.Controls.Add(boutons, 0, 6)
            formulaire.SetColumnSpan(boutons, 2)
            dlg.Controls.Add(formulaire)
            ' Enter runs the save handler with its checks, and Escape closes through the cancel
            ' button, whose DialogResult is Cancel, so no refresh follows.
            dlg.AcceptButton = btOk
            dlg.CancelButton = btCancel
            If dlg.ShowDialog(FindForm()) = DialogResult.OK Then AfficherCategories()
        End Using
    End Sub

    ''' <summary>
    ''' Refuses deletion while a record of another screen holds this category name in a field whose
    ''' key contains "catégorie" or starts with "cat", both ignoring case, and asks the user to
    ''' disable it instead. Example: a record whose "Catégorie" field is "loyer" blocks deleting
    ''' "Loyer". Otherwise the user must confirm, then the record is deleted by id and the list
    ''' refreshed.
    ''' </summary>
    Private Sub SupprimerCategorie()
        Dim fiche As FicheLocale = SelectionnerFiche()
        If fiche Is Nothing Then Exit Sub
        Dim nom As String = Valeur(fiche.Valeurs, "Nom de la catégorie", "")
        If depot.LireTout().Any(Function(f) f.Ecran <> "Catégories" AndAlso f.Valeurs.Any(Function(p) (p.Key.IndexOf("catégorie", StringComparison.OrdinalIgnoreCase) >= 0 OrElse p.Key.IndexOf("cat", StringComparison.OrdinalIgnoreCase) = 0) AndAlso String.Equals(p.Value, nom, StringComparison.OrdinalIgnoreCase))) Then
            MessageBox.Show(FindForm(), L("Cette catégorie est utilisée dans des fiches. Désactivez-la au lieu de la supprimer.", "This category is in use. Disable it instead of deleting it."))
            Exit Sub
        End If
        If MessageBox.Show(FindForm(), L("Supprimer définitivement cette catégorie ?", "Delete this category permanently?"), "Paiements Pro", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Exit Sub
        depot.Supprimer("Catégories", fiche.Id)
        AfficherCategories()
    End Sub

    ''' <summary>
    ''' Builds the alerts rubrique: buttons first, then a form with summary cards, an explanation,
    ''' seven reminder fields loaded from preferences and a preview grid filled by
    ''' ActualiserApercuAlertes. The preview reads the on-screen fields, so the fields must exist
    ''' before the grid's first refresh.
    ''' </summary>
    Private Sub Alertes()
        Bouton("Enregistrer les rappels", "Save reminders", Sub()
                                                             Dim premier As Decimal = CType(champs("delai1"), NumericUpDown).Value
                                                             Dim second As Decimal = CType(champs("delai2"), NumericUpDown).Value
                                                             ' The second reminder must come no earlier than the
                                                             ' first: 7 then 2 is accepted, while 3 then 5 throws
                                                             ' here, before anything is saved, and Bouton shows
                                                             ' the message.
                                                             If second > premier Then Throw New InvalidOperationException(L("Le deuxième rappel doit être inférieur ou égal au premier.", "The second reminder must not be later than the first."))
                                                             SauverPreferences("delai1", "delai2", "retards", "soldefaible", "seuil", "abonnements", "auDemarrage")
                                                             ActualiserApercuAlertes()
                                                             Statut("Réglages enregistrés dans SQLite. Aucun paiement ni notification externe n'a été envoyé.", "Settings saved in SQLite. No payment or external notification was sent.")
                                                         End Sub)
        Bouton("Vérifier maintenant", "Check now", Sub()
                                                       ActualiserApercuAlertes()
                                                       MessageBox.Show(FindForm(), L("L'aperçu des alertes a été actualisé avec les réglages affichés. Aucune opération bancaire n'a été créée.", "The alerts preview was refreshed using the displayed settings. No bank transaction was created."), L("Contrôle des rappels", "Reminder check"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                                                   End Sub, True)
        Bouton("Réinitialiser les réglages", "Reset settings", Sub()
                                                                  If MessageBox.Show(FindForm(), L("Rétablir les valeurs par défaut ? Les modifications seront enregistrées.", "Restore the default settings? The changes will be saved."), L("Réinitialiser", "Reset"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                                                                      ' Puts the seven defaults back into the controls
                                                                      ' through Regler, then saves and refreshes, so the
                                                                      ' stored preferences, the fields and the preview
                                                                      ' agree.
                                                                      Regler("delai1", "7") : Regler("delai2", "2") : Regler("retards", "1") : Regler("soldefaible", "1") : Regler("seuil", "300") : Regler("abonnements", "1") : Regler("auDemarrage", "1")
                                                                      SauverPreferences("delai1", "delai2", "retards", "soldefaible", "seuil", "abonnements", "auDemarrage")
                                                                      ActualiserApercuAlertes()
                                                                      Statut("Valeurs par défaut enregistrées : 7 jours, 2 jours et seuil 300 par compte.", "Defaults saved: 7 days, 2 days and a threshold of 300 per account.")
                                                                  End If
                                                              End Sub, True)
        Bouton("Factures à payer", "Bills to pay", Sub() naviguer.Invoke("Factures à payer"), True)
        Bouton("Mes comptes", "My accounts", Sub() naviguer.Invoke("Mes comptes"), True)
        Bouton("Aide des alertes", "Alerts help", Sub()
                                                      Using a As New CentreAide(If(anglais, "en", "fr"), "Alertes et rappels", False)
                                                          a.ShowDialog(FindForm())
                                                      End Using
                                                  End Sub, True)

        Dim panel As TableLayoutPanel = ContenuFormulaire()
        ' A minimum width of 1100 px keeps the four cards and the preview columns readable;
        ' narrower zones scroll horizontally.
        panel.MinimumSize = New Size(1100, 0)
        ' Rows outside Champ follow the same pattern: read RowCount as the new index, increment
        ' it, then add a RowStyle for that row.
        Dim ligneCartes As Integer = panel.RowCount
        panel.RowCount += 1
        panel.RowStyles.Add(New RowStyle(SizeType.Absolute, 164))
        Dim cartes As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 4, .RowCount = 1, .Margin = New Padding(0, 0, 0, 8)}
        cartes.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        cartesAlertes = New Label(3) {}
        Dim titres() As String = {L("ÉCHÉANCES PROCHES", "DUE SOON"), L("FACTURES EN RETARD", "OVERDUE BILLS"), L("COMPTES SOUS LE SEUIL", "LOW-BALANCE ACCOUNTS"), L("ABONNEMENTS PROCHES", "RENEWALS DUE SOON")}
        For i As Integer = 0 To 3
            cartes.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25))
            Dim carte As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2, .BackColor = Color.FromArgb(238, 246, 254), .Margin = New Padding(3, 3, 10, 4), .Padding = New Padding(11, 10, 8, 13)}
            carte.RowStyles.Add(New RowStyle(SizeType.Absolute, 56))
            carte.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            carte.Controls.Add(New Label() With {.Text = titres(i), .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 9.2!, FontStyle.Bold), .ForeColor = Color.FromArgb(23, 71, 129), .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = False}, 0, 0)
            cartesAlertes(i) = New Label() With {.Text = "0", .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 19.0!, FontStyle.Bold), .ForeColor = bleu, .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = False}
            carte.Controls.Add(cartesAlertes(i), 0, 1)
            cartes.Controls.Add(carte, i, 0)
        Next
        panel.Controls.Add(cartes, 0, ligneCartes)
        panel.SetColumnSpan(cartes, 2)

        Dim ligneExplication As Integer = panel.RowCount
        panel.RowCount += 1
        panel.RowStyles.Add(New RowStyle(SizeType.Absolute, 72))
        Dim explication As New Label() With {.Dock = DockStyle.Fill, .Text = L("Rappels locaux fondés sur les factures, renouvellements et soldes enregistrés. Les changements ne s'appliquent au contrôle du démarrage qu'après enregistrement.", "Local reminders based on saved bills, renewals and account balances. Changes affect startup checks only after saving."), .Font = New Font("Segoe UI", 9.4!), .TextAlign = ContentAlignment.MiddleLeft, .ForeColor = Color.FromArgb(47, 74, 103), .AutoEllipsis = False}
        panel.Controls.Add(explication, 0, ligneExplication)
        panel.SetColumnSpan(explication, 2)

        Champ(panel, "delai1", "Premier rappel (jours avant échéance)", "First reminder (days before due date)", New NumericUpDown() With {.Minimum = 0, .Maximum = 365, .Value = 7})
        Champ(panel, "delai2", "Deuxième rappel prioritaire (jours)", "Second priority reminder (days)", New NumericUpDown() With {.Minimum = 0, .Maximum = 365, .Value = 2})
        Champ(panel, "retards", "Signaler les factures en retard", "Flag overdue bills", New CheckBox() With {.Checked = True})
        Champ(panel, "soldefaible", "Alerte de solde faible", "Low-balance warning", New CheckBox() With {.Checked = True})
        Champ(panel, "seuil", "Seuil de solde (devise de chaque compte)", "Balance threshold (each account currency)", New NumericUpDown() With {.Minimum = 0, .Maximum = 10000000, .DecimalPlaces = 2, .Value = 300})
        Champ(panel, "abonnements", "Surveiller les renouvellements d'abonnements", "Monitor subscription renewals", New CheckBox() With {.Checked = True})
        Champ(panel, "auDemarrage", "Vérifier les alertes au démarrage", "Check alerts on startup", New CheckBox() With {.Checked = True})
        ' Runs after the seven Champ calls because it indexes champs directly; stored values
        ' replace the defaults set on the controls.
        ChargerPreferences("delai1", "delai2", "retards", "soldefaible", "seuil", "abonnements", "auDemarrage")

        Dim ligneApercu As Integer = panel.RowCount
        panel.RowCount += 1
        panel.RowStyles.Add(New RowStyle(SizeType.Absolute, 63))
        panel.Controls.Add(New Label() With {.Text = L("APERÇU DES ALERTES ACTUELLES", "CURRENT ALERTS PREVIEW"), .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 11.4!, FontStyle.Bold), .ForeColor = Color.FromArgb(23, 71, 129), .TextAlign = ContentAlignment.BottomLeft}, 0, ligneApercu)
        ' The title label was just placed at column 0 of this row, so GetControlFromPosition finds
        ' it again to make it span both columns.
        panel.SetColumnSpan(panel.GetControlFromPosition(0, ligneApercu), 2)
        Dim ligneTableau As Integer = panel.RowCount
        panel.RowCount += 1
        panel.RowStyles.Add(New RowStyle(SizeType.Absolute, 295))
        grilleAlertes = New DataGridView() With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None, .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize, .BackgroundColor = Color.White, .ScrollBars = ScrollBars.Both}
        AgencementGrilles.Installer(grilleAlertes, False)
        grilleAlertes.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.True
        grilleAlertes.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        grilleAlertes.ColumnHeadersDefaultCellStyle.BackColor = bleu
        grilleAlertes.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        grilleAlertes.EnableHeadersVisualStyles = False
        grilleAlertes.Margin = New Padding(0, 8, 8, 7)
        ' Columns are declared by hand with DataPropertyName equal to the translated title. The
        ' preview DataTable uses the same L texts as its column names, so binding matches by name;
        ' changing one title without the other leaves that column empty.
        grilleAlertes.AutoGenerateColumns = False
        Dim titresAlertes() As String = {L("Origine", "Source"), L("Détail", "Details"), L("Échéance", "Due date"), L("État", "Status"), L("Information", "Information")}
        Dim largeurAlertes() As Integer = {175, 350, 160, 240, 255}
        For i As Integer = 0 To titresAlertes.Length - 1
            grilleAlertes.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = titresAlertes(i), .DataPropertyName = titresAlertes(i), .HeaderText = titresAlertes(i), .Width = largeurAlertes(i), .SortMode = DataGridViewColumnSortMode.NotSortable})
        Next
        panel.Controls.Add(grilleAlertes, 0, ligneTableau)
        panel.SetColumnSpan(grilleAlertes, 2)
        ActualiserApercuAlertes()
    End Sub

    ''' <summary>
    ''' Tries three exact formats with the invariant culture, then a general parse under the fr-CH
    ''' culture. Date.MinValue marks text with no usable date and callers skip such records. Only
    ''' the date part is kept, so comparisons are by calendar day.
    ''' </summary>
    Private Shared Function DateAlerte(texte As String) As Date
        Dim date1 As Date
        Dim resultat As Date
        If Date.TryParseExact(texte, {"dd.MM.yyyy", "yyyy-MM-dd", "d.M.yyyy"}, CultureInfo.InvariantCulture, DateTimeStyles.None, resultat) Then Return resultat.Date
        If Date.TryParse(texte, CultureInfo.GetCultureInfo("fr-CH"), DateTimeStyles.None, date1) Then Return date1.Date
        Return Date.MinValue
    End Function

    ''' <summary>
    ''' Builds the preview from the values on screen rather than the saved preferences, so unsaved
    ''' edits show at once. Bills, then renewals when their box is ticked, then accounts below the
    ''' threshold when that box is ticked each add rows and raise one of the four counts shown on
    ''' the cards. It exits when the grid or the cards have not been created.
    ''' </summary>
    Private Sub ActualiserApercuAlertes()
        If grilleAlertes Is Nothing OrElse cartesAlertes Is Nothing Then Exit Sub
        Dim delai1 As Integer = Convert.ToInt32(CType(champs("delai1"), NumericUpDown).Value)
        Dim delai2 As Integer = Convert.ToInt32(CType(champs("delai2"), NumericUpDown).Value)
        Dim alerteRetard As Boolean = CType(champs("retards"), CheckBox).Checked
        Dim alerteSolde As Boolean = CType(champs("soldefaible"), CheckBox).Checked
        Dim seuil As Decimal = CType(champs("seuil"), NumericUpDown).Value
        Dim alerteJours As Boolean = CType(champs("abonnements"), CheckBox).Checked
        Dim aujourdhui As Date = Date.Today
        Dim echeances As Integer = 0
        Dim retards As Integer = 0
        Dim sousSeuil As Integer = 0
        Dim renouvellements As Integer = 0
        Dim apercu As New DataTable()
        apercu.Columns.Add(L("Origine", "Source"))
        apercu.Columns.Add(L("Détail", "Details"))
        apercu.Columns.Add(L("Échéance", "Due date"))
        apercu.Columns.Add(L("État", "Status"))
        apercu.Columns.Add(L("Information", "Information"))

        For Each fiche As FicheLocale In depot.Lire("Toutes mes factures")
            Dim valeurs As Dictionary(Of String, String) = fiche.Valeurs
            Dim statutFacture As String = Valeur(valeurs, "Statut", "À payer")
            ' Paid and cancelled bills in either language are skipped, ignoring case; a bill with
            ' no status is treated as still to pay.
            If statutFacture.Equals("Payé", StringComparison.OrdinalIgnoreCase) OrElse statutFacture.Equals("Annulé", StringComparison.OrdinalIgnoreCase) OrElse statutFacture.Equals("Paid", StringComparison.OrdinalIgnoreCase) OrElse statutFacture.Equals("Cancelled", StringComparison.OrdinalIgnoreCase) Then Continue For
            ' The first key is spelled with a typographic apostrophe and must match the stored
            ' field name exactly; when it is missing, "Échéance" is tried. Bills with no readable
            ' date are skipped.
            Dim echeance As Date = DateAlerte(Valeur(valeurs, "Date d’échéance", Valeur(valeurs, "Échéance", "")))
            If echeance = Date.MinValue Then Continue For
            ' Label falls back from the subject to the bill number, then to "#" plus the record
            ' id.
            Dim objet As String = Valeur(valeurs, "Objet", Valeur(valeurs, "Numéro de facture", "#" & fiche.Id.ToString()))
            ' With delai1 = 7 and delai2 = 2: a bill due yesterday is listed as overdue only when
            ' that box is ticked; one due today gives a priority reminder with "0 day(s)"; one due
            ' in 5 days is "due soon" with "5 day(s)"; one due in 10 days is not listed.
            If echeance < aujourdhui Then
                If alerteRetard Then
                    retards += 1
                    apercu.Rows.Add(L("Facture", "Bill"), objet, echeance.ToString("dd.MM.yyyy"), L("En retard", "Overdue"), L("Facture non soldée", "Bill not fully settled"))
                End If
            ElseIf echeance <= aujourdhui.AddDays(delai1) Then
                echeances += 1
                Dim prioritaire As Boolean = echeance <= aujourdhui.AddDays(delai2)
                apercu.Rows.Add(L("Facture", "Bill"), objet, echeance.ToString("dd.MM.yyyy"), If(prioritaire, L("Rappel prioritaire", "Priority reminder"), L("Échéance proche", "Due soon")), (echeance - aujourdhui).Days.ToString(CultureInfo.InvariantCulture) & L(" jour(s)", " day(s)"))
            End If
        Next

        If alerteJours Then
            For Each fiche As FicheLocale In depot.Lire("Abonnements et contrats")
                Dim valeurs As Dictionary(Of String, String) = fiche.Valeurs
                If Valeur(valeurs, "État", "").Equals("Inactif", StringComparison.OrdinalIgnoreCase) OrElse Valeur(valeurs, "État", "").Equals("Résilié", StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim prochain As Date = DateAlerte(Valeur(valeurs, "Prochain renouvellement", ""))
                ' A renewal is listed only when its date falls between today and today plus
                ' delai1, both included; past renewal dates and subscriptions whose state is
                ' inactive or terminated are skipped.
                If prochain = Date.MinValue OrElse prochain < aujourdhui OrElse prochain > aujourdhui.AddDays(delai1) Then Continue For
                renouvellements += 1
                apercu.Rows.Add(L("Abonnement", "Subscription"), Valeur(valeurs, "Service", "#" & fiche.Id.ToString()), prochain.ToString("dd.MM.yyyy"), L("Renouvellement", "Renewal"), (prochain - aujourdhui).Days.ToString(CultureInfo.InvariantCulture) & L(" jour(s)", " day(s)"))
            Next
        End If

        If alerteSolde Then
            ' Opens the banking data from the same database path for each refresh. Only accounts
            ' marked "Oui" as active are checked, the balance is parsed with the current culture
            ' and then the invariant one, and text that parses in neither is skipped. Example: a
            ' balance of 250.00 with a threshold of 300 is listed with its currency.
            Using a As New BanqueLocale(depot.Chemin)
                For Each compte As DataRow In a.Comptes().Rows
                    If Convert.ToString(compte("Actif")) <> "Oui" Then Continue For
                    Dim solde As Decimal
                    Dim brut As String = Convert.ToString(compte("Solde actuel"))
                    If Decimal.TryParse(brut, NumberStyles.Number, CultureInfo.CurrentCulture, solde) OrElse Decimal.TryParse(brut, NumberStyles.Number, CultureInfo.InvariantCulture, solde) Then
                        If solde < seuil Then
                            sousSeuil += 1
                            apercu.Rows.Add(L("Compte", "Account"), Convert.ToString(compte("Compte")), "—", L("Sous le seuil", "Below threshold"), solde.ToString("N2", CultureInfo.CurrentCulture) & " " & Convert.ToString(compte("Devise")))
                        End If
                    End If
                Next
            End Using
        End If

        Dim nombresAlertes() As Integer = {echeances, retards, sousSeuil, renouvellements}
        ' Card order matches the titles: due soon, overdue, below threshold, renewals.
        For i As Integer = 0 To 3 : cartesAlertes(i).Text = nombresAlertes(i).ToString(CultureInfo.InvariantCulture) : Next
        grilleAlertes.DataSource = apercu
        Statut(L("Alertes affichées : ", "Displayed alerts: ") & apercu.Rows.Count.ToString(CultureInfo.InvariantCulture), "Displayed alerts: " & apercu.Rows.Count.ToString(CultureInfo.InvariantCulture))
    End Sub

    Private Sub AfficherAlertes()
        Dim message As String = CalculerAlertes(depot, anglais)
        MessageBox.Show(FindForm(), message, L("Alertes actuelles", "Current alerts"), MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Counts alerts from the saved preferences, not from any screen, so it works without this
    ''' control. The day window comes from reglage_delai1, overdue counting from reglage_retards,
    ''' and the balance check from reglage_soldefaible and reglage_seuil. It scans three bill
    ''' screens and returns the three counts as text lines in the requested language.
    ''' </summary>
    Public Shared Function CalculerAlertes(baseLocale As BaseLocale, en As Boolean) As String
        Dim jours As Integer = 7
        Integer.TryParse(baseLocale.LirePreference("reglage_delai1", "7"), jours)
        Dim echeances As Integer = 0
        Dim retards As Integer = 0
        Dim aujourdHui As Date = Date.Today
        For Each ecran In {"Toutes mes factures", "Ajouter une facture", "Factures à payer"}
            For Each fiche As FicheLocale In baseLocale.Lire(ecran)
                Dim statutFacture As String = Valeur(fiche.Valeurs, "Statut", "À payer")
                ' Only the French status words are compared here, and the comparison is
                ' case-sensitive.
                If statutFacture = "Payé" OrElse statutFacture = "Annulé" Then Continue For
                Dim echeanceTexte As String = Valeur(fiche.Valeurs, "Date d’échéance", Valeur(fiche.Valeurs, "Échéance", ""))
                Dim echeance As Date
                ' Dates are parsed with the fr-CH culture first, then with the current culture.
                If Date.TryParse(echeanceTexte, CultureInfo.GetCultureInfo("fr-CH"), DateTimeStyles.None, echeance) OrElse Date.TryParse(echeanceTexte, echeance) Then
                    If echeance.Date < aujourdHui Then
                        If baseLocale.LirePreference("reglage_retards", "1") = "1" Then retards += 1
                    ElseIf echeance.Date <= aujourdHui.AddDays(jours) Then
                        echeances += 1
                    End If
                End If
            Next
        Next

        Dim soldesFaibles As Integer = 0
        If baseLocale.LirePreference("reglage_soldefaible", "1") = "1" Then
            Dim seuil As Decimal = 300D
            Decimal.TryParse(baseLocale.LirePreference("reglage_seuil", "300"), NumberStyles.Number, CultureInfo.InvariantCulture, seuil)
            Using banque As New BanqueLocale(baseLocale.Chemin)
                Dim comptes As DataTable = banque.Comptes()
                For Each compte As DataRow In comptes.Rows
                    Dim solde As Decimal
                    ' The balance column is found by name among the table columns; when it is
                    ' absent, the balance keeps its initial zero.
                    For Each colonne As DataColumn In comptes.Columns
                        ' The balance is the current one, as in the alerts preview.
                        If colonne.ColumnName = "Solde actuel" Then
                            Try
                                solde = Convert.ToDecimal(compte(colonne), CultureInfo.CurrentCulture)
                            Catch
                                ' A value that cannot be converted to a decimal is counted as a
                                ' zero balance.
                                solde = 0D
                            End Try
                            Exit For
                        End If
                    Next
                    If solde < seuil Then soldesFaibles += 1
                Next
            End Using
        End If
        If Not en Then Return "Factures à échéance proche : " & echeances & Environment.NewLine & "Factures en retard : " & retards & Environment.NewLine & "Comptes sous le seuil : " & soldesFaibles
        Return "Bills due soon: " & echeances & Environment.NewLine & "Overdue bills: " & retards & Environment.NewLine & "Accounts below threshold: " & soldesFaibles
    End Function

    ''' <summary>
    ''' Builds the backup rubrique: buttons for saving settings, choosing and opening the folder,
    ''' backing up, verifying and restoring, then a form with summary cards, three fields, a warning
    ''' and the list of ZIP files in the chosen folder. The list follows the folder field when it
    ''' loses focus and follows the automatic-backup box as soon as it changes.
    ''' </summary>
    Private Sub Sauvegardes()
        Bouton("Enregistrer les réglages", "Save settings", Sub()
                                                               SauverPreferences("dossierBackup", "sauvegardeAuto", "retention")
                                                               ActualiserListeSauvegardes()
                                                               Statut("Réglages de sauvegarde enregistrés.", "Backup settings saved.")
                                                           End Sub)
        Bouton("Choisir un dossier", "Choose folder", Sub()
                                                         Using dlg As New FolderBrowserDialog() With {.Description = L("Choisir un dossier de sauvegarde accessible", "Choose an accessible backup folder")}
                                                             Dim dossier As String = Lire(champs("dossierBackup"))
                                                             ' The dialog opens on the current folder only when
                                                             ' it exists; otherwise it uses its own starting
                                                             ' location.
                                                             If Directory.Exists(dossier) Then dlg.SelectedPath = dossier
                                                             If dlg.ShowDialog(FindForm()) = DialogResult.OK Then
                                                                 Regler("dossierBackup", dlg.SelectedPath)
                                                                 ActualiserListeSauvegardes()
                                                             End If
                                                         End Using
                                                     End Sub, True)
        Bouton("Sauvegarder maintenant", "Back up now", Sub()
                                                           SauvegarderComplet()
                                                           ActualiserListeSauvegardes()
                                                       End Sub)
        Bouton("Vérifier une sauvegarde", "Verify backup", Sub() VerifierSauvegarde(), True)
        Bouton("Restaurer une sauvegarde", "Restore backup", Sub() RestaurerSauvegarde(), True)
        Bouton("Ouvrir le dossier", "Open folder", Sub()
                                                      Dim dossier As String = Lire(champs("dossierBackup"))
                                                      ' Opening a missing folder throws, and Bouton shows
                                                      ' the message; the folder is then handed to
                                                      ' OuvertureSysteme.Ouvrir with shell execution.
                                                      If Not Directory.Exists(dossier) Then Throw New DirectoryNotFoundException(L("Ce dossier n'existe pas encore. Choisissez un dossier ou créez une sauvegarde.", "This folder does not exist yet. Choose a folder or create a backup."))
                                                      OuvertureSysteme.Ouvrir(New ProcessStartInfo() With {.FileName = dossier, .UseShellExecute = True})
                                                  End Sub, True)
        Bouton("Actualiser la liste", "Refresh list", Sub()
                                                         ActualiserListeSauvegardes()
                                                         Statut("Liste actualisée. Vérifiez un ZIP avant de le restaurer.", "List refreshed. Verify a ZIP before restoring it.")
                                                     End Sub, True)
        Bouton("Aide des sauvegardes", "Backup help", Sub()
                                                         Using a As New CentreAide(If(anglais, "en", "fr"), "Sauvegarder et restaurer", False)
                                                             a.ShowDialog(FindForm())
                                                         End Using
                                                     End Sub, True)

        Dim formulaire As TableLayoutPanel = ContenuFormulaire()
        ' A 1120 px minimum and a 51/49 column split replace the defaults from ContenuFormulaire,
        ' giving room for the long labels and the five list columns.
        formulaire.MinimumSize = New Size(1120, 0)
        formulaire.Width = Math.Max(1120, zone.ClientSize.Width - 35)
        formulaire.ColumnStyles.Clear()
        formulaire.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 51))
        formulaire.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 49))

        ' Tableau de bord de la sauvegarde choisie.
        Dim ligneCartes As Integer = formulaire.RowCount
        formulaire.RowCount += 1
        formulaire.RowStyles.Add(New RowStyle(SizeType.Absolute, 168))
        Dim cartes As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .RowCount = 1, .ColumnCount = 4, .Margin = New Padding(0, 0, 0, 10)}
        cartes.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        cartesSauvegardes = New Label(3) {}
        Dim titresCartes() As String = {L("SAUVEGARDES ZIP", "ZIP BACKUPS"), L("DERNIÈRE COPIE", "LATEST BACKUP"), L("ESPACE OCCUPÉ", "DISK SPACE USED"), L("COPIE AUTOMATIQUE", "AUTO BACKUP")}
        For i As Integer = 0 To 3
            cartes.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25))
            Dim carte As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .RowCount = 2, .ColumnCount = 1, .Margin = New Padding(3, 4, 10, 3), .Padding = New Padding(12, 10, 8, 13), .BackColor = Color.FromArgb(237, 245, 254)}
            carte.RowStyles.Add(New RowStyle(SizeType.Absolute, 58))
            carte.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            carte.Controls.Add(New Label() With {.Text = titresCartes(i), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = False, .Font = New Font("Segoe UI", 9.3!, FontStyle.Bold), .ForeColor = Color.FromArgb(25, 78, 136)}, 0, 0)
            cartesSauvegardes(i) = New Label() With {.Dock = DockStyle.Fill, .Text = "—", .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = False, .Font = New Font("Segoe UI", 16.4!, FontStyle.Bold), .ForeColor = bleu}
            carte.Controls.Add(cartesSauvegardes(i), 0, 1)
            cartes.Controls.Add(carte, i, 0)
        Next
        formulaire.Controls.Add(cartes, 0, ligneCartes)
        formulaire.SetColumnSpan(cartes, 2)

        ' The default folder is under the user's Documents folder; a saved preference replaces it
        ' in ChargerPreferences below.
        Champ(formulaire, "dossierBackup", "Dossier de sauvegarde", "Backup folder", New TextBox() With {.Text = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "Paiements Pro - Sauvegardes")})
        Champ(formulaire, "sauvegardeAuto", "Sauvegarde au démarrage (une fois par jour maximum)", "Back up at startup (at most once per day)", New CheckBox() With {.Checked = False, .AutoSize = True})
        Dim autoSauvegarde As CheckBox = CType(champs("sauvegardeAuto"), CheckBox)
        ' En mode ligne fixe de 88 pixels, une case auto-dimensionnée peut être
        ' agrandie deux fois et devenir un gros bloc blanc dépassant le tableau.
        ' Elle reste donc une case claire, simple et à sa hauteur naturelle.
        autoSauvegarde.MaximumSize = New Size(0, 0)
        autoSauvegarde.Height = 52
        autoSauvegarde.Margin = New Padding(10, 12, 12, 12)
        Champ(formulaire, "retention", "Nombre de sauvegardes à conserver", "Number of backups to keep", New NumericUpDown() With {.Minimum = 1, .Maximum = 100, .Value = 10})
        ' Loads the three stored settings into the fields just registered, before the list is
        ' filled from the folder they name.
        ChargerPreferences("dossierBackup", "sauvegardeAuto", "retention")

        Dim ligneAvertissement As Integer = formulaire.RowCount
        formulaire.RowCount += 1
        formulaire.RowStyles.Add(New RowStyle(SizeType.Absolute, 92))
        Dim avertissement As New Label() With {.Dock = DockStyle.Fill, .Text = L("ATTENTION : les ZIP ne sont PAS chiffrés. Conservez-les dans un emplacement protégé. Sauvegarder crée une copie, tandis que Restaurer remplace les données actuelles après confirmation et sauvegarde de secours.", "WARNING: ZIP backups are NOT encrypted. Store them in a protected location. Back up creates a copy, while Restore replaces current data after confirmation and a safety backup."), .ForeColor = Color.FromArgb(113, 69, 30), .BackColor = Color.FromArgb(255, 248, 230), .Padding = New Padding(13, 10, 13, 10), .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Segoe UI", 9.6!), .AutoEllipsis = False, .Margin = New Padding(3, 6, 10, 6)}
        formulaire.Controls.Add(avertissement, 0, ligneAvertissement)
        formulaire.SetColumnSpan(avertissement, 2)

        Dim ligneEntete As Integer = formulaire.RowCount
        formulaire.RowCount += 1
        formulaire.RowStyles.Add(New RowStyle(SizeType.Absolute, 54))
        Dim entete As New Label() With {.Dock = DockStyle.Fill, .Text = L("SAUVEGARDES DISPONIBLES DANS LE DOSSIER SÉLECTIONNÉ", "AVAILABLE BACKUPS IN THE SELECTED FOLDER"), .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = False, .Font = New Font("Segoe UI", 11.0!, FontStyle.Bold), .ForeColor = Color.FromArgb(23, 71, 129)}
        formulaire.Controls.Add(entete, 0, ligneEntete)
        formulaire.SetColumnSpan(entete, 2)
        Dim ligneListe As Integer = formulaire.RowCount
        formulaire.RowCount += 1
        formulaire.RowStyles.Add(New RowStyle(SizeType.Absolute, 300))
        grilleSauvegardes = New DataGridView() With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .RowHeadersVisible = False, .MultiSelect = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None, .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize, .BackgroundColor = Color.White, .EnableHeadersVisualStyles = False, .Margin = New Padding(2, 0, 10, 8)}
        grilleSauvegardes.ColumnHeadersDefaultCellStyle.BackColor = bleu
        grilleSauvegardes.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        grilleSauvegardes.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 10.0!, FontStyle.Bold)
        grilleSauvegardes.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.True
        grilleSauvegardes.DefaultCellStyle.Font = New Font("Segoe UI", 10.0!)
        grilleSauvegardes.RowTemplate.Height = 40
        grilleSauvegardes.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(241, 247, 255)
        formulaire.Controls.Add(grilleSauvegardes, 0, ligneListe)
        formulaire.SetColumnSpan(grilleSauvegardes, 2)
        ' Typing a path and leaving the field refreshes the list without saving; the path is
        ' stored only by the save buttons or a backup.
        AddHandler champs("dossierBackup").Leave, Sub() ActualiserListeSauvegardes()
        AddHandler autoSauvegarde.CheckedChanged, Sub() ActualiserListeSauvegardes()
        ActualiserListeSauvegardes()
    End Sub

    ''' <summary>
    ''' Lists backup ZIPs in the folder currently typed, newest first by last write time, and fills
    ''' the four cards: count, latest time, total size and whether automatic backup is ticked on
    ''' screen. A missing folder gives an empty list; read errors and refused access reset the cards
    ''' to a dash and report in the status line. The grid is rebound in every case.
    ''' </summary>
    Private Sub ActualiserListeSauvegardes()
        If cartesSauvegardes Is Nothing OrElse grilleSauvegardes Is Nothing Then Exit Sub
        Dim table As New DataTable()
        table.Columns.Add(L("Date et heure", "Date and time"))
        table.Columns.Add(L("Fichier ZIP", "ZIP file"))
        table.Columns.Add(L("Type", "Type"))
        table.Columns.Add(L("Taille", "Size"))
        table.Columns.Add(L("État", "Status"))
        Dim dossier As String = Lire(champs("dossierBackup"))
        Dim fichiers As New List(Of FileInfo)()
        Try
            If Directory.Exists(dossier) Then
                ' Only files matching the backup name pattern are listed; other ZIPs in the folder
                ' are ignored.
                fichiers = New DirectoryInfo(dossier).GetFiles("PaiementsPro_*.zip").OrderByDescending(Function(fichier) fichier.LastWriteTimeUtc).ToList()
            End If
            Dim tailleTotale As Long = fichiers.Sum(Function(fichier) fichier.Length)
            cartesSauvegardes(0).Text = fichiers.Count.ToString(CultureInfo.CurrentCulture)
            cartesSauvegardes(1).Text = If(fichiers.Count = 0, "—", fichiers(0).LastWriteTime.ToString("dd.MM.yyyy HH:mm", CultureInfo.CurrentCulture))
            ' Sizes of 1 MiB or more are shown in megabytes, smaller ones in kilobytes: 3 145 728
            ' bytes gives 3.00 Mo and 512 000 bytes gives 500.0 Ko.
            cartesSauvegardes(2).Text = If(tailleTotale >= 1024 * 1024, (tailleTotale / (1024.0 * 1024.0)).ToString("N2", CultureInfo.CurrentCulture) & " Mo", (tailleTotale / 1024.0).ToString("N1", CultureInfo.CurrentCulture) & " Ko")
            cartesSauvegardes(3).Text = If(Lire(champs("sauvegardeAuto")) = "1", L("Activée", "Enabled"), L("Désactivée", "Disabled"))
            ' At most the 200 newest files are listed, while the cards count all matching files.
            For Each fichier As FileInfo In fichiers.Take(200)
                ' Files named with the automatic-backup prefix are labelled automatic and the rest
                ' manual; the status column does not check the archive.
                Dim type As String = If(fichier.Name.StartsWith("PaiementsPro_Auto_", StringComparison.OrdinalIgnoreCase), L("Automatique", "Automatic"), L("Manuelle", "Manual"))
                table.Rows.Add(fichier.LastWriteTime.ToString("dd.MM.yyyy HH:mm", CultureInfo.CurrentCulture), fichier.Name, type, (fichier.Length / (1024.0 * 1024.0)).ToString("N2", CultureInfo.CurrentCulture) & " Mo", L("Présent — non vérifié", "Present — not verified"))
            Next
        Catch ex As IOException
            Statut("Impossible de lire le dossier : " & ex.Message, "Could not read folder: " & ex.Message)
            For Each etiquette As Label In cartesSauvegardes : etiquette.Text = "—" : Next
        Catch ex As UnauthorizedAccessException
            Statut("Accès refusé au dossier : " & ex.Message, "Access denied to folder: " & ex.Message)
            For Each etiquette As Label In cartesSauvegardes : etiquette.Text = "—" : Next
        End Try
        grilleSauvegardes.DataSource = table
        ' Widths are applied only once all five columns exist after binding.
        If grilleSauvegardes.Columns.Count >= 5 Then
            Dim largeurs() As Integer = {205, 430, 160, 155, 230}
            For i As Integer = 0 To largeurs.Length - 1
                grilleSauvegardes.Columns(i).Width = largeurs(i)
                grilleSauvegardes.Columns(i).SortMode = DataGridViewColumnSortMode.NotSortable
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes a complete backup ZIP to destination and returns that path. The database is first
    ''' copied by baseLocale.Sauvegarder to a temporary file, stored under a fixed entry name, then
    ''' the Documents, Rapports and PiecesJointes folders next to the database are added with their
    ''' subfolders. An existing destination is refused. On failure the partial ZIP is deleted and
    ''' the exception rethrown; the temporary copy is deleted in every case.
    ''' </summary>
    Public Shared Function CreerSauvegardeComplete(baseLocale As BaseLocale, destination As String) As String
        Dim racine As String = Path.GetDirectoryName(baseLocale.Chemin)
        ' The destination's parent folder is created when missing, so callers may pass a path in a
        ' new folder.
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(destination)))
        If File.Exists(destination) Then Throw New IOException("La sauvegarde existe déjà.")
        ' A GUID in the name keeps concurrent or repeated backups from sharing a temporary file.
        Dim temporaire As String = Path.Combine(Path.GetTempPath(), "PP_backup_" & Guid.NewGuid().ToString("N") & ".sqlite")
        Try
            baseLocale.Sauvegarder(temporaire)
            Using archive As IO.Compression.ZipArchive = IO.Compression.ZipFile.Open(destination, IO.Compression.ZipArchiveMode.Create)
                ' This entry name must match the one ValiderArchive, VerifierSauvegarde and
                ' RestaurerSauvegarde look for.
                IO.Compression.ZipFileExtensions.CreateEntryFromFile(archive, temporaire, "PaiementsPro.sqlite", IO.Compression.CompressionLevel.Optimal)
                For Each dossier In {"Documents", "Rapports", "PiecesJointes"}
                    Dim chemin As String = Path.Combine(racine, dossier)
                    If Not Directory.Exists(chemin) Then Continue For
                    For Each fichier In Directory.GetFiles(chemin, "*", SearchOption.AllDirectories)
                        ' Entries are named with the folder name plus a relative path using
                        ' forward slashes, for example Documents/2024/scan.pdf style paths, which
                        ' keeps them free of roots and ".." segments so they pass ValiderArchive.
                        Dim relatif As String = Path.GetRelativePath(chemin, fichier).Replace("\"c, "/"c)
                        IO.Compression.ZipFileExtensions.CreateEntryFromFile(archive, fichier, dossier & "/" & relatif, IO.Compression.CompressionLevel.Optimal)
                    Next
                Next
            End Using
            Return destination
        Catch
            If File.Exists(destination) Then File.Delete(destination)
            Throw
        Finally
            If File.Exists(temporaire) Then File.Delete(temporaire)
        End Try
    End Function

    ''' <summary>
    ''' Saves the three backup settings first, so the folder and retention are kept even when the
    ''' backup fails. The file name carries a timestamp to the second; a second backup in the same
    ''' second is refused because the file already exists. After a successful backup, older files
    ''' beyond the retention count are deleted.
    ''' </summary>
    Private Sub SauvegarderComplet()
        SauverPreferences("dossierBackup", "sauvegardeAuto", "retention")
        Dim dossier As String = Lire(champs("dossierBackup"))
        If String.IsNullOrWhiteSpace(dossier) Then Throw New ArgumentException(L("Sélectionnez un dossier de sauvegarde.", "Select a backup folder."))
        Directory.CreateDirectory(dossier)
        Dim destination As String = Path.Combine(dossier, "PaiementsPro_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".zip")
        CreerSauvegardeComplete(depot, destination)
        Dim retention As Integer = Convert.ToInt32(CType(champs("retention"), NumericUpDown).Value)
        Dim fichiers As List(Of FileInfo) = New DirectoryInfo(dossier).GetFiles("PaiementsPro_*.zip").OrderByDescending(Function(f) f.LastWriteTimeUtc).ToList()
        ' With 12 matching files and a retention of 10, the two oldest by last write time are
        ' deleted; automatic backups match the same pattern and count toward the same limit.
        For Each fichier As FileInfo In fichiers.Skip(retention) : fichier.Delete() : Next
        Statut("Sauvegarde complète créée : " & destination, "Complete backup created: " & destination)
        MessageBox.Show(FindForm(), L("Sauvegarde complète créée avec succès.", "Complete backup created successfully."))
    End Sub

    ''' <summary>
    ''' Checks a backup ZIP without extracting it. The database entry must exist and hold at least
    ''' 100 bytes. Every entry is then checked in turn, and each failure throws IOException with a
    ''' French message.
    ''' </summary>
    Public Shared Sub ValiderArchive(chemin As String)
        Using archive As IO.Compression.ZipArchive = IO.Compression.ZipFile.OpenRead(chemin)
            Dim sqlite As IO.Compression.ZipArchiveEntry = archive.GetEntry("PaiementsPro.sqlite")
            If sqlite Is Nothing Then Throw New IOException("La sauvegarde ne contient pas la base SQLite.")
            If sqlite.Length < 100L Then
                Throw New IOException("Le fichier SQLite est vide ou invalide.")
            End If
            Dim noms As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim tailleTotale As Long = 0L
            For Each entree As IO.Compression.ZipArchiveEntry In archive.Entries
                Dim nom As String = entree.FullName.Replace("\"c, "/"c)
                Dim segments As String() = nom.Split("/"c)
                ' Refuses names that start with a slash, contain a colon, contain a "." or ".."
                ' segment, or are rooted; "../x", "/x", "C:x" and "a/./b" are all refused, so
                ' extraction stays inside the target folder.
                If nom.StartsWith("/", StringComparison.Ordinal) OrElse nom.Contains(":"c) OrElse segments.Any(Function(segment) segment = ".." OrElse segment = ".") OrElse Path.IsPathRooted(nom) Then Throw New IOException("Chemin ZIP dangereux.")
                ' Names are compared after turning backslashes into slashes and ignoring case, so
                ' "Documents/A.pdf" and "documents\a.pdf" count as the same name.
                If Not noms.Add(nom) Then Throw New IOException("Nom de fichier en double dans le ZIP.")
                ' Declared sizes are limited to 2 GiB per entry and 10 GiB in total.
                If entree.Length > 2147483648L Then Throw New IOException("Pièce jointe ZIP trop volumineuse.")
                tailleTotale += entree.Length
                If tailleTotale > 10737418240L Then Throw New IOException("Archive décompressée trop volumineuse.")
                ' Each file entry is read to the end and discarded, so unreadable compressed data
                ' fails during this check instead of during a restore; entries ending in a slash
                ' are folders and are not read.
                If Not nom.EndsWith("/", StringComparison.Ordinal) Then
                    Using flux As IO.Stream = entree.Open()
                        flux.CopyTo(IO.Stream.Null)
                    End Using
                End If
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Validates the chosen ZIP, extracts only the database entry to a temporary file and runs
    ''' SQLite's quick_check on it in read-only mode. Any failure propagates to Bouton's error
    ''' dialog; the temporary file is deleted whether the check passes or not. A cancelled dialog
    ''' does nothing.
    ''' </summary>
    Private Sub VerifierSauvegarde()
        Using dlg As New OpenFileDialog() With {.Filter = "Paiements Pro (*.zip)|*.zip"}
            If dlg.ShowDialog(FindForm()) <> DialogResult.OK Then Exit Sub
            ValiderArchive(dlg.FileName)

            Dim temporaire As String = Path.Combine(Path.GetTempPath(), "PP_validation_" & Guid.NewGuid().ToString("N") & ".sqlite")
            Try
                Using archive As IO.Compression.ZipArchive = IO.Compression.ZipFile.OpenRead(dlg.FileName)
                    IO.Compression.ZipFileExtensions.ExtractToFile(archive.GetEntry("PaiementsPro.sqlite"), temporaire)
                End Using
                ' Without pooling, disposing the connection releases the temporary file so the
                ' Finally block can delete it.
                Using connexion As New Microsoft.Data.Sqlite.SqliteConnection("Data Source=" & temporaire & ";Mode=ReadOnly;Pooling=False")
                    connexion.Open()
                    Using commande = connexion.CreateCommand()
                        commande.CommandText = "PRAGMA quick_check;"
                        If Convert.ToString(commande.ExecuteScalar()) <> "ok" Then Throw New IOException(L("Base SQLite invalide.", "Invalid SQLite database."))
                    End Using
                End Using
                Statut("Archive et base SQLite contrôlées.", "Backup and SQLite database verified.")
                MessageBox.Show(FindForm(), L("Vérification ZIP et SQLite réussie.", "ZIP and SQLite verification successful."))
            Finally
                If File.Exists(temporaire) Then File.Delete(temporaire)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Replaces the current data with a chosen backup. Order: validate the ZIP, confirm, write a
    ''' full pre-restore ZIP next to the database, extract to a temporary folder, check the
    ''' extracted database, copy the live database aside, move the live document folders aside, copy
    ''' in the backup's folders, then hand the extracted database to depot.Restaurer. Any failure
    ''' after extraction starts triggers a rollback and an IOException naming the pre-restore ZIP.
    ''' </summary>
    Private Sub RestaurerSauvegarde()
        Using dlg As New OpenFileDialog() With {.Filter = "Paiements Pro (*.zip)|*.zip"}
            If dlg.ShowDialog(FindForm()) <> DialogResult.OK Then Exit Sub
            ValiderArchive(dlg.FileName)
            If MessageBox.Show(FindForm(), L("Restaurer cette sauvegarde ? Les documents et la base seront remplacés. Une copie de secours sera créée.", "Restore this backup? Documents and the database will be replaced. A safety copy will be created."), "Paiements Pro", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Exit Sub
            Dim racine As String = Path.GetDirectoryName(depot.Chemin)
            ' The pre-restore ZIP is written before anything is touched and uses a timestamp with
            ' milliseconds, so two restores in the same second still get distinct names; its path
            ' is quoted in both failure messages.
            Dim copieSecours As String = Path.Combine(racine, "Avant_Restauration_" & DateTime.Now.ToString("yyyyMMdd_HHmmss_fff") & ".zip")
            CreerSauvegardeComplete(depot, copieSecours)
            ' The temporary folder holds "source" for the extracted backup, "precedents" for the
            ' live folders moved aside, and the copy of the live database.
            Dim dossierTemporaire As String = Path.Combine(Path.GetTempPath(), "PP_restore_" & Guid.NewGuid().ToString("N"))
            Dim dossierPrecedents As String = Path.Combine(dossierTemporaire, "precedents")
            Dim dossierSource As String = Path.Combine(dossierTemporaire, "source")
            Directory.CreateDirectory(dossierSource)
            Directory.CreateDirectory(dossierPrecedents)
            Dim sauvegardePrecedente As String = Path.Combine(dossierTemporaire, "base_avant.sqlite")
            Dim databasePrecedenteSauvee As Boolean = False
            Dim dossiersDeplaces As Boolean = False
            Try
                Using archive As IO.Compression.ZipArchive = IO.Compression.ZipFile.OpenRead(dlg.FileName)
                    ' Extraction happens only after ValiderArchive has refused unsafe entry names,
                    ' duplicates and oversized content.
                    IO.Compression.ZipFileExtensions.ExtractToDirectory(archive, dossierSource)
                End Using
                Dim base As String = Path.Combine(dossierSource, "PaiementsPro.sqlite")
                Using connexion As New Microsoft.Data.Sqlite.SqliteConnection("Data Source=" & base & ";Mode=ReadOnly;Pooling=False")
                    connexion.Open()
                    Using commande = connexion.CreateCommand()
                        commande.CommandText = "PRAGMA quick_check;"
                        ' The result is compared without regard to case here, unlike the check in
                        ' VerifierSauvegarde.
                        If Not String.Equals(Convert.ToString(commande.ExecuteScalar()), "ok", StringComparison.OrdinalIgnoreCase) Then Throw New IOException("Base SQLite contenue dans le ZIP invalide.")
                    End Using
                End Using

                ' Sauvegarde aussi la base active avant de la remplacer.
                depot.Sauvegarder(sauvegardePrecedente)
                ' Les documents actuels sont mis à l'écart avant le remplacement :
                ' ils ne disparaissent pas si le déplacement est refusé par Windows.
                For Each dossier In {"Documents", "Rapports", "PiecesJointes"}
                    Dim destination As String = Path.Combine(racine, dossier)
                    ' Only folders that exist are moved; moving them is what lets the rollback put
                    ' the originals back whole.
                    If Directory.Exists(destination) Then Directory.Move(destination, Path.Combine(dossierPrecedents, dossier))
                Next
                ' Set only after all three folders have been moved aside; the rollback deletes
                ' restored folders only when this is True.
                dossiersDeplaces = True
                For Each dossier In {"Documents", "Rapports", "PiecesJointes"}
                    Dim source As String = Path.Combine(dossierSource, dossier)
                    If Directory.Exists(source) Then
                        Dim destination As String = Path.Combine(racine, dossier)
                        Directory.CreateDirectory(destination)
                        For Each fichier As String In Directory.GetFiles(source, "*", SearchOption.AllDirectories)
                            Dim cible As String = Path.Combine(destination, Path.GetRelativePath(source, fichier))
                            Directory.CreateDirectory(Path.GetDirectoryName(cible))
                            ' Files are copied with overwrite into freshly created folders,
                            ' recreating the backup's subfolder structure.
                            File.Copy(fichier, cible, True)
                        Next
                    End If
                Next
                ' Set just before the database swap, so the rollback restores the previous
                ' database only when the failure happens at or after depot.Restaurer; earlier
                ' failures leave the live database untouched.
                databasePrecedenteSauvee = True
                depot.Restaurer(base)
                MessageBox.Show(FindForm(), L("Restauration terminée. Redémarrez Paiements Pro pour recharger tous les écrans.", "Restore completed. Restart Paiements Pro to reload all screens."), "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                ' Revient à l'état antérieur si la copie des dossiers ou la reconnexion échoue.
                Dim retourIncomplet As Exception = Nothing
                Try
                    For Each dossier In {"Documents", "Rapports", "PiecesJointes"}
                        Dim destination As String = Path.Combine(racine, dossier)
                        If dossiersDeplaces AndAlso Directory.Exists(destination) Then Directory.Delete(destination, True)
                        Dim precedent As String = Path.Combine(dossierPrecedents, dossier)
                        If Directory.Exists(precedent) Then Directory.Move(precedent, destination)
                    Next
                    If databasePrecedenteSauvee AndAlso File.Exists(sauvegardePrecedente) Then depot.Restaurer(sauvegardePrecedente)
                Catch retour As Exception
                    retourIncomplet = retour
                End Try
                If retourIncomplet IsNot Nothing Then
                    Throw New IOException("Restauration interrompue et retour arrière incomplet. Ne poursuivez pas la saisie. Sauvegarde de secours : " & copieSecours, New AggregateException(ex, retourIncomplet))
                End If
                Throw New IOException("Restauration annulée : vos données antérieures ont été rétablies. Sauvegarde de secours : " & copieSecours, ex)
            Finally
                ' Cleanup of the temporary folder ignores its own errors so that it cannot hide
                ' the outcome or the exception of the restore.
                Try
                    If Directory.Exists(dossierTemporaire) Then Directory.Delete(dossierTemporaire, True)
                Catch
                End Try
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Builds the display rubrique: four preview cards, six fields, and a preview label. Language
    ''' is shown from the current language rather than loaded from preferences, and is saved under
    ''' its own key; the other five fields use the usual "reglage_" keys. Changes refresh the cards
    ''' immediately, while saving is done by the buttons.
    ''' </summary>
    Private Sub Affichage()
        Dim formulaire As TableLayoutPanel = ContenuFormulaire()
        formulaire.Padding = New Padding(14, 16, 14, 24)
        Dim ligneCartes As Integer = formulaire.RowCount
        formulaire.RowCount += 1
        formulaire.RowStyles.Add(New RowStyle(SizeType.Absolute, 174))
        Dim cartes As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 4, .RowCount = 1, .Margin = New Padding(0, 0, 0, 13)}
        For i As Integer = 0 To 3 : cartes.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25)) : Next
        cartes.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        Dim valeursCartes As New List(Of Label)()
        Dim titresCartes() As String = {L("LANGUE", "LANGUAGE"), L("DEVISE", "CURRENCY"), L("FORMAT DE DATE", "DATE FORMAT"), L("ZOOM", "ZOOM")}
        For i As Integer = 0 To 3
            Dim carte As New Panel() With {.Dock = DockStyle.Fill, .BackColor = Color.FromArgb(239, 246, 254), .Padding = New Padding(12, 12, 12, 10), .Margin = New Padding(5, 3, 6, 6)}
            Dim valeurCarte As New Label() With {.Dock = DockStyle.Fill, .ForeColor = bleu, .Font = New Font("Segoe UI", 16.0!, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = False}
            Dim titre As New Label() With {.Text = titresCartes(i), .Dock = DockStyle.Top, .Height = 52, .Font = New Font("Segoe UI", 10.3!, FontStyle.Bold), .ForeColor = Color.FromArgb(25, 75, 132), .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = False}
            ' The Fill label is added before the Top title; with WinForms docking this lets the
            ' title claim its 52 px strip first and the value fill the rest of the card.
            carte.Controls.Add(valeurCarte) : carte.Controls.Add(titre) : valeursCartes.Add(valeurCarte) : cartes.Controls.Add(carte, i, 0)
        Next
        formulaire.Controls.Add(cartes, 0, ligneCartes)
        formulaire.SetColumnSpan(cartes, 2)
        Dim langue As ComboBox = Choix("Français", "English")
        Dim devise As ComboBox = Choix("CHF", "EUR", "USD", "GBP")
        Dim format As ComboBox = Choix("dd.MM.yyyy", "dd/MM/yyyy", "MM/dd/yyyy", "yyyy-MM-dd")
        Dim zoom As New NumericUpDown() With {.Minimum = 80, .Maximum = 150, .Increment = 5, .Value = 100, .DecimalPlaces = 0, .ThousandsSeparator = False}
        Dim plein As CheckBox = New CheckBox() With {.Checked = False, .AutoSize = False}
        Dim memoriser As CheckBox = New CheckBox() With {.Checked = True, .AutoSize = False}
        Champ(formulaire, "langue", "Langue de l'application", "Application language", langue)
        Champ(formulaire, "devise", "Devise par défaut des nouveaux comptes", "Default currency for new accounts", devise)
        Champ(formulaire, "dateFormat", "Format d'affichage des dates", "Date display format", format)
        Champ(formulaire, "zoom", "Zoom des textes et contrôles (%)", "Text and controls zoom (%)", zoom)
        Champ(formulaire, "fullscreen", "Démarrer la fenêtre maximisée", "Start with a maximized window", plein)
        Champ(formulaire, "memoriser", "Mémoriser les dimensions de fenêtre", "Remember window dimensions", memoriser)
        ChargerPreferences("devise", "dateFormat", "zoom", "fullscreen", "memoriser")
        ' The language combo reflects the language this control was built with, not a reglage_
        ' preference.
        Regler("langue", If(anglais, "English", "Français"))

        Dim ligneApercu As Integer = formulaire.RowCount
        formulaire.RowCount += 1
        formulaire.RowStyles.Add(New RowStyle(SizeType.Absolute, 95))
        Dim apercu As New Label() With {.Dock = DockStyle.Fill, .Margin = New Padding(6, 6, 8, 5), .Padding = New Padding(14, 7, 14, 7), .BackColor = Color.FromArgb(247, 249, 252), .ForeColor = Color.FromArgb(44, 70, 104), .Font = New Font("Segoe UI", 10.0!), .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = False}
        formulaire.Controls.Add(apercu, 0, ligneApercu)
        formulaire.SetColumnSpan(apercu, 2)
        ' Refreshes the cards and preview from the controls. The date card formats a fixed sample
        ' date with the chosen pattern and the invariant culture, so it shows only the pattern's
        ' effect.
        Dim miseAJourApercu As Action = Sub()
                                              valeursCartes(0).Text = langue.Text
                                              valeursCartes(1).Text = devise.Text
                                              valeursCartes(2).Text = New Date(2026, 11, 20).ToString(format.Text, CultureInfo.InvariantCulture)
                                              valeursCartes(3).Text = zoom.Value.ToString(CultureInfo.InvariantCulture) & " %"
                                              apercu.Text = L("APERÇU : exemple de date = ", "PREVIEW: sample date = ") & valeursCartes(2).Text & Environment.NewLine & L("Les changements de zoom et de fenêtre prennent effet au prochain démarrage. Le choix de la langue s'applique après l'enregistrement. Les données bancaires sont conservées.", "Zoom and window settings take effect after restart. Language changes after saving. Banking data is preserved.")
                                          End Sub
        AddHandler langue.SelectedIndexChanged, Sub() miseAJourApercu()
        AddHandler devise.SelectedIndexChanged, Sub() miseAJourApercu()
        AddHandler format.SelectedIndexChanged, Sub() miseAJourApercu()
        AddHandler zoom.ValueChanged, Sub() miseAJourApercu()
        miseAJourApercu()

        Bouton("Enregistrer et appliquer", "Save and apply", Sub()
                                                                 SauverPreferences("devise", "dateFormat", "zoom", "fullscreen", "memoriser")
                                                                 ' Language is stored as "en" or "fr" under
                                                                 ' langue_interface, and the host callback runs only
                                                                 ' when it differs from the language in use, after
                                                                 ' the other settings are saved.
                                                                 Dim nouvelleLangue As String = If(langue.Text = "English", "en", "fr")
                                                                 depot.EnregistrerPreference("langue_interface", nouvelleLangue)
                                                                 Statut("Préférences enregistrées. Zoom et position de la fenêtre : prochain démarrage.", "Settings saved. Zoom and window positioning apply after restart.")
                                                                 If nouvelleLangue <> If(anglais, "en", "fr") Then changerLangue.Invoke(nouvelleLangue)
                                                             End Sub)
        Bouton("Valeurs par défaut", "Restore defaults", Sub()
                                                              If MessageBox.Show(FindForm(), L("Rétablir les réglages d'affichage par défaut ? Langue : français ; devise : CHF ; zoom : 100 %. Les factures et comptes ne seront pas modifiés.", "Restore default display settings? Language: French; currency: CHF; zoom: 100%. Bills and accounts will not be changed."), L("Confirmer la réinitialisation", "Confirm reset"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                                                                  ' Defaults go into the controls first so that
                                                                  ' SauverPreferences stores them; language is written
                                                                  ' separately, and the host is asked to switch to
                                                                  ' French only when the panel is in English.
                                                                  Regler("langue", "Français") : Regler("devise", "CHF") : Regler("dateFormat", "dd.MM.yyyy") : Regler("zoom", "100") : Regler("fullscreen", "0") : Regler("memoriser", "1")
                                                                  SauverPreferences("devise", "dateFormat", "zoom", "fullscreen", "memoriser")
                                                                  depot.EnregistrerPreference("langue_interface", "fr")
                                                                  miseAJourApercu()
                                                                  Statut("Affichage par défaut enregistré ; redémarrez pour appliquer le zoom et la fenêtre.", "Default display saved; restart to apply zoom and window settings.")
                                                                  If anglais Then changerLangue.Invoke("fr")
                                                              End If
                                                          End Sub, True)
        Bouton("Aide de l'affichage", "Display settings help", Sub()
                                                                   Using a As New CentreAide(If(anglais, "en", "fr"), "Affichage et langues", False)
                                                                       a.ShowDialog(FindForm())
                                                                   End Using
                                                               End Sub, True)
        Statut("Réglages d'affichage locaux. Les cartes montrent un aperçu, pas des boutons.", "Local display preferences. The cards show a preview, not buttons.")
    End Sub

    ''' <summary>
    ''' Builds the security rubrique: four status cards, a warning, password fields, lock delay and
    ''' export masking. rafraichirCartes reads the stored state, not the fields, so cards change
    ''' only after a save or disable. Password work goes through SecuriteLocale.
    ''' </summary>
    Private Sub Securite()
        Dim formulaire As TableLayoutPanel = ContenuFormulaire()
        formulaire.Padding = New Padding(14, 16, 14, 24)
        Dim ligneCartes As Integer = formulaire.RowCount
        formulaire.RowCount += 1
        formulaire.RowStyles.Add(New RowStyle(SizeType.Absolute, 186))
        Dim cartes As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 4, .RowCount = 1, .Margin = New Padding(0, 0, 0, 14)}
        cartes.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        Dim valeursCartes As New List(Of Label)()
        Dim titresCartes() As String = {L("PROTECTION", "PASSWORD"), L("VERROUILLAGE", "AUTO-LOCK"), L("EXPORTS", "EXPORTS"), L("JOURNAL", "AUDIT LOG")}
        For i As Integer = 0 To 3
            cartes.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25))
            Dim carte As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2, .BackColor = Color.FromArgb(238, 246, 254), .Padding = New Padding(12, 10, 10, 13), .Margin = New Padding(4, 2, 8, 5)}
            carte.RowStyles.Add(New RowStyle(SizeType.Absolute, 53))
            carte.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            Dim titre As New Label() With {.Text = titresCartes(i), .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 10.2!, FontStyle.Bold), .ForeColor = Color.FromArgb(25, 75, 132), .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = False}
            Dim valeurCarte As New Label() With {.Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 16.0!, FontStyle.Bold), .ForeColor = bleu, .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = False}
            valeursCartes.Add(valeurCarte) : carte.Controls.Add(titre, 0, 0) : carte.Controls.Add(valeurCarte, 0, 1) : cartes.Controls.Add(carte, i, 0)
        Next
        formulaire.Controls.Add(cartes, 0, ligneCartes) : formulaire.SetColumnSpan(cartes, 2)
        Dim ligneAvertissement As Integer = formulaire.RowCount
        formulaire.RowCount += 1 : formulaire.RowStyles.Add(New RowStyle(SizeType.Absolute, 113))
        Dim avertissement As New Label() With {.Dock = DockStyle.Fill, .Margin = New Padding(5, 9, 8, 10), .Padding = New Padding(14, 12, 14, 10), .BackColor = Color.FromArgb(255, 247, 230), .ForeColor = Color.FromArgb(115, 67, 20), .Font = New Font("Segoe UI", 10.3!), .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = False, .Text = L("IMPORTANT : le mot de passe protège l'ouverture de Paiements Pro, mais ne chiffre ni la base SQLite ni les sauvegardes ZIP. Le masquage des identifiants concerne les colonnes sensibles reconnues dans les exports PDF/Excel du moteur commun.", "IMPORTANT: the password protects access to Paiements Pro but does not encrypt the SQLite database or ZIP backups. Identifier masking applies to recognized sensitive columns in PDF/Excel exports from the shared engine.")}
        formulaire.Controls.Add(avertissement, 0, ligneAvertissement) : formulaire.SetColumnSpan(avertissement, 2)
        Champ(formulaire, "ancien", "Mot de passe actuel", "Current password", New TextBox() With {.UseSystemPasswordChar = True})
        Champ(formulaire, "nouveau", "Nouveau mot de passe (10 caractères minimum)", "New password (10 characters minimum)", New TextBox() With {.UseSystemPasswordChar = True})
        Champ(formulaire, "confirmation", "Confirmer le nouveau mot de passe", "Confirm new password", New TextBox() With {.UseSystemPasswordChar = True})
        ' Lock delay in minutes from 0 to 240; the lock card shows it only when a password is
        ' active and the value is above 0.
        Champ(formulaire, "verrouillage", "Verrouillage après inactivité (min ; 0 = désactivé)", "Lock after inactivity (minutes; 0 = off)", New NumericUpDown() With {.Minimum = 0, .Maximum = 240, .Value = 0})
        Champ(formulaire, "confidentialite", "Masquer les identifiants dans les exports", "Mask identifiers in exports", New CheckBox() With {.Checked = False})
        ChargerPreferences("verrouillage", "confidentialite")
        ' Card values come from the store: protection state from SecuriteLocale.EstActive, lock
        ' and masking from their saved preferences, and the audit count from the database, shown
        ' as a dash when it cannot be read.
        Dim rafraichirCartes As Action = Sub()
                                             Dim active As Boolean = SecuriteLocale.EstActive(depot)
                                             valeursCartes(0).Text = If(active, L("Activée", "Enabled"), L("Désactivée", "Disabled"))
                                             Dim minutes As Integer = 0
                                             Integer.TryParse(depot.LirePreference("reglage_verrouillage", "0"), minutes)
                                             valeursCartes(1).Text = If(Not active OrElse minutes <= 0, L("Inactif", "Off"), minutes.ToString(CultureInfo.InvariantCulture) & " min")
                                             valeursCartes(2).Text = If(depot.LirePreference("reglage_confidentialite", "0") = "1", L("Masqués", "Masked"), L("Normaux", "Normal"))
                                             Dim journal As Integer = NombreEvenementsJournal()
                                             valeursCartes(3).Text = If(journal >= 0, journal.ToString(CultureInfo.InvariantCulture), "—")
                                         End Sub
        rafraichirCartes()
        Bouton("Enregistrer la sécurité", "Save security settings", Sub()
                                                                       ' The current password must be verified on every
                                                                       ' save, including one that only changes the lock
                                                                       ' delay or masking.
                                                                       If Not SecuriteLocale.Verifier(depot, Lire(champs("ancien"))) Then Throw New UnauthorizedAccessException(L("Mot de passe actuel incorrect.", "Incorrect current password."))
                                                                       Dim nouveau As String = Lire(champs("nouveau"))
                                                                       Dim confirmation As String = Lire(champs("confirmation"))
                                                                       ' An empty new password leaves the password
                                                                       ' unchanged; a new one must have at least 10
                                                                       ' characters and equal the confirmation, so "abc123"
                                                                       ' is refused; a confirmation without a new password
                                                                       ' is refused too. Each refusal throws before
                                                                       ' anything is saved.
                                                                       If nouveau.Length > 0 Then
                                                                           If nouveau.Length < 10 Then Throw New ArgumentException(L("Le nouveau mot de passe doit contenir au moins 10 caractères.", "The new password must contain at least 10 characters."))
                                                                           If nouveau <> confirmation Then Throw New ArgumentException(L("La confirmation du mot de passe est différente.", "Password confirmation does not match."))
                                                                           SecuriteLocale.Definir(depot, nouveau)
                                                                       ElseIf confirmation.Length > 0 Then
                                                                           Throw New ArgumentException(L("Saisissez d'abord un nouveau mot de passe.", "Enter a new password before confirming it."))
                                                                       End If
                                                                       SauverPreferences("verrouillage", "confidentialite")
                                                                       ' Masking is pushed to RapportsBureautiques at once,
                                                                       ' so later exports in this session follow it without
                                                                       ' restarting.
                                                                       RapportsBureautiques.ConfidentialiteActive = Lire(champs("confidentialite")) = "1"
                                                                       ' The three password fields are emptied after a
                                                                       ' successful save so typed passwords do not stay in
                                                                       ' the form.
                                                                       DirectCast(champs("ancien"), TextBox).Clear() : DirectCast(champs("nouveau"), TextBox).Clear() : DirectCast(champs("confirmation"), TextBox).Clear()
                                                                       rafraichirCartes()
                                                                       Statut("Réglages de sécurité enregistrés localement.", "Security settings saved locally.")
                                                                   End Sub)
        Bouton("Verrouiller maintenant", "Lock now", Sub()
                                                          ' Locking is refused while no password is active,
                                                          ' because SecuriteLocale.EstActive would report
                                                          ' protection as disabled.
                                                          If Not SecuriteLocale.EstActive(depot) Then
                                                              MessageBox.Show(FindForm(), L("Définissez et enregistrez d'abord un mot de passe.", "Set and save a password first."), L("Protection inactive", "Protection disabled"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                                                              Exit Sub
                                                          End If
                                                          verrouiller.Invoke()
                                                      End Sub, True)
        Bouton("Voir le journal", "View audit log", Sub() AfficherJournal(), True)
        Bouton("Désactiver le mot de passe", "Disable password", Sub()
                                                                      If Not SecuriteLocale.EstActive(depot) Then
                                                                          MessageBox.Show(FindForm(), L("Aucun mot de passe n'est actuellement activé.", "No password is currently enabled."), "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                                                          Exit Sub
                                                                      End If
                                                                      ' Disabling also requires the current password,
                                                                      ' checked before the confirmation dialog.
                                                                      If Not SecuriteLocale.Verifier(depot, Lire(champs("ancien"))) Then Throw New UnauthorizedAccessException(L("Mot de passe actuel incorrect.", "Incorrect current password."))
                                                                      If MessageBox.Show(FindForm(), L("Désactiver la protection par mot de passe ? Le verrouillage automatique ne protégera plus l'accès.", "Disable password protection? Automatic locking will no longer restrict access."), L("Confirmation", "Confirmation"), MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Exit Sub
                                                                      ' Protection is disabled by writing empty values to
                                                                      ' both the hash and salt preference keys.
                                                                      depot.EnregistrerPreference("securite_hash", "") : depot.EnregistrerPreference("securite_sel", "")
                                                                      DirectCast(champs("ancien"), TextBox).Clear() : DirectCast(champs("nouveau"), TextBox).Clear() : DirectCast(champs("confirmation"), TextBox).Clear()
                                                                      rafraichirCartes()
                                                                      Statut("Protection par mot de passe désactivée.", "Password protection disabled.")
                                                                  End Sub, True)
        Bouton("Aide de la sécurité", "Security help", Sub()
                                                           Using a As New CentreAide(If(anglais, "en", "fr"), "Sécurité et confidentialité", False)
                                                               a.ShowDialog(FindForm())
                                                           End Using
                                                       End Sub, True)
        Statut("Sécurité locale : aucun fichier SQLite ni ZIP n'est chiffré par ces options.", "Local security: these settings do not encrypt SQLite or ZIP files.")
    End Sub

    ''' <summary>
    ''' Counts rows of the historique table with a read-only, unpooled connection to the database
    ''' file. Any failure, such as a missing table or file, returns -1, which the card shows as a
    ''' dash.
    ''' </summary>
    Private Function NombreEvenementsJournal() As Integer
        Try
            Using connexion As New Microsoft.Data.Sqlite.SqliteConnection("Data Source=" & depot.Chemin & ";Mode=ReadOnly;Pooling=False")
                connexion.Open()
                Using commande = connexion.CreateCommand()
                    commande.CommandText = "SELECT COUNT(*) FROM historique"
                    Return Convert.ToInt32(commande.ExecuteScalar(), CultureInfo.InvariantCulture)
                End Using
            End Using
        Catch
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Shows the 2000 newest audit rows by id in a modal window. Column headers are replaced by
    ''' position, so the four translated titles follow the column order of the SELECT; unlike the
    ''' other grids, these columns can be sorted by clicking.
    ''' </summary>
    Private Sub AfficherJournal()
        Using fenetre As New Form() With {.Text = L("Journal des modifications", "Audit log"), .Width = 1100, .Height = 720, .MinimumSize = New Size(850, 560), .StartPosition = FormStartPosition.CenterParent, .BackColor = Color.White, .Font = New Font("Segoe UI", 10.0!)}
            fenetre.AutoScaleMode = AutoScaleMode.Dpi
            Dim disposition As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .Padding = New Padding(18, 16, 18, 16)}
            disposition.RowStyles.Add(New RowStyle(SizeType.Absolute, 64))
            disposition.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            disposition.RowStyles.Add(New RowStyle(SizeType.Absolute, 64))
            Dim titre As New Label() With {.Text = L("Historique des modifications (lecture seule)", "Change history (read-only)"), .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 15.0!, FontStyle.Bold), .ForeColor = Color.FromArgb(25, 75, 132), .TextAlign = ContentAlignment.MiddleLeft}
            disposition.Controls.Add(titre, 0, 0)
            Dim grille As New DataGridView() With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None, .BackgroundColor = Color.White, .ScrollBars = ScrollBars.Both, .EnableHeadersVisualStyles = False, .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize}
            grille.ColumnHeadersDefaultCellStyle.BackColor = bleu
            grille.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
            grille.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 10.0!, FontStyle.Bold)
            grille.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(239, 246, 254)
            Dim table As New DataTable()
            Using connexion As New Microsoft.Data.Sqlite.SqliteConnection("Data Source=" & depot.Chemin & ";Mode=ReadOnly;Pooling=False")
                connexion.Open()
                Using commande = connexion.CreateCommand()
                    commande.CommandText = "SELECT horodatage, evenement, ecran, fiche_id FROM historique ORDER BY id DESC LIMIT 2000"
                    Using lecteur = commande.ExecuteReader()
                        table.Load(lecteur)
                    End Using
                End Using
            End Using
            grille.DataSource = table
            Dim titres() As String = {L("Date et heure", "Date and time"), L("Événement", "Event"), L("Panneau", "Panel"), L("Fiche ID", "Record ID")}
            Dim largeurs() As Integer = {210, 280, 340, 130}
            For i As Integer = 0 To Math.Min(grille.Columns.Count, titres.Length) - 1
                Dim colonne As DataGridViewColumn = grille.Columns(i)
                colonne.HeaderText = titres(i)
                colonne.Width = largeurs(i)
                colonne.SortMode = DataGridViewColumnSortMode.Automatic
            Next
            disposition.Controls.Add(grille, 0, 1)
            Dim boutons As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False, .Padding = New Padding(0, 9, 0, 0)}
            Dim btFermer As New Button() With {.Text = L("Fermer", "Close"), .Width = 170, .Height = 44, .Font = New Font("Segoe UI", 10.0!, FontStyle.Bold), .DialogResult = DialogResult.OK, .FlatStyle = FlatStyle.Flat}
            btFermer.FlatAppearance.BorderColor = bleu
            boutons.Controls.Add(btFermer)
            disposition.Controls.Add(boutons, 0, 2)
            fenetre.Controls.Add(disposition)
            fenetre.AcceptButton = btFermer : fenetre.ShowDialog(FindForm())
        End Using
    End Sub

    ''' <summary>
    ''' Builds the help rubrique: buttons, then a five-row panel with summary cards, an explanation,
    ''' search and section filter, the topics grid and a result line. A catalogue that cannot be
    ''' read leaves an empty list and its error is shown in the result line.
    ''' </summary>
    Private Sub Aide()
        Bouton("Consulter l'aide sélectionnée", "Open selected help topic", Sub() OuvrirSujetAide())
        Bouton("Ouvrir le centre d'aide", "Open help centre", Sub() ouvrirAide.Invoke(), True)
        Bouton("Guide français PDF", "French PDF guide", Sub() OuvrirGuide("Guide_Utilisateur_Paiements_Pro_FR.pdf"), True)
        Bouton("Guide anglais PDF", "English PDF guide", Sub() OuvrirGuide("Paiements_Pro_User_Guide_EN.pdf"), True)
        Bouton("Guide bancaire FR", "French banking guide", Sub() OuvrirGuide("Guide_Operations_Bancaires_FR.pdf"), True)
        Bouton("Guide bancaire EN", "English banking guide", Sub() OuvrirGuide("Banking_Operations_Guide_EN.pdf"), True)
        Bouton("Page Contact du site", "Website contact page", Sub() OuvertureSysteme.Ouvrir(New ProcessStartInfo() With {.FileName = "https://www.editeur.example/contact", .UseShellExecute = True}), True)
        Bouton("Commencer par Mon ménage", "Start with My household", Sub() naviguer.Invoke("Mon ménage"), True)

        zone.Controls.Clear()
        sujetsAide.Clear()
        Dim erreurCatalogue As String = ""
        Try
            ' Errors are kept instead of thrown so the rest of the screen, including the PDF and
            ' help-centre buttons, still builds.
            ChargerSujetsAideRapide()
        Catch ex As Exception
            erreurCatalogue = ex.Message
        End Try

        ' Rend le panneau adaptatif : une petite fenêtre reçoit un tableau lisible,
        ' tandis qu'une fenêtre maximisée profite de toute la hauteur disponible.
        Dim modeleAideRapide As New TableLayoutPanel() With {.ColumnCount = 1, .RowCount = 5, .BackColor = Color.White, .Padding = New Padding(6, 6, 12, 8), .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        ' The panel fills the zone but never shrinks below 1000×645; in a zone 1200×900 it becomes
        ' 1178×892, while smaller zones scroll.
        modeleAideRapide.Width = Math.Max(1000, zone.ClientSize.Width - 22)
        modeleAideRapide.Height = Math.Max(645, zone.ClientSize.Height - 8)
        modeleAideRapide.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        modeleAideRapide.RowStyles.Add(New RowStyle(SizeType.Absolute, 150))
        modeleAideRapide.RowStyles.Add(New RowStyle(SizeType.Absolute, 93))
        modeleAideRapide.RowStyles.Add(New RowStyle(SizeType.Absolute, 76))
        modeleAideRapide.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        modeleAideRapide.RowStyles.Add(New RowStyle(SizeType.Absolute, 43))
        AddHandler zone.SizeChanged, Sub()
                                         modeleAideRapide.Width = Math.Max(1000, zone.ClientSize.Width - 22)
                                         modeleAideRapide.Height = Math.Max(645, zone.ClientSize.Height - 8)
                                     End Sub
        zone.Controls.Add(modeleAideRapide)

        Dim panneauxDecrits As Integer = 0
        Dim casPratiques As Integer = 0
        For Each sujet As SujetAideRapide In sujetsAide
            ' Topics numbered 1 to 47 count as documented panels and 48 or above as practical
            ' cases; a topic numbered 0 or below counts in neither card.
            If sujet.Numero >= 1 AndAlso sujet.Numero <= 47 Then panneauxDecrits += 1
            If sujet.Numero >= 48 Then casPratiques += 1
        Next
        Dim guidesPdf() As String = {"Guide_Utilisateur_Paiements_Pro_FR.pdf", "Paiements_Pro_User_Guide_EN.pdf", "Guide_Operations_Bancaires_FR.pdf", "Banking_Operations_Guide_EN.pdf"}
        Dim pdfDisponibles As Integer = 0
        For Each guide In guidesPdf
            ' Guides are counted only when present in the Aide folder under the application's base
            ' directory.
            If File.Exists(Path.Combine(AppContext.BaseDirectory, "Aide", guide)) Then pdfDisponibles += 1
        Next

        ' Bandeau d'aperçu rapide.
        Dim apercu As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 4, .RowCount = 1, .Margin = New Padding(0, 0, 0, 9)}
        For i As Integer = 0 To 3 : apercu.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25)) : Next
        Dim titresCartes() As String = {L("RUBRIQUES D'AIDE", "HELP TOPICS"), L("PANNEAUX DÉCRITS", "DOCUMENTED PANELS"), L("CAS PRATIQUES", "PRACTICAL CASES"), L("GUIDES PDF", "PDF GUIDES")}
        Dim valeurs() As String = {sujetsAide.Count.ToString(CultureInfo.CurrentCulture), panneauxDecrits.ToString(CultureInfo.CurrentCulture), casPratiques.ToString(CultureInfo.CurrentCulture), pdfDisponibles.ToString(CultureInfo.CurrentCulture)}
        For i As Integer = 0 To 3
            Dim carte As New Panel() With {.Dock = DockStyle.Fill, .BackColor = Color.FromArgb(238, 246, 255), .Margin = New Padding(4, 4, 9, 4)}
            Dim titre As New Label() With {.Dock = DockStyle.Top, .Height = 56, .Text = titresCartes(i), .Padding = New Padding(15, 12, 8, 0), .AutoEllipsis = False, .ForeColor = Color.FromArgb(21, 75, 135), .Font = New Font("Segoe UI", 10.0!, FontStyle.Bold)}
            Dim valeurCarte As New Label() With {.Dock = DockStyle.Fill, .Text = valeurs(i), .Padding = New Padding(15, 4, 8, 10), .TextAlign = ContentAlignment.MiddleLeft, .ForeColor = bleu, .Font = New Font("Segoe UI", 21.0!, FontStyle.Bold)}
            carte.Controls.Add(valeurCarte) : carte.Controls.Add(titre) : apercu.Controls.Add(carte, i, 0)
        Next
        modeleAideRapide.Controls.Add(apercu, 0, 0)

        ' Explication utile, pas une phrase technique ou vide.
        Dim explication As New Label() With {.Dock = DockStyle.Fill, .BackColor = Color.FromArgb(247, 250, 254), .Padding = New Padding(16, 9, 12, 9), .Font = New Font("Segoe UI", 10.2!), .ForeColor = Color.FromArgb(31, 66, 108), .Text = L("Retrouvez une aide par nom, rubrique ou mot-clé. Sélectionnez une ligne puis cliquez sur « Consulter l'aide sélectionnée », ou double-cliquez sur le sujet. Le centre d'aide contient les trois boutons : Guide PDF, Support et Contact. Pour commencer : Mon ménage → Mes comptes → Revenus → Bénéficiaires → Factures.", "Find help by title, section or keyword. Select a row and click 'Open selected help topic', or double-click it. The help centre includes three buttons: PDF guide, Support email and Contact page. Getting started: Household → Accounts → Income → Payees → Bills.")}
        modeleAideRapide.Controls.Add(explication, 0, 1)

        Dim recherche As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 4, .RowCount = 1, .Margin = New Padding(2, 10, 2, 9)}
        recherche.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 153)) : recherche.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100)) : recherche.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 108)) : recherche.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 320))
        recherche.Controls.Add(New Label() With {.Text = L("Rechercher :", "Search:"), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Segoe UI", 10.0!, FontStyle.Bold)}, 0, 0)
        rechercheAide = (New TextBox() With {.Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 11.0!), .Margin = New Padding(0, 4, 14, 4)}).DefinirIndice(L("Nom, fonction, étape, problème...", "Title, function, step, problem..."))
        recherche.Controls.Add(rechercheAide, 1, 0)
        recherche.Controls.Add(New Label() With {.Text = L("Rubrique :", "Section:"), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Segoe UI", 10.0!, FontStyle.Bold)}, 2, 0)
        groupeAide = New ComboBox() With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList, .Font = New Font("Segoe UI", 10.0!), .Margin = New Padding(0, 4, 3, 4)}
        groupeAide.Items.Add(L("Toutes les rubriques", "All sections"))
        ' Sections appear once each in catalogue order, which is by topic number, using the group
        ' name in the current language.
        For Each groupe As String In sujetsAide.Select(Function(s) If(anglais, s.GroupeEn, s.GroupeFr)).Distinct()
            groupeAide.Items.Add(groupe)
        Next
        groupeAide.SelectedIndex = 0
        recherche.Controls.Add(groupeAide, 3, 0)
        modeleAideRapide.Controls.Add(recherche, 0, 2)

        grilleAideRapide = New DataGridView() With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .AllowUserToResizeRows = False, .MultiSelect = False, .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None, .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing, .ColumnHeadersHeight = 59, .RowTemplate = New DataGridViewRow(), .BackgroundColor = Color.White, .EnableHeadersVisualStyles = False, .ScrollBars = ScrollBars.Both, .Margin = New Padding(4, 1, 4, 5)}
        grilleAideRapide.RowTemplate.Height = 44
        grilleAideRapide.ColumnHeadersDefaultCellStyle.BackColor = bleu
        grilleAideRapide.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        grilleAideRapide.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 10.0!, FontStyle.Bold)
        grilleAideRapide.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.True
        grilleAideRapide.DefaultCellStyle.Font = New Font("Segoe UI", 10.0!)
        grilleAideRapide.DefaultCellStyle.SelectionBackColor = bleu
        grilleAideRapide.DefaultCellStyle.SelectionForeColor = Color.White
        grilleAideRapide.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(240, 247, 255)
        Dim titresAide() As String = {L("N°", "No."), L("Rubrique", "Section"), L("Sujet de l'aide", "Help topic"), L("Explication", "Description")}
        Dim largeurAide() As Integer = {70, 235, 335, 590}
        For i As Integer = 0 To titresAide.Length - 1
            grilleAideRapide.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Aide" & i.ToString(CultureInfo.InvariantCulture), .HeaderText = titresAide(i), .Width = largeurAide(i), .SortMode = DataGridViewColumnSortMode.NotSortable})
        Next
        ' This handler has its own error dialog because it is not wrapped by Bouton.
        AddHandler grilleAideRapide.CellDoubleClick, Sub(sender, args)
                                                              If args.RowIndex >= 0 Then
                                                                  Try
                                                                      OuvrirSujetAide()
                                                                  Catch ex As Exception
                                                                      MessageBox.Show(FindForm(), If(anglais, New Traductions().T(ex.Message, "en"), ex.Message), L("Aide indisponible", "Help unavailable"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                                                  End Try
                                                              End If
                                                          End Sub
        modeleAideRapide.Controls.Add(grilleAideRapide, 0, 3)

        resultatAide = New Label() With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .ForeColor = Color.FromArgb(50, 82, 119), .Font = New Font("Segoe UI", 9.6!), .Padding = New Padding(8, 0, 0, 0)}
        modeleAideRapide.Controls.Add(resultatAide, 0, 4)
        AddHandler rechercheAide.TextChanged, Sub() FiltrerSujetsAideRapide()
        AddHandler groupeAide.SelectedIndexChanged, Sub() FiltrerSujetsAideRapide()
        ' The initial filter must run before the catalogue error is written, otherwise its count
        ' text would overwrite the error message.
        FiltrerSujetsAideRapide()
        If erreurCatalogue.Length > 0 Then resultatAide.Text = L("Impossible de lire le catalogue d'aide : ", "Cannot read the help catalogue: ") & erreurCatalogue
        Statut("Aide : sélectionnez une rubrique ou recherchez un mot ; aucun paiement n'est exécuté.", "Help: select a topic or search for a keyword; no payments are executed.")
    End Sub

    ''' <summary>
    ''' Reads guide.json from the Aide folder under the application's base directory as a JSON array
    ''' of objects. Each object must have all nine properties, otherwise GetProperty throws and Aide
    ''' reports the message. Topics are sorted by number after loading.
    ''' </summary>
    Private Sub ChargerSujetsAideRapide()
        Dim chemin As String = Path.Combine(AppContext.BaseDirectory, "Aide", "guide.json")
        If Not File.Exists(chemin) Then Throw New FileNotFoundException(L("Catalogue d'aide introuvable.", "Help catalogue missing."), chemin)
        Using document As Text.Json.JsonDocument = System.Text.Json.JsonDocument.Parse(File.ReadAllText(chemin))
            For Each element As Text.Json.JsonElement In document.RootElement.EnumerateArray()
                Dim sujet As New SujetAideRapide() With {
                    .Numero = element.GetProperty("id").GetInt32(),
                    .GroupeFr = element.GetProperty("group_fr").GetString(),
                    .GroupeEn = element.GetProperty("group_en").GetString(),
                    .TitreFr = element.GetProperty("title_fr").GetString(),
                    .TitreEn = element.GetProperty("title_en").GetString(),
                    .ResumeFr = element.GetProperty("summary_fr").GetString(),
                    .ResumeEn = element.GetProperty("summary_en").GetString(),
                    .EtapesFr = element.GetProperty("steps_fr").GetString(),
                    .EtapesEn = element.GetProperty("steps_en").GetString()
                }
                sujetsAide.Add(sujet)
            Next
        End Using
        sujetsAide.Sort(Function(a, b) a.Numero.CompareTo(b.Numero))
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from the catalogue. Index 0 of the section combo means all sections; any
    ''' other index keeps topics whose group in the current language equals the chosen text. Search
    ''' text is matched against groups, titles, summaries and steps in both languages, ignoring
    ''' case, so an English word also finds topics while the screen is in French.
    ''' </summary>
    Private Sub FiltrerSujetsAideRapide()
        If grilleAideRapide Is Nothing OrElse rechercheAide Is Nothing OrElse groupeAide Is Nothing Then Exit Sub
        Dim motCles As String = rechercheAide.Text.Trim()
        Dim groupe As String = Convert.ToString(groupeAide.SelectedItem)
        grilleAideRapide.Rows.Clear()
        For Each sujet As SujetAideRapide In sujetsAide
            Dim leGroupe As String = If(anglais, sujet.GroupeEn, sujet.GroupeFr)
            Dim leTitre As String = If(anglais, sujet.TitreEn, sujet.TitreFr)
            Dim leResume As String = If(anglais, sujet.ResumeEn, sujet.ResumeFr)
            Dim blocRecherche As String = String.Join(" ", sujet.GroupeFr, sujet.GroupeEn, sujet.TitreFr, sujet.TitreEn, sujet.ResumeFr, sujet.ResumeEn, sujet.EtapesFr, sujet.EtapesEn)
            If groupeAide.SelectedIndex > 0 AndAlso leGroupe <> groupe Then Continue For
            If motCles.Length > 0 AndAlso blocRecherche.IndexOf(motCles, StringComparison.CurrentCultureIgnoreCase) < 0 Then Continue For
            Dim ligne As Integer = grilleAideRapide.Rows.Add(sujet.Numero, leGroupe, leTitre, leResume)
            ' The topic object is stored in the row's Tag; OuvrirSujetAide reads it back from the
            ' current row.
            grilleAideRapide.Rows(ligne).Tag = sujet
        Next
        ' The first row is selected and made current so that the open-topic button works without a
        ' click.
        If grilleAideRapide.Rows.Count > 0 Then
            grilleAideRapide.ClearSelection()
            grilleAideRapide.Rows(0).Selected = True
            grilleAideRapide.CurrentCell = grilleAideRapide.Rows(0).Cells(0)
        End If
        resultatAide.Text = String.Format(CultureInfo.CurrentCulture, L("{0} sujet(s) affiché(s) — Double-cliquez sur un sujet pour ouvrir son aide détaillée.", "{0} topic(s) displayed — Double-click a topic to open its detailed help."), grilleAideRapide.Rows.Count)
    End Sub

    ''' <summary>
    ''' Opens the help centre on the current row's topic, or asks for a selection when there is
    ''' none. The French title is passed whatever the display language, together with the language
    ''' code.
    ''' </summary>
    Private Sub OuvrirSujetAide()
        If grilleAideRapide Is Nothing OrElse grilleAideRapide.CurrentRow Is Nothing Then
            MessageBox.Show(FindForm(), L("Sélectionnez d'abord un sujet dans la liste.", "Select a topic in the list first."), L("Aide et guide utilisateur", "Help and user guide"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        Dim sujet As SujetAideRapide = TryCast(grilleAideRapide.CurrentRow.Tag, SujetAideRapide)
        If sujet IsNot Nothing Then
            Using aide As New CentreAide(If(anglais, "en", "fr"), sujet.TitreFr, False)
                aide.ShowDialog(FindForm())
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Opens a PDF from the Aide folder with the system's shell; a missing file throws, and Bouton
    ''' shows the message.
    ''' </summary>
    Private Sub OuvrirGuide(nom As String)
        Dim fichier As String = Path.Combine(AppContext.BaseDirectory, "Aide", nom)
        If Not File.Exists(fichier) Then Throw New FileNotFoundException(L("Guide PDF introuvable.", "PDF guide missing."), fichier)
        OuvertureSysteme.Ouvrir(New ProcessStartInfo() With {.FileName = fichier, .UseShellExecute = True})
    End Sub
End Class
