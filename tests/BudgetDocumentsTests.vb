Imports System.Reflection
Imports Microsoft.Data.Sqlite

''' <summary>
''' Budget and document panels built directly on a BaseLocale, without the running program. The
''' tests read their grids and private dialogs through reflection.
''' </summary>
Public Class BudgetDocumentsTests

    Private Shared Function Ecran(titre As String) As EcranDefinition
        ' First throws if no screen has this title, so a renamed screen fails the test at once.
        Return Catalogue.CreerEcrans().First(Function(e) e.Titre = titre)
    End Function

    Private Shared Function Titres(groupe As String) As List(Of String)
        ' Returns every screen title of the group, in catalogue order. The tests open each one.
        Return Catalogue.CreerEcrans().Where(Function(e) e.Groupe = groupe).Select(Function(e) e.Titre).ToList()
    End Function

    Private Shared Function Grille(panneau As Control) As DataGridView
        ' Reads the panel's private field "tableau". If the field is renamed, GetField returns
        ' Nothing and the call throws.
        Return CType(panneau.GetType().GetField("tableau", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(panneau), DataGridView)
    End Function

    ''' <summary>The cells the grid shows, row by row, keyed by column name.</summary>
    Private Shared Function Lignes(panneau As Control) As List(Of Dictionary(Of String, String))
        ' Builds one dictionary per grid row, keyed by column name. Convert.ToString turns an
        ' empty cell into "". Two columns with the same name would make ToDictionary throw.
        Return Grille(panneau).Rows.Cast(Of DataGridViewRow)().Select(Function(r) r.Cells.Cast(Of DataGridViewCell)().ToDictionary(Function(c) c.OwningColumn.Name, Function(c) Convert.ToString(c.Value))).ToList()
    End Function

    Private Shared Function Geld(montant As Decimal) As String
        ' Formats with "N2" in the current culture, the same way the panels format, so the
        ' comparisons do not depend on the machine's culture.
        Return montant.ToString("N2")
    End Function

    ''' <summary>
    ''' Fills the database with one record for each budget and document screen. EcransTests reuses
    ''' this data. All dates are built from today, so the records fall in the current month and year
    ''' on any day the tests run.
    ''' </summary>
    Friend Shared Sub Remplir(cn As SqliteConnection)
        Dim aujourdhui = Date.Today.ToString("yyyy-MM-dd")
        Dim mois = Date.Today.Month.ToString()
        Dim annee = Date.Today.Year.ToString()
        ' The opening balance 250000 appears as 2500 in the forecast check below, so amounts in
        ' the bank tables are hundredths.
        BaseDeTest.Executer(cn, "INSERT INTO banque_comptes(nom,devise,solde_initial,date_initiale) VALUES('Privé','CHF',250000,$p0)", aujourdhui)
        ' The correction is left out of the real spending.
        BaseDeTest.Executer(cn, "INSERT INTO banque_mouvements(compte_id,date_operation,libelle,montant,categorie,source) VALUES(1,$p0,'Migros',-12540,'Alimentation','manuel'),(1,$p0,'Coop',-4000,'Alimentation','manuel'),(1,$p0,'Erreur',-9999,'Alimentation','correction')", aujourdhui)
        ' Sets a 500 budget for food in the current month and year.
        BaseDeTest.AjouterFiche(cn, "Mon budget mensuel", "Mois", mois, "Année", annee, "Catégorie", "Alimentation", "Budget prévu", "500")
        ' The annual sheet matches the monthly one, so reconciliation has nothing to write.
        Dim annuel As New List(Of String) From {"Année", annee, "Catégorie", "Alimentation"}
        Dim nomsMois = {"Janvier", "Février", "Mars", "Avril", "Mai", "Juin", "Juillet", "Août", "Septembre", "Octobre", "Novembre", "Décembre"}
        ' Twelve month-and-amount pairs, with 500 only in the current month, so the annual plan
        ' totals the same 500 as the monthly sheet.
        For i = 0 To 11 : annuel.AddRange({nomsMois(i), If(i + 1 = Date.Today.Month, "500", "0")}) : Next
        BaseDeTest.AjouterFiche(cn, "Budget annuel", annuel.ToArray())
        ' A 180 bill due today and still to pay. It feeds both the calendar and the cash forecast.
        BaseDeTest.AjouterFiche(cn, "Toutes mes factures", "Bénéficiaire", "EWZ", "Objet", "Électricité", "Montant (CHF)", "180", "Date d’échéance", aujourdhui, "Statut", "À payer")
        BaseDeTest.AjouterFiche(cn, "Accueil - Tâches", "Titre", "Renouveler passeport", "Date", aujourdhui, "Priorité", "Normale", "Statut", "À faire")
        BaseDeTest.AjouterFiche(cn, "Tous mes revenus", "Source du revenu", "Salaire", "Montant net", "5000", "Date prévue", aujourdhui)
        ' An expense of 1200 a year, due in ten days.
        BaseDeTest.AjouterFiche(cn, "Dépenses annuelles à prévoir", "Dépense", "Assurance auto", "Catégorie", "Assurances", "Montant annuel", "1200", "Date d’échéance", Date.Today.AddDays(10).ToString("yyyy-MM-dd"))
        BaseDeTest.AjouterFiche(cn, "Objectifs d’épargne", "Nom de l’objectif", "Vacances", "Montant cible", "2000", "Montant déjà épargné", "500", "Versement mensuel", "150", "Date cible", Date.Today.AddYears(1).ToString("yyyy-MM-dd"))
        BaseDeTest.AjouterFiche(cn, "Dépenses partagées", "Dépense", "Courses", "Montant", "100", "Personne 1", "Alice", "Personne 2", "Bob", "Part personne 1 (%)", "60", "Part personne 2 (%)", "40", "Payé personne 1", "70", "Payé personne 2", "30", "Déjà remboursé", "0")
        BaseDeTest.AjouterFiche(cn, "Scénarios de budget", "Nom du scénario", "Plan A", "Revenus mensuels", "6000", "Loyer", "1800", "Assurances", "400", "Autres dépenses", "1500", "Épargne souhaitée", "800", "Date d’application", aujourdhui)
        ' This document's date is written day first, unlike the yyyy-MM-dd dates of the other
        ' records. Its empty file gives the state "Sans fichier".
        BaseDeTest.AjouterFiche(cn, "Mes documents", "Nom du document", "Contrat de bail", "Type de document", "Contrat", "Date du document", Date.Today.ToString("dd.MM.yyyy"), "Fichier", "")
        ' Points to a file under Rapports that does not exist, so the archives show the state
        ' "Manquant".
        BaseDeTest.AjouterFiche(cn, "Rapports générés", "Nom du document", "Bilan.pdf", "Type de document", "PDF", "Date du document", aujourdhui, "Fichier", "Rapports/absent.pdf")
    End Sub

    <Fact>
    Public Sub LesEcransBudgetOuvrentEtMontrentLesValeursCalculees()
        ' On the blank database, each panel of the group must be built and disposed without
        ' throwing.
        Using depot As New BaseLocale()
            For Each titre In Titres("Budget et calendrier")
                Using New PanneauBudget(depot, Ecran(titre), "fr", Sub(x) Return) : End Using
            Next
            ' Reading writes nothing; a real budget write stays refused.
            Assert.Throws(Of InvalidOperationException)(Sub() depot.AppliquerMutationsBudgets({New BaseLocale.MutationBudget("Budget annuel", Nothing)}))
        End Using
        ' Using builds its resources in order, so the fill is in place before BaseLocale opens the
        ' file, and the original file is restored last.
        Using essai As New BaseDeTest(AddressOf Remplir), depot As New BaseLocale()
            ' Each panel is built once, and its rows are read straight after construction.
            Dim vues = Titres("Budget et calendrier").ToDictionary(Function(t) t, Function(t) Lignes(New PanneauBudget(depot, Ecran(t), "fr", Sub(x) Return)))
            Dim mensuel = vues("Mon budget mensuel").Single()
            ' Spent is 125.40 + 40.00 = 165.40, and the 99.99 correction is left out. Available is
            ' 500 − 165.40 = 334.60.
            Assert.Equal({Geld(500), Geld(165.4D), Geld(334.6D)}, {mensuel("Prévu"), mensuel("Dépensé"), mensuel("Disponible")})
            ' The annual plan is 500, since only the current month is non-zero. The real annual
            ' spending is the same 165.40.
            Assert.Equal({Geld(500), Geld(165.4D)}, {vues("Budget annuel").Single()("Annuel prévu"), vues("Budget annuel").Single()("Annuel réel")})
            ' The expense due in ten days is filtered out, so the check holds whether or not the
            ' calendar lists it. Sorting removes any dependence on order.
            Assert.Equal({"Électricité", "Renouveler passeport", "Salaire"}, vues("Calendrier").Select(Function(l) l("Événement")).Where(Function(e) e <> "Assurance auto").OrderBy(Function(e) e))
            ' The first forecast row: 2500 − 165.40 − 99.99 + 5000 − 180 = 7054.61. The correction
            ' counts in the balance even though it is left out of spending.
            Assert.Equal(Geld(2500 - 165.4D - 99.99D + 5000 - 180), vues("Prévisions de trésorerie").First()("Solde prévu"))
            ' The amount to set aside is 1200 / 12 = 100 a month, due in ten days.
            Assert.Equal({Geld(100), "Dans 10 j"}, {vues("Dépenses annuelles à prévoir").Single()("À réserver / mois"), vues("Dépenses annuelles à prévoir").Single()("Délai")})
            ' The amount left to save is 2000 − 500 = 1500.
            Assert.Equal({Geld(1500), "En cours"}, {vues("Objectifs d’épargne").Single()("Restant"), vues("Objectifs d’épargne").Single()("État")})
            ' Person 1 owes 60 of the 100 but paid 70. Person 2 owes 40 but paid 30, so person 2
            ' repays 10 to person 1.
            Assert.Equal({"Bob", "Alice", Geld(10)}, {vues("Dépenses partagées").Single()("Qui rembourse"), vues("Dépenses partagées").Single()("À rembourser à"), vues("Dépenses partagées").Single()("Reste à rembourser")})
            ' 6000 − 1800 − 400 − 1500 − 800 = 1500 left available.
            Assert.Equal(Geld(1500), vues("Scénarios de budget").Single()("Disponible"))
        End Using
    End Sub

    ''' <summary>
    ''' Opens a modal dialog through ouvrir, runs lire on it once it shows, then closes it.
    ''' </summary>
    Private Shared Sub PendantDialogue(ouvrir As Action, lire As Action(Of Form))
        ' This Windows Forms timer ticks on the UI thread. ShowDialog keeps pumping messages, so
        ' ticks still arrive while ouvrir is blocked inside it.
        Dim minuterie As New Timer With {.Interval = 100}
        AddHandler minuterie.Tick, Sub()
                                       ' Ticks that come before the dialog has shown find no modal
                                       ' form and return.
                                       Dim dialogue = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Modal)
                                       If dialogue Is Nothing Then Return
                                       ' The timer stops before lire runs, so a second tick cannot
                                       ' act on the same dialog.
                                       minuterie.Stop()
                                       Try
                                           lire(dialogue)
                                       Finally
                                           ' Closing in Finally ends ShowDialog even when lire
                                           ' throws. Otherwise ouvrir would never return.
                                           dialogue.Close()
                                       End Try
                                   End Sub
        minuterie.Start()
        ouvrir()
        ' The timer is disposed only after the modal call has returned.
        minuterie.Dispose()
    End Sub

    Private Shared Function Descendants(c As Control) As IEnumerable(Of Control)
        ' Lists every nested control recursively, each parent before its children.
        Return c.Controls.Cast(Of Control)().SelectMany(Function(e) {e}.Concat(Descendants(e)))
    End Function

    ''' <summary>
    ''' Second case: the shares are 100/0 and the payments 70/30, so person 1 repays person 2's 30.
    ''' Third case: 80 + 30 = 110 paid against 100, an overshoot of 10.
    ''' </summary>
    <Theory>
    <InlineData("60", "70", "CONSEIL", "Bob rembourse Alice : {0}", 10)>
    <InlineData("100", "70", "ATTENTION : Bob a une part de 0 %, mais a payé {0} CHF", "Alice rembourse Bob : {0}", 30)>
    <InlineData("60", "80", "SAISIE INVALIDE — PAIEMENT AU BÉNÉFICIAIRE REFUSÉ", "Dépassement : {0} CHF", 10)>
    Public Sub LExplicationDuPartageSuitLaSaisie(part1 As String, paye1 As String, debut As String, suite As String, montant As Decimal)
        ' Person 2's share is 100 minus person 1's, and person 2 always paid 30.
        Dim valeurs As New Dictionary(Of String, String) From {
            {"Dépense", "Courses"}, {"Montant", "100"}, {"Personne 1", "Alice"}, {"Personne 2", "Bob"},
            {"Part personne 1 (%)", part1}, {"Part personne 2 (%)", (100 - CInt(part1)).ToString()},
            {"Payé personne 1", paye1}, {"Payé personne 2", "30"}, {"Déjà remboursé", "0"}}
        Using depot As New BaseLocale(), hote As New Form()
            Dim panneau As New PanneauBudget(depot, Ecran("Dépenses partagées"), "fr", Sub(x) Return)
            ' The panel is placed in a form, as it is inside the program, before its editor opens.
            hote.Controls.Add(panneau)
            Dim explication = "", etiquettes As New List(Of String)
            ' The private Editer method is called with no existing record and the given values,
            ' and its modal dialog opens.
            PendantDialogue(Sub() GetType(PanneauBudget).GetMethod("Editer", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(panneau, {Nothing, valeurs}),
                            Sub(dialogue)
                                ' The explanation is the dialog's only read-only text box. Single
                                ' fails the test if there is more than one.
                                explication = Descendants(dialogue).OfType(Of TextBox)().Single(Function(t) t.ReadOnly).Text
                                etiquettes.AddRange(Descendants(dialogue).OfType(Of Label)().Select(Function(l) l.Text).Where(Function(t) t.StartsWith("Payé au bénéficiaire")))
                            End Sub)
            Assert.StartsWith(String.Format(debut, Geld(montant)), explication)
            Assert.Contains(String.Format(suite, Geld(montant)), explication)
            ' Each "Payé au bénéficiaire" label holds the person on its second line.
            Assert.Equal({"par Alice (CHF)", "par Bob (CHF)"}, etiquettes.Select(Function(t) t.Split({Environment.NewLine}, StringSplitOptions.None)(1)))
        End Using
    End Sub

    <Fact>
    Public Sub LesEcransDocumentsListentEtLEnregistrementEstRefuse()
        ' Every document panel must open and be disposed on the blank database.
        Using depot As New BaseLocale()
            For Each titre In Titres("Documents et rapports")
                Using New PanneauDocuments(depot, Ecran(titre), "fr", Sub(x) Return) : End Using
            Next
        End Using
        Using essai As New BaseDeTest(AddressOf Remplir), depot As New BaseLocale(), hote As New Form()
            Dim vues = Titres("Documents et rapports").ToDictionary(Function(t) t, Function(t) New PanneauDocuments(depot, Ecran(t), "fr", Sub(x) Return))
            Assert.Equal("Contrat de bail", Lignes(vues("Mes documents")).Single()("Document"))
            ' Both the PDF screen and the Excel export list the bill by its subject.
            Assert.Equal("Électricité", Lignes(vues("Créer un PDF")).Single()("Objet"))
            Assert.Equal("Électricité", Lignes(vues("Exporter vers Excel")).Single()("Objet"))
            Assert.Equal({"Bilan.pdf|Manquant", "Contrat de bail|Sans fichier"}, Lignes(vues("Archives annuelles")).Select(Function(l) l("Document") & "|" & l("État")).OrderBy(Function(t) t))
            hote.Controls.Add(vues("Mes documents"))
            Dim refus As Exception = Nothing
            ' The private EditerDocument method opens the editor for a new document.
            ' Record.Exception captures whatever the Save click throws inside the dialog.
            PendantDialogue(Sub() GetType(PanneauDocuments).GetMethod("EditerDocument", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(vues("Mes documents"), {Nothing}),
                            Sub(dialogue)
                                refus = Record.Exception(Sub() Descendants(dialogue).OfType(Of Button)().First(Function(b) b.Text = "Enregistrer").PerformClick())
                            End Sub)
            Assert.IsType(Of InvalidOperationException)(refus)
            ' The refusal message must mention the evaluation version.
            Assert.Contains("évaluation", refus.Message)
        End Using
    End Sub

    <Fact>
    Public Sub LOrigineDesArchivesGardeSesPropresLignesEtLaCarteDesRapportsSuit()
        Using essai As New BaseDeTest(AddressOf Remplir), depot As New BaseLocale()
            Dim archives As New PanneauDocuments(depot, Ecran("Archives annuelles"), "fr", Sub(x) Return)
            ' Reads a private field of the archives panel by name.
            Dim champ = Function(nom As String) GetType(PanneauDocuments).GetField(nom, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(archives)
            ' Each case holds the origin filter index, the only document expected, and the
            ' expected text of the reports label.
            For Each cas In {({1, "Contrat de bail", "0"}), ({2, "Bilan.pdf", "1"})}
                ' Setting SelectedIndex refreshes the grid and the label before the assertions
                ' read them.
                CType(champ("filtreOrigineArchives"), ComboBox).SelectedIndex = CInt(cas(0))
                Assert.Equal({cas(1)}, Lignes(archives).Select(Function(l) l("Document")))
                Assert.Equal(cas(2), CType(champ("lblRapportsArchives"), Label).Text)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub UnDocumentPresentSOuvreParXdgOpen()
        ' The folder name contains a space, and so does the file below, so the path must reach the
        ' opener as one argument.
        Dim dossier = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "xdg " & Guid.NewGuid().ToString("N"))).FullName
        Dim fichier = IO.Path.Combine(dossier, "bail 2024.pdf"), releve = IO.Path.Combine(dossier, "releve")
        IO.File.WriteAllText(fichier, "%PDF")
        ' This script stands in for xdg-open. It writes its first argument, followed by a newline,
        ' into the record file.
        IO.File.WriteAllText(IO.Path.Combine(dossier, "xdg-open"), $"#!/bin/sh{vbLf}echo ""$1"" > ""{releve}""{vbLf}")
        ' WaitForExit makes sure the script is executable before anything runs it.
        Process.Start("chmod", "+x """ & IO.Path.Combine(dossier, "xdg-open") & """").WaitForExit()
        Dim chemin = Environment.GetEnvironmentVariable("PATH")
        ' Putting the folder first on PATH, with Unix's ":" separator, makes this script the
        ' xdg-open that is found.
        Environment.SetEnvironmentVariable("PATH", dossier & ":" & chemin)
        Try
            Using essai As New BaseDeTest(Sub(cn) BaseDeTest.AjouterFiche(cn, "Mes documents", "Nom du document", "Bail", "Fichier", fichier)), depot As New BaseLocale()
                Dim panneau As New PanneauDocuments(depot, Ecran("Mes documents"), "fr", Sub(x) Return)
                ' The first row is selected so that OuvrirSelection has a document to open.
                Grille(panneau).Rows(0).Selected = True
                GetType(PanneauDocuments).GetMethod("OuvrirSelection", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(panneau, Nothing)
                ' The wait goes on until the record ends with a newline, so the file is not read
                ' while half written. It must hold exactly the full path.
                Assert.Equal(fichier & vbLf, ProgrammeEnMarche.Attendre(Function() If(IO.File.Exists(releve) AndAlso IO.File.ReadAllText(releve).EndsWith(vbLf), IO.File.ReadAllText(releve), Nothing), 10))
            End Using
        Finally
            ' Restores PATH and removes the folder even when the test fails.
            Environment.SetEnvironmentVariable("PATH", chemin)
            IO.Directory.Delete(dossier, True)
        End Try
    End Sub
End Class
