Imports System.Reflection

''' <summary>
''' The grid is read through reflection from the private instance field grille, so renaming that
''' field makes GetField return Nothing and this line fail.
''' </summary>
Public Class AgencementTests
    <Fact>
    Public Sub UneGrilleAfficheGardeSesColonnesMasqueesEtSesEntetes()
        Using base As New BaseDeTest(AddressOf BudgetDocumentsTests.Remplir), depot As New BaseLocale(), fenetre As New Form()
            Dim panneau As New PanneauFactures(depot, Catalogue.CreerEcrans().First(Function(e) e.Titre = "Toutes mes factures"), "en", Sub(x) Return) With {.Dock = DockStyle.Fill}
            Dim grille = CType(GetType(PanneauFactures).GetField("grille", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(panneau), DataGridView)
            ' Mono binds the grid again once it is shown.
            fenetre.Controls.Add(panneau)
            fenetre.Show()
            ' DoEvents processes the queued messages, so the asserts below see the grid after that
            ' second binding, with the hidden column and English header surviving it.
            Application.DoEvents()
            Assert.False(grille.Columns("__Identifiant").Visible)
            Assert.Equal("Select", grille.Columns("__ChoisirLot").HeaderText)
        End Using
    End Sub
End Class
