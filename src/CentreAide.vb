' Shows a bilingual help window. It loads topics from a JSON guide beside the executable, lists
' them with a text search and a section filter, and renders the selected topic as formatted text
' with an optional screenshot thumbnail. The constructor must run loading, then interface
' creation, then filtering, because the section filter is built from the loaded topics and
' filtering needs the controls. Each change to the search box or filter rebuilds the list and
' selects its first entry when there is one; that selection event redraws the detail pane. Footer
' buttons open a per-language PDF guide, an email draft or a web page through the shell.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Text.Json

Public Class CentreAide

    ''' <summary>
    ''' One help topic holding paired French and English text. The array properties are filled by
    ''' LireTableau, so topics loaded by ChargerSujets get an empty array rather than Nothing when a
    ''' list is absent.
    ''' </summary>
    Private Class AideSujet
        Public Property Id As Integer
        Public Property GroupFr As String
        Public Property GroupEn As String
        Public Property TitleFr As String
        Public Property TitleEn As String
        Public Property SummaryFr As String
        Public Property SummaryEn As String
        Public Property StepsFr As String
        Public Property StepsEn As String
        Public Property FieldsFr As String()
        Public Property FieldsEn As String()
        Public Property ActionsFr As String()
        Public Property ActionsEn As String()
        Public Property ColumnsFr As String()
        Public Property ColumnsEn As String()
        Public Property BeforeFr As String
        Public Property BeforeEn As String
        Public Property RequiredFr As String
        Public Property RequiredEn As String
        Public Property OptionalFr As String
        Public Property OptionalEn As String
        Public Property NextFr As String
        Public Property NextEn As String
        Public Property MistakesFr As String
        Public Property MistakesEn As String
        Public Property ExampleFr As String
        Public Property ExampleEn As String
        ''' <summary>
        ''' Only the exact code "en" selects English; any other code falls back to French, matching
        ''' the normalisation done in the constructor.
        ''' </summary>
        Public Function Titre(code As String) As String
            Return If(code = "en", TitleEn, TitleFr)
        End Function
        Public Function Groupe(code As String) As String
            Return If(code = "en", GroupEn, GroupFr)
        End Function
        ''' <summary>
        ''' The list shows titles through DisplayMember, so this French title is only a fallback
        ''' display text.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return TitleFr
        End Function
    End Class

    Private ReadOnly langue As String
    Private ReadOnly sujets As New List(Of AideSujet)
    ''' <summary>
    ''' Shared accent colour for the page title, the footer buttons and the topic heading in the
    ''' detail pane.
    ''' </summary>
    Private ReadOnly bleu As Color = Color.FromArgb(5, 118, 214)
    ' One title font serves every topic; a rich text box may keep the font it was given.
    Private ReadOnly policeTitre As New Font("Segoe UI", 17, FontStyle.Bold)

    ''' <summary>
    ''' rubrique preselects a topic by its French title, whatever the display language. A missing or
    ''' malformed guide makes ChargerSujets throw, and that exception leaves this constructor, so
    ''' the form is never built.
    ''' </summary>
    Public Sub New(codeLangue As String, Optional rubrique As String = Nothing, Optional sansGuidePdf As Boolean = False)
        ' Any code other than "en" is stored as "fr", so every later language test only has to
        ' compare with "en".
        langue = If(codeLangue = "en", "en", "fr")
        Text = If(langue = "en", "Paiements Pro - Help centre", "Paiements Pro - Centre d'aide")
        StartPosition = FormStartPosition.CenterParent
        MinimumSize = New Size(980, 680)
        Size = New Size(1320, 900)
        Font = New Font("Segoe UI", 10)
        BackColor = Color.White
        AutoScaleMode = AutoScaleMode.Dpi
        ChargerSujets()
        CreerInterface()
        FiltrerSujets()
        ' Matching uses the French title so callers can name a topic the same way in both
        ' languages. If no title matches, the selection FiltrerSujets already made is kept.
        If Not String.IsNullOrEmpty(rubrique) Then
            For i As Integer = 0 To liste.Items.Count - 1
                If CType(liste.Items(i), AideSujet).TitleFr = rubrique Then
                    liste.SelectedIndex = i
                    Exit For
                End If
            Next
        End If
        ' Fallback so that a non-empty list always starts with a topic shown in the detail pane.
        If liste.SelectedIndex < 0 AndAlso liste.Items.Count > 0 Then liste.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Returns whichever of the two literals matches the window language; used for every fixed
    ''' label and message.
    ''' </summary>
    Private Function D(fr As String, en As String) As String
        Return If(langue = "en", en, fr)
    End Function

    Private Sub ChargerSujets()
        Dim chemin As String = Path.Combine(AppContext.BaseDirectory, "Aide", "guide.json")
        ' The message is localised, and the path is passed as the exception's file name for
        ' diagnosis.
        If Not File.Exists(chemin) Then Throw New FileNotFoundException(D("Les fichiers d'aide sont introuvables.", "Help files are missing."), chemin)
        Using doc As JsonDocument = JsonDocument.Parse(File.ReadAllText(chemin))
            ' The JSON root must be an array of topic objects. GetProperty throws for any missing
            ' scalar key, while list keys go through LireTableau, which tolerates absence.
            For Each element In doc.RootElement.EnumerateArray()
                Dim sujet As New AideSujet With {
                    .Id = element.GetProperty("id").GetInt32(),
                    .GroupFr = element.GetProperty("group_fr").GetString(),
                    .GroupEn = element.GetProperty("group_en").GetString(),
                    .TitleFr = element.GetProperty("title_fr").GetString(),
                    .TitleEn = element.GetProperty("title_en").GetString(),
                    .SummaryFr = element.GetProperty("summary_fr").GetString(),
                    .SummaryEn = element.GetProperty("summary_en").GetString(),
                    .StepsFr = element.GetProperty("steps_fr").GetString(),
                    .StepsEn = element.GetProperty("steps_en").GetString(),
                    .FieldsFr = LireTableau(element, "fields_fr"),
                    .FieldsEn = LireTableau(element, "fields_en"),
                    .ActionsFr = LireTableau(element, "actions_fr"),
                    .ActionsEn = LireTableau(element, "actions_en"),
                    .ColumnsFr = LireTableau(element, "columns_fr"),
                    .ColumnsEn = LireTableau(element, "columns_en"),
                    .BeforeFr = element.GetProperty("before_fr").GetString(),
                    .BeforeEn = element.GetProperty("before_en").GetString(),
                    .RequiredFr = element.GetProperty("required_fr").GetString(),
                    .RequiredEn = element.GetProperty("required_en").GetString(),
                    .OptionalFr = element.GetProperty("optional_fr").GetString(),
                    .OptionalEn = element.GetProperty("optional_en").GetString(),
                    .NextFr = element.GetProperty("next_fr").GetString(),
                    .NextEn = element.GetProperty("next_en").GetString(),
                    .MistakesFr = element.GetProperty("mistakes_fr").GetString(),
                    .MistakesEn = element.GetProperty("mistakes_en").GetString(),
                    .ExampleFr = element.GetProperty("example_fr").GetString(),
                    .ExampleEn = element.GetProperty("example_en").GetString()
                }
                sujets.Add(sujet)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Accepts a list given either as a JSON array or as one delimited string, and returns an empty
    ''' array for a missing, null or blank value.
    ''' </summary>
    Private Shared Function LireTableau(element As JsonElement, cle As String) As String()
        Dim valeur As JsonElement
        If Not element.TryGetProperty(cle, valeur) Then Return Array.Empty(Of String)()
        Select Case valeur.ValueKind
            Case JsonValueKind.Array
                ' Non-string array items keep their raw JSON text, so a number 5 becomes "5".
                Return valeur.EnumerateArray().Select(Function(v) If(v.ValueKind = JsonValueKind.String, v.GetString(), v.ToString())).ToArray()
            Case JsonValueKind.String
                Dim texteBrut As String = valeur.GetString()
                If String.IsNullOrWhiteSpace(texteBrut) Then Return Array.Empty(Of String)()
                ' Line breaks are treated like semicolons. For "Nom; Date" CR LF "Montant", the
                ' replaces give "Nom; Date;;Montant", the split gives "Nom", " Date", "",
                ' "Montant", and trimming and dropping empties leaves Nom, Date, Montant.
                Return texteBrut.Replace(vbCr, ";").Replace(vbLf, ";").Split(";"c).Select(Function(item) item.Trim()).Where(Function(item) item.Length > 0).ToArray()
            Case JsonValueKind.Undefined, JsonValueKind.Null
                Return Array.Empty(Of String)()
            Case Else
                ' A number, boolean or object becomes a one-item array holding its raw JSON text.
                Return {valeur.ToString()}
        End Select
    End Function

    Private Function CreerBouton(texte As String) As Button
        Dim policeBouton As New Font("Segoe UI", 10, FontStyle.Bold)
        Dim dimensions As Size = TextRenderer.MeasureText(texte, policeBouton, New Size(Integer.MaxValue, Integer.MaxValue), TextFormatFlags.NoPadding Or TextFormatFlags.SingleLine)
        ' Width is the measured text plus 86 pixels of breathing room, but never under 250 or 50.
        ' Text measuring 180 by 19 gives 266 by 50, because 19 + 22 = 41 is raised to the 50
        ' floor.
        Dim largeurBouton = Math.Max(250, dimensions.Width + 86)
        Dim hauteurBouton = Math.Max(50, dimensions.Height + 22)
        Dim bouton As New Button With {.Text = texte,
                                .AutoSize = False,
                                .Size = New Size(largeurBouton, hauteurBouton),
                                .MinimumSize = New Size(largeurBouton, hauteurBouton),
                                .Margin = New Padding(0, 5, 16, 4),
                                .Padding = New Padding(12, 3, 12, 3),
                                .FlatStyle = FlatStyle.Flat,
                                .BackColor = bleu,
                                .ForeColor = Color.White,
                                .Font = policeBouton,
                                .TextAlign = ContentAlignment.MiddleCenter,
                                .AutoEllipsis = False,
                                .Cursor = Cursors.Hand}
        ' Removes the flat-style border so the button shows only its blue fill.
        bouton.FlatAppearance.BorderSize = 0
        Return bouton
    End Function

    Private Sub CreerInterface()
        ' Three rows: a fixed 118-pixel header for the title, a middle row that takes all
        ' remaining height, and a fixed 94-pixel footer for the buttons.
        Dim racine As New TableLayoutPanel With {.Dock = DockStyle.Fill, .RowCount = 3, .ColumnCount = 1, .Padding = New Padding(20, 12, 20, 12)}
        racine.RowStyles.Add(New RowStyle(SizeType.Absolute, 118))
        racine.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        racine.RowStyles.Add(New RowStyle(SizeType.Absolute, 94))
        Controls.Add(racine)

        Dim titre As New Label With {.Text = D("Aide et guide utilisateur — Bien démarrer", "Help and user guide — Getting started"), .Dock = DockStyle.Fill, .Padding = New Padding(8, 0, 0, 18), .Font = New Font("Segoe UI", 26, FontStyle.Bold), .ForeColor = bleu, .TextAlign = ContentAlignment.BottomLeft}
        racine.Controls.Add(titre, 0, 0)

        Dim colonnes As New TableLayoutPanel With {.Dock = DockStyle.Fill, .RowCount = 1, .ColumnCount = 2}
        ' The topic browser keeps a fixed 322-pixel width, and the detail side absorbs all
        ' resizing.
        colonnes.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 322))
        colonnes.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        racine.Controls.Add(colonnes, 0, 1)

        Dim gauche As New TableLayoutPanel With {.Dock = DockStyle.Fill, .RowCount = 3, .ColumnCount = 1, .Padding = New Padding(0, 0, 12, 0)}
        gauche.RowStyles.Add(New RowStyle(SizeType.Absolute, 47))
        gauche.RowStyles.Add(New RowStyle(SizeType.Absolute, 49))
        gauche.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        colonnes.Controls.Add(gauche, 0, 0)

        recherche.Dock = DockStyle.Fill : recherche.DefinirIndice(D("Chercher une fonction, un problème, une facture...", "Search a function, problem, or bill...")) : recherche.Font = New Font("Segoe UI", 10.3!)
        AddHandler recherche.TextChanged, Sub() FiltrerSujets()
        gauche.Controls.Add(recherche, 0, 0)

        filtre.Dock = DockStyle.Fill : filtre.DropDownStyle = ComboBoxStyle.DropDownList
        filtre.Items.Add(D("Toutes les rubriques", "All sections"))
        ' Index 0 is the all-sections entry that FiltrerSujets compares against. After it comes
        ' one entry per distinct group name in the window language.
        For Each categorie In sujets.Select(Function(s) s.Groupe(langue)).Distinct()
            filtre.Items.Add(categorie)
        Next
        filtre.SelectedIndex = 0
        AddHandler filtre.SelectedIndexChanged, Sub() FiltrerSujets()
        gauche.Controls.Add(filtre, 0, 1)

        liste.Dock = DockStyle.Fill : liste.IntegralHeight = False : liste.Font = New Font("Segoe UI", 10)
        ' Items remain AideSujet objects; only the property used for their visible text switches
        ' with the language.
        liste.DisplayMember = If(langue = "en", "TitleEn", "TitleFr")
        AddHandler liste.SelectedIndexChanged, Sub() AfficherSujet()
        gauche.Controls.Add(liste, 0, 2)

        Dim zoneDroite As New TableLayoutPanel With {.Dock = DockStyle.Fill, .RowCount = 3, .ColumnCount = 1, .Margin = Padding.Empty}
        ' The thumbnail gets a fixed 218-pixel band and its caption 29 pixels, and the detail text
        ' fills the rest.
        zoneDroite.RowStyles.Add(New RowStyle(SizeType.Absolute, 218))
        zoneDroite.RowStyles.Add(New RowStyle(SizeType.Absolute, 29))
        zoneDroite.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        colonnes.Controls.Add(zoneDroite, 1, 0)

        ' Zoom keeps the screenshot's aspect ratio inside the fixed band.
        miniature.Dock = DockStyle.Fill : miniature.SizeMode = PictureBoxSizeMode.Zoom : miniature.BackColor = Color.FromArgb(245, 248, 251)
        zoneDroite.Controls.Add(miniature, 0, 0)
        visuelLegende.Text = D("Capture réelle du panneau — les données affichées peuvent différer", "Actual panel screenshot — displayed data may differ") : visuelLegende.Dock = DockStyle.Fill : visuelLegende.ForeColor = Color.DimGray : visuelLegende.Font = New Font("Segoe UI", 8.5!, FontStyle.Italic) : visuelLegende.TextAlign = ContentAlignment.MiddleLeft
        zoneDroite.Controls.Add(visuelLegende, 0, 1)

        detail.Dock = DockStyle.Fill : detail.ReadOnly = True : detail.BorderStyle = BorderStyle.None : detail.ScrollBars = RichTextBoxScrollBars.Vertical : detail.Font = New Font("Segoe UI", 11) : detail.BackColor = Color.White
        zoneDroite.Controls.Add(detail, 0, 2)

        ' With no wrapping and with auto-scroll, the buttons, each at least 250 pixels wide, stay
        ' on one row and scroll sideways when the window is narrow.
        Dim pied As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False, .AutoScroll = True, .Padding = New Padding(0, 6, 0, 6), .Margin = Padding.Empty}

        ouvrirGuide = CreerBouton(D("Ouvrir le guide PDF", "Open PDF guide"))
        AddHandler ouvrirGuide.Click, Sub() OuvrirPdf()

        contactMail = CreerBouton(D("Écrire au support", "Email support"))
        ' The target is a mailto URI with a percent-encoded subject, so the default mail client
        ' opens a prefilled draft.
        AddHandler contactMail.Click, Sub() OuvrirLien("mailto:assistance@vendeur.example?subject=Paiements%20Pro%20-%20Assistance")

        contactSite = CreerBouton(D("Page Contact du site", "Website contact page"))
        AddHandler contactSite.Click, Sub() OuvrirLien("https://vendeur.example/contact")

        pied.Controls.Add(ouvrirGuide) : pied.Controls.Add(contactMail) : pied.Controls.Add(contactSite)
        racine.Controls.Add(pied, 0, 2)
    End Sub

    Private Sub FiltrerSujets()
        ' Returns for calls that arrive before CreerInterface has created the list or filled the
        ' filter.
        If liste Is Nothing OrElse filtre.Items.Count = 0 Then Return
        Dim texte As String = recherche.Text.Trim(), categorie As String = Convert.ToString(filtre.SelectedItem)
        ' Update suspension is ended in Finally, so redrawing resumes even if filling the list
        ' throws.
        liste.BeginUpdate()
        Try
            liste.Items.Clear()
            For Each sujet As AideSujet In sujets
                ' The search covers title, group, summary, steps, fields and actions in the window
                ' language only; sections such as prerequisites and mistakes are not searched.
                Dim textes As String = String.Join(" ", {sujet.Titre(langue), sujet.Groupe(langue), If(langue = "en", sujet.SummaryEn, sujet.SummaryFr), If(langue = "en", sujet.StepsEn, sujet.StepsFr), String.Join(" ", If(langue = "en", sujet.FieldsEn, sujet.FieldsFr)), String.Join(" ", If(langue = "en", sujet.ActionsEn, sujet.ActionsFr))})
                ' Selecting the first filter entry disables the group test. Any other entry keeps
                ' only topics whose group in the window language equals it exactly.
                If categorie = Convert.ToString(filtre.Items(0)) OrElse sujet.Groupe(langue) = categorie Then
                    ' An empty search keeps every topic in the group; otherwise the match is a
                    ' culture-aware, case-insensitive substring test.
                    If texte.Length = 0 OrElse textes.IndexOf(texte, StringComparison.CurrentCultureIgnoreCase) >= 0 Then liste.Items.Add(sujet)
                End If
            Next
        Finally
            liste.EndUpdate()
        End Try
        ' Clearing the items has already reset the selection, so setting index 0 raises
        ' SelectedIndexChanged and AfficherSujet redraws. With no match, only the text pane is
        ' replaced.
        If liste.Items.Count > 0 Then liste.SelectedIndex = 0 Else detail.Text = D("Aucun résultat. Essayez un autre mot.", "No results. Try another word.")
    End Sub

    Private Sub AfficherSujet()
        Dim sujet As AideSujet = TryCast(liste.SelectedItem, AideSujet)
        ' A cleared selection yields Nothing, and the pane is left as it is.
        If sujet Is Nothing Then Return
        Dim title = sujet.Titre(langue)
        ' The thumbnail lives in a language folder and is named from the Id padded to two digits:
        ' Id 7 gives 07.png, and Id 123 stays 123.png.
        Dim cheminMiniature As String = Path.Combine(AppContext.BaseDirectory, "Aide", "Miniatures", langue, sujet.Id.ToString("00") + ".png")
        Dim ancienneImage = miniature.Image
        ' The old image is detached before it is disposed, so the picture box never paints a
        ' disposed image.
        miniature.Image = Nothing
        If ancienneImage IsNot Nothing Then ancienneImage.Dispose()
        If File.Exists(cheminMiniature) Then
            ' The pixels are copied into a new Bitmap so the file opened by Image.FromFile can be
            ' released at once by the Using block.
            Using imageFichier As Image = Image.FromFile(cheminMiniature)
                miniature.Image = New Bitmap(imageFichier)
            End Using
        End If
        ' The text starts with the title and a rule of ═ whose length is the title length plus 6,
        ' capped at 48: a 20-character title gets 26, a 50-character title gets 48. The sections
        ' then follow in a fixed order.
        Dim intro As String = String.Concat(title, Environment.NewLine, New String("═"c, Math.Min(48, title.Length + 6)), Environment.NewLine, Environment.NewLine, If(langue = "en", sujet.SummaryEn, sujet.SummaryFr), Environment.NewLine, Environment.NewLine,
            D("QUAND L'UTILISER / AVANT DE COMMENCER", "WHEN TO USE IT / BEFORE YOU START"), Environment.NewLine, If(langue = "en", sujet.BeforeEn, sujet.BeforeFr), Environment.NewLine, Environment.NewLine,
            D("INFORMATIONS INDISPENSABLES", "ESSENTIAL INFORMATION"), Environment.NewLine, If(langue = "en", sujet.RequiredEn, sujet.RequiredFr), Environment.NewLine, Environment.NewLine,
            D("INFORMATIONS FACULTATIVES", "OPTIONAL INFORMATION"), Environment.NewLine, If(langue = "en", sujet.OptionalEn, sujet.OptionalFr), Environment.NewLine, Environment.NewLine,
            If(sujet.Id = 0, D("PARCOURS CONSEILLÉ EN 10 ÉTAPES", "RECOMMENDED 10-STEP SETUP"), D("ÉTAPES À SUIVRE", "STEPS TO FOLLOW")), Environment.NewLine, If(langue = "en", sujet.StepsEn, sujet.StepsFr), Environment.NewLine, Environment.NewLine,
            D("INFORMATIONS À RENSEIGNER", "FIELDS AND INFORMATION"), Environment.NewLine, "• ", String.Join(Environment.NewLine & "• ", If(langue = "en", sujet.FieldsEn, sujet.FieldsFr)), Environment.NewLine, Environment.NewLine,
            D("BOUTONS DE CET ÉCRAN", "ACTIONS ON THIS SCREEN"), Environment.NewLine, "• ", String.Join(Environment.NewLine & "• ", If(langue = "en", sujet.ActionsEn, sujet.ActionsFr)), Environment.NewLine, Environment.NewLine,
            D("COLONNES DU TABLEAU", "TABLE COLUMNS"), Environment.NewLine, "• ", String.Join(Environment.NewLine & "• ", If(langue = "en", sujet.ColumnsEn, sujet.ColumnsFr)), Environment.NewLine, Environment.NewLine,
            D("EXEMPLE SIMPLE", "SIMPLE EXAMPLE"), Environment.NewLine, If(langue = "en", sujet.ExampleEn, sujet.ExampleFr), Environment.NewLine, Environment.NewLine,
            D("QUE FAIRE ENSUITE ?", "WHAT NEXT?"), Environment.NewLine, If(langue = "en", sujet.NextEn, sujet.NextFr), Environment.NewLine, Environment.NewLine,
            D("ERREURS À ÉVITER", "MISTAKES TO AVOID"), Environment.NewLine, If(langue = "en", sujet.MistakesEn, sujet.MistakesFr), Environment.NewLine, Environment.NewLine,
            D("ASSISTANCE", "SUPPORT"), Environment.NewLine, "assistance@vendeur.example", Environment.NewLine, "https://vendeur.example/contact")
        detail.Text = intro
        ' The title is exactly the first title.Length characters because the text starts with it,
        ' so that range is styled. The caret then returns to position 0 and the view scrolls back
        ' to the top.
        detail.Select(0, title.Length) : detail.SelectionFont = policeTitre : detail.SelectionColor = bleu : detail.Select(0, 0) : detail.ScrollToCaret()
    End Sub

    Private Sub OuvrirPdf()
        ' The guide file name depends on the window language, and the file sits in the Aide folder
        ' beside the executable.
        Dim nom As String = If(langue = "en", "Paiements_Pro_User_Guide_EN.pdf", "Guide_Utilisateur_Paiements_Pro_FR.pdf")
        Dim chemin As String = Path.Combine(AppContext.BaseDirectory, "Aide", nom)
        If File.Exists(chemin) Then
            OuvrirLien(chemin)
        Else
            ' The full expected path is shown so a missing installation file can be located.
            MessageBox.Show(D("Le guide PDF est introuvable : ", "PDF guide not found: ") & chemin, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    Private Sub OuvrirLien(cible As String)
        Try
            ' Shell execution lets the system choose the handler for a PDF path, a mailto URI or a
            ' web address. Any failure is reported in a message box instead of leaving this
            ' method.
            OuvertureSysteme.Ouvrir(New ProcessStartInfo With {.FileName = cible, .UseShellExecute = True})
        Catch ex As Exception
            MessageBox.Show(D("Impossible d'ouvrir : ", "Unable to open: ") & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
