' Builds report tables and manages document records for the panel, using the shared depot, grid
' tableau, date pickers debut and fin, search box recherche and current section rubrique. Report
' data starts in DonneesRapportExcel, which checks the date range and calls DonneesRapport; that
' either hands bank sources to DonneesRapportBancaire or pairs ChampsSelection columns with
' LireSelection records, then keeps rows dated inside the range. Document actions resolve the
' grid's selected row, either through its ID in the first cell or through the column headed with
' the file label. They then open an edit or rename dialog, delete the record, or open or print the
' file through the shell. Each change is saved through depot and followed by Actualiser only when
' the dialog ends with OK or the deletion is confirmed.
Partial Public NotInheritable Class PanneauDocuments
    Inherits UserControl

    ''' <summary>
    ''' The BanqueLocale is opened on the depot's path and disposed when the Using block exits, even
    ''' though the returned table lives on. "Mes comptes" yields the account table, and every other
    ''' title yields movements read with the arguments 0L and False.
    ''' </summary>
    Private Function DonneesBancaires(titre As String) As DataTable
        Using banque As New BanqueLocale(depot.Chemin)
            If titre = "Mes comptes" Then Return banque.Comptes()
            Return banque.Mouvements(0L, False)
        End Using
    End Function

    ''' <summary>
    ''' Returns column headers and matching rows as strings. The header list leaves out any column
    ''' named ID in any letter case, and each row is built in the same order as that list, so both
    ''' stay aligned.
    ''' </summary>
    Private Function DonneesRapportBancaire(titre As String) As Tuple(Of List(Of String), List(Of List(Of String)))
        Dim champs As New List(Of String)
        Dim lignes As New List(Of List(Of String))
        Dim table As DataTable = DonneesBancaires(titre)
        For Each column As DataColumn In table.Columns
            If Not column.ColumnName.Equals("ID", StringComparison.OrdinalIgnoreCase) Then champs.Add(column.ColumnName)
        Next
        For Each rangee As DataRow In table.Rows
            ' For payments, rows whose "Sortie" is blank are skipped, and Convert.ToString turns
            ' DBNull into an empty string, so null outflows are skipped too.
            If titre = "Paiements effectués" AndAlso String.IsNullOrWhiteSpace(Convert.ToString(rangee("Sortie"))) Then Continue For
            ' Accounts are dated by their opening balance date and movements by "Date".
            Dim colonneDate As String = If(titre = "Mes comptes", "Date solde initial", "Date")
            Dim dateLigne As Date
            ' Only dates that parse under the current culture are range-checked; a row with an
            ' empty or unreadable date is kept. Example: with the range 01.01 to 31.03, a row
            ' dated 15.04 is dropped.
            If Date.TryParse(Convert.ToString(rangee(colonneDate)), dateLigne) Then
                If dateLigne.Date < debut.Value.Date OrElse dateLigne.Date > fin.Value.Date Then Continue For
            End If
            Dim ligne As List(Of String) = champs.Select(Function(col) Convert.ToString(rangee(col))).ToList()
            ' The search test runs on the row's values joined by spaces, so a term can match any
            ' column.
            If CorrespondRecherche(String.Join(" ", ligne)) Then lignes.Add(ligne)
        Next
        Return Tuple.Create(champs, lignes)
    End Function

    ''' <summary>
    ''' Chooses the report columns for a section. Three titles use fixed lists. Any other title
    ''' looks up its screen in a freshly created catalogue and takes at most its first 12 fields,
    ''' and an unknown title falls back to "Nom" and "Montant".
    ''' </summary>
    Private Function ChampsSelection(titre As String) As List(Of String)
        Select Case titre
            Case "Mes documents", "Archives annuelles"
                Return New List(Of String) From {"Nom du document", "Type de document", "Date du document", "Fichier"}
            Case "Mes comptes"
                Return New List(Of String) From {"Nom du compte", "Établissement", "Devise", "IBAN"}
            Case "Factures à payer"
                Return New List(Of String) From {"Bénéficiaire", "Objet", "Montant (CHF)", "Date d’échéance", "Statut"}
            Case Else
                Dim ecran As EcranDefinition = Catalogue.CreerEcrans().FirstOrDefault(Function(e) e.Titre = titre)
                If ecran IsNot Nothing Then Return ecran.Champs.Take(12).ToList()
                Return New List(Of String) From {"Nom", "Montant"}
        End Select
    End Function

    Private Function LireSelection(titre As String) As List(Of FicheLocale)
        ' Bills to pay are read from the full bill list and annual archives from "Mes documents".
        ' No status filter is applied here; only the search test narrows the records.
        Dim source As String = If(titre = "Factures à payer", "Toutes mes factures", titre)
        If titre = "Archives annuelles" Then source = "Mes documents"
        Return depot.Lire(source).Where(Function(f) CorrespondRecherche(String.Join(" ", f.Valeurs.Values))).ToList()
    End Function

    ''' <summary>
    ''' Reads the record ID from cell 0 of the first selected row and looks it up in "Mes documents"
    ''' whatever the current section is. The result is Nothing when no row is selected, the cell is
    ''' not a whole number, or no record has that ID.
    ''' </summary>
    Private Function Selection() As FicheLocale
        If tableau.SelectedRows.Count = 0 Then Return Nothing
        Dim id As Long
        If Not Long.TryParse(Convert.ToString(tableau.SelectedRows(0).Cells(0).Value), id) Then Return Nothing
        Return depot.Lire("Mes documents").FirstOrDefault(Function(f) f.Id = id)
    End Function

    ''' <summary>
    ''' A rooted path is kept as is, while a relative name is joined to the folder that holds the
    ''' depot file. Example: the name "scan.pdf" next to a depot file in folder D gives D\scan.pdf.
    ''' A blank name gives "", which later fails the file-exists check.
    ''' </summary>
    Private Function CheminComplet(fichier As String) As String
        If String.IsNullOrWhiteSpace(fichier) Then Return ""
        Return If(IO.Path.IsPathRooted(fichier), fichier, IO.Path.Combine(IO.Path.GetDirectoryName(depot.Chemin), fichier))
    End Function

    ''' <summary>
    ''' Shows a modal form to create a record when fiche is Nothing, or to edit it otherwise. The
    ''' French and English label arrays are paired by index with the field keys, so both must keep
    ''' the same length and order.
    ''' </summary>
    Private Sub EditerDocument(fiche As FicheLocale)
        Dim champsDocument As String() = {"Nom du document", "Type de document", "Facture associée", "Bénéficiaire", "Date du document", "Catégorie", "Fichier", "Mots clés", "Notes"}
        Dim champsDocumentEn As String() = {"Document name", "Document type", "Linked bill", "Payee", "Document date", "Category", "File", "Keywords", "Notes"}

        Using saisie As New Form() With {
            .Text = L("Saisie — Mes documents", "Entry — My documents"),
            .Size = New Size(1150, 820),
            .MinimumSize = New Size(1060, 740),
            .StartPosition = FormStartPosition.CenterParent,
            .AutoScaleMode = AutoScaleMode.Dpi,
            .Font = New Font("Segoe UI", 10.5F),
            .BackColor = Color.White
        }
            Dim fondFormulaire As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2, .Padding = New Padding(16, 12, 16, 12)}
            fondFormulaire.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            fondFormulaire.RowStyles.Add(New RowStyle(SizeType.Absolute, 69))
            saisie.Controls.Add(fondFormulaire)

            Dim labelFont As New Font("Segoe UI", 10.5F, FontStyle.Bold)
            ' The width counts characters, not pixels: the longest label is 16 characters, and 16
            ' + 32 = 48, so the 350 floor is what applies.
            Dim labelWidth As Integer = Math.Max(350, Math.Max(champsDocument.Max(Function(texte) texte.Length), champsDocumentEn.Max(Function(texte) texte.Length)) + 32)
            Dim formulaireDocument As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .AutoScroll = True, .ColumnCount = 2, .RowCount = 9, .Padding = New Padding(8, 2, 8, 3)}
            formulaireDocument.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, labelWidth))
            formulaireDocument.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

            ' Rows 0 to 7 are fixed at 57 pixels and row 8 takes the rest, which suits the
            ' multi-line Notes field at index 8. Moving Notes elsewhere in the arrays would break
            ' this layout.
            For index As Integer = 0 To 7
                formulaireDocument.RowStyles.Add(New RowStyle(SizeType.Absolute, 57))
            Next
            formulaireDocument.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            fondFormulaire.Controls.Add(formulaireDocument, 0, 0)

            ' Keys ignore case so they line up with the record's case-insensitive value
            ' dictionary. The date has no entry here because it uses the picker.
            Dim champsSaisie As New Dictionary(Of String, TextBox)(StringComparer.OrdinalIgnoreCase)
            ' Only the displayed format follows the language; the saved text is always dd.MM.yyyy.
            Dim selecteurDate As New DateTimePicker() With {.Format = DateTimePickerFormat.Custom, .CustomFormat = L("dd.MM.yyyy", "MM/dd/yyyy"), .Width = 210, .Font = New Font("Segoe UI", 11), .Margin = New Padding(6, 8, 8, 6)}
            Dim dateInitiale As Date = If(fiche Is Nothing, Date.Today, DateDocument(Valeur(fiche.Valeurs, "Date du document")))
            ' A date that DateDocument could not read comes back as the default Date, which lies
            ' below DateTimePicker's minimum and would make the assignment throw, so today's date
            ' replaces it.
            selecteurDate.Value = If(dateInitiale = Nothing, Date.Today, dateInitiale)

            For index As Integer = 0 To champsDocument.Length - 1
                Dim champ As String = champsDocument(index)
                ' The Notes label is aligned to the top, with extra top padding, so it sits beside
                ' the first line of the multi-line box.
                Dim libelle As New Label() With {.Text = If(anglais, champsDocumentEn(index), champ), .Dock = DockStyle.Fill, .TextAlign = If(index = 8, ContentAlignment.TopLeft, ContentAlignment.MiddleLeft), .Font = labelFont, .AutoEllipsis = False, .AutoSize = False, .Padding = If(index = 8, New Padding(5, 14, 4, 0), New Padding(5, 0, 4, 0))}
                formulaireDocument.Controls.Add(libelle, 0, index)
                If champ = "Date du document" Then
                    formulaireDocument.Controls.Add(selecteurDate, 1, index)
                Else
                    Dim zone As New TextBox() With {.Text = If(fiche Is Nothing, "", Valeur(fiche.Valeurs, champ)), .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 11), .Margin = New Padding(6, 8, 8, 8)}
                    If champ = "Notes" Then
                        zone.Multiline = True
                        zone.ScrollBars = ScrollBars.Vertical
                    End If
                    champsSaisie(champ) = zone

                    ' The file row pairs the text box with a Browse button. The dialog writes the
                    ' full chosen path, which CheminComplet later keeps unchanged because it is
                    ' rooted.
                    If champ = "Fichier" Then
                        Dim rangeeFichier As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1, .Margin = Padding.Empty}
                        rangeeFichier.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
                        rangeeFichier.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 170))
                        rangeeFichier.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
                        rangeeFichier.Controls.Add(zone, 0, 0)

                        Dim ajout As New Button With {.Text = L("Parcourir...", "Browse..."), .Dock = DockStyle.Fill, .Margin = New Padding(5, 7, 8, 7), .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10.0!, FontStyle.Bold), .ForeColor = bleu, .BackColor = Color.White}
                        ajout.FlatAppearance.BorderColor = bleu
                        ' The handler captures the zone declared inside this loop pass, so it
                        ' fills the file box and not the box of a later field.
                        AddHandler ajout.Click, Sub()
                                                    Using dialogue As New OpenFileDialog() With {.Title = L("Choisir un fichier", "Choose a file")}
                                                        If dialogue.ShowDialog(saisie) = DialogResult.OK Then zone.Text = dialogue.FileName
                                                    End Using
                                                End Sub
                        rangeeFichier.Controls.Add(ajout, 1, 0)
                        formulaireDocument.Controls.Add(rangeeFichier, 1, index)
                    Else
                        formulaireDocument.Controls.Add(zone, 1, index)
                    End If
                End If
            Next

            Dim boutons As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False, .Padding = New Padding(6, 8, 6, 4)}
            Dim boutonEnregistrer As New Button With {.Text = L("Enregistrer", "Save"), .Width = 195, .Height = 48, .FlatStyle = FlatStyle.Flat, .BackColor = bleu, .ForeColor = Color.White, .Font = New Font("Segoe UI", 11, FontStyle.Bold), .Margin = New Padding(8, 0, 0, 0)}
            Dim boutonAnnuler As New Button With {.Text = L("Annuler", "Cancel"), .Width = 165, .Height = 48, .FlatStyle = FlatStyle.Flat, .BackColor = Color.White, .ForeColor = bleu, .Font = New Font("Segoe UI", 11, FontStyle.Bold), .DialogResult = DialogResult.Cancel}
            boutonEnregistrer.FlatAppearance.BorderColor = bleu
            boutonAnnuler.FlatAppearance.BorderColor = bleu
            AddHandler boutonEnregistrer.Click, Sub()
                                      ' Starting from a case-insensitive copy of the old values
                                      ' keeps any keys the form does not show. Reading the amount
                                      ' before the loop and writing it back afterwards leaves
                                      ' "Montant" unchanged by this dialog.
                                      Dim anciens As Dictionary(Of String, String) = If(fiche Is Nothing, New Dictionary(Of String, String), New Dictionary(Of String, String)(fiche.Valeurs, StringComparer.OrdinalIgnoreCase))
                                      Dim montantExistant As String = Valeur(anciens, "Montant")
                                      Dim nouvelleDate As String = selecteurDate.Value.ToString("dd.MM.yyyy")
                                      For Each champ In champsSaisie.Keys
                                          anciens(champ) = champsSaisie(champ).Text.Trim()
                                      Next
                                      anciens("Date du document") = nouvelleDate
                                      anciens("Montant") = montantExistant
                                      ' Saved under the current section's title; an ID of 0 is
                                      ' passed for a new record.
                                      depot.Enregistrer(rubrique.Titre, anciens, If(fiche Is Nothing, 0L, fiche.Id))
                                      ' Setting DialogResult to OK makes ShowDialog return OK,
                                      ' which triggers the refresh below.
                                      saisie.DialogResult = DialogResult.OK
                                      saisie.Close()
                                  End Sub
            boutons.Controls.Add(boutonEnregistrer)
            boutons.Controls.Add(boutonAnnuler)
            fondFormulaire.Controls.Add(boutons, 0, 1)
            ' Enter submits the form; because Notes does not accept Return, Enter pressed there
            ' also saves.
            saisie.AcceptButton = boutonEnregistrer
            saisie.CancelButton = boutonAnnuler

            ' Cancel, Escape and closing the window all return something other than OK, so no
            ' refresh takes place.
            If saisie.ShowDialog(FindForm()) = DialogResult.OK Then Actualiser()
        End Using
    End Sub

    Private Sub ModifierDocument()
        Dim fiche As FicheLocale = Selection()
        ' The exception is thrown before any dialog opens.
        If fiche Is Nothing Then Throw New InvalidOperationException(L("Choisissez un document.", "Select a document."))
        EditerDocument(fiche)
    End Sub
    ''' <summary>
    ''' Changes only the document name. The other values are copied unchanged and saved back under
    ''' "Mes documents" with the same ID. A name that is empty after trimming is rejected before
    ''' anything is saved.
    ''' </summary>
    Private Sub RenommerDocument()
        Dim fiche As FicheLocale = Selection()
        If fiche Is Nothing Then Throw New InvalidOperationException(L("Sélectionnez un document.", "Select a document."))
        Using formulaire As New Form() With {.Text = L("Renommer le document", "Rename document"), .Size = New Size(670, 245), .MinimumSize = New Size(560, 220), .StartPosition = FormStartPosition.CenterParent, .AutoScaleMode = AutoScaleMode.Dpi, .Font = New Font("Segoe UI", 10.5F), .BackColor = Color.White}
            Dim disposition As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .Padding = New Padding(18, 12, 18, 10)}
            disposition.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
            disposition.RowStyles.Add(New RowStyle(SizeType.Absolute, 52))
            disposition.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            formulaire.Controls.Add(disposition)
            disposition.Controls.Add(New Label() With {.Text = L("Nouveau nom du document :", "New document name:"), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 0)
            Dim nomDocument As New TextBox() With {.Text = Valeur(fiche.Valeurs, "Nom du document"), .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 11.5F)}
            disposition.Controls.Add(nomDocument, 0, 1)
            Dim boutons As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft}
            Dim boutonEnregistrer As New Button With {.Text = L("Enregistrer", "Save"), .Width = 175, .Height = 45, .FlatStyle = FlatStyle.Flat, .ForeColor = Color.White, .BackColor = bleu}
            Dim boutonAnnuler As New Button With {.Text = L("Annuler", "Cancel"), .Width = 145, .Height = 45, .DialogResult = DialogResult.Cancel}
            AddHandler boutonEnregistrer.Click, Sub()
                                      Dim nouveauNom As String = nomDocument.Text.Trim()
                                      If nouveauNom.Length = 0 Then Throw New InvalidOperationException(L("Le nom du document est obligatoire.", "Document name is required."))
                                      Dim nouvellesValeurs As New Dictionary(Of String, String)(fiche.Valeurs, StringComparer.OrdinalIgnoreCase)
                                      nouvellesValeurs("Nom du document") = nouveauNom
                                      depot.Enregistrer("Mes documents", nouvellesValeurs, fiche.Id)
                                      formulaire.DialogResult = DialogResult.OK
                                      formulaire.Close()
                                  End Sub
            boutons.Controls.Add(boutonEnregistrer)
            boutons.Controls.Add(boutonAnnuler)
            disposition.Controls.Add(boutons, 0, 2)
            formulaire.AcceptButton = boutonEnregistrer
            formulaire.CancelButton = boutonAnnuler
            If formulaire.ShowDialog(FindForm()) = DialogResult.OK Then Actualiser()
        End Using
    End Sub

    ''' <summary>
    ''' Finds the file column by its header in the current language, since the column's position is
    ''' not fixed. If no header matches, the path stays empty and the existence check throws
    ''' FileNotFoundException. The shell "print" verb sends the file to the application registered
    ''' for printing it.
    ''' </summary>
    Private Sub ImprimerDocument()
        If tableau.SelectedRows.Count = 0 Then Throw New InvalidOperationException(L("Choisissez un document.", "Select a document."))
        Dim chemin As String = ""
        For Each col As DataGridViewColumn In tableau.Columns
            If col.HeaderText = L("Fichier", "File") Then
                chemin = Convert.ToString(tableau.SelectedRows(0).Cells(col.Index).Value)
                Exit For
            End If
        Next
        Dim complet As String = CheminComplet(chemin)
        If Not IO.File.Exists(complet) Then Throw New IO.FileNotFoundException(L("Fichier introuvable", "File not found"), complet)
        OuvertureSysteme.Ouvrir(New ProcessStartInfo() With {.FileName = complet, .Verb = "print", .UseShellExecute = True})
    End Sub

    Private Sub SupprimerDocument()
        Dim fiche As FicheLocale = Selection()
        If fiche Is Nothing Then Throw New InvalidOperationException(L("Choisissez un document.", "Select a document."))
        ' Only the record is deleted; as the message says, the archived file stays on disk.
        If MessageBox.Show(L("Supprimer cette fiche ? Le fichier archivé sera conservé sur disque.", "Delete this record? The archived file will remain on disk."), L("Confirmer", "Confirm"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            depot.Supprimer("Mes documents", fiche.Id)
            Actualiser()
        End If
    End Sub

    Private Sub OuvrirSelection()
        ' The PDF section has no file to open, so the call does nothing there. With no selection,
        ' only "Mes documents" reports an error; other sections return quietly.
        If rubrique.Titre = "Créer un PDF" Then Return
        If tableau.SelectedRows.Count = 0 Then
            If rubrique.Titre = "Mes documents" Then Throw New InvalidOperationException(L("Sélectionnez un document à ouvrir.", "Select a document to open."))
            Return
        End If
        Dim fichier As String = ""
        For Each col As DataGridViewColumn In tableau.Columns
            If col.HeaderText = L("Fichier", "File") Then
                fichier = Convert.ToString(tableau.SelectedRows(0).Cells(col.Index).Value)
                Exit For
            End If
        Next
        ' A grid with no file column passes an empty name, which OuvrirFichier rejects.
        OuvrirFichier(fichier)
    End Sub

    Private Sub OuvrirRecent()
        OuvrirFichier(fichierRecent)
    End Sub

    ''' <summary>
    ''' Resolves the path the same way as printing and opens the file with its default application.
    ''' The blank check comes first because CheminComplet returns "" for an empty name.
    ''' </summary>
    Private Sub OuvrirFichier(chemin As String)
        Dim complet As String = CheminComplet(chemin)
        If String.IsNullOrWhiteSpace(complet) OrElse Not IO.File.Exists(complet) Then Throw New IO.FileNotFoundException(L("Le fichier est introuvable.", "File not found."), complet)
        OuvertureSysteme.Ouvrir(New ProcessStartInfo() With {.FileName = complet, .UseShellExecute = True})
    End Sub

    Private Function DonneesRapport() As Tuple(Of List(Of String), List(Of List(Of String)))
        Dim source As String = Convert.ToString(sourceRapport.SelectedItem)
        ' With no source chosen in the list, the report uses all bills.
        If String.IsNullOrEmpty(source) Then source = "Toutes mes factures"
        If source = "Mes comptes" OrElse source = "Paiements effectués" Then Return DonneesRapportBancaire(source)
        Dim champs As List(Of String) = ChampsSelection(source)
        Dim lignes As New List(Of List(Of String))
        For Each fiche In LireSelection(source)
            ' The range check sits inside the loop, so it only fires when the source has at least
            ' one record.
            If debut.Value.Date > fin.Value.Date Then Throw New IO.InvalidDataException(L("La date de fin précède la date de début.", "End date precedes start date."))
            ' Candidate date keys are passed in this order, covering the different date fields
            ' used by each section.
            Dim dateTexte As String = Valeur(fiche.Valeurs, "Date d’échéance", "Date de facture", "Date", "Date prévue", "Date du document", "Date du revenu")
            Dim dateLigne As Date = DateDocument(dateTexte)
            ' Records whose date reads as Date.MinValue are kept. Example: a due date of 10.05
            ' with the range 01.01 to 30.04 is skipped.
            If dateLigne <> Date.MinValue AndAlso (dateLigne.Date < debut.Value.Date OrElse dateLigne.Date > fin.Value.Date) Then Continue For
            ' Each row lists the values in column order, so it matches the header list returned
            ' with it.
            lignes.Add(champs.Select(Function(champ) Valeur(fiche.Valeurs, champ)).ToList())
        Next
        Return Tuple.Create(champs, lignes)
    End Function

    ''' <summary>
    ''' Checks the date range before any data is read, then keeps only rows whose joined text
    ''' contains the trimmed search term, ignoring case. Example: the term "loyer" keeps a row
    ''' holding "Loyer mars". An empty term returns the report unchanged.
    ''' </summary>
    Private Function DonneesRapportExcel() As Tuple(Of List(Of String), List(Of List(Of String)))
        If debut.Value.Date > fin.Value.Date Then Throw New IO.InvalidDataException(L("La date de début doit précéder la date de fin.", "Start date must be before or equal to end date."))
        Dim donnees As Tuple(Of List(Of String), List(Of List(Of String))) = DonneesRapport()
        Dim terme As String = recherche.Text.Trim()
        If terme.Length = 0 Then Return donnees
        Dim lignes As List(Of List(Of String)) = donnees.Item2.Where(Function(ligne) String.Join(" ", ligne).IndexOf(terme, StringComparison.OrdinalIgnoreCase) >= 0).ToList()
        Return Tuple.Create(donnees.Item1, lignes)
    End Function

End Class
