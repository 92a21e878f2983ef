' Handles saving, editing, duplicating and filtering rows on the current screen, plus the
' household ("Mon ménage") settings and person records, all persisted through baseDonnees. Three
' pieces of shared state tie the methods together: identifiants maps each DataRow to its database
' id, donneesParId caches the field dictionary saved under each id, and ligneEnEdition marks the
' row loaded by ModifierLigne. EnregistrerLigne then uses and clears that row. Dialogs and person
' edits save first, then reload or update the grid so it matches the database.
Imports System.Globalization

Partial Public Class FenetrePrincipale
    Inherits Form

    ''' <summary>
    ''' Decides between update and insert from idActuel. It is non-zero only when a row was loaded
    ''' for editing and the call is not a duplicate. With doublon, the stored values of the selected
    ''' row are reused and always saved as a new record.
    ''' </summary>
    Private Sub EnregistrerLigne(Optional doublon As Boolean = False)
        Try
            Dim table = TableauPour(ecranActuel)
            Dim data = ChampsEnDictionnaire()
            If doublon Then
                Dim selection = LigneSelectionnee()
                If selection Is Nothing Then
                    AfficherMessage("Sélectionnez une ligne à dupliquer.", "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.None)
                    Return
                End If
                Dim idOriginal As Long = 0
                If identifiants.TryGetValue(selection.Row, idOriginal) Then
                    ' Copies the cached dictionary rather than sharing it, so the duplicate's
                    ' later entry in donneesParId is independent of the original. If idOriginal
                    ' has no cached entry, the lookup throws and the Catch below reports it.
                    data = New Dictionary(Of String, String)(donneesParId(idOriginal), StringComparer.OrdinalIgnoreCase)
                End If
            End If
            Dim idActuel As Long = 0
            ' A duplicate ignores ligneEnEdition, so it never overwrites the row being edited.
            If ligneEnEdition IsNot Nothing AndAlso Not doublon Then
                ' If the edited row is unknown to identifiants, idActuel stays 0 and the save
                ' falls through to the insert path.
                identifiants.TryGetValue(ligneEnEdition, idActuel)
            End If
            Dim id = baseDonnees.Enregistrer(ecranActuel.Titre, data, idActuel)
            ' Branches on the id sent in, not the one returned. For example, editing id 5 rewrites
            ' the same DataRow in place, while id 0 appends a new row mapped to the returned id.
            If idActuel <> 0 Then
                RemplirColonnes(ligneEnEdition, ecranActuel, data)
                MettreStatut("Fiche modifiée et enregistrée dans SQLite.")
            Else
                Dim ligne = table.NewRow()
                RemplirColonnes(ligne, ecranActuel, data)
                table.Rows.Add(ligne)
                identifiants(ligne) = id
                MettreStatut("Nouvelle fiche enregistrée dans SQLite.")
            End If
            ' Runs for both paths, so the cache always holds the dictionary last written for that
            ' id.
            donneesParId(id) = data
            ' Cleared so the next save without a fresh ModifierLigne is an insert.
            ligneEnEdition = Nothing
            onglets.SelectedIndex = 0
            tableau.DataSource = table.DefaultView
        Catch ex As Exception
            AfficherMessage("Impossible d’enregistrer cette fiche : " & ex.Message, "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Marks the selected row as being edited even when it has no cached values. In that case the
    ''' fields are left as they were.
    ''' </summary>
    Private Sub ModifierLigne()
        Dim ligne = LigneSelectionnee()
        If ligne Is Nothing Then
            AfficherMessage("Sélectionnez d’abord une ligne du tableau.", "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ligneEnEdition = ligne.Row
        Dim id As Long = 0
        Dim data As Dictionary(Of String, String) = Nothing
        If identifiants.TryGetValue(ligne.Row, id) AndAlso donneesParId.TryGetValue(id, data) Then
            For Each paire In champsActifs
                Dim valeur As String = ""
                ' On a missing key, TryGetValue sets valeur to Nothing, hence the If(valeur, "")
                ' fallback.
                data.TryGetValue(paire.Key, valeur)
                RenseignerChamp(paire.Value, If(valeur, ""))
            Next
        End If
        onglets.SelectedIndex = 1
        MettreStatut("Fiche chargée. Cliquez sur Enregistrer pour conserver les modifications.")
    End Sub

    Private Sub ActualiserFiltre()
        If recherche Is Nothing OrElse ecranActuel Is Nothing Then
            Return
        End If
        Dim table = TableauPour(ecranActuel)
        ' Escapes the search text for a DataView LIKE literal. Quotes are doubled, and [, % and *
        ' are wrapped in brackets so they match literally. For example, 50% becomes 50[%].
        Dim texte = recherche.Text.Trim().Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
        ' Each column is converted to a string so numeric and date columns also match. With
        ' columns A and B and text abc, this yields Convert([A], 'System.String') LIKE '%abc%' and
        ' the same for B, later joined with OR.
        Dim colonnes = table.Columns.Cast(Of DataColumn)().Select(Function(c) "Convert([" & c.ColumnName & "], 'System.String') LIKE '%" & texte & "%'").ToArray()
        Try
            Dim filtreFinal = If(texte.Length = 0, "", "(" & String.Join(" OR ", colonnes) & ")")
            ' Only the household screen adds the status filter. Index 1 keeps "Oui", index 2 keeps
            ' "Non", and any other index adds nothing.
            If ecranActuel.Titre = "Mon ménage" AndAlso filtre IsNot Nothing Then
                Dim statut = If(filtre.SelectedIndex = 1, "Oui", If(filtre.SelectedIndex = 2, "Non", ""))
                If statut <> "" AndAlso table.Columns.Contains("Actif") Then
                    Dim condition = "[Actif] = '" & statut & "'"
                    ' The status condition is ANDed onto the text search, or used alone when the
                    ' search is empty.
                    filtreFinal = If(filtreFinal.Length = 0, condition, filtreFinal & " AND " & condition)
                End If
            End If
            table.DefaultView.RowFilter = filtreFinal
        Catch
            ' If the expression is rejected, the filter is cleared so every row shows instead of
            ' the error propagating.
            table.DefaultView.RowFilter = ""
        End Try
    End Sub

    ''' <summary>
    ''' Only the first configuration record is used.
    ''' </summary>
    Private Sub ChargerConfigurationMenage()
        Dim fiches = baseDonnees.Lire(ECRAN_CONFIGURATION_MENAGE)
        If fiches.Count = 0 Then
            ' Fallback when no dedicated configuration record exists. Household rows that carry a
            ' household name but no Personne key are treated as configuration, which keeps person
            ' rows out.
            fiches = baseDonnees.Lire("Mon ménage").Where(
                Function(f) f.Valeurs.ContainsKey("Nom du ménage") AndAlso Not f.Valeurs.ContainsKey("Personne")).ToList()
        End If
        If fiches.Count = 0 Then
            Return
        End If
        Dim configuration = fiches(0)
        Dim data = configuration.Valeurs
        For Each paire In champsActifs
            Dim valeur As String = Nothing
            If data.TryGetValue(paire.Key, valeur) Then
                ' The fiscal-year start is stored as dd.MM.yyyy. Text that does not parse exactly
                ' leaves the date picker unchanged rather than throwing.
                If paire.Key = "Début de l’exercice" AndAlso TypeOf paire.Value Is DateTimePicker Then
                    Dim dateValeur As Date
                    If Date.TryParseExact(valeur, "dd.MM.yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, dateValeur) Then
                        CType(paire.Value, DateTimePicker).Value = dateValeur
                    End If
                Else
                    RenseignerChamp(paire.Value, valeur)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Keeps a single configuration record. The first existing id is reused, so a save updates that
    ''' record, and 0 is passed only when none exists, which inserts.
    ''' </summary>
    Private Sub EnregistrerConfigurationMenage()
        Try
            Dim data = ChampsEnDictionnaire()
            ' The household name is mandatory. The method returns to the second tab so it can be
            ' entered.
            If String.IsNullOrWhiteSpace(LireTexte(data, "Nom du ménage")) Then
                AfficherMessage(T("Saisissez le nom du ménage avant d'enregistrer."), T("Champ obligatoire"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                onglets.SelectedIndex = 1
                Return
            End If
            Dim existing = baseDonnees.Lire(ECRAN_CONFIGURATION_MENAGE)
            Dim id As Long = If(existing.Count > 0, existing(0).Id, 0L)
            baseDonnees.Enregistrer(ECRAN_CONFIGURATION_MENAGE, data, id)
            ' Redisplays the current screen so the saved settings are reflected.
            AfficherEcran(ecranActuel)
            MettreStatut(T("Les réglages du ménage ont été enregistrés dans SQLite."))
            AfficherMessage(T("Les informations du ménage sont enregistrées."), T("Paiements Pro"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            onglets.SelectedIndex = 0
        Catch ex As Exception
            AfficherMessage(ex.Message, T("Enregistrement impossible"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' In modification mode, a selected row with both an id and cached data is required. In add
    ''' mode, id stays 0, so the save inserts.
    ''' </summary>
    Private Sub EditerPersonneMenage(modification As Boolean)
        Dim id As Long = 0
        Dim data As Dictionary(Of String, String) = Nothing
        If modification Then
            Dim ligne = LigneSelectionnee()
            If ligne Is Nothing OrElse Not identifiants.TryGetValue(ligne.Row, id) OrElse Not donneesParId.TryGetValue(id, data) Then
                AfficherMessage(T("Sélectionnez une personne dans le tableau."), T("Paiements Pro"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
        End If
        Using dialogue As New Form With {.Text = T(If(modification, "Modifier une personne", "Ajouter une personne")),
             .StartPosition = FormStartPosition.CenterParent, .FormBorderStyle = FormBorderStyle.FixedDialog,
             .ClientSize = New Drawing.Size(960, 620), .MaximizeBox = False, .MinimizeBox = False,
             .Font = New Drawing.Font("Segoe UI", 11.0F), .BackColor = Color.White}
            dialogue.AutoScaleMode = AutoScaleMode.Dpi
            ' Row 0 holds the 120-pixel title, rows 1 to 3 the three text fields, row 4 the check
            ' box, and row 5 the buttons, which fill the remaining height.
            Dim grille As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 6,
                .Padding = New Padding(38, 4, 38, 25), .Margin = Padding.Empty, .BackColor = Color.White}
            grille.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 230))
            grille.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            grille.RowStyles.Add(New RowStyle(SizeType.Absolute, 120))
            For rangee As Integer = 1 To 3
                grille.RowStyles.Add(New RowStyle(SizeType.Absolute, 75))
            Next
            grille.RowStyles.Add(New RowStyle(SizeType.Absolute, 80))
            grille.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            dialogue.Controls.Add(grille)
            Dim title As New Label With {.Text = T("Personne du ménage"), .Dock = DockStyle.Fill,
                .AutoSize = False, .AutoEllipsis = False, .Font = New Drawing.Font("Segoe UI", 22.0F, FontStyle.Bold),
                .ForeColor = bleu, .TextAlign = Drawing.ContentAlignment.TopLeft,
                .Padding = New Padding(0), .Margin = New Padding(0)}
            grille.Controls.Add(title, 0, 0)
            grille.SetColumnSpan(title, 2)
            ' The order here fixes the champs indices 0 to 2 read back into nouvelleData below,
            ' and the labels double as the stored keys.
            Dim libelles As String() = {"Personne", "Rôle", "Compte principal"}
            Dim champs As New List(Of TextBox)
            For rangee As Integer = 0 To libelles.Length - 1
                Dim libelle As New Label With {.Text = T(libelles(rangee)), .Dock = DockStyle.Fill,
                    .TextAlign = Drawing.ContentAlignment.MiddleLeft, .Font = New Drawing.Font("Segoe UI", 12.0F),
                    .Margin = New Padding(0, 0, 10, 0)}
                Dim saisie As New TextBox With {.Dock = DockStyle.Fill, .Font = New Drawing.Font("Segoe UI", 12.0F),
                    .Margin = New Padding(0, 12, 0, 14)}
                If data IsNot Nothing Then
                    Dim valeur As String = Nothing
                    If data.TryGetValue(libelles(rangee), valeur) Then
                        saisie.Text = valeur
                    End If
                End If
                champs.Add(saisie)
                grille.Controls.Add(libelle, 0, rangee + 1)
                grille.Controls.Add(saisie, 1, rangee + 1)
            Next
            Dim actif As New CheckBox With {.Text = T("Personne active"), .AutoSize = True,
                .Checked = True, .Font = New Drawing.Font("Segoe UI", 12.0F),
                .Anchor = AnchorStyles.Left, .Margin = New Padding(0, 12, 0, 12)}
            If data IsNot Nothing Then
                Dim actifTexte As String = Nothing
                If data.TryGetValue("Actif", actifTexte) Then
                    ' Only the exact text "Oui" keeps the box checked, and any other stored value
                    ' unchecks it. With no stored value, it defaults to checked.
                    actif.Checked = actifTexte = "Oui"
                End If
            End If
            grille.Controls.Add(actif, 1, 4)
            Dim actions As New FlowLayoutPanel With {.Dock = DockStyle.Fill,
                .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False,
                .Margin = Padding.Empty, .Padding = New Padding(0, 12, 0, 0)}
            Dim enregistrer As New Button With {.Text = T("Enregistrer"), .Width = 260, .Height = 62,
                .DialogResult = DialogResult.None, .Font = New Drawing.Font("Segoe UI", 12.0F, FontStyle.Bold),
                .TextAlign = Drawing.ContentAlignment.MiddleCenter, .AutoEllipsis = False, .Margin = New Padding(12, 0, 0, 0)}
            Dim annuler As New Button With {.Text = T("Annuler"), .Width = 190, .Height = 62,
                .DialogResult = DialogResult.Cancel, .Font = New Drawing.Font("Segoe UI", 12.0F, FontStyle.Bold),
                .TextAlign = Drawing.ContentAlignment.MiddleCenter, .AutoEllipsis = False, .Margin = Padding.Empty}
            ' Widens the button to the measured text plus margin when that exceeds the default
            ' width. For example, text measuring 220 gives 290 instead of 260.
            enregistrer.Width = Math.Max(enregistrer.Width, TextRenderer.MeasureText(enregistrer.Text, enregistrer.Font).Width + 70)
            annuler.Width = Math.Max(annuler.Width, TextRenderer.MeasureText(annuler.Text, annuler.Font).Width + 55)
            ' With RightToLeft flow, annuler is added first and sits at the far right, with
            ' enregistrer to its left.
            actions.Controls.Add(annuler)
            actions.Controls.Add(enregistrer)
            grille.Controls.Add(actions, 0, 5)
            grille.SetColumnSpan(actions, 2)
            ' enregistrer has DialogResult.None, so OK is set here. Closing any other way never
            ' reaches the save.
            AddHandler enregistrer.Click,
                Sub()
                    dialogue.DialogResult = DialogResult.OK
                    dialogue.Close()
                End Sub
            dialogue.AcceptButton = enregistrer
            dialogue.CancelButton = annuler
            If dialogue.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If
            ' Actif is written as "Oui" or "Non", the same values the status filter in
            ' ActualiserFiltre compares against.
            Dim nouvelleData As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                {"Personne", champs(0).Text.Trim()},
                {"Rôle", champs(1).Text.Trim()},
                {"Compte principal", champs(2).Text.Trim()},
                {"Actif", If(actif.Checked, "Oui", "Non")}}
            Try
                baseDonnees.Enregistrer("Mon ménage", nouvelleData, id)
                ' Reloads the data after the save so the grid and id maps pick up the change.
                ActualiserDonnees()
                MettreStatut(T(If(modification, "Personne modifiée dans SQLite.", "Personne ajoutée dans SQLite.")))
            Catch ex As Exception
                AfficherMessage(ex.Message, T("Enregistrement impossible"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    Private Sub SupprimerPersonneMenage()
        Dim ligne = LigneSelectionnee()
        Dim id As Long = 0
        If ligne Is Nothing OrElse Not identifiants.TryGetValue(ligne.Row, id) Then
            AfficherMessage(T("Sélectionnez une personne à supprimer."), T("Paiements Pro"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The confirmation shows the value of the row's first column. Only a Yes answer deletes.
        Dim nom = Convert.ToString(ligne.Row(0))
        If AfficherMessage(T("Supprimer cette personne du ménage ?") & Environment.NewLine & nom,
            T("Confirmation"), MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then
            Return
        End If
        Try
            baseDonnees.Supprimer("Mon ménage", id)
            ActualiserDonnees()
            MettreStatut(T("La personne a été supprimée."))
        Catch ex As Exception
            AfficherMessage(ex.Message, T("Suppression impossible"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
