Public Class DemarrageTests
    Private Shared Sub Cliquer(controle As Control)
        Dim centre As Point = controle.Invoke(Function() controle.PointToScreen(New Point(controle.Width \ 2, controle.Height \ 2)))
        Process.Start("xdotool", $"mousemove {centre.X} {centre.Y} click 1").WaitForExit()
    End Sub

    <Fact>
    Public Sub LeDemarrageOuvreLaFenetrePrincipaleEtLeFiltreBloqueLesBoutonsDeModification()
        Using programme As New ProgrammeEnMarche()
            Dim bouton As Button = programme.Fenetre.Invoke(Function() ProgrammeEnMarche.TousLesControles(programme.Fenetre).OfType(Of Button)().First(Function(b) b.Text = "Enregistrer en PDF" AndAlso b.Visible))
            Cliquer(bouton)
            Dim boite = ProgrammeEnMarche.Attendre(Function() Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f IsNot programme.Fenetre AndAlso f.Visible), 10)
            Assert.Equal("Paiements Pro - Version d'évaluation", boite.Text)
            ' The box's own OK closes it.
            Cliquer(boite.Invoke(Function() ProgrammeEnMarche.TousLesControles(boite).OfType(Of Button)().Single()))
            ProgrammeEnMarche.Attendre(Function() If(boite.Visible, Nothing, boite), 10)
        End Using
    End Sub
End Class
