' Lets the user load a Swiss QR bill from a file or from pasted text, validate it, and save it as
' an unpaid bill record in the local store; it writes records only and starts no payment.
' ChoisirFichier and CollerQr fill the inputs. LireQr reads the file through LecteurQrSuisse into
' the raw text box, then ControlerQr parses that text with DonneesQrSuisse.Lire, shows the decoded
' fields and enables the Create button. CreerFacture then checks the currency and looks for
' duplicates by fingerprint. It matches or creates a payee record and writes the bill. The
' informationQr field holds the last successful parse. It is reset to Nothing, with Create
' disabled, whenever the inputs change or a step fails, so Create works on the last data that
' passed ControlerQr.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Partial Public Class PanneauQrSuisse
    ''' <summary>
    ''' Store used to read, save and delete records; its Chemin also opens the BanqueLocale that
    ''' supplies accounts and currencies.
    ''' </summary>
    Private ReadOnly baseApp As BaseLocale
    ''' <summary>
    ''' Set once in the constructor and read by L and by every error handler to pick the language of
    ''' texts and messages.
    ''' </summary>
    Private ReadOnly enAnglais As Boolean
    ''' <summary>
    ''' Navigation callback that receives literal page names; those names must match what the host
    ''' expects.
    ''' </summary>
    Private ReadOnly naviguer As Action(Of String)
    Private ReadOnly couleurBleue As Color = Color.FromArgb(5, 118, 214)

    ''' <summary>
    ''' Last successfully parsed payload. Nothing means "not validated", and CreerFacture refuses to
    ''' run in that state.
    ''' </summary>
    Private informationQr As DonneesQrSuisse = Nothing

    ''' <summary>
    ''' Each UI string passes both its French and English forms, so the two translations stay side
    ''' by side at the call site.
    ''' </summary>
    Private Function L(fr As String, en As String) As String
        Return If(enAnglais, en, fr)
    End Function

    Public Sub New(baseSqlite As BaseLocale, codeLangue As String, naviguerPage As Action(Of String))
        MyBase.New()
        baseApp = baseSqlite
        ' The comparison is exact and case-sensitive: only "en" gives English, so "EN" or "en-GB"
        ' give French.
        enAnglais = (codeLangue = "en")
        naviguer = naviguerPage
        Dock = DockStyle.Fill
        BackColor = Color.White
        Font = New Font("Segoe UI", 10.0F)
        ' The UI must be built before ChargerComptes, because that method fills compteDebit and
        ' sets its SelectedIndex.
        ConstruireInterface()
        ChargerComptes()
    End Sub

    ''' <summary>
    ''' Width is the larger of largeur and the measured bold text width plus 45 px. For example,
    ''' largeur 160 with text measuring 140 px gives 185. Secondary buttons are white with blue
    ''' text; primary buttons are blue with white text.
    ''' </summary>
    Private Function Bouton(texte As String, evenement As EventHandler, Optional largeur As Integer = 190, Optional secondaire As Boolean = False) As Button
        Dim b As New Button()
        b.Text = texte
        b.Width = Math.Max(largeur, TextRenderer.MeasureText(texte, New Font("Segoe UI", 10.0F, FontStyle.Bold)).Width + 45)
        b.Height = 47
        b.Font = New Font("Segoe UI", 10.0F, FontStyle.Bold)
        b.TextAlign = ContentAlignment.MiddleCenter
        b.ForeColor = If(secondaire, couleurBleue, Color.White)
        b.BackColor = If(secondaire, Color.White, couleurBleue)
        b.FlatStyle = FlatStyle.Flat
        b.Margin = New Padding(0, 3, 10, 6)
        b.FlatAppearance.BorderColor = couleurBleue
        AddHandler b.Click, evenement
        Return b
    End Function

    Private Function Intitule(texte As String) As Label
        Return New Label() With {
            .Text = texte,
            .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(35, 50, 70),
            .AutoSize = True,
            .Margin = New Padding(0, 12, 5, 5)
        }
    End Function

    ''' <summary>
    ''' A scrolling panel hosts a single-column TableLayoutPanel that is docked at the top and grows
    ''' with its content, so the page scrolls once the content is taller than the panel. Rows 0 to
    ''' 12 are filled in order.
    ''' </summary>
    Private Sub ConstruireInterface()
        Dim defilement As New Panel() With {.Dock = DockStyle.Fill, .AutoScroll = True, .BackColor = Color.White}
        Controls.Add(defilement)

        Dim contenu As New TableLayoutPanel() With {
            .Dock = DockStyle.Top, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Padding = New Padding(22, 12, 22, 25), .ColumnCount = 1, .RowCount = 15
        }
        contenu.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        defilement.Controls.Add(contenu)

        contenu.Controls.Add(New Label() With {
            .Text = L("Lecture des QR-factures suisses", "Swiss QR bill reader"), .AutoSize = True,
            .Font = New Font("Segoe UI", 17.0F, FontStyle.Bold), .ForeColor = couleurBleue,
            .Margin = New Padding(0, 0, 0, 15)
        }, 0, 0)
        contenu.Controls.Add(New Label() With {
            .Text = L("1. Choisissez un fichier PDF, PNG/JPG ou TXT, ou collez les données du Swiss QR Code. 2. Lisez et vérifiez. 3. Créez la facture.",
                      "1. Select a PDF, PNG/JPG or TXT file or paste the Swiss QR Code payload. 2. Read and verify. 3. Create the bill."),
            .AutoSize = True, .MaximumSize = New Size(1060, 0), .Margin = New Padding(0, 0, 0, 10)
        }, 0, 1)

        Dim rangeeFichier As New FlowLayoutPanel() With {.AutoSize = True, .WrapContents = True, .Dock = DockStyle.Top}
        ' Read-only, so the path changes only through the file dialog or Effacer. LireQr reads a
        ' file only when this text is not blank.
        cheminFichier.ReadOnly = True
        cheminFichier.DefinirIndice(L("Aucun fichier sélectionné", "No file selected"))
        cheminFichier.Width = 510
        cheminFichier.Height = 40
        cheminFichier.Margin = New Padding(0, 5, 10, 5)
        rangeeFichier.Controls.Add(cheminFichier)
        rangeeFichier.Controls.Add(Bouton(L("Choisir un fichier", "Choose file"), AddressOf ChoisirFichier, 220, True))
        rangeeFichier.Controls.Add(Bouton(L("Lire le QR", "Read QR"), AddressOf LireQr, 160))
        contenu.Controls.Add(rangeeFichier, 0, 2)

        contenu.Controls.Add(Intitule(L("Données brutes du code QR (possibilité de coller depuis le presse-papiers)", "Raw QR data (you can paste from clipboard)")), 0, 3)
        saisieBrute.Multiline = True
        saisieBrute.ScrollBars = ScrollBars.Vertical
        saisieBrute.Width = 850
        saisieBrute.Height = 95
        saisieBrute.Font = New Font("Consolas", 9.5F)
        ' Any edit to the raw text drops the previous parse. This also fires when LireQr or
        ' CollerQr set the text, which is why Create stays disabled until ControlerQr succeeds
        ' again.
        AddHandler saisieBrute.TextChanged, Sub(sender As Object, args As EventArgs)
                                                informationQr = Nothing
                                                boutonCreer.Enabled = False
                                            End Sub
        contenu.Controls.Add(saisieBrute, 0, 4)

        Dim rangeeQr As New FlowLayoutPanel() With {.AutoSize = True, .WrapContents = True, .Dock = DockStyle.Top}
        rangeeQr.Controls.Add(Bouton(L("Coller le QR", "Paste QR"), AddressOf CollerQr, 190, True))
        rangeeQr.Controls.Add(Bouton(L("Vérifier les données", "Validate details"), AddressOf VerifierQr, 250, True))
        rangeeQr.Controls.Add(Bouton(L("Effacer", "Clear"), AddressOf Effacer, 150, True))
        contenu.Controls.Add(rangeeQr, 0, 5)

        contenu.Controls.Add(Intitule(L("Informations bancaires décodées", "Decoded bank details")), 0, 6)
        donneesAffichees.Multiline = True
        donneesAffichees.ReadOnly = True
        donneesAffichees.Width = 900
        donneesAffichees.Height = 155
        donneesAffichees.ScrollBars = ScrollBars.Vertical
        donneesAffichees.BackColor = Color.FromArgb(240, 247, 255)
        donneesAffichees.Font = New Font("Segoe UI", 10.0F)
        contenu.Controls.Add(donneesAffichees, 0, 7)

        Dim rangeeDonnees As New FlowLayoutPanel() With {.AutoSize = True, .WrapContents = True, .Dock = DockStyle.Top}
        rangeeDonnees.Controls.Add(Bouton(L("Mes comptes bancaires", "My bank accounts"), Sub() naviguer.Invoke("Mes comptes"), 245, True))
        rangeeDonnees.Controls.Add(Bouton(L("Bénéficiaires", "Beneficiaries"), Sub() naviguer.Invoke("Bénéficiaires"), 205, True))
        contenu.Controls.Add(rangeeDonnees, 0, 8)

        Dim rangeeCreation As New FlowLayoutPanel() With {.AutoSize = True, .WrapContents = True, .Dock = DockStyle.Top, .Margin = New Padding(0, 8, 0, 8)}
        rangeeCreation.Controls.Add(Intitule(L("Montant à payer", "Amount to pay")))
        ' Two decimals from 0 to 999999999.99. ControlerQr clamps a parsed amount to this Maximum
        ' before assigning it.
        montantFacture.DecimalPlaces = 2
        montantFacture.Minimum = 0D
        montantFacture.Maximum = 999999999.99D
        montantFacture.Width = 155
        montantFacture.Margin = New Padding(0, 6, 18, 4)
        rangeeCreation.Controls.Add(montantFacture)
        rangeeCreation.Controls.Add(Intitule(L("Date d'échéance", "Due date")))
        calendrier.Format = DateTimePickerFormat.Short
        ' Defaults to today. ControlerQr never sets it, so the due date always comes from the
        ' user.
        calendrier.Value = Date.Today
        calendrier.Width = 150
        calendrier.Margin = New Padding(0, 6, 18, 4)
        rangeeCreation.Controls.Add(calendrier)
        rangeeCreation.Controls.Add(Intitule(L("Mon compte à débiter", "My debit account")))
        ' DropDownList allows only listed items. CreerFacture casts SelectedItem to
        ' KeyValuePair(Of Long, String), so every item added must have that type.
        compteDebit.DropDownStyle = ComboBoxStyle.DropDownList
        compteDebit.Width = 275
        compteDebit.Margin = New Padding(0, 6, 0, 4)
        rangeeCreation.Controls.Add(compteDebit)
        contenu.Controls.Add(rangeeCreation, 0, 9)

        boutonCreer.Text = L("Créer une facture", "Create bill")
        boutonCreer.Enabled = False
        boutonCreer.Width = 270
        boutonCreer.Height = 48
        boutonCreer.TextAlign = ContentAlignment.MiddleCenter
        boutonCreer.BackColor = couleurBleue
        boutonCreer.ForeColor = Color.White
        boutonCreer.FlatStyle = FlatStyle.Flat
        boutonCreer.Font = New Font("Segoe UI", 10.5F, FontStyle.Bold)
        AddHandler boutonCreer.Click, AddressOf CreerFacture
        contenu.Controls.Add(boutonCreer, 0, 10)

        statut.AutoSize = True
        statut.MaximumSize = New Size(1000, 0)
        statut.ForeColor = Color.FromArgb(99, 67, 19)
        statut.Text = L("La lecture du QR ne paie aucune facture. Vérifiez le créancier et le montant sur le document original.",
                        "Reading a QR does not pay the bill. Check the creditor and amount against the original document.")
        statut.Margin = New Padding(0, 15, 0, 5)
        contenu.Controls.Add(statut, 0, 11)

        contenu.Controls.Add(New Label() With {
            .AutoSize = True, .MaximumSize = New Size(1000, 0),
            .Text = L("Où renseigner la banque ? Revenus et comptes → Mes comptes : VOS comptes et IBAN. Factures et paiements → Bénéficiaires : IBAN/QR-IBAN des destinataires. La date d'échéance n'est pas codée dans le Swiss QR Code.",
                      "Where to enter bank details? Income and accounts → My accounts: YOUR bank accounts and IBAN. Bills and payments → Beneficiaries: recipient IBAN/QR-IBAN. The due date is not encoded in the Swiss QR Code."),
            .ForeColor = Color.FromArgb(59, 77, 93),
            .Margin = New Padding(0, 8, 0, 12)
        }, 0, 12)
    End Sub

    ''' <summary>
    ''' The first item uses key 0 as a "choose later" marker. CreerFacture skips the currency check
    ''' for it and stores an empty account name. The accounts from ListeComptes(True) are added as
    ''' they are and shown through their Value. This runs only from the constructor, so accounts
    ''' created later appear only in a new panel.
    ''' </summary>
    Private Sub ChargerComptes()
        compteDebit.Items.Clear()
        compteDebit.Items.Add(New KeyValuePair(Of Long, String)(0, L("À choisir plus tard", "Choose later")))
        Using banque As New BanqueLocale(baseApp.Chemin)
            For Each compte In banque.ListeComptes(True)
                compteDebit.Items.Add(compte)
            Next
        End Using
        compteDebit.DisplayMember = "Value"
        compteDebit.ValueMember = "Key"
        compteDebit.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' On OK the old parse, the Create button and the decoded view are reset. The raw text is kept
    ''' until LireQr overwrites it with the file content. Cancel changes nothing.
    ''' </summary>
    Private Sub ChoisirFichier(sender As Object, args As EventArgs)
        Using fenetre As New OpenFileDialog() With {
            .Title = L("Choisir la QR-facture suisse", "Choose Swiss QR bill"),
            .Filter = "PDF / Image / TXT|*.pdf;*.png;*.jpg;*.jpeg;*.bmp;*.tif;*.tiff;*.txt|" & L("Tous les fichiers", "All files") & "|*.*"
        }
            If fenetre.ShowDialog(FindForm()) = DialogResult.OK Then
                cheminFichier.Text = fenetre.FileName
                informationQr = Nothing
                boutonCreer.Enabled = False
                donneesAffichees.Clear()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' A clipboard without text leaves everything unchanged. Setting the raw text also triggers the
    ''' TextChanged reset.
    ''' </summary>
    Private Sub CollerQr(sender As Object, args As EventArgs)
        If Clipboard.ContainsText() Then
            saisieBrute.Text = Clipboard.GetText()
            informationQr = Nothing
            boutonCreer.Enabled = False
            statut.Text = L("Texte collé : cliquez « Vérifier les données ».", "Text pasted: click Validate details.")
        End If
    End Sub

    ''' <summary>
    ''' With a path, the file content replaces the raw text and is then parsed. With no path,
    ''' whatever is already in the raw box is parsed, so this button also works for pasted text.
    ''' </summary>
    Private Sub LireQr(sender As Object, args As EventArgs)
        Try
            If Not String.IsNullOrWhiteSpace(cheminFichier.Text) Then
                Dim contenu = LecteurQrSuisse.LireFichier(cheminFichier.Text)
                ' An empty or blank result from the reader counts as "no QR found" and goes to the
                ' shared error handling below.
                If String.IsNullOrWhiteSpace(contenu) Then
                    Throw New InvalidDataException(L("Aucun Swiss QR Code lisible dans ce fichier. Essayez une image plus nette.",
                                                     "No readable Swiss QR Code in this file. Try a clearer image."))
                End If
                saisieBrute.Text = contenu
            End If
            ControlerQr()
        Catch ex As Exception
            ' Any failure clears the parse and disables Create. The message is shown both in the
            ' status line and in a dialog, passed through Traductions().T when English is active.
            informationQr = Nothing
            boutonCreer.Enabled = False
            statut.Text = If(enAnglais, New Traductions().T(ex.Message, "en"), ex.Message)
            MessageBox.Show(FindForm(), If(enAnglais, New Traductions().T(ex.Message, "en"), ex.Message), L("Lecture de QR-facture", "QR bill reading"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Same as LireQr without the file step: it parses only the current raw text.
    ''' </summary>
    Private Sub VerifierQr(sender As Object, args As EventArgs)
        Try
            ControlerQr()
        Catch ex As Exception
            informationQr = Nothing
            boutonCreer.Enabled = False
            statut.Text = If(enAnglais, New Traductions().T(ex.Message, "en"), ex.Message)
            MessageBox.Show(FindForm(), If(enAnglais, New Traductions().T(ex.Message, "en"), ex.Message), L("Contrôle du QR", "QR validation"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' If Lire throws, informationQr is not assigned, and the caller's Catch sets it to Nothing.
    ''' Create is enabled only after the amount and the display have both been set.
    ''' </summary>
    Private Sub ControlerQr()
        informationQr = DonneesQrSuisse.Lire(saisieBrute.Text)
        ' Clamping keeps the NumericUpDown within range; for example, a parsed 1500000000 is shown
        ' as 999999999.99. A zero amount stays 0, and CreerFacture then requires the user to type
        ' a positive amount.
        montantFacture.Value = Math.Min(montantFacture.Maximum, informationQr.Montant)
        ' Address parts are joined with single spaces, so an empty part leaves a double space in
        ' the display.
        donneesAffichees.Text =
            L("Créancier : ", "Creditor: ") & informationQr.Creancier & Environment.NewLine &
            L("Adresse : ", "Address: ") & String.Join(" ", New String() {informationQr.Rue, informationQr.NumeroRue, informationQr.CodePostal, informationQr.Ville, informationQr.Pays}) & Environment.NewLine &
            L("IBAN du créancier : ", "Creditor IBAN: ") & informationQr.Iban & Environment.NewLine &
            L("Montant : ", "Amount: ") & informationQr.Montant.ToString("N2", Globalization.CultureInfo.CurrentCulture) & " " & informationQr.Devise & Environment.NewLine &
            L("Référence : ", "Reference: ") & informationQr.TypeReference & " " & informationQr.ReferencePaiement & Environment.NewLine &
            L("Message : ", "Message: ") & informationQr.Message
        boutonCreer.Enabled = True
        statut.Text = L("Swiss QR Code valide. Vérifiez les coordonnées bancaires sur la facture originale avant de créer la fiche.",
                        "Valid Swiss QR Code. Verify bank details against the original bill before saving.")
    End Sub

    ''' <summary>
    ''' Full reset. Index 0 puts the debit choice back on "choose later".
    ''' </summary>
    Private Sub Effacer(sender As Object, args As EventArgs)
        informationQr = Nothing
        boutonCreer.Enabled = False
        cheminFichier.Clear()
        saisieBrute.Clear()
        donneesAffichees.Clear()
        montantFacture.Value = 0D
        compteDebit.SelectedIndex = 0
        statut.Text = L("Prêt pour une nouvelle QR-facture.", "Ready for a new QR bill.")
    End Sub

    ''' <summary>
    ''' Runs in this order: preconditions, currency check, duplicate check, confirmation, payee
    ''' match or creation, then the save with rollback. Any exception ends in the single Catch
    ''' below. A "No" answer returns without writing anything.
    ''' </summary>
    Private Sub CreerFacture(sender As Object, args As EventArgs)
        Try
            If informationQr Is Nothing Then Throw New InvalidOperationException(L("Lisez et vérifiez d'abord le QR.", "Read and validate the QR first."))
            ' The user-editable amount is checked and saved, not the amount decoded from the QR.
            If montantFacture.Value <= 0D Then Throw New InvalidOperationException(L("Saisissez un montant strictement positif.", "Enter an amount greater than zero."))
            If compteDebit.SelectedItem Is Nothing Then Throw New InvalidOperationException(L("Choisissez un compte ou l'option « À choisir plus tard ».", "Select an account or the 'Choose later' option."))
            Dim choixCompte = DirectCast(compteDebit.SelectedItem, KeyValuePair(Of Long, String))

            ' Key 0 ("choose later") skips the check. Otherwise the account currency must equal
            ' the QR currency as an exact string.
            If choixCompte.Key <> 0 Then
                Using banque As New BanqueLocale(baseApp.Chemin)
                    If banque.DeviseCompte(choixCompte.Key) <> informationQr.Devise Then
                        Throw New InvalidOperationException(L("La devise du compte choisi ne correspond pas à celle de la QR-facture.", "Selected account currency does not match the QR bill."))
                    End If
                End Using
            End If

            ' The amount is formatted with InvariantCulture F2 so the culture cannot change the
            ' hash; for example, 1234.5 becomes "1234.50". Because the edited amount is used, the
            ' same QR saved with a different amount gives a different fingerprint. The creditor
            ' name and the dates are not part of the fingerprint.
            Dim contenuSignature = informationQr.Iban & "|" & informationQr.TypeReference & "|" & informationQr.ReferencePaiement & "|" & montantFacture.Value.ToString("F2", Globalization.CultureInfo.InvariantCulture) & "|" & informationQr.Message
            ' SHA-256 of the UTF-8 bytes, written as uppercase hex without dashes: 64 characters.
            Dim empreinte = BitConverter.ToString(SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(contenuSignature))).Replace("-", "")
            ' Scans every existing bill; records without the fingerprint key are ignored.
            For Each existante In baseApp.Lire("Toutes mes factures")
                Dim valeur As String = Nothing
                If existante.Valeurs.TryGetValue("Empreinte Swiss QR", valeur) AndAlso valeur = empreinte Then Throw New InvalidOperationException(L("Cette QR-facture a déjà été importée dans Toutes mes factures.", "This QR bill has already been imported."))
            Next

            ' An empty QR message falls back to a fixed bill title.
            Dim libelleFacture = If(String.IsNullOrWhiteSpace(informationQr.Message), L("QR-facture suisse", "Swiss QR bill"), informationQr.Message)
            ' Formatted with fr-CH group and decimal separators both for storage and for the
            ' confirmation text.
            Dim montantPourSauvegarde = montantFacture.Value.ToString("N2", Globalization.CultureInfo.GetCultureInfo("fr-CH"))
            ' Keys are case-insensitive, so the later valeurs("Catégorie") assignment overwrites
            ' "Autres". Without a payment reference, the bill number becomes "QR-" plus the first
            ' 12 hex characters of the fingerprint. The due-date key is spelled with a typographic
            ' apostrophe. Dates use "dd.MM.yyyy", where the dots are literal.
            Dim valeurs As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                {"Bénéficiaire", informationQr.Creancier},
                {"Objet", libelleFacture},
                {"Numéro de facture", If(informationQr.ReferencePaiement.Length > 0, informationQr.ReferencePaiement, "QR-" & empreinte.Substring(0, 12))},
                {"Catégorie", "Autres"},
                {"Montant (CHF)", montantPourSauvegarde},
                {"Devise", informationQr.Devise},
                {"Date de facture", Date.Today.ToString("dd.MM.yyyy")},
                {"Date d’échéance", calendrier.Value.ToString("dd.MM.yyyy")},
                {"Date prévue", calendrier.Value.ToString("dd.MM.yyyy")},
                {"Compte à débiter", If(choixCompte.Key = 0, "", choixCompte.Value)},
                {"Référence de paiement", informationQr.ReferencePaiement},
                {"Statut", "À payer"},
                {"Document joint", cheminFichier.Text},
                {"IBAN du bénéficiaire", informationQr.Iban},
                {"Type référence Swiss QR", informationQr.TypeReference},
                {"Empreinte Swiss QR", empreinte},
                {"Notes", L("Import Swiss QR vérifié ; paiement bancaire non exécuté. IBAN créancier : ", "Validated Swiss QR import; no bank payment initiated. Creditor IBAN: ") & informationQr.Iban & " | " & informationQr.InformationFacture}
            }
            ' Nothing has been written yet, so "No" leaves the store untouched.
            If MessageBox.Show(FindForm(), L("Créer une facture À PAYER pour ", "Create an UNPAID bill for ") & informationQr.Creancier & " — " & montantPourSauvegarde & " " & informationQr.Devise & " ?" & Environment.NewLine & L("Aucun transfert bancaire ne sera effectué.", "No bank transfer will be initiated."), "Paiements Pro", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
            Dim candidats As New List(Of FicheLocale)
            ' A payee matches when its trimmed name equals the trimmed creditor name, ignoring
            ' case. More than one match aborts the import.
            For Each beneficiaire In baseApp.Lire("Bénéficiaires")
                Dim nomBeneficiaire As String = ""
                If beneficiaire.Valeurs.TryGetValue("Nom du bénéficiaire", nomBeneficiaire) AndAlso String.Equals(nomBeneficiaire.Trim(), informationQr.Creancier.Trim(), StringComparison.OrdinalIgnoreCase) Then
                    candidats.Add(beneficiaire)
                End If
            Next
            If candidats.Count > 1 Then Throw New InvalidOperationException(L("Plusieurs bénéficiaires portent ce nom. Vérifiez-les dans Bénéficiaires avant l'import.", "Several payees share this name. Review them in Payees before importing."))
            Dim idBeneficiaire As Long = 0
            Dim creerBeneficiaire = candidats.Count = 0
            If Not creerBeneficiaire Then
                Dim reference = candidats(0)
                Dim ibanReference As String = ""
                ' The stored IBAN is uppercased and stripped of whitespace before comparison; for
                ' example, "ch12 3456" becomes "CH123456". It is compared ordinally with the QR
                ' IBAN as decoded. An empty stored IBAN skips the check.
                If reference.Valeurs.ContainsKey("IBAN") Then ibanReference = reference.Valeurs("IBAN")
                Dim ibanNormalise = New String(ibanReference.ToUpperInvariant().Where(Function(c) Not Char.IsWhiteSpace(c)).ToArray())
                If ibanNormalise.Length > 0 AndAlso Not String.Equals(ibanNormalise, informationQr.Iban, StringComparison.Ordinal) Then Throw New InvalidOperationException(L("Attention : l'IBAN du QR diffère de celui du bénéficiaire enregistré. Vérifiez la facture auprès du créancier avant de continuer.", "Warning: the QR IBAN differs from the saved payee IBAN. Verify the bill with the creditor before proceeding."))
                idBeneficiaire = reference.Id
                Dim categorieBeneficiaire As String = ""
                ' A non-blank category on the matched payee replaces the default "Autres" on the
                ' bill.
                If reference.Valeurs.TryGetValue("Catégorie", categorieBeneficiaire) AndAlso categorieBeneficiaire.Trim().Length > 0 Then valeurs("Catégorie") = categorieBeneficiaire.Trim()
            End If
            ' Asked only when no payee matched. "No" returns before any record is written.
            If creerBeneficiaire AndAlso MessageBox.Show(FindForm(), L("Ce créancier ne figure pas dans Bénéficiaires. Créer une fiche liée avec le nom, l'adresse et l'IBAN décodés ?", "This creditor is not in Payees. Create a linked record with the decoded name, address and IBAN?"), "Paiements Pro", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
            Dim idBeneficiaireCree As Long = 0
            ' If the bill save fails after a payee was created here, that payee is deleted so the
            ' failed import leaves no orphan. Errors from the delete are swallowed so the original
            ' exception is rethrown.
            Try
                If creerBeneficiaire Then
                    Dim valeursBeneficiaire As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                        {"Nom du bénéficiaire", informationQr.Creancier},
                        {"Type (personne/entreprise)", "Entreprise"},
                        {"Adresse", (informationQr.Rue & " " & informationQr.NumeroRue).Trim()},
                        {"Code postal", informationQr.CodePostal},
                        {"Ville", informationQr.Ville},
                        {"Pays", informationQr.Pays},
                        {"IBAN", informationQr.Iban},
                        {"Catégorie", "Autres"},
                        {"Notes", "Créé depuis une QR-facture suisse vérifiée ; contrôler l'IBAN sur l'original."}
                    }
                    ' Called with id 0, and the returned value is kept as the new payee's id for
                    ' linking the bill.
                    idBeneficiaireCree = baseApp.Enregistrer("Bénéficiaires", valeursBeneficiaire, 0)
                    idBeneficiaire = idBeneficiaireCree
                End If
                ' Links the bill to either the matched or the newly created payee, as an
                ' invariant-culture number string.
                valeurs("Bénéficiaire ID") = idBeneficiaire.ToString(Globalization.CultureInfo.InvariantCulture)
                baseApp.Enregistrer("Toutes mes factures", valeurs, 0)
            Catch
                If idBeneficiaireCree <> 0 Then
                    Try
                        baseApp.Supprimer("Bénéficiaires", idBeneficiaireCree)
                    Catch
                    End Try
                End If
                Throw
            End Try
            ' Create is disabled but informationQr is kept. A repeat import needs another
            ' validation and would then hit the fingerprint check.
            boutonCreer.Enabled = False
            statut.Text = L("Facture créée dans Toutes mes factures. Vérifiez ensuite son statut et son échéance.", "Bill created under All bills. Check its status and due date next.")
            If MessageBox.Show(FindForm(), L("Facture enregistrée. Ouvrir Toutes mes factures ?", "Bill saved. Open All bills?"), "Paiements Pro", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then naviguer.Invoke("Toutes mes factures")
        Catch ex As Exception
            ' Inputs are left as they were, so the user can correct them and retry. The message
            ' follows the same translation path as the other handlers.
            MessageBox.Show(FindForm(), If(enAnglais, New Traductions().T(ex.Message, "en"), ex.Message), L("Impossible de créer la facture", "Cannot create bill"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
