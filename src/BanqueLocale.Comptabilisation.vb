Imports System.ComponentModel, System.Globalization, System.Text.Json
Partial Public NotInheritable Class BanqueLocale

    ''' <summary>
    ''' Returns the remaining amount due, never below zero. It loads every fiche of the screen,
    ''' reads outside any transaction, and subtracts credit notes for every screen.
    ''' </summary>
    Public Function ResteFiche(ecran As String, ficheId As Long) As Decimal
        ' AnciennesFiches loads the whole list for the screen, and the fiche is found by id in
        ' memory. An unknown id throws rather than returning zero.
        Dim fiche = AnciennesFiches(ecran).FirstOrDefault(Function(f) f.Id = ficheId)
        If fiche Is Nothing Then Throw New InvalidOperationException("Fiche introuvable.")
        ' Example: a total of 100.00, with 80.00 booked and 30.00 of credit notes, gives -10.00,
        ' which is returned as 0. For revenue fiches this can be lower than the remainder
        ' ComptabiliserFiche uses, because that method ignores credit notes for revenues.
        Return Math.Max(0D, MontantFiche(ecran, fiche.Valeurs) - DejaComptabilise(ecran, ficheId, Nothing) - AvoirsFiche(ecran, ficheId, Nothing))
    End Function

    ''' <summary>
    ''' Builds id and label pairs for a picker. Each fiche's remainder comes from a separate
    ''' ResteFiche call, which reloads the screen's fiches and looks the id up again.
    ''' </summary>
    Public Function FichesComptabilisables(ecran As String) As List(Of KeyValuePair(Of Long, String))
        Dim l As New List(Of KeyValuePair(Of Long, String))
        For Each fiche In AnciennesFiches(ecran)
            ' Unlike the booking label, this title can also come from "Numéro de facture".
            Dim titre = ValeurFiche(fiche.Valeurs, "Objet", "Source du revenu", "Bénéficiaire", "Nom du bénéficiaire", "Numéro de facture")
            Dim reste = ResteFiche(ecran, fiche.Id)
            ' Only fiches with a remainder are offered. The label shows the id, the title (or the
            ' screen name when there is none) and the remainder.
            If reste > 0D Then l.Add(New KeyValuePair(Of Long, String)(fiche.Id, "#" & fiche.Id.ToString() & " · " & If(titre.Length = 0, ecran, titre) & " · " & reste.ToString("N2") & " restant"))
        Next
        Return l
    End Function

    ''' <summary>
    ''' A negative montantVersement, the default -1, means the whole remainder. Revenues are booked
    ''' positive and invoices negative.
    ''' </summary>
    Public Sub ComptabiliserFiche(ecran As String, ficheId As Long, compteId As Long, dateOp As Date, Optional montantVersement As Decimal = -1D)
        ' Only the revenue screen and the three invoice screens can be booked. Any other title is
        ' refused before the account or the database is read.
        If ecran <> "Tous mes revenus" AndAlso ecran <> "Toutes mes factures" AndAlso ecran <> "Ajouter une facture" AndAlso ecran <> "Factures à payer" Then Throw New ArgumentException("Type de fiche non pris en charge.")
        ' The account currency is read before the transaction starts.
        Dim devise = DeviseCompte(compteId)
        ' Everything read and written below shares this transaction. Leaving the Using without
        ' reaching Commit disposes it uncommitted, so neither the movement nor the status change
        ' persists.
        Using tr = cn.BeginTransaction()
            Dim vals As Dictionary(Of String, String) = Nothing
            Using cmd = cn.CreateCommand()
                ' Both the id and the screen must match, so an id that belongs to another screen
                ' is reported as missing.
                cmd.Transaction = tr : cmd.CommandText = "SELECT donnees FROM fiches WHERE id=$id AND ecran=$e" : cmd.Parameters.AddWithValue("$id", ficheId) : cmd.Parameters.AddWithValue("$e", ecran)
                Dim r = cmd.ExecuteScalar()
                If r Is Nothing Then Throw New InvalidOperationException("Fiche introuvable.")
                ' A stored JSON null deserializes to Nothing and is caught just below. Malformed
                ' JSON throws from the serializer.
                vals = JsonSerializer.Deserialize(Of Dictionary(Of String, String))(Convert.ToString(r))
            End Using
            If vals Is Nothing Then Throw New InvalidOperationException("Fiche vide.")
            ' The cancelled check applies to invoices only, and the status comparison ignores
            ' case.
            If ecran <> "Tous mes revenus" AndAlso String.Equals(ValeurFiche(vals, "Statut"), "Annulé", StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException("Cette facture est annulée.")
            Dim deviseFiche = ValeurFiche(vals, "Devise")
            ' A currency set on the fiche must match the account. An invoice with a non-blank
            ' "Montant (CHF)" also needs a CHF account.
            If deviseFiche.Length > 0 AndAlso Not String.Equals(deviseFiche, devise, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException("La devise de cette fiche ne correspond pas au compte bancaire choisi.")
            ' This "CHF" comparison is exact, whereas the fiche currency check above ignores case.
            If ecran <> "Tous mes revenus" AndAlso ValeurFiche(vals, "Montant (CHF)").Length > 0 AndAlso devise <> "CHF" Then Throw New InvalidOperationException("Cette facture est libellée en CHF : choisissez un compte en CHF.")
            Dim revenu As Boolean = (ecran = "Tous mes revenus")
            Dim total = MontantFiche(ecran, vals)
            ' A zero or negative amount is refused before any remainder is computed.
            If total <= 0D Then Throw New ArgumentException("Le montant de la fiche doit être positif.")
            ' Booked amounts are read inside the transaction, on the same connection as the insert
            ' that follows.
            Dim deja = DejaComptabilise(ecran, ficheId, tr)
            ' Credit notes reduce only invoices; revenues ignore them.
            Dim avoirs = If(revenu, 0D, AvoirsFiche(ecran, ficheId, tr))
            Dim reste = total - deja - avoirs
            If reste <= 0D Then Throw New InvalidOperationException("Cette fiche est déjà entièrement comptabilisée.")
            ' An explicit 0 is not treated as the whole remainder. It reaches the cents check
            ' below and is refused.
            Dim versement = If(montantVersement < 0D, reste, montantVersement)
            If Unite(versement) <= 0 Then Throw New ArgumentException("Le versement doit être strictement positif.")
            ' The check is done in cents. Example: total 500.00 with 200.00 already paid. A
            ' payment of 300.00 gives "Payé", 100.00 gives "Partiellement payé", and 300.01 is
            ' refused.
            If Unite(versement) > Unite(reste) Then Throw New InvalidOperationException("Le versement dépasse le reste à payer/encaisser : " & reste.ToString("N2"))
            ' The booking label falls back to the screen title and id, which is the same text
            ' stored as the reference.
            Dim libelle = ValeurFiche(vals, "Objet", "Source du revenu", "Bénéficiaire", "Nom du bénéficiaire")
            If libelle.Length = 0 Then libelle = ecran & " #" & ficheId.ToString()
            ' A fresh GUID makes every payment fingerprint unique. Repeated payments of one fiche
            ' are therefore never deduplicated, unlike imported lines.
            Dim signature = Empreinte("fiche|" & ecran & "|" & ficheId.ToString() & "|" & Guid.NewGuid().ToString("N"))
            Using cmd = cn.CreateCommand()
                cmd.Transaction = tr
                cmd.CommandText = "INSERT INTO banque_mouvements(compte_id,date_operation,libelle,montant,categorie,reference,source,empreinte) VALUES($c,$dt,$l,$m,$cat,$r,'fiche',$f)"
                ' The amount is stored in cents, with its sign set by revenu, and the date as
                ' yyyy-MM-dd text. For revenues, the reference "Tous mes revenus #id" with source
                ' 'fiche' is exactly what FichePossedeHistorique searches for.
                cmd.Parameters.AddWithValue("$c", compteId) : cmd.Parameters.AddWithValue("$dt", dateOp.ToString("yyyy-MM-dd")) : cmd.Parameters.AddWithValue("$l", libelle) : cmd.Parameters.AddWithValue("$m", Unite(If(revenu, versement, -versement))) : cmd.Parameters.AddWithValue("$cat", ValeurFiche(vals, "Catégorie", "Type de revenu")) : cmd.Parameters.AddWithValue("$r", ecran & " #" & ficheId.ToString()) : cmd.Parameters.AddWithValue("$f", signature)
                cmd.ExecuteNonQuery()
            End Using
            ' Revenue fiches keep their status.
            If Not revenu Then
                ' The status counts everything settled, including this payment, and compares in
                ' cents. Example: a total of 500.00, with 200.00 booked, 50.00 of credit notes and
                ' a payment of 250.00, reaches 500.00, so the status is "Payé".
                vals("Statut") = If(Unite(deja + avoirs + versement) >= Unite(total), "Payé", "Partiellement payé")
                Using cmd = cn.CreateCommand()
                    ' The whole JSON document is written back with the new status, and modifie_le
                    ' is refreshed.
                    cmd.Transaction = tr : cmd.CommandText = "UPDATE fiches SET donnees=$d,modifie_le=CURRENT_TIMESTAMP WHERE id=$id AND ecran=$e"
                    cmd.Parameters.AddWithValue("$d", JsonSerializer.Serialize(vals)) : cmd.Parameters.AddWithValue("$id", ficheId) : cmd.Parameters.AddWithValue("$e", ecran)
                    cmd.ExecuteNonQuery()
                End Using
            End If
            ' Commit is the single point where the movement and the status change become durable
            ' together.
            tr.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Pays several invoices, possibly from different accounts, all or nothing. It returns the sum
    ''' of the paid amounts over every order, whatever the account.
    ''' </summary>
    Public Function ComptabiliserFacturesGroupees(demandes As IEnumerable(Of OrdrePaiementGroupe), dateOperation As Date) As Decimal
        If demandes Is Nothing Then Throw New ArgumentException("Aucune facture sélectionnée.")
        ' The sequence is enumerated once here. The later loops work on this list, so a lazy
        ' source is not evaluated again.
        Dim ordres = demandes.ToList()
        If ordres.Count = 0 Then Throw New ArgumentException("Aucune facture sélectionnée.")
        Dim cles As New HashSet(Of String)(StringComparer.Ordinal)
        For Each ordre In ordres
            ' Each order must name one of the three invoice screens and carry positive fiche and
            ' account ids. A null order or a null screen fails this same check.
            If ordre Is Nothing OrElse Not {"Toutes mes factures", "Ajouter une facture", "Factures à payer"}.Contains(ordre.Ecran) OrElse ordre.FicheId <= 0 OrElse ordre.CompteId <= 0 Then Throw New ArgumentException("Facture ou compte bancaire incorrect dans la sélection.")
            ' Each invoice may appear only once. Remainders are read before any insert, so two
            ' orders for one invoice could together pay more than is due.
            If Not cles.Add(ordre.Ecran & " #" & ordre.FicheId.ToString(CultureInfo.InvariantCulture)) Then Throw New InvalidOperationException("La même facture figure plusieurs fois dans la sélection.")
        Next
        ' The first loop checks every order and computes its status; the second loop writes. Any
        ' exception before Commit rolls back every payment.
        Using tr = cn.BeginTransaction()
            Dim prepares As New List(Of PaiementGroupePrepare)
            Dim total As Decimal = 0D
            Dim devises As New Dictionary(Of Long, String)
            For Each ordre In ordres
                Dim devise As String = Nothing
                ' Account currencies are cached per account for this call only.
                If Not devises.TryGetValue(ordre.CompteId, devise) Then
                    Using cmd = cn.CreateCommand()
                        ' Only an active account qualifies. An inactive or deleted one stops the
                        ' whole batch before anything is written.
                        cmd.Transaction = tr : cmd.CommandText = "SELECT devise FROM banque_comptes WHERE id=$id AND actif=1" : cmd.Parameters.AddWithValue("$id", ordre.CompteId)
                        Dim res = cmd.ExecuteScalar()
                        If res Is Nothing Then Throw New InvalidOperationException("Un compte bancaire sélectionné n'existe plus ou est inactif.")
                        devise = Convert.ToString(res, CultureInfo.InvariantCulture)
                        devises.Add(ordre.CompteId, devise)
                    End Using
                End If
                Dim vals As Dictionary(Of String, String) = Nothing
                Using cmd = cn.CreateCommand()
                    ' The fiche must exist on the order's screen. A missing row aborts the batch
                    ' during validation.
                    cmd.Transaction = tr : cmd.CommandText = "SELECT donnees FROM fiches WHERE ecran=$e AND id=$id" : cmd.Parameters.AddWithValue("$e", ordre.Ecran) : cmd.Parameters.AddWithValue("$id", ordre.FicheId)
                    Dim res = cmd.ExecuteScalar()
                    If res Is Nothing Then Throw New InvalidOperationException("Une facture sélectionnée a été supprimée.")
                    vals = JsonSerializer.Deserialize(Of Dictionary(Of String, String))(Convert.ToString(res))
                End Using
                If vals Is Nothing Then Throw New InvalidOperationException("Les données d'une facture sont illisibles.")
                ' Every order here is an invoice, so the cancelled check runs without a screen
                ' test.
                If String.Equals(ValeurFiche(vals, "Statut"), "Annulé", StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException("Une facture sélectionnée est annulée.")
                Dim deviseFiche = ValeurFiche(vals, "Devise")
                If deviseFiche.Length > 0 AndAlso Not String.Equals(deviseFiche, devise, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException("La devise d'une facture ne correspond pas au compte bancaire choisi.")
                ' Unlike ComptabiliserFiche, this "CHF" test ignores case.
                If ValeurFiche(vals, "Montant (CHF)").Length > 0 AndAlso Not String.Equals(devise, "CHF", StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException("Une facture est libellée en CHF : sélectionnez un compte CHF.")
                Dim montantFacture = MontantFiche(ordre.Ecran, vals)
                If Unite(montantFacture) <= 0 Then Throw New InvalidOperationException("Montant de facture invalide.")
                ' Booked amounts and credit notes are read inside the transaction. Since duplicate
                ' invoices were refused, no other order in this batch changes these figures before
                ' the writes.
                Dim comptabilise = DejaComptabilise(ordre.Ecran, ordre.FicheId, tr)
                Dim avoirs = AvoirsFiche(ordre.Ecran, ordre.FicheId, tr)
                Dim reste = montantFacture - comptabilise - avoirs
                If Unite(reste) <= 0 Then Throw New InvalidOperationException("Une facture a déjà été entièrement réglée.")
                ' The order amount must be at least one cent and at most the remainder, both in
                ' cents. Example: a remainder of 120.50 and an order of 120.505 give 12051 against
                ' 12050 cents, so the batch is refused.
                If Unite(ordre.Montant) <= 0 OrElse Unite(ordre.Montant) > Unite(reste) Then Throw New InvalidOperationException("Le montant choisi pour une facture est nul ou supérieur à son reste dû.")
                ' Rounding matches Unite, so the booked cents and the returned total agree.
                Dim paye = Math.Round(ordre.Montant, 2, MidpointRounding.AwayFromZero)
                ' The status is fixed now, from figures read before any write in this call.
                ' Example: an invoice of 300.00 with nothing booked, 20.00 of credit notes and a
                ' payment of 280.00 reaches 300.00, giving "Payé"; a payment of 279.99 gives
                ' "Partiellement payé".
                Dim statut = If(Unite(comptabilise + avoirs + paye) >= Unite(montantFacture), "Payé", "Partiellement payé")
                ' The description keys leave out "Source du revenu", since only invoices reach
                ' this point.
                Dim description = ValeurFiche(vals, "Objet", "Bénéficiaire", "Nom du bénéficiaire")
                If description.Length = 0 Then description = ordre.Ecran & " #" & ordre.FicheId.ToString(CultureInfo.InvariantCulture)
                prepares.Add(New PaiementGroupePrepare() With {.Ordre = ordre, .Valeurs = vals, .Montant = paye, .StatutApres = statut, .Description = description})
                total += paye
            Next
            ' Writes start only after every order has passed validation: one movement and one
            ' status update per order, in the order given.
            For Each prepare In prepares
                Dim ordre = prepare.Ordre
                Using cmd = cn.CreateCommand()
                    cmd.Transaction = tr
                    cmd.CommandText = "INSERT INTO banque_mouvements(compte_id,date_operation,libelle,montant,categorie,reference,source,empreinte) VALUES($c,$dt,$l,$m,$cat,$r,'fiche',$f)"
                    ' Payments are booked negative, with the category taken from "Catégorie" only
                    ' and a fresh GUID in the fingerprint, as in ComptabiliserFiche.
                    cmd.Parameters.AddWithValue("$c", ordre.CompteId) : cmd.Parameters.AddWithValue("$dt", dateOperation.ToString("yyyy-MM-dd")) : cmd.Parameters.AddWithValue("$l", prepare.Description) : cmd.Parameters.AddWithValue("$m", -Unite(prepare.Montant)) : cmd.Parameters.AddWithValue("$cat", ValeurFiche(prepare.Valeurs, "Catégorie")) : cmd.Parameters.AddWithValue("$r", ordre.Ecran & " #" & ordre.FicheId.ToString(CultureInfo.InvariantCulture)) : cmd.Parameters.AddWithValue("$f", Empreinte("fiche|" & ordre.Ecran & "|" & ordre.FicheId.ToString(CultureInfo.InvariantCulture) & "|" & Guid.NewGuid().ToString("N")))
                    ' An insert that does not report exactly one row throws, which rolls back
                    ' every earlier write of the batch.
                    If cmd.ExecuteNonQuery() <> 1 Then Throw New InvalidOperationException("Écriture bancaire incomplète : opération annulée.")
                End Using
                ' The status is set on the dictionary read in the first loop, and then the whole
                ' JSON is written back.
                prepare.Valeurs("Statut") = prepare.StatutApres
                Using cmd = cn.CreateCommand()
                    cmd.Transaction = tr : cmd.CommandText = "UPDATE fiches SET donnees=$d,modifie_le=CURRENT_TIMESTAMP WHERE ecran=$e AND id=$id"
                    cmd.Parameters.AddWithValue("$d", JsonSerializer.Serialize(prepare.Valeurs)) : cmd.Parameters.AddWithValue("$e", ordre.Ecran) : cmd.Parameters.AddWithValue("$id", ordre.FicheId)
                    ' If the fiche has been removed since it was read, zero rows are updated and
                    ' the whole batch rolls back.
                    If cmd.ExecuteNonQuery() <> 1 Then Throw New InvalidOperationException("Statut de facture non actualisé : opération annulée.")
                End Using
            Next
            tr.Commit()
            ' The total is returned only after Commit has succeeded.
            Return total
        End Using
    End Function

    ''' <summary>
    ''' Returns True when any entry, cancelled or not, references the fiche. Invoice screens always
    ''' return False here.
    ''' </summary>
    Public Function FichePossedeHistorique(ecran As String, ficheId As Long) As Boolean
        ' Each supported screen maps to the source and reference text its movements carry. The
        ' revenue pair is the one ComptabiliserFiche writes.
        Dim source = "", reference = ""
        Select Case ecran
            Case "Tous mes revenus"
                source = "fiche" : reference = "Tous mes revenus #" & ficheId.ToString(CultureInfo.InvariantCulture)
            Case "Cartes de crédit"
                source = "carte" : reference = "Carte #" & ficheId.ToString(CultureInfo.InvariantCulture)
            Case "Crédits et dettes"
                source = "credit" : reference = "Crédit #" & ficheId.ToString(CultureInfo.InvariantCulture)
            Case Else
                ' Any title not listed above, not only an invoice screen, returns False without
                ' querying.
                Return False
        End Select
        Using cmd = cn.CreateCommand()
            ' The count runs outside any transaction and matches source and reference exactly.
            cmd.CommandText = "SELECT COUNT(*) FROM banque_mouvements WHERE source=$s AND reference=$r"
            cmd.Parameters.AddWithValue("$s", source) : cmd.Parameters.AddWithValue("$r", reference)
            ' The COUNT result is converted to Long, and one matching entry is enough for True.
            Return Convert.ToInt64(cmd.ExecuteScalar(), CultureInfo.InvariantCulture) > 0
        End Using
    End Function

End Class
