' Reads dashboard data from a SQLite database opened read-only. Each public method opens and
' closes its own unpooled connection, so the methods can be called in any order. Comptes and
' Mouvements map table rows directly, turning integer cent amounts into decimals and text dates
' into dates through LireDate. Factures combines three sources: payment transactions grouped by
' reference, credit amounts grouped by invoice key, and invoice records whose JSON fields are read
' with Valeur and LireNombre. The two groupings are matched to each record through a key made of
' the screen name, a space, '#' and the record id.
Imports System.Globalization
Imports System.Text.Json
Imports Microsoft.Data.Sqlite

''' <summary>
''' Extraction LOCALE en lecture des données du tableau de bord financier,
''' à partir d'une copie de la base, ouverte en lecture seule.
''' </summary>
Public NotInheritable Class StatistiquesLocale
    ''' <summary>
    ''' Path to the database file, inserted as is into every connection string.
    ''' </summary>
    Private ReadOnly chemin As String

    Public Sub New(cheminBase As String)
        chemin = cheminBase
    End Sub

    ''' <summary>Comptes bancaires et solde d'ouverture.</summary>
    Public Function Comptes() As List(Of CompteInfo)
        Dim liste As New List(Of CompteInfo)
        ' Mode=ReadOnly means the file is never written, and Pooling=False releases it as soon as
        ' the Using block ends.
        Using con As New SqliteConnection("Data Source=" & chemin & ";Mode=ReadOnly;Pooling=False")
            con.Open()
            Using cmd = con.CreateCommand()
                cmd.CommandText = "SELECT id,nom,devise,solde_initial,date_initiale FROM banque_comptes ORDER BY nom"
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        liste.Add(New CompteInfo With {
                            .Id = r.GetInt64(0),
                            .Nom = r.GetString(1),
                            .Devise = r.GetString(2),
                            .SoldeInitial = r.GetInt64(3) / 100D,
                            .DateInitiale = LireDate(r.GetString(4))})
                    End While
                End Using
            End Using
        End Using
        Return liste
    End Function

    ''' <summary>
    ''' Toutes les opérations bancaires comptées dans le solde, avec le compte,
    ''' la devise et l'indication d'un transfert entre comptes.
    ''' </summary>
    Public Function Mouvements() As List(Of LigneMouvement)
        Dim liste As New List(Of LigneMouvement)
        Using con As New SqliteConnection("Data Source=" & chemin & ";Mode=ReadOnly;Pooling=False")
            con.Open()
            Using cmd = con.CreateCommand()
                ' Rows flagged exclu_solde are left out, and ordering by date and then id keeps
                ' same-day rows in a stable order. The CASE marks a row as a transfer when it
                ' belongs to a transfer group or its source is 'transfert'.
                cmd.CommandText = "SELECT m.id,m.compte_id,c.nom,c.devise,m.date_operation," &
                                  "m.montant,m.categorie,m.libelle," &
                                  "CASE WHEN m.groupe_transfert IS NOT NULL OR m.source='transfert' THEN 1 ELSE 0 END " &
                                  "FROM banque_mouvements m JOIN banque_comptes c ON c.id=m.compte_id " &
                                  "WHERE m.exclu_solde=0 ORDER BY m.date_operation,m.id"
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        liste.Add(New LigneMouvement With {
                            .Id = r.GetInt64(0),
                            .CompteId = r.GetInt64(1),
                            .Compte = r.GetString(2),
                            .Devise = r.GetString(3),
                            .DateOperation = LireDate(r.GetString(4)),
                            .Montant = r.GetInt64(5) / 100D,
                            .Categorie = r.GetString(6),
                            .Libelle = r.GetString(7),
                            .Transfert = r.GetInt64(8) <> 0})
                    End While
                End Using
            End Using
        End Using
        Return liste
    End Function

    ''' <summary>
    ''' Factures à payer : une entrée par fiche de facturation portant une
    ''' échéance et un montant positif. Le règlement est apparié aux transactions
    ''' de source « fiche » portant la référence de la fiche, par ordre de date ;
    ''' la date retenue est alors la date de paiement. Les avoirs de la fiche
    ''' réduisent le montant à payer.
    ''' </summary>
    Public Function Factures() As List(Of FactureInfo)
        Dim liste As New List(Of FactureInfo)
        Using con As New SqliteConnection("Data Source=" & chemin & ";Mode=ReadOnly;Pooling=False")
            con.Open()
            ' transactions par fiche ; avoirs par fiche
            Dim parFacture As New Dictionary(Of String, List(Of Tuple(Of Date, Decimal, Long)))(StringComparer.Ordinal)
            Dim avoirs As New Dictionary(Of String, Decimal)(StringComparer.Ordinal)
            Using cmdAvoir = con.CreateCommand()
                ' Only rows with source 'fiche', a non-empty reference and a place in the balance
                ' are grouped; the reference has to equal cleApparie for a row to count toward an
                ' invoice.
                cmdAvoir.CommandText = "SELECT m.reference,m.date_operation,m.montant,m.compte_id " &
                                        "FROM banque_mouvements m WHERE m.source='fiche' " &
                                        "AND m.exclu_solde=0 AND m.reference<>''"
                Using r = cmdAvoir.ExecuteReader()
                    While r.Read()
                        Dim reference As String = r.GetString(0)
                        If Not parFacture.ContainsKey(reference) Then _
                            parFacture(reference) = New List(Of Tuple(Of Date, Decimal, Long))
                        parFacture(reference).Add(Tuple.Create(
                            LireDate(r.GetString(1)), -(r.GetInt64(2) / 100D), r.GetInt64(3)))
                    End While
                End Using
            End Using
            Using cmd = con.CreateCommand()
                cmd.CommandText = "SELECT facture_ecran,facture_id,montant_centimes FROM facture_avoirs"
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        ' Built in the same 'screen #id' form as cleApparie so credit totals line
                        ' up with invoice records; several credits for one invoice are summed.
                        Dim cle As String = r.GetString(0) & " #" & r.GetInt64(1).ToString(CultureInfo.InvariantCulture)
                        If Not avoirs.ContainsKey(cle) Then avoirs(cle) = 0D
                        avoirs(cle) += r.GetInt64(2) / 100D
                    End While
                End Using
            End Using
            ' Only these three screens are scanned; an invoice is identified by screen plus id, so
            ' equal ids on different screens stay separate.
            For Each ecran In {"Toutes mes factures", "Ajouter une facture", "Factures à payer"}
                Using cmd = con.CreateCommand()
                    cmd.CommandText = "SELECT id,donnees FROM fiches WHERE ecran=$e"
                    cmd.Parameters.AddWithValue("$e", ecran)
                    Using r = cmd.ExecuteReader()
                        While r.Read()
                            Dim fid As Long = r.GetInt64(0)
                            ' A JSON null yields Nothing, and the record is skipped.
                            Dim donnees = JsonSerializer.Deserialize(Of Dictionary(Of String, String))(r.GetString(1))
                            If donnees Is Nothing Then Continue While
                            Dim montant = LireNombre(Valeur(donnees, "Montant (CHF)", "Montant", "Montant total"))
                            ' Records without a positive amount are left out, including those
                            ' whose amount text cannot be parsed, since LireNombre returns 0 for
                            ' them.
                            If montant <= 0 Then Continue While
                            Dim echeance = Valeur(donnees, "Date d’échéance", "Date échéance", "Échéance")
                            Dim dateLim As Date
                            ' The due date is tried in fr-CH and then in the invariant culture; a
                            ' blank or unparseable date drops the record.
                            If echeance.Length = 0 OrElse
                               Not (Date.TryParse(echeance, CultureInfo.GetCultureInfo("fr-CH"),
                                                  DateTimeStyles.None, dateLim) OrElse
                                    Date.TryParse(echeance, CultureInfo.InvariantCulture,
                                                  DateTimeStyles.None, dateLim)) Then Continue While
                            Dim cleApparie As String = ecran & " #" & fid.ToString(CultureInfo.InvariantCulture)
                            Dim cumul As Decimal = 0D
                            Dim payee As Decimal = 0D
                            Dim dateP As Date? = Nothing
                            Dim compteIdPaiement As Long = 0
                            If parFacture.ContainsKey(cleApparie) Then
                                ' Payments are summed in date order against a threshold equal to
                                ' the amount less credits. The payment date and account are
                                ' updated at every step where the running total reaches the
                                ' threshold, so they end on the latest such transaction, not the
                                ' first. Example: amount 100, credits 20, payments 50 then 40 give
                                ' totals of 50 and 90 against a threshold of 80, so the second
                                ' payment is kept.
                                For Each t In parFacture(cleApparie).OrderBy(Function(x) x.Item1)
                                    cumul += t.Item2
                                    If cumul >= montant - If(avoirs.ContainsKey(
                                            cleApparie), avoirs(cleApparie), 0D) Then
                                        dateP = t.Item1
                                        compteIdPaiement = t.Item3
                                    End If
                                Next
                            End If
                            ' The paid figure counts credits as well as payments and never drops
                            ' below zero; in the example above it is 90 + 20 = 110.
                            payee = Math.Max(0D, cumul + If(avoirs.ContainsKey(
                                    cleApparie), avoirs(cleApparie), 0D))
                            Dim devise As String = Valeur(donnees, "Devise")
                            ' A non-blank "Montant (CHF)" value forces CHF even if a different currency is
                            ' given.
                            If devise = "" OrElse Valeur(donnees, "Montant (CHF)") <> "" Then devise = "CHF"
                            liste.Add(New FactureInfo With {
                                .Id = fid, .Source = ecran,
                                .Categorie = Valeur(donnees, "Catégorie"),
                                .Beneficiaire = Valeur(donnees, "Bénéficiaire", "Nom du bénéficiaire"),
                                .DateLimite = dateLim.Date, .Montant = montant,
                                .Paye = payee, .DatePaiement = dateP,
                                .Annulee = String.Equals(
                                    Valeur(donnees, "Statut"), "Annulé", StringComparison.OrdinalIgnoreCase),
                                .Devise = devise, .CompteIdPaiement = compteIdPaiement,
                                .ComptePrevu = Valeur(donnees, "Compte à débiter", "Compte bancaire", "Compte")})
                        End While
                    End Using
                End Using
            Next
        End Using
        Return liste
    End Function

    ''' <summary>
    ''' Returns the trimmed value of the first key, taken in the given order, whose value is not
    ''' blank, or an empty string if there is none; this lets several field labels stand for one
    ''' field.
    ''' </summary>
    Private Shared Function Valeur(v As Dictionary(Of String, String), ParamArray cles() As String) As String
        For Each cle In cles
            Dim brut As String = Nothing
            If v.TryGetValue(cle, brut) AndAlso Not String.IsNullOrWhiteSpace(brut) Then Return brut.Trim()
        Next
        Return ""
    End Function

    ''' <summary>Les montants utilisent de préférence le point décimal invariant ;
    ''' les formes localisées restent tolérées.</summary>
    Private Shared Function LireNombre(s As String) As Decimal
        If String.IsNullOrWhiteSpace(s) Then Return 0D
        Dim v As Decimal
        ' A value with a point and no comma goes through the invariant culture first, so '1234.50'
        ' reads as 1234.50 whatever the machine culture. Otherwise fr-CH and then the current
        ' culture are tried, and a string that none of them accepts gives 0.
        If s.Contains(".") AndAlso Not s.Contains(",") AndAlso
           Decimal.TryParse(s, NumberStyles.Number, CultureInfo.InvariantCulture, v) Then Return v
        If Decimal.TryParse(s, NumberStyles.Number, CultureInfo.GetCultureInfo("fr-CH"), v) Then Return v
        If Decimal.TryParse(s, NumberStyles.Number, CultureInfo.CurrentCulture, v) Then Return v
        Return 0D
    End Function

    Private Shared Function LireDate(s As String) As Date
        Dim d As Date
        ' The invariant culture is tried before fr-CH, and the time of day is dropped; a failure
        ' yields Date.MinValue instead of an exception.
        If Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d.Date
        If Date.TryParse(s, CultureInfo.GetCultureInfo("fr-CH"), DateTimeStyles.None, d) Then Return d.Date
        Return Date.MinValue
    End Function

    ''' <summary>
    ''' One counted bank movement as produced by Mouvements, with Montant in units rather than
    ''' cents.
    ''' </summary>
    Public NotInheritable Class LigneMouvement
        Public Property Id As Long
        Public Property CompteId As Long
        Public Property Compte As String
        Public Property Devise As String
        Public Property DateOperation As Date
        Public Property Montant As Decimal
        Public Property Categorie As String
        Public Property Libelle As String
        Public Property Transfert As Boolean
    End Class

    ''' <summary>
    ''' One account from Comptes; SoldeInitial is the opening balance in units at DateInitiale.
    ''' </summary>
    Public NotInheritable Class CompteInfo
        Public Property Id As Long
        Public Property Nom As String
        Public Property Devise As String
        Public Property DateInitiale As Date
        Public Property SoldeInitial As Decimal
    End Class

    ''' <summary>
    ''' One invoice from Factures; Paye can exceed Montant because it includes credits, and
    ''' DatePaiement stays Nothing when the threshold is never reached.
    ''' </summary>
    Public NotInheritable Class FactureInfo
        Public Property Id As Long
        Public Property Source As String
        Public Property Categorie As String
        Public Property Beneficiaire As String
        Public Property DateLimite As Date
        Public Property Montant As Decimal
        Public Property Paye As Decimal
        Public Property DatePaiement As Date?
        Public Property Annulee As Boolean
        Public Property Devise As String
        ''' <summary>Compte de la transaction qui règle cette facture (0 = aucune
        ''' transaction associée).</summary>
        Public Property CompteIdPaiement As Long
        ''' <summary>Compte à débiter prévu par la facture, tel qu’il est saisi.</summary>
        Public Property ComptePrevu As String
    End Class
End Class
