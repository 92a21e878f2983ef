' Builds a single panel whose layout and filters depend on the exact French title of the screen
' definition it receives: personal documents, PDF creation, Excel export, data import, yearly
' archives, or a plainer default for any other title. The constructor stacks a one-column table of
' rows: command buttons, filter controls, an optional indicator strip for the five recognised
' screens, the grid, and a status label. Every filter control routes its change event to
' Actualiser, and Actualiser runs once more after InitialiserBoutons at the end of construction. L
' picks French or English text from the language code, and ActionBouton appends each button to the
' command row in call order. The import screen keeps the chosen file, parsed rows and destination
' in fields that are cleared whenever the destination changes.
Imports System.Globalization

Partial Public NotInheritable Class PanneauDocuments
    Inherits UserControl

    Private ReadOnly depot As BaseLocale
    Private ReadOnly rubrique As EcranDefinition
    ''' <summary>
    ''' True only when the language code passed to the constructor equals "en"; L reads it to choose
    ''' every visible string.
    ''' </summary>
    Private ReadOnly anglais As Boolean
    ''' <summary>
    ''' Callback given by the host, kept read-only for the panel's lifetime.
    ''' </summary>
    Private ReadOnly naviguer As Action(Of String)
    ''' <summary>
    ''' Shared accent colour for grid headers and for button fill, text and border.
    ''' </summary>
    Private ReadOnly bleu As Color = Color.FromArgb(5, 118, 214)
    ''' <summary>
    ''' Single-column layout whose row count is 5 or 4, set in the constructor.
    ''' </summary>
    Private ReadOnly miseEnPage As New TableLayoutPanel()
    Private ReadOnly commandes As New FlowLayoutPanel()
    Private ReadOnly filtres As New FlowLayoutPanel()
    Private ReadOnly tableau As New DataGridView()
    Private ReadOnly recherche As TextBox = New TextBox()
    Private ReadOnly annee As New ComboBox()
    Private ReadOnly filtreTypeDocument As New ComboBox()
    Private ReadOnly filtreFichierDocument As New ComboBox()
    Private ReadOnly indicateursDocuments As New TableLayoutPanel()
    Private ReadOnly lblTotalDocuments As New Label()
    Private ReadOnly lblDocumentsDisponibles As New Label()
    Private ReadOnly lblDocumentsManquants As New Label()
    Private ReadOnly lblDocumentsAnnee As New Label()
    Private ReadOnly indicateursPdf As New TableLayoutPanel()
    Private ReadOnly lblLignesPdf As New Label()
    Private ReadOnly lblDebutPdf As New Label()
    Private ReadOnly lblFinPdf As New Label()
    Private ReadOnly lblArchivesPdf As New Label()
    Private ReadOnly indicateursExcel As New TableLayoutPanel()
    Private ReadOnly lblLignesExcel As New Label()
    Private ReadOnly lblDebutExcel As New Label()
    Private ReadOnly lblFinExcel As New Label()
    Private ReadOnly lblArchivesExcel As New Label()
    Private ReadOnly indicateursImport As New TableLayoutPanel()
    Private ReadOnly lblImportTotal As New Label()
    Private ReadOnly lblImportPretes As New Label()
    Private ReadOnly lblImportDoublons As New Label()
    Private ReadOnly lblImportVerifier As New Label()
    Private ReadOnly fichierImportAffiche As New Label()
    Private ReadOnly indicateursArchives As New TableLayoutPanel()
    Private ReadOnly lblTotalArchives As New Label()
    Private ReadOnly lblRapportsArchives As New Label()
    Private ReadOnly lblPresentsArchives As New Label()
    Private ReadOnly lblManquantsArchives As New Label()
    Private ReadOnly filtreOrigineArchives As New ComboBox()
    Private ReadOnly filtreEtatArchives As New ComboBox()
    ''' <summary>
    ''' While true, selection changes in filtreTypeDocument do not call Actualiser, so its items can
    ''' be rebuilt without a refresh for each change.
    ''' </summary>
    Private actualisationTypesDocuments As Boolean
    Private ReadOnly sourceRapport As New ComboBox()
    Private ReadOnly debut As New DateTimePicker()
    Private ReadOnly fin As New DateTimePicker()
    Private ReadOnly statut As New Label()
    Private fichierImport As String = ""
    ''' <summary>
    ''' Import state: each row is a dictionary of string values, and the list is emptied when the
    ''' destination changes.
    ''' </summary>
    Private importLignes As New List(Of Dictionary(Of String, String))()
    ''' <summary>
    ''' Default destination, replaced during construction by DestinationImport() on the import
    ''' screen.
    ''' </summary>
    Private importDestination As String = "Toutes mes factures"
    Private fichierRecent As String = ""

    ''' <summary>
    ''' 100 × 1024 × 1024 = 104,857,600 bytes, held as a Long.
    ''' </summary>
    Private Const MAX_FILE_BYTES As Long = 100 * 1024 * 1024
    Private Const MAX_IMPORT_ROWS As Integer = 20000
    ''' <summary>
    ''' 15 × 1024 × 1024 = 15,728,640 bytes.
    ''' </summary>
    Private Const MAX_XLSX_BYTES As Long = 15 * 1024 * 1024

    Public Sub New(baseLocale As BaseLocale, definition As EcranDefinition, codeLangue As String, navigation As Action(Of String))
        depot = baseLocale
        rubrique = definition
        anglais = codeLangue = "en"
        naviguer = navigation

        Dock = DockStyle.Fill
        BackColor = Color.White
        Font = New Font("Segoe UI", 10)

        miseEnPage.Dock = DockStyle.Fill
        miseEnPage.Padding = New Padding(12, 6, 12, 12)
        ' Screen kinds are found by exact comparison with the French title, whatever the display
        ' language, so a title spelled differently falls through to the default four-row layout.
        Dim documentsPersonnels = Me.rubrique.Titre = "Mes documents"
        Dim creationPdf = Me.rubrique.Titre = "Créer un PDF"
        Dim exportExcel = Me.rubrique.Titre = "Exporter vers Excel"
        Dim importationDonnees = Me.rubrique.Titre = "Importer des données"
        Dim archivesAnnuelles = Me.rubrique.Titre = "Archives annuelles"
        miseEnPage.ColumnCount = 1
        ' The five recognised screens get an extra indicator row. Rows are then commands (0),
        ' filters (1), indicators (2), grid (3) and status (4); otherwise the grid sits in row 2
        ' and status in row 3.
        miseEnPage.RowCount = If(documentsPersonnels OrElse creationPdf OrElse exportExcel OrElse importationDonnees OrElse archivesAnnuelles, 5, 4)
        miseEnPage.RowStyles.Add(New RowStyle(SizeType.Absolute, 95))
        ' Archives need a taller filter row to hold their two labelled combo boxes beside the
        ' search box and year list.
        miseEnPage.RowStyles.Add(New RowStyle(SizeType.Absolute, If(archivesAnnuelles, 90, 64)))
        If documentsPersonnels OrElse creationPdf OrElse exportExcel OrElse importationDonnees OrElse archivesAnnuelles Then
            miseEnPage.RowStyles.Add(New RowStyle(SizeType.Absolute, If(documentsPersonnels, 152, 140)))
        End If
        ' Only the grid row is percentage-sized, so it takes whatever height the fixed rows leave.
        miseEnPage.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        miseEnPage.RowStyles.Add(New RowStyle(SizeType.Absolute, 42))
        Controls.Add(miseEnPage)

        commandes.Dock = DockStyle.Fill
        commandes.WrapContents = True
        commandes.AutoScroll = False
        commandes.Padding = New Padding(0, 3, 0, 3)
        miseEnPage.Controls.Add(commandes, 0, 0)
        ' The same re-fit call runs when either the command panel or the whole control resizes,
        ' passing layout row 0.
        AddHandler commandes.SizeChanged, Sub(s, e) AgencementActions.Ajuster(commandes, miseEnPage, 0, 94)
        AddHandler Me.SizeChanged, Sub(s, e) AgencementActions.Ajuster(commandes, miseEnPage, 0, 94)

        filtres.Dock = DockStyle.Fill
        filtres.WrapContents = True
        filtres.AutoScroll = False
        filtres.Padding = New Padding(0, 4, 0, 0)
        miseEnPage.Controls.Add(filtres, 0, 1)
        ' Only the filter panel's own resize triggers this; the value passed is 78 on the PDF,
        ' Excel, import and archive screens and 82 otherwise.
        AddHandler filtres.SizeChanged, Sub(s, e)
                                            Dim hauteurDisponible = If(creationPdf OrElse exportExcel OrElse importationDonnees OrElse archivesAnnuelles, 78, 82)
                                            AgencementActions.Ajuster(
                                                filtres,
                                                miseEnPage,
                                                1,
                                                hauteurDisponible)
                                        End Sub

        ' Width is 335 for personal documents, 330 for archives and 300 for every other screen.
        recherche.Width = If(documentsPersonnels, 335, If(archivesAnnuelles, 330, 300))
        recherche.DefinirIndice(If(documentsPersonnels, L("Rechercher un document, un type, un mot clé...", "Search document, type or keyword..."),
            If(creationPdf OrElse exportExcel, L("Rechercher dans le rapport...", "Search within report..."), L("Rechercher un document, une rubrique...", "Search documents, sections..."))))
        ' Each keystroke triggers a full refresh.
        AddHandler recherche.TextChanged, Sub(s, e) Actualiser()
        ' The import screen never shows the search box, but its TextChanged handler is still
        ' attached.
        If Not importationDonnees Then filtres.Controls.Add(recherche)

        ' Branches on the title directly; this first branch covers archives and personal
        ' documents, which share the year list.
        If Me.rubrique.Titre = "Archives annuelles" OrElse Me.rubrique.Titre = "Mes documents" Then
            annee.DropDownStyle = ComboBoxStyle.DropDownList
            annee.Width = 130
            annee.Items.Add(L("Toutes les années", "All years"))

            ' With current year N, the list after "all years" reads N+1, N, … down to 2015, so
            ' index 0 always means no year filter.
            For anneeTravail = DateTime.Today.Year + 1 To 2015 Step -1
                annee.Items.Add(anneeTravail.ToString(CultureInfo.InvariantCulture))
            Next

            ' Index 0 is set before the handler is attached, so construction does not trigger a
            ' refresh here; the same order is kept for every combo box and date picker below.
            annee.SelectedIndex = 0

            AddHandler annee.SelectedIndexChanged, Sub(s, e) Actualiser()
            filtres.Controls.Add(annee)

            If archivesAnnuelles Then
                filtres.Controls.Add(New Label With {.Text = L("Origine :", "Source:"), .AutoSize = True, .TextAlign = ContentAlignment.MiddleLeft, .Margin = New Padding(9, 12, 6, 0)})
                filtreOrigineArchives.DropDownStyle = ComboBoxStyle.DropDownList
                filtreOrigineArchives.Width = 235
                filtreOrigineArchives.Margin = New Padding(0, 5, 12, 0)
                filtreOrigineArchives.Items.AddRange({
                    L("Toutes les origines", "All sources"),
                    L("Documents personnels", "Personal documents"),
                    L("Rapports générés", "Generated reports")
                })
                filtreOrigineArchives.SelectedIndex = 0
                AddHandler filtreOrigineArchives.SelectedIndexChanged, Sub(s, e) Actualiser()
                filtres.Controls.Add(filtreOrigineArchives)
                filtres.Controls.Add(New Label With {.Text = L("Fichier :", "File:"), .AutoSize = True, .TextAlign = ContentAlignment.MiddleLeft, .Margin = New Padding(4, 12, 6, 0)})
                filtreEtatArchives.DropDownStyle = ComboBoxStyle.DropDownList
                filtreEtatArchives.Width = 235
                filtreEtatArchives.Margin = New Padding(0, 5, 12, 0)
                ' Index order matters to whatever reads this filter: 0 all, 1 present, 2 missing,
                ' 3 no file.
                filtreEtatArchives.Items.AddRange({
                    L("Tous les états", "All statuses"),
                    L("Fichiers présents", "Files available"),
                    L("Fichiers manquants", "Files missing"),
                    L("Sans fichier", "No attached file")
                })
                filtreEtatArchives.SelectedIndex = 0
                AddHandler filtreEtatArchives.SelectedIndexChanged, Sub(s, e) Actualiser()
                filtres.Controls.Add(filtreEtatArchives)
            End If

            If documentsPersonnels Then
                filtres.Controls.Add(New Label With {.Text = L("Type :", "Type:"), .AutoSize = True, .TextAlign = ContentAlignment.MiddleLeft, .Margin = New Padding(8, 12, 5, 0)})
                ' No items are added here; this list stays empty until filled elsewhere, and the
                ' guard flag below keeps that fill from refreshing on every change.
                filtreTypeDocument.DropDownStyle = ComboBoxStyle.DropDownList
                filtreTypeDocument.Width = 230
                filtreTypeDocument.Font = New Font("Segoe UI", 10)
                filtreTypeDocument.Margin = New Padding(0, 5, 14, 0)
                AddHandler filtreTypeDocument.SelectedIndexChanged, Sub(s, e)
                                                                        If Not actualisationTypesDocuments Then
                                                                            Actualiser()
                                                                        End If
                                                                    End Sub
                filtres.Controls.Add(filtreTypeDocument)
                filtres.Controls.Add(New Label With {.Text = L("Fichiers :", "Files:"), .AutoSize = True, .TextAlign = ContentAlignment.MiddleLeft, .Margin = New Padding(4, 12, 5, 0)})
                filtreFichierDocument.DropDownStyle = ComboBoxStyle.DropDownList
                filtreFichierDocument.Width = 222
                filtreFichierDocument.Font = New Font("Segoe UI", 10)
                filtreFichierDocument.Margin = New Padding(0, 5, 10, 0)
                ' Same four-state order as the archive file filter: all, present, missing, no
                ' file.
                filtreFichierDocument.Items.AddRange({
                    L("Tous les fichiers", "All files"),
                    L("Fichiers présents", "Available files"),
                    L("Fichiers manquants", "Missing files"),
                    L("Sans fichier", "No file attached")
                })
                filtreFichierDocument.SelectedIndex = 0
                AddHandler filtreFichierDocument.SelectedIndexChanged, Sub(s, e) Actualiser()
                filtres.Controls.Add(filtreFichierDocument)
            End If
        ElseIf Me.rubrique.Titre = "Créer un PDF" OrElse Me.rubrique.Titre = "Exporter vers Excel" Then
            sourceRapport.DropDownStyle = ComboBoxStyle.DropDownList
            ' Inside this branch one of the two flags is always true, so the width is 305.
            sourceRapport.Width = If(creationPdf OrElse exportExcel, 305, 285)

            ' SourcesDisponibles must return at least one entry, since index 0 is selected
            ' immediately after.
            For Each source In SourcesDisponibles()
                sourceRapport.Items.Add(source)
            Next

            sourceRapport.SelectedIndex = 0
            AddHandler sourceRapport.SelectedIndexChanged, Sub(s, e) Actualiser()
            filtres.Controls.Add(sourceRapport)

            debut.Format = If(creationPdf OrElse exportExcel, DateTimePickerFormat.Custom, DateTimePickerFormat.Short)
            fin.Format = If(creationPdf OrElse exportExcel, DateTimePickerFormat.Custom, DateTimePickerFormat.Short)

            If creationPdf OrElse exportExcel Then
                ' French shows day.month.year and English month/day/year.
                debut.CustomFormat = L("dd.MM.yyyy", "MM/dd/yyyy")
                fin.CustomFormat = L("dd.MM.yyyy", "MM/dd/yyyy")
            End If

            debut.Width = If(creationPdf OrElse exportExcel, 155, 125)
            ' The default range runs from January 1 of the current year to today; values are set
            ' before the ValueChanged handlers so no refresh fires yet.
            debut.Value = New Date(DateTime.Today.Year, 1, 1)
            fin.Width = If(creationPdf OrElse exportExcel, 155, 125)
            fin.Value = DateTime.Today
            AddHandler debut.ValueChanged, Sub(s, e) Actualiser()
            AddHandler fin.ValueChanged, Sub(s, e) Actualiser()

            If creationPdf OrElse exportExcel Then filtres.Controls.Add(New Label With {.Text = L("Du :", "From:"), .AutoSize = True, .Margin = New Padding(8, 12, 4, 0)})
            filtres.Controls.Add(debut)

            If creationPdf OrElse exportExcel Then filtres.Controls.Add(New Label With {.Text = L("Au :", "To:"), .AutoSize = True, .Margin = New Padding(8, 12, 4, 0)})
            filtres.Controls.Add(fin)
        ElseIf Me.rubrique.Titre = "Importer des données" Then
            filtres.Controls.Add(New Label With {.Text = L("Destination :", "Destination:"), .AutoSize = True, .Margin = New Padding(4, 12, 7, 0), .Font = New Font("Segoe UI", 10, FontStyle.Bold)})
            sourceRapport.DropDownStyle = ComboBoxStyle.DropDownList
            sourceRapport.Width = 300

            ' Only four known source names are translated; any other name is shown unchanged in
            ' both languages.
            For Each source In SourcesImportables()
                Dim libelle = source
                Select Case source
                    Case "Bénéficiaires"
                        libelle = L(source, "Payees")
                    Case "Toutes mes factures"
                        libelle = L(source, "All my bills")
                    Case "Tous mes revenus"
                        libelle = L(source, "All my income")
                    Case "Catégories"
                        libelle = L(source, "Categories")
                End Select
                sourceRapport.Items.Add(libelle)
            Next

            sourceRapport.SelectedIndex = 0
            ' Computed once here because the handler below only runs on later selection changes.
            importDestination = DestinationImport()
            ' Changing destination drops the loaded file and rows, so rows parsed for one
            ' destination are never kept under another.
            AddHandler sourceRapport.SelectedIndexChanged, Sub(s, e)
                                                              importDestination = DestinationImport()
                                                              importLignes.Clear()
                                                              fichierImport = ""
                                                              Actualiser()
                                                          End Sub
            filtres.Controls.Add(sourceRapport)
            fichierImportAffiche.AutoSize = False
            fichierImportAffiche.Size = New Size(550, 38)
            fichierImportAffiche.TextAlign = ContentAlignment.MiddleLeft
            fichierImportAffiche.ForeColor = Color.FromArgb(57, 71, 93)
            fichierImportAffiche.Margin = New Padding(13, 2, 0, 0)
            fichierImportAffiche.AutoEllipsis = True
            filtres.Controls.Add(fichierImportAffiche)
        End If

        tableau.Dock = DockStyle.Fill
        tableau.ReadOnly = True
        tableau.AllowUserToAddRows = False
        tableau.AllowUserToDeleteRows = False
        tableau.MultiSelect = False
        tableau.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        tableau.RowHeadersVisible = False
        tableau.BackgroundColor = Color.White
        tableau.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        ' Screen-specific grid settings come after this call, so they are applied last.
        AgencementGrilles.Installer(tableau, False)
        ' Import, archive, PDF and Excel grids switch off fill-width columns and let wrapped
        ' header text set the header height.
        If importationDonnees Then
            tableau.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
            tableau.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
            tableau.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.True
        End If

        If archivesAnnuelles Then
            tableau.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
            tableau.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
            tableau.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.True
        End If

        If creationPdf OrElse exportExcel Then
            tableau.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
            tableau.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
            tableau.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.True
        End If

        ' A fixed 45-pixel header height is set on every screen except PDF and Excel.
        If Not creationPdf AndAlso Not exportExcel Then tableau.ColumnHeadersHeight = 45
        tableau.EnableHeadersVisualStyles = False
        tableau.ColumnHeadersDefaultCellStyle.BackColor = bleu
        tableau.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        tableau.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 9.5F, FontStyle.Bold)
        tableau.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(241, 247, 255)
        ' Double-clicking a row opens the selection only on personal documents, archives and the
        ' default screens.
        If Not creationPdf AndAlso Not exportExcel AndAlso Not importationDonnees Then AddHandler tableau.CellDoubleClick, Sub(s, e) OuvrirSelection()

        ' Each recognised screen builds its own indicator table and places it in row 2, matching
        ' the extra row added above.
        If documentsPersonnels Then
            InitialiserIndicateursDocuments()
            miseEnPage.Controls.Add(indicateursDocuments, 0, 2)
        ElseIf creationPdf Then
            InitialiserIndicateursPdf()
            miseEnPage.Controls.Add(indicateursPdf, 0, 2)
        ElseIf exportExcel Then
            InitialiserIndicateursExcel()
            miseEnPage.Controls.Add(indicateursExcel, 0, 2)
        ElseIf importationDonnees Then
            InitialiserIndicateursImport()
            miseEnPage.Controls.Add(indicateursImport, 0, 2)
        ElseIf archivesAnnuelles Then
            InitialiserIndicateursArchives()
            miseEnPage.Controls.Add(indicateursArchives, 0, 2)
        End If

        ' Row index mirrors the row count chosen above: 3 with an indicator strip, 2 without.
        miseEnPage.Controls.Add(tableau, 0, If(documentsPersonnels OrElse creationPdf OrElse exportExcel OrElse importationDonnees OrElse archivesAnnuelles, 3, 2))
        statut.Dock = DockStyle.Fill
        statut.TextAlign = ContentAlignment.MiddleLeft
        statut.ForeColor = Color.FromArgb(57, 71, 93)
        miseEnPage.Controls.Add(statut, 0, If(documentsPersonnels OrElse creationPdf OrElse exportExcel OrElse importationDonnees OrElse archivesAnnuelles, 4, 3))

        ' Buttons are built before the first refresh so the command row is filled when Actualiser
        ' runs.
        InitialiserBoutons()
        ' This is the only refresh during construction, because every earlier default was set
        ' before its change handler was attached.
        Actualiser()
    End Sub

    ''' <summary>
    ''' Returns the English text when anglais is true, otherwise the French one; the caller always
    ''' supplies both.
    ''' </summary>
    Private Function L(fr As String, en As String) As String
        Return If(anglais, en, fr)
    End Function

    ''' <summary>
    ''' Builds one fixed-height button and appends it to the command row, so buttons appear in the
    ''' order this is called. A secondary button inverts the colours: white fill with blue text.
    ''' </summary>
    Private Sub ActionBouton(fr As String, en As String, operation As Action, Optional secondaire As Boolean = False)
        Dim texte = L(fr, en)
        Dim bouton As New Button() With {
            .Text = texte,
            .Height = 48,
            .AutoSize = False,
            .Font = New Font("Segoe UI", 10, FontStyle.Bold),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = If(secondaire, Color.White, bleu),
            .ForeColor = If(secondaire, bleu, Color.White),
            .Margin = New Padding(0, 1, 10, 5),
            .Cursor = Cursors.Hand,
            .TextAlign = ContentAlignment.MiddleCenter
        }
        ' Width is the measured text plus 65, never below 155: text measuring 100 pixels gives
        ' 165, and 60 pixels gives 155.
        bouton.Width = Math.Max(155, TextRenderer.MeasureText(texte, bouton.Font).Width + 65)
        bouton.FlatAppearance.BorderColor = bleu
        bouton.FlatAppearance.BorderSize = 1
        ' The lambda ignores sender and event arguments and just runs the given action on each
        ' click.
        AddHandler bouton.Click, Sub(s, e) operation()
        commandes.Controls.Add(bouton)
    End Sub
End Class
