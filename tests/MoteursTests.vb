Imports System.IO
Imports System.Reflection
Imports System.Text

''' <summary>
''' The engines behind the evaluation gate, called directly: the Swiss QR reading, the bank
''' statement import and the e-banking PDFs.
''' </summary>
Public Class MoteursTests

    ' A QR-IBAN (IID 31999) with a QRR reference whose last digit is the mod 10 check digit.
    Private Const QrIban As String = "CH4431999123000889012"
    Private Const ReferenceQrr As String = "210000000003139471430009017"

    ''' <summary>
    ''' Builds a Swiss QR payload, one field per LF-separated line. The header is followed by the
    ''' creditor (address type S plus six fields), seven empty ultimate-creditor fields, amount,
    ''' currency, debtor, reference type, reference, message and the EPD trailer. The optional
    ''' parameters let a test spoil one field.
    ''' </summary>
    Private Shared Function Charge(Optional iban As String = QrIban, Optional reference As String = ReferenceQrr) As String
        Return String.Join(vbLf, {"SPC", "0200", "1", iban,
            "S", "Robert Schneider AG", "Rue du Lac", "1268", "8001", "Zürich", "CH",
            "", "", "", "", "", "", "",
            "1949.75", "CHF",
            "S", "Pia-Maria Rutschmann-Schnyder", "Grosse Marktgasse", "28", "9400", "Rorschach", "CH",
            "QRR", reference, "Facture 2026-03", "EPD"})
    End Function

    ''' <summary>
    ''' The Guid keeps each path unique, so tests never share a file; every caller deletes its own.
    ''' </summary>
    Private Shared Function Fichier(extension As String) As String
        Return Path.Combine(Path.GetTempPath(), "PaiementsProMoteurs_" & Guid.NewGuid().ToString("N") & extension)
    End Function

    ''' <summary>A two-page PDF whose second page shows the image, as uncompressed grey pixels.</summary>
    Private Shared Sub PdfImageEnPage2(chemin As String, image As Bitmap)
        ' Each character holds one pixel's red channel, 0 to 255, used as its grey level. Code
        ' page 28591 later turns each character into exactly one byte, so the stream length in
        ' characters equals its length in bytes.
        Dim pixels As New StringBuilder()
        For y = 0 To image.Height - 1
            For x = 0 To image.Width - 1
                pixels.Append(ChrW(image.GetPixel(x, y).R))
            Next
        Next
        ' Scales the unit image to 300 by 300 points at (150, 400); q and Q save and restore the
        ' graphics state around it.
        Dim dessin = "q 300 0 0 300 150 400 cm /Im1 Do Q"
        ' Objects are numbered 1 to 6 in array order. Page 3 has no contents, so the first page is
        ' blank and the image is only on page 4, the second page.
        Dim objets = {"<< /Type /Catalog /Pages 2 0 R >>",
            "<< /Type /Pages /Kids [3 0 R 4 0 R] /Count 2 >>",
            "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] >>",
            "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /XObject << /Im1 6 0 R >> >> /Contents 5 0 R >>",
            "<< /Length " & dessin.Length & " >>" & vbLf & "stream" & vbLf & dessin & vbLf & "endstream",
            "<< /Type /XObject /Subtype /Image /Width " & image.Width & " /Height " & image.Height & " /ColorSpace /DeviceGray /BitsPerComponent 8 /Length " & pixels.Length & " >>" & vbLf & "stream" & vbLf & pixels.ToString() & vbLf & "endstream"}
        Dim pdf As New StringBuilder("%PDF-1.4" & vbLf)
        ' Offsets are taken from the StringBuilder length, which matches byte offsets only because
        ' every character is written as one byte.
        Dim positions As New List(Of Integer)
        For i = 0 To objets.Length - 1
            positions.Add(pdf.Length)
            pdf.Append(i + 1).Append(" 0 obj" & vbLf).Append(objets(i)).Append(vbLf & "endobj" & vbLf)
        Next
        ' The cross-reference table's own offset is kept for startxref in the trailer.
        Dim xref = pdf.Length
        ' Seven entries: the free object 0 plus the six objects. Each entry line is 20 bytes, with
        ' a trailing space before LF.
        pdf.Append("xref" & vbLf & "0 " & (objets.Length + 1) & vbLf & "0000000000 65535 f " & vbLf)
        ' Offsets are zero-padded to ten digits, as cross-reference entries require.
        For Each p In positions : pdf.Append(p.ToString("D10")).Append(" 00000 n " & vbLf) : Next
        pdf.Append("trailer" & vbLf & "<< /Size " & (objets.Length + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF")
        File.WriteAllBytes(chemin, Encoding.GetEncoding(28591).GetBytes(pdf.ToString()))
    End Sub

    <Fact>
    Public Sub LeQrSuisseSeLitDUnPngDUnPdfEnPage2EtDUnTexte()
        Dim png = Fichier(".png"), pdf = Fichier(".pdf"), txt = Fichier(".txt"), sansCode = Fichier(".pdf")
        Try
            ' UTF-8 is set so that "Zürich" survives the round trip.
            Dim ecrivain As New ZXing.BarcodeWriter With {.Format = ZXing.BarcodeFormat.QR_CODE,
                .Options = New ZXing.QrCode.QrCodeEncodingOptions With {.ErrorCorrection = ZXing.QrCode.Internal.ErrorCorrectionLevel.M, .CharacterSet = "UTF-8", .Width = 400, .Height = 400}}
            ' The same image is saved as a PNG and embedded in the PDF before it is disposed.
            Using image = ecrivain.Write(Charge())
                image.Save(png, Imaging.ImageFormat.Png)
                PdfImageEnPage2(pdf, image)
            End Using
            File.WriteAllText(txt, Charge(), Encoding.UTF8)
            ' A PDF from the program's own report writer, carrying a table but no QR code.
            RapportsBureautiques.CreerPdf(sansCode, "Échéances", New List(Of String) From {"Bénéficiaire"}, New List(Of List(Of String)) From {New List(Of String) From {"Zoé"}}, False)

            For Each chemin In {png, pdf, txt}
                ' All three sources must yield the exact payload text, line breaks included.
                Assert.Equal(Charge(), LecteurQrSuisse.LireFichier(chemin))
            Next
            ' A file without a code gives an empty string rather than an exception.
            Assert.Equal("", LecteurQrSuisse.LireFichier(sansCode))
            Dim lu = DonneesQrSuisse.Lire(LecteurQrSuisse.LireFichier(png))
            ' Ville is the creditor's town, Zürich, not the debtor's Rorschach.
            Assert.Equal({QrIban, "Robert Schneider AG", "Zürich", "QRR", ReferenceQrr}, {lu.Iban, lu.Creancier, lu.Ville, lu.TypeReference, lu.ReferencePaiement})
            Assert.Equal(1949.75D, lu.Montant)
        Finally
            For Each chemin In {png, pdf, txt, sansCode}
                File.Delete(chemin)
            Next
        End Try
    End Sub

    <Fact>
    Public Sub UnQrIbanOuUneReferenceQrAvecUneCleFausseEstRefuse()
        ' One digit changed in the account number, then the reference's check digit 7 made 8.
        Assert.Throws(Of InvalidDataException)(Function() DonneesQrSuisse.Lire(Charge(iban:="CH4431999123000889013")))
        ' Changing any one IBAN digit breaks the mod 97 check, and the QRR reference's last digit
        ' is its mod 10 check, so each payload must be rejected.
        Assert.Throws(Of InvalidDataException)(Function() DonneesQrSuisse.Lire(Charge(reference:="210000000003139471430009018")))
    End Sub

    <Fact>
    Public Sub UnReleveCsvEtUnCamtSImportentUneSeuleFois()
        Dim chemin = BaseDeTest.CopieVierge(), csv = Fichier(".csv"), camt = Fichier(".xml")
        ' Two identical rows in one file are two movements; the same file again adds nothing.
        File.WriteAllText(csv, "Date;Libellé;Montant;Référence" & vbLf & "02.03.2026;Loyer;-1200.00;R1" & vbLf & "05.03.2026;Café;-4.50;" & vbLf & "05.03.2026;Café;-4.50;" & vbLf)
        ' Two entries: a 250.00 credit with a servicer reference and unstructured remittance text,
        ' and an 80.00 debit whose label comes only from AddtlNtryInf.
        File.WriteAllText(camt, "<?xml version=""1.0"" encoding=""UTF-8""?><Document xmlns=""urn:iso:std:iso:20022:tech:xsd:camt.053.001.08""><BkToCstmrStmt><Stmt>" &
            "<Ntry><Amt Ccy=""CHF"">250.00</Amt><CdtDbtInd>CRDT</CdtDbtInd><BookgDt><Dt>2026-03-06</Dt></BookgDt><AcctSvcrRef>A1</AcctSvcrRef><NtryDtls><TxDtls><RmtInf><Ustrd>Remboursement</Ustrd></RmtInf></TxDtls></NtryDtls></Ntry>" &
            "<Ntry><Amt Ccy=""CHF"">80.00</Amt><CdtDbtInd>DBIT</CdtDbtInd><BookgDt><Dt>2026-03-07</Dt></BookgDt><AddtlNtryInf>Migros</AddtlNtryInf></Ntry>" &
            "</Stmt></BkToCstmrStmt></Document>")
        Try
            Using banque As New BanqueLocale(chemin)
                banque.EnregistrerCompte("Courant", "Banque", "", "CHF", 2000D)
                Dim compteId = banque.ListeComptes()(0).Key
                ' The preview counts three rows but writes nothing, as the empty movement table
                ' shows.
                Dim apercu = banque.PrevisualiserReleve(compteId, csv)
                Assert.Equal(3, apercu.ExtendedProperties("total"))
                Assert.Equal(0, banque.Mouvements().Rows.Count)

                ' Item1 counts rows added and Item2 counts rows already present. The second pass
                ' over each file adds nothing, yet the two identical Café rows were both kept the
                ' first time.
                Assert.Equal(Tuple.Create(3, 0), banque.ImporterReleve(compteId, csv))
                Assert.Equal(Tuple.Create(2, 0), banque.ImporterReleve(compteId, camt))
                Assert.Equal(Tuple.Create(0, 3), banque.ImporterReleve(compteId, csv))
                Assert.Equal(Tuple.Create(0, 2), banque.ImporterReleve(compteId, camt))
                ' Movements come back newest first: 07.03, 06.03, the two 05.03 rows, then 02.03.
                Assert.Equal({"Migros", "Remboursement", "Café", "Café", "Loyer"}, banque.Mouvements().Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Libellé"))))
                ' 2000 − 1200 − 4.50 − 4.50 + 250 − 80 = 961.
                Assert.Equal(961D.ToString("N2"), banque.Comptes().Rows(0)("Solde actuel"))
            End Using
        Finally
            For Each f In {chemin, csv, camt}
                File.Delete(f)
            Next
        End Try
    End Sub

    <Fact>
    Public Sub LesDeuxPdfEbankingPortentLesFacturesImpayees()
        Dim ebanking = Fichier(".pdf"), complet = Fichier(".pdf")
        Using New BaseDeTest(Sub(cn)
                                 ' AjouterFiche takes a sheet name, then field and value pairs.
                                 BaseDeTest.AjouterFiche(cn, "Bénéficiaires", "Nom du bénéficiaire", "Swisscom", "IBAN", "CH93 0076 2011 6238 5295 7")
                                 ' F-100 has no IBAN of its own, yet the PDFs must show Swisscom's
                                 ' IBAN without spaces, so it comes from the Bénéficiaires record.
                                 BaseDeTest.AjouterFiche(cn, "Toutes mes factures", "Numéro de facture", "F-100", "Bénéficiaire", "Swisscom", "Montant (CHF)", "120.50", "Statut", "À payer")
                                 BaseDeTest.AjouterFiche(cn, "Toutes mes factures", "Numéro de facture", "L-12", "Bénéficiaire", "Régie du Lac", "IBAN", QrIban, "Référence de paiement", ReferenceQrr, "Montant (CHF)", "850.00", "Statut", "À payer")
                                 ' Cancelled, so it must appear in neither PDF.
                                 BaseDeTest.AjouterFiche(cn, "Toutes mes factures", "Numéro de facture", "X-1", "Bénéficiaire", "Annulée SA", "Montant (CHF)", "99.00", "Statut", "Annulé")
                             End Sub)
            Try
                ' The window's "Créer les 2 PDF" asks for a folder, then calls these two writers
                ' on the unpaid bills that Factures gathers.
                Dim prive = BindingFlags.NonPublic Or BindingFlags.Static
                Using depot As New BaseLocale()
                    ' Factures is private, and its result is passed unchanged to both writers.
                    Dim factures = GetType(PreparationPaiementsPdf).GetMethod("Factures", prive).Invoke(Nothing, {depot})
                    GetType(PreparationPaiementsPdf).GetMethod("CreerRecapitulatif", prive).Invoke(Nothing, {ebanking, factures, False, New Date(2026, 3, 1)})
                    GetType(PreparationPaiementsPdf).GetMethod("CreerRecapitulatifComplet", prive).Invoke(Nothing, {complet, factures, False, New Date(2026, 3, 1)})
                End Using
                For Each chemin In {ebanking, complet}
                    ' Reading as Latin-1 maps each byte back to one character, so accented names
                    ' can be searched in the raw file.
                    Dim texte = Encoding.GetEncoding(28591).GetString(File.ReadAllBytes(chemin))
                    Assert.StartsWith("%PDF", texte)
                    ' "(…) Tj" is the PDF text-showing operator, so each value must be drawn as a
                    ' literal string. Amounts are matched by their opening only, in fr-CH N2 form.
                    For Each attendu In {"(Swisscom) Tj", "(CH9300762011623852957) Tj", "(Régie du Lac) Tj", "(" & QrIban & ") Tj", "(" & ReferenceQrr & ") Tj",
                                         "(" & 120.5D.ToString("N2", Globalization.CultureInfo.GetCultureInfo("fr-CH")), "(" & 850D.ToString("N2", Globalization.CultureInfo.GetCultureInfo("fr-CH"))}
                        Assert.Contains(attendu, texte)
                    Next
                    Assert.DoesNotContain("Annulée SA", texte)
                Next
            Finally
                ' Deleted inside the BaseDeTest scope, whether or not an assertion failed.
                File.Delete(ebanking)
                File.Delete(complet)
            End Try
        End Using
    End Sub
End Class
