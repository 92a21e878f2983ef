Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Text

Partial Public NotInheritable Class PanneauDocuments
    Inherits UserControl

    Private Sub Exporter(ByVal format As String)
        Dim exportExcel As Boolean = rubrique.Titre = "Exporter vers Excel"
        If rubrique.Titre = "Créer un PDF" OrElse exportExcel Then
            ' The date range is checked only for the PDF and spreadsheet report sections; any
            ' other section skips both this check and the empty-result check below, so a CSV
            ' export may be written with a header row and no data rows.
            If debut.Value.Date > fin.Value.Date Then Throw New InvalidDataException(L("La date de début doit précéder la date de fin.", "Start date must be before or equal to end date."))
        End If
        ' Item1 holds the column headers and Item2 holds the rows, each row a list of strings; the
        ' spreadsheet section uses its own data builder.
        Dim donnees = If(exportExcel, DonneesRapportExcel(), DonneesRapport())
        If (rubrique.Titre = "Créer un PDF" OrElse exportExcel) AndAlso donnees.Item2.Count = 0 Then
            MessageBox.Show(L("Aucune ligne ne correspond aux filtres. Choisissez une autre rubrique ou période.", "No rows match these filters. Choose another section or period."), L("Rapport vide", "Empty report"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim titreRapport = Convert.ToString(sourceRapport.SelectedItem)
        ' Any format other than "pdf" or "xlsx" falls back to CSV, so the extension, the dialog
        ' filter and the writer chosen below always agree.
        Dim extension = If(format = "pdf", "pdf", If(format = "xlsx", "xlsx", "csv"))
        Using dialogue As New SaveFileDialog
            dialogue.Filter = extension.ToUpperInvariant & " files (*." & extension & ")|*." & extension
            ' The default name carries a timestamp down to the second, for example
            ' PaiementsPro_20240131_142530.pdf, so repeated exports in one session rarely suggest
            ' the same name.
            dialogue.FileName = "PaiementsPro_" & Date.Now.ToString("yyyyMMdd_HHmmss") & "." & extension
            If dialogue.ShowDialog(FindForm) <> DialogResult.OK Then Return
            If format = "pdf" Then
                RapportsBureautiques.CreerPdf(dialogue.FileName, titreRapport, donnees.Item1, donnees.Item2, anglais)
            ElseIf format = "xlsx" Then
                RapportsBureautiques.CreerExcel(dialogue.FileName, titreRapport, donnees.Item1, donnees.Item2, anglais)
            Else
                ExporterCsvBrut(dialogue.FileName, donnees.Item1, donnees.Item2)
            End If
            fichierRecent = dialogue.FileName
            ' Reports are archived in a Rapports folder placed beside the store file given by
            ' depot.Chemin; CreateDirectory does nothing if the folder already exists.
            Dim dossierRapports = Path.Combine(Path.GetDirectoryName(depot.Chemin), "Rapports")
            Directory.CreateDirectory(dossierRapports)
            ' The archived copy gets a 32-hex-digit GUID prefix plus an underscore, so two reports
            ' saved under the same file name never collide; with overwrite set to False, File.Copy
            ' throws rather than replace an existing archive.
            Dim cheminArchive = Path.Combine(dossierRapports, Guid.NewGuid().ToString("N") & "_" & Path.GetFileName(dialogue.FileName))
            File.Copy(dialogue.FileName, cheminArchive, False)
            ' The stored Fichier value is relative, "Rapports\<guid>_<name>", so the archive entry
            ' still resolves against the store folder if that folder moves.
            depot.Enregistrer("Rapports générés", New Dictionary(Of String, String) From {
                {"Nom du document", Path.GetFileName(dialogue.FileName)},
                {"Type de document", format.ToUpperInvariant()},
                {"Date du document", Date.Today.ToString("yyyy-MM-dd")},
                {"Fichier", Path.Combine("Rapports", Path.GetFileName(cheminArchive))},
                {"Rubrique", titreRapport}
            }, 0L)
            ' Refreshing after the record is saved lets the yearly archive list show the new
            ' report at once.
            Actualiser()
            MessageBox.Show(L("Fichier créé et référencé dans Archives annuelles.", "File created and registered in Yearly archives."), "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Using
    End Sub

    ''' <summary>
    ''' Every field, headers included, is wrapped in quotes and joined with ';', and the file is
    ''' written as UTF-8 with a BOM, which LireCsv reads back with the same separator.
    ''' </summary>
    Private Shared Sub ExporterCsvBrut(ByVal chemin As String, ByVal colonnes As List(Of String), ByVal lignes As List(Of List(Of String)))
        ' Le CSV conserve les colonnes telles qu'elles sont,
        ' pour rester reimportable par le bouton Importer.
        Dim sortie As New List(Of String) From {String.Join(";", colonnes.Select(AddressOf CsvField))}
        For Each ligne In lignes
            sortie.Add(String.Join(";", ligne.Select(AddressOf CsvField)))
        Next
        File.WriteAllLines(chemin, sortie, New UTF8Encoding(True))
    End Sub

    ''' <summary>
    ''' Embedded quotes are doubled and Nothing becomes an empty quoted field; for example He said
    ''' "hi" is written as "He said ""hi""".
    ''' </summary>
    Private Shared Function CsvField(ByVal value As String) As String
        Return """" & If(value, "").Replace("""", """""") & """"
    End Function

    Private Sub ExporterListeArchives(ByVal format As String)
        ' Only the yearly archives section exports its visible grid; from any other section this
        ' returns silently.
        If rubrique.Titre <> "Archives annuelles" Then Return
        Dim data = TryCast(tableau.DataSource, DataTable)
        If data Is Nothing OrElse data.Rows.Count = 0 Then
            MessageBox.Show(L("Aucune archive ne correspond aux filtres actuels.", "No archive matches the current filters."), L("Archives annuelles", "Yearly archives"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Column names are localized, and a grid column missing under that name yields an empty
        ' cell rather than an error; a null cell value also becomes an empty string.
        Dim colonnes = New String() {L("Date", "Date"), L("Document", "Document"), L("Type", "Type"), L("Origine", "Source"),
                                     L("Référence", "Reference"), L("Fichier", "File"), L("État", "Status")}
        Dim enTetes As New List(Of String)(colonnes)
        Dim lignesRapport As New List(Of List(Of String))
        For Each ligne As DataRow In data.Rows
            lignesRapport.Add(colonnes.Select(Function(col) If(ligne.Table.Columns.Contains(col), If(ligne(col)?.ToString(), ""), "")).ToList())
        Next
        Using dialogue As New SaveFileDialog
            dialogue.Filter = If(format = "pdf", "PDF (*.pdf)|*.pdf", "Excel (*.xlsx)|*.xlsx")
            dialogue.DefaultExt = format
            dialogue.AddExtension = True
            ' DefaultExt plus AddExtension ensure the chosen format's extension is appended if the
            ' user types a name without one.
            dialogue.FileName = "PaiementsPro_Archives_" & Date.Today.ToString("yyyyMMdd") & "." & format
            If dialogue.ShowDialog(FindForm) <> DialogResult.OK Then Return
            If format = "pdf" Then
                RapportsBureautiques.CreerPdf(dialogue.FileName, L("Archives annuelles", "Yearly archives"), enTetes, lignesRapport, anglais)
            Else
                RapportsBureautiques.CreerExcel(dialogue.FileName, L("Archives annuelles", "Yearly archives"), enTetes, lignesRapport, anglais)
            End If
            ' Unlike Exporter, this list export is not copied into the Rapports folder or recorded
            ' in the store; it only updates fichierRecent and reports the row count.
            fichierRecent = dialogue.FileName
            MessageBox.Show(L("Liste des archives exportée : ", "Archive list exported: ") & lignesRapport.Count.ToString("N0", CultureInfo.CurrentCulture) & L(" ligne(s).", " row(s)."), L("Archives annuelles", "Yearly archives"), MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Using
    End Sub

    Private Sub CreerModeleCsv()
        Dim source = DestinationImport()
        ' The local rubrique shadows the control's field of the same name and is found by an
        ' exact, case-sensitive title match; when no screen matches, nothing is written.
        Dim rubrique = Catalogue.CreerEcrans().FirstOrDefault(Function(e) String.Equals(e.Titre, source, StringComparison.Ordinal))
        If rubrique Is Nothing Then Return
        Using dialogue As New SaveFileDialog With {.Filter = "CSV (*.csv)|*.csv", .FileName = "PaiementsPro_Modele_" & Date.Today.ToString("yyyyMMdd") & ".csv"}
            If dialogue.ShowDialog(FindForm) <> DialogResult.OK Then Return
            ' Passing an empty row list writes a header-only file whose columns are the
            ' destination's field names, ready to be filled and then read back by LireCsv.
            ExporterCsvBrut(dialogue.FileName, rubrique.Champs.ToList(), New List(Of List(Of String)))
            fichierRecent = dialogue.FileName
            MessageBox.Show(L("Modèle CSV créé : renseignez les colonnes puis utilisez Choisir un fichier.", "CSV template created: fill the columns then use Choose file."), "Paiements Pro")
        End Using
    End Sub

    Private Sub ChoisirImport()
        Using dialogue As New OpenFileDialog With {.Filter = L("Fichiers CSV ou Excel", "CSV or Excel files") & "|*.csv;*.xlsx|CSV|*.csv|Excel|*.xlsx"}
            If dialogue.ShowDialog(FindForm) <> DialogResult.OK Then Return
            ' The size limit is enforced before any parsing, for CSV files as well as for xlsx
            ' files.
            If New FileInfo(dialogue.FileName).Length > MAX_XLSX_BYTES Then Throw New InvalidDataException(L("Fichier supérieur à 15 Mo ; utilisez un fichier plus petit.", "File exceeds 15 MB; use a smaller file."))
            ' The extension test ignores case, so .XLSX is read as a spreadsheet; every other
            ' extension goes through the CSV reader.
            Dim lignes = If(
                Path.GetExtension(dialogue.FileName).Equals(".xlsx", StringComparison.OrdinalIgnoreCase),
                LireXlsx(dialogue.FileName),
                LireCsv(dialogue.FileName))
            ' Throwing here, before importLignes and fichierImport are assigned, leaves any
            ' previously loaded import untouched.
            If lignes.Count = 0 Then Throw New InvalidDataException(L("Aucune ligne à importer.", "No rows to import."))
            importLignes = lignes
            fichierImport = dialogue.FileName
            Actualiser()
        End Using
    End Sub

    Private Shared Function LireCsv(ByVal fichier As String) As List(Of Dictionary(Of String, String))
        ' TextFieldParser avec HasFieldsEnclosedInQuotes gere correctement les champs
        ' entre guillemets contenant des separateurs, des guillemets doubles ou des retours
        ' a la ligne (conforme RFC 4180). Le BOM UTF-8 est neutralise a l'ouverture.
        ' Le separateur est ';' (convention FR) sauf si la premiere ligne contient plus de ',' que de ';'.
        Dim parsedLines As New List(Of Dictionary(Of String, String))
        ' The third argument lets the parser detect the encoding from a BOM, falling back to
        ' UTF-8.
        Using parser As New Microsoft.VisualBasic.FileIO.TextFieldParser(fichier, Encoding.UTF8, True)
            parser.HasFieldsEnclosedInQuotes = True
            ' Detecte automatiquement s'il y a plus de ';' ou de ',' dans la premiere ligne
            Dim firstLine = File.ReadLines(fichier).FirstOrDefault()
            ' Ties go to ';': "a;b,c;d" has two ';' and one ',' and gives ';', while an empty file
            ' counts zero of each and also gives ';'.
            parser.SetDelimiters(If(If(firstLine, "").Count(Function(ch) ch = ";"c) >= If(firstLine, "").Count(Function(ch) ch = ","c), ";", ","))
            If parser.EndOfData Then Return parsedLines
            ' Lecture de l'en-tete (nettoyage des espaces et du BOM residuel)
            Dim entetes = parser.ReadFields()
            If entetes Is Nothing Then Return parsedLines
            For i = 0 To entetes.Length - 1
                ' Header names are trimmed and any leading BOM character is stripped so the first
                ' column still matches its field name.
                entetes(i) = entetes(i).Trim().TrimStart(ChrW(&HFEFF))
            Next
            While Not parser.EndOfData
                Dim champs = parser.ReadFields()
                ' Rows whose fields are all empty or whitespace are dropped and do not count
                ' toward the row limit.
                If champs Is Nothing OrElse champs.All(Function(value) String.IsNullOrWhiteSpace(value)) Then Continue While
                Dim row As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                ' Extra fields beyond the headers are dropped, and short rows simply lack the
                ' missing keys; a repeated header name keeps the value of its last column, and
                ' lookups ignore case.
                For i = 0 To Math.Min(entetes.Length, champs.Length) - 1
                    If entetes(i).Length > 0 Then row(entetes(i)) = champs(i)
                Next
                parsedLines.Add(row)
                ' The check runs after each add, so the exception is raised on the first row past
                ' MAX_IMPORT_ROWS rather than truncating silently.
                If parsedLines.Count > MAX_IMPORT_ROWS Then Throw New InvalidDataException("CSV > 20000 rows")
            End While
        End Using
        Return parsedLines
    End Function

    Private Shared Function LireXlsx(ByVal fichier As String) As List(Of Dictionary(Of String, String))
        ' Limites : fichier <= 15 Mo (verifie par l'appelant), feuille <= 20 Mo,
        ' <= 20000 lignes et <= 200 colonnes (A..GR). Les espaces en-tete sont ignores.
        Const maxSharedStringsBytes As Long = 20L * 1024 * 1024
        Const maxWorksheetBytes As Long = 20L * 1024 * 1024
        Const maxCellRef As Integer = 200 ' colonnes A..GR acceptees

        Dim parsedLines As New List(Of Dictionary(Of String, String))
        Using classeur As ZipArchive = ZipFile.OpenRead(fichier)
            Dim workbook = classeur.GetEntry("xl/workbook.xml")
            Dim hasDetails = False
            ' The workbook part is scanned as plain text, up to 500,000 bytes, for a sheet or name
            ' containing Details or Détails.
            If workbook IsNot Nothing AndAlso workbook.Length < 500_000L Then
                Using rdr As New StreamReader(workbook.Open())
                    Dim wbText = rdr.ReadToEnd()
                    hasDetails = wbText.Contains("Details", StringComparison.OrdinalIgnoreCase) OrElse wbText.Contains("Détails", StringComparison.OrdinalIgnoreCase)
                End Using
            End If
            Dim sheet2Entry = classeur.GetEntry("xl/worksheets/sheet2.xml")
            ' A detail layout is assumed only when that word appears and a second worksheet
            ' exists; otherwise the first worksheet is read.
            Dim isDetails = hasDetails AndAlso sheet2Entry IsNot Nothing
            Dim worksheet = If(isDetails, sheet2Entry, classeur.GetEntry("xl/worksheets/sheet1.xml"))
            If worksheet Is Nothing Then Throw New InvalidDataException("Excel worksheet missing")
            If worksheet.Length > maxWorksheetBytes Then Throw New InvalidDataException("Excel worksheet is too large")
            Dim sharedStrings As New List(Of String)
            Dim sharedStringsEntry = classeur.GetEntry("xl/sharedStrings.xml")
            Dim ns As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
            If sharedStringsEntry IsNot Nothing Then
                If sharedStringsEntry.Length > maxSharedStringsBytes Then Throw New InvalidDataException("Excel shared strings too large")
                Using sst As Stream = sharedStringsEntry.Open()
                Dim sstDoc = XDocument.Load(sst)
                ' Each shared string is the concatenation of all its text runs, so rich-text cells
                ' become one plain string whose list position matches the index used by "s" cells.
                For Each si In sstDoc.Descendants(ns + "si")
                    sharedStrings.Add(String.Concat(si.Descendants(ns + "t").Select(Function(t) t.Value)))
                Next
                End Using
            End If
            Using feuille As Stream = worksheet.Open()
            Dim document = XDocument.Load(feuille)
            Dim entetes As String() = Nothing
            For Each line In document.Descendants(ns + "sheetData").Elements(ns + "row")
                Dim lineNumber = 0
                Dim ra = line.Attribute("r")
                ' A row without a usable r attribute keeps lineNumber 0 and is never skipped as
                ' part of the detail layout.
                If ra IsNot Nothing Then Integer.TryParse(ra.Value, lineNumber)
                ' In the detail layout, sheet rows 1 to 6 are skipped, so the header is taken from
                ' the first non-empty row after them.
                If isDetails AndAlso lineNumber >= 1 AndAlso lineNumber <= 6 Then
                    Continue For
                End If
                Dim cells As New SortedDictionary(Of Integer, String)
                For Each cell In line.Elements(ns + "c")
                    Dim rAttr = cell.Attribute("r")
                    Dim reference As String = If(rAttr Is Nothing, "", rAttr.Value)
                    ' Only the leading letters of the cell reference are kept, so "AB12" gives
                    ' "AB".
                    Dim colLetters = New String((From ch In reference Take While Char.IsLetter(ch)).ToArray())
                    Dim colIndex = 0
                    For Each ch As Char In colLetters.ToUpperInvariant()
                        ' Letters are read as base 26 with A=1: "AB" gives 1*26+2 = 28, stored at
                        ' index 27, and the limit of 200 corresponds to "GR" (7*26+18).
                        colIndex = colIndex * 26 + (AscW(ch) - AscW("A"c) + 1)
                    Next
                    ' Limite le nombre de colonnes traitees par ligne
                    If colIndex < 1 OrElse colIndex > maxCellRef Then Continue For
                    Dim typeAttr = cell.Attribute("t")
                    Dim typeCellule As String = If(typeAttr Is Nothing, "", typeAttr.Value)
                    Dim texte = cell.Element(ns + "v")
                    Dim valeur As String = If(texte Is Nothing, "", texte.Value)
                    If typeCellule = "inlineStr" Then valeur = String.Concat(cell.Descendants(ns + "t").Select(Function(t) t.Value))
                    Dim i As Integer
                    ' A shared-string index that does not parse or is out of range leaves the raw
                    ' index text as the value.
                    If typeCellule = "s" AndAlso Integer.TryParse(valeur, i) AndAlso i >= 0 AndAlso i < sharedStrings.Count Then valeur = sharedStrings(i)
                    cells(colIndex - 1) = valeur
                Next
                ' Rows with no kept cells are skipped entirely and can never become the header
                ' row.
                If cells.Count = 0 Then Continue For
                ' The array is sized from the highest column index, so skipped columns stay
                ' Nothing and later become empty strings.
                Dim arr(cells.Keys.Max()) As String
                For Each pair In cells
                    arr(pair.Key) = pair.Value
                Next
                If entetes Is Nothing Then
                    ' The first row holding any cell becomes the header; later rows are mapped to
                    ' it by column position.
                    entetes = arr.Select(Function(value) If(value IsNot Nothing, value, "").Trim()).ToArray()
                Else
                    Dim row As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    For i = 0 To Math.Min(entetes.Length, arr.Length) - 1
                        If entetes(i).Length > 0 Then row(entetes(i)) = If(arr(i), "")
                    Next
                    ' Ligne vide ou ne contenant que des espaces : on ecarte
                    If row.Values.Any(Function(v) Not String.IsNullOrWhiteSpace(v)) Then parsedLines.Add(row)
                    If parsedLines.Count > MAX_IMPORT_ROWS Then Throw New InvalidDataException("XLSX > 20000 rows")
                End If
            Next
            End Using
        End Using
        Return parsedLines
    End Function

    Private Sub ConfirmerImport()
        If importLignes.Count = 0 Then Throw New InvalidOperationException(L("Choisissez d’abord un fichier CSV ou Excel.", "Choose a CSV or Excel file first."))
        Dim source = DestinationImport()
        ' The destination is re-checked against the importable sources at confirmation time, not
        ' only when the file was loaded.
        If Not SourcesImportables().Contains(source) Then Throw New InvalidOperationException(L("Destination inconnue.", "Unknown destination."))
        ' Contrôle non bloquant : on ignore les lignes à problème au lieu de tout refuser.
        Dim controles = EvaluerLignesImport()
        Dim lignes = controles.Where(Function(r) r.Prete).Select(Function(r) r.Valeurs).ToList()
        Dim ignoresDoublon = controles.AsEnumerable().Count(Function(r) r.Doublon)
        ' Rows that are neither ready nor counted as duplicates are reported for review; for
        ' example, 10 rows with 7 ready and 2 duplicates leave 1.
        Dim ignoresAutres = controles.Count - lignes.Count - ignoresDoublon
        If lignes.Count = 0 Then
            MessageBox.Show(L("Aucune fiche prête à importer. Vérifiez les colonnes, les champs obligatoires et les doublons.",
                              "No records are ready. Check column names, required fields and duplicates."),
                            L("Contrôle de l’import", "Import check"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If MessageBox.Show(L("Destination : ", "Destination: ") & source & Environment.NewLine &
               L("Fiches à créer : ", "Records to create: ") & lignes.Count.ToString() & Environment.NewLine &
               L("Doublons ignorés : ", "Duplicates skipped: ") & ignoresDoublon.ToString() & Environment.NewLine &
               L("Lignes à vérifier (ignorées) : ", "Rows requiring review (skipped): ") & ignoresAutres.ToString() & Environment.NewLine & Environment.NewLine &
               L("Confirmer l’enregistrement des fiches prêtes ? Aucun mouvement bancaire n’est créé.", "Save ready records? No bank transaction is created."),
               L("Confirmation de l’import", "Confirm import"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        ' All ready rows go to the store in one batch call, and the pending import is cleared only
        ' after that call returns, so a failure keeps the loaded rows for another attempt.
        depot.EnregistrerLot(source, lignes)
        importLignes.Clear()
        fichierImport = ""
        Actualiser()
        MessageBox.Show(lignes.Count.ToString() & L(" fiches enregistrées.", " records saved."), "Paiements Pro")
    End Sub

    Private Sub AnnulerImport()
        ' Resets the same pending-import state as a successful confirmation, then refreshes the
        ' panel.
        importLignes.Clear()
        fichierImport = ""
        Actualiser()
    End Sub
End Class
