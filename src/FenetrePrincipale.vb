' Builds and drives the application's main window, which is borderless and has a blue left column
' and a right-hand working area. The constructor reads the saved interface language and then
' builds every control through CreerFenetre. It then hooks the window, system-display and timer
' events and shows the first catalogue screen. Two timers share the form: one refreshes the clock
' every second and the other checks for inactivity every ten seconds. Window proportions go into
' the local database's preferences while the form closes, and the database is disposed only
' afterwards in FormClosed.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Partial Public Class FenetrePrincipale
    Inherits Form

    Private ReadOnly bleu As Color = Color.FromArgb(5, 118, 214)
    Private ReadOnly bleuFonce As Color = Color.FromArgb(7, 7, 182)
    Private ReadOnly couleurFond As Color = Color.FromArgb(245, 248, 252)
    ''' <summary>
    ''' The constructor displays element 0 as the startup screen, so this list must not be empty.
    ''' </summary>
    Private ReadOnly catalogueEcrans As List(Of EcranDefinition) = Catalogue.CreerEcrans()
    ''' <summary>
    ''' Keys are compared without regard to case, so table names differing only in letter case refer
    ''' to the same entry.
    ''' </summary>
    Private ReadOnly tablesEnMemoire As New Dictionary(Of String, DataTable)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly baseDonnees As New BaseLocale()
    Private ReadOnly traducteur As New Traductions()
    ''' <summary>
    ''' Holds only "fr" or "en", because the constructor maps any stored preference other than "en"
    ''' to "fr".
    ''' </summary>
    Private langueCourante As String = "fr"
    Private avertissementEvaluation As Label
    Private enChangementLangue As Boolean = False

    Private ReadOnly identifiants As New Dictionary(Of DataRow, Long)
    Private ReadOnly donneesParId As New Dictionary(Of Long, Dictionary(Of String, String))
    Private ReadOnly menuBoutons As New Dictionary(Of String, Button)
    ''' <summary>
    ''' Field keys are case-insensitive, like those of tablesEnMemoire.
    ''' </summary>
    Private ReadOnly champsActifs As New Dictionary(Of String, Control)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Ticks every second to refresh the date and clock labels.
    ''' </summary>
    Private ReadOnly chronometre As New Timer With {.Interval = 1000}
    ''' <summary>
    ''' Ticks every ten seconds to run the inactivity check.
    ''' </summary>
    Private ReadOnly minuteurVerrouillage As New Timer With {.Interval = 10000}
    Private enDeverrouillage As Boolean = False
    Private ReadOnly zoomDejaApplique As New HashSet(Of Control)
    ''' <summary>
    ''' Tooltips appear after 400 ms and stay up for 8 seconds; BoutonFenetre attaches them to the
    ''' window buttons.
    ''' </summary>
    Private ReadOnly conseils As New ToolTip With {.AutoPopDelay = 8000, .InitialDelay = 400}

    Public ReadOnly Property LanguePourEvaluation As String
        Get
            Return langueCourante
        End Get
    End Property
    Private dispositionPrincipale As TableLayoutPanel
    Private enteteLogo As PictureBox
    Private panneauCommandes As Panel
    Private boutonReduire, boutonMaximiser, boutonFermer, boutonFrancais As Button
    Private panneauDrapeaux As Panel
    Private derniereTailleNormale As Size
    ''' <summary>
    ''' The width and height proportions default to 90% and are written to preferences when the form
    ''' closes, if remembering is enabled.
    ''' </summary>
    Private proportionLargeur As Double = 0.9
    Private proportionHauteur As Double = 0.9
    Private surfacePrecedente As Rectangle = Rectangle.Empty
    Private enAdaptationEcran As Boolean = False
    Private affichageInitialise As Boolean = False
    ''' <summary>
    ''' Standard Win32 message identifiers: display resolution changed and system setting changed.
    ''' </summary>
    Private Const WM_DISPLAYCHANGE As Integer = &H7E
    Private Const WM_SETTINGCHANGE As Integer = &H1A
    ''' <summary>
    ''' Reference size in pixels, applied as the initial window size in the constructor.
    ''' </summary>
    Private Const LARGEUR_REFERENCE As Integer = 2300
    Private Const HAUTEUR_REFERENCE As Integer = 1445
    Private enteteDisposition As TableLayoutPanel

    Private colonneGauche, zoneDroite, sousMenu, contenu As Panel
    Private etiquetteHorloge, etiquetteDate As Label
    Private titreEcran, descriptionEcran As Label
    Private panneauEnteteEcran As TableLayoutPanel
    Private dispositionDroite As TableLayoutPanel
    Private onglets As TabControl
    Private tableau As DataGridView
    Private panneauFacturesActuel As PanneauFactures
    Private recherche As TextBox
    Private filtre As ComboBox
    Private barreEtat As Label
    Private boutonLangue As Button
    Private ecranActuel As EcranDefinition
    Private dernierFichier As String = ""
    Private ligneEnEdition As DataRow = Nothing
    ''' <summary>
    ''' Array order sets the left-column rows 1 to 7. Each text also serves as the button Tag and as
    ''' the menuBoutons key, so a duplicate entry would make Dictionary.Add throw.
    ''' </summary>
    Private ReadOnly groupes() As String = {"Accueil", "Factures et paiements", "Revenus et comptes", "Budget et calendrier", "Documents et rapports", "Statistiques", "Paramètres et aide"}
    ''' <summary>
    ''' Win32 values: a non-client left button press, the caption hit-test code, and the hit-test
    ''' query message, as used to move a window by sending it a caption press.
    ''' </summary>
    Private Const WM_NCLBUTTONDOWN As Integer = &HA1, HTCAPTION As Integer = 2, WM_NCHITTEST As Integer = &H84
    Private ReadOnly grillesVisuellesAnglaises As New HashSet(Of DataGridView)
    Private ReadOnly textesVisuelsAnglais As New HashSet(Of Control)
    Private Const ECRAN_CONFIGURATION_MENAGE As String = "Mon ménage - configuration"

    ''' <summary>
    ''' Win32 call that fills the structure with the tick count of the user's last keyboard or mouse
    ''' input.
    ''' </summary>
    <DllImport("user32.dll")>
    Private Shared Function GetLastInputInfo(ByRef info As DerniereSaisieUtilisateur) As Boolean
    End Function

    ''' <summary>
    ''' Win32 calls that release the mouse capture and send a window message; together with the
    ''' constants above, they let a borderless window be dragged.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Private Shared Function ReleaseCapture() As Boolean
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Private Shared Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' The order matters here. The language is read before the controls exist, CreerFenetre runs
    ''' before any handler that touches controls, and the Resize handler is added last so that
    ''' layout updates do not fire while the window is being built.
    ''' </summary>
    Public Sub New()
        Text = "Paiements Pro — Gestion simple des paiements du ménage"
        BackColor = Color.White
        Font = New Font("Segoe UI", 10.0F, FontStyle.Regular)
        MinimumSize = New Size(1100, 720)
        StartPosition = FormStartPosition.CenterScreen
        Me.Size = New Size(LARGEUR_REFERENCE, HAUTEUR_REFERENCE)
        FormBorderStyle = FormBorderStyle.None
        MaximizeBox = True
        MinimizeBox = True
        AutoScaleMode = AutoScaleMode.Dpi
        ' Unless the stored value is exactly "en", French is used, which includes the case of a
        ' missing preference.
        langueCourante = If(baseDonnees.LirePreference("langue_interface", "fr") = "en", "en", "fr")
        CreerFenetre()
        ' Ratios are saved only when "reglage_memoriser" is "1", which is also the default. Any
        ' exception is swallowed so that a preference error cannot stop the window from closing.
        AddHandler FormClosing, Sub(sender, args)
                                    Try
                                        If baseDonnees.LirePreference("reglage_memoriser", "1") = "1" Then
                                            ' The "R" round-trip format with the invariant culture
                                            ' keeps the exact double and a dot separator, so a
                                            ' French comma culture cannot corrupt the value when
                                            ' it is read back.
                                            baseDonnees.EnregistrerPreference("fenetre_ratio_largeur", proportionLargeur.ToString("R", CultureInfo.InvariantCulture))
                                            baseDonnees.EnregistrerPreference("fenetre_ratio_hauteur", proportionHauteur.ToString("R", CultureInfo.InvariantCulture))
                                        End If
                                    Catch ex As Exception
                                    End Try
                                End Sub
        AddHandler ResizeEnd, Sub(sender, args) MemoriserProportionsManuelles()
        ' SystemEvents is static and holds a reference to this handler until it is removed. The
        ' database is disposed here because FormClosing, which still writes preferences, has
        ' already run.
        AddHandler FormClosed, Sub(sender, args)
                                   RemoveHandler SystemEvents.DisplaySettingsChanged, AddressOf AffichageWindowsModifie
                                   baseDonnees.Dispose()
                               End Sub
        AddHandler SystemEvents.DisplaySettingsChanged, AddressOf AffichageWindowsModifie
        ' BeginInvoke queues the startup security check so that it runs only after the Shown
        ' handler returns and the message loop picks it up.
        AddHandler Shown, Sub(sender, args)
                              InitialiserAffichage()
                              BeginInvoke(New Action(Sub() VerifierSecuriteDemarrage()))
                          End Sub
        AddHandler Move, Sub(sender, args) MettreAJourBornesMaximales()
        AddHandler chronometre.Tick, Sub(sender, args) MettreAJourHorloge()
        chronometre.Start()
        AddHandler minuteurVerrouillage.Tick, Sub(sender, args) VerifierInactivite()
        minuteurVerrouillage.Start()
        ' The clock is filled immediately so the labels are not blank during the first second
        ' before the timer ticks.
        MettreAJourHorloge()
        AfficherEcran(catalogueEcrans(0))
        AppliquerLangue(Me)
        ActualiserInfoLangue()
        AddHandler Resize, Sub(sender, args) MettreAJourDisposition()
    End Sub

    ''' <summary>
    ''' Creates an auto-sized label in Segoe UI. It defaults to 10 pt regular, and when no colour is
    ''' passed it uses the dark slate colour (45, 56, 70).
    ''' </summary>
    Private Function Etiquette(texte As String, Optional taille As Single = 10, Optional gras As Boolean = False, Optional couleur As Color? = Nothing) As Label
        Return New Label With {.Text = texte, .AutoSize = True, .Font = New Font("Segoe UI", taille, If(gras, FontStyle.Bold, FontStyle.Regular)),
                               .ForeColor = If(couleur.HasValue, couleur.Value, Color.FromArgb(45, 56, 70)), .Margin = New Padding(3, 4, 3, 4)}
    End Function

    ''' <summary>
    ''' The width is the bold text width plus 38, but never below 148; for example, text measuring
    ''' 150 px gives 188, while text measuring 80 px gives 148. Secondary buttons swap the colours
    ''' to white with blue text, and both styles keep a blue border.
    ''' </summary>
    Private Function Bouton(texte As String, Optional secondaire As Boolean = False) As Button
        Dim b As New Button With {.Text = texte, .AutoSize = False, .Height = 48, .Width = Math.Max(148, TextRenderer.MeasureText(texte, New Font("Segoe UI", 10, FontStyle.Bold)).Width + 38), .FlatStyle = FlatStyle.Flat, .BackColor = If(secondaire, Color.White, bleu), .ForeColor = If(secondaire, bleu, Color.White), .Font = New Font("Segoe UI", 10, FontStyle.Bold), .Cursor = Cursors.Hand, .Margin = New Padding(0, 0, 12, 10), .UseVisualStyleBackColor = False}
        b.FlatAppearance.BorderColor = bleu
        b.FlatAppearance.BorderSize = 1
        Return b
    End Function

    ''' <summary>
    ''' Builds the entire control tree between SuspendLayout and ResumeLayout(True), so the layout
    ''' is computed once at the end instead of after every Add.
    ''' </summary>
    Private Sub CreerFenetre()
        SuspendLayout()
        dispositionPrincipale = New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1, .Margin = Padding.Empty, .Padding = Padding.Empty}
        ' The left column is fixed at 540 px and the right area takes all remaining width.
        dispositionPrincipale.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 540))
        dispositionPrincipale.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        dispositionPrincipale.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        Controls.Add(dispositionPrincipale)
        colonneGauche = New Panel With {.Dock = DockStyle.Fill, .BackColor = bleu}
        colonneGauche.AutoScroll = False
        colonneGauche.Padding = Padding.Empty
        dispositionPrincipale.Controls.Add(colonneGauche, 0, 0)
        ' There are nine rows: a 265 px header, seven equal percentage rows (14.285714 ≈ 100/7)
        ' for the menu groups, and a 130 px row for the flags.
        Dim gauche As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 9, .Margin = Padding.Empty, .Padding = Padding.Empty}
        gauche.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        gauche.RowStyles.Add(New RowStyle(SizeType.Absolute, 265))
        For i = 1 To 7
            gauche.RowStyles.Add(New RowStyle(SizeType.Percent, 14.285714F))
        Next
        gauche.RowStyles.Add(New RowStyle(SizeType.Absolute, 130))
        colonneGauche.Controls.Add(gauche)
        ' Inside the header, the logo fills the leftover height and fixed rows of 41 px and 36 px
        ' hold the date and the clock.
        enteteDisposition = New TableLayoutPanel With {.BackColor = bleu, .Dock = DockStyle.Fill, .Margin = Padding.Empty, .Padding = New Padding(14, 12, 14, 6), .ColumnCount = 1, .RowCount = 3}
        enteteDisposition.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        enteteDisposition.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        enteteDisposition.RowStyles.Add(New RowStyle(SizeType.Absolute, 41))
        enteteDisposition.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))
        enteteLogo = New PictureBox With {.Dock = DockStyle.Fill, .SizeMode = PictureBoxSizeMode.Zoom, .Padding = New Padding(12, 3, 12, 7), .Margin = Padding.Empty}
        Dim chemin = IO.Path.Combine(AppContext.BaseDirectory, "Assets", "PaiementsPro_Bandeau.png")
        ' The banner is loaded only if the file exists, so a missing asset simply leaves the logo
        ' empty. Image.FromFile keeps the file open for as long as the image lives.
        If IO.File.Exists(chemin) Then enteteLogo.Image = Image.FromFile(chemin)
        enteteDisposition.Controls.Add(enteteLogo, 0, 0)
        etiquetteDate = New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter, .ForeColor = Color.White, .Font = New Font("Segoe UI", 12, FontStyle.Regular), .AutoEllipsis = False, .Margin = Padding.Empty}
        etiquetteHorloge = New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter, .ForeColor = Color.White, .Font = New Font("Segoe UI", 12, FontStyle.Regular), .AutoEllipsis = False, .Margin = Padding.Empty}
        enteteDisposition.Controls.Add(etiquetteDate, 0, 1)
        enteteDisposition.Controls.Add(etiquetteHorloge, 0, 2)
        gauche.Controls.Add(enteteDisposition, 0, 0)
        ' Group i goes in row i + 1, because row 0 is the header.
        For i = 0 To groupes.Length - 1
            Dim g = groupes(i)
            Dim b As New Button With {.Text = g, .Dock = DockStyle.Fill, .FlatStyle = FlatStyle.Flat, .BackColor = bleu, .ForeColor = Color.White, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Segoe UI", 15, FontStyle.Bold), .Cursor = Cursors.Hand, .Margin = Padding.Empty, .Padding = New Padding(26, 10, 14, 10), .Tag = g, .AutoEllipsis = False}
            With b.FlatAppearance
                .BorderSize = 0
                .MouseOverBackColor = Color.FromArgb(11, 91, 187)
            End With
            ' The handler reads the group from the sender's Tag rather than from the loop
            ' variable, so each button opens its own submenu.
            AddHandler b.Click, Sub(sender, args) OuvrirSousMenu(CStr(DirectCast(sender, Control).Tag))
            gauche.Controls.Add(b, 0, i + 1)
            menuBoutons.Add(g, b)
        Next

        'Sélecteur de langue en bas à gauche avec les drapeaux français et anglais, sur la couleur de fond de la colonne gauche
        panneauDrapeaux = New Panel() With {.Dock = DockStyle.Fill, .BackColor = bleu, .Margin = Padding.Empty}
        ' Both flag buttons share one panel, and PositionnerDrapeaux places them again every time
        ' the panel is resized.
        boutonFrancais = BoutonDrapeau(IO.Path.Combine(AppContext.BaseDirectory, "Assets", "Drapeau_FR.png"), "Français")
        AddHandler boutonFrancais.Click, Sub(sender, args) ChangerLangue("fr")
        panneauDrapeaux.Controls.Add(boutonFrancais)
        boutonLangue = BoutonDrapeau(IO.Path.Combine(AppContext.BaseDirectory, "Assets", "Drapeau_EN.png"), "English")
        AddHandler boutonLangue.Click, Sub(sender, args) ChangerLangue("en")
        panneauDrapeaux.Controls.Add(boutonLangue)
        AddHandler panneauDrapeaux.Resize, Sub(sender, args) PositionnerDrapeaux()
        gauche.Controls.Add(panneauDrapeaux, 0, 8) 'panneauDrapeaux occupe la totalité de la ligne

        zoneDroite = New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.White, .Padding = New Padding(34, 0, 34, 18), .Margin = Padding.Empty}
        dispositionPrincipale.Controls.Add(zoneDroite, 1, 0)

        ' The right area has four rows: a 50 px command bar, a 126 px screen header, the content
        ' area filling the rest, and a 39 px status line.
        dispositionDroite = New TableLayoutPanel With {.Dock = DockStyle.Fill, .RowCount = 4, .ColumnCount = 1, .Margin = Padding.Empty, .Padding = Padding.Empty}
        Dim droite As TableLayoutPanel = dispositionDroite
        With droite
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 50))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 126))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 39))
        End With

        zoneDroite.Controls.Add(droite)
        panneauCommandes = New Panel() With {.Dock = DockStyle.Fill, .BackColor = Color.FromArgb(247, 250, 254), .Margin = Padding.Empty}
        ' The custom buttons replace the system caption, which FormBorderStyle.None removes.
        boutonReduire = BoutonFenetre("—", "Réduire la fenêtre")
        AddHandler boutonReduire.Click, Sub(sender, args) WindowState = FormWindowState.Minimized
        boutonMaximiser = BoutonFenetre("❐", "Agrandir ou restaurer la fenêtre")
        AddHandler boutonMaximiser.Click, Sub(sender, args) BasculerAgrandissement()
        boutonFermer = BoutonFenetre("✕", "Fermer Paiements Pro")
        boutonFermer.Font = New Font("Segoe UI Symbol", 17, FontStyle.Regular) 'Police différente pour augmenter son poids perçu sans le mettre en gras massif
        boutonFermer.FlatAppearance.MouseOverBackColor = Color.FromArgb(220, 38, 38)
        boutonFermer.FlatAppearance.MouseDownBackColor = Color.FromArgb(170, 24, 24)
        ' Enter and leave handlers for the close button, alongside its red hover and press colours
        ' set just above.
        AddHandler boutonFermer.MouseEnter, AddressOf SurvolBoutonFermer
        AddHandler boutonFermer.MouseLeave, AddressOf QuitterBoutonFermer
        AddHandler boutonFermer.Click, Sub(sender, args) Close()
        panneauCommandes.Controls.Add(boutonReduire)
        panneauCommandes.Controls.Add(boutonMaximiser)
        panneauCommandes.Controls.Add(boutonFermer)

        ' Docked at the left of the command bar and 440 px wide, leaving the right side for the
        ' anchored window buttons.
        avertissementEvaluation = New Label() With {.Text = "VERSION D'ÉVALUATION — LECTURE SEULE", .Dock = DockStyle.Left, .Width = 440,
            .Font = New Font("Segoe UI", 11, FontStyle.Bold), .ForeColor = Color.FromArgb(150, 55, 20), .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(10, 0, 0, 0)}
        panneauCommandes.Controls.Add(avertissementEvaluation)

        ' A mouse press on the command bar starts a window move, so this bar acts as the title
        ' bar.
        AddHandler panneauCommandes.MouseDown, AddressOf CommencerDeplacement
        droite.Controls.Add(panneauCommandes, 0, 0)
        ' This must run after all three buttons have been added to panneauCommandes.
        PositionnerBoutonsFenetre()

        panneauEnteteEcran = New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2, .Margin = Padding.Empty, .Padding = New Padding(0, 0, 0, 3), .BackColor = Color.White}
        panneauEnteteEcran.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        ' The two header rows are 78 + 44 = 122 px, and with the 3 px bottom padding they total
        ' 125 px inside the 126 px row.
        panneauEnteteEcran.RowStyles.Add(New RowStyle(SizeType.Absolute, 78))
        panneauEnteteEcran.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))
        ' UseMnemonic is off so that an ampersand in a title or description appears literally and
        ' is not treated as an access key.
        titreEcran = New Label With {.Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 27, FontStyle.Bold), .ForeColor = bleu, .AutoSize = False, .AutoEllipsis = False,
            .TextAlign = ContentAlignment.MiddleLeft, .Margin = Padding.Empty, .Padding = New Padding(0, 0, 4, 0), .UseMnemonic = False}
        descriptionEcran = New Label With {.Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 12, FontStyle.Regular), .ForeColor = Color.DimGray, .AutoSize = False,
            .AutoEllipsis = True, .TextAlign = ContentAlignment.MiddleLeft, .Margin = Padding.Empty, .Padding = New Padding(0, 0, 4, 0), .UseMnemonic = False}
        panneauEnteteEcran.Controls.Add(titreEcran, 0, 0)
        panneauEnteteEcran.Controls.Add(descriptionEcran, 0, 1)
        droite.Controls.Add(panneauEnteteEcran, 0, 1)
        contenu = New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.White, .Margin = Padding.Empty}
        droite.Controls.Add(contenu, 0, 2)
        barreEtat = New Label With {.Text = "Base de données : Data\PaiementsPro.sqlite (projet) · Aucun virement bancaire exécuté", .Font = New Font("Segoe UI", 8.3F), .ForeColor = Color.FromArgb(100, 110, 125), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = True, .Margin = Padding.Empty}
        droite.Controls.Add(barreEtat, 0, 3)
        barreEtat.Text = "VERSION D'ÉVALUATION — Aucun enregistrement possible / EVALUATION — No changes allowed"
        ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Creates a 75×46 flat caption button anchored top-right with a light hover colour, and
    ''' registers its tooltip on the shared conseils component.
    ''' </summary>
    Private Function BoutonFenetre(texte As String, conseil As String) As Button
        Dim b As New Button With {.Text = texte, .Width = 75, .Height = 46, .FlatStyle = FlatStyle.Flat, .ForeColor = Color.FromArgb(18, 29, 42), .BackColor = Color.FromArgb(247, 250, 254), .Font = New Font("Segoe UI", 17, FontStyle.Regular), .TabStop = True, .Cursor = Cursors.Hand, .Margin = Padding.Empty, .UseVisualStyleBackColor = False, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        b.FlatAppearance.BorderSize = 0
        b.FlatAppearance.MouseOverBackColor = Color.FromArgb(232, 238, 248)
        conseils.SetToolTip(b, conseil)
        Return b
    End Function
End Class
