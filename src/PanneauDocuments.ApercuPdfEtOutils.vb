' Previews PDF data, opens help, exports the document list and provides the small parsing and
' filtering helpers the panel uses. PrevisualiserPdf turns the column names and rows from
' DonneesRapport into a DataTable and shows it in a modal, read-only grid; it creates no file.
' ActualiserTypesDocuments rebuilds the type filter from the loaded records and keeps
' actualisationTypesDocuments True while it does so. The entry points return at once unless
' rubrique.Titre equals the exact French section title. The helpers read panel controls
' (recherche, annee, sourceRapport) directly, so their results depend on the current UI state.
Imports System.Globalization

Partial Public NotInheritable Class PanneauDocuments
    Inherits UserControl

#Region "Export, import et aide"

    Private Sub PrevisualiserPdf()
        If rubrique.Titre <> "Créer un PDF" Then
            Return
        End If

        ' Only the date parts are compared, so times are ignored and a start equal to the end is
        ' accepted.
        If debut.Value.Date > fin.Value.Date Then
            MessageBox.Show(L("La date de début doit précéder la date de fin.",
                              "Start date must be before or equal to end date."),
                            L("Période invalide", "Invalid date range"),
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning)
            Return
        End If

        ' Item1 holds the column names and Item2 the rows, each passed in column order;
        ' DataColumnCollection.Add raises DuplicateNameException on a repeated name, and Rows.Add
        ' fails if a row has more values than there are columns.
        Dim donnees = DonneesRapport()
        Dim tableauDonnees As New DataTable()
        For Each colonne In donnees.Item1
            tableauDonnees.Columns.Add(colonne)
        Next
        For Each ligne In donnees.Item2
            tableauDonnees.Rows.Add(ligne.Cast(Of Object)().ToArray())
        Next

        Using apercu As New Form()
            apercu.Text = L("Prévisualisation PDF — V86.74",
                            "PDF preview — V86.74")
            apercu.StartPosition = FormStartPosition.CenterParent
            apercu.AutoScaleMode = AutoScaleMode.Dpi
            apercu.Font = New Font("Segoe UI", 10.0F)
            apercu.BackColor = Color.White

            ' The width is the working area minus 90, kept between 760 and 1420; for example a
            ' 1366-wide area gives 1276 and a 1920-wide one gives 1420. The minimum size is capped
            ' at the chosen size so it can never be larger than the window.
            Dim zoneEcran = Screen.FromControl(Me).WorkingArea
            apercu.Size = New Size(
                Math.Min(1420, Math.Max(760, zoneEcran.Width - 90)),
                Math.Min(820, Math.Max(540, zoneEcran.Height - 90)))
            apercu.MinimumSize = New Size(
                Math.Min(780, apercu.Width),
                Math.Min(530, apercu.Height))

            Dim principal As New TableLayoutPanel With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 1,
                .RowCount = 3,
                .Padding = New Padding(16, 14, 16, 12)
            }
            ' The layout has a 104-pixel summary band and a 64-pixel button bar, and the grid
            ' takes whatever height is left.
            principal.RowStyles.Add(New RowStyle(SizeType.Absolute, 104))
            principal.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            principal.RowStyles.Add(New RowStyle(SizeType.Absolute, 64))
            apercu.Controls.Add(principal)

            Dim [resume] As New TableLayoutPanel With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 1,
                .RowCount = 2,
                .BackColor = Color.FromArgb(241, 247, 255),
                .Padding = New Padding(14, 8, 14, 8)
            }
            [resume].RowStyles.Add(New RowStyle(SizeType.Percent, 50))
            [resume].RowStyles.Add(New RowStyle(SizeType.Percent, 50))

            Dim sourceSelectionnee = Convert.ToString(sourceRapport.SelectedItem)
            ' L chooses the date format with the language: day.month.year in French and
            ' month/day/year in English, the same formats used by ActualiserIndicateursPdf.
            Dim sousTitre = L("Du ", "From ") & debut.Value.ToString(L("dd.MM.yyyy", "MM/dd/yyyy")) &
                            L(" au ", " to ") & fin.Value.ToString(L("dd.MM.yyyy", "MM/dd/yyyy"))
            Dim texteRecherche = recherche.Text.Trim()
            If texteRecherche.Length > 0 Then
                sousTitre &= L("  •  Recherche : ", "  •  Search: ") & texteRecherche
            End If
            ' An empty result still opens the preview, and the subtitle tells the user that no
            ' rows match.
            If tableauDonnees.Rows.Count = 0 Then
                sousTitre &= L("  •  Aucune ligne à exporter avec ces critères.",
                               "  •  No rows to export using these criteria.")
            End If

            [resume].Controls.Add(New Label With {
                .Dock = DockStyle.Fill,
                .AutoSize = False,
                .Text = L("Données du futur PDF : ", "Data for the future PDF: ") &
                        tableauDonnees.Rows.Count.ToString("N0",
                            CultureInfo.CurrentCulture) &
                        L(" ligne(s) — ", " row(s) — ") &
                        sourceSelectionnee,
                .Font = New Font("Segoe UI", 11.0F, FontStyle.Bold),
                .ForeColor = Color.FromArgb(25, 75, 132),
                .TextAlign = ContentAlignment.MiddleLeft
            }, 0, 0)

            [resume].Controls.Add(New Label With {
                .Dock = DockStyle.Fill,
                .AutoSize = False,
                .Text = sousTitre,
                .Font = New Font("Segoe UI", 9.5F),
                .ForeColor = Color.FromArgb(57, 71, 93),
                .TextAlign = ContentAlignment.MiddleLeft
            }, 0, 1)
            principal.Controls.Add([resume], 0, 0)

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
            grille.ColumnHeadersDefaultCellStyle.Font =
                New Font("Segoe UI", 9.5F, FontStyle.Bold)
            grille.ColumnHeadersDefaultCellStyle.WrapMode =
                DataGridViewTriState.True
            grille.AlternatingRowsDefaultCellStyle.BackColor =
                Color.FromArgb(241, 247, 255)
            principal.Controls.Add(grille, 0, 1)
            ' The grid generates its columns when it is bound, so the sizing loop below must run
            ' after this assignment.
            grille.DataSource = tableauDonnees

            For Each colonne As DataGridViewColumn In grille.Columns
                With colonne
                    ' A header longer than 24 characters gets a 265-pixel column and any other
                    ' gets 185; a 30-character header gives 265. Sorting is turned off so rows
                    ' keep the order of the report.
                    .Width = If(.HeaderText.Length > 24, 265, 185)
                    .MinimumWidth = 130
                    .SortMode = DataGridViewColumnSortMode.NotSortable
                    .HeaderCell.Style.WrapMode = DataGridViewTriState.True
                End With
            Next
            ' Header heights are recalculated after widths change, because the wrapped headers may
            ' now need more lines.
            grille.AutoResizeColumnHeadersHeight()

            Dim actions As New FlowLayoutPanel With {
                .Dock = DockStyle.Fill,
                .FlowDirection = FlowDirection.RightToLeft,
                .WrapContents = False,
                .Padding = New Padding(0, 9, 8, 0)
            }
            Dim fermer As New Button() With {
                .Text = L("Fermer", "Close"),
                .Width = 180,
                .Height = 44,
                .DialogResult = DialogResult.OK,
                .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold),
                .FlatStyle = FlatStyle.Flat,
                .ForeColor = bleu,
                .BackColor = Color.White
            }
            fermer.FlatAppearance.BorderColor = bleu
            actions.Controls.Add(fermer)
            principal.Controls.Add(actions, 0, 2)

            apercu.AcceptButton = fermer
            ' Using disposes the form once ShowDialog returns; the panel's parent form owns the
            ' dialog.
            apercu.ShowDialog(FindForm())
        End Using
    End Sub

    Private Sub OuvrirAidePdf()
        If rubrique.Titre <> "Créer un PDF" Then
            Return
        End If

        ' The help centre receives a language code and the topic title, which is always the French
        ' title whatever the interface language.
        Using aide As New CentreAide(If(anglais, "en", "fr"), "Créer un PDF", False)
            aide.ShowDialog(FindForm())
        End Using
    End Sub

    ''' <summary>
    ''' Refreshes the PDF summary labels from the given row count, the two date pickers and a fresh
    ''' read of the "Rapports générés" store, where a report counts if its "Type de document" is
    ''' "PDF" in any letter case.
    ''' </summary>
    Private Sub ActualiserIndicateursPdf(ByVal nombreLignes As Integer)
        lblLignesPdf.Text = nombreLignes.ToString("N0", CultureInfo.CurrentCulture)
        lblDebutPdf.Text = debut.Value.ToString(L("dd.MM.yyyy", "MM/dd/yyyy"))
        lblFinPdf.Text = fin.Value.ToString(L("dd.MM.yyyy", "MM/dd/yyyy"))

        Dim nombreArchives As Integer = 0
        For Each rapportArchive In depot.Lire("Rapports générés")
            If String.Equals(Valeur(rapportArchive.Valeurs, "Type de document"), "PDF", StringComparison.OrdinalIgnoreCase) Then
                nombreArchives += 1
            End If
        Next
        lblArchivesPdf.Text = nombreArchives.ToString("N0", CultureInfo.CurrentCulture)
    End Sub

    ''' <summary>
    ''' Applies the same width rule as the preview to the main grid, except that long headers get
    ''' 260 pixels instead of 265.
    ''' </summary>
    Private Sub AjusterColonnesPdf()
        For Each colonne As DataGridViewColumn In tableau.Columns
            With colonne
                .Width = If(.HeaderText.Length > 24, 260, 185)
                .MinimumWidth = 130
                .HeaderCell.Style.WrapMode = DataGridViewTriState.True
                .SortMode = DataGridViewColumnSortMode.NotSortable
            End With
        Next
        tableau.AutoResizeColumnHeadersHeight()
    End Sub

    Private Sub OuvrirAideDocuments()
        If rubrique.Titre <> "Mes documents" Then
            Return
        End If

        Using aide As New CentreAide(If(anglais, "en", "fr"), "Mes documents", False)
            aide.ShowDialog(FindForm())
        End Using
    End Sub

    ''' <summary>
    ''' The exact formats are tried first with the invariant culture, so "2024-03-05" gives 5 March
    ''' and "03.05.2024" also gives 3 May by dd.MM.yyyy. The current culture is then tried, and text
    ''' that still fails gives Date.MinValue, which FiltresAnneeDate treats as having no date.
    ''' </summary>
    Private Shared Function DateDocument(ByVal texte As String) As Date
        Dim date_parsee As Date
        If Date.TryParseExact(If(texte, ""),
                              {"yyyy-MM-dd", "dd.MM.yyyy", "d.M.yyyy", "MM/dd/yyyy"},
                              CultureInfo.InvariantCulture,
                              DateTimeStyles.None,
                              date_parsee) Then
            Return date_parsee
        End If
        Return If(Date.TryParse(texte, CultureInfo.CurrentCulture, DateTimeStyles.None, date_parsee),
            date_parsee,
            Date.MinValue)
    End Function

    Private Function FichierDisponible(ByVal chemin As String) As Boolean
        Try
            ' A blank path is unavailable, and any exception from CheminComplet or File.Exists is
            ' also reported as unavailable instead of being passed on.
            Return Not String.IsNullOrWhiteSpace(chemin) AndAlso System.IO.File.Exists(CheminComplet(chemin))
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub ActualiserTypesDocuments(ByVal liste As List(Of FicheLocale))
        Dim typeSelectionne = Convert.ToString(filtreTypeDocument.SelectedItem)
        ' The flag stays True for the whole rebuild and is reset in Finally, even if filling the
        ' list fails.
        actualisationTypesDocuments = True
        Try
            filtreTypeDocument.BeginUpdate()
            filtreTypeDocument.Items.Clear()
            filtreTypeDocument.Items.Add(L("Tous les types", "All types"))

            ' Blank types are skipped; duplicates are removed ignoring case, which keeps the first
            ' spelling met, and the rest are sorted the same way after the "all types" entry at
            ' index 0.
            For Each typeDocument In liste _
                                   .Select(Function(f) Valeur(f.Valeurs, "Type de document")) _
                                   .Where(Function(v) Not String.IsNullOrWhiteSpace(v)) _
                                   .Distinct(StringComparer.CurrentCultureIgnoreCase) _
                                   .OrderBy(Function(v) v, StringComparer.CurrentCultureIgnoreCase)
                filtreTypeDocument.Items.Add(typeDocument)
            Next

            ' FindStringExact ignores case and returns -1 when the earlier choice no longer
            ' exists, in which case the filter falls back to index 0.
            Dim indexConserve = filtreTypeDocument.FindStringExact(typeSelectionne)
            filtreTypeDocument.SelectedIndex = If(indexConserve >= 0, indexConserve, 0)
        Finally
            filtreTypeDocument.EndUpdate()
            actualisationTypesDocuments = False
        End Try
    End Sub

    Private Sub ExporterListeDocuments(ByVal format As String)
        If rubrique.Titre <> "Mes documents" Then
            Return
        End If

        ' The export uses the table already bound to the grid, so it follows the filters currently
        ' applied and does not query again.
        Dim tableauDocuments = TryCast(tableau.DataSource, DataTable)
        If tableauDocuments Is Nothing Then
            Return
        End If

        Dim colonnes = New List(Of String) From {
            L("Date", "Date"),
            L("Document", "Document"),
            L("Type", "Type"),
            L("Référence", "Reference"),
            L("Fichier", "File"),
            L("État", "Status")
        }
        Dim lignes As New List(Of List(Of String))()
        ' Columns 1 to 6 of each row are taken and column 0 is skipped, so the bound table needs
        ' at least seven columns in the same order as the headers above.
        For Each ligne As DataRow In tableauDocuments.Rows
            lignes.Add(Enumerable.Range(1, 6).
                       Select(Function(indexColonne) Convert.ToString(ligne(indexColonne))).
                       ToList())
        Next

        Using dialogue As New SaveFileDialog()
            ' The format is used as given for the extension and uppercased only in the label;
            ' "xlsx" gives "XLSX files (*.xlsx)|*.xlsx". Any format other than exactly lowercase
            ' "pdf" goes to CreerExcel.
            dialogue.Filter = format.ToUpperInvariant() & " files (*." & format & ")|*." & format
            dialogue.FileName = "PaiementsPro_MesDocuments_" &
                DateTime.Today.ToString("yyyyMMdd") & "." & format
            If dialogue.ShowDialog(FindForm()) <> DialogResult.OK Then
                Return
            End If

            If format = "pdf" Then
                RapportsBureautiques.CreerPdf(dialogue.FileName, L("Mes documents", "My documents"), colonnes, lignes, anglais)
            Else
                RapportsBureautiques.CreerExcel(dialogue.FileName, L("Mes documents", "My documents"), colonnes, lignes, anglais)
            End If
            ' The path is kept in fichierRecent only after the export call has returned without an
            ' exception.
            fichierRecent = dialogue.FileName
            MessageBox.Show(L("Liste des documents exportée.", "Document list exported."),
                            "Paiements Pro",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Information)
        End Using
    End Sub

    ''' <summary>
    ''' Returns the trimmed value of the first key whose value is not empty. A value made only of
    ''' spaces still stops the search and becomes "" after trimming; a null dictionary or no match
    ''' also gives "".
    ''' </summary>
    Private Shared Function Valeur(ByVal values As Dictionary(Of String, String),
                                   ByVal ParamArray keys() As String) As String
        If values Is Nothing Then
            Return ""
        End If

        For Each cle In keys
            Dim texte As String = Nothing
            If values.TryGetValue(cle, texte) AndAlso Not String.IsNullOrEmpty(texte) Then
                Return texte.Trim()
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' A new list is built on each call, so a caller may change it without affecting later calls.
    ''' </summary>
    Private Shared Function SourcesDisponibles() As List(Of String)
        Return New List(Of String) From {
            "Toutes mes factures",
            "Factures à payer",
            "Paiements effectués",
            "Tous mes revenus",
            "Mes comptes",
            "Mon budget mensuel",
            "Budget annuel",
            "Mes documents",
            "Archives annuelles"
        }
    End Function

    Private Shared Function SourcesImportables() As List(Of String)
        Return New List(Of String) From {
            "Bénéficiaires",
            "Toutes mes factures",
            "Tous mes revenus",
            "Catégories"
        }
    End Function

    ''' <summary>
    ''' The selected index of sourceRapport is read as a position in SourcesImportables, so the
    ''' combo items must be in the same order; no selection or an index out of range gives "".
    ''' </summary>
    Private Function DestinationImport() As String
        Dim sources = SourcesImportables()
        If sourceRapport.SelectedIndex < 0 OrElse sourceRapport.SelectedIndex >= sources.Count Then
            Return ""
        End If
        Return sources(sourceRapport.SelectedIndex)
    End Function

    Private Function FiltresAnneeDate(ByVal dateValeur As String) As Boolean
        Dim dateLue As Date = DateDocument(dateValeur)
        ' A date that cannot be read is never excluded by the year filter.
        If dateLue = Date.MinValue Then
            Return True
        End If
        ' Index 0 or no selection means all years; otherwise the four-digit year is compared as
        ' text, so 2023 matches the item "2023".
        Return annee.SelectedIndex <= 0 OrElse
               dateLue.Year.ToString(CultureInfo.InvariantCulture) =
               Convert.ToString(annee.SelectedItem)
    End Function

    Private Function CorrespondRecherche(ByVal ParamArray textes() As String) As Boolean
        Dim critere = recherche.Text.Trim()
        ' An empty search matches everything. The texts are joined with spaces, so a term can span
        ' two fields: "r m" matches "Loyer" and "Mars" because the joined text is "Loyer Mars".
        Return critere.Length = 0 OrElse
               String.Join(" ", textes).IndexOf(critere, StringComparison.CurrentCultureIgnoreCase) >= 0
    End Function

#End Region

End Class
