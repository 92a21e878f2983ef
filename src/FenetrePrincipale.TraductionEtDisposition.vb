' Keeps the main window's visible text, grid headers and status cells in English while the current
' language is "en", sizes the left column, header and submenu from the client size, and builds the
' in-memory DataTable shown for each screen. TraduireSurfacePanneau walks a control tree and
' subscribes each handled control or grid to TextChanged, DataBindingComplete and CellFormatting,
' so later text changes, rebindings and painted cells are translated as they occur. The sets
' textesVisuelsAnglais and grillesVisuellesAnglaises keep those subscriptions to one per control
' and drop controls as they are disposed. TableauPour caches one table per screen title in
' tablesEnMemoire, and the dashboard rows come from CalculerBilanSimple, which reads values
' through LireTexte and LireMontant.
Imports System.Globalization

Partial Public Class FenetrePrincipale
    Inherits Form

#Region "État interne"

#End Region

#Region "Traduction visuelle"

    Private Sub TraduireSurfacePanneau(racine As Control)
        ' In any language other than "en" nothing is touched, so controls keep the French text
        ' they were built with.
        If racine Is Nothing OrElse racine.IsDisposed OrElse langueCourante <> "en" Then Return

        If TypeOf racine Is Label OrElse TypeOf racine Is Button OrElse TypeOf racine Is GroupBox OrElse
           TypeOf racine Is RadioButton OrElse TypeOf racine Is CheckBox OrElse TypeOf racine Is TabPage Then
            Dim traduit = traducteur.T(racine.Text, "en")
            ' The ordinal check means Text is assigned only when the result really differs, so no
            ' TextChanged is raised for nothing; that event would call
            ' MettreAJourTexteVisuelAnglais again.
            If Not String.Equals(traduit, racine.Text, StringComparison.Ordinal) Then
                racine.Text = traduit
            End If
            ' Add returns False for a control already registered, so walking the same tree again
            ' does not stack a second TextChanged handler. The Disposed handler takes the control
            ' out of the set so the set does not keep disposed controls.
            If textesVisuelsAnglais.Add(racine) Then
                AddHandler racine.TextChanged, AddressOf MettreAJourTexteVisuelAnglais
                AddHandler racine.Disposed, Sub(sender As Object, args As EventArgs) textesVisuelsAnglais.Remove(DirectCast(sender, Control))
            End If
        End If

        Dim zoneTexte = TryCast(racine, TextBox)
        ' For a TextBox the translatable text is its hint, read with Indice and written with
        ' DefinirIndice, because Text holds user input; an empty hint is left as it is.
        If zoneTexte IsNot Nothing AndAlso Not String.IsNullOrEmpty(zoneTexte.Indice()) Then
            zoneTexte.DefinirIndice(traducteur.T(zoneTexte.Indice(), "en"))
        End If

        Dim grille = TryCast(racine, DataGridView)
        If grille IsNot Nothing Then
            ' Headers are translated now and again after every binding, since a new binding can
            ' recreate the columns with their original headers.
            TraduireEnTetesGrilleAnglaise(grille)
            If grillesVisuellesAnglaises.Add(grille) Then
                AddHandler grille.DataBindingComplete, AddressOf TraduireEnTetesApresLiaison
                AddHandler grille.CellFormatting, AddressOf TraduireStatutCelluleAnglaise
                AddHandler grille.Disposed, Sub(sender As Object, args As EventArgs) grillesVisuellesAnglaises.Remove(DirectCast(sender, DataGridView))
            End If
        End If

        ' Recursion reaches controls nested in panels, group boxes and tab pages; each parent is
        ' handled before its children.
        For Each enfant As Control In racine.Controls
            TraduireSurfacePanneau(enfant)
        Next
    End Sub

    ''' <summary>
    ''' Runs on TextChanged of registered controls, so text that other code sets later in French is
    ''' converted too; after a switch away from "en" the handler stays attached but returns at once.
    ''' </summary>
    Private Sub MettreAJourTexteVisuelAnglais(sender As Object, args As EventArgs)
        If langueCourante <> "en" Then Return
        Dim controle = TryCast(sender, Control)
        If controle Is Nothing OrElse controle.IsDisposed Then Return
        Dim traduit = traducteur.T(controle.Text, "en")
        If Not String.Equals(controle.Text, traduit, StringComparison.Ordinal) Then
            controle.Text = traduit
        End If
    End Sub

    Private Sub TraduireEnTetesGrilleAnglaise(grille As DataGridView)
        If grille Is Nothing OrElse grille.IsDisposed OrElse langueCourante <> "en" Then Return
        For Each colonne As DataGridViewColumn In grille.Columns
            Dim traduit = traducteur.TExact(colonne.HeaderText, "en")
            If Not String.Equals(traduit, colonne.HeaderText, StringComparison.Ordinal) Then
                colonne.HeaderText = traduit
            End If
        Next
    End Sub

    Private Sub TraduireEnTetesApresLiaison(sender As Object, args As DataGridViewBindingCompleteEventArgs)
        TraduireEnTetesGrilleAnglaise(TryCast(sender, DataGridView))
    End Sub

    Private Sub TraduireStatutCelluleAnglaise(sender As Object, args As DataGridViewCellFormattingEventArgs)
        ' Header cells have index -1 and are skipped; empty cells pass through unchanged.
        If langueCourante <> "en" OrElse args.RowIndex < 0 OrElse args.ColumnIndex < 0 Then Return
        Dim grille = TryCast(sender, DataGridView)
        If grille Is Nothing OrElse args.Value Is Nothing Then Return

        ' Only columns with one of these names are converted, and only the displayed value
        ' changes: the bound data keeps its French value, and FormattingApplied stops the grid
        ' from formatting the replaced text further.
        Select Case grille.Columns(args.ColumnIndex).Name
            Case "Statut", "État", "Priorité", "Fréquence", "Périodicité", "Répétition", "Actif", "Vérifié",
                 "Type de remboursement", "Type (remboursement/avoir)"
                Dim valeur = TryCast(args.Value, String)
                If valeur IsNot Nothing Then
                    Dim traduit = traducteur.TExact(valeur, "en")
                    If Not String.Equals(traduit, valeur, StringComparison.Ordinal) Then
                        args.Value = traduit
                        args.FormattingApplied = True
                    End If
                End If
        End Select
    End Sub

