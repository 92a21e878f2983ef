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

    Private Shared Function BoiteOuverte(programme As ProgrammeEnMarche) As Form
        Return ProgrammeEnMarche.Attendre(Function() Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f IsNot programme.Fenetre AndAlso f.Visible), 10)
    End Function

    Private Shared Function BoutonVisible(programme As ProgrammeEnMarche, texte As String) As Button
        Return programme.Fenetre.Invoke(Function() ProgrammeEnMarche.TousLesControles(programme.Fenetre).OfType(Of Button)().First(Function(b) b.Text = texte AndAlso b.Visible))
    End Function

    <Fact>
    Public Sub UneErreurLeveeParUnClicSAfficheEtLeProgrammeContinue()
        Using programme As New ProgrammeEnMarche()
            programme.Appeler("AfficherEcran", Catalogue.CreerEcrans().First(Function(e) e.Titre = "Paiements effectués"))
            ' No row is selected, so the panel throws its own message from the click.
            Cliquer(BoutonVisible(programme, "Annuler le règlement"))
            Dim boite = BoiteOuverte(programme)
            Assert.Equal("Paiements Pro", boite.Text)
            Assert.Equal("Sélectionnez une ligne dans le tableau.", boite.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(boite))
            Cliquer(boite.Invoke(Function() ProgrammeEnMarche.TousLesControles(boite).OfType(Of Button)().Single()))
            ProgrammeEnMarche.Attendre(Function() If(boite.Visible, Nothing, boite), 10)
            Assert.True(CBool(programme.Fenetre.Invoke(Function() programme.Fenetre.Visible)))
        End Using
    End Sub

    <Fact>
    Public Sub LeFormatDeDateDuDemarrageDureEtLesDocumentsSeFiltrentParAnnee()
        Using essai As New BaseDeTest(Sub(cn)
                                 BaseDeTest.AjouterFiche(cn, "Mes documents", "Nom du document", "Bail", "Date du document", "25.10.2026")
                                 BaseDeTest.AjouterFiche(cn, "Mes documents", "Nom du document", "Police", "Date du document", "05.03.2025")
                                 BaseDeTest.AjouterFiche(cn, "Toutes mes factures", "Bénéficiaire", "Helvetia", "Montant (CHF)", "120", "Date d’échéance", "05.03.2025", "Statut", "À payer")
                             End Sub), programme As New ProgrammeEnMarche()
            ' The dashboard shown at start-up reads the bill's date day first too.
            Assert.True(CBool(programme.Fenetre.Invoke(Function() ProgrammeEnMarche.TousLesControles(programme.Fenetre).OfType(Of DataGridView)().Any(Function(g) g.Rows.Cast(Of DataGridViewRow)().Any(Function(r) Equals(r.Cells(0).Value, "05.03.2025"))))))
            programme.Appeler("AfficherEcran", Catalogue.CreerEcrans().First(Function(e) e.Titre = "Mes documents"))
            Dim lignes As String() = programme.Fenetre.Invoke(Function()
                                                                  Dim panneau = ProgrammeEnMarche.TousLesControles(programme.Fenetre).OfType(Of PanneauDocuments)().Single()
                                                                  Dim champ = Function(nom As String) GetType(PanneauDocuments).GetField(nom, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(panneau)
                                                                  CType(champ("annee"), ComboBox).SelectedItem = "2025"
                                                                  Return CType(champ("tableau"), DataGridView).Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells("Document").Value & " " & r.Cells("Date").Value)).ToArray()
                                                              End Function)
            Assert.Equal({"Police 05.03.2025"}, lignes)
        End Using
    End Sub

    <Fact>
    Public Sub EnAnglaisUnBoutonDAideOuvreLeCentreDAide()
        Using programme As New ProgrammeEnMarche()
            programme.Sur(Sub() ProgrammeEnMarche.TousLesControles(programme.Fenetre).OfType(Of Button)().First(Function(b) b.AccessibleName = "English").PerformClick())
            programme.Appeler("AfficherEcran", Catalogue.CreerEcrans().First(Function(e) e.Titre = "Calendrier"))
            Cliquer(BoutonVisible(programme, "Calendar help"))
            Dim aide = BoiteOuverte(programme)
            Assert.IsType(Of CentreAide)(aide)
            ' The help centre is modal inside the click: the program is closed once it is gone.
            aide.Invoke(Sub() aide.Close())
            ProgrammeEnMarche.Attendre(Function() If(aide.IsDisposed, aide, Nothing), 10)
        End Using
    End Sub
End Class
