' Posts card purchases and loan repayments from records in the fiches table to the bank ledger,
' and reverses them. A posting is tied to its record only by a reference string, "Carte #id" or
' "Crédit #id", together with source 'carte' or 'credit'. A posting counts as active while no
' banque_annulations row names its id. Posting methods first check the account through
' DeviseCompte, then read, validate and insert inside one transaction. Reversals pick the newest
' active posting and hand it to AnnulerMouvement, which records the cancellation and adds the
' opposite 'correction' row.
Option Strict On
Imports System.ComponentModel, System.Globalization, System.Text.Json
Partial Public NotInheritable Class BanqueLocale

    Public NotInheritable Class OrdrePaiementGroupe
        Public Property Ecran As String = ""
        Public Property FicheId As Long
        Public Property CompteId As Long
        Public Property Montant As Decimal
    End Class

    Private NotInheritable Class PaiementGroupePrepare
        Public Property Ordre As OrdrePaiementGroupe
        Public Property Valeurs As Dictionary(Of String, String)
        Public Property Montant As Decimal
        Public Property StatutApres As String = ""
        Public Property Description As String = ""
    End Class

    ''' <summary>
    ''' Returns True when at least one 'carte' movement with reference "Carte #id" has no
    ''' cancellation row. Cancelled postings are not counted, and neither are their counter-entries,
    ''' whose source is 'correction'.
    ''' </summary>
    Public Function AchatCarteComptabilise(ficheId As Long) As Boolean
        Using cmd = cn.CreateCommand() : cmd.CommandText = "SELECT COUNT(*) FROM banque_mouvements m WHERE m.source='carte' AND m.reference=$r AND NOT EXISTS (SELECT 1 FROM banque_annulations a WHERE a.original_id=m.id)" : cmd.Parameters.AddWithValue("$r", "Carte #" & ficheId.ToString(CultureInfo.InvariantCulture)) : Return Convert.ToInt64(cmd.ExecuteScalar(), CultureInfo.InvariantCulture) > 0 : End Using
    End Function

    ' Le mouvement relie le compte bancaire débité à cet achat de carte.
    Public Sub ComptabiliserAchatCarte(ficheId As Long, compteId As Long)
        ' Called only for its check: it throws when the account is missing or inactive. The
        ' returned currency is discarded.
        DeviseCompte(compteId)
        Using tr = cn.BeginTransaction()
            Dim vals As Dictionary(Of String, String) = Nothing
            Using cmd = cn.CreateCommand()
                cmd.Transaction = tr : cmd.CommandText = "SELECT donnees FROM fiches WHERE ecran='Cartes de crédit' AND id=$id" : cmd.Parameters.AddWithValue("$id", ficheId)
                Dim r = cmd.ExecuteScalar()
                ' ExecuteScalar gives Nothing when no row matches, so a wrong id or a record from
                ' another screen stops here before anything is written. Leaving the Using block
                ' without Commit discards the transaction.
                If r Is Nothing Then Throw New InvalidOperationException("Achat introuvable.")
                vals = JsonSerializer.Deserialize(Of Dictionary(Of String, String))(Convert.ToString(r))
            End Using
            If vals Is Nothing Then Throw New InvalidOperationException("Achat vide.")
            If vals.ContainsKey("Statut") AndAlso vals("Statut") = "Annulé" Then Throw New InvalidOperationException("Un achat annulé doit être dupliqué pour être ressaisi.")
            ' The record's "Carte" field must hold the numeric id of the account being debited. A
            ' blank, non-numeric or different value rejects the posting.
            Dim carteId As Long : If Not Long.TryParse(ValeurFiche(vals, "Carte"), carteId) OrElse carteId <> compteId Then Throw New InvalidOperationException("Le compte choisi doit être celui de la carte.")
            Dim montant = NombreValide(ValeurFiche(vals, "Montant")) : If montant <= 0D Then Throw New InvalidOperationException("Le montant de l'achat doit être positif.")
            ' Date.TryParse uses the current culture. An unreadable or missing purchase date falls
            ' back to today instead of failing.
            Dim dateOp As Date : If Not Date.TryParse(ValeurFiche(vals, "Date de l’achat"), dateOp) Then dateOp = Date.Today
            Dim reference = "Carte #" & ficheId.ToString(CultureInfo.InvariantCulture)
            Using cmd = cn.CreateCommand()
                cmd.Transaction = tr : cmd.CommandText = "SELECT COUNT(*) FROM banque_mouvements m WHERE m.source='carte' AND m.reference=$r AND NOT EXISTS (SELECT 1 FROM banque_annulations a WHERE a.original_id=m.id)" : cmd.Parameters.AddWithValue("$r", reference)
                ' Repeats the AchatCarteComptabilise query inside the transaction, so the
                ' duplicate check and the insert see the same state. A purchase can be posted
                ' again only after its earlier movement was cancelled.
                If Convert.ToInt64(cmd.ExecuteScalar(), CultureInfo.InvariantCulture) > 0 Then Throw New InvalidOperationException("Cet achat est déjà comptabilisé.")
            End Using
            ' The purchase is stored as a negative amount in hundredths, so 49.90 becomes -4990.
            ' Its empreinte is a fresh 32-digit hex GUID.
            Using cmd = cn.CreateCommand() : cmd.Transaction = tr : cmd.CommandText = "INSERT INTO banque_mouvements(compte_id,date_operation,libelle,montant,categorie,reference,source,empreinte) VALUES($c,$dt,$l,$m,'Carte',$r,'carte',$f)" : cmd.Parameters.AddWithValue("$c", compteId) : cmd.Parameters.AddWithValue("$dt", dateOp.ToString("yyyy-MM-dd")) : cmd.Parameters.AddWithValue("$l", "Carte : " & ValeurFiche(vals, "Commerçant")) : cmd.Parameters.AddWithValue("$m", Unite(-montant)) : cmd.Parameters.AddWithValue("$r", reference) : cmd.Parameters.AddWithValue("$f", Guid.NewGuid().ToString("N")) : cmd.ExecuteNonQuery()
                ' last_insert_rowid on the same connection returns the id of the row just
                ' inserted. That id is written back into the record as "Mouvement bancaire ID".
                Using idCmd = cn.CreateCommand() : idCmd.Transaction = tr : idCmd.CommandText = "SELECT last_insert_rowid()" : vals("Mouvement bancaire ID") = Convert.ToInt64(idCmd.ExecuteScalar(), CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture) : End Using : End Using
            vals("Statut") = "Comptabilisé"
            Using cmd = cn.CreateCommand() : cmd.Transaction = tr : cmd.CommandText = "UPDATE fiches SET donnees=$d,modifie_le=CURRENT_TIMESTAMP WHERE ecran='Cartes de crédit' AND id=$id" : cmd.Parameters.AddWithValue("$id", ficheId) : cmd.Parameters.AddWithValue("$d", JsonSerializer.Serialize(vals)) : cmd.ExecuteNonQuery() : End Using
            tr.Commit()
        End Using
    End Sub

    ' Historique conservé : seule l'écriture active est annulée.
    Public Sub AnnulerAchatCarte(ficheId As Long)
        Dim movementId As Long = 0
        Using cmd = cn.CreateCommand()
            ' Takes the highest id among the active card movements for this record. If there is
            ' none, movementId stays 0 and the method throws.
            cmd.CommandText = "SELECT m.id FROM banque_mouvements m WHERE m.source='carte' AND m.reference=$r AND NOT EXISTS (SELECT 1 FROM banque_annulations a WHERE a.original_id=m.id) ORDER BY m.id DESC LIMIT 1"
            cmd.Parameters.AddWithValue("$r", "Carte #" & ficheId.ToString(CultureInfo.InvariantCulture))
            Dim r = cmd.ExecuteScalar()
            If r IsNot Nothing Then movementId = Convert.ToInt64(r, CultureInfo.InvariantCulture)
        End Using
        If movementId = 0 Then Throw New InvalidOperationException("Cet achat ne possède aucune écriture active à annuler.")
        ' AnnulerMouvement commits its own transaction and does not touch card records, which is
        ' why the record is updated separately below.
        AnnulerMouvement(movementId)
        Using cmd = cn.CreateCommand()
            cmd.CommandText = "SELECT donnees FROM fiches WHERE ecran='Cartes de crédit' AND id=$id" : cmd.Parameters.AddWithValue("$id", ficheId)
            Dim r = cmd.ExecuteScalar()
            ' If the record is gone, only the status update is skipped; the reversal is already
            ' committed. Otherwise the status becomes "Annulé", which makes
            ' ComptabiliserAchatCarte refuse to repost this record.
            If r IsNot Nothing Then
                Dim vals = JsonSerializer.Deserialize(Of Dictionary(Of String, String))(Convert.ToString(r))
                vals("Statut") = "Annulé" : vals.Remove("Mouvement bancaire ID")
                Using upd = cn.CreateCommand() : upd.CommandText = "UPDATE fiches SET donnees=$d WHERE ecran='Cartes de crédit' AND id=$id" : upd.Parameters.AddWithValue("$d", JsonSerializer.Serialize(vals)) : upd.Parameters.AddWithValue("$id", ficheId) : upd.ExecuteNonQuery() : End Using
            End If
        End Using
    End Sub

    Public Function VersementsCredit(ficheId As Long) As Decimal
        Using cmd = cn.CreateCommand()
            ' Repayments are stored as negative amounts, so SUM(-montant) is positive: two active
            ' repayments of -30000 give 60000, returned as 600.00. No rows gives 0, and cancelled
            ' repayments are left out.
            cmd.CommandText = "SELECT COALESCE(SUM(-m.montant),0) FROM banque_mouvements m WHERE m.reference=$r AND m.source='credit' AND NOT EXISTS (SELECT 1 FROM banque_annulations a WHERE a.original_id=m.id)"
            cmd.Parameters.AddWithValue("$r", "Crédit #" & ficheId.ToString(CultureInfo.InvariantCulture))
            Return Montant(Convert.ToInt64(cmd.ExecuteScalar(), CultureInfo.InvariantCulture))
        End Using
    End Function

    Public Sub ComptabiliserMensualiteCredit(ficheId As Long, compteId As Long, dateOp As Date, montantVerse As Decimal)
        DeviseCompte(compteId)
        If montantVerse <= 0D Then Throw New ArgumentException("La mensualité doit être positive.")
        Using tr = cn.BeginTransaction()
            Dim capital As Decimal = 0D, deja As Decimal = 0D
            Using cmd = cn.CreateCommand()
                cmd.Transaction = tr : cmd.CommandText = "SELECT donnees FROM fiches WHERE ecran='Crédits et dettes' AND id=$id" : cmd.Parameters.AddWithValue("$id", ficheId)
                Dim r = cmd.ExecuteScalar()
                If r Is Nothing Then Throw New InvalidOperationException("Crédit introuvable.")
                ' A missing or blank "Capital initial" parses as 0, which makes the check below
                ' reject every payment.
                capital = NombreValide(ValeurFiche(JsonSerializer.Deserialize(Of Dictionary(Of String, String))(Convert.ToString(r)), "Capital initial"))
            End Using
            Using cmd = cn.CreateCommand() : cmd.Transaction = tr : cmd.CommandText = "SELECT COALESCE(SUM(-m.montant),0) FROM banque_mouvements m WHERE m.reference=$r AND m.source='credit' AND NOT EXISTS (SELECT 1 FROM banque_annulations a WHERE a.original_id=m.id)" : cmd.Parameters.AddWithValue("$r", "Crédit #" & ficheId.ToString(CultureInfo.InvariantCulture)) : deja = Montant(Convert.ToInt64(cmd.ExecuteScalar(), CultureInfo.InvariantCulture)) : End Using
            ' The comparison is done in hundredths. With a capital of 10000.00 and 9800.00 already
            ' repaid, 200.00 remains: 200.00 is accepted and 200.01 is refused.
            If Unite(montantVerse) > Unite(capital - deja) Then Throw New InvalidOperationException("La mensualité dépasse le capital restant. Les intérêts et frais doivent être enregistrés séparément.")
            Using cmd = cn.CreateCommand() : cmd.Transaction = tr : cmd.CommandText = "INSERT INTO banque_mouvements(compte_id,date_operation,libelle,montant,categorie,reference,source) VALUES($c,$dt,$l,$m,'Crédit',$r,'credit')" : cmd.Parameters.AddWithValue("$c", compteId) : cmd.Parameters.AddWithValue("$dt", dateOp.ToString("yyyy-MM-dd")) : cmd.Parameters.AddWithValue("$l", "Remboursement crédit #" & ficheId.ToString(CultureInfo.InvariantCulture)) : cmd.Parameters.AddWithValue("$m", Unite(-montantVerse)) : cmd.Parameters.AddWithValue("$r", "Crédit #" & ficheId.ToString(CultureInfo.InvariantCulture)) : cmd.ExecuteNonQuery() : End Using
            tr.Commit()
        End Using
    End Sub

    Public Sub AnnulerDerniereMensualiteCredit(ficheId As Long)
        Dim movementId As Long = 0
        Using cmd = cn.CreateCommand()
            ' Newest active repayment first, so repeated calls undo repayments from the latest
            ' backwards.
            cmd.CommandText = "SELECT m.id FROM banque_mouvements m WHERE m.source='credit' AND m.reference=$r AND NOT EXISTS (SELECT 1 FROM banque_annulations a WHERE a.original_id=m.id) ORDER BY m.id DESC LIMIT 1"
            cmd.Parameters.AddWithValue("$r", "Crédit #" & ficheId.ToString(CultureInfo.InvariantCulture))
            Dim r = cmd.ExecuteScalar()
            If r IsNot Nothing Then movementId = Convert.ToInt64(r, CultureInfo.InvariantCulture)
        End Using
        If movementId = 0 Then Throw New InvalidOperationException("Aucune mensualité active à annuler.")
        AnnulerMouvement(movementId)
    End Sub

    ''' <summary>
    ''' Closes the one connection that every method in the class shares.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        cn.Dispose()
    End Sub

End Class
