' Exports the panel's grid to Excel or PDF, and shows a modal dialog listing the prepared PDFs in
' a Rapports\Ebanking folder next to the data store. Each PDF there becomes a PdfPrepareArchive.
' Its payment month is read from the file name, or taken from its creation month, and its type
' comes from the _Complet suffix. The dialog's year and month filters both test the creation date;
' a year change rescans the folder, while a month change only re-filters the loaded list. Opening
' a row finds the archive by file name and swaps the suffix to reach the e-banking or full PDF of
' the same preparation.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Partial Public NotInheritable Class PanneauFactures
    Inherits UserControl

    ''' <summary>
    ''' Holds one row's values with its Total and Reste amounts; in this file it appears only as the
    ''' Facture of a LignePaiementGroupe.
    ''' </summary>
    Private NotInheritable Class Ligne
        Public Property Source As String
        Public Property Id As Long
        Public Property Valeurs As Dictionary(Of String, String)
        Public Property Total As Decimal
        Public Property Reste As Decimal
    End Class

    ''' <summary>
    ''' Pairs a Ligne with a ComboBox, a NumericUpDown and a list of id and text pairs; Devise
    ''' starts as "CHF" unless it is set otherwise.
    ''' </summary>
    Private NotInheritable Class LignePaiementGroupe
        Public Property Facture As Ligne
        Public Property Compte As ComboBox
        Public Property Montant As NumericUpDown
        Public Property Devise As String = "CHF"
        Public Property Comptes As List(Of KeyValuePair(Of Long, String))
    End Class

    ''' <summary>
    ''' One PDF found by rafraichir: MoisPaiement is the "yyyy-MM" text that remplirHistorique sorts
    ''' on, TypeDocument is the text shown in the Type column, and EstComplet is True for names
    ''' ending in _Complet.pdf.
    ''' </summary>
    Private NotInheritable Class PdfPrepareArchive
        Public Property Chemin As String
        Public Property DateCreation As Date
        Public Property MoisPaiement As String
        Public Property TypeDocument As String
        Public Property EstComplet As Boolean
    End Class

    ''' <summary>
    ''' Exports only what the grid's DataTable holds, as text; nothing happens when the grid is not
    ''' bound to a DataTable or when the save dialog is cancelled. The excel flag picks the filter,
    ''' extension and writer together.
    ''' </summary>
    Private Sub Exporter(excel As Boolean)
        Dim table = TryCast(grille.DataSource, DataTable)
        If table IsNot Nothing Then
            ' Columns whose names start with "__" are left out, and each row's cells are built in
            ' this same column order, so every row lines up with the header list.
            Dim colonnes = table.Columns.Cast(Of DataColumn)().Where(Function(c) Not c.ColumnName.StartsWith("__", StringComparison.Ordinal)).Select(Function(c) c.ColumnName).ToList()
            Dim lignes As New List(Of List(Of String))()
            For Each ligneDonnee As DataRow In table.Rows
                lignes.Add(colonnes.Select(Function(c) TexteValeur(ligneDonnee(c))).ToList())
            Next
            Using dialogue As New SaveFileDialog()
                dialogue.Filter = If(excel, "Classeur Excel (*.xlsx)|*.xlsx", "Document PDF (*.pdf)|*.pdf")
                dialogue.DefaultExt = If(excel, "xlsx", "pdf")
                ' The suggested name is PaiementsPro_ followed by today's date as yyyyMMdd in the
                ' current culture, plus the chosen extension.
                dialogue.FileName = "PaiementsPro_" & DateTime.Today.ToString("yyyyMMdd") & If(excel, ".xlsx", ".pdf")
                ' FindForm makes the dialog modal to the panel's form; either writer receives the
                ' same title, columns, rows and language flag.
                If dialogue.ShowDialog(FindForm()) = DialogResult.OK Then
                    If excel Then
                        RapportsBureautiques.CreerExcel(dialogue.FileName, rubrique.Titre, colonnes, lignes, anglais)
                    Else
                        RapportsBureautiques.CreerPdf(dialogue.FileName, rubrique.Titre, colonnes, lignes, anglais)
                    End If
                End If
            End Using
        End If
    End Sub

    ''' <summary>
    ''' A cell's text; Nothing and DBNull give "".
    ''' </summary>
    Private Shared Function TexteValeur(valeur As Object) As String
        ' Numbers and dates are formatted with the current culture, so exported text follows the
        ' user's regional settings.
        Return Convert.ToString(valeur, CultureInfo.CurrentCulture)
    End Function

    Private Shared Function AfficherDateHeureRapide(d As Date) As String
        ' Invariant culture keeps the day.month.year layout and the 24-hour clock fixed, whatever
        ' the user's regional settings are.
        Return d.ToString("dd.MM.yyyy HH:mm", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' "2025-03" becomes "mars 2025" or "March 2025". Text that is not yyyy-MM is shown as it is.
    ''' </summary>
    Private Function AfficherMoisPaiement(mois As String) As String
        Dim periode As Date
        ' The exact format needs four year digits, a hyphen and two month digits; the anglais
        ' field then picks US English or Swiss French month names.
        If Not Date.TryParseExact(mois, "yyyy-MM", CultureInfo.InvariantCulture, DateTimeStyles.None, periode) Then Return mois
        Return periode.ToString("MMMM yyyy", If(anglais, CultureInfo.GetCultureInfo("en-US"), CultureInfo.GetCultureInfo("fr-CH")))
    End Function

    ''' <summary>
    ''' Reads the payment month, as "yyyy-MM", from the _YYYY_MM part of a prepared PDF's name,
    ''' with the same patterns as ListePdfPrepares. A month outside 1 to 12 gives False.
    ''' </summary>
    Private Shared Function TryParserMoisFichierPdf(chemin As String, annee As Integer, ByRef mois As String) As Boolean
        Dim nom = Path.GetFileName(chemin)
        ' The main pattern needs the name to end with _yyyy_MM, an optional _number, then
        ' _Ebanking.pdf or _Complet.pdf; for example Lot_2024_11_2_Complet.pdf captures 2024 and
        ' 11.
        Dim match = Regex.Match(nom, "_(\d{4})_(\d{2})(?:_\d+)?_(?:Ebanking|Complet)\.pdf$", RegexOptions.IgnoreCase)
        ' The fallback accepts PaiementsPro_Ebanking_ followed by a year and a month anywhere in
        ' the name, with no suffix required.
        If Not match.Success Then match = Regex.Match(nom, "PaiementsPro_Ebanking_(\d{4})_(\d{2})", RegexOptions.IgnoreCase)
        ' With no match numero is 0, so the range test rejects the name; mois is then left as it
        ' was and the caller keeps its own value.
        Dim numero = If(match.Success, Integer.Parse(match.Groups(2).Value, CultureInfo.InvariantCulture), 0)
        ' A name such as X_2024_13_Ebanking.pdf matches the pattern but fails here, because 13 is
        ' not a month.
        If numero < 1 OrElse numero > 12 Then Return False
        mois = match.Groups(1).Value & "-" & match.Groups(2).Value
        Return True
    End Function

    ''' <summary>
    ''' Opens the selected row's PDF, or the other PDF of the same preparation: both share their
    ''' name up to the _Ebanking or _Complet suffix.
    ''' </summary>
    Private Sub OuvrirArchiveSelectionnee(archives As List(Of PdfPrepareArchive), grille As DataGridView, complet As Boolean)
        ' The first selected row is read, not the current cell; with single full-row selection
        ' these are the same row.
        If grille.SelectedRows.Count = 0 Then
            MessageBox.Show(L("Sélectionnez un PDF dans la liste.", "Select a PDF from the list."), "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' NomFichier holds only the file name, so the archive list is searched by comparing it
        ' with the file name of each stored path.
        Dim nom = TexteValeur(grille.SelectedRows(0).Cells("NomFichier").Value)
        Dim chemin = archives.Select(Function(a) a.Chemin).FirstOrDefault(Function(c) Path.GetFileName(c) = nom)
        ' Whatever suffix the found path has is replaced by the requested one, so
        ' A_2024_11_Ebanking.pdf with complet True becomes A_2024_11_Complet.pdf; a path with
        ' neither suffix right before .pdf is kept as it is.
        If chemin IsNot Nothing Then chemin = Regex.Replace(chemin, "_(?:Ebanking|Complet)(?=\.pdf$)", If(complet, "_Complet", "_Ebanking"), RegexOptions.IgnoreCase)
        ' A name missing from the list leaves chemin as Nothing; File.Exists also catches a
        ' companion PDF that is not there or a file removed since the last scan.
        If String.IsNullOrWhiteSpace(chemin) OrElse Not File.Exists(chemin) Then
            MessageBox.Show(L("Ce fichier est introuvable. Actualisez la liste.", "This file was not found. Refresh the list."), "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' UseShellExecute hands the path to the shell, so the PDF opens in the application
        ' registered for that file type.
        OuvertureSysteme.Ouvrir(New ProcessStartInfo(chemin) With {.UseShellExecute = True})
    End Sub

    Private Sub ConsulterHistoriquePdfMensuels()
        ' The folder is Rapports\Ebanking under the directory of depot.Chemin; it may not exist,
        ' which rafraichir and the folder button both check.
        Dim dossierRapports = Path.Combine(Path.GetDirectoryName(depot.Chemin), "Rapports", "Ebanking")
        Using dialogue As New Form() With {
            .Text = L("Historique des PDF mensuels — Paiements Pro", "Monthly PDF history — Paiements Pro"),
            .StartPosition = FormStartPosition.CenterParent,
            .Size = New Size(1100, 690),
            .MinimumSize = New Size(820, 520),
            .BackColor = Color.White
        }
            dialogue.Font = New Font("Segoe UI", 10.0F)
            dialogue.ShowInTaskbar = False

            ' Five stacked rows: the note, the filters, the PDF buttons, the grid taking all spare
            ' height, and the action area.
            Dim presentation = New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .RowCount = 5,
                .ColumnCount = 1,
                .Padding = New Padding(18, 14, 18, 14),
                .BackColor = Color.White
            }
            presentation.RowStyles.Add(New RowStyle(SizeType.Absolute, 88.0F))
            presentation.RowStyles.Add(New RowStyle(SizeType.Absolute, 60.0F))
            presentation.RowStyles.Add(New RowStyle(SizeType.Absolute, 56.0F))
            presentation.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
            presentation.RowStyles.Add(New RowStyle(SizeType.Absolute, 100.0F))
            dialogue.Controls.Add(presentation)

            Dim note = New Label() With {
                .Dock = DockStyle.Fill,
                .ForeColor = Color.FromArgb(38, 63, 89),
                .Text = L("Consultez séparément les PDF e-banking et les PDF complets de contrôle." & Environment.NewLine & "Ces documents ne prouvent pas l'exécution des paiements.", "Browse e-banking PDFs and full review PDFs separately." & Environment.NewLine & "These documents are not proof that payments were executed."),
                .Font = New Font("Segoe UI", 10.2F),
                .TextAlign = ContentAlignment.MiddleLeft
            }
            presentation.Controls.Add(note, 0, 0)

            Dim filtres = New FlowLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .WrapContents = False
            }
            filtres.AutoScroll = True

            ' The year list starts empty; rafraichir fills it from the creation years it finds.
            Dim anneeFiltre = New ComboBox() With {
                .Width = 172,
                .DropDownStyle = ComboBoxStyle.DropDownList,
                .Margin = New Padding(4, 10, 16, 6)
            }
            Dim moisFiltre = New ComboBox() With {
                .Width = 190,
                .DropDownStyle = ComboBoxStyle.DropDownList,
                .Margin = New Padding(4, 10, 12, 6)
            }

            filtres.Controls.Add(New Label() With {.Text = L("Année de création :", "Year created:"), .AutoSize = True, .Margin = New Padding(2, 16, 5, 4)})
            filtres.Controls.Add(anneeFiltre)
            filtres.Controls.Add(New Label() With {.Text = L("Mois de création :", "Month created:"), .AutoSize = True, .Margin = New Padding(0, 16, 5, 4)})
            filtres.Controls.Add(moisFiltre)
            presentation.Controls.Add(filtres, 0, 1)

            ' Index 0 is the all-months entry, so indices 1 to 12 equal month numbers, which
            ' remplirHistorique relies on; the fixed year only serves to produce each month's
            ' name.
            moisFiltre.Items.Add(L("Tous les mois", "All months"))
            For mois = 1 To 12
                moisFiltre.Items.Add(New Date(2024, mois, 1).ToString("MMMM", If(anglais, CultureInfo.GetCultureInfo("en-US"), CultureInfo.GetCultureInfo("fr-CH"))))
            Next
            moisFiltre.SelectedIndex = 0

            Dim historique = New DataGridView() With {
                .Dock = DockStyle.Fill,
                .ReadOnly = True,
                .AllowUserToAddRows = False,
                .AllowUserToDeleteRows = False,
                .RowHeadersVisible = False,
                .MultiSelect = False,
                .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
                .AutoGenerateColumns = False,
                .BackgroundColor = Color.White,
                .BorderStyle = BorderStyle.FixedSingle,
                .ColumnHeadersHeight = 42,
                .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
            }
            ' The column order must match the values passed to Rows.Add in remplirHistorique, and
            ' column 2 must stay the type.
            historique.Columns.AddRange(New DataGridViewColumn() {New DataGridViewTextBoxColumn() With {.Name = "DateCreation", .HeaderText = L("Créé le", "Created"), .FillWeight = 105.0F, .SortMode = DataGridViewColumnSortMode.NotSortable}, New DataGridViewTextBoxColumn() With {.Name = "MoisPaiement", .HeaderText = L("Mois des paiements", "Payment month"), .FillWeight = 105.0F, .SortMode = DataGridViewColumnSortMode.NotSortable}, New DataGridViewTextBoxColumn() With {.Name = "TypeDocument", .HeaderText = L("Type", "Type"), .FillWeight = 105.0F, .SortMode = DataGridViewColumnSortMode.NotSortable}, New DataGridViewTextBoxColumn() With {.Name = "NomFichier", .HeaderText = L("Fichier PDF", "PDF file"), .FillWeight = 260.0F, .SortMode = DataGridViewColumnSortMode.NotSortable}})
            ' enRemplissage is True while remplirHistorique rebuilds the grid, and the combo
            ' handlers return early during that time.
            Dim enRemplissage As Boolean = False
            Dim remplirHistorique As Action = Nothing
            ' Declared here so the button lambdas below capture the variable; they see the list
            ' assigned further down because they run only once the dialog is shown.
            Dim archives As List(Of PdfPrepareArchive)

            Dim boutonsEtatPdf = New FlowLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .WrapContents = False
            }
            boutonsEtatPdf.AutoScroll = True
            boutonsEtatPdf.BackColor = Color.White
            ' These two buttons open the selected row's preparation in the form named on the
            ' button, whatever that row's own type is.
            Dim ouvrirPdfEbanking = Bouton(L("PDF pour E-banking", "PDF for e-banking"), Sub() OuvrirArchiveSelectionnee(archives, historique, False), False)
            Dim ouvrirPdfComplet = Bouton(L("PDF complet", "Full PDF"), Sub() OuvrirArchiveSelectionnee(archives, historique, True), True)
            boutonsEtatPdf.Controls.Add(ouvrirPdfEbanking)
            boutonsEtatPdf.Controls.Add(ouvrirPdfComplet)
            presentation.Controls.Add(boutonsEtatPdf, 0, 2)
            presentation.Controls.Add(historique, 0, 3)

            Dim zoneActions = New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .RowCount = 2,
                .ColumnCount = 1
            }
            zoneActions.RowStyles.Add(New RowStyle(SizeType.Absolute, 35.0F))
            zoneActions.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
            Dim messageZoneActions = New Label() With {
                .Dock = DockStyle.Fill,
                .ForeColor = Color.FromArgb(45, 79, 105),
                .TextAlign = ContentAlignment.MiddleLeft
            }
            zoneActions.Controls.Add(messageZoneActions, 0, 0)

            Dim actions = New FlowLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .WrapContents = False
            }
            actions.AutoScroll = True
            zoneActions.Controls.Add(actions, 0, 1)
            presentation.Controls.Add(zoneActions, 0, 4)

            ' Shared state: rafraichir refills it, while the filter and open actions read it.
            archives = New List(Of PdfPrepareArchive)()
            ' Set while rafraichir rewrites the year items, so the year handler does not start
            ' another scan from inside a scan.
            Dim chargementFiltres As Boolean = False

            remplirHistorique = Sub()
                                   enRemplissage = True
                                   historique.Rows.Clear()
                                   ' With no year selected the current year is used; SelectedItem
                                   ' holds the Integer added by rafraichir, so its text parses
                                   ' back.
                                   Dim baseAnnee As Integer = If(anneeFiltre.SelectedItem Is Nothing, DateTime.Now.Year, Integer.Parse(anneeFiltre.SelectedItem.ToString()))
                                   ' SelectedIndex 0 (all months) and -1 (nothing selected) both
                                   ' mean no month filter.
                                   Dim moisSelectionne As Integer = If(moisFiltre.SelectedIndex <= 0, 0, moisFiltre.SelectedIndex)
                                   ' This is a "yyyy-MM" creation month built from the chosen year
                                   ' and month. For example, 2025 with index 3 gives "2025-03".
                                   ' Index 0 ("all months") gives an empty string, which turns the
                                   ' month test off.
                                   Dim attendu As String = If(moisSelectionne > 0, String.Format("{0}-{1:00}", baseAnnee, moisSelectionne), String.Empty)
                                   ' The year test and the month test both use the file's creation
                                   ' date, and both must hold. Zero-padded "yyyy-MM" strings sort in
                                   ' date order, so the newest payment month comes first.
                                   For Each archive In archives.Where(Function(f) f.DateCreation.Year = baseAnnee AndAlso (attendu.Length = 0 OrElse f.DateCreation.ToString("yyyy-MM", CultureInfo.InvariantCulture) = attendu)).OrderByDescending(Function(f) f.MoisPaiement).ThenByDescending(Function(f) f.DateCreation)
                                       ' Values follow the column order: creation time, display
                                       ' month, type text, then the bare file name that
                                       ' OuvrirArchiveSelectionnee uses to find the path again.
                                       historique.Rows.Add(AfficherDateHeureRapide(archive.DateCreation), AfficherMoisPaiement(archive.MoisPaiement), archive.TypeDocument, Path.GetFileName(archive.Chemin))
                                   Next
                                   enRemplissage = False
                               End Sub

            ' Rescans the folder from scratch, rebuilds the year choices and then refills the
            ' grid; it runs when the dialog opens, on Refresh and on each year change.
            Dim rafraichir As Action = Sub()
                                           archives.Clear()
                                           historique.Rows.Clear()
                                           Dim baseAnnee As Integer = DateTime.Now.Year
                                           ' The working year stays the current year when nothing
                                           ' is selected or the selected text does not parse.
                                           If anneeFiltre.SelectedItem IsNot Nothing Then Integer.TryParse(anneeFiltre.SelectedItem.ToString(), baseAnnee)

                                           Dim traiterFichier As Action(Of String, Boolean) =
                                               Sub(chemin As String, complet As Boolean)
                                                   ' Missing paths are skipped, so a file deleted
                                                   ' between listing and reading simply drops out.
                                                   If String.IsNullOrWhiteSpace(chemin) OrElse Not File.Exists(chemin) Then Return
                                                   ' GetCreationTime gives local time, and this value
                                                   ' drives both filters and the year list.
                                                   Dim dateCreation As Date = File.GetCreationTime(chemin)
                                                   Dim moisPaiement As String = String.Empty
                                                   ' When the name carries no valid month, the creation
                                                   ' month is used instead, so every archive has a
                                                   ' yyyy-MM value to sort on.
                                                   If Not TryParserMoisFichierPdf(chemin, baseAnnee, moisPaiement) Then
                                                       moisPaiement = dateCreation.ToString("yyyy-MM")
                                                   End If
                                                   archives.Add(New PdfPrepareArchive() With {.Chemin = chemin, .DateCreation = dateCreation, .MoisPaiement = moisPaiement, .TypeDocument = If(complet, L("PDF complet", "Full PDF"), L("PDF e-banking", "E-banking PDF")), .EstComplet = complet})
                                               End Sub

                                           If Directory.Exists(dossierRapports) Then
                                               ' Every prepared PDF is listed; the _Complet suffix
                                               ' marks the full PDF of a preparation.
                                               For Each fichier In Directory.GetFiles(dossierRapports, "*.pdf")
                                                   traiterFichier(fichier, fichier.EndsWith("_Complet.pdf", StringComparison.OrdinalIgnoreCase))
                                               Next
                                           End If

                                           ' Distinct creation years, newest first; the working
                                           ' year is added when no file has it, so the list always
                                           ' holds at least that year.
                                           Dim annees = archives.Select(Function(f) f.DateCreation.Year).Distinct().OrderByDescending(Function(a) a).ToList()
                                           If Not annees.Contains(baseAnnee) Then
                                               annees.Add(baseAnnee)
                                               annees = annees.OrderByDescending(Function(a) a).ToList()
                                           End If
                                           chargementFiltres = True
                                           anneeFiltre.Items.Clear()
                                           For Each annee In annees
                                               anneeFiltre.Items.Add(annee)
                                           Next
                                           ' A year the user picked earlier, kept in Tag by the
                                           ' year handler, takes precedence over the working year.
                                           If anneeFiltre.Tag IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(anneeFiltre.Tag.ToString()) Then Integer.TryParse(anneeFiltre.Tag.ToString(), baseAnnee)
                                           ' The items are boxed Integers, so assigning an Integer
                                           ' selects the matching entry.
                                           anneeFiltre.SelectedItem = baseAnnee
                                           chargementFiltres = False

                                           ' The grid is filled only after the year is selected,
                                           ' because remplirHistorique reads that selection.
                                           remplirHistorique()
                                       End Sub

            AddHandler anneeFiltre.SelectedIndexChanged, Sub(s, e)
                                                             ' Ignored while the grid is filling or the items are
                                                             ' being reloaded; otherwise the choice is kept in
                                                             ' Tag so that it survives the rescan.
                                                             If enRemplissage OrElse chargementFiltres Then Return
                                                             If anneeFiltre.SelectedItem Is Nothing Then Return
                                                             anneeFiltre.Tag = anneeFiltre.SelectedItem.ToString()
                                                             rafraichir()
                                                         End Sub
            AddHandler moisFiltre.SelectedIndexChanged, Sub(s, e)
                                                            If enRemplissage Then Return
                                                            moisFiltre.Tag = If(moisFiltre.SelectedIndex <= 0, "0", moisFiltre.SelectedIndex.ToString())
                                                            ' A month change only re-filters the archives
                                                            ' already loaded, without rescanning the folder.
                                                            remplirHistorique?.Invoke()
                                                        End Sub

            Dim ouvrirSelection As Action = Sub()
                                                If historique.CurrentCell Is Nothing Then Return
                                                ' The row's own Type text decides which file opens:
                                                ' anything other than the e-banking text opens the
                                                ' full PDF, so Open PDF and a double-click open the
                                                ' file shown in that row. That text comes from the
                                                ' same L call that rafraichir used for TypeDocument.
                                                OuvrirArchiveSelectionnee(archives, historique, Not String.Equals(TexteValeur(historique.Rows(historique.CurrentCell.RowIndex).Cells(2).Value), L("PDF e-banking", "E-banking PDF"), StringComparison.OrdinalIgnoreCase))
                                            End Sub

            actions.Controls.Add(Bouton(L("Ouvrir le PDF", "Open PDF"), ouvrirSelection, False))
            ' The folder opens through the shell only if it exists; otherwise the button does
            ' nothing.
            actions.Controls.Add(Bouton(L("Ouvrir le dossier", "Open folder"), Sub()
                                                                                     If Directory.Exists(dossierRapports) Then
                                                                                         OuvertureSysteme.Ouvrir(New ProcessStartInfo(dossierRapports) With {.UseShellExecute = True})
                                                                                     End If
                                                                                 End Sub, True))
            actions.Controls.Add(Bouton(L("Actualiser", "Refresh"), rafraichir, True))
            actions.Controls.Add(Bouton(L("Fermer", "Close"), Sub() dialogue.Close(), True))

            AddHandler historique.CellDoubleClick, Sub(s, e)
                                                       ' A double-click on the header arrives with RowIndex
                                                       ' -1 and is ignored.
                                                       If e.RowIndex < 0 Then Return
                                                       ouvrirSelection()
                                                   End Sub

            ' With no default button, pressing Enter in the dialog does not trigger any action.
            dialogue.AcceptButton = Nothing
            ' The first scan runs before the dialog appears, so it opens already filled; the Using
            ' block disposes the form once ShowDialog returns.
            rafraichir()
            dialogue.ShowDialog(FindForm())
        End Using
    End Sub

End Class
