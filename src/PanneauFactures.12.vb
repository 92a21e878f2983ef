' Holds the state and event handlers for three dialogs of the invoice panel: posting a credit to a
' local bank account, appending a reply to a case file, and browsing archived prepared PDFs. The
' contexts form a chain of references, so a handler reaches the panel, the invoice or the bank by
' walking links such as contexteFenetre.contexteComptes.contexteBanque.contexteFacture.panneau.
' Each copy constructor assigns only the fields it lists, and never the link to the enclosing
' context, so callers must set those links before any handler runs. In the PDF browser,
' chargementEnCours keeps RemplirGrille idle while RechargerArchives rebuilds the year list.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports System.IO

Partial Public NotInheritable Class PanneauFactures
    Inherits UserControl

    Partial Friend NotInheritable Class FiltreOrigineA
        ''' <summary>
        ''' Value that a line's "Origine automatique" entry must equal for CorrespondOrigine to
        ''' return True.
        ''' </summary>
        Public origine As String

        ''' <summary>
        ''' Copies only origine; with a Nothing source, origine stays Nothing.
        ''' </summary>
        Public Sub New(source As FiltreOrigineA)
            If source IsNot Nothing Then
                origine = source.origine
            End If
        End Sub

        ''' <summary>
        ''' Reads the line's "Origine automatique" value through Texte and compares it with origine
        ''' using the String = operator.
        ''' </summary>
        Private Function CorrespondOrigine(f As Ligne) As Boolean
            Return Texte(f.Valeurs, New String() {"Origine automatique"}) = origine
        End Function
    End Class

    ''' <summary>
    ''' Same fields and matching logic as FiltreOrigineA.
    ''' </summary>
    Friend NotInheritable Class FiltreOrigineB
        Public origine As String

        Public Sub New(source As FiltreOrigineB)
            If source IsNot Nothing Then
                origine = source.origine
            End If
        End Sub

        Private Function CorrespondOrigine(f As Ligne) As Boolean
            Return Texte(f.Valeurs, New String() {"Origine automatique"}) = origine
        End Function
    End Class

    Friend NotInheritable Class ContexteBanque
        Public banque As BanqueLocale
        Public contexteFacture As ContexteFacture

        ''' <summary>
        ''' Copies banque only; contexteFacture must be assigned separately.
        ''' </summary>
        Public Sub New(source As ContexteBanque)
            If source IsNot Nothing Then
                banque = source.banque
            End If
        End Sub
    End Class

    Friend NotInheritable Class ContexteComptes
        ''' <summary>
        ''' Pairs of account key and label. Comptabiliser looks entries up by
        ''' choixCompte.SelectedIndex, so this list's order must match the combo box items.
        ''' </summary>
        Public comptes As List(Of KeyValuePair(Of Long, String))
        Public contexteBanque As ContexteBanque

        Public Sub New(source As ContexteComptes)
            If source IsNot Nothing Then
                comptes = source.comptes
            End If
        End Sub
    End Class

    Friend NotInheritable Class ContexteChoixCompte
        Public choixCompte As ComboBox
        Public contexteFenetre As ContexteFenetreCompte

        Public Sub New(source As ContexteChoixCompte)
            If source IsNot Nothing Then
                choixCompte = source.choixCompte
            End If
        End Sub

        ''' <summary>
        ''' Does nothing if the user answers No. On Yes, it checks that the chosen account's
        ''' currency is "CHF", posts the refund for the invoice dated today, and closes the account
        ''' window. With no account selected, SelectedIndex is -1 and the list lookup throws
        ''' ArgumentOutOfRangeException.
        ''' </summary>
        Friend Sub Comptabiliser()
            If MessageBox.Show(contexteFenetre.contexteComptes.contexteBanque.contexteFacture.panneau.L("Enregistrer ce crédit dans le journal bancaire local ?", "Record this credit in the local bank ledger?"), "Paiements Pro", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                ' The check is an exact, case-sensitive string comparison. Any other currency
                ' stops the posting with a localized InvalidOperationException before the ledger
                ' is touched.
                If contexteFenetre.contexteComptes.contexteBanque.banque.DeviseCompte(contexteFenetre.contexteComptes.comptes(choixCompte.SelectedIndex).Key) <> "CHF" Then
                    Throw New InvalidOperationException(contexteFenetre.contexteComptes.contexteBanque.contexteFacture.panneau.L("Choisissez un compte en CHF.", "Select a CHF account."))
                End If
                ' DateTime.Today passes the date with its time set to midnight.
                contexteFenetre.contexteComptes.contexteBanque.banque.ComptabiliserRemboursement(contexteFenetre.contexteComptes.contexteBanque.contexteFacture.facture.Id, contexteFenetre.contexteComptes.comptes(choixCompte.SelectedIndex).Key, DateTime.Today)
                contexteFenetre.fenetre.Close()
            End If
        End Sub
    End Class

    Partial Friend NotInheritable Class ContexteFacture
        Public panneau As PanneauFactures

        ''' <summary>
        ''' Copies facture only; panneau is left for the caller to set.
        ''' </summary>
        Public Sub New(source As ContexteFacture)
            If source IsNot Nothing Then
                facture = source.facture
            End If
        End Sub
    End Class

    Friend NotInheritable Class ContexteFenetreCompte
        Public fenetre As Form
        Public contexteComptes As ContexteComptes

        ''' <summary>
        ''' Copies fenetre only; contexteComptes must be linked before Comptabiliser runs.
        ''' </summary>
        Public Sub New(source As ContexteFenetreCompte)
            If source IsNot Nothing Then
                fenetre = source.fenetre
            End If
        End Sub
    End Class

    Friend NotInheritable Class ContexteReponse
        Public saisieReponse As TextBox
        Public contexteFenetreReponse As ContexteFenetreReponse

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Rejects an empty or whitespace-only reply. Otherwise it appends the trimmed reply with a
        ''' timestamp to the case history, sets the status to "En cours", saves through the panel's
        ''' depot under the case's Source and Id, and closes the reply window.
        ''' </summary>
        Friend Sub EnregistrerReponse()
            If saisieReponse.Text.Trim().Length = 0 Then
                Throw New InvalidOperationException(contexteFenetreReponse.contexteDossier.panneau.L("Saisissez la réponse.", "Enter a reply."))
            End If
            ' Builds a new case-insensitive dictionary from the case values, so the edits are made
            ' on that dictionary and not on dossier.Valeurs.
            Dim valeurs As New Dictionary(Of String, String)(contexteFenetreReponse.contexteDossier.dossier.Valeurs, StringComparer.OrdinalIgnoreCase)
            Dim historique As String = Texte(valeurs, New String() {"Historique des réponses"})
            ' A blank line separates the new entry from any existing history. An empty history
            ' gets no leading separator. For example, an existing "A" becomes "A", two newlines,
            ' then the timestamp, " — " and the reply. No culture is passed, so the current
            ' culture formats the timestamp.
            valeurs("Historique des réponses") = historique & If(historique.Length > 0, Environment.NewLine & Environment.NewLine, "") & DateTime.Now.ToString("dd.MM.yyyy HH:mm") & " — " & saisieReponse.Text.Trim()
            valeurs("État du dossier") = "En cours"
            contexteFenetreReponse.contexteDossier.panneau.depot.Enregistrer(contexteFenetreReponse.contexteDossier.dossier.Source, valeurs, contexteFenetreReponse.contexteDossier.dossier.Id)
            contexteFenetreReponse.fenetre.Close()
        End Sub
    End Class

    Partial Friend NotInheritable Class ContexteDossier
        Public panneau As PanneauFactures

        Public Sub New()
        End Sub
    End Class

    Friend NotInheritable Class ContexteFenetreReponse
        Public fenetre As Form
        Public contexteDossier As ContexteDossier

        Public Sub New()
        End Sub

        Friend Sub Fermer()
            fenetre.Close()
        End Sub
    End Class

    Partial Friend NotInheritable Class ContexteListePdf
        ''' <summary>
        ''' True shows archives whose EstComplet is True, False shows the incomplete ones. The two
        ''' buttons switch it.
        ''' </summary>
        Public afficherComplets As Boolean
        Public rafraichir As Action
        ''' <summary>
        ''' While True, RemplirGrille returns at once, so change events raised while the year list
        ''' is rebuilt do not repaint the grid.
        ''' </summary>
        Public chargementEnCours As Boolean
        Public boutonComplets As Button
        Public boutonIncomplets As Button
        Public grille As DataGridView
        Public choixAnnee As ComboBox
        Public choixMois As ComboBox
        Public etiquetteResume As Label
        Public ouvrirSelection As Action
        Public contexteFenetre As ContexteFenetrePdf

        ''' <summary>
        ''' Copies every listed field except contexteFenetre.
        ''' </summary>
        Public Sub New(source As ContexteListePdf)
            If source IsNot Nothing Then
                afficherComplets = source.afficherComplets
                rafraichir = source.rafraichir
                chargementEnCours = source.chargementEnCours
                boutonComplets = source.boutonComplets
                boutonIncomplets = source.boutonIncomplets
                grille = source.grille
                archives = source.archives
                choixAnnee = source.choixAnnee
                choixMois = source.choixMois
                etiquetteResume = source.etiquetteResume
                ouvrirSelection = source.ouvrirSelection
            End If
        End Sub

        Friend Sub AfficherIncomplets()
            afficherComplets = False
            rafraichir.Invoke()
        End Sub

        Friend Sub AfficherLesComplets()
            afficherComplets = True
            rafraichir.Invoke()
        End Sub

        ''' <summary>
        ''' Colors the active filter button white with blue text and the other one the reverse. It
        ''' then refills the grid with the archives that match the complete/incomplete flag, the
        ''' year and the month.
        ''' </summary>
        Friend Sub RemplirGrille()
            If Not chargementEnCours Then
                boutonComplets.BackColor = If(afficherComplets, Color.White, contexteFenetre.contexteDossierPdf.panneau.bleu)
                boutonComplets.ForeColor = If(afficherComplets, contexteFenetre.contexteDossierPdf.panneau.bleu, Color.White)
                boutonIncomplets.BackColor = If(afficherComplets, contexteFenetre.contexteDossierPdf.panneau.bleu, Color.White)
                boutonIncomplets.ForeColor = If(afficherComplets, Color.White, contexteFenetre.contexteDossierPdf.panneau.bleu)
                grille.Rows.Clear()
                For Each archive As PdfPrepareArchive In archives
                    If archive.EstComplet = afficherComplets Then
                        ' Index 0 is the "all years" entry. Other items hold the year as invariant
                        ' text, and that text is compared ordinally with the archive's creation
                        ' year.
                        If choixAnnee.SelectedIndex > 0 Then
                            If Not String.Equals(Convert.ToString(choixAnnee.SelectedItem, CultureInfo.InvariantCulture), archive.DateCreation.Year.ToString(CultureInfo.InvariantCulture), StringComparison.Ordinal) Then
                                Continue For
                            End If
                        End If
                        If choixMois.SelectedIndex > 0 Then
                            ' Assumes the month list holds "all" at index 0 followed by the months
                            ' in order, so index 3 keeps archives created in March.
                            If archive.DateCreation.Month <> choixMois.SelectedIndex Then
                                Continue For
                            End If
                        End If
                        Dim indexLigne As Integer = grille.Rows.Add(New Object() {archive.DateCreation.ToString("dd.MM.yyyy HH:mm", CultureInfo.InvariantCulture), archive.MoisPaiement, archive.TypeDocument, Path.GetFileName(archive.Chemin)})
                        ' The full path is kept in the row Tag, and OuvrirPdfSelectionne reads it
                        ' back from there.
                        grille.Rows(indexLigne).Tag = archive.Chemin
                    End If
                Next
                ' Selects the first row so that opening a file works without a click.
                If grille.Rows.Count > 0 Then
                    grille.ClearSelection()
                    grille.Rows(0).Selected = True
                    grille.CurrentCell = grille.Rows(0).Cells(0)
                End If
                ' The first count covers the rows shown after the year and month filters. The
                ' second counts every archive with the current complete flag, ignoring those
                ' filters, so it can read "3" shown against "10" archived. The "none yet" note is
                ' added only when the PDF folder does not exist.
                etiquetteResume.Text = contexteFenetre.contexteDossierPdf.panneau.L("Documents affichés : ", "Documents shown: ") &
                    grille.Rows.Count.ToString(CultureInfo.InvariantCulture) &
                    contexteFenetre.contexteDossierPdf.panneau.L("   |   PDF archivés : ", "   |   PDFs archived: ") &
                    archives.FindAll(Function(f) f.EstComplet = afficherComplets).Count.ToString(CultureInfo.InvariantCulture) &
                    If(Directory.Exists(contexteFenetre.contexteDossierPdf.dossierPdf), "", contexteFenetre.contexteDossierPdf.panneau.L("   |   Aucun PDF enregistré pour le moment.", "   |   No archived PDFs yet."))
            End If
        End Sub

        ''' <summary>
        ''' Saves the selected year text before the list is cleared, then restores it if that year
        ''' still has archives and falls back to "all years" otherwise. It refreshes once at the
        ''' end.
        ''' </summary>
        Friend Sub RechargerArchives()
            Dim anneeChoisie As String = Convert.ToString(choixAnnee.SelectedItem, CultureInfo.InvariantCulture)
            archives = contexteFenetre.contexteDossierPdf.panneau.ListePdfPrepares(contexteFenetre.contexteDossierPdf.dossierPdf)
            chargementEnCours = True
            Try
                choixAnnee.Items.Clear()
                choixAnnee.Items.Add(contexteFenetre.contexteDossierPdf.panneau.L("Toutes les années", "All years"))
                ' Lists each distinct creation year once, newest first.
                For Each annee As Integer In archives.Select(Function(f) f.DateCreation.Year).Distinct().OrderByDescending(Function(y) y)
                    choixAnnee.Items.Add(annee.ToString(CultureInfo.InvariantCulture))
                Next
                choixAnnee.SelectedIndex = If(Not String.IsNullOrEmpty(anneeChoisie) AndAlso choixAnnee.Items.Contains(anneeChoisie), choixAnnee.Items.IndexOf(anneeChoisie), 0)
            Finally
                chargementEnCours = False
            End Try
            rafraichir.Invoke()
        End Sub

        Friend Sub ChoixAnnee_Change(sender As Object, args As EventArgs)
            rafraichir.Invoke()
        End Sub

        Friend Sub ChoixMois_Change(sender As Object, args As EventArgs)
            rafraichir.Invoke()
        End Sub

        ''' <summary>
        ''' Warns and stops if no row is selected, or if the stored path is blank or the file no
        ''' longer exists on disk.
        ''' </summary>
        Friend Sub OuvrirPdfSelectionne()
            If grille.SelectedRows.Count = 0 Then
                MessageBox.Show(contexteFenetre.contexteDossierPdf.panneau.L("Sélectionnez un PDF dans la liste.", "Select a PDF from the list."), "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            Dim chemin As String = TryCast(grille.SelectedRows(0).Tag, String)
            If String.IsNullOrWhiteSpace(chemin) OrElse Not File.Exists(chemin) Then
                MessageBox.Show(contexteFenetre.contexteDossierPdf.panneau.L("Ce fichier est introuvable. Actualisez la liste.", "This file was not found. Refresh the list."), "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            ' UseShellExecute = True lets the shell open the PDF with the default application for
            ' that file type.
            Process.Start(New ProcessStartInfo(chemin) With {.UseShellExecute = True})
        End Sub

        Friend Sub Grille_CellDoubleClick(sender As Object, args As DataGridViewCellEventArgs)
            ' A RowIndex of -1 means the header was double-clicked, which does nothing.
            If args.RowIndex >= 0 Then
                ouvrirSelection.Invoke()
            End If
        End Sub
    End Class

    Friend NotInheritable Class ContexteDossierPdf
        Public dossierPdf As String
        Public panneau As PanneauFactures

        Public Sub New(source As ContexteDossierPdf)
            If source IsNot Nothing Then
                dossierPdf = source.dossierPdf
            End If
        End Sub

        ''' <summary>
        ''' Opens the folder through the shell only if it exists; otherwise it shows an information
        ''' message.
        ''' </summary>
        Friend Sub OuvrirDossier()
            If Not Directory.Exists(dossierPdf) Then
                MessageBox.Show(panneau.L("Aucun dossier de PDF n'a encore été créé.", "The PDF archive folder does not exist yet."), "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            Process.Start(New ProcessStartInfo(dossierPdf) With {.UseShellExecute = True})
        End Sub
    End Class

    Friend NotInheritable Class ContexteFenetrePdf
        Public fenetre As Form
        Public contexteDossierPdf As ContexteDossierPdf

        Public Sub New(source As ContexteFenetrePdf)
            If source IsNot Nothing Then
                fenetre = source.fenetre
            End If
        End Sub

        Friend Sub Fermer()
            fenetre.Close()
        End Sub
    End Class

    Friend NotInheritable Class ContexteLigneDonnees
        Public ligne As DataRow

        ''' <summary>
        ''' Copies ligne only.
        ''' </summary>
        Public Sub New(source As ContexteLigneDonnees)
            If source IsNot Nothing Then
                ligne = source.ligne
            End If
        End Sub

        ''' <summary>
        ''' Convert.ToString returns an empty string for DBNull. A column name that is not in the
        ''' row's table throws.
        ''' </summary>
        Friend Function Valeur(colonne As String) As String
            Return Convert.ToString(ligne(colonne))
        End Function
    End Class
End Class
