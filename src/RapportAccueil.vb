''' <summary>
''' Exports the dashboard table through the shared engine: the five rows Indicateur / Valeur /
''' Commentaire that the main window builds from the four totals of CalculerBilanSimple.
''' </summary>
Public NotInheritable Class RapportAccueil

    Private Sub New()
    End Sub

    Public Shared Sub CreerExcel(chemin As String, nombreFactures As Integer, aPayer As Decimal, payees As Decimal, revenus As Decimal, anglais As Boolean)
        RapportsBureautiques.CreerExcel(chemin, If(anglais, "Dashboard", "Tableau de bord"), Colonnes(anglais), Lignes(nombreFactures, aPayer, payees, revenus, anglais), anglais)
    End Sub

    Public Shared Sub CreerPdf(chemin As String, nombreFactures As Integer, aPayer As Decimal, payees As Decimal, revenus As Decimal, anglais As Boolean)
        RapportsBureautiques.CreerPdf(chemin, If(anglais, "Dashboard", "Tableau de bord"), Colonnes(anglais), Lignes(nombreFactures, aPayer, payees, revenus, anglais), anglais)
    End Sub

    Private Shared Function Colonnes(anglais As Boolean) As List(Of String)
        Return If(anglais, New List(Of String) From {"Indicator", "Value", "Comment"}, New List(Of String) From {"Indicateur", "Valeur", "Commentaire"})
    End Function

    ''' <summary>
    ''' Amounts use N2 in the current culture, as on the dashboard. The last row is revenus − aPayer
    ''' − payees, an estimate from the records and not a bank balance.
    ''' </summary>
    Private Shared Function Lignes(nombreFactures As Integer, aPayer As Decimal, payees As Decimal, revenus As Decimal, anglais As Boolean) As List(Of List(Of String))
        Dim ligne = Function(fr As String, en As String, valeur As String, commentaireFr As String, commentaireEn As String) New List(Of String) From {If(anglais, en, fr), valeur, If(anglais, commentaireEn, commentaireFr)}
        Return New List(Of List(Of String)) From {
            ligne("Factures enregistrées", "Saved bills", nombreFactures.ToString(), "Nombre de fiches de factures enregistrées.", "Number of saved bill records."),
            ligne("Factures à payer (CHF)", "Bills to pay (CHF)", aPayer.ToString("N2"), "Montant restant déclaré dans les fiches non payées.", "Remaining amount stated in unpaid records."),
            ligne("Factures payées (CHF)", "Paid bills (CHF)", payees.ToString("N2"), "Paiements indiqués comme payés manuellement.", "Payments marked as paid manually."),
            ligne("Revenus saisis (CHF)", "Recorded income (CHF)", revenus.ToString("N2"), "Total des revenus enregistrés dans le logiciel.", "Total income recorded in the software."),
            ligne("Reste indicatif (CHF)", "Indicative balance (CHF)", (revenus - aPayer - payees).ToString("N2"), "Estimation à partir des fiches saisies, pas un solde bancaire.", "Estimate from the saved records, not a bank balance.")}
    End Function
End Class
