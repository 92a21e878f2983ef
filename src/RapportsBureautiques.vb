Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Xml.Linq

''' <summary>
''' Moteur commun des exports PDF et Excel de tous les écrans. Les valeurs arrivent déjà mises en
''' forme en texte ; le moteur n'écrit lui-même que le pied de page du PDF.
''' </summary>
Public NotInheritable Class RapportsBureautiques

    Private Sub New()
    End Sub

    ''' <summary>
    ''' When True, every export masks its IBAN columns the way the payee list does on screen.
    ''' </summary>
    Public Shared Property ConfidentialiteActive As Boolean

    ''' <summary>
    ''' Returns one cell per header for each row, missing cells as "". With ConfidentialiteActive,
    ''' a column whose header names an IBAN keeps its first 4 and last 4 characters around "••••";
    ''' values of 8 characters or fewer stay whole, as on screen.
    ''' </summary>
    Private Shared Function LignesExportees(colonnes As List(Of String), lignes As List(Of List(Of String))) As List(Of List(Of String))
        Return lignes.Select(Function(ligne) colonnes.Select(Function(colonne, i)
                                                                 Dim valeur As String = If(i < ligne.Count, If(ligne(i), ""), "")
                                                                 If ConfidentialiteActive AndAlso If(colonne, "").IndexOf("IBAN", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso valeur.Length > 8 Then
                                                                     valeur = valeur.Substring(0, 4) & "••••" & valeur.Substring(valeur.Length - 4)
                                                                 End If
                                                                 Return valeur
                                                             End Function).ToList()).ToList()
    End Function

    ''' <summary>
    ''' Writes a workbook with one sheet, named after the title: row 1 holds the headers and each
    ''' row follows, every cell an inline string. That is what LireXlsx reads back: sheet1 (there
    ''' is no Details sheet), its first row as headers, inlineStr cells by their column letters.
    ''' </summary>
    Public Shared Sub CreerExcel(chemin As String, titre As String, colonnes As List(Of String), lignes As List(Of List(Of String)), anglais As Boolean)
        Dim ns As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
        Dim nsR As XNamespace = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
        Dim nsRel As XNamespace = "http://schemas.openxmlformats.org/package/2006/relationships"
        Dim nsTypes As XNamespace = "http://schemas.openxmlformats.org/package/2006/content-types"
        Dim toutes As New List(Of List(Of String)) From {colonnes.Select(Function(c) If(c, "")).ToList()}
        toutes.AddRange(LignesExportees(colonnes, lignes))
        Dim feuille As New XElement(ns + "sheetData", toutes.Select(Function(ligne, r) New XElement(ns + "row", New XAttribute("r", r + 1),
            ligne.Select(Function(valeur, c) New XElement(ns + "c", New XAttribute("r", LettresColonne(c) & (r + 1).ToString(CultureInfo.InvariantCulture)), New XAttribute("t", "inlineStr"),
                New XElement(ns + "is", New XElement(ns + "t", New XAttribute(XNamespace.Xml + "space", "preserve"), valeur)))))))
        ' A sheet name holds at most 31 characters, none of : \ / ? * [ ], and no apostrophe at
        ' either end.
        Dim nomFeuille As String = New String(If(titre, "").Where(Function(c) ":\/?*[]".IndexOf(c) < 0).Take(31).ToArray()).Trim("'"c, " "c)
        If nomFeuille.Length = 0 Then nomFeuille = If(anglais, "Report", "Rapport")
        Dim relation = Function(type As String, cible As String) New XElement(nsRel + "Relationships",
            New XElement(nsRel + "Relationship", New XAttribute("Id", "rId1"), New XAttribute("Type", "http://schemas.openxmlformats.org/officeDocument/2006/relationships/" & type), New XAttribute("Target", cible)))
        Dim parties As New Dictionary(Of String, XElement) From {
            {"[Content_Types].xml", New XElement(nsTypes + "Types",
                New XElement(nsTypes + "Default", New XAttribute("Extension", "rels"), New XAttribute("ContentType", "application/vnd.openxmlformats-package.relationships+xml")),
                New XElement(nsTypes + "Default", New XAttribute("Extension", "xml"), New XAttribute("ContentType", "application/xml")),
                New XElement(nsTypes + "Override", New XAttribute("PartName", "/xl/workbook.xml"), New XAttribute("ContentType", "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml")),
                New XElement(nsTypes + "Override", New XAttribute("PartName", "/xl/worksheets/sheet1.xml"), New XAttribute("ContentType", "application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml")))},
            {"_rels/.rels", relation("officeDocument", "xl/workbook.xml")},
            {"xl/workbook.xml", New XElement(ns + "workbook", New XAttribute(XNamespace.Xmlns + "r", nsR.NamespaceName),
                New XElement(ns + "sheets", New XElement(ns + "sheet", New XAttribute("name", nomFeuille), New XAttribute("sheetId", 1), New XAttribute(nsR + "id", "rId1"))))},
            {"xl/_rels/workbook.xml.rels", relation("worksheet", "worksheets/sheet1.xml")},
            {"xl/worksheets/sheet1.xml", New XElement(ns + "worksheet", feuille)}}
        ' FileMode.Create replaces a file the save dialog has already agreed to overwrite.
        Using fichier As New FileStream(chemin, FileMode.Create, FileAccess.Write), archive As New ZipArchive(fichier, ZipArchiveMode.Create)
            For Each partie In parties
                Using flux As Stream = archive.CreateEntry(partie.Key).Open()
                    partie.Value.Save(flux, SaveOptions.DisableFormatting)
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Column letters from a 0-based index: 0 is "A", 25 "Z", 26 "AA".
    ''' </summary>
    Private Shared Function LettresColonne(index As Integer) As String
        Dim lettres As String = ""
        index += 1
        While index > 0
            index -= 1
            lettres = ChrW(AscW("A"c) + index Mod 26) & lettres
            index \= 26
        End While
        Return lettres
    End Function

    ''' <summary>
    ''' Writes the table on A4 landscape pages, 842 × 595 points, with the primitives and look of
    ''' the e-banking PDFs: title band and header band on every page, striped rows, and a footer
    ''' with the creation date and "page n of m".
    ''' </summary>
    Public Shared Sub CreerPdf(chemin As String, titre As String, colonnes As List(Of String), lignes As List(Of List(Of String)), anglais As Boolean)
        Dim valeurs As List(Of List(Of String)) = LignesExportees(colonnes, lignes)
        ' The 798 points from 22 to 820 are shared in proportion to each column's longest text,
        ' counted between 4 and 60 characters, so one long note does not crush the other columns.
        Dim poids As Double() = colonnes.Select(Function(colonne, i) CDbl(Math.Min(60, Math.Max(4, valeurs.Select(Function(ligne) ligne(i).Length).Concat({If(colonne, "").Length}).Max())))).ToArray()
        Dim positions As Double() = New Double(colonnes.Count) {}
        positions(0) = 22
        For i As Integer = 0 To colonnes.Count - 1
            positions(i + 1) = positions(i) + 798 * poids(i) / poids.Sum()
        Next
        Dim pages As New List(Of StringBuilder)()
        Dim page As StringBuilder = Nothing
        Dim y As Double = 0
        Dim nouvellePage As Action = Sub()
                                         page = New StringBuilder()
                                         pages.Add(page)
                                         PreparationPaiementsPdf.PdfBoite(page, 22, 595 - 66, 798, 43, "0.035 0.44 0.81")
                                         PreparationPaiementsPdf.PdfCellule(page, 32, 544, titre, 842 - 66, True, 17)
                                         PreparationPaiementsPdf.PdfBoite(page, 22, 595 - 110, 798, 31, "0.035 0.44 0.81")
                                         For i As Integer = 0 To colonnes.Count - 1
                                             PreparationPaiementsPdf.PdfCellule(page, positions(i), 595 - 99, colonnes(i), positions(i + 1) - positions(i), True, 10.5)
                                         Next
                                         ' Rows start at y = 462 and step down by 24 while y stays
                                         ' at 48 or more, which gives 18 rows per page.
                                         y = 595 - 133
                                     End Sub
        nouvellePage()
        For numero As Integer = 0 To valeurs.Count - 1
            If y < 48 Then nouvellePage()
            If numero Mod 2 = 0 Then PreparationPaiementsPdf.PdfBoite(page, 22, y - 8, 798, 24, "0.94 0.97 0.99")
            For i As Integer = 0 To colonnes.Count - 1
                PreparationPaiementsPdf.PdfCellule(page, positions(i), y, valeurs(numero)(i), positions(i + 1) - positions(i), taillePolice:=10)
            Next
            y -= 24
        Next
        ' The footer is added once the page count is known.
        Dim creation As String = Date.Now.ToString("dd.MM.yyyy HH:mm", CultureInfo.InvariantCulture)
        For n As Integer = 0 To pages.Count - 1
            PreparationPaiementsPdf.PdfCellule(pages(n), 22, 22, If(anglais, "Created on ", "Créé le ") & creation & "  |  Page " & (n + 1).ToString(CultureInfo.InvariantCulture) &
                                               If(anglais, " of ", " sur ") & pages.Count.ToString(CultureInfo.InvariantCulture), 798, taillePolice:=9)
        Next
        PreparationPaiementsPdf.EcrirePdf(chemin, pages, 842, 595)
    End Sub
End Class
