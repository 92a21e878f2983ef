' Rebuilds the main window's content area each time a catalogue screen is shown. AfficherEcran
' clears the previous screen's state and controls, then lays out three rows: a navigation bar, an
' indicator strip and the main area. A screen whose group or title matches a branch gets a
' dedicated panel in the main area and the method returns early; any other screen gets four
' indicator cards plus list, form and help tabs. The navigation bar and every panel callback lead
' back into AfficherEcran, so a screen change always goes through this one rebuild.
' OuvrirFicheDepuisAccueil shows a screen first and only then looks for the requested row, and
' LibererControles disposes the replaced controls.
Partial Public Class FenetrePrincipale
    Inherits Form

    ''' <summary>
    ''' Per-screen state is reset before anything is built, and ecranActuel is set first so that
    ''' callbacks such as the language change can show the same screen again.
    ''' </summary>
    Private Sub AfficherEcran(e As EcranDefinition)
        FermerSousMenu()
        ecranActuel = e
        ligneEnEdition = Nothing
        ' The cached entry for this title is dropped, so nothing kept from an earlier visit to
        ' this screen is reused.
        tablesEnMemoire.Remove(e.Titre)
        ' Both id maps refer to rows of the previous screen, and OuvrirFicheDepuisAccueil looks up
        ' rows in identifiants only after this rebuild, so it has to start empty here.
        identifiants.Clear()
        donneesParId.Clear()
        ' AccessibleDescription keeps the untranslated text next to the translated Text that T
        ' produces, so the source wording stays available after display.
        titreEcran.AccessibleDescription = e.Titre
        titreEcran.Text = T(e.Titre)
        descriptionEcran.AccessibleDescription = e.Description
        descriptionEcran.Text = T(e.Description)
        conseils.SetToolTip(titreEcran, T(e.Titre))
        conseils.SetToolTip(descriptionEcran, T(e.Description))
        MettreAJourDisposition()
        ' The controls are copied into an array before Clear, because Clear empties the collection
        ' without disposing what it held.
        Dim anciensControles = contenu.Controls.Cast(Of Control)().ToArray()
        contenu.Controls.Clear()
        ' The previous screen's controls are released once the current event has finished.
        If IsHandleCreated Then
            BeginInvoke(New MethodInvoker(Sub() LibererControles(anciensControles)))
        Else
            ' With no window handle BeginInvoke cannot be used, so the old controls are disposed
            ' at once.
            LibererControles(anciensControles)
        End If
        champsActifs.Clear()

        ' Row 0 (82 px) holds the navigation bar, row 1 (125 px) the indicator cards and row 2
        ' takes all remaining height for the screen's content.
        Dim gabarit As New TableLayoutPanel With {.Dock = DockStyle.Fill, .RowCount = 3, .ColumnCount = 1, .Padding = New Padding(0, 4, 0, 0)}
        gabarit.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        gabarit.RowStyles.Add(New RowStyle(SizeType.Absolute, 82))
        gabarit.RowStyles.Add(New RowStyle(SizeType.Absolute, 125))
        gabarit.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        contenu.Controls.Add(gabarit)
        gabarit.Controls.Add(CreerNavigationGlobale(e), 0, 0)

        ' Every specialised branch below hides row 1, puts its panel in row 2, sets the status
        ' text, translates and returns, so the generic cards and tabs are never built for it.
        If e.Groupe = "Accueil" Then
            ' Les actions sont déjà affichées sous les indicateurs : l'espace entre les deux est supprimé
            ' pour mettre le contenu métier sous le menu sans bloc vide.
            gabarit.RowStyles(1).Height = 0
            gabarit.Controls.Add(New PanneauAccueil(baseDonnees, e.Titre, langueCourante,
                Sub(titreCible)
                    ' Titles are matched exactly, and an unknown title does nothing. The panel
                    ' raising this callback is replaced by the new screen, and because disposal is
                    ' deferred it is not disposed while its own event is still running.
                    Dim ecranCible = catalogueEcrans.FirstOrDefault(Function(x) x.Titre = titreCible)
                    If ecranCible IsNot Nothing Then AfficherEcran(ecranCible)
                End Sub,
                Sub(source, identifiant) OuvrirFicheDepuisAccueil(source, identifiant)), 0, 2)
            MettreStatut("Accueil · Données SQLite actualisées · Aucune opération bancaire exécutée automatiquement")
            ActualiserInfoLangue()
            TraduireSurfacePanneau(contenu)
            ' The dashboard is the only home screen left out of the uniform indicator styling.
            If e.Titre <> "Tableau de bord" Then ApparenceIndicateursAccueil.UniformiserDans(contenu)
            AppliquerZoomSiNecessaire()
            Return
        End If

        ' This screen is matched by title before any group test, so it gets the QR panel whatever
        ' group it belongs to.
        If e.Titre = "QR-factures suisses" Then
            gabarit.RowStyles(1).Height = 0
            gabarit.Controls.Add(New PanneauQrSuisse(baseDonnees, langueCourante,
                Sub(titreCible)
                    Dim ecranCible = catalogueEcrans.FirstOrDefault(Function(x) x.Titre = titreCible)
                    If ecranCible IsNot Nothing Then AfficherEcran(ecranCible)
                End Sub), 0, 2)
            MettreStatut("Lecture de QR-factures suisses · Vérification avant enregistrement · Aucun paiement envoyé")
            ActualiserInfoLangue()
            TraduireSurfacePanneau(contenu)
            ApparenceIndicateursAccueil.UniformiserDans(contenu)
            AppliquerZoomSiNecessaire()
            Return
        End If

        If e.Groupe = "Factures et paiements" Then
            gabarit.RowStyles(1).Height = 0
            ' The panel is kept in a field because OuvrirFicheDepuisAccueil calls it after this
            ' method returns.
            panneauFacturesActuel = New PanneauFactures(baseDonnees, e, langueCourante,
                Sub(titreCible)
                    Dim ecranCible = catalogueEcrans.FirstOrDefault(Function(x) x.Titre = titreCible)
                    If ecranCible IsNot Nothing Then AfficherEcran(ecranCible)
                End Sub)
            gabarit.Controls.Add(panneauFacturesActuel, 0, 2)
            ' For these two titles the title, the description and the control at cell (0,0) are
            ' translated as well. Cell (0,0) holds the navigation bar added above.
            If e.Titre = "Bénéficiaires" OrElse e.Titre = "Ajouter une facture" Then
                AppliquerLangue(titreEcran)
                AppliquerLangue(descriptionEcran)
                Dim controleRecherche = gabarit.GetControlFromPosition(0, 0)
                If controleRecherche IsNot Nothing Then AppliquerLangue(controleRecherche)
            End If
            MettreStatut("Factures et paiements · Journal bancaire local · Aucun virement bancaire transmis")
            ActualiserInfoLangue()
            TraduireSurfacePanneau(contenu)
            ApparenceIndicateursAccueil.UniformiserDans(contenu)
            AppliquerZoomSiNecessaire()
            Return
        End If

        If e.Groupe = "Budget et calendrier" Then
            gabarit.RowStyles(1).Height = 0
            gabarit.Controls.Add(New PanneauBudget(baseDonnees, e, langueCourante,
                Sub(titreCible)
                    Dim ecranCible = catalogueEcrans.FirstOrDefault(Function(x) x.Titre = titreCible)
                    If ecranCible IsNot Nothing Then AfficherEcran(ecranCible)
                End Sub), 0, 2)
            MettreStatut("Budget et calendrier · Prévisions et suivi enregistrés dans SQLite · Aucune écriture bancaire créée")
            ActualiserInfoLangue()
            TraduireSurfacePanneau(contenu)
            ApparenceIndicateursAccueil.UniformiserDans(contenu)
            AppliquerZoomSiNecessaire()
            Return
        End If

        If e.Groupe = "Documents et rapports" Then
            gabarit.RowStyles(1).Height = 0
            gabarit.Controls.Add(New PanneauDocuments(baseDonnees, e, langueCourante,
                Sub(titreCible)
                    Dim ecranCible = catalogueEcrans.FirstOrDefault(Function(x) x.Titre = titreCible)
                    If ecranCible IsNot Nothing Then AfficherEcran(ecranCible)
                End Sub), 0, 2)
            MettreStatut("Documents et rapports · Fichiers locaux et références SQLite")
            ActualiserInfoLangue()
            TraduireSurfacePanneau(contenu)
            ApparenceIndicateursAccueil.UniformiserDans(contenu)
            AppliquerZoomSiNecessaire()
            Return
        End If

        ' "Mon ménage" is excluded here so it falls through to the generic path, which builds its
        ' household cards.
        If e.Groupe = "Paramètres et aide" AndAlso e.Titre <> "Mon ménage" Then
            gabarit.RowStyles(1).Height = 0
            gabarit.Controls.Add(New PanneauParametres(baseDonnees, e, langueCourante,
                Sub(titreCible)
                    Dim ecranCible = catalogueEcrans.FirstOrDefault(Function(x) x.Titre = titreCible)
                    If ecranCible IsNot Nothing Then AfficherEcran(ecranCible)
                End Sub,
                Sub(codeLangue)
                    ' The whole screen is rebuilt after the language changes, so that every label
                    ' is created again in the new language.
                    ChangerLangue(codeLangue)
                    If ecranActuel IsNot Nothing Then AfficherEcran(ecranActuel)
                End Sub,
                Sub() VerrouillerApplication(),
                Sub() OuvrirCentreAide(Nothing)), 0, 2)
            MettreStatut("Paramètres et aide · Configuration locale mémorisée dans SQLite")
            ActualiserInfoLangue()
            TraduireSurfacePanneau(contenu)
            ApparenceIndicateursAccueil.UniformiserDans(contenu)
            AppliquerZoomSiNecessaire()
            Return
        End If

        If e.Groupe = "Statistiques" Then
            gabarit.RowStyles(1).Height = 0
            gabarit.Controls.Add(New PanneauStatistiques(baseDonnees, e, langueCourante,
                Sub(titreCible)
                    Dim ecranCible = catalogueEcrans.FirstOrDefault(Function(x) x.Titre = titreCible)
                    If ecranCible IsNot Nothing Then AfficherEcran(ecranCible)
                End Sub), 0, 2)
            MettreStatut("Statistiques · Écritures bancaires et factures SQLite · Transferts internes exclus des dépenses")
            ActualiserInfoLangue()
            TraduireSurfacePanneau(contenu)
            ApparenceIndicateursAccueil.UniformiserDans(contenu)
            AppliquerZoomSiNecessaire()
            Return
        End If

        ' The bank panel receives only the title, with no screen definition and no navigation
        ' callback.
        If e.Titre = "Mes comptes" OrElse e.Titre = "Mouvements de comptes" OrElse e.Titre = "Transferts entre comptes" OrElse e.Titre = "Vérifier mes opérations" Then
            gabarit.RowStyles(1).Height = 0
            gabarit.Controls.Add(New PanneauBanque(baseDonnees, e.Titre, langueCourante), 0, 2)
            MettreStatut("Journal bancaire SQLite local actif · Aucun ordre transmis à une banque")
            ActualiserInfoLangue()
            TraduireSurfacePanneau(contenu)
            ApparenceIndicateursAccueil.UniformiserDans(contenu)
            AppliquerZoomSiNecessaire()
            Return
        End If

        If e.Titre = "Tous mes revenus" OrElse e.Titre = "Revenus réguliers" OrElse e.Titre = "Cartes de crédit" OrElse e.Titre = "Crédits et dettes" Then
            gabarit.RowStyles(1).Height = 0
            gabarit.Controls.Add(New PanneauRevenus(baseDonnees, e, langueCourante,
                Sub(titreCible)
                    Dim ecranCible = catalogueEcrans.FirstOrDefault(Function(x) x.Titre = titreCible)
                    If ecranCible IsNot Nothing Then AfficherEcran(ecranCible)
                End Sub), 0, 2)
            MettreStatut("Revenus et comptes · Écritures comptabilisées dans SQLite · Aucun transfert bancaire réel")
            ActualiserInfoLangue()
            TraduireSurfacePanneau(contenu)
            ApparenceIndicateursAccueil.UniformiserDans(contenu)
            AppliquerZoomSiNecessaire()
            Return
        End If

        ' These indexes match the indicator row and the main row of gabarit.
        Dim ligneKpi As Integer = 1
        Dim ligneOnglets As Integer = 2
        Dim kpi As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 4, .RowCount = 1, .Padding = New Padding(0, 0, 0, 8)}
        ' Les vignettes de la page « Mon ménage » reçoivent un ordre distinct afin d'expliciter
        ' rapidement la composition du foyer configuré. Les autres écrans conservent le contenu
        ' demandé pour leurs propres cartes.
        Dim contenuMenage() As String = Nothing
        Dim valeursMenage() As String = Nothing
        ' Household figures are computed once, before the loop, and read from the arrays by column
        ' index.
        If e.Titre = "Mon ménage" Then
            ' Only records that have a "Personne" key count as household members.
            Dim personnesMenage = baseDonnees.Lire("Mon ménage").Where(Function(f) f.Valeurs.ContainsKey("Personne")).ToList()
            ' A member counts as active only when "Actif" equals "Oui" in any letter case; an
            ' empty or other value counts as inactive. Example: 4 members with 3 marked "oui" give
            ' 4, 3 and 1.
            Dim personnesActives = personnesMenage.AsEnumerable().Count(Function(f) String.Equals(LireTexte(f.Valeurs, "Actif"), "Oui", StringComparison.OrdinalIgnoreCase))
            Dim configurationMenage = baseDonnees.Lire(ECRAN_CONFIGURATION_MENAGE)
            ' Only the first configuration record is read. With no record, or a blank currency,
            ' the card shows "—".
            Dim deviseMenage = If(configurationMenage.Count > 0, LireTexte(configurationMenage(0).Valeurs, "Devise de référence"), "")
            contenuMenage = {"MEMBRES DU FOYER", "PERSONNES ACTIVES", "PERSONNES INACTIVES", "DEVISE DE RÉFÉRENCE"}
            ' InvariantCulture keeps these counts as plain digits whatever the current culture is.
            valeursMenage = {personnesMenage.Count.ToString(Globalization.CultureInfo.InvariantCulture), personnesActives.ToString(Globalization.CultureInfo.InvariantCulture), (personnesMenage.Count - personnesActives).ToString(Globalization.CultureInfo.InvariantCulture), If(String.IsNullOrWhiteSpace(deviseMenage), "—", deviseMenage)}
        End If
        ' Four columns of 25 % each; the column index i also selects the label and value for that
        ' card.
        For i = 0 To 3
            kpi.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25))
            ' The household card replaces the generic panel, and Continue For skips the generic
            ' code for that column.
            If e.Titre = "Mon ménage" Then
                Dim carte As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2, .BackColor = Color.FromArgb(239, 246, 254), .Padding = New Padding(12, 6, 9, 6), .Margin = New Padding(3, 2, 8, 3)}
                carte.RowStyles.Add(New RowStyle(SizeType.Percent, 48))
                carte.RowStyles.Add(New RowStyle(SizeType.Percent, 52))
                Dim intitule As New Label With {.Text = contenuMenage(i), .AccessibleDescription = contenuMenage(i), .Dock = DockStyle.Fill, .AutoEllipsis = False, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .ForeColor = Color.FromArgb(22, 72, 128), .TextAlign = ContentAlignment.MiddleLeft}
                Dim valeur As New Label With {.Text = valeursMenage(i), .Dock = DockStyle.Fill, .AutoEllipsis = False, .Font = New Font("Segoe UI", 16, FontStyle.Bold), .ForeColor = bleuFonce, .TextAlign = ContentAlignment.MiddleLeft}
                carte.Controls.Add(intitule, 0, 0)
                carte.Controls.Add(valeur, 0, 1)
                kpi.Controls.Add(carte, i, 0)
                Continue For
            End If
            ' Even and odd columns alternate between two background shades.
            Dim pnl As New Panel With {.Dock = DockStyle.Fill, .BackColor = If(i Mod 2 = 0, Color.FromArgb(232, 243, 255), Color.FromArgb(242, 247, 251)), .Margin = New Padding(0, 0, 9, 3), .Padding = New Padding(11, 7, 4, 0)}
            Dim labels() As String = {"Éléments affichés", "En attente", "Sélection", "Dossier"}
            ' Outside the dashboard cases, only the first card shows a live figure: the number of
            ' rows in the screen's table.
            Dim values() As String = {TableauPour(e).Rows.Count.ToString(), "—", "Aucune", "Mon ménage"}
            ' Both dashboard titles replace the four cards with the totals from
            ' CalculerBilanSimple: a bill count, then three CHF amounts formatted with N2 in the
            ' current culture.
            If e.Titre = "Tableau de bord" OrElse e.Titre = "Vue générale" Then
                Dim bilan = CalculerBilanSimple()
                labels = {"Factures enregistrées", "À payer (CHF)", "Payé (CHF)", "Revenus saisis (CHF)"}
                values = {bilan.Item1.ToString(), bilan.Item2.ToString("N2"), bilan.Item3.ToString("N2"), bilan.Item4.ToString("N2")}
            End If
            Dim petit As Label = Etiquette(labels(i), 9, False, Color.FromArgb(83, 100, 120)) : petit.Location = New Point(11, 10) : pnl.Controls.Add(petit)
            ' The value label has a fixed 210×68 size but is anchored left and right, so it
            ' stretches with its card and long amounts are not cut off with an ellipsis.
            Dim grand As Label = Etiquette(values(i), 14, True, bleuFonce) : grand.Location = New Point(11, 31) : grand.AutoEllipsis = False : grand.AutoSize = False : grand.Size = New Size(210, 68) : grand.TextAlign = ContentAlignment.MiddleLeft : grand.Padding = New Padding(0, 2, 0, 5) : grand.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right : pnl.Controls.Add(grand)
            kpi.Controls.Add(pnl, i, 0)
        Next
        gabarit.Controls.Add(kpi, 0, ligneKpi)
        ' The tab control is kept in a field, replacing the one that belonged to the previous
        ' screen.
        onglets = New TabControl With {.Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 10), .Padding = New Point(14, 7)}
        gabarit.Controls.Add(onglets, 0, ligneOnglets)
        Dim ongletListe As New TabPage("Liste et suivi") With {.BackColor = Color.White}
        Dim ongletFiche As New TabPage("Fiche et saisie") With {.BackColor = Color.White}
        Dim ongletAide As New TabPage("Explications") With {.BackColor = Color.White}
        onglets.TabPages.Add(ongletListe)
        onglets.TabPages.Add(ongletFiche)
        onglets.TabPages.Add(ongletAide)
        ConstruireListe(ongletListe, e)
        ConstruireFiche(ongletFiche, e)
        ' The household configuration is loaded only after the form tab has been built.
        If e.Titre = "Mon ménage" Then ChargerConfigurationMenage()
        ConstruireAide(ongletAide, e)
        ' The form tab is built for every generic screen and then removed for the help screen and
        ' the dashboard.
        If e.Titre = "Aide et guide utilisateur" OrElse e.Titre = "Tableau de bord" Then onglets.TabPages.Remove(ongletFiche)
        MettreStatut("SQLite actif · " & e.Titre & " · Aucune opération bancaire exécutée")
        ' The generic path translates the whole window rather than only the content panel.
        AppliquerLangue(Me)
        TraduireSurfacePanneau(contenu)
        ApparenceIndicateursAccueil.UniformiserDans(contenu)
        ActualiserInfoLangue()
    End Sub

    ''' <summary>
    ''' Opens the screen named by the home panel, selects the list row whose stored id matches, and
    ''' calls ModifierLigne on it; a bill screen's own panel does the same with its grid.
    ''' </summary>
    Private Sub OuvrirFicheDepuisAccueil(source As String, identifiant As Long)
        Dim ecran = catalogueEcrans.FirstOrDefault(Function(x) x.Titre = source)
        ' An unknown source title leaves the current screen unchanged.
        If ecran Is Nothing Then Return
        AfficherEcran(ecran)
        ' The bill screens are a PanneauFactures with a grid of its own, which opens the bill.
        If ecran.Groupe = "Factures et paiements" Then
            ' The AfficherEcran call just above went through the bill branch for this group, so
            ' panneauFacturesActuel is the panel of the screen that was just shown.
            panneauFacturesActuel.OuvrirFiche(source, identifiant)
            Return
        End If
        ' The search is skipped when no usable grid exists, for example when the screen uses a
        ' specialised panel.
        If tableau Is Nothing OrElse tableau.IsDisposed Then Return
        For Each ligne As DataGridViewRow In tableau.Rows
            Dim vue = TryCast(ligne.DataBoundItem, DataRowView)
            ' Only rows bound to a DataRowView can be matched to an id.
            If vue Is Nothing Then Continue For
            Dim id As Long
            ' The id comes from identifiants, keyed by DataRow. Only the first matching row is
            ' opened, and with no match the selection is left as it was.
            If identifiants.TryGetValue(vue.Row, id) AndAlso id = identifiant Then
                tableau.ClearSelection()
                ligne.Selected = True
                ' Making the row current as well as selected sets the position that ModifierLigne
                ' then works from.
                If ligne.Cells.Count > 0 Then tableau.CurrentCell = ligne.Cells(0)
                ModifierLigne()
                Exit For
            End If
        Next
    End Sub

    ' Navigation horizontale et verticale : ne modifie pas la conception du panneau
    ' et permet de passer d'une page spécialisée à une autre dans l'ordre du menu principal.
    Private Function CreerNavigationGlobale(e As EcranDefinition) As Control
        ' Columns: Précédent (205 px), Suivant (155 px), group list and screen list sharing the
        ' rest in a 42/58 split, and the position label (125 px).
        Dim barre As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 5, .RowCount = 1, .Margin = New Padding(0, 0, 8, 6), .Padding = New Padding(6, 6, 6, 6), .BackColor = Color.FromArgb(244, 248, 253)}
        barre.RowStyles.Add(New RowStyle(SizeType.Percent, 100)) : barre.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 205)) : barre.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 155)) : barre.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 42)) : barre.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 58)) : barre.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 125))
        ' Précédent and Suivant step through the whole catalogue, so they can cross from one group
        ' into the next.
        Dim index = catalogueEcrans.IndexOf(e)
        Dim listeGroupe = catalogueEcrans.Where(Function(x) x.Groupe = e.Groupe).ToList()
        ' indexGroupe is the screen's position within its own group and drives both the screen
        ' list and the position label.
        Dim indexGroupe = listeGroupe.IndexOf(e)

        ' Boutons compacts mais assez larges pour conserver les libellés complets après traduction.
        Dim precedent = Bouton("Précédent", True)
        ' The handler captures index. The button is disabled on the first page, so index − 1 is
        ' never negative when it is clicked.
        precedent.Dock = DockStyle.Fill : precedent.Margin = New Padding(0, 4, 7, 5) : precedent.Font = New Font("Segoe UI", 10, FontStyle.Bold) : precedent.AutoEllipsis = False : precedent.TextAlign = ContentAlignment.MiddleCenter : precedent.AccessibleDescription = "Précédent" : precedent.Text = T("Précédent") : precedent.Enabled = index > 0 : AddHandler precedent.Click, Sub() AfficherEcran(catalogueEcrans(index - 1))
        barre.Controls.Add(precedent, 0, 0)
        Dim suivant = Bouton("Suivant", True)
        ' Disabled on the last page. If e were not in the catalogue, index would be −1 and Suivant
        ' would lead to the first page.
        suivant.Dock = DockStyle.Fill : suivant.Margin = New Padding(0, 4, 7, 5) : suivant.Font = New Font("Segoe UI", 10, FontStyle.Bold) : suivant.AutoEllipsis = False : suivant.TextAlign = ContentAlignment.MiddleCenter : suivant.AccessibleDescription = "Suivant" : suivant.Text = T("Suivant") : suivant.Enabled = index < catalogueEcrans.Count - 1 : AddHandler suivant.Click, Sub() AfficherEcran(catalogueEcrans(index + 1))
        barre.Controls.Add(suivant, 1, 0)

        Dim choixGroupe As New ComboBox With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList, .Font = New Font("Segoe UI", 10), .Margin = New Padding(0, 10, 8, 0), .AccessibleName = "Choisir un groupe de menus"}
        ' Items are the translated group names in the same order as groupes, so a list index maps
        ' straight back to a group. A group not found in groupes leaves nothing selected.
        choixGroupe.Items.AddRange(groupes.Select(Function(g) CObj(T(g))).ToArray()) : choixGroupe.SelectedIndex = Array.IndexOf(groupes, e.Groupe)
        ' SelectionChangeCommitted fires only on a user choice, so setting SelectedIndex above
        ' does not trigger navigation.
        AddHandler choixGroupe.SelectionChangeCommitted,
            Sub()
                Dim premierEcran = catalogueEcrans.FirstOrDefault(Function(x) x.Groupe = groupes(choixGroupe.SelectedIndex))
                ' Choosing a group opens its first screen in catalogue order; a group with no
                ' screens does nothing.
                If premierEcran IsNot Nothing Then AfficherEcran(premierEcran)
            End Sub
        conseils.SetToolTip(choixGroupe, T("Choisir un groupe de menus"))
        barre.Controls.Add(choixGroupe, 2, 0)

        Dim choixEcran As New ComboBox With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList, .Font = New Font("Segoe UI", 10), .Margin = New Padding(0, 10, 8, 0), .AccessibleName = "Choisir une rubrique"}
        ' The list holds only this group's screens, so the selected index maps back into
        ' listeGroupe.
        choixEcran.Items.AddRange(listeGroupe.Select(Function(x) CObj(T(x.Titre))).ToArray()) : choixEcran.SelectedIndex = indexGroupe : AddHandler choixEcran.SelectionChangeCommitted, Sub() AfficherEcran(listeGroupe(choixEcran.SelectedIndex))
        conseils.SetToolTip(choixEcran, T("Choisir une rubrique")) : barre.Controls.Add(choixEcran, 3, 0)

        ' Example: the third screen of a five-screen group in a 40-page catalogue shows "3 / 5 ·
        ' 40 pages".
        Dim position = New Label With {.Text = (indexGroupe + 1).ToString() & " / " & listeGroupe.Count.ToString() & " · " & catalogueEcrans.Count.ToString() & " pages", .Font = New Font("Segoe UI", 9.5F, FontStyle.Bold), .ForeColor = bleuFonce, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter, .Margin = New Padding(0, 2, 0, 2)}
        barre.Controls.Add(position, 4, 0)
        Return barre
    End Function

    ''' <summary>
    ''' Runs either immediately or posted with BeginInvoke from AfficherEcran, after the controls
    ''' have already been removed from contenu.
    ''' </summary>
    Private Sub LibererControles(controles As Control())
        For Each controle In controles
            ' Controls that were disposed in the meantime are skipped.
            If Not controle.IsDisposed Then controle.Dispose()
        Next
    End Sub

End Class