#End Region

#Region "Messages et horloge"

    ''' <summary>
    ''' The untranslated message stays in AccessibleDescription while Text shows the result of T, so
    ''' the original wording is still available after Text changes.
    ''' </summary>
    Private Sub MettreStatut(message As String)
        barreEtat.AccessibleDescription = message
        barreEtat.Text = T(message)
    End Sub

    Private Function AfficherMessage(texte As String, titre As String, Optional boutons As MessageBoxButtons = MessageBoxButtons.OK, Optional icone As MessageBoxIcon = MessageBoxIcon.None) As DialogResult
        Return MessageBox.Show(Me, T(texte), T(titre), boutons, icone)
    End Function

    Private Sub MettreAJourHorloge()
        ' The date uses en-US names in English and fr-CH names otherwise; the clock's HH pattern
        ' gives a 24-hour time in either culture.
        etiquetteDate.Text = Date.Today.ToString("dddd dd MMMM yyyy", CultureInfo.GetCultureInfo(If(langueCourante = "en", "en-US", "fr-CH")))
        etiquetteHorloge.Text = Date.Now.ToString("HH:mm:ss")
    End Sub

#End Region

#Region "Menu et disposition"

    ''' <summary>
    ''' Only one submenu exists at a time: the previous panel is removed and disposed before a new
    ''' one is built, and the chosen group's button turns bleuFonce while the others return to bleu.
    ''' </summary>
    Private Sub OuvrirSousMenu(groupe As String)
        If sousMenu IsNot Nothing Then
            zoneDroite.Controls.Remove(sousMenu)
            sousMenu.Dispose()
            sousMenu = Nothing
        End If

        For Each paire In menuBoutons
            paire.Value.BackColor = If(paire.Key = groupe, bleuFonce, bleu)
        Next

        Dim ecrans = catalogueEcrans.Where(Function(definition) definition.Groupe = groupe).ToList()
        ' Width is the right zone's width minus 36, kept between 220 and 470: a 600-pixel zone
        ' gives min(470, 564) = 470, a 200-pixel zone gives 220.
        Dim largeur = Math.Min(470, Math.Max(220, zoneDroite.ClientSize.Width - 36))

        ' Height follows the same rule, the zone height minus 45 kept between 250 and 560.
        sousMenu = New Panel With {
            .Width = largeur,
            .Height = Math.Min(560, Math.Max(250, zoneDroite.ClientSize.Height - 45)),
            .BackColor = Color.FromArgb(237, 245, 255),
            .BorderStyle = BorderStyle.FixedSingle,
            .Location = New Point(14, 10)
        }

        Dim liste As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .AutoScroll = True,
            .Padding = New Padding(9, 12, 9, 8)
        }

        Dim titreSousMenu = Etiquette(groupe & "   ·   choisissez une rubrique", 12.0F, True, bleuFonce)
        titreSousMenu.Width = largeur - 45
        titreSousMenu.Height = 35
        liste.Controls.Add(titreSousMenu)

        For Each ecran In ecrans
            Dim boutonEcran = Bouton("›  " & ecran.Titre, True)
            boutonEcran.Width = largeur - 48
            boutonEcran.Height = 42
            boutonEcran.TextAlign = ContentAlignment.MiddleLeft
            boutonEcran.Margin = New Padding(0, 0, 5, 6)
            ' Each For Each pass has its own ecran variable, so every button's lambda opens its
            ' own screen rather than the last one.
            AddHandler boutonEcran.Click, Sub(s As Object, ev As EventArgs) AfficherEcran(ecran)
            liste.Controls.Add(boutonEcran)
        Next

        sousMenu.Controls.Add(liste)
        zoneDroite.Controls.Add(sousMenu)
        sousMenu.BringToFront()
        ' The title and buttons are built from French text and handed to AppliquerLangue only once
        ' the panel is attached to zoneDroite.
        AppliquerLangue(sousMenu)
    End Sub

    ''' <summary>
    ''' Does nothing when no submenu is open; sousMenu is set back to Nothing so OuvrirSousMenu and
    ''' MettreAJourDisposition see it as closed.
    ''' </summary>
    Private Sub FermerSousMenu()
        If sousMenu IsNot Nothing Then
            zoneDroite.Controls.Remove(sousMenu)
            sousMenu.Dispose()
            sousMenu = Nothing
        End If
    End Sub

    Private Sub MettreAJourDisposition()
        If dispositionPrincipale Is Nothing OrElse zoneDroite Is Nothing Then Return

        ' Left column is 23.5 % of the width, at least 260, and capped so about 690 pixels remain
        ' for the right side: at 1600 pixels, 376 is below the cap of 910 and is kept.
        Dim largeurGauche = Math.Max(260, CInt(ClientSize.Width * 0.235))
        largeurGauche = Math.Min(largeurGauche, Math.Max(260, ClientSize.Width - 690))
        dispositionPrincipale.ColumnStyles(0).Width = largeurGauche

        ' Below 1000 pixels of height the compact sizes apply (logo row 165, bottom row 85);
        ' otherwise the logo row is 18.5 % of the height kept in 205..285, so 1200 pixels gives
        ' 222.
        Dim compact = ClientSize.Height < 1000
        Dim hauteurLogo = If(compact, 165, Math.Max(205, Math.Min(285, CInt(ClientSize.Height * 0.185))))
        Dim hauteurBas = If(compact, 85, 125)

        ' The first TableLayoutPanel of the left column gets the logo height in row 0 and the
        ' bottom height in row 8.
        Dim grilleGauche = colonneGauche.Controls.OfType(Of TableLayoutPanel)().FirstOrDefault()
        If grilleGauche IsNot Nothing Then
            grilleGauche.RowStyles(0).Height = hauteurLogo
            grilleGauche.RowStyles(8).Height = hauteurBas
        End If

        If enteteDisposition IsNot Nothing Then
            enteteDisposition.RowStyles(1).Height = If(compact, 28, 41)
            enteteDisposition.RowStyles(2).Height = If(compact, 27, 36)
            RemplacerPolice(etiquetteDate, If(compact, 9.5F, 12.0F), FontStyle.Regular)
            RemplacerPolice(etiquetteHorloge, If(compact, 9.5F, 12.0F), FontStyle.Regular)
        End If

        For Each boutonMenu As Control In menuBoutons.Values
            ' Menu buttons use 11 pt below 1700 pixels of width and 15 pt above; the compact left
            ' padding is 14 instead of 26.
            RemplacerPolice(boutonMenu, If(ClientSize.Width < 1700, 11.0F, 15.0F), FontStyle.Bold)
            boutonMenu.Padding = New Padding(If(compact, 14, 26), 6, 8, 6)
        Next

        PositionnerDrapeaux()

        If dispositionDroite IsNot Nothing AndAlso panneauEnteteEcran IsNot Nothing Then
            ' echelle is the display scaling relative to 96, never below 1: a
            ' CurrentAutoScaleDimensions width of 144 gives 1.5.
            Dim echelle = Math.Max(1.0F, CurrentAutoScaleDimensions.Width / 96.0F)
            Dim largeurUtile = Math.Max(0, zoneDroite.ClientSize.Width - zoneDroite.Padding.Horizontal)
            ' Title size follows the usable width: under 740 pixels 20 pt, under 1000 pixels 23
            ' pt, otherwise 27 pt.
            Dim tailleTitre = If(largeurUtile < 740, 20.0F, If(largeurUtile < 1000, 23.0F, 27.0F))
            ' The font is recreated only when the size changes by more than 0.05 pt, so repeated
            ' resize passes do not allocate fonts; the old one is disposed after the new one is
            ' assigned.
            If Math.Abs(titreEcran.Font.Size - tailleTitre) > 0.05F Then
                Dim ancienne = titreEcran.Font
                titreEcran.Font = New Font("Segoe UI", tailleTitre, FontStyle.Bold)
                ancienne.Dispose()
            End If

            ' With echelle 1.5 and a title font 48 pixels high, the row is max(114, 48 + 36) = 114
            ' pixels.
            Dim hauteurTitre = Math.Max(CInt(76.0F * echelle), titreEcran.Font.Height + CInt(24.0F * echelle))
            Dim hauteurDescription = Math.Max(CInt(43.0F * echelle), descriptionEcran.Font.Height + CInt(15.0F * echelle))
            dispositionDroite.RowStyles(0).Height = Math.Max(CInt(46.0F * echelle), 48)
            dispositionDroite.RowStyles(1).Height = hauteurTitre + hauteurDescription + CInt(6.0F * echelle)
            panneauEnteteEcran.RowStyles(0).Height = hauteurTitre
            panneauEnteteEcran.RowStyles(1).Height = hauteurDescription
        End If

        If sousMenu IsNot Nothing Then
            ' An open submenu is resized here within 190..470 by 130..550, using the zone width
            ' minus 35 and height minus 45.
            sousMenu.Width = Math.Max(190, Math.Min(470, zoneDroite.ClientSize.Width - 35))
            sousMenu.Height = Math.Max(130, Math.Min(550, zoneDroite.ClientSize.Height - 45))
        End If

        PositionnerBoutonsFenetre()
        If boutonMaximiser IsNot Nothing Then
            boutonMaximiser.Text = "❐"
        End If
    End Sub

    Private Sub RemplacerPolice(controle As Control, taille As Single, style As FontStyle)
        Dim ancienne = controle.Font
        ' Returns when the control already has Segoe UI in that style within 0.05 pt, so layout
        ' passes do not create fonts needlessly.
        If ancienne.Name = "Segoe UI" AndAlso ancienne.Style = style AndAlso Math.Abs(ancienne.Size - taille) <= 0.05F Then Return
        controle.Font = New Font("Segoe UI", taille, style)
        ' A font inherited from the parent or the default font belongs to someone else.
        If ancienne IsNot Control.DefaultFont AndAlso (controle.Parent Is Nothing OrElse ancienne IsNot controle.Parent.Font) Then
            ancienne.Dispose()
        End If
    End Sub

