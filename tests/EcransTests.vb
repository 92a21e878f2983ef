Imports Microsoft.Data.Sqlite

''' <summary>
''' Checks the screens inside the running program: statuses translated into English, and every
''' catalogue screen opening in both languages on a blank or a filled database with no message box.
''' </summary>
Public Class EcransTests
    ''' <summary>The budget and documents data, plus a payee, a partial payment and a stored password.</summary>
    Private Shared Sub Remplir(cn As SqliteConnection)
        ' Builds on the budget and document data. The account created there, with id 1, is the
        ' account debited below.
        BudgetDocumentsTests.Remplir(cn)
        BaseDeTest.AjouterFiche(cn, "Bénéficiaires", "Nom du bénéficiaire", "EWZ", "Ville", "Zürich", "IBAN", "CH9300762011623852957", "Catégorie", "Énergie")
        BaseDeTest.AjouterFiche(cn, "Mon ménage", "Personne", "Alice", "Rôle", "Titulaire", "Actif", "Oui")
        ' Password "mot de passe sûr" (PBKDF2-SHA256, 210 000 iterations, salt 00..0F).
        BaseDeTest.Executer(cn, "INSERT INTO preferences(cle,valeur) VALUES('securite_sel',$p0),('securite_hash',$p1)", "AAECAwQFBgcICQoLDA0ODw==", "sCkdDNgtAgrdkzbII7tO5gezxZ47ao1pvJJfvQLPfiU=")
        ' A second connection opens the same file while cn stays open, and posts an 80 payment
        ' against the only bill.
        Using banque As New BanqueLocale(BaseDeTest.CheminProgramme)
            ' Only one row exists for the bill screen, so the scalar query returns its id.
            banque.ComptabiliserFiche("Toutes mes factures", CLng(BaseDeTest.Executer(cn, "SELECT id FROM fiches WHERE ecran='Toutes mes factures'")), 1, Date.Today, 80D)
        End Using
    End Sub

    <Theory>
    <InlineData("Calendrier", "À faire", "To do")>
    <InlineData("À payer bientôt", "À payer", "To pay")>
    <InlineData("Mon ménage", "Oui", "Yes")>
    Public Sub EnAnglaisLesStatutsDesListesSontTraduits(titre As String, francais As String, anglais As String)
        Using base As New BaseDeTest(Sub(cn)
                                         BudgetDocumentsTests.Remplir(cn)
                                         BaseDeTest.AjouterFiche(cn, "Mon ménage", "Personne", "Alice", "Actif", "Oui")
                                     End Sub), programme As New ProgrammeEnMarche()
            programme.Sur(Sub() ProgrammeEnMarche.TousLesControles(programme.Fenetre).OfType(Of Button)().First(Function(b) b.AccessibleName = "English").PerformClick())
            programme.Appeler("AfficherEcran", Catalogue.CreerEcrans().First(Function(e) e.Titre = titre))
            ' The cell's Value still holds the stored French status, while FormattedValue is what
            ' the grid displays. The test finds the first cell whose Value is the French text and
            ' checks the displayed form.
            Dim affiche = programme.Fenetre.Invoke(Function() ProgrammeEnMarche.TousLesControles(programme.Fenetre).OfType(Of DataGridView)().SelectMany(Function(g) g.Rows.Cast(Of DataGridViewRow)()).SelectMany(Function(r) r.Cells.Cast(Of DataGridViewCell)()).First(Function(c) Equals(c.Value, francais)).FormattedValue)
            Assert.Equal(anglais, affiche)
        End Using
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub ChaqueEcranSOuvreDansLesDeuxLangues(rempli As Boolean)
        ' The blank case passes a fill that does nothing, so only the shipped blank file is used.
        Using base As New BaseDeTest(If(rempli, AddressOf Remplir, Sub(cn) Return)), programme As New ProgrammeEnMarche()
            If rempli Then
                ' The start-up prompt asks for the stored password and accepts the right one.
                Dim invite = ProgrammeEnMarche.Attendre(Function() Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Text = "Déverrouiller Paiements Pro" AndAlso f.Visible))
                ' Enter on the password box, as a user does: the filter lets keys to a text box through.
                invite.Invoke(Sub() ProgrammeEnMarche.TousLesControles(invite).OfType(Of TextBox)().Single().Text = "mot de passe sûr")
                ' xdotool sends Return to whichever window has focus, which is the prompt just
                ' filled in.
                Process.Start("xdotool", "key Return").WaitForExit()
                ' Waits for the prompt to hide, which means the password was accepted.
                ProgrammeEnMarche.Attendre(Function() If(invite.Visible, Nothing, invite))
            End If
            Assert.True(programme.Fenetre.Visible)
            For Each drapeau In {"English", "Français"}
                programme.Sur(Sub() ProgrammeEnMarche.TousLesControles(programme.Fenetre).OfType(Of Button)().First(Function(b) b.AccessibleName = drapeau).PerformClick())
                ' LanguePourEvaluation follows the flag that was clicked last.
                Assert.Equal(If(drapeau = "English", "en", "fr"), programme.Fenetre.LanguePourEvaluation)
                For Each ecran In Catalogue.CreerEcrans()
                    programme.Appeler("AfficherEcran", ecran)
                    ' Boites collects every message box the program showed. Any box means a screen
                    ' failed to open, and the assertion message lists the flag, the screen and the
                    ' box texts.
                    Assert.True(programme.Boites.Count = 0, drapeau & " · " & ecran.Titre & " : " & String.Join(" | ", programme.Boites))
                Next
            Next
        End Using
    End Sub
End Class
