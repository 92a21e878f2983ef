''' <summary>
''' Runs the whole program through ProgrammeEnMarche and acts on it partly with real input events
''' sent by xdotool and partly with calls marshalled onto the program's UI thread by Invoke. Cliquer
''' turns a control's centre into screen coordinates and clicks there, so the click goes through the
''' same input path as a user's click. BoiteOuverte and BoutonVisible find the box that a click
''' opened and the button to press. The tests check that a blocked edit button shows the evaluation
''' box, that an exception raised inside a click becomes a message box without closing the main
''' window, that saved dates are read day first under both display formats, and that the English
''' help button opens the help centre. Tests that need data fill the database beside the program
''' through BaseDeTest before the program starts.
''' </summary>
Public Class DemarrageTests
    ''' <summary>
    ''' The control belongs to the program's UI thread, so its screen position is read through
    ''' Invoke. Integer division gives the centre. For example, a 120×30 button clicks at its local
    ''' point (60, 15).
    ''' </summary>
    Private Shared Sub Cliquer(controle As Control)
        Dim centre As Point = controle.Invoke(Function() controle.PointToScreen(New Point(controle.Width \ 2, controle.Height \ 2)))
        ' xdotool moves the real pointer and clicks. WaitForExit makes sure the click has been
        ' sent before the caller starts waiting for the box it opens.
        Process.Start("xdotool", $"mousemove {centre.X} {centre.Y} click 1").WaitForExit()
    End Sub

    <Fact>
    Public Sub LeDemarrageOuvreLaFenetrePrincipaleEtLeFiltreBloqueLesBoutonsDeModification()
        Using programme As New ProgrammeEnMarche()
            ' Only the first visible button with that text is taken, because hidden screens can
            ' hold buttons with the same text.
            Dim bouton As Button = programme.Fenetre.Invoke(Function() ProgrammeEnMarche.TousLesControles(programme.Fenetre).OfType(Of Button)().First(Function(b) b.Text = "Enregistrer en PDF" AndAlso b.Visible))
            Cliquer(bouton)
            ' Any visible form other than the main window counts as the box. Attendre keeps
            ' polling until the lambda returns something other than Nothing, for up to 10 of its
            ' units.
            Dim boite = ProgrammeEnMarche.Attendre(Function() Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f IsNot programme.Fenetre AndAlso f.Visible), 10)
            Assert.Equal("Paiements Pro - Version d'évaluation", boite.Text)
            ' The box's own OK closes it.
            Cliquer(boite.Invoke(Function() ProgrammeEnMarche.TousLesControles(boite).OfType(Of Button)().Single()))
            ' The lambda returns Nothing while the box is visible, so the wait ends only once the
            ' box has closed.
            ProgrammeEnMarche.Attendre(Function() If(boite.Visible, Nothing, boite), 10)
        End Using
    End Sub

    Private Shared Function BoiteOuverte(programme As ProgrammeEnMarche) As Form
        ' Returns the first visible form other than the main window, waiting for it in the same
        ' way as the first test.
        Return ProgrammeEnMarche.Attendre(Function() Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f IsNot programme.Fenetre AndAlso f.Visible), 10)
    End Function

    Private Shared Function BoutonVisible(programme As ProgrammeEnMarche, texte As String) As Button
        ' Runs on the UI thread and returns the first visible button whose text matches exactly.
        Return programme.Fenetre.Invoke(Function() ProgrammeEnMarche.TousLesControles(programme.Fenetre).OfType(Of Button)().First(Function(b) b.Text = texte AndAlso b.Visible))
    End Function

    <Fact>
    Public Sub UneErreurLeveeParUnClicSAfficheEtLeProgrammeContinue()
        Using programme As New ProgrammeEnMarche()
            ' Appeler runs the main window's AfficherEcran with the screen definition, just as
            ' choosing that screen from the menu would.
            programme.Appeler("AfficherEcran", Catalogue.CreerEcrans().First(Function(e) e.Titre = "Paiements effectués"))
            ' No row is selected, so the panel throws its own message from the click.
            Cliquer(BoutonVisible(programme, "Annuler le règlement"))
            Dim boite = BoiteOuverte(programme)
            Assert.Equal("Paiements Pro", boite.Text)
            ' The message is read from the private field msgbox_text of the box's own type,
            ' because the box exposes its text only through its caption.
            Assert.Equal("Sélectionnez une ligne dans le tableau.", boite.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(boite))
            Cliquer(boite.Invoke(Function() ProgrammeEnMarche.TousLesControles(boite).OfType(Of Button)().Single()))
            ProgrammeEnMarche.Attendre(Function() If(boite.Visible, Nothing, boite), 10)
            ' The main window must still be visible once the message box has closed, which shows
            ' that the exception from the click was caught and not raised further.
            Assert.True(CBool(programme.Fenetre.Invoke(Function() programme.Fenetre.Visible)))
        End Using
    End Sub

    Private Shared Function ChampPrive(cible As Object, nom As String) As Object
        ' Reads a private instance field by name. GetField returns Nothing if no field has that
        ' name, and GetValue on Nothing then throws.
        Return cible.GetType().GetField(nom, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(cible)
    End Function

    ''' <summary>
    ''' The forms save dates as dd.MM.yyyy whatever display format is chosen; under a month-first
    ''' format they must still be read day first.
    ''' </summary>
    <Theory>
    <InlineData("dd.MM.yyyy")>
    <InlineData("MM/dd/yyyy")>
    Public Sub LeFormatDeDateDuDemarrageDureEtLesDatesEnregistreesSeLisentJourAvantMois(formatDate As String)
        ' The first day of the current month, except in January, where the second day is used.
        Dim debutDuMois = New Date(Date.Today.Year, Date.Today.Month, If(Date.Today.Month = 1, 2, 1))
        Using essai As New BaseDeTest(Sub(cn)
                                 ' The date format preference is stored before start-up, so the
                                 ' program applies it when it launches.
                                 BaseDeTest.Executer(cn, "INSERT INTO preferences(cle,valeur) VALUES('reglage_dateFormat',$p0)", formatDate)
                                 BaseDeTest.AjouterFiche(cn, "Bénéficiaires", "Nom du bénéficiaire", "EWZ")
                                 BaseDeTest.AjouterFiche(cn, "Toutes mes factures", "Bénéficiaire", "EWZ", "Objet", "Électricité", "Montant (CHF)", "80", "Date d’échéance", debutDuMois.ToString("dd.MM.yyyy"), "Statut", "À payer")
                                 ' The day 25 cannot be a month, so this document's date only
                                 ' parses when read day first.
                                 BaseDeTest.AjouterFiche(cn, "Mes documents", "Nom du document", "Bail", "Date du document", "25.10.2026")
                                 ' This date is ambiguous: read day first it falls in March, and
                                 ' read month first it falls in May. The year filter and the March
                                 ' report below tell the two readings apart.
                                 BaseDeTest.AjouterFiche(cn, "Mes documents", "Nom du document", "Police", "Date du document", "05.03.2025")
                                 BaseDeTest.AjouterFiche(cn, "Toutes mes factures", "Bénéficiaire", "Helvetia", "Montant (CHF)", "120", "Date d’échéance", "05.03.2025", "Statut", "À payer")
                             End Sub), programme As New ProgrammeEnMarche()
            ' The dashboard shown at start-up reads the bill's date day first too.
            Assert.True(CBool(programme.Fenetre.Invoke(Function() ProgrammeEnMarche.TousLesControles(programme.Fenetre).OfType(Of DataGridView)().Any(Function(g) g.Rows.Cast(Of DataGridViewRow)().Any(Function(r) Equals(r.Cells(0).Value, "05.03.2025"))))))
            programme.Appeler("AfficherEcran", Catalogue.CreerEcrans().First(Function(e) e.Titre = "Mes documents"))
            Dim lignes As String() = programme.Fenetre.Invoke(Function()
                                                                  Dim panneau = ProgrammeEnMarche.TousLesControles(programme.Fenetre).OfType(Of PanneauDocuments)().Single()
                                                                  ' Choosing 2025 in the private year combo box
                                                                  ' refreshes the grid. Only the ambiguous document
                                                                  ' belongs to that year.
                                                                  CType(ChampPrive(panneau, "annee"), ComboBox).SelectedItem = "2025"
                                                                  Return CType(ChampPrive(panneau, "tableau"), DataGridView).Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells("Document").Value & " " & r.Cells("Date").Value)).ToArray()
                                                              End Function)
            Assert.Equal({"Police 05.03.2025"}, lignes)
            ' A PDF of March 2025 holds the bill due on 05.03.2025.
            programme.Appeler("AfficherEcran", Catalogue.CreerEcrans().First(Function(e) e.Titre = "Créer un PDF"))
            Dim facturesDeMars As Integer = programme.Fenetre.Invoke(Function()
                                                                         Dim panneau = ProgrammeEnMarche.TousLesControles(programme.Fenetre).OfType(Of PanneauDocuments)().Single()
                                                                         CType(ChampPrive(panneau, "debut"), DateTimePicker).Value = New Date(2025, 3, 1)
                                                                         CType(ChampPrive(panneau, "fin"), DateTimePicker).Value = New Date(2025, 3, 31)
                                                                         ' The private DonneesRapport method returns a tuple
                                                                         ' of headers and rows. Item2.Count is the number of
                                                                         ' rows the report would hold for the chosen range.
                                                                         Return CType(GetType(PanneauDocuments).GetMethod("DonneesRapport", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(panneau, Nothing), Tuple(Of List(Of String), List(Of List(Of String)))).Item2.Count
                                                                     End Function)
            ' Only one bill falls in this March range: the day-first 05.03 bill. The other bill
            ' falls in the current month.
            Assert.Equal(1, facturesDeMars)
            ' The budget calendar of this month lists the bill due on its first days.
            programme.Appeler("AfficherEcran", Catalogue.CreerEcrans().First(Function(e) e.Titre = "Calendrier"))
            Assert.True(CBool(programme.Fenetre.Invoke(Function() CType(ChampPrive(ProgrammeEnMarche.TousLesControles(programme.Fenetre).OfType(Of PanneauBudget)().Single(), "tableau"), DataGridView).Rows.Cast(Of DataGridViewRow)().Any(Function(r) Equals(r.Cells("Événement").Value, "Électricité")))))
            ' A new bill dated 05.03 and due 20.03 passes the date-order check and reaches the
            ' evaluation edition's refusal.
            programme.Appeler("AfficherEcran", Catalogue.CreerEcrans().First(Function(e) e.Titre = "Ajouter une facture"))
            Dim refus As String = programme.Fenetre.Invoke(Function()
                                                               Dim controles As New Dictionary(Of String, Control) From {
                                                                   {"Bénéficiaire", New TextBox With {.Text = "EWZ"}}, {"Objet", New TextBox With {.Text = "Gaz"}}, {"Montant (CHF)", New TextBox With {.Text = "50"}},
                                                                   {"Devise", New TextBox With {.Text = "CHF"}}, {"Compte à débiter", New ComboBox()},
                                                                   {"Date de facture", New DateTimePicker With {.Value = New Date(2025, 3, 5)}}, {"Date d’échéance", New DateTimePicker With {.Value = New Date(2025, 3, 20)}}}
                                                               Try
                                                                   ' The bill panel is taken from the window's private
                                                                   ' field panneauFacturesActuel. Reflection wraps any
                                                                   ' exception the method throws in a
                                                                   ' TargetInvocationException, so its inner message is
                                                                   ' the one checked.
                                                                   GetType(PanneauFactures).GetMethod("ValiderFormulaire", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(ChampPrive(programme.Fenetre, "panneauFacturesActuel"), {"Ajouter une facture", Nothing, controles, New Form()})
                                                               Catch ex As Reflection.TargetInvocationException
                                                                   Return ex.InnerException.Message
                                                               End Try
                                                               ' If nothing is thrown, the empty string makes the
                                                               ' StartsWith check below fail.
                                                               Return ""
                                                           End Function)
            Assert.StartsWith("Cette action est indisponible dans la version d'évaluation.", refus)
            ' The generic form reads the date it saved back into its picker.
            programme.Appeler("AfficherEcran", Catalogue.CreerEcrans().First(Function(e) e.Titre = "Mon ménage"))
            ' The picker comes from the window's private dictionary of the active form's fields,
            ' keyed by field label.
            Dim selecteur As DateTimePicker = programme.Fenetre.Invoke(Function() CType(ChampPrive(programme.Fenetre, "champsActifs"), Dictionary(Of String, Control))("Début de l’exercice"))
            programme.Appeler("RenseignerChamp", selecteur, "05.03.2025")
            ' After RenseignerChamp receives "05.03.2025", the picker must hold day 5 of month 3,
            ' not month 5 of day 3.
            Assert.Equal(New Date(2025, 3, 5), CDate(programme.Fenetre.Invoke(Function() selecteur.Value.Date)))
        End Using
    End Sub

    <Fact>
    Public Sub EnAnglaisUnBoutonDAideOuvreLeCentreDAide()
        Using programme As New ProgrammeEnMarche()
            ' The English flag button is found by its accessible name and clicked on the UI thread
            ' through Sur.
            programme.Sur(Sub() ProgrammeEnMarche.TousLesControles(programme.Fenetre).OfType(Of Button)().First(Function(b) b.AccessibleName = "English").PerformClick())
            programme.Appeler("AfficherEcran", Catalogue.CreerEcrans().First(Function(e) e.Titre = "Calendrier"))
            ' The help button's text is checked in English, which also shows that the language
            ' switch relabelled the screen.
            Cliquer(BoutonVisible(programme, "Calendar help"))
            Dim aide = BoiteOuverte(programme)
            Assert.IsType(Of CentreAide)(aide)
            ' The help centre is modal inside the click: the program is closed once it is gone.
            aide.Invoke(Sub() aide.Close())
            ' The wait ends once the help centre has been disposed.
            ProgrammeEnMarche.Attendre(Function() If(aide.IsDisposed, aide, Nothing), 10)
        End Using
    End Sub
End Class