#End Region

#Region "Tableaux et bilan"

    ''' <summary>
    ''' A table is built once per screen title; later calls return the cached table without reading
    ''' baseDonnees again, until its entry leaves tablesEnMemoire.
    ''' </summary>
    Private Function TableauPour(e As EcranDefinition) As DataTable
        If tablesEnMemoire.ContainsKey(e.Titre) Then Return tablesEnMemoire(e.Titre)

        Dim table As New DataTable(e.Titre)
        For Each nomColonne In e.Colonnes
            Dim nom = nomColonne
            Dim numero = 1
            ' Repeated column names get a number: two "Montant" entries become "Montant" and
            ' "Montant 2", a third becomes "Montant 3" after both earlier names are found taken.
            While table.Columns.Contains(nom)
                numero += 1
                nom = nomColonne & " " & numero.ToString()
            End While
            table.Columns.Add(nom, GetType(String))
        Next

        ' Dashboard figures are computed once and cached with the table; the remainder is revenue
        ' minus both invoice totals, so 5000 revenue, 1200 to pay and 800 paid gives 3000.00.
        If e.Titre = "Tableau de bord" Then
            Dim bilan = CalculerBilanSimple()
            Dim lignes As New List(Of String()) From {
                New String() {"Factures enregistrées", bilan.Item1.ToString(), "Nombre de fiches de factures enregistrées."},
                New String() {"Factures à payer (CHF)", bilan.Item2.ToString("N2"), "Montant restant déclaré dans les fiches non payées."},
                New String() {"Factures payées (CHF)", bilan.Item3.ToString("N2"), "Paiements indiqués comme payés manuellement."},
                New String() {"Revenus saisis (CHF)", bilan.Item4.ToString("N2"), "Total des revenus enregistrés dans le logiciel."},
                New String() {"Reste indicatif (CHF)", (bilan.Item4 - bilan.Item2 - bilan.Item3).ToString("N2"), "Estimation à partir des fiches saisies, pas un solde bancaire."}
            }
            For Each contenu As String() In lignes
                Dim ligneBilan = table.NewRow()
                ' Labels and descriptions go through T while the formatted numbers are stored as
                ' they are.
                ligneBilan(0) = T(contenu(0))
                ligneBilan(1) = contenu(1)
                ligneBilan(2) = T(contenu(2))
                table.Rows.Add(ligneBilan)
            Next
            tablesEnMemoire.Add(e.Titre, table)
            Return table
        ElseIf e.Titre = "Aide et guide utilisateur" Then
            ' The help table has one fixed getting-started row followed by one row per screen in
            ' catalogueEcrans.
            Dim premiere = table.NewRow()
            premiere(0) = T("Bien démarrer — dans quel ordre remplir le logiciel ?")
            premiere(1) = T("Commencez par Mon ménage, puis Mes comptes, revenus et factures. Consultez le guide pour les champs obligatoires.")
            premiere(2) = T("Premiers pas")
            table.Rows.Add(premiere)
            For Each definition In catalogueEcrans
                Dim ligneAide = table.NewRow()
                ligneAide(0) = T(definition.Titre)
                ligneAide(1) = T(definition.Description)
                ligneAide(2) = T(definition.Groupe)
                table.Rows.Add(ligneAide)
            Next
            tablesEnMemoire.Add(e.Titre, table)
            Return table
        Else
            For Each fiche In baseDonnees.Lire(e.Titre)
                ' On "Mon ménage", records that have "Nom du ménage" but no "Personne" are left
                ' out; every record of other screens is kept.
                If e.Titre <> "Mon ménage" OrElse Not fiche.Valeurs.ContainsKey("Nom du ménage") OrElse fiche.Valeurs.ContainsKey("Personne") Then
                    Dim ligneFiche = table.NewRow()
                    RemplirColonnes(ligneFiche, e, fiche.Valeurs)
                    table.Rows.Add(ligneFiche)
                    ' identifiants links each row to its record Id and donneesParId keeps the
                    ' record's values under that Id.
                    identifiants(ligneFiche) = fiche.Id
                    donneesParId(fiche.Id) = fiche.Valeurs
                End If
            Next
            tablesEnMemoire.Add(e.Titre, table)
            Return table
        End If
    End Function

    ''' <summary>
    ''' Each column is filled by its own name first, then by e.Champs at the same position, else
    ''' with an empty string; a renamed "Montant 2" column therefore falls back to the field name at
    ''' its index.
    ''' </summary>
    Private Sub RemplirColonnes(ligne As DataRow, e As EcranDefinition, valeurs As Dictionary(Of String, String))
        For i = 0 To ligne.Table.Columns.Count - 1
            Dim nom = ligne.Table.Columns(i).ColumnName
            Dim valeur As String = Nothing
            If valeurs.TryGetValue(nom, valeur) Then
                ligne(i) = valeur
            ElseIf i < e.Champs.Length AndAlso valeurs.TryGetValue(e.Champs(i), valeur) Then
                ligne(i) = valeur
            Else
                ligne(i) = ""
            End If
        Next
    End Sub

    Private Function ChampsEnDictionnaire() As Dictionary(Of String, String)
        ' Keys ignore case, so two fields whose names differ only in case end with the value of
        ' the later one.
        Dim resultat As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each paire In champsActifs
            resultat(paire.Key) = ValeurDuChamp(paire.Value)
        Next
        Return resultat
    End Function

    Private Function CalculerBilanSimple() As Tuple(Of Integer, Decimal, Decimal, Decimal)
        Dim nombre = 0
        Dim aPayer As Decimal = 0
        Dim payees As Decimal = 0
        Dim revenus As Decimal = 0
        For Each fiche In baseDonnees.LireTout()
            Dim valeurs = fiche.Valeurs
            Dim montant As Decimal = 0
            ' Invoices from these three screens are counted; "Payé" adds to the paid total,
            ' "Annulé" to neither, and any other status, empty included, counts as still to pay.
            If fiche.Ecran = "Toutes mes factures" OrElse fiche.Ecran = "Ajouter une facture" OrElse fiche.Ecran = "Factures à payer" Then
                nombre += 1
                montant = LireMontant(valeurs, "Montant (CHF)", "Montant restant", "Reste à payer")
                Dim statut = LireTexte(valeurs, "Statut", "État")
                If statut.Equals("Payé", StringComparison.OrdinalIgnoreCase) Then
                    payees += montant
                ElseIf Not statut.Equals("Annulé", StringComparison.OrdinalIgnoreCase) Then
                    aPayer += montant
                End If
            ElseIf fiche.Ecran = "Tous mes revenus" Then
                ' Net amount is preferred; the gross amount is read only when the net one is
                ' missing or blank.
                revenus += LireMontant(valeurs, "Montant net", "Montant brut")
            End If
        Next
        Return Tuple.Create(nombre, aPayer, payees, revenus)
    End Function

    Private Shared Function LireTexte(donnees As Dictionary(Of String, String), ParamArray noms As String()) As String
        For Each nom In noms
            Dim valeur As String = Nothing
            ' Blank values are skipped, so a whitespace "Montant (CHF)" falls through to the next
            ' name; when no name matches, the result is "".
            If donnees.TryGetValue(nom, valeur) AndAlso Not String.IsNullOrWhiteSpace(valeur) Then
                Return valeur
            End If
        Next
        Return ""
    End Function

    Private Shared Function LireMontant(donnees As Dictionary(Of String, String), ParamArray noms As String()) As Decimal
        Dim texte = LireTexte(donnees, noms)
        Dim montant As Decimal
        ' Parsing tries the current culture, then fr-CH, then the invariant culture; text that
        ' none accepts, including "", counts as 0.
        If Decimal.TryParse(texte, NumberStyles.Number, CultureInfo.CurrentCulture, montant) Then
            Return montant
        ElseIf Decimal.TryParse(texte, NumberStyles.Number, CultureInfo.GetCultureInfo("fr-CH"), montant) Then
            Return montant
        ElseIf Decimal.TryParse(texte, NumberStyles.Number, CultureInfo.InvariantCulture, montant) Then
            Return montant
        Else
            Return 0D
        End If
    End Function

#End Region

End Class
