' Actualiser rebuilds the grid for whichever section is selected. It builds a fresh DataTable from
' the section's source: the document store, the Excel or PDF report builders, the import preview
' or bank data. As it fills the table it applies the combo-box filters and the search test, and
' updates that section's counter labels. Once the table is bound to the grid, it sets per-section
' column widths, row highlighting, hides the ID column and writes the status text. An invalid
' period jumps straight to Terminer, so the grid still receives a table with a single Information
' column.
Imports System.Data.Common
Imports System.Globalization
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports System.Xml.Serialization

Partial Public NotInheritable Class PanneauDocuments
    Inherits UserControl

    ''' <summary>
    ''' Replaces the grid's DataSource on every call, so any styling set earlier is lost; that is
    ''' why all column and row styling is applied after the binding at Terminer.
    ''' </summary>
    Private Sub Actualiser()
        ' A new table on each call keeps columns from the previously shown section from carrying
        ' over.
        Dim donnees As New DataTable()
        Select Case rubrique.Titre

            Case "Mes documents"
                ' The untranslated "ID" column must stay first, because it is hidden later by
                ' index 0 and never by name.
                Dim colonnes = {"ID", L("Date", "Date"), L("Document", "Document"), L("Type", "Type"), L("Référence", "Reference"), L("Fichier", "File"), L("État", "Status")}
                For Each colonne In colonnes : donnees.Columns.Add(colonne) : Next
                Dim lignes = depot.Lire("Mes documents")
                ' Receives the full list, before any filter below is applied.
                ActualiserTypesDocuments(lignes)
                ' These four counters are computed over every stored document, so they ignore the
                ' type, file, year and search filters applied to the grid rows.
                Dim total = lignes.Count
                Dim presents = 0
                Dim manquants = 0
                Dim anneeCourante = 0
                For Each ligne In lignes
                    Dim valeurs = ligne.Valeurs
                    Dim fichier = Valeur(valeurs, "Fichier")
                    If FichierDisponible(fichier) Then presents += 1
                    ' A row with an empty file name is never counted as missing; only a named file
                    ' that is not found counts.
                    If fichier.Length > 0 AndAlso Not FichierDisponible(fichier) Then manquants += 1
                    ' A date that does not parse compares equal to Nothing, which has year 1, so
                    ' it never counts as the current year.
                    If DateDocument(Valeur(valeurs, "Date du document", "Date")).Year = DateTime.Today.Year Then anneeCourante += 1
                Next
                lblTotalDocuments.Text = total.ToString(CultureInfo.InvariantCulture)
                lblDocumentsDisponibles.Text = presents.ToString(CultureInfo.InvariantCulture)
                lblDocumentsManquants.Text = manquants.ToString(CultureInfo.InvariantCulture)
                lblDocumentsAnnee.Text = anneeCourante.ToString(CultureInfo.InvariantCulture)
                ' Newest first; equal dates fall back to the higher Id. Undated rows sort as the
                ' minimum date and end up last.
                For Each ligne In lignes.OrderByDescending(Function(item) DateDocument(Valeur(item.Valeurs, "Date du document", "Date"))).ThenByDescending(Function(item) item.Id)
                    Dim valeurs = ligne.Valeurs
                    Dim dateTexte = Valeur(valeurs, "Date du document", "Date")
                    If Not FiltresAnneeDate(dateTexte) Then Continue For
                    Dim nom = Valeur(valeurs, "Nom du document", "Nom")
                    Dim type = Valeur(valeurs, "Type de document", "Type")
                    Dim reference = Valeur(valeurs, "Facture associée", "Rubrique")
                    Dim fichier = Valeur(valeurs, "Fichier")
                    Dim disponible = FichierDisponible(fichier)
                    ' Three states: empty file name gives "No file", otherwise the file's presence
                    ' decides between "Available" and "Missing".
                    Dim etat = If(fichier.Length = 0, L("Sans fichier", "No file"), If(disponible, L("Présent", "Available"), L("Manquant", "Missing")))
                    ' Index 0 means all types; otherwise the type text must equal the selected
                    ' item, ignoring case.
                    If filtreTypeDocument.SelectedIndex > 0 AndAlso Not String.Equals(type, Convert.ToString(filtreTypeDocument.SelectedItem), StringComparison.CurrentCultureIgnoreCase) Then Continue For
                    ' Index 1 keeps available files, 2 keeps named but missing files, 3 keeps rows
                    ' without a file; any other index keeps everything.
                    Select Case filtreFichierDocument.SelectedIndex
                        Case 1 : If Not disponible Then Continue For
                        Case 2 : If fichier.Length = 0 OrElse disponible Then Continue For
                        Case 3 : If fichier.Length > 0 Then Continue For
                    End Select
                    ' Search also matches beneficiary, category, keywords and notes, even though
                    ' those fields are not shown as columns.
                    If Not CorrespondRecherche(nom, type, reference, Valeur(valeurs, "Bénéficiaire"), Valeur(valeurs, "Catégorie"), Valeur(valeurs, "Mots clés"), Valeur(valeurs, "Notes"), fichier) Then Continue For
                    Dim date_ = DateDocument(dateTexte)
                    ' An unparsed date keeps its raw text; a parsed 5 March 2024 is shown as
                    ' 05.03.2024.
                    donnees.Rows.Add(ligne.Id.ToString(CultureInfo.InvariantCulture), If(date_ = Nothing, dateTexte, date_.ToString("dd.MM.yyyy")), nom, type, reference, fichier, etat)
                Next

            Case "Archives annuelles"
                ' Onglet en lecture seule : il réunit les documents personnels et les rapports générés.
                Dim colonnes = {"ID", L("Date", "Date"), L("Document", "Document"), L("Type", "Type"), L("Origine", "Source"), L("Référence", "Reference"), L("Fichier", "File"), L("État", "Status")}
                For Each colonne In colonnes : donnees.Columns.Add(colonne) : Next
                ' Item3 marks rows from the generated reports store. Both stores are read with the
                ' same field names, so the lookups below serve both kinds.
                Dim lignes As New List(Of Tuple(Of Long, Dictionary(Of String, String), Boolean))
                For Each ligne In depot.Lire("Mes documents")
                    lignes.Add(Tuple.Create(ligne.Id, ligne.Valeurs, False))
                Next
                For Each ligne In depot.Lire("Rapports générés")
                    lignes.Add(Tuple.Create(ligne.Id, ligne.Valeurs, True))
                Next

                Dim total = 0
                Dim rapports = 0
                Dim presents = 0
                Dim manquants = 0
                ' Same ordering as in Mes documents. The sort is stable, so at an equal date and
                ' Id, personal documents stay ahead of reports because they were added first.
                For Each element In lignes.OrderByDescending(Function(item) DateDocument(Valeur(item.Item2, "Date du document", "Date"))).ThenByDescending(Function(item) item.Item1)
                    Dim valeurs = element.Item2
                    Dim estRapport = element.Item3
                    ' 1 keeps only personal documents and 2 keeps only generated reports.
                    If filtreOrigineArchives.SelectedIndex = 1 AndAlso estRapport Then Continue For
                    If filtreOrigineArchives.SelectedIndex = 2 AndAlso Not estRapport Then Continue For

                    Dim dateTexte = Valeur(valeurs, "Date du document", "Date")
                    Dim dateObjet = DateDocument(dateTexte)
                    ' The year filter is tested inline here; once a year is chosen, undated rows
                    ' are dropped.
                    If annee.SelectedIndex > 0 Then
                        If dateObjet = Nothing OrElse dateObjet.Year.ToString(CultureInfo.InvariantCulture) <> Convert.ToString(annee.SelectedItem) Then Continue For
                    End If
                    Dim nom = Valeur(valeurs, "Nom du document", "Nom")
                    Dim type = Valeur(valeurs, "Type de document", "Type")
                    Dim reference = Valeur(valeurs, "Facture associée", "Rubrique")
                    Dim fichier = Valeur(valeurs, "Fichier")
                    Dim disponible = FichierDisponible(fichier)
                    Dim etat = If(fichier.Length = 0, L("Sans fichier", "No file"), If(disponible, L("Présent", "Available"), L("Manquant", "Missing")))
                    ' Same index meanings as the file filter in Mes documents: 1 available, 2
                    ' missing, 3 no file.
                    Select Case filtreEtatArchives.SelectedIndex
                        Case 1 : If Not disponible Then Continue For
                        Case 2 : If fichier.Length = 0 OrElse disponible Then Continue For
                        Case 3 : If fichier.Length > 0 Then Continue For
                    End Select
                    ' L'origine est affichée en clair et entre dans la recherche.
                    Dim origine = If(estRapport, L("Rapport généré", "Generated report"), L("Document personnel", "Personal document"))
                    ' The status text is searchable here, so typing the missing label finds
                    ' missing files.
                    If Not CorrespondRecherche(nom, type, origine, reference, Valeur(valeurs, "Catégorie"), Valeur(valeurs, "Mots clés"), fichier, etat) Then Continue For

                    ' Unlike Mes documents, these counters only count rows that passed every
                    ' filter, so they match the grid.
                    total += 1
                    If estRapport Then rapports += 1
                    If disponible Then presents += 1
                    ' Un fichier référencé mais introuvable compte comme manquant.
                    If fichier.Length > 0 AndAlso Not disponible Then manquants += 1
                    donnees.Rows.Add(element.Item1.ToString(CultureInfo.InvariantCulture), If(dateObjet = Nothing, dateTexte, dateObjet.ToString("dd.MM.yyyy")), nom, type, origine, reference, fichier, etat)
                Next
                ' N0 with the current culture adds group separators, so 1234 shows as "1,234"
                ' under an English culture.
                lblTotalArchives.Text = total.ToString("N0", CultureInfo.CurrentCulture)
                lblRapportsArchives.Text = rapports.ToString("N0", CultureInfo.CurrentCulture)
                lblPresentsArchives.Text = presents.ToString("N0", CultureInfo.CurrentCulture)
                lblManquantsArchives.Text = manquants.ToString("N0", CultureInfo.CurrentCulture)

            Case "Exporter vers Excel"
                ' With the start after the end, no rows are built; the table keeps one Information
                ' column and the counters are reset to 0 before jumping to the binding.
                If debut.Value.Date > fin.Value.Date Then
                    donnees.Columns.Add(L("Information", "Information"))
                    ActualiserIndicateursExcel(0)
                    GoTo Terminer
                End If
                Dim rapport = DonneesRapportExcel()
                For Each titre In rapport.Item1 : donnees.Columns.Add(titre) : Next
                ' Each report row is a sequence of cell texts, turned into an object array in the
                ' same order as the headers added above.
                For Each ligne In rapport.Item2 : donnees.Rows.Add(ligne.Cast(Of Object)().ToArray()) : Next
                ActualiserIndicateursExcel(donnees.Rows.Count)

            Case "Créer un PDF"
                If debut.Value.Date > fin.Value.Date Then
                    donnees.Columns.Add(L("Information", "Information"))
                    ' This label is set directly here and not by ActualiserIndicateursPdf.
                    lblLignesPdf.Text = "0"
                    ActualiserIndicateursPdf(0)
                    GoTo Terminer
                End If
                Dim rapport = DonneesRapport()
                For Each titre In rapport.Item1 : donnees.Columns.Add(titre) : Next
                For Each ligne In rapport.Item2 : donnees.Rows.Add(ligne.Cast(Of Object)().ToArray()) : Next
                ActualiserIndicateursPdf(donnees.Rows.Count)

            Case "Importer des données"
                ' The results are read by index alongside importLignes, so result i describes
                ' import line i.
                Dim resultats = EvaluerLignesImport()
                lblImportTotal.Text = resultats.Count.ToString("N0", CultureInfo.CurrentCulture)
                lblImportPretes.Text = resultats.AsEnumerable().Count(Function(r) r.Prete).ToString("N0", CultureInfo.CurrentCulture)
                lblImportDoublons.Text = resultats.AsEnumerable().Count(Function(r) r.Doublon).ToString("N0", CultureInfo.CurrentCulture)
                ' "To check" covers each line that is neither ready nor a duplicate.
                lblImportVerifier.Text = resultats.AsEnumerable().Count(Function(r) Not r.Prete AndAlso Not r.Doublon).ToString("N0", CultureInfo.CurrentCulture)
                fichierImportAffiche.Text = If(String.IsNullOrWhiteSpace(fichierImport), L("Aucun fichier sélectionné", "No file selected"), L("Fichier : ", "File: ") & IO.Path.GetFileName(fichierImport))
                donnees.Columns.Add(L("N°", "No."))
                donnees.Columns.Add(L("Contrôle import", "Import status"))
                donnees.Columns.Add(L("Détail du contrôle", "Check details"))
                Dim nomsColonnesImport As New List(Of String)()
                ' Column names come from the first import line's keys only; keys that appear only
                ' in later lines get no column.
                For Each entete In importLignes.Take(1)
                    nomsColonnesImport.AddRange(entete.Keys)
                Next
                For Each nomInitial In nomsColonnesImport
                    Dim nomColonne = nomInitial
                    Dim compteur = 2
                    ' Avoids clashes with the three fixed columns and earlier names: a file column
                    ' named "No." becomes "No. (2)", then "No. (3)" for a second one.
                    While donnees.Columns.Contains(nomColonne)
                        nomColonne = nomInitial & " (" & compteur.ToString() & ")"
                        compteur += 1
                    End While
                    donnees.Columns.Add(nomColonne)
                Next
                ' The preview shows at most 100 lines. Values are still read with the original
                ' field name, so renamed columns keep their data.
                For i = 0 To Math.Min(importLignes.Count, 100) - 1
                    Dim ligneTableau As New List(Of Object) From {(i + 1).ToString(), resultats(i).Etat, resultats(i).Detail}
                    For Each champ In nomsColonnesImport
                        ligneTableau.Add(Valeur(importLignes(i), champ))
                    Next
                    donnees.Rows.Add(ligneTableau.ToArray())
                Next

            Case Else
                ' Les comptes et les paiements viennent des données bancaires ; les autres sources
                ' viennent des fiches enregistrées.
                Dim sourceRapportCourante = Convert.ToString(sourceRapport.SelectedItem)
                ' Without a selection, the default source is "Toutes mes factures".
                If String.IsNullOrEmpty(sourceRapportCourante) Then sourceRapportCourante = "Toutes mes factures"
                If sourceRapportCourante = "Mes comptes" OrElse sourceRapportCourante = "Paiements effectués" Then
                    Dim vue = DonneesBancaires(sourceRapportCourante)
                    For Each colonne As DataColumn In vue.Columns : donnees.Columns.Add(colonne.ColumnName) : Next
                    For Each ligneBanque As DataRow In vue.Rows
                        ' Pour les paiements, seules les lignes avec une sortie sont gardées.
                        If sourceRapportCourante = "Paiements effectués" AndAlso String.IsNullOrWhiteSpace(Convert.ToString(ligneBanque("Sortie"))) Then Continue For
                        ' All cells are joined with spaces into one text, so the search can match
                        ' any column.
                        If Not CorrespondRecherche({String.Join(" ", ligneBanque.ItemArray.Select(Function(v) Convert.ToString(v)))}) Then Continue For
                        donnees.Rows.Add(ligneBanque.ItemArray)
                    Next
                    ' Leaves the Select here, skipping the record path below, and goes on to the
                    ' binding.
                    Exit Select
                End If
                donnees.Columns.Add("ID")
                ' Headers and row values both come from ChampsSelection in the same order, and ID
                ' comes first, so each value falls under its own header.
                For Each champ In ChampsSelection(sourceRapportCourante) : donnees.Columns.Add(champ) : Next
                For Each ligne In LireSelection(sourceRapportCourante)
                    Dim valeurs As New List(Of Object) From {ligne.Id.ToString()}
                    For Each champ In ChampsSelection(sourceRapportCourante) : valeurs.Add(Valeur(ligne.Valeurs, champ)) : Next
                    donnees.Rows.Add(valeurs.ToArray())
                Next
        End Select

