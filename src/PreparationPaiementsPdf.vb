' Collects the invoices that still have an amount left to pay. It shows them in a modal window,
' either one invoice picked in advance or every invoice due in a chosen month, and writes PDF
' summaries for manual entry in e-banking without sending any payment. Factures turns store
' records into Ordre values, filling a missing IBAN, reference or address from the matching
' beneficiary record and taking the amount due from BanqueLocale. Ouvrir builds the grid and
' buttons, whose closures share listeFactures and the visibles list. A batch produces a
' five-column summary and a fifteen-column detailed file through PdfCellule and PdfBoite, which
' fill page streams that EcrirePdf assembles. Afterwards a timestamped copy is placed in a history
' folder and an archive record is saved to the store.
Imports System.Globalization
Imports System.IO
Imports System.Text

''' <summary>
''' Prépare, sans envoyer le moindre ordre, un PDF récapitulatif contenant les
''' mêmes informations qu’un QR-facture pour saisie manuelle dans l’e-banking.
''' </summary>
Public NotInheritable Class PreparationPaiementsPdf

    ''' <summary>
    ''' The private constructor stops anyone from creating an instance, since every member is
    ''' Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' One outstanding invoice, flattened from the invoice record and its beneficiary record.
    ''' Montant is the amount still due, not the invoice total.
    ''' </summary>
    Private NotInheritable Class Ordre
        Public Property Source As String = ""
        ''' <summary>
        ''' Together with Source, this identifies the record. The two are joined as "Source:Id" or
        ''' "Source#Id" wherever an invoice needs a key.
        ''' </summary>
        Public Property Identifiant As Long
        Public Property Beneficiaire As String = ""
        Public Property Adresse As String = ""
        Public Property Iban As String = ""
        Public Property Reference As String = ""
        Public Property Objet As String = ""
        Public Property Numero As String = ""
        Public Property Compte As String = ""
        ''' <summary>
        ''' This is the remaining amount returned by BanqueLocale.ResteFiche. Factures only creates
        ''' an Ordre when this value is above zero.
        ''' </summary>
        Public Property Montant As Decimal
        ''' <summary>
        ''' This holds Nothing (Date.MinValue) when no due date could be parsed. DateAffiche then
        ''' shows "-", and the month filter never matches the invoice.
        ''' </summary>
        Public Property Echeance As Date
        ''' <summary>
        ''' Defaults to "CHF" when the record has no currency. Batch creation refuses any other
        ''' value.
        ''' </summary>
        Public Property Devise As String = "CHF"
        Public Property MontantInitial As Decimal
        ''' <summary>
        ''' Kept as the raw text of the record, with no parsing, because it is only printed in the
        ''' detailed PDF.
        ''' </summary>
        Public Property DateEmission As String = ""
        Public Property Categorie As String = ""
        Public Property DocumentJoint As String = ""
        Public Property Notes As String = ""
    End Class

    ''' <summary>
    ''' Returns the first non-blank value among the given field names, trimmed, so the order of the
    ''' names sets the priority. It returns "" when the dictionary is Nothing or every name is
    ''' missing or blank. Key matching follows the comparer of the dictionary that is passed in.
    ''' </summary>
    Private Shared Function Champ(valeurs As Dictionary(Of String, String), ParamArray noms() As String) As String
        If valeurs Is Nothing Then Return ""
        For Each nom In noms
            Dim texte As String = Nothing
            If valeurs.TryGetValue(nom, texte) AndAlso Not String.IsNullOrWhiteSpace(texte) Then Return texte.Trim()
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Tries fr-CH, then the current culture, then the invariant culture, and keeps the date part
    ''' of the first successful parse. It returns Nothing when all three fail, which also covers an
    ''' empty string.
    ''' </summary>
    Private Shared Function DateFacture(texte As String) As Date
        Dim resultat As Date
        For Each culture In {CultureInfo.GetCultureInfo("fr-CH"), CultureInfo.CurrentCulture, CultureInfo.InvariantCulture}
            If Date.TryParse(texte, culture, DateTimeStyles.None, resultat) Then Return resultat.Date
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the same three-culture order as DateFacture, so a string that more than one culture
    ''' accepts is read with fr-CH rules. Unparsable text gives 0, and Factures then skips the
    ''' invoice.
    ''' </summary>
    Private Shared Function Montant(texte As String) As Decimal
        Dim valeur As Decimal
        If Decimal.TryParse(texte, NumberStyles.Number, CultureInfo.GetCultureInfo("fr-CH"), valeur) Then Return valeur
        If Decimal.TryParse(texte, NumberStyles.Number, CultureInfo.CurrentCulture, valeur) Then Return valeur
        If Decimal.TryParse(texte, NumberStyles.Number, CultureInfo.InvariantCulture, valeur) Then Return valeur
        Return 0D
    End Function

    ''' <summary>
    ''' FormKC folds compatibility characters, such as full-width digits, into their plain forms
    ''' before the cleanup. For example "iban - ab12 3456" becomes "AB123456", while "IBANK12" keeps
    ''' its first four letters because a letter follows the word.
    ''' </summary>
    Private Shared Function NettoyerIban(texteIban As String) As String
        ' On retire le préfixe "IBAN" seulement s'il est réellement isolé,
        ' jamais s'il fait partie d'un mot.
        Dim valeur As String = (If(texteIban, "")).Normalize(NormalizationForm.FormKC).Trim()
        ' The length must be above 4 so that valeur(4) exists. Text that is exactly "IBAN" is then
        ' kept and filtered to "IBAN".
        If valeur.Length > 4 AndAlso valeur.StartsWith("IBAN", StringComparison.OrdinalIgnoreCase) Then
            Dim apresMot As Char = valeur(4)
            If Char.IsWhiteSpace(apresMot) OrElse apresMot = ":"c OrElse apresMot = "-"c Then
                ' After the word, the spaces and any leading colons or hyphens are removed, so
                ' "IBAN:-CH.." and "IBAN - CH.." both come out starting with the country code.
                valeur = valeur.Substring(4).Trim().TrimStart(":"c, "-"c).Trim()
            End If
        End If
        Dim valeurMajuscule As String = valeur.ToUpperInvariant()
        ' Only letters and digits remain, so spaces and punctuation inside the number disappear.
        ' Non-ASCII letters survive this step, but IbanValide rejects them.
        Return New String(valeurMajuscule.Where(Function(c) Char.IsLetterOrDigit(c)).ToArray())
    End Function

    ''' <summary>
    ''' Cleans the text the same way as the stored value, then applies the length rules and the ISO
    ''' 13616 mod-97 check. An empty or blank input fails the length test and returns False.
    ''' </summary>
    Private Shared Function IbanValide(iban As String) As Boolean
        Dim valeur As String = NettoyerIban(iban)
        ' 15 to 34 characters is the general range accepted here. Swiss and Liechtenstein numbers
        ' must be exactly 21, so a 22-character value starting with "CH" is rejected.
        If valeur.Length < 15 OrElse valeur.Length > 34 Then Return False
        If valeur.StartsWith("CH", StringComparison.Ordinal) AndAlso valeur.Length <> 21 Then Return False
        If valeur.StartsWith("LI", StringComparison.Ordinal) AndAlso valeur.Length <> 21 Then Return False
        If Not valeur.All(Function(c) c >= "0"c AndAlso c <= "9"c OrElse c >= "A"c AndAlso c <= "Z"c) Then Return False

        ' Moves the country code and check digits to the end, as the mod-97 check requires. For
        ' example "AB12CDEF..." becomes "CDEF...AB12".
        Dim permute As String = valeur.Substring(4) & valeur.Substring(0, 4)
        Dim reste As Integer = 0
        For Each caractere In permute
            Dim chiffres As String
            If Char.IsDigit(caractere) Then
                chiffres = caractere.ToString()
            Else
                ' Each letter becomes two digits, A as "10" up to Z as "35", so "C" adds "12" to
                ' the digit stream.
                chiffres = (AscW(caractere) - AscW("A"c) + 10).ToString(CultureInfo.InvariantCulture)
            End If
            For Each chiffre In chiffres
                ' The remainder is reduced after every digit, so it stays below 97 and reste*10+9
                ' always fits in an Integer. This avoids building the 30-plus digit number.
                reste = (reste * 10 + AscW(chiffre) - AscW("0"c)) Mod 97
            Next
        Next
        ' A valid IBAN leaves a remainder of exactly 1. Any other remainder means the check digits
        ' do not match the rest.
        Return reste = 1
    End Function

    ''' <summary>
    ''' Reads three invoice modules and keeps each record that is not cancelled, has a positive
    ''' parsed amount and still has something left to pay. Results are sorted by due date, then by
    ''' beneficiary name, so undated invoices (Date.MinValue) come first.
    ''' </summary>
    Private Shared Function Factures(depot As BaseLocale) As List(Of Ordre)
        Dim resultat As New List(Of Ordre)()
        ' The beneficiary list is read once and searched for every invoice, rather than read again
        ' inside the loop.
        Dim beneficiaires As List(Of FicheLocale) = depot.Lire("Bénéficiaires")
        ' A single BanqueLocale, opened on the same store path, serves every ResteFiche call and
        ' is disposed when the loop ends.
        Using banque As New BanqueLocale(depot.Chemin)
            For Each nomModule In {"Toutes mes factures", "Ajouter une facture", "Factures à payer"}
                For Each fiche In depot.Lire(nomModule)
                    Dim valeurs As Dictionary(Of String, String) = fiche.Valeurs
                    ' The status check ignores case, so "annulé" is excluded too. Any other
                    ' status, including a blank one, goes on to the amount checks.
                    If String.Equals(Champ(valeurs, "Statut"), "Annulé", StringComparison.OrdinalIgnoreCase) Then Continue For

                    ' La préparation ne produit aucun ordre bancaire : elle fournit
                    ' l’information à contrôler/saisir.
                    Dim montantInitial As Decimal = Montant(Champ(valeurs, "Montant (CHF)", "Montant"))
                    ' A missing or unparsable amount parses to 0 and drops the invoice before the
                    ' bank lookup.
                    If montantInitial <= 0D Then Continue For
                    ' The amount due comes from the payment side, not from the invoice field. An
                    ' invoice already fully paid, with a remainder of 0 or less, is skipped.
                    Dim reste As Decimal = banque.ResteFiche(nomModule, fiche.Id)
                    If reste <= 0D Then Continue For

                    Dim beneficiaire As String = Champ(valeurs, "Bénéficiaire")
                    ' Matches on the exact beneficiary name, ignoring case, and takes the first
                    ' match. A blank invoice beneficiary can only match a beneficiary record whose
                    ' name is also blank.
                    Dim infosBeneficiaire As FicheLocale = beneficiaires.FirstOrDefault(Function(b) String.Equals(Champ(b.Valeurs, "Nom du bénéficiaire"), beneficiaire, StringComparison.OrdinalIgnoreCase))
                    ' Without a beneficiary record, an empty dictionary stands in, so every
                    ' Champ(contact, ...) call below returns "".
                    Dim contact As Dictionary(Of String, String) = If(infosBeneficiaire Is Nothing, New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase), infosBeneficiaire.Valeurs)

                    Dim reference As String = Champ(valeurs, "Référence de paiement", "Référence QR", "Numéro de référence")
                    ' The invoice's own reference fields win. The beneficiary's usual reference is
                    ' used only when all three are blank.
                    If reference.Length = 0 Then reference = Champ(contact, "Référence habituelle")
                    Dim iban As String = Champ(valeurs, "IBAN", "IBAN bénéficiaire")
                    ' The beneficiary IBAN is a fallback only. Whichever value is kept is cleaned
                    ' with NettoyerIban but not validated here; validation happens in the grid
                    ' warning and at PDF creation.
                    If iban.Length = 0 Then iban = Champ(contact, "IBAN")

                    ' The address joins only the non-empty parts with single spaces, so a record
                    ' with just a city gives the city alone, with no stray separators.
                    resultat.Add(New Ordre With {
                        .Source = nomModule,
                        .Identifiant = fiche.Id,
                        .Beneficiaire = beneficiaire,
                        .Adresse = String.Join(" ", {Champ(contact, "Adresse"), Champ(contact, "Code postal"), Champ(contact, "Ville"), Champ(contact, "Pays")}.Where(Function(part) part.Length > 0)),
                        .Iban = NettoyerIban(iban),
                        .Reference = reference,
                        .Objet = Champ(valeurs, "Objet"),
                        .Numero = Champ(valeurs, "Numéro de facture"),
                        .Compte = Champ(valeurs, "Compte à débiter", "Compte bancaire"),
                        .Montant = reste,
                        .Echeance = DateFacture(Champ(valeurs, "Date d’échéance", "Date limite")),
                        .Devise = If(Champ(valeurs, "Devise").Length = 0, "CHF", Champ(valeurs, "Devise")),
                        .MontantInitial = montantInitial,
                        .DateEmission = Champ(valeurs, "Date de facture"),
                        .Categorie = Champ(valeurs, "Catégorie"),
                        .DocumentJoint = Champ(valeurs, "Document joint"),
                        .Notes = Champ(valeurs, "Notes")
                    })
                Next
            Next
        End Using
        Return resultat.OrderBy(Function(x) x.Echeance).ThenBy(Function(x) x.Beneficiaire).ToList()
    End Function

    ''' <summary>
    ''' Builds a file name from the first selected invoice. It uses the number, or else the subject,
    ''' or else the beneficiary, then appends a suffix based on the count and the month as yyyy_MM.
    ''' </summary>
    Private Shared Function NomBasePreparation(selection As List(Of Ordre), mois As Date) As String
        Dim source As Ordre = selection(0)
        Dim element As String = If(Not String.IsNullOrWhiteSpace(source.Numero), source.Numero,
                                   If(Not String.IsNullOrWhiteSpace(source.Objet), source.Objet, source.Beneficiaire))
        Dim caracteresInterdits As Char() = Path.GetInvalidFileNameChars()
        Dim construction As New StringBuilder()
        For Each valeur In element.Trim()
            ' Invalid file-name characters and control characters become "_". Characters matching
            ' no branch, such as "°", are dropped, so "Facture n° 12" becomes "Facture_n_12".
            If caracteresInterdits.Contains(valeur) OrElse Char.IsControl(valeur) Then
                construction.Append("_"c)
            ElseIf Char.IsLetterOrDigit(valeur) OrElse valeur = "-"c OrElse valeur = "_"c Then
                construction.Append(valeur)
            ElseIf Char.IsWhiteSpace(valeur) OrElse valeur = "."c Then
                construction.Append("_"c)
            End If
        Next
        ' Underscores at either end are removed. When nothing usable is left, for example for a
        ' blank or symbol-only value, the name falls back to "Facture".
        Dim elementPropre As String = construction.ToString().Trim("_"c)
        If elementPropre.Length = 0 Then elementPropre = "Facture"
        ' The name is cut to 45 characters, then any underscore the cut left at the end is
        ' trimmed.
        If elementPropre.Length > 45 Then elementPropre = elementPropre.Substring(0, 45).TrimEnd("_"c)
        Dim moisNom As String = mois.ToString("yyyy_MM", CultureInfo.InvariantCulture)
        ' One invoice gives "Paiement_<element>_<yyyy_MM>". Three invoices give
        ' "Paiements_<element>_et_2_autres_<yyyy_MM>".
        If selection.Count = 1 Then Return "Paiement_" & elementPropre & "_" & moisNom
        Return "Paiements_" & elementPropre & "_et_" & (selection.Count - 1).ToString(CultureInfo.InvariantCulture) & "_autres_" & moisNom
    End Function

    ''' <summary>
    ''' Takes the chosen file name without its extension and removes one trailing "_Ebanking" or
    ''' "_Complet", ignoring case. This gives the shared root of the pair of output files.
    ''' </summary>
    Private Shared Function RacineNomPdf(chemin As String) As String
        Dim resultat As String = Path.GetFileNameWithoutExtension(chemin)
        For Each suffixe In {"_Ebanking", "_Complet"}
            If resultat.EndsWith(suffixe, StringComparison.OrdinalIgnoreCase) Then
                resultat = resultat.Substring(0, resultat.Length - suffixe.Length)
                ' Only the first suffix that matches is removed, so "X_Complet_Ebanking" becomes
                ' "X_Complet".
                Exit For
            End If
        Next
        ' A name made only of the suffix, such as "_Ebanking.pdf", leaves an empty root, and
        ' "Paiements" is used instead.
        If resultat.Length = 0 Then resultat = "Paiements"
        Return resultat
    End Function

    ''' <summary>
    ''' Formats with two decimals and fr-CH group separators, for both the grid and the PDFs.
    ''' </summary>
    Private Shared Function MontantAffiche(valeur As Decimal) As String
        Return valeur.ToString("N2", CultureInfo.GetCultureInfo("fr-CH"))
    End Function

    Private Shared Function DateAffiche(valeur As Date) As String
        ' Comparing with Nothing catches dates that failed to parse, which are shown as "-" rather
        ' than as the minimum date.
        Return If(valeur <> Nothing, valeur.ToString("dd.MM.yyyy", CultureInfo.InvariantCulture), "-")
    End Function

    Private Shared Function Traduire(anglais As Boolean, fr As String, en As String) As String
        Return If(anglais, en, fr)
    End Function

    ''' <summary>
    ''' Creates a styled action button whose width grows with the label. Any exception thrown by the
    ''' action is shown as an error box, so validation failures in creer reach the user this way.
    ''' </summary>
    Private Shared Function Bouton(texte As String, traitement As Action) As Button
        Dim b As New Button()
        b.Text = texte
        b.Height = 44
        ' The label is measured in the bold font, with 32 pixels of padding, and the button is
        ' never narrower than 150.
        b.Width = Math.Max(150, TextRenderer.MeasureText(texte, New Font("Segoe UI", 9.5F, FontStyle.Bold)).Width + 32)
        b.BackColor = Color.FromArgb(5, 118, 214)
        b.ForeColor = Color.White
        b.FlatStyle = FlatStyle.Flat
        b.TextAlign = ContentAlignment.MiddleCenter
        b.Margin = New Padding(4)
        AddHandler b.Click, Sub(sender, args)
                                Try
                                    traitement()
                                Catch ex As Exception
                                    MessageBox.Show(ex.Message, "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End Try
                            End Sub
        Return b
    End Function

    ''' <summary>
    ''' Shows the preparation window as a modal dialog. When sourceSelection is given, only the
    ''' invoice with that source and identifier is listed and one PDF is produced; otherwise the
    ''' month picker drives the list and two PDFs are produced.
    ''' </summary>
    Public Shared Sub Ouvrir(depot As BaseLocale, anglais As Boolean, parent As IWin32Window,
                             Optional sourceSelection As String = "", Optional identifiantSelection As Long = 0)
        Dim listeFactures As List(Of Ordre) = Nothing
        listeFactures = Factures(depot)
        ' If no invoice is outstanding at all, an information box is shown and no window opens.
        If listeFactures.Count = 0 Then
            MessageBox.Show(Traduire(anglais, "Aucune facture en attente de règlement.", "No outstanding bills."), "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' The Using block disposes the form and all its controls once ShowDialog returns.
        Using fenetre As New Form()
            fenetre.Text = Traduire(anglais, "Préparer les paiements pour l'e-banking", "Prepare payments for e-banking")
            fenetre.StartPosition = FormStartPosition.CenterParent
            fenetre.ClientSize = New Size(1220, 730)
            fenetre.MinimumSize = New Size(980, 560)
            fenetre.Font = New Font("Segoe UI", 10)
            fenetre.AutoScaleMode = AutoScaleMode.Font

            ' Four rows: the title, the filter bar, the grid filling the rest, and the action bar.
            ' AgencementActions.Ajuster is later given row indexes 1 and 3 with these same
            ' heights.
            Dim tableau As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 4, .Padding = New Padding(12)}
            tableau.RowStyles.Add(New RowStyle(SizeType.Absolute, 66))
            tableau.RowStyles.Add(New RowStyle(SizeType.Absolute, 80))
            tableau.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            tableau.RowStyles.Add(New RowStyle(SizeType.Absolute, 85))
            fenetre.Controls.Add(tableau)

            Dim titre As New Label() With {.Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 14.0F, FontStyle.Bold), .ForeColor = Color.FromArgb(19, 57, 100), .TextAlign = ContentAlignment.MiddleLeft, .Text = Traduire(anglais, "PRÉPARATION PDF — aucune opération bancaire exécutée", "PDF PREPARATION — no bank payment executed")}
            tableau.Controls.Add(titre, 0, 0)

            Dim barreFiltres As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .WrapContents = True}
            barreFiltres.AutoScroll = False
            tableau.Controls.Add(barreFiltres, 0, 1)
            Dim libelleMois As New Label() With {.Text = Traduire(anglais, "Factures échéant en :", "Bills due in:"), .AutoSize = True, .Margin = New Padding(5, 15, 8, 5)}
            ' Only the year and month of Value are used by the filter. It starts on today's month.
            Dim choixMois As New DateTimePicker() With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "MMMM yyyy", .ShowUpDown = True, .Width = 290, .Margin = New Padding(2, 10, 14, 4), .Value = Date.Today}
            barreFiltres.Controls.Add(libelleMois)
            barreFiltres.Controls.Add(choixMois)
            Dim avertissement As New Label() With {.AutoSize = True, .MaximumSize = New Size(1120, 0), .ForeColor = Color.FromArgb(160, 35, 35), .Margin = New Padding(6, 8, 6, 4)}
            barreFiltres.Controls.Add(avertissement)

            Dim liste As New DataGridView() With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .BackgroundColor = Color.White, .ColumnHeadersHeight = 42}
            Dim colonneInclure As New DataGridViewCheckBoxColumn() With {.Name = "Inclure", .HeaderText = Traduire(anglais, "Inclure", "Include"), .Width = 75, .AutoSizeMode = DataGridViewAutoSizeColumnMode.None}
            liste.Columns.Add(colonneInclure)
            For Each colonne In {"Échéance", "Bénéficiaire", "IBAN", "Référence", "Montant CHF", "Compte à débiter"}
                liste.Columns.Add(colonne, colonne)
            Next
            ' The check-box column at index 0 is the only one left editable. The other columns are
            ' read-only and cannot be sorted, because sorting would reorder rows away from the
            ' visibles list.
            For Each indexColonne As Integer In Enumerable.Range(1, liste.Columns.Count - 1)
                liste.Columns(indexColonne).ReadOnly = True
                liste.Columns(indexColonne).SortMode = DataGridViewColumnSortMode.NotSortable
            Next
            ' Les largeurs sont fixées par le code plutôt que confiées au mode automatique.
            liste.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
            ' The fixed widths add up to more than the usual window width, so the horizontal
            ' scroll bar lets the last columns be reached.
            liste.ScrollBars = ScrollBars.Both
            liste.Columns("Inclure").Width = 92
            liste.Columns("Échéance").Width = 180
            liste.Columns("Bénéficiaire").Width = 190
            liste.Columns("IBAN").Width = 145
            liste.Columns("Référence").Width = 175
            liste.Columns("Montant CHF").Width = 145
            liste.Columns("Compte à débiter").Width = 185
            liste.ColumnHeadersHeight = 62
            tableau.Controls.Add(liste, 0, 2)

            Dim libelleResume As New Label() With {.AutoSize = True, .ForeColor = Color.FromArgb(35, 64, 99), .Margin = New Padding(6, 12, 6, 5)}
            Dim barreActions As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .WrapContents = True}
            barreActions.AutoScroll = False
            tableau.Controls.Add(barreActions, 0, 3)

            ' Holds the invoices in exactly the order of the grid rows, so row N always
            ' corresponds to visibles(N). Both the refresh and creer rely on this when reading
            ' ticked rows.
            Dim visibles As New List(Of Ordre)()
            ' Rebuilds visibles and the grid from listeFactures, then refreshes the warning line
            ' and the summary. It runs once before the dialog opens and again on every month
            ' change.
            Dim mettreAJourListe As Action = Sub()
                                                 ' EndEdit commits a check box still being edited, so
                                                 ' that its value is read correctly.
                                                 liste.EndEdit()
                                                 Dim anciennes As New HashSet(Of String)(StringComparer.Ordinal)
                                                 For Each ligne As DataGridViewRow In liste.Rows
                                                     If Convert.ToBoolean(If(ligne.Cells(0).Value, False), CultureInfo.InvariantCulture) Then
                                                         Dim ancienne As Ordre = visibles(ligne.Index)
                                                         anciennes.Add(ancienne.Source & ":" & ancienne.Identifiant.ToString(CultureInfo.InvariantCulture))
                                                     End If
                                                 Next
                                                 visibles.Clear()
                                                 For Each facture In listeFactures
                                                     ' In single-invoice mode, both source and identifier
                                                     ' must match, and the month is ignored. Otherwise an
                                                     ' invoice with no due date never appears.
                                                     If sourceSelection.Length > 0 Then
                                                         If facture.Source = sourceSelection AndAlso facture.Identifiant = identifiantSelection Then visibles.Add(facture)
                                                     ElseIf facture.Echeance <> Nothing AndAlso facture.Echeance.Year = choixMois.Value.Year AndAlso facture.Echeance.Month = choixMois.Value.Month Then
                                                         visibles.Add(facture)
                                                     End If
                                                 Next
                                                 liste.Rows.Clear()
                                                 ' Every row is added already ticked, in the same
                                                 ' order as visibles.
                                                 For Each facture In visibles
                                                     Dim cle As String = facture.Source & ":" & facture.Identifiant.ToString(CultureInfo.InvariantCulture)
                                                     Dim choisie As Boolean = True
                                                     liste.Rows.Add(choisie, DateAffiche(facture.Echeance), facture.Beneficiaire, facture.Iban, facture.Reference, MontantAffiche(facture.Montant), facture.Compte)
                                                 Next
                                                 ' A missing IBAN takes priority in the message. The
                                                 ' check-digit warning shows only when every visible
                                                 ' invoice has an IBAN but at least one fails
                                                 ' IbanValide.
                                                 If visibles.Any(Function(x) String.IsNullOrWhiteSpace(x.Iban)) Then
                                                     avertissement.Text = Traduire(anglais, "IBAN manquant : ouvrez Factures et paiements → Bénéficiaires, modifiez la fiche concernée et enregistrez son IBAN.", "Missing IBAN: open Bills and payments → Payees, edit the relevant payee and save its IBAN.")
                                                 ElseIf visibles.Any(Function(x) Not IbanValide(x.Iban)) Then
                                                     avertissement.Text = Traduire(anglais, "IBAN à vérifier : ouvrez Factures et paiements → Bénéficiaires pour corriger la fiche concernée.", "IBAN needs checking: open Bills and payments → Payees to correct the relevant record.")
                                                 Else
                                                     avertissement.Text = ""
                                                 End If
                                                 ' The total covers every visible invoice, ticked or
                                                 ' not, and uses the remaining amounts.
                                                 Dim total As Decimal = visibles.Sum(Function(x) x.Montant)
                                                 libelleResume.Text = Traduire(anglais, "Factures affichées : ", "Visible bills: ") & visibles.Count.ToString(CultureInfo.InvariantCulture) &
                                                              "  |  " & Traduire(anglais, "Montant total : ", "Total amount: ") & MontantAffiche(total) & " CHF"
                                             End Sub
            ' Changing the month rebuilds the list and ticks every row again.
            AddHandler choixMois.ValueChanged, Sub(sender, args) mettreAJourListe()

            ' Sets the check box of every row. It does not change visibles, so the order still
            ' matches.
            Dim cocherTout As Action(Of Boolean) = Sub(etat As Boolean)
                                                       For Each ligne As DataGridViewRow In liste.Rows
                                                           ligne.Cells(0).Value = etat
                                                       Next
                                                   End Sub
            ' Checks the ticked invoices, asks for a file path, writes the PDF or PDFs, keeps a
            ' history copy and records the preparation in the store. Each Throw below stops the
            ' action; Bouton shows the message and the window stays open.
            Dim creer As Action = Sub()
                                      liste.EndEdit()
                                      Dim selection As New List(Of Ordre)()
                                      For Each ligne As DataGridViewRow In liste.Rows
                                          ' ligne.Index points into visibles because both were
                                          ' filled in the same order.
                                          If Convert.ToBoolean(If(ligne.Cells(0).Value, False), CultureInfo.InvariantCulture) Then selection.Add(visibles(ligne.Index))
                                      Next
                                      ' The checks run in this order: at least one ticked invoice,
                                      ' no blank IBAN, IBANs that pass the check, CHF only, and a
                                      ' confirmation when references are missing.
                                      If selection.Count = 0 Then Throw New InvalidOperationException(Traduire(anglais, "Cochez au moins une facture.", "Tick at least one bill."))

                                      ' Missing IBANs are checked before invalid ones, since a
                                      ' blank value would also fail IbanValide. Distinct lists
                                      ' each beneficiary only once.
                                      Dim ibanManquants = selection.Where(Function(x) String.IsNullOrWhiteSpace(x.Iban)).ToList()
                                      If ibanManquants.Count > 0 Then
                                          Throw New InvalidOperationException(Traduire(anglais, "IBAN manquant pour : ", "Missing IBAN for: ") & String.Join(", ", ibanManquants.Select(Function(x) x.Beneficiaire).Distinct()) & Environment.NewLine & Environment.NewLine &
                                              Traduire(anglais, "Allez dans « Factures et paiements → Bénéficiaires », ouvrez la fiche de chaque bénéficiaire indiqué, renseignez son IBAN puis enregistrez. Revenez ensuite créer le PDF du mois.", "Go to 'Bills and payments → Payees', open each listed payee, enter the IBAN and save it. Then return to create the monthly PDF."))
                                      End If
                                      Dim ibanInvalides = selection.Where(Function(x) Not IbanValide(x.Iban)).ToList()
                                      If ibanInvalides.Count > 0 Then
                                          Throw New InvalidOperationException(Traduire(anglais, "IBAN invalide pour : ", "Invalid IBAN for: ") & String.Join(", ", ibanInvalides.Select(Function(x) x.Beneficiaire).Distinct()) & Environment.NewLine & Environment.NewLine &
                                              Traduire(anglais, "Allez dans « Factures et paiements → Bénéficiaires » et corrigez l'IBAN à partir des coordonnées bancaires officielles. Vérifiez notamment les chiffres de contrôle avant de revenir créer le PDF.", "Go to 'Bills and payments → Payees' and correct the IBAN using official bank details. Check the check digits before returning to create the PDF."))
                                      End If
                                      ' Only the currency text is compared, ignoring case.
                                      If selection.Any(Function(x) x.Devise.ToUpperInvariant() <> "CHF") Then
                                          Throw New InvalidOperationException(Traduire(anglais, "Ce module prépare uniquement les factures en CHF.", "This module currently prepares CHF bills only."))
                                      End If
                                      ' The confirmation box is shown only when some reference is
                                      ' empty, because AndAlso skips it otherwise. Any answer
                                      ' other than Yes cancels without writing a file.
                                      If selection.Any(Function(x) x.Reference.Length = 0) AndAlso
                                         MessageBox.Show(Traduire(anglais, "Une ou plusieurs factures n'ont pas de référence. Vous devrez compléter l'information dans l'e-banking. Continuer ?", "One or more bills have no reference. You will need to complete it in e-banking. Continue?"),
                                                         "Paiements Pro", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then
                                          Return
                                      End If

                                      ' Single mode needs both a preselected invoice and exactly
                                      ' one ticked row. The grid then holds at most that one
                                      ' invoice, so unticking it is caught earlier by the
                                      ' empty-selection check.
                                      Dim paiementIndividuel As Boolean = sourceSelection.Length > 0 AndAlso selection.Count = 1
                                      Dim nomPropose As String = If(paiementIndividuel,
                                                                    "PaiementsPro_Ordre_" & selection(0).Identifiant.ToString(CultureInfo.InvariantCulture),
                                                                    NomBasePreparation(selection, choixMois.Value) & "_Ebanking")
                                      Using dialogue As New SaveFileDialog()
                                          dialogue.Filter = "Document PDF (*.pdf)|*.pdf"
                                          dialogue.DefaultExt = "pdf"
                                          dialogue.FileName = nomPropose & ".pdf"
                                          ' Only the single file can replace an existing file,
                                          ' after the dialog's prompt. For a batch, the loop below
                                          ' chooses a free name instead.
                                          dialogue.OverwritePrompt = paiementIndividuel
                                          If dialogue.ShowDialog(fenetre) <> DialogResult.OK Then Return

                                          Dim chemin As String = dialogue.FileName
                                          Dim cheminComplet As String = Nothing
                                          If Not paiementIndividuel Then
                                              Dim dossier As String = Path.GetDirectoryName(chemin)
                                              Dim racine As String = RacineNomPdf(chemin)
                                              ' Searches for the first free pair of names. With
                                              ' root R, it tries R_Ebanking/R_Complet, then
                                              ' R_2_Ebanking/R_2_Complet, and so on, until neither
                                              ' file of the pair exists.
                                              For index = 1 To Integer.MaxValue
                                                  Dim suffixe As String = If(index = 1, "", "_" & index.ToString(CultureInfo.InvariantCulture))
                                                  chemin = Path.Combine(dossier, racine & suffixe & "_Ebanking.pdf")
                                                  cheminComplet = Path.Combine(dossier, racine & suffixe & "_Complet.pdf")
                                                  If Not File.Exists(chemin) AndAlso Not File.Exists(cheminComplet) Then Exit For
                                              Next
                                          End If

                                          ' The RapportsBureautiques.ConfidentialiteActive setting
                                          ' is turned off only while the files are generated.
                                          ' Finally restores the earlier value even when
                                          ' generation throws.
                                          Dim confidentialiteActive As Boolean = RapportsBureautiques.ConfidentialiteActive
                                          Try
                                              RapportsBureautiques.ConfidentialiteActive = False
                                              If paiementIndividuel Then
                                                  CreerIndividuel(chemin, selection(0), anglais)
                                              Else
                                                  ' If either summary fails, both output files are
                                                  ' deleted, so a batch never leaves only one of the
                                                  ' two PDFs. The exception is then raised again.
                                                  Try
                                                      CreerRecapitulatif(chemin, selection, anglais, choixMois.Value)
                                                      CreerRecapitulatifComplet(cheminComplet, selection, anglais, choixMois.Value)
                                                  Catch
                                                      If File.Exists(chemin) Then File.Delete(chemin)
                                                      If File.Exists(cheminComplet) Then File.Delete(cheminComplet)
                                                      Throw
                                                  End Try
                                              End If
                                          Finally
                                              RapportsBureautiques.ConfidentialiteActive = confidentialiteActive
                                          End Try

                                          ' History copies go in Rapports\Ebanking next to the
                                          ' store file, and the folder is created if needed.
                                          Dim dossierRapports As String = Path.Combine(Path.GetDirectoryName(depot.Chemin), "Rapports", "Ebanking")
                                          Directory.CreateDirectory(dossierRapports)
                                          ' The millisecond timestamp keeps history names
                                          ' distinct. With overwrite:=False, a name that already
                                          ' exists makes the copy throw rather than replace a
                                          ' file.
                                          Dim horodatage As String = DateTime.Now.ToString("yyyyMMdd_HHmmss_fff", CultureInfo.InvariantCulture)
                                          Dim cheminHistorique As String = Path.Combine(dossierRapports, horodatage & "_" & Path.GetFileName(chemin))
                                          Dim cheminHistoriqueComplet As String = If(paiementIndividuel, Nothing, Path.Combine(dossierRapports, horodatage & "_" & Path.GetFileName(cheminComplet)))
                                          Try
                                              File.Copy(chemin, cheminHistorique, overwrite:=False)
                                              If Not paiementIndividuel Then File.Copy(cheminComplet, cheminHistoriqueComplet, overwrite:=False)
                                          Catch
                                              ' If either copy fails, any copy already made is
                                              ' removed and the exception is raised again, so no
                                              ' archive record is saved. The PDFs chosen by the
                                              ' user remain.
                                              If File.Exists(cheminHistorique) Then File.Delete(cheminHistorique)
                                              If Not paiementIndividuel AndAlso File.Exists(cheminHistoriqueComplet) Then File.Delete(cheminHistoriqueComplet)
                                              Throw
                                          End Try
                                          ' The archive record points to the history copy of the
                                          ' e-banking PDF, not to the file the user chose.
                                          Dim archive As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                                              {"Date de préparation", DateTime.Now.ToString("dd.MM.yyyy HH:mm", CultureInfo.InvariantCulture)},
                                              {"Statut", "Prêt pour e-banking (non exécuté)"},
                                              {"Document PDF", cheminHistorique},
                                              {"Nombre de factures", selection.Count.ToString(CultureInfo.InvariantCulture)}}
                                          ' Invariant "F2" formatting stores the total with a dot
                                          ' and two decimals, whatever the display culture.
                                          archive.Add("Montant CHF", selection.Sum(Function(x) x.Montant).ToString("F2", CultureInfo.InvariantCulture))
                                          ' Links each invoice as "Source#Id", separated by ";".
                                          ' For example, two invoices give "Factures à
                                          ' payer#12;Toutes mes factures#7".
                                          archive.Add("Factures liées", String.Join(";", selection.Select(Function(x) x.Source & "#" & x.Identifiant.ToString(CultureInfo.InvariantCulture))))
                                          depot.Enregistrer("Préparations e-banking", archive, 0L)

                                          MessageBox.Show(If(paiementIndividuel,
                                               Traduire(anglais, "PDF enregistré. Aucun paiement n'a été exécuté.", "PDF saved. No payment was executed."),
                                               Traduire(anglais, "Deux PDF enregistrés : E-banking (5 colonnes) et Complet (15 champs). Aucun paiement n'a été exécuté.", "Two PDFs saved: E-banking (5 columns) and Full (15 fields). No payment was executed.")),
                                                          "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                          ' Only the e-banking file is offered for opening. The
                                          ' detailed file stays where it was saved.
                                          If MessageBox.Show(Traduire(anglais, "Ouvrir le PDF e-banking maintenant ?", "Open the e-banking PDF now?"),
                                                             "Paiements Pro", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                                              ProcessusOuvrir(chemin)
                                          End If
                                      End Using
                                  End Sub

            ' The buttons share the action bar with the summary label, which is added last.
            barreActions.Controls.Add(Bouton(Traduire(anglais, "Tout cocher", "Select all"), Sub() cocherTout(True)))
            barreActions.Controls.Add(Bouton(Traduire(anglais, "Tout décocher", "Clear all"), Sub() cocherTout(False)))
            barreActions.Controls.Add(Bouton(If(sourceSelection.Length > 0, Traduire(anglais, "Créer le PDF", "Create PDF"), Traduire(anglais, "Créer les 2 PDF", "Create both PDFs")), creer))
            barreActions.Controls.Add(Bouton(Traduire(anglais, "Fermer", "Close"), Sub() fenetre.Close()))
            barreActions.Controls.Add(libelleResume)
            ' The action bar is adjusted when its handle is created and on every resize. The
            ' filter bar is adjusted on resize only.
            AddHandler barreActions.SizeChanged, Sub(sender, args) AgencementActions.Ajuster(barreActions, tableau, 3, 85)
            AddHandler barreActions.HandleCreated, Sub(sender, args) AgencementActions.Ajuster(barreActions, tableau, 3, 85)
            AddHandler barreFiltres.SizeChanged, Sub(sender, args) AgencementActions.Ajuster(barreFiltres, tableau, 1, 80)

            ' The first fill runs before ShowDialog, so the grid, warning and totals are ready
            ' when the window appears.
            mettreAJourListe()
            fenetre.ShowDialog(parent)
        End Using
    End Sub

    ''' <summary>
    ''' UseShellExecute lets the system open the PDF with its associated viewer.
    ''' </summary>
    Private Shared Sub ProcessusOuvrir(chemin As String)
        OuvertureSysteme.Ouvrir(New ProcessStartInfo(chemin) With {.UseShellExecute = True})
    End Sub

    ''' <summary>
    ''' Writes a two-column field/detail table for one invoice through
    ''' RapportsBureautiques.CreerPdf. A missing reference is replaced by an instruction to complete
    ''' it in e-banking.
    ''' </summary>
    Private Shared Sub CreerIndividuel(chemin As String, ordre As Ordre, anglais As Boolean)
        Dim lignes As New List(Of List(Of String)) From {
            New List(Of String) From {Traduire(anglais, "Document", "Document"), Traduire(anglais, "PRÉPARATION POUR E-BANKING — NON EXÉCUTÉ", "E-BANKING PREPARATION — NOT EXECUTED")},
            New List(Of String) From {Traduire(anglais, "Bénéficiaire", "Payee"), ordre.Beneficiaire},
            New List(Of String) From {Traduire(anglais, "Adresse du bénéficiaire", "Payee address"), ordre.Adresse},
            New List(Of String) From {"IBAN", ordre.Iban},
            New List(Of String) From {Traduire(anglais, "Montant à saisir", "Amount to enter"), MontantAffiche(ordre.Montant) & " " & ordre.Devise},
            New List(Of String) From {Traduire(anglais, "Date d'échéance", "Due date"), DateAffiche(ordre.Echeance)},
            New List(Of String) From {Traduire(anglais, "Référence de paiement", "Payment reference"), If(ordre.Reference.Length = 0, Traduire(anglais, "À compléter dans l'e-banking", "Complete in e-banking"), ordre.Reference)},
            New List(Of String) From {Traduire(anglais, "Objet", "Description"), ordre.Objet},
            New List(Of String) From {Traduire(anglais, "Numéro de facture", "Invoice number"), ordre.Numero},
            New List(Of String) From {Traduire(anglais, "Compte à débiter (indicatif)", "Account to debit (reference only)"), ordre.Compte},
            New List(Of String) From {Traduire(anglais, "Instruction", "Instruction"), Traduire(anglais, "Saisir manuellement le paiement dans l'e-banking puis valider auprès de la banque.", "Enter the payment manually in e-banking and approve it with your bank.")},
            New List(Of String) From {Traduire(anglais, "Confirmation", "Confirmation"), Traduire(anglais, "Ce PDF n'est ni un ordre transmis ni une preuve de paiement.", "This PDF is neither a submitted instruction nor proof of payment.")}}
        RapportsBureautiques.CreerPdf(chemin, Traduire(anglais, "ORDRE À SAISIR DANS L'E-BANKING — NON EXÉCUTÉ", "ENTER IN E-BANKING — NOT EXECUTED"),
            New List(Of String) From {Traduire(anglais, "Information", "Field"), Traduire(anglais, "Détail", "Detail")}, lignes, anglais)
    End Sub

    ''' <summary>
    ''' Prepares text for a PDF literal string written in WinAnsi. NFC first combines decomposed
    ''' accents into single characters, so that "é" built from two code points can pass the range
    ''' check below.
    ''' </summary>
    Private Shared Function PdfChaine(texte As String) As String
        Dim resultat As New StringBuilder()
        For Each valeur In If(texte, "").Normalize(NormalizationForm.FormC)
            ' Parentheses delimit PDF literal strings and the backslash is the escape character,
            ' so all three need a backslash in front.
            If valeur = "("c OrElse valeur = ")"c OrElse valeur = "\"c Then
                resultat.Append("\")
                resultat.Append(valeur)
            ElseIf valeur = Chr(13) OrElse valeur = Chr(10) OrElse valeur = Chr(9) Then
                resultat.Append(" "c)
            ElseIf valeur = ChrW(8217) Then
                resultat.Append("'"c)
            ElseIf valeur = ChrW(8212) OrElse valeur = ChrW(8211) Then
                resultat.Append("-"c)
            ElseIf valeur = ChrW(8226) Then
                ' The bullet of masked identifiers is code 149 in WinAnsi, written as that byte.
                resultat.Append(ChrW(149))
            ElseIf valeur >= " "c AndAlso valeur <= ChrW(255) Then
                ' Characters up to 255 are kept as they are, and EcrirePdf's Latin-1 encoding then
                ' writes each one as a single byte.
                resultat.Append(valeur)
            Else
                ' Any other character, such as an emoji or a CJK character, becomes "?". This also
                ' keeps the character count equal to the byte count written.
                resultat.Append("?"c)
            End If
        Next
        Return resultat.ToString()
    End Function

    ''' <summary>
    ''' Gives at most three decimals with a dot and no trailing zeros. For example 842 gives "842",
    ''' 12.5 gives "12.5" and 0.0351 gives "0.035".
    ''' </summary>
    Private Shared Function PdfNombre(valeur As Double) As String
        Return valeur.ToString("0.###", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Appends a filled rectangle: set the fill colour with rg, draw with re, fill with f.
    ''' Coordinates are in points from the bottom-left corner of the page.
    ''' </summary>
    Friend Shared Sub PdfBoite(page As StringBuilder, x As Double, y As Double, w As Double, h As Double, couleur As String)
        page.Append(couleur).Append(" rg ").Append(PdfNombre(x)).Append(" ").Append(PdfNombre(y)).Append(" ").Append(PdfNombre(w)).Append(" ").Append(PdfNombre(h)).Append(" re f").Append(Chr(10))
    End Sub

    ''' <summary>
    ''' Appends one text cell, placed 6 points right of the column's left edge at baseline y. Bold
    ''' text uses F2 in white, for the coloured header bands; normal text uses F1 in a dark colour.
    ''' </summary>
    Friend Shared Sub PdfCellule(page As StringBuilder, x As Double, y As Double, texte As String, largeur As Double,
                                 Optional gras As Boolean = False, Optional taillePolice As Double = 11.5)
        Dim valeur As String = PdfChaine(texte)
        ' Si un texte dépasse la largeur de sa colonne, il est comprimé
        ' horizontalement plutôt que de déborder sur la colonne suivante.
        Dim largeurNaturelle As Double = Math.Max(1, valeur.Length * taillePolice * 0.62)
        ' The cell text is squeezed with Tz, but never widened past 100. For example 30 characters
        ' at 11.5 give 213.9; a 170-wide column allows 158, so the scale is about 73.9. For
        ' columns 20 wide or less, 8 is the floor of the available width.
        Dim echelleHorizontale As Double = Math.Min(100, 100 * Math.Max(8, largeur - 12) / largeurNaturelle)
        page.Append(If(gras, "1 1 1", "0.11 0.19 0.30")).Append(" rg BT /F").Append(If(gras, "2", "1")).Append(" ").
            Append(PdfNombre(taillePolice)).Append(" Tf ").Append(PdfNombre(echelleHorizontale)).Append(" Tz ").
            Append(PdfNombre(x + 6)).Append(" ").Append(PdfNombre(y)).Append(" Td (").Append(valeur).Append(") Tj ET").Append(Chr(10))
    End Sub

    ''' <summary>
    ''' Writes the e-banking summary on landscape pages of 842 by 595 points, with one row per
    ''' invoice in five columns. When the reference is blank, the subject is shown in its place.
    ''' </summary>
    Private Shared Sub CreerRecapitulatif(chemin As String, ordres As List(Of Ordre), anglais As Boolean, mois As Date)
        Dim libelles As String() = {Traduire(anglais, "Échéance", "Due date"), Traduire(anglais, "Bénéficiaire", "Payee"),
                                    Traduire(anglais, "IBAN du bénéficiaire", "Payee IBAN"), Traduire(anglais, "Référence / motif", "Reference / message"),
                                    Traduire(anglais, "Montant à payer", "Amount to pay")}
        ' The widths add up to 798, which is 842 minus two 22-point margins.
        Dim largeurs As Double() = {90, 170, 200, 214, 124}
        ' Has one more entry than there are columns, so the right edge of the last column is kept
        ' as well. The positions run 22, 112, 282, 482, 696, 820.
        Dim positions As Double() = New Double(libelles.Length) {}
        positions(0) = 22
        For index As Integer = 0 To libelles.Length - 1
            positions(index + 1) = positions(index) + largeurs(index)
        Next
        Dim pagesContenu As New List(Of StringBuilder)()
        Dim pageCourante As StringBuilder = Nothing
        Dim y As Double = 0

        ' Chaque nouvelle page reprend le cadre, le titre et les titres de colonnes.
        Dim nouvellePage As Action = Sub()
                                         ' Each page gets its own content stream, and rows are
                                         ' written to the latest page.
                                         pageCourante = New StringBuilder()
                                         pagesContenu.Add(pageCourante)
                                         ' The white background is drawn first, so everything
                                         ' drawn after it appears on top.
                                         PdfBoite(pageCourante, 0, 0, 842, 595, "1 1 1")
                                         PdfBoite(pageCourante, 22, 595 - 66, 842 - 44, 43, "0.035 0.44 0.81")
                                         PdfCellule(pageCourante, 32, 544, Traduire(anglais, "PAIEMENTS DU MOIS - ", "MONTHLY PAYMENTS - ") & mois.ToString("MMMM yyyy", CultureInfo.GetCultureInfo(If(anglais, "en-US", "fr-CH"))).ToUpperInvariant(), 842 - 66, True, 17)
                                         PdfBoite(pageCourante, 22, 595 - 110, 842 - 44, 31, "0.035 0.44 0.81")
                                         For index As Integer = 0 To libelles.Length - 1
                                             PdfCellule(pageCourante, positions(index), 595 - 99, libelles(index), largeurs(index), True, 11)
                                         Next
                                         ' The first row baseline is 458. Rows step down by 32,
                                         ' and a new page starts when y falls below 48, which
                                         ' gives 13 rows per page.
                                         y = 595 - 137
                                     End Sub
        nouvellePage()
        Dim numeroLigne As Integer = 0
        For Each ordre In ordres
            If y < 48 Then nouvellePage()
            ' Stripes every other row. numeroLigne is not reset on a new page, so the stripe
            ' pattern continues across page breaks.
            If numeroLigne Mod 2 = 0 Then PdfBoite(pageCourante, 22, y - 10, 842 - 44, 29, "0.94 0.97 0.99")
            Dim reference As String = If(String.IsNullOrWhiteSpace(ordre.Reference), ordre.Objet, ordre.Reference)
            Dim valeurs As String() = {DateAffiche(ordre.Echeance), ordre.Beneficiaire, ordre.Iban,
                                       reference, MontantAffiche(ordre.Montant) & " " & ordre.Devise}
            For colonne As Integer = 0 To valeurs.Length - 1
                PdfCellule(pageCourante, positions(colonne), y, valeurs(colonne), largeurs(colonne), taillePolice:=11.5)
            Next
            PdfBoite(pageCourante, 22, y - 11, 842 - 44, 0.5, "0.83 0.87 0.92")
            ' The row height of 32 matches the 29-point stripe plus the separator line drawn at
            ' y-11.
            y -= 32
            numeroLigne += 1
        Next

        ' Page size is passed again, because EcrirePdf writes it into every page's MediaBox.
        EcrirePdf(chemin, pagesContenu, 842, 595)
    End Sub

    ''' <summary>
    ''' Writes the detailed control file on larger pages of 1684 by 1191 points, with fifteen
    ''' columns. The reference and subject are shown separately, and both the invoice total and the
    ''' remaining amount are listed.
    ''' </summary>
    Private Shared Sub CreerRecapitulatifComplet(chemin As String, ordres As List(Of Ordre), anglais As Boolean, mois As Date)
        Dim libelles As String() = {Traduire(anglais, "Échéance", "Due date"), Traduire(anglais, "Date facture", "Invoice date"),
                                    Traduire(anglais, "N° facture", "Invoice no."), Traduire(anglais, "Bénéficiaire", "Payee"),
                                    Traduire(anglais, "Adresse bénéficiaire", "Payee address"), Traduire(anglais, "IBAN bénéficiaire", "Payee IBAN"),
                                    Traduire(anglais, "Référence paiement", "Payment reference"), Traduire(anglais, "Objet", "Description"),
                                    Traduire(anglais, "Montant facture", "Invoice amount"), Traduire(anglais, "Reste à payer", "Amount due"),
                                    Traduire(anglais, "Devise", "Currency"), Traduire(anglais, "Compte à débiter", "Debit account"),
                                    Traduire(anglais, "Catégorie", "Category"), Traduire(anglais, "Document joint", "Attachment"), Traduire(anglais, "Notes", "Notes")}
        ' These are relative weights that add up to 1810. They are scaled so that all the columns
        ' fill the 1624 points between the margins at 30 and 1654.
        Dim proportions() As Double = {86, 86, 110, 136, 157, 177, 164, 132, 97, 100, 64, 130, 110, 115, 146}
        Dim largeurUtile As Double = proportions.Sum()
        Dim positions As Double() = New Double(libelles.Length) {}
        positions(0) = 30
        For index As Integer = 0 To libelles.Length - 1
            ' The last edge is set to 1654 directly, so rounding in the scaled widths cannot move
            ' the right border. The first column is 1624*86/1810, about 77.2 points wide.
            positions(index + 1) = If(index = libelles.Length - 1, 1654, positions(index) + 1624 * proportions(index) / largeurUtile)
        Next
        Dim pagesContenu As New List(Of StringBuilder)()
        Dim pageCourante As StringBuilder = Nothing
        Dim y As Double = 0

        Dim nouvellePage As Action = Sub()
                                         pageCourante = New StringBuilder()
                                         pagesContenu.Add(pageCourante)
                                         PdfBoite(pageCourante, 0, 0, 1684, 1191, "1 1 1")
                                         PdfBoite(pageCourante, 30, 1191 - 75, 1624, 46, "0.035 0.44 0.81")
                                         PdfCellule(pageCourante, 34, 1133, Traduire(anglais, "CONTRÔLE COMPLET DES FACTURES - ", "FULL INVOICE REVIEW - ") & mois.ToString("MMMM yyyy", CultureInfo.GetCultureInfo(If(anglais, "en-US", "fr-CH"))).ToUpperInvariant(), 1614, True, 17)
                                         PdfBoite(pageCourante, 30, 1191 - 125, 1624, 33, "0.035 0.44 0.81")
                                         For index As Integer = 0 To libelles.Length - 1
                                             ' The header baseline is 1078, inside the band from
                                             ' 1066 to 1099. Column widths come from the gaps
                                             ' between positions.
                                             PdfCellule(pageCourante, positions(index), 1113 - 35, libelles(index), positions(index + 1) - positions(index), True, 10.5)
                                         Next
                                         ' The first row baseline is 1041. With the same 32-point
                                         ' step and the 48 threshold, a page holds 32 rows.
                                         y = 1191 - 150
                                     End Sub
        nouvellePage()
        Dim numeroLigne As Integer = 0
        For Each ordre In ordres
            If y < 48 Then nouvellePage()
            If numeroLigne Mod 2 = 0 Then PdfBoite(pageCourante, 30, y - 10, 1624, 29, "0.94 0.97 0.99")
            Dim valeurs As String() = {DateAffiche(ordre.Echeance), ordre.DateEmission, ordre.Numero, ordre.Beneficiaire,
                                       ordre.Adresse, ordre.Iban, ordre.Reference, ordre.Objet, MontantAffiche(ordre.MontantInitial),
                                       MontantAffiche(ordre.Montant), ordre.Devise, ordre.Compte, ordre.Categorie,
                                       ordre.DocumentJoint, ordre.Notes}
            For colonne As Integer = 0 To valeurs.Length - 1
                ' The width passed for each cell is the gap to the next position, so a column's
                ' text is squeezed to fit its own column.
                PdfCellule(pageCourante, positions(colonne), y, valeurs(colonne), positions(colonne + 1) - positions(colonne), taillePolice:=10.5)
            Next
            PdfBoite(pageCourante, 30, y - 11, 1624, 0.5, "0.83 0.87 0.92")
            y -= 32
            numeroLigne += 1
        Next
        ' Both summaries go through the same writer, differing only in content and page size.
        EcrirePdf(chemin, pagesContenu, 1684, 1191)
    End Sub

    ''' <summary>
    ''' Writes the pages, each one a content stream, as a PDF whose pages all have the given size
    ''' in points.
    ''' </summary>
    Friend Shared Sub EcrirePdf(chemin As String, pagesContenu As List(Of StringBuilder), largeur As Double, hauteur As Double)
        ' Slots 0 and 1 become the catalog and the page tree once the page object numbers are
        ' known. Slots 2 and 3 are the fonts referenced as F1 and F2. Object number = list index +
        ' 1.
        Dim objets As New List(Of String) From {"", "", "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>",
                                                "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica-Bold /Encoding /WinAnsiEncoding >>"}
        Dim pages As New List(Of Integer)()
        For Each page In pagesContenu
            ' Each page adds two objects, the page and then its content stream. The first page is
            ' object 5 with content 6, the next is 7 with 8.
            Dim pageNum As Integer = objets.Count + 1
            Dim contenu As Integer = pageNum + 1
            Dim contenuTexte As String = page.ToString()
            objets.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 " & PdfNombre(largeur) & " " & PdfNombre(hauteur) & "] /Resources << /Font << /F1 3 0 R /F2 4 0 R >> >> /Contents " & contenu.ToString(CultureInfo.InvariantCulture) & " 0 R >>")
            ' /Length counts bytes in Latin-1, the encoding used for writing, so it matches the
            ' stream data exactly.
            objets.Add("<< /Length " & Encoding.GetEncoding(28591).GetByteCount(contenuTexte).ToString(CultureInfo.InvariantCulture) & " >>" & Chr(10) & "stream" & Chr(10) & contenuTexte & Chr(10) & "endstream")
            pages.Add(pageNum)
        Next
        ' The catalog must be object 1 (the trailer's /Root), and the page tree must be object 2,
        ' the /Parent of every page.
        objets(0) = "<< /Type /Catalog /Pages 2 0 R >>"
        objets(1) = "<< /Type /Pages /Kids [" & String.Join(" ", pages.Select(Function(v) v.ToString(CultureInfo.InvariantCulture) & " 0 R")) & "] /Count " & pagesContenu.Count.ToString(CultureInfo.InvariantCulture) & " >>"

        ' FileMode.Create replaces any file already at the path.
        Using fichier As New FileStream(chemin, FileMode.Create, FileAccess.Write)
            Dim versFichier As Action(Of String) = Sub(texte)
                                                       Dim donnees() As Byte = Encoding.GetEncoding(28591).GetBytes(texte)
                                                       fichier.Write(donnees, 0, donnees.Length)
                                                   End Sub
            ' The 0L placeholder stands for the free object 0. Skip(1) leaves it out when the
            ' entries are written, since its line is written by hand.
            Dim offsets As New List(Of Long) From {0L}
            ' The second header line is a comment with characters above 127, which marks the file
            ' as binary for readers.
            versFichier.Invoke("%PDF-1.4" & Chr(10) & "%âãÏÓ" & Chr(10))
            For objet As Integer = 0 To objets.Count - 1
                ' Each object's byte offset is recorded just before it is written, because the
                ' xref table needs its exact position.
                offsets.Add(fichier.Position)
                versFichier.Invoke((objet + 1).ToString(CultureInfo.InvariantCulture) & " 0 obj" & Chr(10) & objets(objet) & Chr(10) & "endobj" & Chr(10))
            Next
            Dim xref As Long = fichier.Position
            ' The first xref entry is the free head of object 0. Every entry is 20 bytes, ending
            ' with space and line feed as the format requires.
            versFichier.Invoke("xref" & Chr(10) & "0 " & (objets.Count + 1).ToString(CultureInfo.InvariantCulture) & Chr(10) & "0000000000 65535 f " & Chr(10))
            For Each position In offsets.Skip(1)
                ' Offsets are padded to ten digits, with generation 00000 and "n" for objects in
                ' use.
                versFichier.Invoke(position.ToString("D10", CultureInfo.InvariantCulture) & " 00000 n " & Chr(10))
            Next
            ' /Size counts object 0 as well. startxref gives the byte offset recorded just before
            ' the xref table was written.
            versFichier.Invoke("trailer" & Chr(10) & "<< /Size " & (objets.Count + 1).ToString(CultureInfo.InvariantCulture) & " /Root 1 0 R >>" & Chr(10) & "startxref" & Chr(10) & xref.ToString(CultureInfo.InvariantCulture) & Chr(10) & "%%EOF")
        End Using
    End Sub
End Class
