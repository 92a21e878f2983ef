''' <summary>
''' Reads a Swiss QR bill payload and checks it before it is used. LecteurQrSuisse turns a text
''' file, an image or the first pages of a PDF into the raw QR text, or an empty string when no code
''' is found. DonneesQrSuisse.Lire splits that text into fixed-position fields and throws
''' InvalidDataException on the first failed rule. The rules cover the header, IBAN checksum,
''' addresses, amount, currency and reference type. On success it returns a filled DonneesQrSuisse
''' whose Brute holds the normalised payload. Nothing is shared between calls.
''' </summary>
Public NotInheritable Class DonneesQrSuisse
    Public Property Iban As String = ""
    Public Property Creancier As String = ""
    Public Property Rue As String = ""
    Public Property NumeroRue As String = ""
    Public Property CodePostal As String = ""
    Public Property Ville As String = ""
    Public Property Pays As String = ""
    Public Property Montant As Decimal
    Public Property Devise As String = "CHF"
    Public Property TypeReference As String = "NON"
    Public Property ReferencePaiement As String = ""
    Public Property Message As String = ""
    Public Property InformationFacture As String = ""
    Public Property Debiteur As String = ""
    Public Property Brute As String = ""

    Public Shared Function Lire(texteQr As String) As DonneesQrSuisse
        If String.IsNullOrWhiteSpace(texteQr) Then
            Throw New IO.InvalidDataException("Le code QR est vide.")
        End If

        ' Line endings are normalised first, so CRLF, CR and LF payloads split the same way.
        Dim lignes = texteQr.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(New String() {vbLf}, StringSplitOptions.None)
        ' 35 elements are let through only for the case where 34 fields end with a newline. That
        ' leaves an empty last element, which the next line trims; a non-empty 35th is rejected
        ' below.
        If lignes.Length < 31 OrElse lignes.Length > 35 Then
            Throw New IO.InvalidDataException("Le Swiss QR Code doit comporter 31 à 34 éléments de données.")
        End If
        If lignes.Length = 35 AndAlso lignes(34) = "" Then Array.Resize(lignes, 34)
        If lignes.Length < 31 OrElse lignes.Length > 34 Then
            Throw New IO.InvalidDataException("Nombre de champs Swiss QR incorrect.")
        End If
        If lignes(0) <> "SPC" OrElse lignes(1) <> "0200" OrElse lignes(2) <> "1" OrElse lignes(30) <> "EPD" Then
            Throw New IO.InvalidDataException("Ce code n'est pas un Swiss QR Code compatible SPC / 0200 / EPD.")
        End If

        Dim ibanLu = NormaliserIban(lignes(3))
        If Not Text.RegularExpressions.Regex.IsMatch(ibanLu, "^(CH|LI)[A-Z0-9]{19}$") OrElse Not ControleModulo97(ibanLu) Then
            Throw New IO.InvalidDataException("IBAN suisse ou liechtensteinois invalide (contrôle modulo 97).")
        End If

        ' Field positions are fixed. 4–10 hold the creditor address, 11–17 must stay empty, 18 is
        ' the amount, 19 the currency, 20–26 the optional debtor address, 27–28 the reference type
        ' and value, 29 the message and 31 the optional bill information.
        VerifierAdresse(lignes, 4, True)
        If lignes.Skip(11).Take(7).Any(Function(v) Not String.IsNullOrEmpty(v)) Then
            Throw New IO.InvalidDataException("Adresse du créancier final non prise en charge : vérifiez manuellement la facture.")
        End If
        VerifierAdresse(lignes, 20, False)

        ' An empty amount field leaves Montant at 0. Otherwise the amount needs 1–9 digits and
        ' exactly two decimals: "1949.75" passes, "1949.7" and "1,949.75" are refused.
        Dim montantLu As Decimal = 0D
        If Not String.IsNullOrWhiteSpace(lignes(18)) Then
            If Not Text.RegularExpressions.Regex.IsMatch(lignes(18), "^\d{1,9}\.\d{2}$") OrElse Not Decimal.TryParse(lignes(18), Globalization.NumberStyles.AllowDecimalPoint, Globalization.CultureInfo.InvariantCulture, montantLu) Then
                Throw New IO.InvalidDataException("Montant du Swiss QR Code invalide.")
            End If
        End If
        Dim deviseLue = lignes(19).Trim()
        If deviseLue <> "CHF" AndAlso deviseLue <> "EUR" Then
            Throw New IO.InvalidDataException("Une QR-facture suisse doit utiliser CHF ou EUR.")
        End If

        Dim typeLu = lignes(27).Trim()
        ' Spaces are removed from the reference before any check, so a grouped "RF18 5390 …" is
        ' validated as one string.
        Dim reference = lignes(28).Replace(" ", "").Trim()
        ' Characters 5–9 of the IBAN are compared as strings. Because they are digits of equal
        ' length, this works like a numeric range test, and it decides which reference types are
        ' allowed below.
        Dim qrIban = ibanLu.Substring(4, 5) >= "30000" AndAlso ibanLu.Substring(4, 5) <= "31999"
        Select Case typeLu
            Case "QRR"
                If deviseLue <> "CHF" OrElse Not qrIban Then
                    Throw New IO.InvalidDataException("Une référence QRR exige CHF et un QR-IBAN.")
                End If
                ' An all-zero reference is refused even though its length and digits would pass
                ' the regex.
                If Not Text.RegularExpressions.Regex.IsMatch(reference, "^\d{27}$") OrElse reference.All(Function(caractere) caractere = "0"c) OrElse Not ControleReferenceQr(reference) Then
                    Throw New IO.InvalidDataException("La référence QR doit avoir 27 chiffres et une clé de contrôle valide.")
                End If
            Case "SCOR"
                If qrIban OrElse Not Text.RegularExpressions.Regex.IsMatch(reference, "^RF\d{2}[A-Z0-9]{1,21}$") OrElse Not ControleModulo97(reference) Then
                    Throw New IO.InvalidDataException("Une référence SCOR (RF…) exige un IBAN ordinaire et une clé modulo 97 correcte.")
                End If
            Case "NON"
                If qrIban OrElse reference <> "" Then
                    Throw New IO.InvalidDataException("Une référence NON exige un IBAN ordinaire et un champ référence vide.")
                End If
            Case Else
                Throw New IO.InvalidDataException("Type de référence Swiss QR inconnu : " & typeLu)
        End Select
        If lignes(29).Length > 140 Then Throw New IO.InvalidDataException("Le message dépasse 140 caractères.")

        ' Debiteur keeps only the debtor name (field 21), not the rest of the debtor address.
        Return New DonneesQrSuisse With {
            .Iban = ibanLu,
            .Creancier = lignes(5),
            .Rue = lignes(6),
            .NumeroRue = lignes(7),
            .CodePostal = lignes(8),
            .Ville = lignes(9),
            .Pays = lignes(10),
            .Montant = montantLu,
            .Devise = deviseLue,
            .TypeReference = typeLu,
            .ReferencePaiement = reference,
            .Message = lignes(29),
            .InformationFacture = If(lignes.Length > 31, lignes(31), ""),
            .Debiteur = lignes(21),
            .Brute = String.Join(vbLf, lignes)
        }
    End Function

    ''' <summary>
    ''' position points at the address-type field. The name is at +1, postal code at +4, city at +5
    ''' and a two-letter uppercase country at +6. The street at +2 and number at +3 are not
    ''' required.
    ''' </summary>
    Private Shared Sub VerifierAdresse(lignes As String(), position As Integer, obligatoire As Boolean)
        Dim typeAdresse = lignes(position)
        ' An optional address with an empty type must have all seven fields empty, since Take(7)
        ' also covers the type itself; any stray value means a partial address.
        If Not obligatoire AndAlso String.IsNullOrEmpty(typeAdresse) Then
            If lignes.Skip(position).Take(7).Any(Function(v) v <> "") Then Throw New IO.InvalidDataException("Adresse du débiteur incomplète.")
            Return
        End If
        If typeAdresse <> "S" Then Throw New IO.InvalidDataException("Seules les adresses structurées S sont admises pour les QR-factures suisses actuelles.")
        If String.IsNullOrWhiteSpace(lignes(position + 1)) OrElse String.IsNullOrWhiteSpace(lignes(position + 4)) OrElse String.IsNullOrWhiteSpace(lignes(position + 5)) OrElse Not Text.RegularExpressions.Regex.IsMatch(lignes(position + 6), "^[A-Z]{2}$") Then
            Throw New IO.InvalidDataException("Nom, code postal, ville et pays du destinataire doivent être remplis.")
        End If
    End Sub

    Private Shared Function NormaliserIban(texte As String) As String
        Return Text.RegularExpressions.Regex.Replace(texte.ToUpperInvariant(), "\s+", "")
    End Function

    ''' <summary>
    ''' Used for both IBANs and RF references. The first four characters move to the end and letters
    ''' become two-digit numbers (C→12, H→17, so "CH" becomes "1217"). Any other character fails the
    ''' check.
    ''' </summary>
    Private Shared Function ControleModulo97(texte As String) As Boolean
        Dim sequence = texte.Substring(4) & texte.Substring(0, 4)
        Dim valeur As Integer = 0
        For Each caractere In sequence
            Dim chiffre As String
            If caractere >= "0"c AndAlso caractere <= "9"c Then
                chiffre = caractere.ToString()
            ElseIf caractere >= "A"c AndAlso caractere <= "Z"c Then
                chiffre = (AscW(caractere) - AscW("A"c) + 10).ToString(Globalization.CultureInfo.InvariantCulture)
            Else
                Return False
            End If
            For Each c In chiffre
                ' Only the remainder is carried forward, so the value never exceeds 96*10+9 and
                ' never overflows an Integer, however long the text. The check passes only when
                ' the final remainder is 1.
                valeur = (valeur * 10 + (AscW(c) - AscW("0"c))) Mod 97
            Next
        Next
        Return valeur = 1
    End Function

    ''' <summary>
    ''' Callers first ensure 27 digits. Each of the first 26 digits updates a carry through the
    ''' table, and the 27th digit must equal (10 − carry) mod 10.
    ''' </summary>
    Private Shared Function ControleReferenceQr(referenceQr As String) As Boolean
        Dim matrice = {0, 9, 4, 6, 8, 2, 7, 1, 3, 5}
        Dim retenue As Integer = 0
        For Each caractere In referenceQr.Substring(0, 26)
            retenue = matrice((retenue + AscW(caractere) - AscW("0"c)) Mod 10)
        Next
        Return ((10 - retenue) Mod 10) = AscW(referenceQr(26)) - AscW("0"c)
    End Function
