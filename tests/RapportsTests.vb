Imports System.IO
Imports System.Reflection
Imports System.Text

''' <summary>
''' The export buttons are blocked in the evaluation edition, so these tests call the shared
''' engine directly and read its workbooks back with the import screen's own reader.
''' </summary>
Public Class RapportsTests

    ''' <summary>
    ''' Shared header order: the import reader's dictionary keys are compared with this list, so its
    ''' order is the expected column order.
    ''' </summary>
    Private Shared ReadOnly Colonnes As New List(Of String) From {"Bénéficiaire", "IBAN", "Référence"}

    ''' <summary>
    ''' The GUID makes each path unique, so tests running at the same time never share a file; each
    ''' test deletes its files only after all its asserts pass.
    ''' </summary>
    Private Shared Function Fichier(extension As String) As String
        Return Path.Combine(Path.GetTempPath(), "PaiementsProRapport_" & Guid.NewGuid().ToString("N") & extension)
    End Function

    ''' <summary>LireXlsx is private: the import screen calls it on the chosen file.</summary>
    Private Shared Function LireXlsx(chemin As String) As List(Of Dictionary(Of String, String))
        ' The method is shared, so it is invoked with Nothing as target; it returns one dictionary
        ' per data row, keyed by header in column order.
        Return DirectCast(GetType(PanneauDocuments).GetMethod("LireXlsx", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {chemin}), List(Of Dictionary(Of String, String)))
    End Function

    Private Shared Function TextePdf(chemin As String) As String
        ' Code page 28591 (ISO-8859-1) turns each byte into the character of the same value, so
        ' string positions equal byte offsets, which the startxref check needs, and WinAnsi byte
        ' 149 reads back as ChrW(149).
        Return Encoding.GetEncoding(28591).GetString(File.ReadAllBytes(chemin))
    End Function

    <Fact>
    Public Sub ExcelReluParLImportAvecLesMemesEntetesEtCellules()
        Dim chemin = Fichier(".xlsx")
        ' The brackets in the title and the &, < and > in a cell check escaping; the second row
        ' has only one cell, and the asserts expect the reader to fill the other two with empty
        ' strings.
        RapportsBureautiques.CreerExcel(chemin, "Échéances [mars]", Colonnes,
            New List(Of List(Of String)) From {New List(Of String) From {"Société Électrique", "CH9300762011623852957", "Référence n° 1 & <2>"},
                                               New List(Of String) From {"Zoé"}}, False)
        Dim lues = LireXlsx(chemin)
        Assert.Equal(Colonnes, lues(0).Keys.ToList())
        Assert.Equal({"Société Électrique", "CH9300762011623852957", "Référence n° 1 & <2>"}, lues(0).Values.ToArray())
        Assert.Equal({"Zoé", "", ""}, lues(1).Values.ToArray())
        File.Delete(chemin)
    End Sub

    <Fact>
    Public Sub PdfLisibleAvecTitreCelluleEtPlusieursPages()
        Dim chemin = Fichier(".pdf")
        ' Parentheses and backslashes must be escaped in PDF strings: "(réf) \40" must come out as
        ' "\(réf\) \\40", as the assert below checks.
        Dim lignes = Enumerable.Range(1, 40).Select(Function(i) New List(Of String) From {"Bénéficiaire " & i.ToString(), "", "(réf) \" & i.ToString()}).ToList()
        RapportsBureautiques.CreerPdf(chemin, "Échéances", Colonnes, lignes, True)
        Dim texte = TextePdf(chemin)
        Assert.StartsWith("%PDF", texte)
        Assert.EndsWith("%%EOF", texte)
        ' startxref must give the byte offset of the cross-reference table.
        Dim xref = CInt(texte.Split({"startxref" & Chr(10)}, StringSplitOptions.None)(1).Split(Chr(10))(0))
        Assert.Equal("xref", texte.Substring(xref, 4))
        Assert.Contains("(Échéances) Tj", texte)
        Assert.Contains("(\(réf\) \\40) Tj", texte)
        ' 18 rows per page: 40 rows take three pages, each with its footer.
        Assert.Contains("/Count 3 ", texte)
        Assert.Contains("Page 3 of 3) Tj", texte)
        File.Delete(chemin)
    End Sub

    <Theory>
    <InlineData(True, "CH93••••2957")>
    <InlineData(False, "CH9300762011623852957")>
    Public Sub ConfidentialiteMasqueLesIbanDansLesDeuxFormats(active As Boolean, attendu As String)
        Dim excel = Fichier(".xlsx")
        Dim pdf = Fichier(".pdf")
        Dim lignes As New List(Of List(Of String)) From {New List(Of String) From {"Zoé", "CH9300762011623852957", "RF18539007547034"}}
        ' The setting is shared, so it is saved here and restored in Finally; other tests then see
        ' the old value even if an export throws.
        Dim avant = RapportsBureautiques.ConfidentialiteActive
        Try
            RapportsBureautiques.ConfidentialiteActive = active
            RapportsBureautiques.CreerExcel(excel, "Bénéficiaires", Colonnes, lignes, False)
            RapportsBureautiques.CreerPdf(pdf, "Bénéficiaires", Colonnes, lignes, False)
        Finally
            RapportsBureautiques.ConfidentialiteActive = avant
        End Try
        ' With masking on, the expected IBAN keeps its first four and last four characters; the
        ' reference column stays unmasked in both cases.
        Dim lue = LireXlsx(excel)(0)
        Assert.Equal(attendu, lue("IBAN"))
        Assert.Equal("RF18539007547034", lue("Référence"))
        ' In the PDF the bullet is WinAnsi byte 149.
        Assert.Contains("(" & attendu.Replace("•"c, ChrW(149)) & ") Tj", TextePdf(pdf))
        File.Delete(excel)
        File.Delete(pdf)
    End Sub

    <Fact>
    Public Sub AccueilResteIndicatifEgaleRevenusMoinsAPayerMoinsPayees()
        Dim chemin = Fichier(".xlsx")
        ' The expected balance comes from 1000 − 120.5 − 30 = 849.5, and the workbook must hold
        ' exactly five indicator rows.
        RapportAccueil.CreerExcel(chemin, 3, 120.5D, 30D, 1000D, False)
        Dim lues = LireXlsx(chemin)
        Assert.Equal(5, lues.Count)
        Assert.Equal((849.5D).ToString("N2"), lues.Single(Function(l) l("Indicateur") = "Reste indicatif (CHF)")("Valeur"))
        File.Delete(chemin)
    End Sub
    <Fact>
    Public Sub ComparaisonAnnuelleMontreLaCategorieEnregistreeAvecDesEspaces()
        ' Amounts are stored in hundredths: −150000 must appear as 1,500.00 CHF and −160000 as
        ' 1,600.00 CHF in the "en" format given to the panel.
        Using essai As New BaseDeTest(Sub(cn)
                                          BaseDeTest.Executer(cn, "INSERT INTO banque_comptes(nom,devise,solde_initial,date_initiale) VALUES('Privé','CHF',500000,'2025-01-01')")
                                          ' The rent is stored with spaces around its category; the other category must not count.
                                          BaseDeTest.Executer(cn, "INSERT INTO banque_mouvements(compte_id,date_operation,libelle,montant,categorie,source) VALUES(1,'2025-03-05','Loyer',-150000,' Loyer ','manuel'),(1,'2026-03-05','Loyer',-160000,' Loyer ','manuel'),(1,'2026-03-10','Migros',-20000,'Alimentation','manuel')")
                                      End Sub), depot As New BaseLocale(), panneau As New PanneauStatistiques(depot, Catalogue.CreerEcrans().First(Function(e) e.Titre = "Comparaison annuelle"), "en", Sub(x) Return)
            ' The years, the category list and the grid are private fields of the panel, read by
            ' name through reflection.
            Dim champ = Function(nom As String) GetType(PanneauStatistiques).GetField(nom, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(panneau)
            CType(champ("annee1"), NumericUpDown).Value = 2025
            CType(champ("annee2"), NumericUpDown).Value = 2026
            ' The user clicks the rent entry as the list shows it.
            Dim categories = CType(champ("categories"), ComboBox)
            ' The match uses Contains, so the entry is found however the list pads " Loyer "; if
            ' no entry matches, FindIndex gives −1 and nothing is selected.
            categories.SelectedIndex = categories.Items.Cast(Of Object)().ToList().FindIndex(Function(c) Convert.ToString(c).Contains("Loyer"))
            ' Row 2 is the third row of the grid's table; its values must match the two March rent
            ' amounts. The Migros row, in another category, must not be counted.
            Dim mars = CType(CType(champ("liste"), DataGridView).DataSource, DataTable).Rows(2)
            Assert.Equal("1,500.00 CHF", mars("Expenses year 1"))
            Assert.Equal("1,600.00 CHF", mars("Expenses year 2"))
        End Using
    End Sub
End Class
