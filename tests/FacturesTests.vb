Imports System.Reflection

''' <summary>
''' The bills and payments screens (PanneauFactures) on a filled database, and the bank postings
''' their payment buttons make. The buttons that write are blocked by the evaluation filter, so
''' the postings are the BanqueLocale calls the panel makes, on the same file.
''' </summary>
Public Class FacturesTests

    ''' <summary>
    ''' Builds a bill panel for a catalogue screen directly on the database, in French, with a
    ''' callback that does nothing.
    ''' </summary>
    Private Shared Function Panneau(depot As BaseLocale, titre As String) As PanneauFactures
        Return New PanneauFactures(depot, Catalogue.CreerEcrans().First(Function(e) e.Titre = titre), "fr", Sub(x) Return)
    End Function

    ''' <summary>
    ''' Depth-first search through the child controls in order. It returns the first control of type
    ''' T, checking a parent before its children, or Nothing if there is none.
    ''' </summary>
    Private Shared Function Controle(Of T As Control)(racine As Control) As T
        For Each enfant As Control In racine.Controls
            If TypeOf enfant Is T Then Return DirectCast(enfant, T)
            Dim trouve = Controle(Of T)(enfant)
            If trouve IsNot Nothing Then Return trouve
        Next
        Return Nothing
    End Function

    Private Shared Function Lignes(p As PanneauFactures) As DataRow()
        ' Reads the DataTable bound to the first grid, so values come back as the panel stored
        ' them rather than as the grid formats them.
        Return DirectCast(Controle(Of DataGridView)(p).DataSource, DataTable).Rows.Cast(Of DataRow)().ToArray()
    End Function

    Private Shared Function Facture(cn As Microsoft.Data.Sqlite.SqliteConnection, numero As String, beneficiaire As String, montant As String, Optional devise As String = "CHF") As Long
        ' Every bill starts with the status "À payer". Its subject is built from its number, and
        ' its amount is given as text.
        Return BaseDeTest.AjouterFiche(cn, "Toutes mes factures", "Numéro de facture", numero, "Bénéficiaire", beneficiaire, "Objet", "Facture " & numero, "Montant (CHF)", montant, "Devise", devise, "Statut", "À payer")
    End Function

    Private Shared Function Compte(cn As Microsoft.Data.Sqlite.SqliteConnection, nom As String, devise As String, Optional actif As Integer = 1) As Long
        ' An opening balance of 50000 is shown as 500.00 by the assertions below, which treat it
        ' as hundredths. actif defaults to 1, and 0 makes the account inactive.
        Return CLng(BaseDeTest.Executer(cn, "INSERT INTO banque_comptes(nom,devise,solde_initial,date_initiale,actif) VALUES($p0,$p1,50000,'2026-01-01',$p2); SELECT last_insert_rowid();", nom, devise, actif))
    End Function

    <Fact>
    Public Sub LaRechercheFiltreLaListeDesFacturesSansTenirCompteDeLaCasse()
        Using New BaseDeTest(Sub(cn)
                                 Facture(cn, "F-100", "Swisscom", "120.00")
                                 Facture(cn, "L-12", "Régie du Lac", "1850.00")
                             End Sub)
            Using depot As New BaseLocale()
                Dim p = Panneau(depot, "Toutes mes factures")
                Assert.Equal(2, Lignes(p).Length)
                Dim recherche = Controle(Of TextBox)(p)
                recherche.Text = "SWISS"
                ' The upper-case search term still matches the payee written in mixed case, and
                ' only that bill stays in the table.
                Assert.Equal({"F-100"}, Lignes(p).Select(Function(r) CStr(r("N°"))))
                recherche.Text = "1850"
                ' The search also matches the amount text, so "1850" keeps only the second bill.
                Assert.Equal({"L-12"}, Lignes(p).Select(Function(r) CStr(r("N°"))))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub UnReglementPartielPuisLeSoldeBaissentLeResteEtLeCompteEtSontListes()
        Dim factureId, compteId As Long
        Using New BaseDeTest(Sub(cn)
                                 factureId = Facture(cn, "F-100", "Swisscom", "100.00")
                                 compteId = Compte(cn, "Courant", "CHF")
                             End Sub)
            Using depot As New BaseLocale(), banque As New BanqueLocale(depot.Chemin)
                ' The call of the panel's "Confirmer le débit" (Regler).
                banque.ComptabiliserFiche("Toutes mes factures", factureId, compteId, Date.Today, 40D)
                ' 100 − 40 leaves 60 due on the bill.
                Assert.Equal(60D, banque.ResteFiche("Toutes mes factures", factureId))
                ' The account balance drops from 500.00 to 460.00.
                Assert.Equal(460D.ToString("N2"), banque.Comptes().Rows(0)("Solde actuel"))
                ' A bill with a remainder above zero appears in the partial payments list.
                Assert.Equal({"F-100"}, Lignes(Panneau(depot, "Paiements partiels")).Select(Function(r) CStr(r("N°"))))

                ' Paying the remaining 60 brings the bill to 0 and the balance to 400.00.
                banque.ComptabiliserFiche("Toutes mes factures", factureId, compteId, Date.Today, 60D)
                Assert.Equal(0D, banque.ResteFiche("Toutes mes factures", factureId))
                Assert.Equal(400D.ToString("N2"), banque.Comptes().Rows(0)("Solde actuel"))
                Dim paiements = Lignes(Panneau(depot, "Paiements effectués"))
                ' Each payment is one movement whose reference is the screen title, '#' and the
                ' bill's id.
                Assert.Equal({"Toutes mes factures #" & factureId, "Toutes mes factures #" & factureId}, paiements.Select(Function(r) CStr(r("Référence"))))
                ' The later payment of 60 is expected to be listed before the earlier payment of
                ' 40.
                Assert.Equal({60D.ToString("N2"), 40D.ToString("N2")}, paiements.Select(Function(r) CStr(r("Débit"))))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub LesFacturesCocheesSeReglentEnUneSeuleFois()
        Dim premiere, seconde, compteId As Long
        Using New BaseDeTest(Sub(cn)
                                 premiere = Facture(cn, "F-100", "Swisscom", "120.00")
                                 seconde = Facture(cn, "F-101", "Sunrise", "80.00")
                                 compteId = Compte(cn, "Courant", "CHF")
                             End Sub)
            Using depot As New BaseLocale(), banque As New BanqueLocale(depot.Chemin)
                ' The call of the panel's "Confirmer le règlement" (ReglerFacturesCochees).
                Dim total = banque.ComptabiliserFacturesGroupees({
                    New BanqueLocale.OrdrePaiementGroupe With {.Ecran = "Toutes mes factures", .FicheId = premiere, .CompteId = compteId, .Montant = 120D},
                    New BanqueLocale.OrdrePaiementGroupe With {.Ecran = "Toutes mes factures", .FicheId = seconde, .CompteId = compteId, .Montant = 30D}}, Date.Today)
                ' The grouped call returns the sum of its orders: 120 + 30 = 150.
                Assert.Equal(150D, total)
                Assert.Equal(0D, banque.ResteFiche("Toutes mes factures", premiere))
                ' The second bill keeps 80 − 30 = 50 still due.
                Assert.Equal(50D, banque.ResteFiche("Toutes mes factures", seconde))
                ' One movement is recorded per order, so the two orders make two payment rows.
                Assert.Equal(2, Lignes(Panneau(depot, "Paiements effectués")).Length)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub SeulsLesComptesActifsDeLaDeviseDeLaFactureSontProposes()
        Dim euro As Long
        Using New BaseDeTest(Sub(cn)
                                 Compte(cn, "Courant", "CHF")
                                 euro = Compte(cn, "Euro", "EUR")
                                 Compte(cn, "Ancien euro", "EUR", 0)
                             End Sub)
            Using depot As New BaseLocale(), banque As New BanqueLocale(depot.Chemin)
                ' The filter of each bill's card in ReglerFacturesCochees, for a bill in "eur".
                Dim proposes = banque.ListeComptes(True).Where(Function(c) banque.DeviseCompte(c.Key).Equals("eur", StringComparison.OrdinalIgnoreCase))
                Assert.Equal({euro}, proposes.Select(Function(c) c.Key))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub LHistoriqueListeLesPdfNommesCommePreparationPaiementsPdfLesNomme()
        ' The history reads a Rapports/Ebanking folder beside the database, so the test writes its
        ' files there.
        Dim dossier = IO.Path.Combine(IO.Path.GetDirectoryName(BaseDeTest.CheminProgramme), "Rapports", "Ebanking")
        IO.Directory.CreateDirectory(dossier)
        ' The names follow the pattern the monthly PDF preparation uses: a timestamp,
        ' "_Paiement_", the bill number and a year_month suffix. The year and month in that suffix
        ' give the month column expected below.
        Dim nom = Date.Now.ToString("yyyyMMdd_HHmmss_fff", Globalization.CultureInfo.InvariantCulture) & "_Paiement_F-100_2026_03"
        IO.File.WriteAllText(IO.Path.Combine(dossier, nom & "_Ebanking.pdf"), "%PDF-1.4")
        IO.File.WriteAllText(IO.Path.Combine(dossier, nom & "_Complet.pdf"), "%PDF-1.4")
        Try
            Using depot As New BaseLocale()
                Dim p = Panneau(depot, "Factures à payer")
                Dim lues As New List(Of String)
                ' The window is modal: a timer reads its list once it shows, then closes it.
                Dim minuterie As New Timer With {.Interval = 100}
                AddHandler minuterie.Tick, Sub()
                                               ' The last visible form is the history window, which
                                               ' opens modally inside the reflected call below.
                                               Dim fenetre = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Visible)
                                               If fenetre Is Nothing Then Return
                                               minuterie.Stop()
                                               For Each ligne As DataGridViewRow In Controle(Of DataGridView)(fenetre).Rows
                                                   ' Cells 1 to 3 hold the month, the kind of PDF and
                                                   ' the file name.
                                                   lues.Add(String.Join(" | ", ligne.Cells(1).Value, ligne.Cells(2).Value, ligne.Cells(3).Value))
                                               Next
                                               fenetre.Close()
                                           End Sub
                minuterie.Start()
                GetType(PanneauFactures).GetMethod("ConsulterHistoriquePdfMensuels", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(p, Nothing)
                minuterie.Dispose()
                Assert.Equal({"mars 2026 | PDF e-banking | " & nom & "_Ebanking.pdf", "mars 2026 | PDF complet | " & nom & "_Complet.pdf"}.OrderBy(Function(x) x), lues.OrderBy(Function(x) x))
            End Using
        Finally
            ' The Finally removes the whole Rapports folder, even if an assertion failed.
            IO.Directory.Delete(IO.Path.Combine(IO.Path.GetDirectoryName(BaseDeTest.CheminProgramme), "Rapports"), True)
        End Try
    End Sub

    <Fact>
    Public Sub LePdfDuMoisPorteLaFactureCocheeMemeApresUnClicSurUnEnTete()
        ' Returns day j of the current month in the dd.MM.yyyy form the bill forms save.
        Dim jour = Function(j As Integer) New Date(Date.Today.Year, Date.Today.Month, j).ToString("dd.MM.yyyy")
        Dim dossier = IO.Path.Combine(IO.Path.GetTempPath(), "PaiementsProPdf_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dossier)
        Using New BaseDeTest(Sub(cn)
                                 ' Two bills share the same IBAN and payment reference and differ
                                 ' only in payee and due day.
                                 For Each f In {({"Zurich", jour(5)}), ({"Assura", jour(20)})}
                                     BaseDeTest.AjouterFiche(cn, "Toutes mes factures", "Bénéficiaire", f(0), "Date d’échéance", f(1), "IBAN", "CH9300762011623852957", "Référence de paiement", "RF18539007547034", "Montant (CHF)", "100.00", "Statut", "À payer")
                                 Next
                             End Sub)
            Try
                Using depot As New BaseLocale()
                    Dim cochee As String = Nothing, fini = False
                    ' The window and its save dialog are modal: a timer acts in them as the user does.
                    Dim minuterie As New Timer With {.Interval = 100}
                    AddHandler minuterie.Tick, Sub()
                                                   Dim fenetre = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Visible)
                                                   If fenetre Is Nothing Then Return
                                                   Dim prive = BindingFlags.NonPublic Or BindingFlags.Instance
                                                   ' A form of type "DialogForm" is Mono's save dialog.
                                                   ' Its private owner field leads to the FileDialog,
                                                   ' whose file name box and Save button the test uses.
                                                   If fenetre.GetType().Name = "DialogForm" Then
                                                       ' Mono's save dialog: type the path, then press its Save button.
                                                       Dim dialogue = fenetre.GetType().GetField("owner", prive).GetValue(fenetre)
                                                       CType(GetType(FileDialog).GetField("fileNameComboBox", prive).GetValue(dialogue), ComboBox).Text = IO.Path.Combine(dossier, "Mois.pdf")
                                                       CType(GetType(FileDialog).GetField("openSaveButton", prive).GetValue(dialogue), Button).PerformClick()
                                                   ElseIf fenetre.Text <> "Préparer les paiements pour l'e-banking" Then
                                                       ' Any other window, such as a message box, is closed
                                                       ' so that the flow can continue.
                                                       fenetre.Close()
                                                   ElseIf fini Then
                                                       ' Once the PDFs exist, the timer stops and the
                                                       ' preparation window closes, which returns the
                                                       ' reflected call.
                                                       minuterie.Stop()
                                                       fenetre.Close()
                                                   ElseIf cochee Is Nothing Then
                                                       Dim liste = Controle(Of DataGridView)(fenetre)
                                                       ' Row index −1 gives the header cell's rectangle. A
                                                       ' click at its centre reaches the grid's
                                                       ' OnMouseClick the same way a user's click would,
                                                       ' and sorts the column.
                                                       Dim entete = liste.GetCellDisplayRectangle(liste.Columns("Bénéficiaire").Index, -1, False)
                                                       GetType(DataGridView).GetMethod("OnMouseClick", prive).Invoke(liste, {New MouseEventArgs(MouseButtons.Left, 1, entete.X + entete.Width \ 2, entete.Y + entete.Height \ 2, 0)})
                                                       For Each ligne As DataGridViewRow In liste.Rows
                                                           ' After the sort, only the row now shown first is
                                                           ' checked in column 0, and its payee is recorded.
                                                           ligne.Cells(0).Value = (ligne.Index = 0)
                                                       Next
                                                       cochee = CStr(liste.Rows(0).Cells("Bénéficiaire").Value)
                                                       Dim creer = ProgrammeEnMarche.TousLesControles(fenetre).OfType(Of Button)().First(Function(b) b.Text = "Créer les 2 PDF")
                                                       ' BeginInvoke lets this tick return first. The click
                                                       ' then opens the modal save dialog, which later
                                                       ' ticks fill in. fini becomes true only after
                                                       ' PerformClick has returned.
                                                       fenetre.BeginInvoke(Sub()
                                                                               creer.PerformClick()
                                                                               fini = True
                                                                           End Sub)
                                                   End If
                                               End Sub
                    minuterie.Start()
                    GetType(PanneauFactures).GetMethod("PreparerPdfMois", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Panneau(depot, "Factures à payer"), Nothing)
                    minuterie.Dispose()
                    ' Code page 28591 (Latin-1) maps each byte to one character, so the PDF's text
                    ' operators can be searched as a string.
                    Dim texte = Text.Encoding.GetEncoding(28591).GetString(IO.File.ReadAllBytes(IO.Path.Combine(dossier, "Mois_Ebanking.pdf")))
                    ' "(payee) Tj" is the PDF operator that draws that text, so the checked bill
                    ' must be in the e-banking PDF.
                    Assert.Contains("(" & cochee & ") Tj", texte)
                    ' The bill that was not checked must not appear anywhere in the file.
                    Assert.DoesNotContain(If(cochee = "Assura", "Zurich", "Assura"), texte)
                End Using
            Finally
                IO.Directory.Delete(dossier, True)
                ' The preparation also writes into Rapports beside the database, so that folder is
                ' removed as well when it exists.
                Dim rapports = IO.Path.Combine(IO.Path.GetDirectoryName(BaseDeTest.CheminProgramme), "Rapports")
                If IO.Directory.Exists(rapports) Then IO.Directory.Delete(rapports, True)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub UnReglementRefuseNEcritRien()
        Dim factureId, autre, annulee, compteId, inactif, regle As Long
        Using New BaseDeTest(Sub(cn)
                                 factureId = Facture(cn, "F-100", "Swisscom", "100.00")
                                 autre = Facture(cn, "F-101", "Sunrise", "50.00")
                                 annulee = BaseDeTest.AjouterFiche(cn, "Toutes mes factures", "Numéro de facture", "F-102", "Montant (CHF)", "80.00", "Statut", "Annulé")
                                 compteId = Compte(cn, "Courant", "CHF")
                                 inactif = Compte(cn, "Fermé", "CHF", 0)
                                 regle = BaseDeTest.AjouterFiche(cn, "Paiements réguliers", "Bénéficiaire", "Swisscom", "Montant habituel", "40.00")
                             End Sub)
            Using depot As New BaseLocale(), banque As New BanqueLocale(depot.Chemin)
                ' Debiting an inactive account is refused.
                Assert.Throws(Of InvalidOperationException)(Sub() banque.ComptabiliserFiche("Toutes mes factures", factureId, inactif, Date.Today, 40D))
                ' 100.01 is more than the 100 still due, so it is refused.
                Assert.Throws(Of InvalidOperationException)(Sub() banque.ComptabiliserFiche("Toutes mes factures", factureId, compteId, Date.Today, 100.01D))
                ' A record from the regular payments screen is refused with ArgumentException, not
                ' InvalidOperationException.
                Assert.Throws(Of ArgumentException)(Sub() banque.ComptabiliserFiche("Paiements réguliers", regle, compteId, Date.Today, 40D))
                ' A cancelled bill is not paid, and keeps its status.
                Assert.Throws(Of InvalidOperationException)(Sub() banque.ComptabiliserFiche("Toutes mes factures", annulee, compteId, Date.Today, 80D))
                Assert.Equal("Annulé", depot.Lire("Toutes mes factures").First(Function(f) f.Id = annulee).Valeurs("Statut"))
                ' In a group, one order over its remainder turns the whole group down.
                Assert.Throws(Of InvalidOperationException)(Sub() banque.ComptabiliserFacturesGroupees({
                    New BanqueLocale.OrdrePaiementGroupe With {.Ecran = "Toutes mes factures", .FicheId = factureId, .CompteId = compteId, .Montant = 30D},
                    New BanqueLocale.OrdrePaiementGroupe With {.Ecran = "Toutes mes factures", .FicheId = autre, .CompteId = compteId, .Montant = 50.01D}}, Date.Today))
                ' Nothing from any refused call was written: the first bill still owes 100 and the
                ' bank holds no movements.
                Assert.Equal(100D, banque.ResteFiche("Toutes mes factures", factureId))
                Assert.Equal(0, banque.Mouvements().Rows.Count)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub UneFactureOuverteDepuisLAccueilSOuvreDansSaFiche()
        Dim id As Long
        Using donnees As New BaseDeTest(Sub(cn)
                                            Facture(cn, "F-100", "Swisscom", "120.00")
                                            id = Facture(cn, "F-101", "Sunrise", "80.00")
                                        End Sub), programme As New ProgrammeEnMarche()
            ' The call of the home panels' double-click on a bill row.
            programme.Appeler("OuvrirFicheDepuisAccueil", "Toutes mes factures", id)
            ' Each recorded box text is cut at its first colon. Exactly one box must open, and it
            ' must be the bill's record.
            Assert.Equal({"Fiche — Facture"}, programme.Boites.Select(Function(b) b.Substring(0, b.IndexOf(":"c))))
            ' The surrounding spaces make the match the whole number F-101, not a part of a longer
            ' number.
            Assert.Contains(" F-101 ", programme.Boites(0))
            Assert.DoesNotContain("F-100", programme.Boites(0))
        End Using
    End Sub

    <Fact>
    Public Sub LeSecondFiltreFaitCeQueDisentSesChoix()
        Using New BaseDeTest(Sub(cn)
                                 Dim compteId = Compte(cn, "Courant", "CHF")
                                 Dim a = Facture(cn, "F-100", "Swisscom", "100.00")
                                 Dim b = Facture(cn, "F-101", "Sunrise", "200.00")
                                 BaseDeTest.AjouterFiche(cn, "Toutes mes factures", "Numéro de facture", "F-102", "Montant (CHF)", "50.00", "Statut", "Annulé")
                                 Using banque As New BanqueLocale(BaseDeTest.CheminProgramme)
                                     ' Both bills are left partly paid: 40 of 100 and 180 of 200
                                     ' are still due.
                                     banque.ComptabiliserFiche("Toutes mes factures", a, compteId, Date.Today, 60D)
                                     banque.ComptabiliserFiche("Toutes mes factures", b, compteId, Date.Today, 20D)
                                     ' A bank proof is attached to the first movement listed, so
                                     ' exactly one of the two payments has a proof.
                                     BaseDeTest.AjouterFiche(cn, "Justificatifs bancaires", "Mouvement bancaire", CStr(banque.Mouvements().Rows(0)("ID")))
                                 End Using
                             End Sub)
            Using depot As New BaseLocale()
                Dim choix = Function(titre As String, index As Integer)
                                Dim p = Panneau(depot, titre)
                                ' Setting SelectedIndex on the panel's first combo box refreshes
                                ' the table. Results are sorted so that order does not matter.
                                Controle(Of ComboBox)(p).SelectedIndex = index
                                Return Lignes(p).Select(Function(r) CStr(r(If(titre = "Paiements effectués", "Référence", "N°")))).OrderBy(Function(x) x).ToArray()
                            End Function
                ' Choices 1 and 2 of the partial payments filter each keep a different one of the
                ' two partly paid bills.
                Assert.Equal({"F-100"}, choix("Paiements partiels", 1))
                Assert.Equal({"F-101"}, choix("Paiements partiels", 2))
                Assert.Equal({"F-100", "F-101"}, choix("Toutes mes factures", 1))
                ' Choice 1 keeps the two bills that are still open, and choice 2 keeps only the
                ' cancelled bill.
                Assert.Equal({"F-102"}, choix("Toutes mes factures", 2))
                Assert.Equal(1, choix("Paiements effectués", 1).Length)
                ' Each choice keeps exactly one of the two payments, which differ in whether they
                ' carry a proof.
                Assert.Equal(1, choix("Paiements effectués", 2).Length)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub LesBeneficiairesComptentLeursFacturesDesTroisEcrans()
        Using New BaseDeTest(Sub(cn)
                                 For Each ecran In {"Toutes mes factures", "Ajouter une facture", "Factures à payer"}
                                     ' The same payee appears once on each of the three bill
                                     ' screens.
                                     BaseDeTest.AjouterFiche(cn, ecran, "Bénéficiaire", "Swisscom", "Montant (CHF)", "10.00")
                                 Next
                                 BaseDeTest.AjouterFiche(cn, "Bénéficiaires", "Nom du bénéficiaire", "Swisscom")
                                 BaseDeTest.AjouterFiche(cn, "Bénéficiaires", "Nom du bénéficiaire", "Régie du Lac")
                             End Sub)
            Using depot As New BaseLocale()
                ' The count adds up bills from all three screens, giving 3. A payee with no bills
                ' shows 0.
                Assert.Equal({"Régie du Lac 0", "Swisscom 3"}, Lignes(Panneau(depot, "Bénéficiaires")).Select(Function(r) r("Nom") & " " & r("Nombre de factures")).OrderBy(Function(x) x))
            End Using
        End Using
    End Sub

End Class
