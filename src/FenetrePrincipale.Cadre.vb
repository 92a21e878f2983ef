' Provides the window chrome for a main form that draws its own caption and flag buttons, and fits
' the window to the screen's working area. InitialiserAffichage loads saved width and height
' proportions, sets affichageInitialise and only then sizes the window, because
' AdapterFenetreAResolution does nothing until that flag is set. Display and setting-change
' messages post VerifierChangementResolution, which re-adapts only when the working area differs
' from surfacePrecedente. enAdaptationEcran stops the size changes made here from being recorded
' as manual proportions, and enDeverrouillage keeps the start-up, inactivity and manual locks from
' opening a second password prompt. AppliquerLangue translates controls from source texts it
' stores on the controls themselves.
Imports System.Runtime.InteropServices
Imports System.Globalization
Imports System.IO
Imports System.Threading

Partial Public Class FenetrePrincipale
    Inherits Form

#Region "Champs"
#End Region

#Region "Chrome de fenêtre"

    ''' <summary>
    ''' Builds a flat flag button whose image comes from a file; when the file is missing, the
    ''' button shows the tip text in bold white on the blue background instead. The same tip text
    ''' also becomes the accessible name.
    ''' </summary>
    Private Function BoutonDrapeau(cheminImage As String, conseil As String) As Button
        Dim bouton As New Button With {.Size = New Size(96, 58), .FlatStyle = FlatStyle.Flat, .BackColor = bleu, .Cursor = Cursors.Hand, .Margin = Padding.Empty, .Padding = Padding.Empty, .UseVisualStyleBackColor = False, .BackgroundImageLayout = ImageLayout.Zoom, .AccessibleName = conseil}
        With bouton.FlatAppearance
            .BorderSize = 0
            .MouseOverBackColor = Color.FromArgb(11, 91, 187)
            .MouseDownBackColor = bleuFonce
        End With
        If File.Exists(cheminImage) Then
            bouton.BackgroundImage = New Bitmap(cheminImage)
        Else
            bouton.Text = conseil
            bouton.ForeColor = Color.White
            bouton.Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)
        End If
        ' PositionnerDrapeaux later reads the width-to-height ratio of this background image to
        ' size the button.
        conseils.SetToolTip(bouton, conseil)
        Return bouton
    End Function

    ''' <summary>
    ''' Centres the two flag buttons side by side. For example, a 300×80 panel gives a 14 px gap and
    ''' 58 px height; with the fallback ratios the widths are 96 and 97, the group of 207 fits
    ''' within 288, and it sits at left 46, top 11.
    ''' </summary>
    Private Sub PositionnerDrapeaux()
        If panneauDrapeaux Is Nothing OrElse boutonFrancais Is Nothing OrElse boutonLangue Is Nothing Then Return
        Dim largeur As Integer = panneauDrapeaux.ClientSize.Width, hauteur As Integer = panneauDrapeaux.ClientSize.Height
        If largeur <= 0 OrElse hauteur <= 0 Then Return
        ' Narrow panels get the smaller gap, and the button height stays between 20 and 58 pixels,
        ' leaving 18 pixels of vertical margin when the panel allows it.
        Dim intervalle As Integer = If(largeur < 330, 14, 24), hauteurBouton As Integer = Math.Min(58, Math.Max(20, hauteur - 18))
        ' Ratios 1.65 and 1.67 are used only when a button fell back to text and has no image.
        Dim ratioFr As Double = If(boutonFrancais.BackgroundImage IsNot Nothing, boutonFrancais.BackgroundImage.Width / boutonFrancais.BackgroundImage.Height, 1.65), ratioEn As Double = If(boutonLangue.BackgroundImage IsNot Nothing, boutonLangue.BackgroundImage.Width / boutonLangue.BackgroundImage.Height, 1.67)
        Dim largeurFr As Integer = CInt(hauteurBouton * ratioFr), largeurEn As Integer = CInt(hauteurBouton * ratioEn)
        ' When the pair plus the gap exceeds the width less 12 pixels, both buttons shrink by the
        ' same factor. For a 200 px panel: 174/193 gives height 52, and widths 86 and 87 make 187,
        ' which fits in 188.
        If largeurFr + largeurEn + intervalle > largeur - 12 Then
            ' Math.Max(1, …) keeps the factor from dividing by zero or turning negative on very
            ' narrow panels.
            Dim facteur As Double = Math.Max(1, largeur - intervalle - 12) / Math.Max(1, largeurFr + largeurEn)
            hauteurBouton = Math.Max(12, CInt(Math.Floor(hauteurBouton * facteur)))
            largeurFr = CInt(hauteurBouton * ratioFr)
            largeurEn = CInt(hauteurBouton * ratioEn)
        End If
        ' The zero floors keep the group at the left or top edge when it is still larger than the
        ' panel, which can happen at the 12 px minimum height.
        Dim largeurGroupe As Integer = largeurFr + largeurEn + intervalle, leftGroupe As Integer = Math.Max(0, (largeur - largeurGroupe) \ 2), topBouton As Integer = Math.Max(0, (hauteur - hauteurBouton) \ 2)
        boutonFrancais.Bounds = New Rectangle(leftGroupe, topBouton, largeurFr, hauteurBouton)
        boutonLangue.Bounds = New Rectangle(leftGroupe + largeurFr + intervalle, topBouton, largeurEn, hauteurBouton)
    End Sub

    ''' <summary>
    ''' Close button turns red on hover; QuitterBoutonFermer restores the panel's own background and
    ''' the dark text.
    ''' </summary>
    Private Sub SurvolBoutonFermer(sender As Object, e As EventArgs)
        If boutonFermer IsNot Nothing Then boutonFermer.BackColor = Color.FromArgb(220, 38, 38) : boutonFermer.ForeColor = Color.White
    End Sub

    Private Sub QuitterBoutonFermer(sender As Object, e As EventArgs)
        If boutonFermer IsNot Nothing Then boutonFermer.BackColor = panneauCommandes.BackColor : boutonFermer.ForeColor = Color.FromArgb(18, 29, 42)
    End Sub

    ''' <summary>
    ''' Lays out the three caption buttons at 75 px each, right-aligned in the order close,
    ''' maximise, minimise. A panel shorter than 46 px still gets 42 px buttons, with the top
    ''' clamped to 0.
    ''' </summary>
    Private Sub PositionnerBoutonsFenetre()
        If panneauCommandes Is Nothing OrElse boutonReduire Is Nothing OrElse boutonMaximiser Is Nothing OrElse boutonFermer Is Nothing Then Return
        Dim largeurBouton As Integer = 75, hauteurBouton As Integer = Math.Max(42, panneauCommandes.Height - 4), topBouton As Integer = Math.Max(0, (panneauCommandes.Height - hauteurBouton) \ 2)
        boutonFermer.Size = New Size(largeurBouton, hauteurBouton) : boutonMaximiser.Size = New Size(largeurBouton, hauteurBouton) : boutonReduire.Size = New Size(largeurBouton, hauteurBouton)
        boutonFermer.Location = New Point(Math.Max(0, panneauCommandes.ClientSize.Width - largeurBouton), topBouton)
        boutonMaximiser.Location = New Point(Math.Max(0, boutonFermer.Left - largeurBouton), topBouton)
        boutonReduire.Location = New Point(Math.Max(0, boutonMaximiser.Left - largeurBouton), topBouton)
    End Sub

    ''' <summary>
    ''' Order matters: the working area is recorded and the proportions are loaded before
    ''' affichageInitialise is set. The window is then sized in Normal state, so the full-screen
    ''' preference maximises over an already adapted restore size.
    ''' </summary>
    Private Sub InitialiserAffichage()
        WindowState = FormWindowState.Normal
        MettreAJourBornesMaximales()
        surfacePrecedente = Screen.FromControl(Me).WorkingArea
        ChargerProportionsEnregistrees()
        affichageInitialise = True
        AdapterFenetreAResolution(surfacePrecedente)
        If baseDonnees.LirePreference("reglage_fullscreen", "0") = "1" Then MettreAJourBornesMaximales() : WindowState = FormWindowState.Maximized
    End Sub

    ''' <summary>
    ''' Both proportions default to 0.9. Saved values are used only when reglage_memoriser is "1"
    ''' (the default), parse in invariant culture, and fall between 0.5 and 0.98; each dimension is
    ''' checked on its own.
    ''' </summary>
    Private Sub ChargerProportionsEnregistrees()
        proportionLargeur = 0.9 : proportionHauteur = 0.9
        If baseDonnees.LirePreference("reglage_memoriser", "1") <> "1" Then Return
        Dim largeur As Double, hauteur As Double
        If Double.TryParse(baseDonnees.LirePreference("fenetre_ratio_largeur", ""), NumberStyles.Float, CultureInfo.InvariantCulture, largeur) AndAlso largeur >= 0.5 AndAlso largeur <= 0.98 Then proportionLargeur = largeur
        If Double.TryParse(baseDonnees.LirePreference("fenetre_ratio_hauteur", ""), NumberStyles.Float, CultureInfo.InvariantCulture, hauteur) AndAlso hauteur >= 0.5 AndAlso hauteur <= 0.98 Then proportionHauteur = hauteur
    End Sub

    ''' <summary>
    ''' Records the user's own resize as a fraction of the working area, for example 1440 wide on a
    ''' 1920 screen gives 0.75, clamped to 0.5–0.98. It ignores maximised states and resizes made
    ''' during adaptation.
    ''' </summary>
    Private Sub MemoriserProportionsManuelles()
        If Not affichageInitialise OrElse enAdaptationEcran OrElse WindowState <> FormWindowState.Normal Then Return
        Dim surface As Rectangle = Screen.FromControl(Me).WorkingArea
        If surface.Width <= 0 OrElse surface.Height <= 0 Then Return
        ' Updating surfacePrecedente here keeps the next resolution check from treating this
        ' screen as a change.
        proportionLargeur = Math.Max(0.5, Math.Min(0.98, Width / surface.Width)) : proportionHauteur = Math.Max(0.5, Math.Min(0.98, Height / surface.Height)) : surfacePrecedente = surface
    End Sub

    Private Sub AdapterFenetreAResolution(surface As Rectangle)
        If enAdaptationEcran OrElse Not affichageInitialise OrElse surface.Width <= 0 OrElse surface.Height <= 0 Then Return
        ' While maximised or minimised, only the remembered area and the maximised bounds follow
        ' the new screen; the Normal size is left alone.
        If WindowState <> FormWindowState.Normal Then surfacePrecedente = surface : MettreAJourBornesMaximales() : Return
        ' The flag makes MemoriserProportionsManuelles and nested calls return early; Finally
        ' clears it even if resizing throws.
        enAdaptationEcran = True
        Try
            ' Each dimension is the proportion of the working area, raised to the current minimum
            ' if smaller, then capped by the screen and the reference size. On a 1920 wide area at
            ' 0.9 this starts from 1728.
            Dim largeur As Integer = Math.Min(LARGEUR_REFERENCE, Math.Min(surface.Width, Math.Max(Math.Min(MinimumSize.Width, surface.Width), CInt(surface.Width * proportionLargeur)))), hauteur As Integer = Math.Min(HAUTEUR_REFERENCE, Math.Min(surface.Height, Math.Max(Math.Min(MinimumSize.Height, surface.Height), CInt(surface.Height * proportionHauteur))))
            ' MinimumSize is shrunk to the screen before Size is assigned, so a small screen
            ' cannot keep the window larger than its working area.
            MinimumSize = New Size(Math.Min(1100, surface.Width), Math.Min(720, surface.Height))
            Size = New Size(largeur, hauteur)
            ' Centres the window inside the working area, which may not start at 0,0 when the
            ' taskbar is on the left or top.
            Location = New Point(surface.Left + (surface.Width - largeur) \ 2, surface.Top + (surface.Height - hauteur) \ 2)
            surfacePrecedente = surface
            MettreAJourBornesMaximales()
            MettreAJourDisposition()
        Finally
            enAdaptationEcran = False
        End Try
    End Sub

    ''' <summary>
    ''' BeginInvoke runs the check on the form's thread after the current message;
    ''' InvalidOperationException, raised when the handle is gone by the time of the call, is
    ''' ignored.
    ''' </summary>
    Private Sub AffichageWindowsModifie(sender As Object, e As EventArgs)
        If IsDisposed OrElse Not IsHandleCreated Then Return
        Try
            BeginInvoke(New Action(AddressOf VerifierChangementResolution))
        Catch ex As InvalidOperationException
        End Try
    End Sub

    Private Sub VerifierChangementResolution()
        If IsDisposed OrElse Not affichageInitialise Then Return
        Dim surface As Rectangle = Screen.FromControl(Me).WorkingArea
        ' Several notifications for one change trigger only one adaptation, since later ones find
        ' the area unchanged.
        If surface <> surfacePrecedente Then AdapterFenetreAResolution(surface)
    End Sub

    Private Sub MettreAJourBornesMaximales()
        ' Maximising then fills the working area, which leaves the taskbar visible.
        MaximizedBounds = Screen.FromControl(Me).WorkingArea
    End Sub

    Private Sub BasculerAgrandissement()
        ' Mono reports a window it maximized as Normal, with the maximized bounds. Hidden, the window
        ' leaves the window manager, which gives it back the size and position it had before.
        If WindowState = FormWindowState.Maximized Then WindowState = FormWindowState.Normal Else If Bounds = MaximizedBounds Then Visible = False : Visible = True Else MettreAJourBornesMaximales() : WindowState = FormWindowState.Maximized
        ' Caption layout is refreshed after every toggle, whichever branch ran.
        MettreAJourDisposition()
    End Sub

    Private Sub CommencerDeplacement(sender As Object, e As MouseEventArgs)
        ' Releasing the mouse capture and posting a non-client button-down with HTCAPTION (2)
        ' lets the system run the window drag.
        ' Under Mono the capture is a pointer grab on Mono's own X connection; Capture = False
        ' releases it there.
        If e.Button = MouseButtons.Left AndAlso WindowState <> FormWindowState.Maximized Then panneauCommandes.Capture = False : ReleaseCapture() : SendMessage(Handle, WM_NCLBUTTONDOWN, New IntPtr(HTCAPTION), IntPtr.Zero)
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' The base handler runs first, so m.Result already holds the default hit-test code tested
        ' below.
        MyBase.WndProc(m)
        If m.Msg = WM_DISPLAYCHANGE OrElse m.Msg = WM_SETTINGCHANGE Then
            If affichageInitialise AndAlso IsHandleCreated Then BeginInvoke(New Action(AddressOf VerifierChangementResolution))
        End If
        ' Resize edges are offered only for a non-maximised window and only where the default
        ' result is HTCLIENT (1).
        If m.Msg <> WM_NCHITTEST OrElse WindowState = FormWindowState.Maximized Then Return
        If m.Result.ToInt32() <> 1 Then Return
        ' The edge band is 8 pixels scaled by the auto-scale width over 96, never less than 7: a
        ' width of 144 gives 12 pixels.
        Dim positionClient As Point = PointToClient(Cursor.Position), bord As Integer = Math.Max(7, CInt((CurrentAutoScaleDimensions.Width / 96.0R) * 8))
        Dim gauche As Boolean = positionClient.X <= bord, droite As Boolean = positionClient.X >= ClientSize.Width - bord, haut As Boolean = positionClient.Y <= bord, bas As Boolean = positionClient.Y >= ClientSize.Height - bord
        ' Corners are tested before sides so a corner point resizes diagonally; the values are the
        ' Win32 codes HTTOPLEFT 13, HTTOPRIGHT 14, HTBOTTOMLEFT 16, HTBOTTOMRIGHT 17, HTLEFT 10,
        ' HTRIGHT 11, HTTOP 12 and HTBOTTOM 15.
        If haut AndAlso gauche Then m.Result = New IntPtr(13) : Return
        If haut AndAlso droite Then m.Result = New IntPtr(14) : Return
        If bas AndAlso gauche Then m.Result = New IntPtr(16) : Return
        If bas AndAlso droite Then m.Result = New IntPtr(17) : Return
        If gauche Then m.Result = New IntPtr(10) : Return
        If droite Then m.Result = New IntPtr(11) : Return
        If haut Then m.Result = New IntPtr(12) : Return
        If bas Then m.Result = New IntPtr(15)
    End Sub

    ''' <summary>
    ''' Zoom is a percentage preference; 100 leaves the form untouched, and other values are clamped
    ''' to 80–150, so 175 becomes a factor of 1.5.
    ''' </summary>
    Private Sub AppliquerZoomSiNecessaire()
        Dim zoomPourcentage As Integer = 100 : Integer.TryParse(baseDonnees.LirePreference("reglage_zoom", "100"), zoomPourcentage)
        If zoomPourcentage = 100 Then Return
        AppliquerZoomControle(Me, Math.Max(80, Math.Min(150, zoomPourcentage)) / 100.0F)
    End Sub

    ''' <summary>
    ''' Scales fonts and button sizes once per control: zoomDejaApplique prevents a second call from
    ''' compounding the factor, and its entry is removed when the control is disposed.
    ''' </summary>
    Private Sub AppliquerZoomControle(controle As Control, facteur As Single)
        If controle Is Nothing OrElse controle.IsDisposed Then Return
        If Not zoomDejaApplique.Contains(controle) Then
            zoomDejaApplique.Add(controle) : AddHandler controle.Disposed, Sub() zoomDejaApplique.Remove(controle)
            ' Font sizes never drop below 7 points.
            If TypeOf controle Is Button OrElse TypeOf controle Is Label OrElse TypeOf controle Is TextBox OrElse TypeOf controle Is ComboBox OrElse TypeOf controle Is DataGridView Then controle.Font = New Font(controle.Font.FontFamily, Math.Max(7.0F, controle.Font.Size * facteur), controle.Font.Style)
            Dim bouton As Button = TryCast(controle, Button)
            ' Buttons only grow: at least 48 × factor tall and wide enough for their scaled text
            ' plus 65 pixels.
            If bouton IsNot Nothing Then bouton.Height = Math.Max(bouton.Height, CInt(48 * facteur)) : bouton.Width = Math.Max(bouton.Width, (TextRenderer.MeasureText(bouton.Text, bouton.Font)).Width + 65)
        End If
        ' Children are visited even when the parent was already scaled, so controls added later
        ' still get scaled.
        For Each enfant As Control In controle.Controls : AppliquerZoomControle(enfant, facteur) : Next
    End Sub

    ''' <summary>
    ''' Locks after the configured number of idle minutes; it does nothing while a prompt is open,
    ''' the form is hidden, security is off, or the minute count is zero or negative.
    ''' </summary>
    Private Sub VerifierInactivite()
        If enDeverrouillage OrElse IsDisposed OrElse Not Visible OrElse Not SecuriteLocale.EstActive(baseDonnees) Then Return
        Dim minutes As Integer = 0 : Integer.TryParse(baseDonnees.LirePreference("reglage_verrouillage", "0"), minutes) : If minutes <= 0 Then Return
        Dim info As New DerniereSaisieUtilisateur With {.Taille = CUInt(Marshal.SizeOf(GetType(DerniereSaisieUtilisateur)))}
        If Not GetLastInputInfo(info) Then Return
        ' Both tick counts are taken as unsigned 32-bit values, and adding and taking modulo 2^32
        ' survives wraparound: now 5 and last input 4294967291 give 10 ms.
        Dim inactiviteMs As Long = (((Environment.TickCount And &HFFFFFFFFL) - info.Moment) + 4294967296L) Mod 4294967296L
        ' The Long multiplication keeps large minute counts from overflowing Integer.
        If inactiviteMs >= minutes * 60000L Then VerrouillerApplication()
    End Sub

    Private Sub ExecuterSauvegardeAutomatique()
    End Sub

    ''' <summary>
    ''' Asks for the password before any preference is applied; enDeverrouillage blocks the
    ''' inactivity lock during the prompt, and a refusal closes the form.
    ''' </summary>
    Private Sub VerifierSecuriteDemarrage()
        If SecuriteLocale.EstActive(baseDonnees) Then
            enDeverrouillage = True
            Dim deverrouille As Boolean = SecuriteLocale.DemanderMotDePasse(Me, baseDonnees, langueCourante = "en")
            enDeverrouillage = False
            If Not deverrouille Then Close() : Return
        End If
        Try
            Dim formatDate As String = baseDonnees.LirePreference("reglage_dateFormat", "dd.MM.yyyy")
            ' GetCultureInfo returns a read-only shared culture, so it is cloned before its short
            ' date pattern is replaced by the preference.
            Dim culturePref As CultureInfo = CType(CultureInfo.GetCultureInfo(If(langueCourante = "en", "en-US", "fr-CH")).Clone(), CultureInfo)
            culturePref.DateTimeFormat.ShortDatePattern = formatDate
            Thread.CurrentThread.CurrentCulture = culturePref
            ' This runs inside a BeginInvoke callback, which undoes the thread's culture when it
            ' returns; the default culture lasts for later clicks and timers. The screen shown at
            ' start-up was read before it, so it is built again.
            CultureInfo.DefaultThreadCurrentCulture = culturePref
            AfficherEcran(ecranActuel)
            RapportsBureautiques.ConfidentialiteActive = baseDonnees.LirePreference("reglage_confidentialite", "0") = "1"
            AppliquerZoomSiNecessaire()
            ExecuterSauvegardeAutomatique()
            If baseDonnees.LirePreference("reglage_auDemarrage", "0") = "1" Then
                Dim aujourdhui As String = DateTime.Today.ToString("yyyyMMdd")
                If baseDonnees.LirePreference("alertes_date_dernier_demarrage", "") <> aujourdhui Then
                    Dim messageAlertes As String = PanneauParametres.CalculerAlertes(baseDonnees, langueCourante = "en")
                    ' The reminder box appears only if some colon is followed by a non-zero
                    ' number, so "Factures: 0" alone shows nothing while "Factures: 3" does.
                    If System.Text.RegularExpressions.Regex.IsMatch(messageAlertes, ":\s*[1-9]\d*") Then MessageBox.Show(Me, messageAlertes, If(langueCourante = "en", "Financial reminders", "Rappels financiers"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                    ' Today's date is stored whether or not the box appeared, so the reminders are
                    ' computed at most once per day.
                    baseDonnees.EnregistrerPreference("alertes_date_dernier_demarrage", DateTime.Today.ToString("yyyyMMdd"))
                End If
            End If
        Catch ex As Exception
            ' Any start-up failure is shown as a warning, and the form stays open.
            MessageBox.Show(Me, ex.Message, "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Manual or inactivity lock; without a configured password it only tells the user to set one.
    ''' A failed prompt closes the form, and Finally releases the guard.
    ''' </summary>
    Private Sub VerrouillerApplication()
        If enDeverrouillage Then Return
        If Not SecuriteLocale.EstActive(baseDonnees) Then MessageBox.Show(Me, If(langueCourante = "en", "Set a password in Security and privacy first.", "Définissez d'abord un mot de passe dans Sécurité et confidentialité."), "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Information) : Return
        enDeverrouillage = True
        Try
            If Not SecuriteLocale.DemanderMotDePasse(Me, baseDonnees, langueCourante = "en") Then Close()
        Finally
            enDeverrouillage = False
        End Try
    End Sub

    Private Function T(texte As String) As String
        Return traducteur.T(texte, langueCourante)
    End Function

    ''' <summary>
    ''' Only "fr" and "en" are accepted, and enChangementLangue stops a re-entrant switch while
    ''' screens are rebuilt. The preference is saved only when the code differs, but the current
    ''' screen is always redrawn.
    ''' </summary>
    Private Sub ChangerLangue(code As String)
        If (code <> "fr" AndAlso code <> "en") OrElse enChangementLangue Then Return
        Try
            enChangementLangue = True
            If langueCourante <> code Then baseDonnees.EnregistrerPreference("langue_interface", code) : langueCourante = code
            If ecranActuel IsNot Nothing Then AfficherEcran(ecranActuel)
            AppliquerLangue(Me) : MettreAJourHorloge() : ActualiserInfoLangue()
            ' Help and dashboard tables are cached with translated content, so the cache entry is
            ' dropped and the grid is rebound and its headers translated. Everything after Then
            ' depends on the screen title.
            If ecranActuel IsNot Nothing AndAlso (ecranActuel.Titre = "Aide et guide utilisateur" OrElse ecranActuel.Titre = "Tableau de bord") Then tablesEnMemoire.Remove(ecranActuel.Titre) : If tableau IsNot Nothing AndAlso Not tableau.IsDisposed Then tableau.DataSource = TableauPour(ecranActuel).DefaultView : AppliquerLangue(tableau)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            enChangementLangue = False
        End Try
    End Sub

    Private Sub ActualiserInfoLangue()
        If avertissementEvaluation IsNot Nothing Then avertissementEvaluation.Text = If(langueCourante = "en", "EVALUATION VERSION — READ ONLY", "VERSION D'ÉVALUATION — LECTURE SEULE")
        ' The active language's flag gets a 2 px white border, and each flag's tip says whether it
        ' is active or switches language.
        If boutonFrancais IsNot Nothing Then boutonFrancais.FlatAppearance.BorderSize = If(langueCourante = "fr", 2, 0) : boutonFrancais.FlatAppearance.BorderColor = Color.White : conseils.SetToolTip(boutonFrancais, If(langueCourante = "en", "Switch to French", "Français — langue active"))
        If boutonLangue IsNot Nothing Then boutonLangue.FlatAppearance.BorderSize = If(langueCourante = "en", 2, 0) : boutonLangue.FlatAppearance.BorderColor = Color.White : conseils.SetToolTip(boutonLangue, If(langueCourante = "en", "English — active language", "Passer en anglais"))
        conseils.SetToolTip(boutonReduire, T("Réduire la fenêtre")) : conseils.SetToolTip(boutonMaximiser, T("Agrandir ou restaurer la fenêtre")) : conseils.SetToolTip(boutonFermer, T("Fermer Paiements Pro")) : Text = T("Paiements Pro — Gestion simple des paiements du ménage")
    End Sub

    ''' <summary>
    ''' Translates a control tree recursively. The listed panel types return at once, so neither
    ''' they nor their children are touched here.
    ''' </summary>
    Private Sub AppliquerLangue(racine As Control)
        If racine Is Nothing OrElse racine.IsDisposed Then Return
        If TypeOf racine Is PanneauBanque OrElse TypeOf racine Is PanneauFactures OrElse TypeOf racine Is PanneauRevenus OrElse TypeOf racine Is PanneauBudget OrElse TypeOf racine Is PanneauParametres OrElse TypeOf racine Is PanneauAccueil OrElse TypeOf racine Is PanneauQrSuisse OrElse TypeOf racine Is PanneauDocuments OrElse TypeOf racine Is PanneauStatistiques Then Return
        If TypeOf racine Is Label OrElse TypeOf racine Is Button OrElse TypeOf racine Is TabPage OrElse TypeOf racine Is CheckBox OrElse TypeOf racine Is RadioButton OrElse TypeOf racine Is GroupBox Then
            ' The first pass stores the source text in AccessibleDescription, so later switches
            ' translate the source again rather than a translation.
            If racine.AccessibleDescription Is Nothing Then racine.AccessibleDescription = racine.Text
            racine.Text = T(racine.AccessibleDescription)
        End If
        Dim zone = TryCast(racine, TextBox)
        If zone IsNot Nothing AndAlso Not String.IsNullOrEmpty(zone.Indice()) Then
            If zone.AccessibleDescription Is Nothing Then zone.AccessibleDescription = zone.Indice()
            Dim texteOrigine As String = zone.AccessibleDescription
            ' For "Saisir X..." hints, only X is translated: Substring(7, length − 10) drops the
            ' 7-character prefix and the three dots, so "Saisir montant..." yields "montant".
            ' French keeps the source hint.
            If texteOrigine.StartsWith("Saisir ", StringComparison.Ordinal) AndAlso texteOrigine.EndsWith("...", StringComparison.Ordinal) Then
                zone.DefinirIndice(If(langueCourante = "en", "Enter " & T(texteOrigine.Substring(7, texteOrigine.Length - 10)) & "...", texteOrigine))
            Else
                zone.DefinirIndice(T(texteOrigine))
            End If
        End If
        Dim liste = TryCast(racine, ComboBox)
        If liste IsNot Nothing Then
            Dim valeursOrigine As String() = TryCast(racine.Tag, String())
            ' The untranslated items are kept once in Tag as a string array and reused on each
            ' switch.
            If valeursOrigine Is Nothing Then valeursOrigine = liste.Items.Cast(Of Object)().Select(Function(v) Convert.ToString(v)).ToArray() : racine.Tag = valeursOrigine
            ' Items are rebuilt as translated strings, and the previous selection is restored by
            ' position, which works because the order never changes.
            Dim indexActuel As Integer = liste.SelectedIndex : liste.BeginUpdate() : liste.Items.Clear() : liste.Items.AddRange(valeursOrigine.Select(Function(v) DirectCast(T(v), Object)).ToArray()) : If indexActuel >= 0 AndAlso indexActuel < liste.Items.Count Then liste.SelectedIndex = indexActuel
            liste.EndUpdate()
        End If
        Dim grille = TryCast(racine, DataGridView)
        If grille IsNot Nothing Then
            For Each colonneGrille As DataGridViewColumn In grille.Columns
                ' Each column's source header text lives in its Tag, set on the first pass.
                If colonneGrille.Tag Is Nothing Then colonneGrille.Tag = colonneGrille.HeaderText
                colonneGrille.HeaderText = T(Convert.ToString(colonneGrille.Tag))
            Next
        End If
        ' Recursion covers every child of a translated control, except inside the excluded panels.
        For Each controle As Control In racine.Controls : AppliquerLangue(controle)
        Next
    End Sub
#End Region
End Class
