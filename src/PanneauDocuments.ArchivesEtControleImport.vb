' Builds the section-specific action buttons, the two four-card indicator strips, the archive
' detail and locate actions, and the pre-import row check for the documents panel. The current
' section title in rubrique.Titre decides which buttons are created and whether the help and
' archive helpers do anything. Archive actions read the selected grid row through
' LigneArchiveSelectionnee and ChampArchive, matching columns by their header in the current
' language. For import, the rows in importLignes are mapped onto the destination screen's fields
' and sorted into ready, exact duplicate or to review by comparing canonical JSON fingerprints
' against stored records and earlier rows of the same file. VerifierImport only reports those
' counts and saves nothing.
Imports System.IO
Imports System.Text.Json
Imports PDFtoImage
Imports ZXing

Partial Public NotInheritable Class PanneauDocuments
    Inherits UserControl

    ''' <summary>
    ''' Each known section title gets its own button set, wired either to local actions or to
    ''' naviguer.Invoke with another section title. A title that matches no case still gets the
    ''' Refresh button added after the Select.
    ''' </summary>
    Private Sub InitialiserBoutons()
        Select Case rubrique.Titre
            Case "Mes documents"
                ActionBouton("Ajouter un document", "Add document", Sub() EditerDocument(Nothing), False)
                ActionBouton("Modifier la fiche", "Edit record", Sub() ModifierDocument(), True)
                ActionBouton("Ouvrir le fichier", "Open file", Sub() OuvrirSelection(), False)
                ActionBouton("Renommer", "Rename", Sub() RenommerDocument(), True)
                ActionBouton("Imprimer", "Print", Sub() ImprimerDocument(), True)
                ActionBouton("Supprimer", "Delete", Sub() SupprimerDocument(), True)
                ActionBouton("Archives annuelles", "Yearly archives", Sub() naviguer.Invoke("Archives annuelles"), True)
                ActionBouton("PDF", "PDF", Sub() ExporterListeDocuments("pdf"), True)
                ActionBouton("Excel", "Excel", Sub() ExporterListeDocuments("xlsx"), True)
                ActionBouton("Aide des documents", "Documents help", Sub() OuvrirAideDocuments(), True)
                ActionBouton("Toutes mes factures", "All my bills", Sub() naviguer.Invoke("Toutes mes factures"), True)
            Case "Créer un PDF"
                ActionBouton("Prévisualiser", "Preview", AddressOf PrevisualiserPdf, False)
                ActionBouton("Créer le PDF", "Create PDF", Sub() Exporter("pdf"), False)
                ActionBouton("Ouvrir le dernier PDF", "Open latest PDF", Sub() OuvrirRecent(), True)
                ActionBouton("Archives annuelles", "Yearly archives", Sub() naviguer.Invoke("Archives annuelles"), True)
                ActionBouton("Aide pour créer un PDF", "PDF creation help", Sub() OuvrirAidePdf(), True)
            Case "Exporter vers Excel"
                ActionBouton("Prévisualiser", "Preview", AddressOf PrevisualiserExcel, False)
                ActionBouton("Créer le fichier Excel", "Create Excel file", Sub() Exporter("xlsx"), False)
                ActionBouton("Créer CSV", "Create CSV", Sub() Exporter("csv"), True)
                ActionBouton("Ouvrir le dernier fichier", "Open latest file", Sub() OuvrirDernierExcel(), True)
                ActionBouton("Archives annuelles", "Yearly archives", Sub() naviguer.Invoke("Archives annuelles"), True)
                ActionBouton("Aide pour exporter vers Excel", "Excel export help", Sub() OuvrirAideExcel(), True)
            Case "Importer des données"
                ActionBouton("Choisir un fichier", "Choose file", Sub() ChoisirImport(), False)
                ActionBouton("Modèle CSV", "CSV template", Sub() CreerModeleCsv(), True)
                ActionBouton("Prévisualiser", "Preview", Sub() AfficherApercuImport(), True)
                ActionBouton("Vérifier les lignes", "Check rows", Sub() VerifierImport(), True)
                ActionBouton("Importer après contrôle", "Import after review", Sub() ConfirmerImport(), False)
                ActionBouton("Annuler l’import", "Cancel import", Sub() AnnulerImport(), True)
                ActionBouton("Relevés bancaires", "Bank statements", Sub() naviguer.Invoke("Vérifier mes opérations"), True)
                ActionBouton("Aide de l’import", "Import help", Sub() OuvrirAideImport(), True)
            Case "Archives annuelles"
                ActionBouton("Ouvrir le fichier", "Open file", Sub() OuvrirSelection(), False)
                ActionBouton("Détails de l'archive", "Archive details", Sub() AfficherDetailsArchive(), True)
                ActionBouton("Afficher dans le dossier", "Show in folder", Sub() LocaliserArchive(), True)
                ActionBouton("PDF", "PDF", Sub() ExporterListeArchives("pdf"), True)
                ActionBouton("Excel", "Excel", Sub() ExporterListeArchives("xlsx"), True)
                ActionBouton("Mes documents", "My documents", Sub() naviguer.Invoke("Mes documents"), True)
                ActionBouton("Créer un PDF", "Create PDF", Sub() naviguer.Invoke("Créer un PDF"), True)
                ActionBouton("Aide des archives", "Archives help", Sub() OuvrirAideArchives(), True)
        End Select

        ' Added outside the Select, so every section ends with Refresh, whatever its title.
        ActionBouton("Actualiser", "Refresh", Sub() Actualiser(), True)
    End Sub

    ''' <summary>
    ''' The titres and valeurs arrays are paired by index, so card i shows titres(i) above
    ''' valeurs(i). Reordering one array without the other mislabels the counters.
    ''' </summary>
    Private Sub InitialiserIndicateursArchives()
        indicateursArchives.Dock = DockStyle.Fill
        indicateursArchives.ColumnCount = 4
        indicateursArchives.RowCount = 1
        indicateursArchives.Padding = New Padding(0, 3, 0, 7)
        indicateursArchives.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        ' Four equal 25% columns, one per card; the loop count must match the two four-element
        ' arrays below.
        For i = 0 To 3
            indicateursArchives.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25))
        Next

        Dim titres = New String() {
            L("ARCHIVES AFFICHÉES", "ARCHIVES DISPLAYED"),
            L("RAPPORTS GÉNÉRÉS", "GENERATED REPORTS"),
            L("FICHIERS PRÉSENTS", "AVAILABLE FILES"),
            L("FICHIERS MANQUANTS", "MISSING FILES")
        }

        ' These label fields are restyled and reset to "0" here, so the cards show zero until
        ' other code writes real counts.
        Dim valeurs = New Label() {lblTotalArchives, lblRapportsArchives, lblPresentsArchives, lblManquantsArchives}
        For i = 0 To 3
            Dim carte As New TableLayoutPanel With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 1,
                .RowCount = 2,
                .BackColor = Color.FromArgb(241, 247, 255),
                .CellBorderStyle = TableLayoutPanelCellBorderStyle.Single,
                .Margin = New Padding(2, 2, 9, 2),
                .Padding = New Padding(12, 8, 10, 7)
            }
            ' The card is split 54/46 between the caption row and the value row.
            carte.RowStyles.Add(New RowStyle(SizeType.Percent, 54))
            carte.RowStyles.Add(New RowStyle(SizeType.Percent, 46))
            carte.Controls.Add(New Label With {
                .Text = titres(i),
                .Dock = DockStyle.Fill,
                .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold),
                .ForeColor = Color.FromArgb(12, 73, 134),
                .TextAlign = ContentAlignment.MiddleLeft,
                .AutoEllipsis = False,
                .Margin = Padding.Empty
            }, 0, 0)
            valeurs(i).Dock = DockStyle.Fill
            valeurs(i).Font = New Font("Segoe UI", 16.0F, FontStyle.Bold)
            valeurs(i).ForeColor = bleu
            valeurs(i).TextAlign = ContentAlignment.MiddleLeft
            valeurs(i).Margin = Padding.Empty
            valeurs(i).Text = "0"
            carte.Controls.Add(valeurs(i), 0, 1)
            indicateursArchives.Controls.Add(carte, i, 0)
        Next
    End Sub

    ''' <summary>
    ''' Outside the archives section this returns silently without opening help.
    ''' </summary>
    Private Sub OuvrirAideArchives()
        If rubrique.Titre <> "Archives annuelles" Then Return
        Using aide As New CentreAide(If(anglais, "en", "fr"), "Archives annuelles", False)
            aide.ShowDialog(FindForm())
        End Using
    End Sub

    ''' <summary>
    ''' Returns Nothing when the panel is not showing archives. Otherwise it returns the first
    ''' selected row. With no selection it throws, and the user-facing text is carried in the
    ''' exception message.
    ''' </summary>
    Private Function LigneArchiveSelectionnee() As DataGridViewRow
        If rubrique.Titre <> "Archives annuelles" Then Return Nothing
        If tableau.SelectedRows.Count = 0 Then
            Throw New InvalidOperationException(L("Sélectionnez une archive dans le tableau.", "Select an archive in the table."))
        End If
        Return tableau.SelectedRows(0)
    End Function

    ''' <summary>
    ''' Columns are looked up by their localized header, e.g. "File" in English mode and "Fichier"
    ''' in French. A missing column yields "", and Convert.ToString also turns a null cell value
    ''' into "".
    ''' </summary>
    Private Function ChampArchive(ligne As DataGridViewRow, titreFr As String, titreEn As String) As String
        Dim titre = L(titreFr, titreEn)
        If tableau.Columns.Contains(titre) Then
            Return Convert.ToString(ligne.Cells(titre).Value)
        End If
        Return ""
    End Function

    Private Sub LocaliserArchive()
        Dim ligne = LigneArchiveSelectionnee()
        Dim relatif = ChampArchive(ligne, "Fichier", "File")
        ' The grid holds the stored path value, and CheminComplet turns it into the path that is
        ' checked on disk.
        Dim chemin = CheminComplet(relatif)
        ' A blank path and a path with no file on disk both raise FileNotFoundException, with the
        ' path passed as the exception's file name.
        If String.IsNullOrWhiteSpace(chemin) OrElse Not File.Exists(chemin) Then
            Throw New FileNotFoundException(L("Impossible de localiser ce fichier. Vérifiez son chemin ou restaurez une sauvegarde.",
                                             "This file cannot be located. Check its path or restore a backup."), chemin)
        End If
        ' Explorer's /select switch opens the containing folder with the file highlighted. The
        ' quotes keep paths with spaces intact as one argument.
        OuvertureSysteme.Ouvrir(New ProcessStartInfo With {.FileName = "explorer.exe", .Arguments = $"/select,""{chemin}""", .UseShellExecute = True})
    End Sub

    ''' <summary>
    ''' The seven captions and seven values are aligned by index, and the last pair, the file path,
    ''' gets special layout below. Adding a field means adding to both arrays in the same position.
    ''' </summary>
    Private Sub AfficherDetailsArchive()
        Dim ligne = LigneArchiveSelectionnee()
        Dim titres = New String() {
            L("Document", "Document"),
            L("Date", "Date"),
            L("Type", "Type"),
            L("Origine", "Source"),
            L("Référence", "Reference"),
            L("État", "Status"),
            L("Chemin du fichier", "File path")
        }
        ' Missing columns come back as "", so their text boxes are simply empty rather than
        ' failing.
        Dim valeurs = New String() {
            ChampArchive(ligne, "Document", "Document"),
            ChampArchive(ligne, "Date", "Date"),
            ChampArchive(ligne, "Type", "Type"),
            ChampArchive(ligne, "Origine", "Source"),
            ChampArchive(ligne, "Référence", "Reference"),
            ChampArchive(ligne, "État", "Status"),
            ChampArchive(ligne, "Fichier", "File")
        }

        ' Using disposes the dialog and its controls once ShowDialog returns.
        Using fenetre As New Form With {
            .Text = L("Détails de l'archive", "Archive details"),
            .StartPosition = FormStartPosition.CenterParent,
            .Size = New Size(980, 600),
            .MinimumSize = New Size(780, 520),
            .BackColor = Color.White,
            .Font = New Font("Segoe UI", 10.5F),
            .AutoScaleMode = AutoScaleMode.Dpi
        }
            Dim fond As New TableLayoutPanel With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 1,
                .RowCount = 2,
                .Padding = New Padding(20, 16, 20, 12)
            }
            ' The first row takes all remaining height for the details, and the second is fixed at
            ' 70 pixels for the button bar.
            fond.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            fond.RowStyles.Add(New RowStyle(SizeType.Absolute, 70))
            fenetre.Controls.Add(fond)

            Dim details As New TableLayoutPanel With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 2,
                .RowCount = titres.Length,
                .AutoScroll = True,
                .Padding = New Padding(6, 7, 6, 7)
            }
            details.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 230))
            details.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            For i = 0 To titres.Length - 1
                ' The last row, the file path, is 95 pixels tall to leave room for a wrapped long
                ' path. The other rows are 54.
                details.RowStyles.Add(New RowStyle(SizeType.Absolute, If(i = titres.Length - 1, 95, 54)))
                details.Controls.Add(New Label With {
                    .Text = titres(i),
                    .Dock = DockStyle.Fill,
                    .TextAlign = ContentAlignment.MiddleLeft,
                    .ForeColor = Color.FromArgb(14, 75, 132),
                    .Font = New Font("Segoe UI", 10.4F, FontStyle.Bold)
                }, 0, i)
                Dim champ As New TextBox With {
                    .Text = valeurs(i),
                    .ReadOnly = True,
                    .Multiline = i = titres.Length - 1,
                    .Dock = DockStyle.Fill,
                    .BackColor = Color.FromArgb(246, 249, 253),
                    .Margin = New Padding(4, 8, 4, 8),
                    .BorderStyle = BorderStyle.FixedSingle
                }
                details.Controls.Add(champ, 1, i)
            Next
            fond.Controls.Add(details, 0, 0)

            Dim boutons As New FlowLayoutPanel With {
                .Dock = DockStyle.Fill,
                .FlowDirection = FlowDirection.RightToLeft,
                .WrapContents = False
            }
            Dim fermer As New Button() With {
                .Text = L("Fermer", "Close"),
                .Width = 170,
                .Height = 45,
                .DialogResult = DialogResult.OK,
                .BackColor = bleu,
                .ForeColor = Color.White,
                .FlatStyle = FlatStyle.Flat
            }
            boutons.Controls.Add(fermer)
            fond.Controls.Add(boutons, 0, 1)
            fenetre.AcceptButton = fermer
            fenetre.ShowDialog(FindForm())
        End Using
    End Sub

    ''' <summary>
    ''' Same card layout as the archive indicators, filled with the four import counters. Card i
    ''' pairs titres(i) with valeurs(i).
    ''' </summary>
    Private Sub InitialiserIndicateursImport()
        indicateursImport.Dock = DockStyle.Fill
        indicateursImport.ColumnCount = 4
        indicateursImport.RowCount = 1
        indicateursImport.Padding = New Padding(0, 3, 0, 7)
        indicateursImport.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        For i = 0 To 3
            indicateursImport.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25))
        Next

        Dim titres = New String() {
            L("LIGNES LUES", "ROWS READ"),
            L("PRÊTES À IMPORTER", "READY TO IMPORT"),
            L("DOUBLONS EXACTS", "EXACT DUPLICATES"),
            L("LIGNES À VÉRIFIER", "ROWS TO REVIEW")
        }
        Dim valeurs = New Label() {lblImportTotal, lblImportPretes, lblImportDoublons, lblImportVerifier}
        For i = 0 To 3
            Dim carte As New TableLayoutPanel With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 1,
                .RowCount = 2,
                .BackColor = Color.FromArgb(241, 247, 255),
                .CellBorderStyle = TableLayoutPanelCellBorderStyle.Single,
                .Margin = New Padding(2, 2, 9, 2),
                .Padding = New Padding(12, 8, 10, 7)
            }
            carte.RowStyles.Add(New RowStyle(SizeType.Percent, 54))
            carte.RowStyles.Add(New RowStyle(SizeType.Percent, 46))
            carte.Controls.Add(New Label With {
                .Text = titres(i),
                .Dock = DockStyle.Fill,
                .Font = New Font("Segoe UI", 10.1F, FontStyle.Bold),
                .ForeColor = Color.FromArgb(12, 73, 134),
                .TextAlign = ContentAlignment.MiddleLeft,
                .AutoEllipsis = False,
                .Margin = Padding.Empty
            }, 0, 0)
            valeurs(i).Dock = DockStyle.Fill
            valeurs(i).Font = New Font("Segoe UI", 16.0F, FontStyle.Bold)
            valeurs(i).ForeColor = bleu
            valeurs(i).TextAlign = ContentAlignment.MiddleLeft
            valeurs(i).Margin = Padding.Empty
            valeurs(i).Text = "0"
            carte.Controls.Add(valeurs(i), 0, 1)
            indicateursImport.Controls.Add(carte, i, 0)
        Next
    End Sub

    ''' <summary>
    ''' Returns an empty list when no rows are loaded or when DestinationImport names no screen in
    ''' the catalogue. Otherwise it returns one evaluation per imported row, in file order.
    ''' </summary>
    Private Function EvaluerLignesImport() As List(Of LigneImportControle)
        Dim evaluations As New List(Of LigneImportControle)
        If importLignes.Count = 0 Then Return evaluations
        Dim destination = DestinationImport()
        Dim ecran = Catalogue.CreerEcrans().FirstOrDefault(Function(x) x.Titre = destination)
        If ecran Is Nothing Then Return evaluations
        ' Case-insensitive set of the screen's field names. TryGetValue below returns the screen's
        ' own spelling, so an import column "objet" is stored under the field's exact name.
        Dim champs = New HashSet(Of String)(ecran.Champs, StringComparer.OrdinalIgnoreCase)
        Dim fichesBase = New HashSet(Of String)(StringComparer.Ordinal)
        ' Fingerprints of every stored record for this destination are collected once, before any
        ' row is examined.
        For Each fiche In depot.Lire(destination)
            fichesBase.Add(JsonSerializer.Serialize(New SortedDictionary(Of String, String)(fiche.Valeurs, StringComparer.OrdinalIgnoreCase)))
        Next
        Dim fichesFichier = New HashSet(Of String)(StringComparer.Ordinal)

        ' Import columns that match no field are dropped, and values are trimmed with null turned
        ' into "". If two columns differ only by case, the later one overwrites the earlier.
        For Each ligne In importLignes
            Dim fiche As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each pair In ligne
                Dim nom As String = Nothing
                If champs.TryGetValue(pair.Key, nom) Then fiche(nom) = If(pair.Value, "").Trim()
            Next
            Dim manque = ""
            ' The no-recognized-column case is tested first. After that, required fields are
            ' checked only for the four listed destinations. Any other destination accepts a row
            ' with at least one recognized field.
            If fiche.Count = 0 Then
                manque = L("Aucune colonne reconnue", "No recognized column")
            ElseIf destination = "Bénéficiaires" AndAlso String.IsNullOrWhiteSpace(Valeur(fiche, "Nom du bénéficiaire")) Then
                manque = L("Nom du bénéficiaire obligatoire", "Payee name required")
            ElseIf destination = "Toutes mes factures" AndAlso String.IsNullOrWhiteSpace(Valeur(fiche, "Objet", "Bénéficiaire")) Then
                manque = L("Objet ou bénéficiaire obligatoire", "Bill description or payee required")
            ElseIf destination = "Tous mes revenus" AndAlso String.IsNullOrWhiteSpace(Valeur(fiche, "Source du revenu", "Personne")) Then
                manque = L("Source ou personne obligatoire", "Income source or person required")
            ElseIf destination = "Catégories" AndAlso String.IsNullOrWhiteSpace(Valeur(fiche, "Nom de la catégorie")) Then
                manque = L("Nom de catégorie obligatoire", "Category name required")
            End If
            ' Incomplete rows skip fingerprinting entirely. They are never counted as duplicates
            ' and never reserve a fingerprint that later rows could collide with.
            If manque.Length > 0 Then
                evaluations.Add(New LigneImportControle(fiche, L("À vérifier", "Review"), manque, False, False))
                Continue For
            End If

            ' The SortedDictionary makes key order irrelevant, and the JSON text is compared
            ' ordinally, so values must match exactly, including case. A row mapped to
            ' {Objet:"Eau", Montant:"12"} and a stored record with those same two pairs give the
            ' same string. A stored record with an extra key, even an empty one, does not match.
            Dim empreinte = JsonSerializer.Serialize(New SortedDictionary(Of String, String)(fiche, StringComparer.OrdinalIgnoreCase))
            ' OrElse short-circuits. A row already in the database is marked duplicate without
            ' being added to fichesFichier. A repeat within the file is caught because Add returns
            ' False for a fingerprint already seen earlier in the same file.
            If fichesBase.Contains(empreinte) OrElse Not fichesFichier.Add(empreinte) Then
                evaluations.Add(New LigneImportControle(fiche, L("Doublon exact", "Exact duplicate"), L("Fiche identique dans la base ou le fichier", "Identical record in database or file"), False, True))
            Else
                evaluations.Add(New LigneImportControle(fiche, L("Prête", "Ready"), L("Enregistrement possible après confirmation", "Can be saved after confirmation"), True, False))
            End If
        Next
        Return evaluations
    End Function

    ''' <summary>
    ''' Like the archives help, this does nothing outside the import section.
    ''' </summary>
    Private Sub OuvrirAideImport()
        If rubrique.Titre <> "Importer des données" Then Return
        Using aide As New CentreAide(If(anglais, "en", "fr"), "Importer des données", False)
            aide.ShowDialog(FindForm())
        End Using
    End Sub

    ''' <summary>
    ''' Shows counts only and writes nothing. The check can be run any number of times before
    ''' confirming.
    ''' </summary>
    Private Sub VerifierImport()
        If importLignes.Count = 0 Then
            MessageBox.Show(L("Choisissez d’abord un CSV ou un fichier Excel (.xlsx).", "Choose a CSV or Excel (.xlsx) file first."),
                            L("Contrôle de l’import", "Import check"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim evaluations = EvaluerLignesImport()
        ' AsEnumerable makes Count resolve to the LINQ overload with a predicate rather than the
        ' List's Count property.
        Dim pretes = evaluations.AsEnumerable().Count(Function(x) x.Prete)
        Dim doublons = evaluations.AsEnumerable().Count(Function(x) x.Doublon)
        ' Rows still to review are whatever is neither ready nor duplicate. For example, 10 rows
        ' with 6 ready and 3 duplicates leave 1 to review, which switches the icon to a warning.
        ' If evaluation returned an empty list, all four counts show 0 with the information icon.
        Dim aVerifier = evaluations.Count - pretes - doublons
        MessageBox.Show(L("Lignes lues : ", "Rows read: ") & evaluations.Count.ToString() & Environment.NewLine &
                        L("Prêtes à importer : ", "Ready to import: ") & pretes.ToString() & Environment.NewLine &
                        L("Doublons exacts : ", "Exact duplicates: ") & doublons.ToString() & Environment.NewLine &
                        L("À vérifier : ", "To review: ") & aVerifier.ToString() & Environment.NewLine & Environment.NewLine &
                        L("Le contrôle n'enregistre rien. Consultez la colonne Détail avant de confirmer.",
                          "This check saves nothing. Review the Details column before confirming."),
                        L("Contrôle de l’import", "Import check"), MessageBoxButtons.OK,
                        If(aVerifier > 0, MessageBoxIcon.Warning, MessageBoxIcon.Information))
    End Sub

End Class