Terminer:
        ' Column and row styling can only be applied once the grid has generated its columns from
        ' the table.
        tableau.DataSource = donnees
        If rubrique.Titre = "Créer un PDF" Then AjusterColonnesPdf()
        If rubrique.Titre = "Exporter vers Excel" Then AjusterColonnesExcel()
        If rubrique.Titre = "Archives annuelles" Then
            ' Widths are set by column index; any column past the eighth takes the last width, and
            ' MinimumWidth wins when it is larger.
            Dim largeurs = {70, 140, 330, 160, 210, 230, 370, 140}
            For Each colonne As DataGridViewColumn In tableau.Columns
                colonne.Width = Math.Max(colonne.MinimumWidth, largeurs(Math.Min(colonne.Index, largeurs.Length - 1)))
                colonne.HeaderCell.Style.WrapMode = DataGridViewTriState.True
                ' Turning off sorting keeps the date order built above visible.
                colonne.SortMode = DataGridViewColumnSortMode.NotSortable
                ' The header is matched against the same translated label used for the columns, so
                ' the comparison works in either language.
                If colonne.HeaderText = L("État", "Status") Then
                    ' Les fichiers manquants sont surlignés en orangé pâle.
                    For Each ligne As DataGridViewRow In tableau.Rows
                        If Convert.ToString(ligne.Cells(colonne.Index).Value) = L("Manquant", "Missing") Then ligne.DefaultCellStyle.BackColor = Color.FromArgb(255, 244, 234)
                    Next
                End If
            Next
            tableau.AutoResizeColumnHeadersHeight()
        End If
        If rubrique.Titre = "Importer des données" Then
            For Each colonne As DataGridViewColumn In tableau.Columns
                ' Column 0 (No.) gets 75, column 2 (details) gets 315, and every other column gets
                ' 205.
                colonne.Width = Math.Max(colonne.MinimumWidth, If(colonne.Index = 0, 75, If(colonne.Index = 2, 315, 205)))
                colonne.HeaderCell.Style.WrapMode = DataGridViewTriState.True
                ' Without sorting, grid row i stays import line i, which the highlighting below
                ' relies on.
                colonne.SortMode = DataGridViewColumnSortMode.NotSortable
            Next
            tableau.AutoResizeColumnHeadersHeight()
            ' The lines are evaluated again here; the loop is bounded by both counts so it stays
            ' within the preview's 100-row cap.
            Dim controles = EvaluerLignesImport()
            For i = 0 To Math.Min(tableau.Rows.Count, controles.Count) - 1
                ' Gris bleuté pour les doublons, orangé pâle pour les lignes à vérifier.
                If controles(i).Doublon Then
                    tableau.Rows(i).DefaultCellStyle.BackColor = Color.FromArgb(239, 242, 247)
                ElseIf Not controles(i).Prete Then
                    tableau.Rows(i).DefaultCellStyle.BackColor = Color.FromArgb(255, 245, 233)
                End If
            Next
        End If
        ' The ID stays in the bound data but is hidden in the two document sections.
        If tableau.Columns.Count > 0 AndAlso (rubrique.Titre = "Mes documents" OrElse rubrique.Titre = "Archives annuelles") Then tableau.Columns(0).Visible = False
        If rubrique.Titre = "Archives annuelles" Then
            statut.Text = L("Archives affichées : ", "Archives displayed: ") & donnees.Rows.Count.ToString("N0", CultureInfo.CurrentCulture) & L("  •  Ouvrir et consulter sans modifier les fichiers  •  Sauvegardez Data\Documents et Data\Rapports avec SQLite.", "  •  Open and inspect without changing files  •  Back up Data\Documents and Data\Rapports with SQLite.")
            statut.ForeColor = Color.FromArgb(57, 71, 93)
        ElseIf rubrique.Titre = "Mes documents" Then
            statut.Text = L("Documents affichés : ", "Documents displayed: ") & donnees.Rows.Count.ToString() & L("    •    Les rapports générés restent dans Archives annuelles.", "    •    Generated reports remain in Yearly archives.")
        ElseIf rubrique.Titre = "Exporter vers Excel" Then
            ' Uses the same period test as the table-building step, so the red error text appears
            ' exactly when the table was left without rows.
            statut.Text = If(debut.Value.Date > fin.Value.Date, L("Période invalide : la date de début doit précéder la date de fin.", "Invalid period: start date must be before or equal to end date."), L("Lignes dans le futur fichier Excel/CSV : ", "Rows in the future Excel/CSV file: ") & donnees.Rows.Count.ToString() & L("    •    Aucun mouvement bancaire n'est créé.", "    •    No bank transaction is created."))
            statut.ForeColor = If(debut.Value.Date > fin.Value.Date, Color.DarkRed, Color.FromArgb(57, 71, 93))
        ElseIf rubrique.Titre = "Importer des données" Then
            ' Shows shown rows against the total, for example "100 / 250" when 250 lines were
            ' read.
            statut.Text = L("Aperçu : ", "Preview: ") & Math.Min(importLignes.Count, 100).ToString() & " / " & importLignes.Count.ToString() & L(" lignes  •  Vérifiez les contrôles avant d'importer  •  Aucun mouvement bancaire créé.", " rows  •  Check results before import  •  No bank transaction created.")
            statut.ForeColor = Color.FromArgb(57, 71, 93)
        ElseIf rubrique.Titre = "Créer un PDF" Then
            statut.Text = If(debut.Value.Date > fin.Value.Date, L("Période invalide : la date de début doit précéder la date de fin.", "Invalid period: start date must be before or equal to end date."), L("Lignes dans le futur PDF : ", "Rows in the future PDF: ") & donnees.Rows.Count.ToString() & L("    •    Aucun paiement n'est déclenché.", "    •    No payment is initiated."))
            statut.ForeColor = If(debut.Value.Date > fin.Value.Date, Color.DarkRed, Color.FromArgb(57, 71, 93))
        Else
            ' For other sections the status simply reports how many rows the grid received.
            statut.Text = If(rubrique.Titre = "Importer des données", L("Lignes prévisualisées : ", "Previewed rows: ") & Math.Min(importLignes.Count, 100).ToString() & " / " & importLignes.Count.ToString(), L("Enregistrements affichés : ", "Records displayed: ") & donnees.Rows.Count.ToString())
        End If
    End Sub

End Class
