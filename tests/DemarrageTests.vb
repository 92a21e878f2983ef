Public Class DemarrageTests
    <Fact>
    Public Sub LeDemarrageOuvreLaFenetrePrincipaleEtLeFiltreBloqueLesBoutonsDeModification()
        Using programme As New ProgrammeEnMarche()
            Dim bouton As Button = Nothing
            Dim centre As Point
            programme.Sur(Sub()
                              bouton = ProgrammeEnMarche.TousLesControles(programme.Fenetre).OfType(Of Button)().First(Function(b) b.Text = "Enregistrer en PDF" AndAlso b.Visible)
                              centre = bouton.PointToScreen(New Point(bouton.Width \ 2, bouton.Height \ 2))
                          End Sub)
            Process.Start("xdotool", $"mousemove {centre.X} {centre.Y} click 1").WaitForExit()
            Dim boite = ProgrammeEnMarche.Attendre(Function() programme.FermerBoites().FirstOrDefault(), 10)
            Assert.StartsWith("Paiements Pro - Version d'évaluation", boite)
        End Using
    End Sub
End Class