End Class

Public NotInheritable Class LecteurQrSuisse

    ''' <summary>
    ''' Throws for a missing file or an unknown extension. Returns an empty string when an image or
    ''' PDF holds no readable QR code.
    ''' </summary>
    Public Shared Function LireFichier(chemin As String) As String
        If Not IO.File.Exists(chemin) Then Throw New IO.FileNotFoundException("Fichier introuvable.", chemin)
        Select Case IO.Path.GetExtension(chemin).ToLowerInvariant()
            Case ".txt"
                Return IO.File.ReadAllText(chemin, Text.Encoding.UTF8)
            Case ".png", ".jpg", ".jpeg", ".bmp", ".gif", ".tif", ".tiff"
                Return LireImage(chemin)
            Case ".pdf"
                ' On conserve les moteurs PDFium et ZXing : un PDF scanné
                ' contient en réalité une ou plusieurs images rasterisées.
                For pageIndex = 0 To 4
                    ' A new GUID name per page keeps renders from colliding, and the Finally below
                    ' deletes the file even when a result is returned or the loop is left.
                    Dim tempPng = IO.Path.Combine(IO.Path.GetTempPath(), "PaiementsProQr_" & Guid.NewGuid().ToString("N") & ".png")
                    Try
                        Try
                            Using flux = IO.File.OpenRead(chemin)
                                PDFtoImage.Conversion.SavePng(tempPng, flux, pageIndex)
                            End Using
                        Catch ex As ArgumentOutOfRangeException
                            Exit For
                        End Try
                        Dim lecture = LireImage(tempPng)
                        If Not String.IsNullOrEmpty(lecture) Then Return lecture
                    Finally
                        If IO.File.Exists(tempPng) Then IO.File.Delete(tempPng)
                    End Try
                Next
                Return ""
            Case Else
                Throw New IO.InvalidDataException("Formats acceptés : PDF, PNG, JPG, BMP, TIFF ou TXT.")
        End Select
    End Function

    Private Shared Function LireImage(chemin As String) As String
        ' Using disposes the bitmap, which releases the file so the PDF branch can delete its
        ' temporary PNG.
        Using image As New Bitmap(chemin)
            ' The decoder accepts only QR codes and uses its slower, more thorough mode. A failed
            ' decode returns Nothing, which becomes "".
            Dim lecteur As New ZXing.BarcodeReader() With {
                .Options = New ZXing.Common.DecodingOptions() With {
                    .TryHarder = True,
                    .PossibleFormats = New List(Of ZXing.BarcodeFormat) From {ZXing.BarcodeFormat.QR_CODE}
                }
            }
            Dim resultat = lecteur.Decode(image)
            Return If(resultat Is Nothing, "", resultat.Text)
        End Using
    End Function
End Class
