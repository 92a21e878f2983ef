' Builds the preview dialogs and the indicator cards of the documents panel: a modal grid of the
' rows prepared for import, a modal grid of the rows an Excel/CSV export would write, and three
' rows of four counter cards for documents, PDF export and Excel export. Both previews call
' Actualiser first so that tableau's DataSource matches the current filters, then show a copy of
' that DataTable in their own grid. The Initialiser methods only lay out and style label fields
' declared elsewhere in the class, and later code such as ActualiserIndicateursExcel rewrites just
' their Text. The Excel preview and the Excel help act only when the current section title is
' "Exporter vers Excel".
Imports System.Globalization
Imports System.IO

Partial Public NotInheritable Class PanneauDocuments
    Inherits UserControl

    ''' <summary>
    ''' Shows the pending import rows in a read-only modal window; nothing is written here, the
    ''' dialog only offers Close.
    ''' </summary>
    Private Sub AfficherApercuImport()
        ' With no loaded import rows there is nothing to preview, so control goes to
        ' VerifierImport instead and no window opens.
        If importLignes.Count = 0 Then
            VerifierImport()
            Return
        End If
        ' Actualiser rebuilds tableau.DataSource, and the DataTable read on the next line comes
        ' from it, so this call must come first.
        Actualiser()
        Dim dt = TryCast(tableau.DataSource, DataTable)
        ' If the panel grid is bound to anything other than a DataTable, TryCast gives Nothing and
        ' the method returns without any message.
        If dt Is Nothing Then Return

        ' The Using block disposes the window and its child controls once the modal ShowDialog
        ' returns.
        Using fenetre As New Form With {
            .Text = L("Prévisualisation de l’import", "Import preview"),
            .StartPosition = FormStartPosition.CenterParent,
            .BackColor = Color.White
        }
            fenetre.AutoScaleMode = AutoScaleMode.Dpi
            fenetre.Font = New Font("Segoe UI", 10)
            Dim ecran = Screen.FromControl(Me).WorkingArea
            ' The size follows the screen minus a 100 px margin, clamped to 780–1440 by 550–820; a
            ' 1920 by 1040 working area gives 1440 by 820, while an 800 by 600 area still gets 780
            ' by 550.
            fenetre.Size = New Size(Math.Min(1440, Math.Max(780, ecran.Width - 100)), Math.Min(820, Math.Max(550, ecran.Height - 100)))
            ' Because the size above is never below 780 by 550, this minimum always resolves to
            ' exactly 780 by 550.
            fenetre.MinimumSize = New Size(Math.Min(780, fenetre.Width), Math.Min(550, fenetre.Height))

            ' Three rows: a fixed 78 px header, the grid taking all remaining height, and a fixed
            ' 63 px button bar.
            Dim layout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .RowCount = 3, .ColumnCount = 1, .Padding = New Padding(16, 13, 16, 12)}
            layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 78))
            layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 63))
            fenetre.Controls.Add(layout)

            Dim titre As New Label With {.Dock = DockStyle.Fill}
            ' The count shown is importLignes.Count, the total of loaded rows, not the number of
            ' rows in the grid below.
            titre.Text = L("APERÇU AVANT IMPORT — ", "PREVIEW BEFORE IMPORT — ") & Convert.ToString(sourceRapport.SelectedItem) & Environment.NewLine & L("100 premières lignes maximum sur ", "Up to 100 first rows out of ") & importLignes.Count.ToString() & L(" — aucune écriture avant confirmation", " — no records saved before confirmation")
            titre.Font = New Font("Segoe UI", 10.6F, FontStyle.Bold)
            titre.ForeColor = Color.FromArgb(25, 75, 132)
            titre.BackColor = Color.FromArgb(241, 247, 255)
            titre.Padding = New Padding(13, 7, 13, 7)
            titre.TextAlign = ContentAlignment.MiddleLeft
            layout.Controls.Add(titre, 0, 0)

            Dim grille As New DataGridView With {
                .Dock = DockStyle.Fill,
                .ReadOnly = True,
                .AllowUserToAddRows = False,
                .AllowUserToDeleteRows = False,
                .RowHeadersVisible = False,
                .MultiSelect = False,
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None,
                .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize,
                .EnableHeadersVisualStyles = False,
                .BackgroundColor = Color.White,
                .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            }
            grille.ColumnHeadersDefaultCellStyle.BackColor = bleu
            grille.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
            grille.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 9.5F, FontStyle.Bold)
            ' A copy is bound so the dialog grid gets its own table and the panel's DataSource
            ' stays untouched by the dialog.
            grille.DataSource = dt.Copy()
            For Each colonne As DataGridViewColumn In grille.Columns
                ' Columns exist here because binding the DataSource generated them; a header
                ' longer than 22 characters gets 240 px, so a 30-character header is 240 wide and
                ' a 10-character one 175.
                colonne.Width = If(colonne.HeaderText.Length > 22, 240, 175)
            Next
            layout.Controls.Add(grille, 0, 1)

            Dim boutons As New FlowLayoutPanel With {
                .Dock = DockStyle.Fill,
                .FlowDirection = FlowDirection.RightToLeft,
                .WrapContents = False,
                .Padding = New Padding(0, 8, 8, 0)
            }
            ' Setting DialogResult closes the modal window on click without a Click handler.
            Dim fermer As New Button With {.Text = L("Fermer", "Close"), .Width = 170, .Height = 44, .DialogResult = DialogResult.OK}
            fermer.Font = New Font("Segoe UI", 10, FontStyle.Bold)
            boutons.Controls.Add(fermer)
            layout.Controls.Add(boutons, 0, 2)
            ' AcceptButton lets Enter close the preview as well.
            fenetre.AcceptButton = fermer
            ' FindForm supplies the owner so the dialog centres on the hosting form and blocks it
            ' until closed.
            fenetre.ShowDialog(FindForm())
        End Using
    End Sub


    ''' <summary>
    ''' Lays out four equal 25 % cards, each with a title row above a large value label.
    ''' </summary>
    Private Sub InitialiserIndicateursDocuments()
        indicateursDocuments.Dock = DockStyle.Fill
        indicateursDocuments.ColumnCount = 4
        indicateursDocuments.RowCount = 1
        indicateursDocuments.Padding = New Padding(0, 2, 0, 4)
        For i = 0 To 3 : indicateursDocuments.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25)) : Next
        indicateursDocuments.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        Dim titres = {
            L("DOCUMENTS CLASSÉS", "DOCUMENT RECORDS"),
            L("FICHIERS PRÉSENTS", "FILES AVAILABLE"),
            L("FICHIERS MANQUANTS", "FILES MISSING"),
            L("DOCUMENTS" & Environment.NewLine & "CETTE ANNÉE", "DOCUMENTS" & Environment.NewLine & "THIS YEAR")
        }
        ' The order here must match titres index by index, since card i pairs titres(i) with
        ' contenus(i).
        Dim contenus = {lblTotalDocuments, lblDocumentsDisponibles, lblDocumentsManquants, lblDocumentsAnnee}
        For i = 0 To 3
            Dim carte As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2, .BackColor = Color.FromArgb(241, 247, 255), .CellBorderStyle = TableLayoutPanelCellBorderStyle.Single, .Margin = New Padding(2, 2, 9, 2), .Padding = New Padding(12, 4, 10, 4)}
            carte.RowStyles.Add(New RowStyle(SizeType.Percent, 57))
            carte.RowStyles.Add(New RowStyle(SizeType.Percent, 43))
            carte.Controls.Add(New Label With {.Text = titres(i), .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 10.2F, FontStyle.Bold), .ForeColor = Color.FromArgb(12, 73, 134), .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = False, .Margin = Padding.Empty}, 0, 0)
            contenus(i).Dock = DockStyle.Fill
            contenus(i).Font = New Font("Segoe UI", 16.0F, FontStyle.Bold)
            contenus(i).ForeColor = bleu
            contenus(i).TextAlign = ContentAlignment.MiddleLeft
            contenus(i).Margin = Padding.Empty
            ' "0" is only a starting value until other code writes the real counts into these
            ' labels.
            contenus(i).Text = "0"
            carte.Controls.Add(contenus(i), 0, 1)
            indicateursDocuments.Controls.Add(carte, i, 0)
        Next
    End Sub

    ''' <summary>
    ''' Same card pattern as the document indicators, for the PDF export view, with its own paddings
    ''' and a 52/48 split between title and value rows.
    ''' </summary>
    Private Sub InitialiserIndicateursPdf()
        indicateursPdf.Dock = DockStyle.Fill
        indicateursPdf.ColumnCount = 4
        indicateursPdf.RowCount = 1
        indicateursPdf.Padding = New Padding(0, 3, 0, 7)
        indicateursPdf.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        For i = 0 To 3 : indicateursPdf.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25)) : Next
        Dim titres = {L("LIGNES À EXPORTER", "ROWS TO EXPORT"), L("DATE DE DÉBUT", "START DATE"), L("DATE DE FIN", "END DATE"), L("PDF ARCHIVÉS", "ARCHIVED PDFS")}
        Dim valeurs = {lblLignesPdf, lblDebutPdf, lblFinPdf, lblArchivesPdf}
        For i = 0 To 3
            Dim carte As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2, .BackColor = Color.FromArgb(241, 247, 255), .CellBorderStyle = TableLayoutPanelCellBorderStyle.Single, .Margin = New Padding(2, 2, 9, 2), .Padding = New Padding(12, 8, 10, 7)}
            carte.RowStyles.Add(New RowStyle(SizeType.Percent, 52))
            carte.RowStyles.Add(New RowStyle(SizeType.Percent, 48))
            carte.Controls.Add(New Label With {.Text = titres(i), .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 10.2F, FontStyle.Bold), .ForeColor = Color.FromArgb(12, 73, 134), .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = False, .Margin = Padding.Empty}, 0, 0)
            valeurs(i).Dock = DockStyle.Fill
            valeurs(i).Font = New Font("Segoe UI", 15.5F, FontStyle.Bold)
            valeurs(i).ForeColor = bleu
            valeurs(i).TextAlign = ContentAlignment.MiddleLeft
            valeurs(i).Margin = Padding.Empty
            ' An em dash marks "not yet computed", unlike the document cards which start at "0".
            valeurs(i).Text = "—"
            carte.Controls.Add(valeurs(i), 0, 1)
            indicateursPdf.Controls.Add(carte, i, 0)
        Next
    End Sub

    ''' <summary>
    ''' Excel counterpart of the PDF cards; ActualiserIndicateursExcel later fills the four labels
    ''' styled here.
    ''' </summary>
    Private Sub InitialiserIndicateursExcel()
        indicateursExcel.Dock = DockStyle.Fill
        indicateursExcel.ColumnCount = 4
        indicateursExcel.RowCount = 1
        indicateursExcel.Padding = New Padding(0, 3, 0, 7)
        indicateursExcel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        For i = 0 To 3 : indicateursExcel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25)) : Next
        Dim titres = {L("LIGNES À EXPORTER", "ROWS TO EXPORT"), L("DATE DE DÉBUT", "START DATE"), L("DATE DE FIN", "END DATE"), L("CLASSEURS EXCEL ARCHIVÉS", "ARCHIVED EXCEL FILES")}
        Dim valeurs = {lblLignesExcel, lblDebutExcel, lblFinExcel, lblArchivesExcel}
        For i = 0 To 3
            Dim carte As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2, .BackColor = Color.FromArgb(241, 247, 255), .CellBorderStyle = TableLayoutPanelCellBorderStyle.Single, .Margin = New Padding(2, 2, 9, 2), .Padding = New Padding(12, 7, 10, 6)}
            carte.RowStyles.Add(New RowStyle(SizeType.Percent, 53))
            carte.RowStyles.Add(New RowStyle(SizeType.Percent, 47))
            carte.Controls.Add(New Label With {.Text = titres(i), .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold), .ForeColor = Color.FromArgb(12, 73, 134), .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = False, .Margin = Padding.Empty}, 0, 0)
            valeurs(i).Dock = DockStyle.Fill
            valeurs(i).Font = New Font("Segoe UI", 15.0F, FontStyle.Bold)
            valeurs(i).ForeColor = bleu
            valeurs(i).TextAlign = ContentAlignment.MiddleLeft
            valeurs(i).Margin = Padding.Empty
            valeurs(i).Text = "—"
            carte.Controls.Add(valeurs(i), 0, 1)
            indicateursExcel.Controls.Add(carte, i, 0)
        Next
    End Sub

    ''' <summary>
    ''' Refreshes the four Excel cards: the row count passed in, the two period bounds, and the
    ''' number of archived reports of type XLSX.
    ''' </summary>
    Private Sub ActualiserIndicateursExcel(ByVal nombreLignes As Integer)
        ' N0 adds the current culture's digit grouping with no decimals, so 12345 displays as
        ' "12,345" under an English culture.
        lblLignesExcel.Text = nombreLignes.ToString("N0", CultureInfo.CurrentCulture)
        ' L picks a day-first pattern in French and a month-first pattern in English for the same
        ' date.
        lblDebutExcel.Text = debut.Value.ToString(L("dd.MM.yyyy", "MM/dd/yyyy"))
        lblFinExcel.Text = fin.Value.ToString(L("dd.MM.yyyy", "MM/dd/yyyy"))
        Dim archives = 0
        ' Every call walks all records of "Rapports générés", so its cost grows with the archive.
        For Each archive In depot.Lire("Rapports générés")
            ' Only records whose "Type de document" equals XLSX, ignoring case, are counted;
            ' records of any other type are not.
            If String.Equals(Valeur(archive.Valeurs, "Type de document"), "XLSX", StringComparison.OrdinalIgnoreCase) Then archives += 1
        Next
        lblArchivesExcel.Text = archives.ToString("N0", CultureInfo.CurrentCulture)
    End Sub

    ''' <summary>
    ''' Applies to the panel grid the same column rules as the Excel preview so both grids look
    ''' alike.
    ''' </summary>
    Private Sub AjusterColonnesExcel()
        For Each colonne As DataGridViewColumn In tableau.Columns
            ' Headers over 24 characters get 265 px, others 185, and no column shrinks below 130.
            colonne.Width = If(colonne.HeaderText.Length > 24, 265, 185)
            colonne.MinimumWidth = 130
            colonne.HeaderCell.Style.WrapMode = DataGridViewTriState.True
            ' Sorting is turned off so the grid keeps the row order produced by its data source.
            colonne.SortMode = DataGridViewColumnSortMode.NotSortable
        Next
        ' Header height is recomputed after wrapping is enabled so long wrapped titles are not cut
        ' off.
        tableau.AutoResizeColumnHeadersHeight()
    End Sub

    ''' <summary>
    ''' Shows, read-only, the rows the Excel/CSV export would contain with the current period and
    ''' search.
    ''' </summary>
    Private Sub PrevisualiserExcel()
        ' Outside the Excel section this is treated as a programming error and throws rather than
        ' showing a message.
        If rubrique.Titre <> "Exporter vers Excel" Then Throw New InvalidOperationException(L("Cette prévisualisation est réservée à l'export Excel / CSV.", "This preview is available from Excel / CSV export only."))
        ' Only the date parts are compared, so times of day are ignored and equal start and end
        ' dates are accepted.
        If debut.Value.Date > fin.Value.Date Then
            MessageBox.Show(L("La date de début doit précéder la date de fin.", "Start date must be before or equal to end date."), L("Période invalide", "Invalid date range"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Actualiser()
        Dim dt = TryCast(tableau.DataSource, DataTable)
        ' Unlike the import preview, a grid not bound to a DataTable here raises an exception.
        If dt Is Nothing Then Throw New InvalidOperationException(L("Impossible de lire les lignes du tableau.", "Unable to read the rows in the table."))
        ' The copy is what the dialog grid binds to, and its row count drives the header text.
        Dim lignes = dt.Copy()

        Using fenetre As New Form With {.Text = L("Prévisualisation Excel / CSV — V86.71", "Excel / CSV preview — V86.71"), .StartPosition = FormStartPosition.CenterParent}
            fenetre.AutoScaleMode = AutoScaleMode.Dpi
            fenetre.Font = New Font("Segoe UI", 10)
            fenetre.BackColor = Color.White
            Dim ecran = Screen.FromControl(Me).WorkingArea
            ' Same screen-based sizing with a 90 px margin and 700–1420 by 500–820 bounds; a 1366
            ' by 728 working area gives 1276 by 638.
            fenetre.Size = New Size(Math.Min(1420, Math.Max(700, ecran.Width - 90)), Math.Min(820, Math.Max(500, ecran.Height - 90)))
            ' The minimum never exceeds the chosen size: at the 700 px lower bound the minimum
            ' width is 700, otherwise it is 740.
            fenetre.MinimumSize = New Size(Math.Min(740, fenetre.Width), Math.Min(510, fenetre.Height))

            Dim layout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .Padding = New Padding(16, 14, 16, 12)}
            layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 98))
            layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 65))
            fenetre.Controls.Add(layout)

            Dim typeRapport = Convert.ToString(sourceRapport.SelectedItem)
            Dim enteteZone = New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2, .BackColor = Color.FromArgb(241, 247, 255), .Padding = New Padding(14, 8, 14, 7)}
            enteteZone.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
            enteteZone.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
            ' The period uses the same language-dependent date pattern as the Excel cards.
            Dim filtre = L("Du ", "From ") & debut.Value.ToString(L("dd.MM.yyyy", "MM/dd/yyyy")) & L(" au ", " to ") & fin.Value.ToString(L("dd.MM.yyyy", "MM/dd/yyyy"))
            Dim mot = recherche.Text.Trim()
            ' The search term is added only when it is non-blank after trimming.
            If mot.Length > 0 Then filtre &= L("  •  Recherche : ", "  •  Search: ") & mot
            ' An empty result still opens the dialog; the header just tells the user to adjust the
            ' filters.
            If lignes.Rows.Count = 0 Then filtre &= L("  •  Aucune ligne correspondante : adaptez vos filtres avant d'exporter.", "  •  No matching rows: adjust filters before exporting.")

            enteteZone.Controls.Add(New Label With {.Dock = DockStyle.Fill, .AutoSize = False, .Text = L("Aperçu des lignes à exporter : ", "Preview of rows to export: ") & lignes.Rows.Count.ToString("N0", CultureInfo.CurrentCulture) & " — " & typeRapport, .Font = New Font("Segoe UI", 11.0F, FontStyle.Bold), .ForeColor = Color.FromArgb(25, 75, 132), .TextAlign = ContentAlignment.MiddleLeft}, 0, 0)
            enteteZone.Controls.Add(New Label With {.Dock = DockStyle.Fill, .AutoSize = False, .Text = filtre, .Font = New Font("Segoe UI", 9.5F), .ForeColor = Color.FromArgb(57, 71, 93), .TextAlign = ContentAlignment.MiddleLeft}, 0, 1)
            layout.Controls.Add(enteteZone, 0, 0)

            Dim grille As New DataGridView With {
                .Dock = DockStyle.Fill,
                .ReadOnly = True,
                .AllowUserToAddRows = False,
                .AllowUserToDeleteRows = False,
                .RowHeadersVisible = False,
                .MultiSelect = False,
                .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None,
                .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize,
                .EnableHeadersVisualStyles = False,
                .BackgroundColor = Color.White
            }
            grille.ColumnHeadersDefaultCellStyle.BackColor = bleu
            grille.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
            grille.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 9.5F, FontStyle.Bold)
            grille.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.True
            grille.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(241, 247, 255)
            layout.Controls.Add(grille, 0, 1)
            ' Binding after the grid is placed generates the columns that the following loop then
            ' sizes.
            grille.DataSource = lignes
            For Each colonne As DataGridViewColumn In grille.Columns
                colonne.Width = If(colonne.HeaderText.Length > 24, 265, 185)
                colonne.MinimumWidth = 130
                colonne.SortMode = DataGridViewColumnSortMode.NotSortable
                colonne.HeaderCell.Style.WrapMode = DataGridViewTriState.True
            Next
            ' Run after the per-column wrap settings so the header row grows to fit wrapped
            ' titles.
            grille.AutoResizeColumnHeadersHeight()

            Dim boutons As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False, .Padding = New Padding(0, 9, 8, 0)}
            Dim fermer As New Button With {.Text = L("Fermer", "Close"), .Width = 180, .Height = 44, .DialogResult = DialogResult.OK}
            fermer.Font = New Font("Segoe UI", 10, FontStyle.Bold)
            fermer.FlatStyle = FlatStyle.Flat
            fermer.ForeColor = bleu
            fermer.BackColor = Color.White
            fermer.FlatAppearance.BorderColor = bleu
            boutons.Controls.Add(fermer)
            layout.Controls.Add(boutons, 0, 2)
            fenetre.AcceptButton = fermer
            fenetre.ShowDialog(FindForm())
        End Using
    End Sub


    ''' <summary>
    ''' The help window opens only in the Excel section, in English when anglais is set and in
    ''' French otherwise; elsewhere the call does nothing.
    ''' </summary>
    Private Sub OuvrirAideExcel()
        If rubrique.Titre = "Exporter vers Excel" Then
            Using aide As New CentreAide(If(anglais, "en", "fr"), "Exporter vers Excel", False)
                aide.ShowDialog(FindForm())
            End Using
        End If
    End Sub

    Private Sub OuvrirDernierExcel()
        ' Both checks are needed: fichierRecent may never have been set, or the file may have been
        ' moved or deleted since it was created.
        If String.IsNullOrWhiteSpace(fichierRecent) OrElse Not File.Exists(fichierRecent) Then
            MessageBox.Show(L("Aucun fichier n'a encore été créé pendant cette session. Créez d'abord un fichier Excel ou CSV.", "No file has been created during this session. Create an Excel or CSV file first."), "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Opening is delegated to OuvrirFichier once the file is known to exist on disk.
        OuvrirFichier(fichierRecent)
    End Sub

End Class
