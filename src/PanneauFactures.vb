' Lists bill-related records for one screen in a grid, under a search bar, a filter box and a row
' of command buttons, with a bottom summary label and, for some screens, a row of four headline
' indicators. The title of the screen definition chooses the filter items, the indicator titles
' and whether a tick column is handled, so those titles must match the French literals exactly.
' The constructor stores its inputs, builds the layout through Construire, then fills it through
' Actualiser. After that, both the search text and the filter choice re-run AfficherLignes. Shared
' helpers read trimmed text from each record's value dictionary, turn it into amounts and dates,
' and map frequency and dispute labels between French and English.
Imports System.Drawing.Drawing2D

Partial Public NotInheritable Class PanneauFactures
    Inherits UserControl

    Private ReadOnly depot As BaseLocale
    Private ReadOnly rubrique As EcranDefinition
    Private ReadOnly anglais As Boolean
    Private ReadOnly traducteur As New Traductions
    Private ReadOnly naviguer As Action(Of String)
    ''' <summary>
    ''' Accent colour used as the fill of primary buttons, the text of secondary buttons, all button
    ''' borders and the grid header background.
    ''' </summary>
    Private ReadOnly bleu As Color = Color.FromArgb(5, 118, 214)
    Private ReadOnly grille As New DataGridView
    Private ReadOnly recherche As New TextBox
    Private ReadOnly filtre As New ComboBox
    Private ReadOnly commandes As New FlowLayoutPanel
    Private ReadOnly bilan As New Label
    ''' <summary>
    ''' Stays Nothing unless TitresIndicateursPro returns titles for this screen.
    ''' </summary>
    Private indicateursPro As IndicateursProfessionnels
    ''' <summary>
    ''' Builds a string key from the record's source and id, with the id in invariant culture so its
    ''' digits never pick up culture-specific formatting. For example, source "Factures à payer" and
    ''' id 42 give "Factures à payer #42".
    ''' </summary>
    Private Shared Function CleLot(f As PanneauFactures.Ligne) As String
        Return f.Source & " #" & f.Id.ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function
    ''' <summary>
    ''' True only for a non-null record with a remaining amount above zero whose Statut is not
    ''' "Annulé" in any letter case. A record with no Statut reads as "" and therefore passes.
    ''' </summary>
    Private Shared Function PayableEnLot(f As PanneauFactures.Ligne) As Boolean
        Return f IsNot Nothing AndAlso f.Reste > 0D AndAlso
               Not String.Equals(PanneauFactures.Texte(f.Valeurs, "Statut"), "Annulé", StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>
    ''' Three source names, two of which are also screen titles matched in TitresIndicateursPro.
    ''' </summary>
    Private ReadOnly sourcesFactures() As String =
        {"Toutes mes factures", "Ajouter une facture", "Factures à payer"}
    Private ReadOnly entrees As New List(Of Ligne)
    ''' <summary>
    ''' Ordinal comparison makes keys differ by case and accent, so a key must be rebuilt exactly
    ''' the same way to be found again.
    ''' </summary>
    Private ReadOnly facturesCochees As New HashSet(Of String)(StringComparer.Ordinal)
    Private enChargement As Boolean

    Public Sub New(baseLocale As BaseLocale, definition As EcranDefinition, langue As String, navigation As Action(Of String))
        depot = baseLocale
        rubrique = definition
        ' Only the exact code "en" selects English; "EN", "en-US" or any other value gives French.
        anglais = langue = "en"
        naviguer = navigation
        Dock = DockStyle.Fill
        BackColor = Color.White
        Font = New Font("Segoe UI", 10.0F)
        Construire()
        Actualiser()
    End Sub

    Private Function L(fr As String, en As String) As String
        Return If(anglais, en, fr)
    End Function

    ''' <summary>
    ''' Tries the keys in the order given and returns the first value that is present and not blank,
    ''' trimmed. A null dictionary or no match gives "". For example, with {"Montant": " 12.50 "}
    ''' and the keys ("Montant (CHF)", "Montant"), the first key is absent and the result is
    ''' "12.50".
    ''' </summary>
    Private Shared Function Texte(v As Dictionary(Of String, String), ParamArray noms() As String) As String
        If v Is Nothing Then Return ""
        For Each nom In noms
            Dim raw As String = Nothing
            If v.TryGetValue(nom, raw) AndAlso Not String.IsNullOrWhiteSpace(raw) Then
                Return raw.Trim()
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Four attempts are made in fixed order, and only the first forbids group separators. So
    ''' "1,234" skips the invariant step and is then read by the current culture. fr-CH comes after
    ''' the current culture, and the invariant culture comes last, this time with group separators
    ''' allowed.
    ''' </summary>
    Private Shared Function Nombre(raw As String) As Decimal
        Dim n As Decimal
        ' The first culture that accepts the text wins, so ambiguous text takes the current
        ' culture's meaning. With en-US as the current culture, "1,234" reads as 1234, never
        ' 1.234. Text that no culture accepts, including Nothing, becomes 0, which is
        ' indistinguishable from a real zero amount. Plain invariant text without group
        ' separators, as amounts are stored, is read first.
        If Decimal.TryParse(raw, Globalization.NumberStyles.Number And Not Globalization.NumberStyles.AllowThousands, Globalization.CultureInfo.InvariantCulture, n) Then
            Return n
        End If
        If Decimal.TryParse(raw, Globalization.NumberStyles.Number, Globalization.CultureInfo.CurrentCulture, n) Then
            Return n
        End If
        If Decimal.TryParse(raw, Globalization.NumberStyles.Number, Globalization.CultureInfo.GetCultureInfo("fr-CH"), n) Then
            Return n
        End If
        If Decimal.TryParse(raw, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, n) Then
            Return n
        End If
        Return 0D
    End Function

    ''' <summary>
    ''' Maps the six fixed French frequency labels to English. Any other text, including text
    ''' already in English or Nothing, comes back unchanged, so a second call is harmless.
    ''' FrequenceFr reverses it, and the two round-trip for these six labels.
    ''' </summary>
    Private Shared Function FrequenceEn(frequence As String) As String
        Select Case frequence
            Case "Une seule fois" : Return "Once"
            Case "Chaque semaine" : Return "Every week"
            Case "Chaque mois" : Return "Every month"
            Case "Tous les 3 mois" : Return "Every 3 months"
            Case "Tous les 6 mois" : Return "Every 6 months"
            Case "Chaque année" : Return "Every year"
            Case Else : Return frequence
        End Select
    End Function

    Private Shared Function FrequenceFr(frequence As String) As String
        Select Case frequence
            Case "Once" : Return "Une seule fois"
            Case "Every week" : Return "Chaque semaine"
            Case "Every month" : Return "Chaque mois"
            Case "Every 3 months" : Return "Tous les 3 mois"
            Case "Every 6 months" : Return "Tous les 6 mois"
            Case "Every year" : Return "Chaque année"
            Case Else : Return frequence
        End Select
    End Function

    ''' <summary>
    ''' Same pattern for the four dispute states. Unknown states pass through unchanged, and
    ''' StatutLitigeFr is the exact reverse.
    ''' </summary>
    Private Shared Function StatutLitigeEn(etat As String) As String
        Select Case etat
            Case "Ouvert" : Return "Open"
            Case "En cours" : Return "In progress"
            Case "En attente" : Return "Awaiting reply"
            Case "Clôturé" : Return "Closed"
            Case Else : Return etat
        End Select
    End Function

    Private Shared Function StatutLitigeFr(etat As String) As String
        Select Case etat
            Case "Open" : Return "Ouvert"
            Case "In progress" : Return "En cours"
            Case "Awaiting reply" : Return "En attente"
            Case "Closed" : Return "Clôturé"
            Case Else : Return etat
        End Select
    End Function

    ''' <summary>
    ''' Returns Date.MinValue as a "no date" marker, which DateProche, DateEnRetard and DateCeMois
    ''' all exclude. The fallbacks strip any time of day, so comparisons with Date.Today work on
    ''' whole days.
    ''' </summary>
    Private Shared Function DateValeur(raw As String) As Date
        Dim d As Date
        ' The dd.MM.yyyy that the bill form saves is read first, whatever the culture's date order.
        If Date.TryParseExact(raw, "dd.MM.yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then Return d
        ' The current culture is tried before fr-CH, so text whose day and month could swap takes
        ' the current culture's order.
        For Each c In {System.Globalization.CultureInfo.CurrentCulture,
                       System.Globalization.CultureInfo.GetCultureInfo("fr-CH"),
                       System.Globalization.CultureInfo.InvariantCulture}
            If Date.TryParse(raw, c, Globalization.DateTimeStyles.None, d) Then Return d.Date
        Next
        Return Date.MinValue
    End Function

    ''' <summary>
    ''' The first non-blank key wins. A record holding both "Montant (CHF)" and "Reste à payer" uses
    ''' the former, and a record with none of the four keys gives 0.
    ''' </summary>
    Private Shared Function MontantFacture(v As Dictionary(Of String, String)) As Decimal
        Return Nombre(Texte(v, "Montant (CHF)", "Montant", "Montant restant", "Reste à payer"))
    End Function

    ''' <summary>
    ''' Secondary buttons are white with blue text, the others blue with white text. The width is
    ''' the text width plus 55, but never under 155. For example, text 120 px wide gives 175, and
    ''' text 80 px wide gives 155.
    ''' </summary>
    Private Function Bouton(texte As String, traitement As Action, Optional secondaire As Boolean = False) As Button
        Dim b As New Button With {
            .Text = texte,
            .Height = 46,
            .AutoSize = False,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = If(secondaire, Color.White, bleu),
            .ForeColor = If(secondaire, bleu, Color.White),
            .Font = New Font("Segoe UI", 10.2F, FontStyle.Bold),
            .Margin = New Padding(0, 3, 8, 3),
            .TextAlign = ContentAlignment.MiddleCenter,
            .Cursor = Cursors.Hand
        }
        b.Width = Math.Max(155, TextRenderer.MeasureText(texte, b.Font).Width + 55)
        b.FlatAppearance.BorderColor = bleu
        b.FlatAppearance.BorderSize = 1
        ' The lambda drops the sender and event arguments and only invokes the supplied action.
        AddHandler b.Click, Sub() traitement()
        Return b
    End Function

    Private Sub AjouterCommande(fr As String, en As String, act As Action, Optional secondaire As Boolean = False)
        ' Buttons appear in the order they are added and wrap onto new lines inside the command
        ' row.
        commandes.Controls.Add(Bouton(L(fr, en), act, secondaire))
    End Sub

    ' The search bar (row 0, 73 px at least) and the command row (row 1, 66 px at least) grow to
    ' their wrapped content.
    Private Sub AlignerBarreRecherche()
        ' TryCast yields Nothing when a parent is missing or of another type, and the "?." avoids
        ' an exception before the search box has a parent.
        AgencementActions.Ajuster(TryCast(recherche.Parent, FlowLayoutPanel), TryCast(recherche.Parent?.Parent, TableLayoutPanel), 0, 73)
    End Sub

    Private Sub AlignerCommandesSecondaires()
        AgencementActions.Ajuster(commandes, TryCast(commandes.Parent, TableLayoutPanel), 1, 66)
    End Sub

    ''' <summary>
    ''' Rows from the top: search bar, commands, the optional indicator row (116 px), the grid (all
    ''' remaining height) and the summary (55 px). The row styles are added in that order, so the
    ''' row indices passed to Controls.Add must follow the same order.
    ''' </summary>
    Private Sub Construire()
        Dim indicateurs = TitresIndicateursPro()
        Dim avecPro As Boolean = indicateurs IsNot Nothing
        Dim racine As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .RowCount = If(avecPro, 5, 4),
            .ColumnCount = 1,
            .Padding = New Padding(13, 7, 13, 10),
            .BackColor = Color.White
        }
        racine.RowStyles.Add(New RowStyle(SizeType.Absolute, 73))
        racine.RowStyles.Add(New RowStyle(SizeType.Absolute, 66))
        If avecPro Then racine.RowStyles.Add(New RowStyle(SizeType.Absolute, 116))
        racine.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        racine.RowStyles.Add(New RowStyle(SizeType.Absolute, 55))
        Controls.Add(racine)

        Dim barreRecherche As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .WrapContents = True}
        barreRecherche.AutoScroll = False
        recherche.Width = 390
        recherche.DefinirIndice(L("Rechercher : nom, numéro, montant, référence...", "Search: name, number, amount, reference..."))
        recherche.Margin = New Padding(3, 11, 14, 6)
        ' The partial-payment filter labels are longer, so that box is wider.
        filtre.Width = If(rubrique.Titre = "Paiements partiels", 335, 220)
        filtre.DropDownStyle = ComboBoxStyle.DropDownList
        filtre.Margin = New Padding(2, 11, 10, 6)
        ' Each screen gets three filter choices, and index 0 is always the "show all" choice.
        If rubrique.Titre = "Paiements effectués" Then
            filtre.Items.AddRange({L("Tous les règlements", "All payments"), L("Avec reçu", "With receipt"), L("Sans reçu", "Without receipt")})
        ElseIf rubrique.Titre = "Paiements partiels" Then
            filtre.Items.AddRange({L("Toutes les factures partielles", "All partially paid bills"), L("Reste dû : 50 CHF ou moins", "Outstanding: CHF 50 or less"), L("Reste dû : plus de 50 CHF", "Outstanding: over CHF 50")})
        Else
            filtre.Items.AddRange({L("Toutes les lignes", "All records"), L("En attente", "Pending"), L("Terminées", "Completed")})
        End If
        ' Set before the change handlers are attached, so this first selection does not call
        ' AfficherLignes before the grid exists.
        filtre.SelectedIndex = 0
        barreRecherche.Controls.Add(recherche)
        barreRecherche.Controls.Add(filtre)
        barreRecherche.Controls.Add(Bouton(L("Actualiser", "Refresh"), Sub() Actualiser(), True))
        ' Typing and filtering only redisplay rows; reloading happens through the Refresh button.
        AddHandler recherche.TextChanged, Sub(sender, args) AfficherLignes()
        AddHandler filtre.SelectedIndexChanged, Sub(sender, args) AfficherLignes()
        racine.Controls.Add(barreRecherche, 0, 0)

        commandes.Dock = DockStyle.Fill
        commandes.WrapContents = True
        commandes.AutoScroll = False
        commandes.Padding = New Padding(0, 6, 0, 4)
        racine.Controls.Add(commandes, 0, 1)
        DefinirCommandes()
        ' Alignment runs on handle creation as well as on resize, so the first layout is adjusted
        ' even if no resize follows.
        AddHandler barreRecherche.SizeChanged, Sub(sender, args) AlignerBarreRecherche()
        AddHandler commandes.SizeChanged, Sub(sender, args) AlignerCommandesSecondaires()
        AddHandler barreRecherche.HandleCreated, Sub(sender, args) AlignerBarreRecherche()
        AddHandler commandes.HandleCreated, Sub(sender, args) AlignerCommandesSecondaires()

        ' La grille principale garde la structure habituelle de l'application,
        ' mais les couleurs des en-têtes sont adaptées à l'onglet de factures.
        grille.Dock = DockStyle.Fill
        ' Cells cannot be edited by the user; any tick state changes only through
        ' BasculerFactureCochee.
        grille.ReadOnly = True
        grille.EditMode = DataGridViewEditMode.EditProgrammatically
        grille.AllowUserToAddRows = False
        grille.AllowUserToDeleteRows = False
        grille.MultiSelect = False
        grille.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grille.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        AgencementGrilles.Installer(grille, False)
        grille.RowHeadersVisible = False
        grille.BackgroundColor = Color.White
        grille.ColumnHeadersHeight = 44
        grille.EnableHeadersVisualStyles = False
        grille.ColumnHeadersDefaultCellStyle.BackColor = bleu
        grille.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        grille.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(241, 247, 253)
        ' Header clicks have a negative index and are ignored. Double-clicks in the "__ChoisirLot"
        ' column are also ignored, so ticking quickly does not open the record.
        AddHandler grille.CellDoubleClick, Sub(sender, args)
                                               If args.RowIndex >= 0 AndAlso args.ColumnIndex >= 0 AndAlso
                                                  grille.Columns(args.ColumnIndex).Name <> "__ChoisirLot" Then
                                                   OuvrirSelection()
                                               End If
                                           End Sub
        ' Ticking by mouse or keyboard is wired only on the "Toutes mes factures" screen.
        If rubrique.Titre = "Toutes mes factures" Then
            AddHandler grille.CellClick, Sub(sender, args)
                                             If args.RowIndex >= 0 AndAlso args.ColumnIndex >= 0 AndAlso
                                                grille.Columns(args.ColumnIndex).Name = "__ChoisirLot" Then
                                                 BasculerFactureCochee(args.RowIndex)
                                             End If
                                         End Sub
            AddHandler grille.KeyDown, Sub(sender, args)
                                           If args.KeyCode = Keys.Space AndAlso grille.CurrentCell IsNot Nothing AndAlso
                                              grille.CurrentCell.RowIndex >= 0 AndAlso
                                              grille.Columns(grille.CurrentCell.ColumnIndex).Name = "__ChoisirLot" Then
                                               BasculerFactureCochee(grille.CurrentCell.RowIndex)
                                               ' Marking the key as handled and suppressing it
                                               ' stops the grid from also applying its own Space
                                               ' handling.
                                               args.Handled = True
                                               args.SuppressKeyPress = True
                                           End If
                                       End Sub
        End If
        ' The indicators take row 2, which pushes the grid to row 3 and the summary to row 4.
        If avecPro Then
            indicateursPro = New IndicateursProfessionnels(indicateurs)
            indicateursPro.Installer(racine, 2)
        End If
        racine.Controls.Add(grille, 0, If(avecPro, 3, 2))

        bilan.Dock = DockStyle.Fill
        bilan.Font = New Font("Segoe UI", 10.0F, FontStyle.Bold)
        bilan.ForeColor = Color.FromArgb(21, 51, 96)
        bilan.TextAlign = ContentAlignment.MiddleLeft
        racine.Controls.Add(bilan, 0, If(avecPro, 4, 3))
    End Sub

    ''' <summary>
    ''' Returns four titles for each of eight screen titles, and Nothing for any other title.
    ''' Nothing removes the indicator row and shifts the grid and summary up by one.
    ''' </summary>
    Private Function TitresIndicateursPro() As String()
        Select Case rubrique.Titre
            Case "Toutes mes factures"
                Return {L("FACTURES VISIBLES", "VISIBLE BILLS"), L("ENCORE À PAYER", "STILL OUTSTANDING"),
                        L("SOLDÉES", "FULLY SETTLED"), L("ANNULÉES", "CANCELLED")}
            Case "Factures à payer"
                Return {L("FACTURES À PAYER", "BILLS TO PAY"), L("EN RETARD", "OVERDUE"),
                        L("DANS LES 30 JOURS", "DUE WITHIN 30 DAYS"), L("DÉJÀ PARTIELLES", "PARTLY PAID")}
            Case "Paiements effectués"
                Return {L("RÈGLEMENTS VISIBLES", "VISIBLE PAYMENTS"), L("AVEC REÇU", "WITH RECEIPT"),
                        L("SANS REÇU", "WITHOUT RECEIPT"), L("CE MOIS", "THIS MONTH")}
            Case "Paiements partiels"
                Return {L("FACTURES PARTIELLES", "PARTLY PAID BILLS"), L("EN RETARD", "OVERDUE"),
                        L("DANS LES 30 JOURS", "DUE WITHIN 30 DAYS"), L("SANS ÉCHÉANCE", "NO DUE DATE")}
            Case "Paiements réguliers"
                Return {L("RÈGLES VISIBLES", "VISIBLE RULES"), L("ACTIVES", "ACTIVE"),
                        L("INACTIVES", "INACTIVE"), L("AVEC CATÉGORIE", "WITH CATEGORY")}
            Case "Abonnements et contrats"
                Return {L("CONTRATS VISIBLES", "VISIBLE CONTRACTS"), L("CONTRATS RÉSILIÉS", "CANCELLED CONTRACTS"),
                        L("RENOUVELLEMENT 30 J", "RENEWAL IN 30 DAYS"), L("AVEC DOCUMENT", "WITH DOCUMENT")}
            Case "Remboursements et avoirs"
                Return {L("DOSSIERS VISIBLES", "VISIBLE RECORDS"), L("REÇUS OU APPLIQUÉS", "RECEIVED / APPLIED"),
                        L("EN ATTENTE", "PENDING"), L("PRÉVUS DANS 30 J", "EXPECTED IN 30 DAYS")}
            Case "Paiements contestés"
                Return {L("LITIGES VISIBLES", "VISIBLE DISPUTES"), L("OUVERTS", "OPEN"),
                        L("CLÔTURÉS", "CLOSED"), L("RÉPONSE EN RETARD", "REPLY OVERDUE")}
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Both ends are inclusive: a date of today or 30 days ahead counts, but 31 days ahead does
    ''' not. Past dates and the "no date" marker are excluded.
    ''' </summary>
    Private Shared Function DateProche(d As Date) As Boolean
        Return d <> Date.MinValue AndAlso d >= Date.Today AndAlso d <= Date.Today.AddDays(30)
    End Function

    ''' <summary>
    ''' Strictly before today, so an item due today is not yet late.
    ''' </summary>
    Private Shared Function DateEnRetard(d As Date) As Boolean
        Return d <> Date.MinValue AndAlso d < Date.Today
    End Function

    ''' <summary>
    ''' Matches on both year and month, so the same month of another year is excluded.
    ''' </summary>
    Private Shared Function DateCeMois(d As Date) As Boolean
        Return d <> Date.MinValue AndAlso d.Year = Date.Today.Year AndAlso d.Month = Date.Today.Month
    End Function

End Class
