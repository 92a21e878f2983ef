' Routes the main window's command text to handlers for data entry, deletion, marking records
' paid, CSV import, attaching documents, export, backup and reloading. Commands are compared in
' lowercase. Cases for the current screen are checked first, then a general chain in which branch
' order decides which handler wins. The handlers share window state: identifiants maps each
' displayed DataRow to its SQLite id, and donneesParId holds each record's field dictionary by
' that id. Deletions, updates and reloads keep both maps in step with baseDonnees. Tab 0 of
' onglets shows the list and tab 1 the entry form.
Imports System.Data.Common
Imports Microsoft.Data.Sqlite
Imports System.Drawing.Text
Imports System.IO
Imports System.IO.Compression
Imports System.Text

Partial Public Class FenetrePrincipale
    Inherits Form

    ''' <summary>
    ''' Matching ignores case because of ToLowerInvariant. Each screen-specific block returns early,
    ''' so the general chain sees only commands those blocks leave unhandled. For example,
    ''' "Supprimer" on "Mon ménage" calls SupprimerPersonneMenage and never reaches the SQLite
    ''' deletion further down.
    ''' </summary>
    Private Sub ActionUtilisateur(action As String)
        Dim commande = action.ToLowerInvariant()

        ' ecranActuel?.Titre yields Nothing when no screen is shown, so the comparison is not True
        ' and the block is skipped.
        If ecranActuel?.Titre = "Mon ménage" Then
            Select Case commande
                Case "enregistrer"
                    EnregistrerConfigurationMenage()
                    Return
                Case "configurer le ménage"
                    onglets.SelectedIndex = 1
                    Return
                Case "aide du ménage"
                    OuvrirCentreAide("Mon ménage")
                    Return
                ' These words also appear in the general chain. On this screen they open the
                ' person editor instead of resetting the entry form.
                Case "ajouter une personne", "nouveau", "ajouter"
                    EditerPersonneMenage(False)
                    Return
                Case "modifier"
                    EditerPersonneMenage(True)
                    Return
                Case "supprimer"
                    SupprimerPersonneMenage()
                    Return
                ' Reloads the stored configuration, which discards unsaved edits, then goes back
                ' to the list tab.
                Case "annuler"
                    ChargerConfigurationMenage()
                    onglets.SelectedIndex = 0
                    Return
            End Select
        End If

        ' The first cell of the selected help row is used only if it equals a catalogue title.
        ' Otherwise, or with no selection, OuvrirCentreAide receives Nothing.
        If ecranActuel?.Titre = "Aide et guide utilisateur" AndAlso commande = "consulter l'aide" Then
            Dim ligne = LigneSelectionnee()
            Dim titre As String = Nothing
            If ligne IsNot Nothing Then
                Dim valeurTitre = Convert.ToString(ligne.Row(0))
                Dim cible = catalogueEcrans.FirstOrDefault(Function(candidat) candidat.Titre = valeurTitre)
                If cible IsNot Nothing Then titre = cible.Titre
            End If
            OuvrirCentreAide(titre)
            Return
        End If

        If ecranActuel?.Titre = "Tableau de bord" Then
            If commande = "voir les échéances" Then
                ' First throws InvalidOperationException if no catalogue screen has this title.
                AfficherEcran(catalogueEcrans.First(Function(x) x.Titre = "À payer bientôt"))
                Return
            ElseIf commande = "ajouter une facture" Then
                ' Switches to the dedicated entry screen before selecting tab 1. Without this, the
                ' generic "ajouter une facture" branch would reset the form of the dashboard
                ' itself.
                AfficherEcran(catalogueEcrans.First(Function(x) x.Titre = "Ajouter une facture"))
                onglets.SelectedIndex = 1
                Return
            End If
        End If

        ' Branch order matters because the Contains tests catch any command holding the substring,
        ' so earlier exact tests take priority. For example, "ouvrir" on "Mes documents" opens the
        ' file before the generic "ouvrir" edit branch, and "exporter en csv" reaches ExporterCSV
        ' because the csv test comes before the excel and pdf tests.
        If commande = "nouveau" OrElse commande = "ajouter" OrElse commande = "ajouter une facture" Then
            ReinitialiserSaisie()
            onglets.SelectedIndex = 1
        ElseIf commande = "enregistrer" OrElse commande = "enregistrer un versement" Then
            ' EnregistrerLigne gets False here and True for duplication, which also requires a
            ' selected row.
            EnregistrerLigne(False)
        ElseIf commande = "dupliquer" Then
            If LigneSelectionnee() Is Nothing Then
                AfficherMessage("Sélectionnez une ligne à dupliquer.", "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.None)
            Else
                EnregistrerLigne(True)
            End If
        ElseIf commande.Contains("supprimer") Then
            Dim ligne = LigneSelectionnee()
            If ligne Is Nothing Then
                AfficherMessage("Sélectionnez une ligne à supprimer.", "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.None)
            ElseIf AfficherMessage("Supprimer définitivement cette fiche de la base locale ?", "Confirmation", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
                Try
                    Dim identifiant As Long
                    ' A row with no known id is only removed from the grid. A saved row is deleted
                    ' in SQLite first and then dropped from both maps, so if Supprimer throws, the
                    ' maps and the grid stay as they were and the catch reports the error.
                    If identifiants.TryGetValue(ligne.Row, identifiant) Then
                        baseDonnees.Supprimer(ecranActuel.Titre, identifiant)
                        identifiants.Remove(ligne.Row)
                        donneesParId.Remove(identifiant)
                    End If
                    ligne.Row.Delete()
                    MettreStatut("Fiche supprimée de SQLite.")
                Catch ex As Exception
                    AfficherMessage(ex.Message, "Suppression impossible", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If
        ElseIf commande = "ouvrir" AndAlso ecranActuel.Titre = "Mes documents" Then
            OuvrirDocumentSelectionne()
        ElseIf commande = "modifier" OrElse commande = "ouvrir" OrElse commande = "ouvrir la facture" OrElse commande = "voir la facture" Then
            ModifierLigne()
        ElseIf commande = "retour à la liste" OrElse commande = "annuler" Then
            onglets.SelectedIndex = 0
        ElseIf commande.Contains("choisir") OrElse commande.Contains("joindre") OrElse commande.Contains("importer un relevé") Then
            JoindreDocument()
        ElseIf commande = "importer" OrElse commande = "importer des données" Then
            ImporterCSV()
        ElseIf commande = "ouvrir le dossier" Then
            ' Opens the folder that contains the database file through the shell.
            OuvertureSysteme.Ouvrir(New ProcessStartInfo() With {.FileName = Path.GetDirectoryName(baseDonnees.Chemin), .UseShellExecute = True})
        ElseIf commande = "sauvegarder maintenant" OrElse commande = "sauvegarder" Then
            SauvegarderBase()
        ElseIf commande.Contains("restaurer") Then
            RestaurerBase()
        ElseIf commande.Contains("csv") Then
            ExporterCSV()
        ElseIf commande.Contains("excel") OrElse commande.Contains("fichier excel") Then
            ExporterXLSX()
        ElseIf commande.Contains("pdf") OrElse commande.Contains("imprimer") Then
            ExporterPDF()
        ElseIf commande = "actualiser" OrElse commande = "recalculer" OrElse commande = "comparer" Then
            ActualiserDonnees()
        ElseIf commande.Contains("prévisualiser") Then
            ModifierLigne()
        ElseIf commande.Contains("qr") OrElse commande.Contains("relevé") OrElse commande.Contains("correspondance") Then
            ' These commands only show a notice. "importer un relevé" never gets here because the
            ' joindre branch above matches it first.
            AfficherMessage("Cette fonction nécessite l’intégration bancaire ou QR dédiée ; aucune donnée n’a été modifiée.", "Fonction avancée non disponible", MessageBoxButtons.OK, MessageBoxIcon.Information)
        ElseIf commande.Contains("marquer payé") OrElse commande = "terminer" OrElse commande = "confirmer" Then
            ' Only "marquer payé" asks first. "terminer" and "confirmer" go straight to the status
            ' update below.
            If commande.Contains("marquer payé") Then
                Dim choix = AfficherMessage(
                    "Pour enregistrer aussi le débit bancaire, choisissez Oui : vous serez dirigé vers « Mouvements de comptes », puis « Régler une facture »." &
                    Environment.NewLine & Environment.NewLine &
                    "Non : modifier seulement le statut de la fiche, sans affecter le solde bancaire." & Environment.NewLine &
                    "Annuler : ne rien modifier.",
                    "Paiement et journal bancaire",
                    MessageBoxButtons.YesNoCancel,
                    MessageBoxIcon.Question)
                If choix = DialogResult.Cancel Then Return
                ' Yes only navigates to "Mouvements de comptes" and leaves the record unchanged.
                ' If that screen is absent, nothing happens at all.
                If choix = DialogResult.Yes Then
                    Dim ecranPaiements = catalogueEcrans.FirstOrDefault(Function(x) x.Titre = "Mouvements de comptes")
                    If ecranPaiements IsNot Nothing Then AfficherEcran(ecranPaiements)
                    Return
                End If
            End If
            Dim ligne = LigneSelectionnee()
            If ligne IsNot Nothing Then
                ' The grid column may be named "Statut" or "État". If neither exists, only the
                ' stored record changes and the grid cell is left as is.
                Dim colonneStatut = ligne.Row.Table.Columns.Cast(Of DataColumn)() _
                    .FirstOrDefault(Function(c) c.ColumnName = "Statut" OrElse c.ColumnName = "État")
                Dim identifiant As Long
                If identifiants.TryGetValue(ligne.Row, identifiant) Then
                    Try
                        ' Works on a case-insensitive copy, so a stored key "statut" still
                        ' matches. The cache entry is replaced only after Enregistrer succeeds, so
                        ' a failed save leaves donneesParId unchanged.
                        Dim champs = New Dictionary(Of String, String)(donneesParId(identifiant), StringComparer.OrdinalIgnoreCase)
                        ' Reuses whichever key already exists and falls back to adding "Statut"
                        ' when the record has neither.
                        Dim colonneChamp = If(champs.ContainsKey("Statut"), "Statut", If(champs.ContainsKey("État"), "État", "Statut"))
                        champs(colonneChamp) = "Payé"
                        ' Mise à jour de la fiche sans créer un nouveau mouvement bancaire.
                        baseDonnees.Enregistrer(ecranActuel.Titre, champs, identifiant)
                        donneesParId(identifiant) = champs
                        If colonneStatut IsNot Nothing Then ligne.Row(colonneStatut) = "Payé"
                        MettreStatut("Fiche marquée payée dans SQLite (déclaration manuelle uniquement).")
                    Catch ex As Exception
                        AfficherMessage(ex.Message, "Enregistrement impossible", MessageBoxButtons.OK, MessageBoxIcon.None)
                    End Try
                End If
            End If
        Else
            ' Any command not matched above ends here. Each fragment of the message goes through T
            ' for translation.
            AfficherMessage(T("La commande « ") & T(action) & T(" » n’est pas encore opérationnelle. Aucun changement n’a été effectué."), "Fonction spécialisée à développer", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' The file path is read through LireTexte from several candidate field names. A selected row
    ''' with no id or no cached fields does nothing and shows no message.
    ''' </summary>
    Private Sub OuvrirDocumentSelectionne()
        Dim ligne = LigneSelectionnee()
        If ligne Is Nothing Then
            AfficherMessage("Sélectionnez d’abord un document.", "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return
        End If

        Dim identifiant As Long
        Dim donnees As Dictionary(Of String, String) = Nothing
        If identifiants.TryGetValue(ligne.Row, identifiant) AndAlso donneesParId.TryGetValue(identifiant, donnees) Then
            Dim fichier = LireTexte(donnees, "Fichier", "Document joint", "Justificatif", "Document")
            If String.IsNullOrWhiteSpace(fichier) OrElse Not File.Exists(fichier) Then
                AfficherMessage("Le fichier du document est introuvable.", "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.None)
            Else
                OuvertureSysteme.Ouvrir(New ProcessStartInfo() With {.FileName = fichier, .UseShellExecute = True})
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs in two steps: a modal dialog picks the destination screen, then a file dialog picks the
    ''' CSV. The file is parsed as UTF-8 with ";" separators and quoted fields. The first row
    ''' supplies the headers, and each later row that yields at least one field is saved to the
    ''' destination screen's table.
    ''' </summary>
    Private Sub ImporterCSV()
        Using fenetreChoix As New Form() With {
            .Text = T("Importer des lignes CSV"),
            .ClientSize = New Size(810, 350),
            .MinimumSize = New Size(710, 320),
            .StartPosition = FormStartPosition.CenterParent,
            .FormBorderStyle = FormBorderStyle.Sizable,
            .MaximizeBox = False,
            .Font = New Font("Segoe UI", 11.0F),
            .AutoScaleMode = AutoScaleMode.Dpi
        }
            Dim [structure] As New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 1,
                .RowCount = 3,
                .Padding = New Padding(25, 24, 25, 20),
                .Margin = Padding.Empty
            }
            [structure].RowStyles.Add(New RowStyle(SizeType.Percent, 48))
            [structure].RowStyles.Add(New RowStyle(SizeType.Absolute, 58))
            [structure].RowStyles.Add(New RowStyle(SizeType.Percent, 52))
            fenetreChoix.Controls.Add([structure])

            Dim explication As New Label() With {
                .Text = T("Choisissez l’écran destinataire. Les entêtes CSV sont rapprochés des champs de sa fiche. Une copie des données sera enregistrée dans SQLite."),
                .Dock = DockStyle.Fill,
                .Font = New Font("Segoe UI", 11.0F),
                .AutoSize = False,
                .TextAlign = ContentAlignment.MiddleLeft
            }
            [structure].Controls.Add(explication, 0, 0)

            Dim listeEcrans As New ComboBox() With {
                .Dock = DockStyle.Fill,
                .DropDownStyle = ComboBoxStyle.DropDownList,
                .Font = New Font("Segoe UI", 11.0F),
                .Margin = New Padding(0, 8, 0, 8)
            }
            ' The list holds translated titles. The chosen item is later mapped back by comparing
            ' T(e.Titre), so if two titles translate to the same text, the first of them is used.
            listeEcrans.Items.AddRange(catalogueEcrans.Select(Function(e) CType(T(e.Titre), Object)).ToArray())
            ' From the import screen itself, the default target is "Toutes mes factures". If the
            ' translated title is not in the list, SelectedIndex stays at -1 and the first entry
            ' is selected instead.
            Dim destination = If(ecranActuel.Titre = "Importer des données", "Toutes mes factures", ecranActuel.Titre)
            listeEcrans.SelectedItem = T(destination)
            If listeEcrans.SelectedIndex < 0 Then listeEcrans.SelectedIndex = 0
            [structure].Controls.Add(listeEcrans, 0, 1)

            Dim rangee As New FlowLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .FlowDirection = FlowDirection.RightToLeft,
                .WrapContents = False,
                .Padding = New Padding(0, 18, 0, 0)
            }
            Dim continuer As New Button() With {.Text = T("Continuer"), .Width = 175, .Height = 50, .Font = New Font("Segoe UI", 11.0F, FontStyle.Bold), .DialogResult = DialogResult.OK}
            Dim annuler As New Button() With {.Text = T("Annuler"), .Width = 165, .Height = 50, .Font = New Font("Segoe UI", 11.0F), .DialogResult = DialogResult.Cancel, .Margin = New Padding(10, 0, 0, 0)}
            ' With RightToLeft flow, the first button added sits at the far right, so Annuler ends
            ' up right of Continuer.
            rangee.Controls.Add(annuler)
            rangee.Controls.Add(continuer)
            [structure].Controls.Add(rangee, 0, 2)
            fenetreChoix.AcceptButton = continuer
            fenetreChoix.CancelButton = annuler

            ' Returning inside Using still disposes the dialog.
            If fenetreChoix.ShowDialog(Me) <> DialogResult.OK Then Return

            Dim destinationEcran = catalogueEcrans.First(Function(e) T(e.Titre) = CStr(listeEcrans.SelectedItem))
            Using boiteFichier As New OpenFileDialog() With {
                .Title = T("Importer un CSV (séparateur ;)"),
                .Filter = T("Fichiers CSV (*.csv)") & "|*.csv"
            }
                If boiteFichier.ShowDialog(Me) <> DialogResult.OK Then Return
                Try
                    Dim nombreImports = 0
                    Using lecteur As New Microsoft.VisualBasic.FileIO.TextFieldParser(boiteFichier.FileName, Encoding.UTF8)
                        lecteur.TextFieldType = FileIO.FieldType.Delimited
                        lecteur.SetDelimiters(";")
                        lecteur.HasFieldsEnclosedInQuotes = True
                        ' An empty file returns here, with no reload and no message.
                        If lecteur.EndOfData Then Return

                        Dim entetes = lecteur.ReadFields()
                        Do Until lecteur.EndOfData
                            Dim ligneCSV = lecteur.ReadFields()
                            Dim champs As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                            ' Columns past the shorter of the header row and the data row are
                            ' ignored. A header that matches a field name, ignoring case, is
                            ' stored under the header text; otherwise the value goes to the field
                            ' at the same position. Example: with headers "Montant;Xyz" and fields
                            ' {"Fournisseur","Montant"}, column 0 fills "Montant", then column 1
                            ' also maps to Champs(1) = "Montant" and overwrites it.
                            For i = 0 To Math.Min(entetes.Length, ligneCSV.Length) - 1
                                If destinationEcran.Champs.Contains(entetes(i), StringComparer.OrdinalIgnoreCase) Then
                                    champs(entetes(i)) = ligneCSV(i)
                                ElseIf i < destinationEcran.Champs.Length Then
                                    champs(destinationEcran.Champs(i)) = ligneCSV(i)
                                End If
                            Next
                            ' Rows with no mapped field are skipped and not counted. Each kept row
                            ' is saved with identifier 0 rather than an existing row id.
                            If champs.Count > 0 Then
                                baseDonnees.Enregistrer(destinationEcran.Titre, champs, 0)
                                nombreImports += 1
                            End If
                        Loop
                    End Using
                    ' Reloads once after all rows are read. If a row fails partway, the rows
                    ' already saved stay in SQLite, the reload is skipped and the catch reports
                    ' the error.
                    ActualiserDonnees()
                    AfficherMessage(nombreImports.ToString() & T(" ligne(s) importée(s) dans « ") & T(destinationEcran.Titre) & T(" ». Contrôlez les données avant utilisation."), "Import CSV terminé", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Catch ex As Exception
                    AfficherMessage("Import CSV interrompu : " & ex.Message, "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Copies the chosen file into a Documents folder next to the database, under a new GUID name
    ''' that keeps the original extension, so copies never collide and the source file is left
    ''' alone. The copy's path then goes into the first active field whose name suggests a document.
    ''' The record still has to be saved afterwards.
    ''' </summary>
    Private Sub JoindreDocument()
        Using boiteFichier As New OpenFileDialog() With {
            .Title = T("Choisir un document à copier dans le projet"),
            .Filter = T("Documents") & "|*.pdf;*.png;*.jpg;*.jpeg;*.webp;*.xlsx;*.csv;*.xml;*.docx|" & T("Tous les fichiers") & "|*.*"
        }
            If boiteFichier.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                Dim dossier = Path.Combine(Path.GetDirectoryName(baseDonnees.Chemin), "Documents")
                Directory.CreateDirectory(dossier)
                Dim extension = Path.GetExtension(boiteFichier.FileName)
                ' "N" formats the GUID as 32 hex digits without hyphens, so a PDF gets a name like
                ' 32 characters followed by ".pdf".
                Dim fichier = Path.Combine(dossier, Guid.NewGuid().ToString("N") & extension)
                File.Copy(boiteFichier.FileName, fichier)
                ' dernierFichier is set even when no matching field is found on the current form.
                dernierFichier = fichier
                ' Names are lowercased before the substring tests, so "Document joint" and "Reçu"
                ' both match.
                Dim champFichier = champsActifs.Keys.FirstOrDefault(Function(n) n.ToLowerInvariant().Contains("document") OrElse n.ToLowerInvariant().Contains("justificatif") OrElse n.ToLowerInvariant().Contains("fichier") OrElse n.ToLowerInvariant().Contains("contrat") OrElse n.ToLowerInvariant().Contains("reçu"))
                If champFichier IsNot Nothing Then
                    RenseignerChamp(champsActifs(champFichier), fichier)
                    onglets.SelectedIndex = 1
                End If
                MettreStatut("Document copié dans Data\Documents : " & Path.GetFileName(boiteFichier.FileName) & " · Pensez à enregistrer la fiche.")

            Catch ex As Exception
                AfficherMessage("Impossible d’importer le document : " & ex.Message, "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Clears all three caches before redisplaying, so the screen is rebuilt from the database and
    ''' no stale row keeps an old id.
    ''' </summary>
    Private Sub ActualiserDonnees()
        tablesEnMemoire.Clear()
        identifiants.Clear()
        donneesParId.Clear()
        ' When no screen is shown, the caches are only cleared.
        If ecranActuel IsNot Nothing Then AfficherEcran(ecranActuel)
        MettreStatut("Données rechargées depuis Data\PaiementsPro.sqlite.")
    End Sub

    Private Function ColonnesDuRapport() As List(Of String)
        ' The PDF and Excel screens use a fixed four-column layout of section, record, field and
        ' value. Every other screen uses its own columns, translated.
        If ecranActuel.Titre = "Créer un PDF" OrElse ecranActuel.Titre = "Exporter vers Excel" Then
            Return New List(Of String) From {T("Rubrique"), T("Fiche"), T("Champ"), T("Valeur")}
        End If
        Return ecranActuel.Colonnes.Select(Function(c) T(c)).ToList()
    End Function


End Class
