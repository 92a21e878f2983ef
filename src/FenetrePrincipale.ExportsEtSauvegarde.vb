' Exports the current screen to XLSX, PDF or CSV, and backs up or restores the SQLite database,
' each through a file dialog. The state shared by these methods is ecranActuel, baseDonnees and
' langueCourante. XLSX and PDF share one pattern: the dashboard sends its four summary figures
' from CalculerBilanSimple, and every other screen sends ColonnesDuRapport with the rows from
' LignesDuRapport. CSV reads the screen's table directly. Each action returns quietly on cancel
' and shows any exception's message in a box instead of letting it escape.
Imports Microsoft.Win32
Imports System.Data.Common
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.Json

Partial Public Class FenetrePrincipale
    Inherits System.Windows.Forms.Form

    ' Rapports, exports et restauration.

    Private Function LignesDuRapport() As List(Of List(Of String))
        ' On the two export screens the report spans the whole database, flattened to one row per
        ' field with four cells: translated screen name, record id, translated field name and raw
        ' value. For example, two records with three fields each give six rows.
        If ecranActuel.Titre = "Créer un PDF" OrElse ecranActuel.Titre = "Exporter vers Excel" Then
            Dim lignes As New List(Of List(Of String))()
            For Each fiche In baseDonnees.LireTout()
                For Each champ In fiche.Valeurs
                    lignes.Add(New List(Of String) From {
                        T(fiche.Ecran),
                        fiche.Id.ToString(),
                        T(champ.Key),
                        champ.Value
                    })
                Next
            Next
            Return lignes
        End If

        ' Reading through DefaultView applies the view's current sort and filter and leaves out
        ' deleted rows. Convert.ToString turns DBNull cells into empty strings, so every row has
        ' one string per column, in table.Columns order.
        Dim table = TableauPour(ecranActuel)
        Dim resultat As New List(Of List(Of String))()
        For Each ligne As DataRowView In table.DefaultView
            Dim valeursLigne As New List(Of String)()
            For Each col As DataColumn In table.Columns
                valeursLigne.Add(Convert.ToString(ligne(col.ColumnName)))
            Next
            resultat.Add(valeursLigne)
        Next
        Return resultat
    End Function

    Private Sub ExporterXLSX()
        ' Without a current screen there is nothing to export, so no dialog is shown.
        If ecranActuel Is Nothing Then
            Return
        End If

        Using boite = New SaveFileDialog()
            boite.Title = T("Enregistrer un classeur Excel")
            boite.Filter = T("Classeur Excel (*.xlsx)") & "|*.xlsx"
            ' The second-resolution timestamp keeps successive exports from proposing the same
            ' file name.
            boite.FileName = "PaiementsPro_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".xlsx"

            If boite.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            Try
                ' The dashboard passes the four summary values rather than table rows. The final
                ' flag is true only when langueCourante is exactly "en".
                If ecranActuel.Titre = "Tableau de bord" Then
                    Dim bilan As Tuple(Of Integer, Decimal, Decimal, Decimal) = CalculerBilanSimple()
                    RapportAccueil.CreerExcel(boite.FileName, bilan.Item1, bilan.Item2, bilan.Item3, bilan.Item4, langueCourante = "en")
                Else
                    RapportsBureautiques.CreerExcel(boite.FileName, T(ecranActuel.Titre), ColonnesDuRapport(), LignesDuRapport(), langueCourante = "en")
                End If
                MettreStatut("Véritable classeur Excel créé : " & boite.FileName)
                AfficherMessage("Le fichier Excel a été créé.", "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                AfficherMessage(ex.Message, "Erreur d’export Excel", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    Private Sub ExporterPDF()
        If ecranActuel Is Nothing Then
            Return
        End If

        Using boite = New SaveFileDialog()
            boite.Title = T("Créer un PDF")
            boite.Filter = T("Document PDF (*.pdf)") & "|*.pdf"
            boite.FileName = "PaiementsPro_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".pdf"

            If boite.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            Try
                ' Same branching as the Excel export, so both formats cover the same data for each
                ' screen.
                If ecranActuel.Titre = "Tableau de bord" Then
                    Dim bilan As Tuple(Of Integer, Decimal, Decimal, Decimal) = CalculerBilanSimple()
                    RapportAccueil.CreerPdf(boite.FileName, bilan.Item1, bilan.Item2, bilan.Item3, bilan.Item4, langueCourante = "en")
                Else
                    RapportsBureautiques.CreerPdf(boite.FileName, T(ecranActuel.Titre), ColonnesDuRapport(), LignesDuRapport(), langueCourante = "en")
                End If
                MettreStatut("Document PDF créé : " & boite.FileName)
                AfficherMessage("Le PDF a été créé.", "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                AfficherMessage(ex.Message, "Erreur de création PDF", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    Private Sub RestaurerBase()
        ' Confirmation comes before the file chooser, so answering No leaves the database
        ' untouched.
        Dim confirmation = AfficherMessage("Restaurer une sauvegarde SQLite ? Une copie de sécurité de la base actuelle sera automatiquement créée dans Data.", "Confirmation", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
        If confirmation <> DialogResult.Yes Then
            Return
        End If

        Using boite = New OpenFileDialog()
            boite.Title = T("Sélectionner une sauvegarde SQLite")
            boite.Filter = T("Base SQLite (*.sqlite;*.db)") & "|*.sqlite;*.db"
            If boite.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            Try
                baseDonnees.Restaurer(boite.FileName)
                ' This runs after Restaurer, so the preference is written into the restored
                ' database and the interface language in use is kept. ActualiserDonnees then
                ' reloads the screens from the new data.
                baseDonnees.EnregistrerPreference("langue_interface", langueCourante)
                ActualiserDonnees()
                AfficherMessage("La base SQLite a été restaurée. Une copie de l’état précédent se trouve dans le dossier Data.", "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                AfficherMessage(ex.Message, "Restauration impossible", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    Private Sub SauvegarderBase()
        Using boite = New SaveFileDialog()
            boite.Title = T("Sauvegarde de Paiements Pro")
            boite.Filter = T("Base SQLite (*.sqlite)") & "|*.sqlite"
            boite.FileName = "PaiementsPro_Sauvegarde_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".sqlite"

            If boite.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            Try
                ' The whole copy is delegated to baseDonnees. Only a successful return reaches the
                ' status and success message.
                baseDonnees.Sauvegarder(boite.FileName)
                MettreStatut("Sauvegarde SQLite créée : " & boite.FileName)
                AfficherMessage("La sauvegarde a été créée avec succès.", "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                AfficherMessage(ex.Message, "Sauvegarde impossible", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    Private Shared Function CSVChamp(valeur As String) As String
        ' Null becomes empty, inner quotes are doubled, and the result is wrapped in quotes. For
        ' example, ab"c becomes "ab""c", so semicolons and line breaks inside a value stay within
        ' one field.
        Return """" & (If(valeur, "").Replace("""", """""")) & """"
    End Function

    Private Sub ExporterCSV()
        If ecranActuel Is Nothing Then
            Return
        End If

        Using boite = New SaveFileDialog()
            boite.Title = T("Exporter les données pour Excel")
            boite.Filter = T("Fichier CSV (*.csv)") & "|*.csv"
            boite.FileName = "PaiementsPro_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".csv"

            If boite.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            Try
                ' UTF8Encoding(True) écrit la signature UTF-8, que Excel reconnaît correctement pour les caractères accentués.
                Dim table = TableauPour(ecranActuel)
                Dim lignes As New List(Of String)()
                ' The header row uses the translated column names, with semicolons as separators.
                lignes.Add(String.Join(";", table.Columns.Cast(Of DataColumn)().Select(Function(c) CSVChamp(T(c.ColumnName)))))
                For Each ligne As DataRow In table.Rows
                    ' This loop walks table.Rows rather than the view, so no view filter or sort
                    ' applies. Deleted rows are skipped because reading their values would throw.
                    If ligne.RowState <> DataRowState.Deleted Then
                        lignes.Add(String.Join(";", table.Columns.Cast(Of DataColumn)().Select(Function(c) CSVChamp(Convert.ToString(ligne(c))))))
                    End If
                Next

                ' Lines are joined with Environment.NewLine, so the file has no trailing newline.
                System.IO.File.WriteAllText(boite.FileName, String.Join(Environment.NewLine, lignes), New UTF8Encoding(True))
                MettreStatut("CSV créé : " & boite.FileName)
                AfficherMessage("Fichier CSV créé. Il peut être ouvert avec Excel.", "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                AfficherMessage(ex.Message, "Export impossible", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' A value type with two unsigned 32-bit fields stored in declaration order, so neither field
    ''' can hold a negative value.
    ''' </summary>
    Private Structure DerniereSaisieUtilisateur
        Public Taille As UInteger
        Public Moment As UInteger
    End Structure

End Class
