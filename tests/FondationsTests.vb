Imports System.Reflection

Public Class FondationsTests
    <Fact>
    Public Sub LeFiltreAvaleUnClicSurSupprimerEtLaisseActualiser()
        ' PreFilterMessage returning True means the message is swallowed before it reaches the
        ' button, and False lets it through.
        Dim filtre As New FiltreEditionEvaluation()
        ' Reading Handle creates each button's window. The two messages differ only in that
        ' handle, so it is all the filter has to tell the buttons apart.
        Using supprimer As New Button With {.Text = "Supprimer"}, actualiser As New Button With {.Text = "Actualiser"}
            ' WM_LBUTTONDOWN is consumed without the information box, which only comes on release.
            Dim appui = Function(b As Button) Message.Create(b.Handle, &H201, IntPtr.Zero, IntPtr.Zero)
            Assert.True(filtre.PreFilterMessage(appui(supprimer)))
            Assert.False(filtre.PreFilterMessage(appui(actualiser)))
        End Using
    End Sub

    <Fact>
    Public Sub LesTraductionsDonnentLAnglaisDUnTitreDuCatalogue()
        Dim traduction As New Traductions()
        ' For "fr", T hands the French catalogue title back unchanged.
        Assert.Equal("Unpaid bills", traduction.T("Factures à payer", "en"))
        Assert.Equal("Factures à payer", traduction.T("Factures à payer", "fr"))
    End Sub

    <Fact>
    Public Sub LeSchemaAccepteCeQueLaBanqueEcrit()
        Dim chemin = BaseDeTest.CopieVierge()
        Using banque As New BanqueLocale(chemin)
            ' The IBAN is given with spaces and read back without them. The balance comes back as
            ' N2 text in the current culture, so the expected value is formatted the same way.
            banque.EnregistrerCompte("Compte courant", "Banque cantonale", "CH93 0076 2011 6238 5295 7", "CHF", 1250.5D)
            Dim compte = banque.Comptes().Rows(0)
            Assert.Equal("CH9300762011623852957", compte("IBAN"))
            Assert.Equal(1250.5D.ToString("N2"), compte("Solde actuel"))
            Assert.Equal("Oui", compte("Actif"))
        End Using
        IO.File.Delete(chemin)
    End Sub

    <Fact>
    Public Sub LesRappelsAuDemarrageComparentLeSoldeActuelAuSeuil()
        ' The lambda seeds tables through the connection it is given, and the BaseLocale opened
        ' afterwards with no path must see those rows. Amounts are in hundredths: 100000 is
        ' 1,000.00.
        Using essai As New BaseDeTest(Sub(cn)
                                 ' Opened at 100.00, now 1,100.00; the other stays at 200.00. The threshold is 300.00.
                                 BaseDeTest.Executer(cn, "INSERT INTO banque_comptes(nom,devise,solde_initial,date_initiale) VALUES('Privé','CHF',10000,'2026-01-01'),('Épargne','CHF',20000,'2026-01-01')")
                                 BaseDeTest.Executer(cn, "INSERT INTO banque_mouvements(compte_id,date_operation,libelle,montant,categorie,source) VALUES(1,'2026-02-01','Salaire',100000,'Revenus','manuel')")
                             End Sub), base As New BaseLocale()
            ' Privé at 1,100.00 is above 300.00 and Épargne at 200.00 is below, so the count is 1.
            ' Opening balances alone would have put both under the threshold.
            Assert.EndsWith("Comptes sous le seuil : 1", PanneauParametres.CalculerAlertes(base, False))
        End Using
    End Sub

    <Fact>
    Public Sub EmpreinteEtMotDePasseDonnentLesValeursDAvant()
        ' SHA-256 of "abc" (FIPS 180-2), in the upper-case hex that the stored fingerprints use.
        Dim empreinte = GetType(BanqueLocale).GetMethod("Empreinte", BindingFlags.NonPublic Or BindingFlags.Static)
        Assert.Equal("BA7816BF8F01CFEA414140DE5DAE2223B00361A396177A9CB410FF61F20015AD", empreinte.Invoke(Nothing, {"abc"}))
        ' PBKDF2-SHA256, 210 000 iterations, salt 00..0F, computed outside the program.
        Using New BaseDeTest(Sub(cn)
                                 ' $p0 and $p1 take the two trailing arguments in order: the
                                 ' Base64 salt and hash that Verifier reads.
                                 BaseDeTest.Executer(cn, "INSERT INTO preferences(cle,valeur) VALUES('securite_sel',$p0),('securite_hash',$p1)", "AAECAwQFBgcICQoLDA0ODw==", "sCkdDNgtAgrdkzbII7tO5gezxZ47ao1pvJJfvQLPfiU=")
                             End Sub)
            Using base As New BaseLocale()
                Assert.True(SecuriteLocale.Verifier(base, "mot de passe sûr"))
                Assert.False(SecuriteLocale.Verifier(base, "mot de passe faux"))
            End Using
        End Using
    End Sub
End Class
