Imports System.Text.Json

Public Class AideTests
    ''' <summary>
    ''' First throws when no screen has this exact French title, which fails the calling test.
    ''' </summary>
    Private Shared Function Ecran(titre As String) As EcranDefinition
        Return Catalogue.CreerEcrans().First(Function(e) e.Titre = titre)
    End Function

    <Theory>
    <InlineData("fr")>
    <InlineData("en")>
    Public Sub LeCentreDAideMontreLeSujetDeLEcranDansLaLangue(langue As String)
        ' Expected texts come from guide.json beside the test binary; matching on the French title
        ' picks the same topic for both languages.
        Dim sujet = JsonDocument.Parse(IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "Aide", "guide.json"))).RootElement.EnumerateArray().First(Function(s) s.GetProperty("title_fr").GetString() = "Bénéficiaires")
        Using aide As New CentreAide(langue, "Bénéficiaires")
            ' Single requires the help centre to hold exactly one RichTextBox.
            Dim texte = ProgrammeEnMarche.TousLesControles(aide).OfType(Of RichTextBox)().Single().Text
            Assert.StartsWith(sujet.GetProperty("title_" & langue).GetString(), texte)
            Assert.Contains(sujet.GetProperty("summary_" & langue).GetString(), texte)
            Assert.Contains(sujet.GetProperty("mistakes_" & langue).GetString(), texte)
        End Using
    End Sub

    <Fact>
    Public Sub LEcranDAideCompteLesSujetsEtLesGuidesLivres()
        Using programme As New ProgrammeEnMarche()
            programme.Appeler("AfficherEcran", Ecran("Aide et guide utilisateur"))
            Assert.Empty(programme.Boites)
            programme.Sur(Sub()
                              Dim etiquettes = ProgrammeEnMarche.TousLesControles(programme.Fenetre).OfType(Of Label)().ToList()
                              ' Each card is found by its caption label; its value is the first
                              ' other label in the same parent.
                              Dim carte = Function(titre As String) etiquettes.First(Function(l) l.Text = titre).Parent.Controls.OfType(Of Label)().First(Function(l) l.Text <> titre).Text
                              ' These counts are fixed in the test, so adding or removing help
                              ' topics or PDF guides requires updating them.
                              Assert.Equal("47", carte("RUBRIQUES D'AIDE"))
                              Assert.Equal("47", carte("PANNEAUX DÉCRITS"))
                              Assert.Equal("4", carte("GUIDES PDF"))
                          End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub MonMenageDisposeSaBarreDeFiltresEtSesActions()
        Using programme As New ProgrammeEnMarche()
            ' The language is changed before the screen is shown, so the screen is built again in
            ' each language.
            For Each langue In {"fr", "en"}
                programme.Appeler("ChangerLangue", langue)
                programme.Appeler("AfficherEcran", Ecran("Mon ménage"))
                Assert.Empty(programme.Boites)
                programme.Sur(Sub()
                                  ' The search box is taken as the first TextBox inside a
                                  ' FlowLayoutPanel; DirectCast throws if its grandparent is not
                                  ' the table.
                                  Dim recherche = ProgrammeEnMarche.TousLesControles(programme.Fenetre).OfType(Of TextBox)().First(Function(t) t.Parent IsNot Nothing AndAlso TypeOf t.Parent Is FlowLayoutPanel)
                                  Dim disposition = DirectCast(recherche.Parent.Parent, TableLayoutPanel)
                                  Assert.True(disposition.RowStyles(0).Height >= 62 AndAlso disposition.RowStyles(1).Height >= 86)
                                  Dim actions = disposition.GetControlFromPosition(0, 1)
                                  ' Passing b.Text as the message names the button whose text
                                  ' would be clipped.
                                  Assert.All(actions.Controls.OfType(Of Button)(), Sub(b) Assert.True(b.Width >= TextRenderer.MeasureText(b.Text, b.Font).Width, b.Text))
                              End Sub)
            Next
        End Using
    End Sub
End Class
