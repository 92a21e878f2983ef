' Keeps a local bank ledger in SQLite on the single connection cn: accounts, movements, transfers,
' reversals, reconciliation, statement import, and the links between movements and JSON records in
' the fiches table. Amounts are stored as integer hundredths, entering through Unite and leaving
' through Montant and Argent. An account's balance is its initial balance plus its movements with
' exclu_solde=0. A reversal keeps the original row, adds a banque_annulations entry and an
' opposite 'correction' row, and "active" queries skip any original that has such an entry. Record
' Statut values are recomputed from active movements and credit notes after each posting, reversal
' or deletion.
Imports System.IO, System.Data.Common, Microsoft.Data.Sqlite, System.Text.Json, System.Security.Cryptography
Imports System.Text, System.Globalization, System.Xml, System.Xml.Linq, System.Text.RegularExpressions
Imports Microsoft.VisualBasic.FileIO

Partial Public NotInheritable Class BanqueLocale
    Implements IDisposable

    ''' <summary>
    ''' The single connection opened by the constructor. Every command uses it, and while a
    ''' transaction is open on it, a command must carry that transaction. This is why helpers accept
    ''' the caller's transaction as a parameter.
    ''' </summary>
    Private ReadOnly cn As SqliteConnection

    Public Sub New(cheminSqlite As String)
        ' Mode=ReadWrite opens an existing database file and does not create one, so a wrong path
        ' fails at Open. Pooling=False makes Dispose close the file itself.
        cn = New SqliteConnection($"Data Source={cheminSqlite};Mode=ReadWrite;Pooling=False")
        cn.Open()
    End Sub

    ' Le montant SQLite utilise des entiers en unités d'un centième.
    Private Shared Function Unite(montant As Decimal) As Long
        ' Rounds half away from zero: 12.345 gives 1234.5 and then 1235, and -0.005 gives -1.
        ' Every stored amount and every amount comparison goes through this function.
        Return CLng(Decimal.Round(montant * 100D, 0, MidpointRounding.AwayFromZero))
    End Function

    ''' <summary>
    ''' Inverse of Unite. The division is done in Decimal, so 1235 becomes exactly 12.35.
    ''' </summary>
    Private Shared Function Montant(v As Long) As Decimal
        Return CDec(v) / 100D
    End Function

    Private Shared Function Argent(v As Long) As String
        Return Montant(v).ToString("N2", CultureInfo.CurrentCulture)
    End Function

    Public Function Comptes() As DataTable
        Dim t As New DataTable
        t.Columns.Add("ID", GetType(Long)) : t.Columns.Add("Compte") : t.Columns.Add("Banque") : t.Columns.Add("IBAN")
        t.Columns.Add("Devise") : t.Columns.Add("Solde initial") : t.Columns.Add("Date solde initial") : t.Columns.Add("Solde actuel") : t.Columns.Add("Actif")
        Using cmd = cn.CreateCommand()
            ' Current balance is solde_initial plus the movements with exclu_solde=0. Imported
            ' lines reconciled against a manual entry are skipped, so that amount counts once,
            ' while cancelled originals still count and are offset by their corrections. Example:
            ' 100000 plus -2500 plus 1000 gives 98500, shown as 985.00. Active accounts sort
            ' first.
            cmd.CommandText = "SELECT a.id,a.nom,a.etablissement,a.iban,a.devise,a.solde_initial,a.actif,COALESCE((SELECT SUM(m.montant) FROM banque_mouvements m WHERE m.compte_id=a.id AND m.exclu_solde=0),0),a.date_initiale FROM banque_comptes a ORDER BY a.actif DESC,a.nom"
            Using r = cmd.ExecuteReader()
                While r.Read() : t.Rows.Add(r.GetInt64(0), r.GetString(1), r.GetString(2), r.GetString(3), r.GetString(4), Argent(r.GetInt64(5)), r.GetString(8), Argent(r.GetInt64(5) + r.GetInt64(7)), If(r.GetInt64(6) = 1, "Oui", "Non")) : End While
            End Using
        End Using
        Return t
    End Function

    Public Function ListeComptes(Optional actifsUniquement As Boolean = True) As List(Of KeyValuePair(Of Long, String))
        Dim l As New List(Of KeyValuePair(Of Long, String))
        Using cmd = cn.CreateCommand()
            ' The display text is "name (currency)", the same form that DetacherCompteDesFiches
            ' recognises. Passing False also lists inactive accounts.
            cmd.CommandText = "SELECT id,nom || ' (' || devise || ')' FROM banque_comptes " & If(actifsUniquement, "WHERE actif=1 ", "") & "ORDER BY nom"
            Using r = cmd.ExecuteReader()
                While r.Read() : l.Add(New KeyValuePair(Of Long, String)(r.GetInt64(0), r.GetString(1))) : End While
            End Using
        End Using
        Return l
    End Function

    Public Function DeviseCompte(id As Long) As String
        Using cmd = cn.CreateCommand()
            ' Only active accounts are found. Callers therefore use this both to get the currency
            ' and as a guard that throws for a missing or deactivated account.
            cmd.CommandText = "SELECT devise FROM banque_comptes WHERE id=$id AND actif=1" : cmd.Parameters.AddWithValue("$id", id)
            Dim res = cmd.ExecuteScalar()
            If res Is Nothing Then Throw New InvalidOperationException("Compte introuvable ou inactif.")
            Return Convert.ToString(res)
        End Using
    End Function

    ''' <summary>
    ''' Inserts when id is 0 and updates otherwise. The start date becomes today when dateSolde is
    ''' left as Nothing.
    ''' </summary>
    Public Sub EnregistrerCompte(nom As String, banque As String, iban As String, devise As String, soldeDepart As Decimal, Optional id As Long = 0, Optional dateSolde As Date = Nothing)
        nom = nom.Trim() : If nom.Length = 0 Then Throw New ArgumentException("Le nom du compte est obligatoire.")
        ' The allowed codes are compared case-sensitively here, while the comparison with an
        ' existing account's currency below ignores case.
        If devise <> "CHF" AndAlso devise <> "EUR" AndAlso devise <> "USD" AndAlso devise <> "GBP" Then Throw New ArgumentException("Devise non prise en charge.")
        Dim solde = Unite(soldeDepart)
        If id <> 0 Then
            Using controle = cn.CreateCommand()
                controle.CommandText = "SELECT devise FROM banque_comptes WHERE id=$id" : controle.Parameters.AddWithValue("$id", id)
                Dim actuelle = controle.ExecuteScalar()
                If actuelle Is Nothing Then Throw New InvalidOperationException("Compte introuvable.")
                ' An existing account's currency cannot change, so its stored hundredths keep
                ' their meaning. A missing id is reported before the transaction opens.
                If Not String.Equals(Convert.ToString(actuelle), devise, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException("La devise d'un compte existant ne peut pas être modifiée.")
            End Using
        End If
        Using tr = cn.BeginTransaction()
            Using cmd = cn.CreateCommand()
                cmd.Transaction = tr
                ' The update only matches active accounts. For an inactive or missing account no
                ' row changes, and the check below throws before Commit.
                If id = 0 Then cmd.CommandText = "INSERT INTO banque_comptes(nom,etablissement,iban,devise,solde_initial,date_initiale) VALUES($n,$b,$i,$d,$s,$dt)" Else cmd.CommandText = "UPDATE banque_comptes SET nom=$n,etablissement=$b,iban=$i,devise=$d,solde_initial=$s,date_initiale=$dt WHERE id=$id AND actif=1"
                If id <> 0 Then cmd.Parameters.AddWithValue("$id", id)
                ' The institution is trimmed, and the IBAN loses its spaces and is upper-cased
                ' before storage.
                cmd.Parameters.AddWithValue("$n", nom) : cmd.Parameters.AddWithValue("$b", banque.Trim()) : cmd.Parameters.AddWithValue("$i", iban.Replace(" ", "").ToUpperInvariant()) : cmd.Parameters.AddWithValue("$d", devise) : cmd.Parameters.AddWithValue("$s", solde) : cmd.Parameters.AddWithValue("$dt", If(dateSolde = Nothing, Date.Today, dateSolde).ToString("yyyy-MM-dd"))
                If cmd.ExecuteNonQuery() <> 1 Then Throw New InvalidOperationException("Compte introuvable.")
            End Using
            tr.Commit()
        End Using
    End Sub


    ''' <summary>
    ''' Empties every account-reference field, taken from the fixed key list, in every record that
    ''' names this account. A field matches by id, by name, or by the "name (currency)" text from
    ''' ListeComptes, ignoring case.
    ''' </summary>
    Private Sub DetacherCompteDesFiches(compteId As Long, nom As String, devise As String, transaction As SqliteTransaction)
        Dim champsBancaires As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"Compte", "Carte", "Compte associé", "Compte à débiter", "Compte bancaire", "Compte débité", "Compte de réception", "Compte de réserve", "Compte d’épargne", "Compte principal", "Compte de prélèvement", "Compte source", "Compte destination", "Compte cible"}
        Dim lignes As New List(Of Tuple(Of Long, String, String))
        ' All rows are read into memory first, so the reader is closed before any update runs on
        ' the same connection.
        Using lecture = cn.CreateCommand()
            lecture.Transaction = transaction
            lecture.CommandText = "SELECT id,ecran,donnees FROM fiches"
            Using r = lecture.ExecuteReader()
                While r.Read() : lignes.Add(Tuple.Create(r.GetInt64(0), r.GetString(1), r.GetString(2))) : End While
            End Using
        End Using

        ' La clé étrangère SQLite nettoie les champs normalisés. Ici, on traite aussi
        ' les fiches créées avant l'ajout de ces clés dans l'application autonome.
        For Each ligne In lignes
            Dim donnees = JsonSerializer.Deserialize(Of Dictionary(Of String, String))(ligne.Item3)
            ' JSON holding the literal null deserialises to Nothing, and that record is skipped.
            If donnees Is Nothing Then Continue For
            Dim modifie = False
            ' The keys are copied to a list so that values can be reassigned while the loop runs.
            For Each cle In donnees.Keys.ToList()
                If champsBancaires.Contains(cle) Then
                    Dim valeur = (If(donnees(cle), "")).Trim()
                    If valeur = compteId.ToString(CultureInfo.InvariantCulture) OrElse String.Equals(valeur, nom, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(valeur, nom & " (" & devise & ")", StringComparison.OrdinalIgnoreCase) Then
                        ' The field is emptied but kept. modifie makes sure only changed records
                        ' are rewritten and get a new modifie_le.
                        donnees(cle) = ""
                        modifie = True
                    End If
                End If
            Next
            If modifie Then
                Using ecriture = cn.CreateCommand()
                    ecriture.Transaction = transaction
                    ecriture.CommandText = "UPDATE fiches SET donnees=$d,modifie_le=CURRENT_TIMESTAMP WHERE id=$id AND ecran=$e"
                    ecriture.Parameters.AddWithValue("$d", JsonSerializer.Serialize(donnees)) : ecriture.Parameters.AddWithValue("$id", ligne.Item1) : ecriture.Parameters.AddWithValue("$e", ligne.Item2)
                    ecriture.ExecuteNonQuery()
                End Using
            End If
        Next
    End Sub

    ' Suppression destructrice explicitement confirmée par l'utilisateur :
    ' on retire les écritures, leurs annulations et les liens de rapprochement,
    ' puis le compte lui-même. Les montants stockés en centimes entiers sont
    ' conservés tels quels ; les soldes sont donc recalculés sans arrondi ni perte.
    Private Function PlanifierSuppressionCompte(compteId As Long, transaction As SqliteTransaction) As PlanSuppressionCompte
        ' Builds the deletion set without writing anything. When the transaction is Nothing, as
        ' from ApercuSuppressionCompte, the reads run outside any transaction. Throws when the
        ' account no longer exists.
        Dim plan As New PlanSuppressionCompte()
        Using lecture = cn.CreateCommand()
            If transaction IsNot Nothing Then lecture.Transaction = transaction
            lecture.CommandText = "SELECT nom,devise FROM banque_comptes WHERE id=$id"
            lecture.Parameters.AddWithValue("$id", compteId)
            Using r = lecture.ExecuteReader()
                If Not r.Read() Then Throw New InvalidOperationException("Le compte sélectionné n'existe plus.")
                plan.Nom = r.GetString(0) : plan.Devise = r.GetString(1)
            End Using
        End Using
        Using lecture = cn.CreateCommand()
            If transaction IsNot Nothing Then lecture.Transaction = transaction
            ' Loads every movement of every account, because transfer partners and legacy
            ' counter-entries on other accounts must be found too. NULL group and reference are
            ' read as empty strings.
            lecture.CommandText = "SELECT id,compte_id,COALESCE(groupe_transfert,''),source,COALESCE(reference,''),libelle,montant FROM banque_mouvements"
            Using r = lecture.ExecuteReader()
                While r.Read() : plan.Lignes.Add(New LigneCompteASupprimer() With {.Identifiant = r.GetInt64(0), .CompteId = r.GetInt64(1), .Groupe = r.GetString(2), .Source = r.GetString(3), .Reference = r.GetString(4), .Libelle = r.GetString(5), .MontantCentimes = r.GetInt64(6)}) : End While
            End Using
        End Using

        Dim groupesATraiter As New HashSet(Of String)(StringComparer.Ordinal)
        ' First pass: collects all movements of the account and the transfer groups they belong
        ' to.
        For Each ligne In plan.Lignes
            If ligne.CompteId = compteId Then
                plan.Identifiants.Add(ligne.Identifiant)
                If ligne.Groupe.Length > 0 Then groupesATraiter.Add(ligne.Groupe)
            End If
        Next
        ' Second pass: adds every row sharing one of those groups, which covers the other leg of
        ' each transfer and the corrections AnnulerMouvement creates, since those copy
        ' groupe_transfert. Example: a 50.00 transfer gives -5000 here and +5000 on the other
        ' account. Once cancelled, both corrections join the set, giving two rows per side.
        For Each ligne In plan.Lignes
            If ligne.Groupe.Length > 0 AndAlso groupesATraiter.Contains(ligne.Groupe) Then plan.Identifiants.Add(ligne.Identifiant)
        Next

        ' Dans une database héritée, une annulation manuelle de transfert a pu
        ' être enregistrée sous le genre "correction" au lieu de "transfert".
        ' Elle n'a pas de groupe et s'identifie de façon unique par son libellé
        ' constant, la référence d'origine, le compte et le montant inverse. On
        ' traite uniquement les cas non ambigus : s'il existe zéro ou plusieurs
        ' candidats, on interrompt sans rien modifier pour protéger les soldes.
        Dim annulations As New HashSet(Of Long)
        Using lecture = cn.CreateCommand()
            If transaction IsNot Nothing Then lecture.Transaction = transaction
            ' Collects the ids of all cancelled movements, which are needed to tell which selected
            ' transfer legs were cancelled.
            lecture.CommandText = "SELECT original_id FROM banque_annulations"
            Using r = lecture.ExecuteReader()
                While r.Read() : annulations.Add(r.GetInt64(0)) : End While
            End Using
        End Using
        For Each ligne In plan.Lignes
            ' Matches a selected, cancelled transfer leg whose group holds no row on the same
            ' account with the opposite amount. Its counter-entry was stored outside the group.
            If plan.Identifiants.Contains(ligne.Identifiant) AndAlso ligne.Source = "transfert" AndAlso ligne.Groupe.Length > 0 AndAlso annulations.Contains(ligne.Identifiant) AndAlso Not plan.Lignes.Any(Function(x) x.Groupe = ligne.Groupe AndAlso x.CompteId = ligne.CompteId AndAlso x.MontantCentimes = -ligne.MontantCentimes) Then
                Dim candidats = plan.Lignes.Where(Function(x) x.Source = "correction" AndAlso x.Groupe.Length = 0 AndAlso x.CompteId = ligne.CompteId AndAlso x.MontantCentimes = -ligne.MontantCentimes AndAlso x.Libelle = "ANNULATION : " & ligne.Libelle AndAlso x.Reference = ligne.Reference).ToList()
                ' Zero or several candidates throw before any write. Inside
                ' SupprimerCompteAvecOperations this abandons the whole deletion.
                If candidats.Count <> 1 Then Throw New InvalidOperationException("La contre-écriture d'un ancien transfert est introuvable ou ambiguë : suppression interrompue pour protéger les autres soldes.")
                plan.Identifiants.Add(candidats(0).Identifiant)
            End If
        Next

        ' Splits the set into this account's rows and the rows on other accounts that will
        ' disappear with them, for the preview.
        plan.NombreCompte = plan.Lignes.Where(Function(x) plan.Identifiants.Contains(x.Identifiant) AndAlso x.CompteId = compteId).Count()
        plan.NombreAutres = plan.Lignes.Where(Function(x) plan.Identifiants.Contains(x.Identifiant) AndAlso x.CompteId <> compteId).Count()
        Return plan
    End Function

    ''' <summary>
    ''' Read-only preview: the same plan, built without a transaction, returning only the name and
    ''' the two counts.
    ''' </summary>
    Public Function ApercuSuppressionCompte(id As Long) As BilanSuppressionCompte
        Dim plan = PlanifierSuppressionCompte(id, Nothing)
        Return New BilanSuppressionCompte() With {.Nom = plan.Nom, .OperationsCompte = plan.NombreCompte, .OperationsAutresComptes = plan.NombreAutres}
    End Function

    ''' <summary>
    ''' Resets a record's Statut from what remains active after movements were deleted. Only the
    ''' three invoice screens, card purchases and refunds are handled. Missing records, null JSON
    ''' and other screens are left as they are.
    ''' </summary>
    Private Sub RecalculerFicheApresSuppression(ecran As String, ficheId As Long, transaction As SqliteTransaction)
        Dim valeurs As Dictionary(Of String, String) = Nothing
        Using lecture = cn.CreateCommand()
            lecture.Transaction = transaction
            lecture.CommandText = "SELECT donnees FROM fiches WHERE ecran=$e AND id=$id"
            lecture.Parameters.AddWithValue("$e", ecran) : lecture.Parameters.AddWithValue("$id", ficheId)
            Dim texte = lecture.ExecuteScalar()
            If texte Is Nothing Then Return
            valeurs = JsonSerializer.Deserialize(Of Dictionary(Of String, String))(Convert.ToString(texte))
        End Using
        If valeurs Is Nothing Then Return

        Select Case ecran
            Case "Toutes mes factures", "Ajouter une facture", "Factures à payer"
                If ValeurFiche(valeurs, "Statut") <> "Annulé" Then
                    ' Paid amount is active 'fiche' movements plus credit notes, compared with the
                    ' total in hundredths. Example: a total of 200.00 with 150.00 still paid gives
                    ' "Partiellement payé", and nothing paid gives "À payer". An invoice marked
                    ' "Annulé" keeps that status.
                    Dim encaisse = DejaComptabilise(ecran, ficheId, transaction) + AvoirsFiche(ecran, ficheId, transaction)
                    valeurs("Statut") = If(encaisse <= 0D, "À payer", If(Unite(encaisse) >= Unite(MontantFiche(ecran, valeurs)), "Payé", "Partiellement payé"))
                End If
            Case "Cartes de crédit"
                Dim actif As Boolean
                ' Only when no active card movement is left does the record lose its movement link
                ' and go back to "Prévu". A record already marked "Annulé" keeps that status.
                Using sc = cn.CreateCommand() : sc.Transaction = transaction : sc.CommandText = "SELECT COUNT(*) FROM banque_mouvements m WHERE m.source='carte' AND m.reference=$r AND NOT EXISTS(SELECT 1 FROM banque_annulations a WHERE a.original_id=m.id)" : sc.Parameters.AddWithValue("$r", "Carte #" & ficheId.ToString(CultureInfo.InvariantCulture)) : actif = Convert.ToInt64(sc.ExecuteScalar(), CultureInfo.InvariantCulture) > 0 : End Using
                If Not actif Then
                    If ValeurFiche(valeurs, "Statut") <> "Annulé" Then valeurs("Statut") = "Prévu"
                    valeurs.Remove("Mouvement bancaire ID")
                End If
            Case "Remboursements et avoirs"
                Dim actif As Boolean
                ' A refund with no active bank movement goes back to "À recevoir" and loses its
                ' receipt date. Credit notes in facture_avoirs are not looked at here.
                Using sc = cn.CreateCommand() : sc.Transaction = transaction : sc.CommandText = "SELECT COUNT(*) FROM banque_mouvements m WHERE m.source='remboursement' AND m.reference=$r AND NOT EXISTS(SELECT 1 FROM banque_annulations a WHERE a.original_id=m.id)" : sc.Parameters.AddWithValue("$r", "Remboursement #" & ficheId.ToString(CultureInfo.InvariantCulture)) : actif = Convert.ToInt64(sc.ExecuteScalar(), CultureInfo.InvariantCulture) > 0 : End Using
                If Not actif Then
                    valeurs("Statut") = "À recevoir"
                    valeurs.Remove("Date reçue")
                End If
            Case Else
                ' Other screens return before the update, so their records are not rewritten.
                Return
        End Select

        Using ecriture = cn.CreateCommand()
            ecriture.Transaction = transaction
            ecriture.CommandText = "UPDATE fiches SET donnees=$d,modifie_le=CURRENT_TIMESTAMP WHERE ecran=$e AND id=$id"
            ecriture.Parameters.AddWithValue("$d", JsonSerializer.Serialize(valeurs)) : ecriture.Parameters.AddWithValue("$e", ecran) : ecriture.Parameters.AddWithValue("$id", ficheId)
            ecriture.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Deletes an account and its movements in one transaction, in this order: plan, find linked
    ''' records, drop cancellation rows, unlink reconciliations, delete movements, recompute
    ''' records, clear account references, delete the account. Any exception skips Commit, and
    ''' disposing the transaction rolls everything back.
    ''' </summary>
    Public Sub SupprimerCompteAvecOperations(id As Long)
        Using tr = cn.BeginTransaction()
            Dim plan = PlanifierSuppressionCompte(id, tr)
            ' Records are keyed as "screen|id", so each one is recomputed only once even when
            ' several deleted movements point to it.
            Dim ficheATraiter As New HashSet(Of String)(StringComparer.Ordinal)
            For Each ligne In plan.Lignes
                If plan.Identifiants.Contains(ligne.Identifiant) Then
                    Dim ecran As String = "", ficheId As Long = 0
                    Select Case ligne.Source
                        Case "fiche"
                            ' 'fiche' references read "<screen> #<id>". Splitting at the last " #"
                            ' lets the screen name itself contain '#'. References that do not
                            ' parse are skipped, and their records keep their status.
                            Dim diese = ligne.Reference.LastIndexOf(" #", StringComparison.Ordinal)
                            If diese < 0 OrElse Not Long.TryParse(ligne.Reference.Substring(diese + 2), ficheId) Then Continue For
                            ecran = ligne.Reference.Substring(0, diese)
                        Case "carte"
                            If Not ligne.Reference.StartsWith("Carte #", StringComparison.Ordinal) OrElse Not Long.TryParse(ligne.Reference.Substring("Carte #".Length), ficheId) Then Continue For
                            ecran = "Cartes de crédit"
                        Case "remboursement"
                            If Not ligne.Reference.StartsWith("Remboursement #", StringComparison.Ordinal) OrElse Not Long.TryParse(ligne.Reference.Substring("Remboursement #".Length), ficheId) Then Continue For
                            ecran = "Remboursements et avoirs"
                    End Select
                    If ecran.Length > 0 Then ficheATraiter.Add(ecran & "|" & ficheId.ToString(CultureInfo.InvariantCulture))
                End If
            Next

            ' Une écriture liée à une opération supprimée peut pointer vers celle-ci
            ' via rapproche_avec : ce lien est retiré avant la suppression.
            If plan.Identifiants.Count > 0 Then
                ' Built only from Long values, so the IN list contains nothing but integers and
                ' commas.
                Dim liste = String.Join(",", plan.Identifiants.OrderBy(Function(x) x).Select(Function(x) x.ToString(CultureInfo.InvariantCulture)))
                ' Cancellation rows of the deleted movements are removed before the movements
                ' themselves.
                Using cmd = cn.CreateCommand() : cmd.Transaction = tr : cmd.CommandText = "DELETE FROM banque_annulations WHERE original_id IN (" & liste & ")" : cmd.ExecuteNonQuery() : End Using
                ' Movements outside the set that were reconciled with a deleted one lose the link,
                ' return to the balance and become unverified again.
                Using cmd = cn.CreateCommand() : cmd.Transaction = tr : cmd.CommandText = "UPDATE banque_mouvements SET rapproche_avec=NULL,exclu_solde=0,verifie=0 WHERE rapproche_avec IN (" & liste & ") AND id NOT IN (" & liste & ")" : cmd.ExecuteNonQuery() : End Using
                Using cmd = cn.CreateCommand()
                    cmd.Transaction = tr : cmd.CommandText = "DELETE FROM banque_mouvements WHERE id IN (" & liste & ")"
                    ' The deleted count must equal the plan size. A mismatch throws, and the
                    ' transaction is not committed.
                    If cmd.ExecuteNonQuery() <> plan.Identifiants.Count Then Throw New InvalidOperationException("Toutes les écritures liées n'ont pas pu être supprimées.")
                End Using
            End If

            ' Runs after the delete, so the active-movement queries no longer see the removed
            ' rows. The key is split at its last '|'.
            For Each entree In ficheATraiter
                Dim separateur = entree.LastIndexOf("|"c), ecran = entree.Substring(0, separateur), ficheId = Long.Parse(entree.Substring(separateur + 1), CultureInfo.InvariantCulture)
                RecalculerFicheApresSuppression(ecran, ficheId, tr)
            Next
            ' Account references in records are cleared while the account row still exists, before
            ' the final delete.
            DetacherCompteDesFiches(id, plan.Nom, plan.Devise, tr)
            Using cmd = cn.CreateCommand()
                cmd.Transaction = tr : cmd.CommandText = "DELETE FROM banque_comptes WHERE id=$id" : cmd.Parameters.AddWithValue("$id", id)
                If cmd.ExecuteNonQuery() <> 1 Then Throw New InvalidOperationException("Le compte n'a pas été supprimé.")
            End Using
            tr.Commit()
        End Using
    End Sub

    Public Sub DesactiverCompte(id As Long)
        Using cmd = cn.CreateCommand()
            ' Rows are kept, but DeviseCompte and every method that calls it now reject the
            ' account. Unlike ReactiverCompte, an unknown id raises no error.
            cmd.CommandText = "UPDATE banque_comptes SET actif=0 WHERE id=$id" : cmd.Parameters.AddWithValue("$id", id) : cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub ReactiverCompte(id As Long)
        Using cmd = cn.CreateCommand()
            cmd.CommandText = "UPDATE banque_comptes SET actif=1 WHERE id=$id" : cmd.Parameters.AddWithValue("$id", id)
            If cmd.ExecuteNonQuery() <> 1 Then Throw New InvalidOperationException("Compte introuvable.")
        End Using
    End Sub

    ''' <summary>
    ''' compteId 0 lists every account, and nonVerifies True keeps only unverified rows. Rows are
    ''' ordered newest first by date, then by id. The inner join lists a movement only when its
    ''' account row exists.
    ''' </summary>
    Public Function Mouvements(Optional compteId As Long = 0, Optional nonVerifies As Boolean = False) As DataTable
        Dim t As New DataTable
        t.Columns.Add("ID", GetType(Long)) : t.Columns.Add("Date") : t.Columns.Add("Compte") : t.Columns.Add("Libellé")
        t.Columns.Add("Entrée") : t.Columns.Add("Sortie") : t.Columns.Add("Devise") : t.Columns.Add("Origine") : t.Columns.Add("Vérifié") : t.Columns.Add("Référence")
        Using cmd = cn.CreateCommand()
            cmd.CommandText = "SELECT m.id,m.date_operation,a.nom,m.libelle,m.montant,a.devise,m.source,m.verifie,m.reference,m.exclu_solde FROM banque_mouvements m JOIN banque_comptes a ON a.id=m.compte_id WHERE ($id=0 OR m.compte_id=$id) AND ($v=0 OR m.verifie=0) ORDER BY m.date_operation DESC,m.id DESC"
            cmd.Parameters.AddWithValue("$id", compteId) : cmd.Parameters.AddWithValue("$v", If(nonVerifies, 1, 0))
            Using r = cmd.ExecuteReader()
                While r.Read()
                    Dim m = r.GetInt64(4), o = r.GetString(6)
                    ' Imported lines that a reconciliation excluded from the balance are tagged in
                    ' the Origine column.
                    If r.GetInt64(9) = 1 Then o &= " · rapproché (hors solde)"
                    ' A positive amount fills Entrée and a negative one fills Sortie as an
                    ' absolute value, so at most one of the two columns is set.
                    t.Rows.Add(r.GetInt64(0), r.GetString(1), r.GetString(2), r.GetString(3), If(m > 0, Argent(m), ""), If(m < 0, Argent(-m), ""), r.GetString(5), o, If(r.GetInt64(7) = 1, "Oui", "Non"), r.GetString(8))
                End While
            End Using
        End Using
        Return t
    End Function

    Public Sub AjouterMouvement(compteId As Long, dateOp As Date, libelle As String, montant As Decimal, categorie As String, reference As String)
        ' This is a manual entry: the sign gives the direction, and zero is refused. The source
        ' column is omitted, so it takes the table's default value.
        If libelle.Trim().Length = 0 OrElse montant = 0D Then Throw New ArgumentException("Libellé et montant non nul obligatoires.")
        DeviseCompte(compteId) ' validation: le compte cible doit être encore actif.
        Using cmd = cn.CreateCommand()
            cmd.CommandText = "INSERT INTO banque_mouvements(compte_id,date_operation,libelle,montant,categorie,reference) VALUES($c,$dt,$l,$m,$cat,$r)"
            cmd.Parameters.AddWithValue("$c", compteId) : cmd.Parameters.AddWithValue("$dt", dateOp.ToString("yyyy-MM-dd")) : cmd.Parameters.AddWithValue("$l", libelle.Trim()) : cmd.Parameters.AddWithValue("$m", Unite(montant)) : cmd.Parameters.AddWithValue("$cat", categorie.Trim()) : cmd.Parameters.AddWithValue("$r", reference.Trim())
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Writes both legs in one transaction under a shared GUID group: the debit on the departure
    ''' account and the credit on the arrival account, so 250.00 gives -25000 and +25000. Both
    ''' accounts must be active and in the same currency. A blank label becomes "Transfert entre
    ''' comptes".
    ''' </summary>
    Public Sub Transferer(depart As Long, arrivee As Long, somme As Decimal, dateOp As Date, libelle As String)
        If depart = arrivee Then Throw New ArgumentException("Choisissez deux comptes différents.")
        If somme <= 0D Then Throw New ArgumentException("Le montant du transfert doit être positif.")
        If DeviseCompte(depart) <> DeviseCompte(arrivee) Then Throw New InvalidOperationException("Transfert entre devises différentes : indiquez une conversion séparée, le taux ne peut pas être deviné.")
        Dim groupe = Guid.NewGuid().ToString("N"), u = Unite(somme)
        Using tr = cn.BeginTransaction()
            For i = 0 To 1
                Using cmd = cn.CreateCommand()
                    cmd.Transaction = tr
                    cmd.CommandText = "INSERT INTO banque_mouvements(compte_id,date_operation,libelle,montant,source,groupe_transfert) VALUES($c,$dt,$l,$m,'transfert',$g)"
                    cmd.Parameters.AddWithValue("$c", If(i = 0, depart, arrivee)) : cmd.Parameters.AddWithValue("$dt", dateOp.ToString("yyyy-MM-dd")) : cmd.Parameters.AddWithValue("$l", If(libelle.Trim().Length > 0, libelle.Trim(), "Transfert entre comptes")) : cmd.Parameters.AddWithValue("$m", If(i = 0, -u, u)) : cmd.Parameters.AddWithValue("$g", groupe) : cmd.ExecuteNonQuery()
                End Using
            Next
            tr.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Returns True when a cancellation row exists for the id. Reconciliation and verification play
    ''' no part.
    ''' </summary>
    Public Function EstAnnule(id As Long) As Boolean
        Using cmd = cn.CreateCommand() : cmd.CommandText = "SELECT COUNT(*) FROM banque_annulations WHERE original_id=$id" : cmd.Parameters.AddWithValue("$id", id) : Return Convert.ToInt64(cmd.ExecuteScalar(), CultureInfo.InvariantCulture) > 0 : End Using
    End Function

    ' Annulation par journal inverse : l'écriture d'origine reste historisée, le solde est compensé par une contre-écriture.
    Public Sub AnnulerMouvement(id As Long)
        ' Cancels the movement, adds opposite corrections dated today, then resets the linked
        ' invoice or refund record, all in one transaction. This opens its own transaction, and
        ' the connection allows only one at a time, so callers must not hold a transaction when
        ' calling it.
        Using tr = cn.BeginTransaction()
            Dim groupe = "", reference = "", factureEcran = ""
            Using lecture = cn.CreateCommand()
                lecture.Transaction = tr : lecture.CommandText = "SELECT COALESCE(groupe_transfert,''),source,reference,rapproche_avec FROM banque_mouvements WHERE id=$id" : lecture.Parameters.AddWithValue("$id", id)
                Using r = lecture.ExecuteReader()
                    If Not r.Read() Then Throw New ArgumentException("Sélectionnez un mouvement existant.")
                    ' A reconciled movement must first be unlinked through DefaireRapprochement,
                    ' and a correction row cannot itself be reversed.
                    groupe = r.GetString(0) : If Not r.IsDBNull(3) Then Throw New InvalidOperationException("Annulez d'abord le rapprochement de cette écriture.")
                    If r.GetString(1) = "correction" Then Throw New InvalidOperationException("Une contre-écriture ne peut pas elle-même être annulée automatiquement. Consultez l'historique avant de corriger.")
                    ' For a 'fiche' movement, the reference, such as "Factures à payer #12", goes
                    ' into factureEcran. For a 'remboursement' movement it goes into reference.
                    If r.GetString(1) = "fiche" Then factureEcran = r.GetString(2)
                    If r.GetString(1) = "remboursement" Then reference = r.GetString(2)
                End Using
            End Using
            Using cmd = cn.CreateCommand()
                ' For a transfer, every row of the group is cancelled, not just the selected leg.
                ' Rows with exclu_solde=1, such as reconciled imports, are never cancelled, and
                ' when no row qualifies the method throws.
                cmd.Transaction = tr : cmd.CommandText = "INSERT INTO banque_annulations(original_id) SELECT id FROM banque_mouvements WHERE " & If(groupe.Length > 0, "groupe_transfert=$g", "id=$id") & " AND exclu_solde=0" : cmd.Parameters.AddWithValue("$id", id) : cmd.Parameters.AddWithValue("$g", groupe)
                If cmd.ExecuteNonQuery() = 0 Then Throw New InvalidOperationException("Cette ligne n'affecte pas le solde.")
            End Using
            ' Copies each cancelled row with the amount negated, the label prefixed "ANNULATION :
            ' ", and the same reference and group. Balances therefore net to zero while the
            ' original row stays in the history.
            Using cmd = cn.CreateCommand() : cmd.Transaction = tr : cmd.CommandText = "INSERT INTO banque_mouvements(compte_id,date_operation,libelle,montant,categorie,reference,source,groupe_transfert) SELECT compte_id,$dt,'ANNULATION : ' || libelle,-montant,categorie,reference,'correction',groupe_transfert FROM banque_mouvements WHERE " & If(groupe.Length > 0, "groupe_transfert=$g", "id=$id") & " AND exclu_solde=0" : cmd.Parameters.AddWithValue("$dt", Date.Today.ToString("yyyy-MM-dd")) : cmd.Parameters.AddWithValue("$id", id) : cmd.Parameters.AddWithValue("$g", groupe) : cmd.ExecuteNonQuery() : End Using
            If factureEcran.StartsWith("Toutes mes factures #", StringComparison.Ordinal) OrElse factureEcran.StartsWith("Ajouter une facture #", StringComparison.Ordinal) OrElse factureEcran.StartsWith("Factures à payer #", StringComparison.Ordinal) Then
                ' diese - 1 drops the space before '#'. In the example above, the screen is
                ' "Factures à payer" and the id is 12.
                Dim diese = factureEcran.LastIndexOf("#"c), ecran = factureEcran.Substring(0, diese - 1), ficheId = Long.Parse(factureEcran.Substring(diese + 1), CultureInfo.InvariantCulture)
                Dim valeurs As Dictionary(Of String, String) = Nothing
                Using lecture = cn.CreateCommand()
                    lecture.Transaction = tr : lecture.CommandText = "SELECT donnees FROM fiches WHERE id=$id AND ecran=$e" : lecture.Parameters.AddWithValue("$id", ficheId) : lecture.Parameters.AddWithValue("$e", ecran)
                    Dim donnees = lecture.ExecuteScalar()
                    If donnees IsNot Nothing Then valeurs = JsonSerializer.Deserialize(Of Dictionary(Of String, String))(Convert.ToString(donnees))
                End Using
                If valeurs IsNot Nothing Then
                    ' The status is recomputed inside the transaction, so the movement just
                    ' cancelled no longer counts as paid.
                    Dim total = MontantFiche(ecran, valeurs), encaisse = DejaComptabilise(ecran, ficheId, tr) + AvoirsFiche(ecran, ficheId, tr)
                    valeurs("Statut") = If(encaisse <= 0D, "À payer", If(Unite(encaisse) >= Unite(total), "Payé", "Partiellement payé"))
                    Using cmd = cn.CreateCommand() : cmd.Transaction = tr : cmd.CommandText = "UPDATE fiches SET donnees=$d,modifie_le=CURRENT_TIMESTAMP WHERE id=$id AND ecran=$e" : cmd.Parameters.AddWithValue("$d", JsonSerializer.Serialize(valeurs)) : cmd.Parameters.AddWithValue("$id", ficheId) : cmd.Parameters.AddWithValue("$e", ecran) : cmd.ExecuteNonQuery() : End Using
                End If
            End If
            ' A cancelled refund movement sends its record back to "À recevoir" without a receipt
            ' date.
            If reference.StartsWith("Remboursement #", StringComparison.Ordinal) Then
                Dim rid As Long
                If Long.TryParse(reference.Substring("Remboursement #".Length), rid) Then
                    Using cmd = cn.CreateCommand()
                        cmd.Transaction = tr : cmd.CommandText = "SELECT donnees FROM fiches WHERE id=$id AND ecran='Remboursements et avoirs'" : cmd.Parameters.AddWithValue("$id", rid)
                        Dim donnees = cmd.ExecuteScalar()
                        If donnees IsNot Nothing Then
                            Dim valeurs = JsonSerializer.Deserialize(Of Dictionary(Of String, String))(Convert.ToString(donnees))
                            If valeurs IsNot Nothing Then
                                valeurs("Statut") = "À recevoir" : valeurs.Remove("Date reçue")
                                Using upd = cn.CreateCommand() : upd.Transaction = tr : upd.CommandText = "UPDATE fiches SET donnees=$d,modifie_le=CURRENT_TIMESTAMP WHERE id=$id AND ecran='Remboursements et avoirs'" : upd.Parameters.AddWithValue("$d", JsonSerializer.Serialize(valeurs)) : upd.Parameters.AddWithValue("$id", rid) : upd.ExecuteNonQuery() : End Using
                            End If
                        End If
                    End Using
                End If
            End If
            tr.Commit()
        End Using
    End Sub

    Public Sub MarquerVerifie(id As Long)
        Using cmd = cn.CreateCommand()
            cmd.CommandText = "UPDATE banque_mouvements SET verifie=1 WHERE id=$id" : cmd.Parameters.AddWithValue("$id", id)
            If cmd.ExecuteNonQuery() = 0 Then Throw New InvalidOperationException("Mouvement introuvable.")
        End Using
    End Sub

    Public Sub RetirerVerification(id As Long)
        Using cmd = cn.CreateCommand()
            ' Only a verified, unreconciled movement can be unverified. Reconciled pairs are reset
            ' through DefaireRapprochement instead.
            cmd.CommandText = "UPDATE banque_mouvements SET verifie=0 WHERE id=$id AND verifie=1 AND rapproche_avec IS NULL" : cmd.Parameters.AddWithValue("$id", id)
            If cmd.ExecuteNonQuery() <> 1 Then Throw New InvalidOperationException("Opération déjà non vérifiée ou rapprochée. Annulez d'abord le rapprochement si nécessaire.")
        End Using
    End Sub

    ''' <summary>
    ''' Links an imported line to the manual entry it duplicates. Both must exist, be unlinked,
    ''' belong to the same account and have the same amount in hundredths. The first must come from
    ''' an import and the second must not.
    ''' </summary>
    Public Sub Rapprocher(importId As Long, manuelId As Long)
        If importId = manuelId Then Throw New ArgumentException("Choisissez deux mouvements différents.")
        Using tr = cn.BeginTransaction()
            Dim comptes As New List(Of Long), montants As New List(Of Long), sources As New List(Of String)
            For Each id In New Long() {importId, manuelId}
                Using cmd = cn.CreateCommand()
                    cmd.Transaction = tr : cmd.CommandText = "SELECT compte_id,montant,source FROM banque_mouvements WHERE id=$id AND rapproche_avec IS NULL" : cmd.Parameters.AddWithValue("$id", id)
                    Using r = cmd.ExecuteReader()
                        If Not r.Read() Then Throw New InvalidOperationException("Mouvement introuvable ou déjà rapproché.")
                        comptes.Add(r.GetInt64(0)) : montants.Add(r.GetInt64(1)) : sources.Add(r.GetString(2))
                    End Using
                End Using
            Next
            If comptes(0) <> comptes(1) OrElse montants(0) <> montants(1) OrElse sources(0) <> "import" OrElse sources(1) = "import" Then Throw New InvalidOperationException("Choisissez d'abord une ligne importée puis une écriture manuelle du même compte et du même montant.")
            ' Each row points to the other, and both become verified, but only the imported one
            ' gets exclu_solde=1. Otherwise a manual -120.00 and its imported -120.00 would count
            ' as -240.00 in the balance.
            For Each entree In New List(Of Tuple(Of Long, Long, Integer)) From {Tuple.Create(importId, manuelId, 1), Tuple.Create(manuelId, importId, 0)}
                Using cmd = cn.CreateCommand() : cmd.Transaction = tr : cmd.CommandText = "UPDATE banque_mouvements SET rapproche_avec=$autre,verifie=1,exclu_solde=$exclu WHERE id=$id" : cmd.Parameters.AddWithValue("$autre", entree.Item2) : cmd.Parameters.AddWithValue("$id", entree.Item1) : cmd.Parameters.AddWithValue("$exclu", entree.Item3) : cmd.ExecuteNonQuery() : End Using
            Next
            tr.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Unlinks a reconciled pair starting from either side. Both rows return to the balance and
    ''' become unverified.
    ''' </summary>
    Public Sub DefaireRapprochement(id As Long)
        Using tr = cn.BeginTransaction()
            Dim autre As Long = 0
            Using lecture = cn.CreateCommand()
                lecture.Transaction = tr : lecture.CommandText = "SELECT rapproche_avec FROM banque_mouvements WHERE id=$id" : lecture.Parameters.AddWithValue("$id", id)
                Dim valeur = lecture.ExecuteScalar()
                If valeur Is Nothing OrElse valeur Is DBNull.Value Then Throw New InvalidOperationException("Cette opération n'est pas rapprochée.")
                autre = Convert.ToInt64(valeur, CultureInfo.InvariantCulture)
            End Using
            Using cmd = cn.CreateCommand()
                cmd.Transaction = tr : cmd.CommandText = "UPDATE banque_mouvements SET rapproche_avec=NULL,exclu_solde=0,verifie=0 WHERE (id=$a AND rapproche_avec=$b) OR (id=$b AND rapproche_avec=$a)" : cmd.Parameters.AddWithValue("$a", id) : cmd.Parameters.AddWithValue("$b", autre)
                ' Exactly two rows change only when the link is mutual. Any other count throws
                ' before Commit.
                If cmd.ExecuteNonQuery() <> 2 Then Throw New InvalidOperationException("Le rapprochement est incohérent : aucune modification conservée.")
            End Using
            tr.Commit()
        End Using
    End Sub

    Public Function Transferts() As DataTable
        Dim t As New DataTable
        t.Columns.Add("Date") : t.Columns.Add("Depuis") : t.Columns.Add("Vers") : t.Columns.Add("Montant") : t.Columns.Add("Devise")
        Using cmd = cn.CreateCommand()
            ' Each transfer appears once, from its debit leg, with the partner found by group and
            ' opposite amount. Corrections are filtered out by source, while cancelled transfers
            ' still appear through their original legs.
            cmd.CommandText = "SELECT m.date_operation,a.nom,b.nom,-m.montant,a.devise FROM banque_mouvements m JOIN banque_mouvements n ON n.groupe_transfert=m.groupe_transfert AND n.montant=-m.montant JOIN banque_comptes a ON a.id=m.compte_id JOIN banque_comptes b ON b.id=n.compte_id WHERE m.source='transfert' AND m.montant<0 AND n.source='transfert' ORDER BY m.date_operation DESC,m.id DESC"
            Using r = cmd.ExecuteReader() : While r.Read() : t.Rows.Add(r.GetString(0), r.GetString(1), r.GetString(2), Argent(r.GetInt64(3)), r.GetString(4)) : End While : End Using
        End Using
        Return t
    End Function

    ''' <summary>
    ''' Tries the fixed formats in order with the invariant culture, then falls back to a general
    ''' parse under fr-CH. Because "dd/MM/yyyy" comes before "MM/dd/yyyy", a slash date whose first
    ''' two parts are both 12 or less is read day first.
    ''' </summary>
    Private Shared Function DateValide(texte As String) As Date
        Dim d As Date, formats = New String() {"yyyy-MM-dd", "dd.MM.yyyy", "dd/MM/yyyy", "MM/dd/yyyy", "yyyyMMdd", "dd-MM-yyyy"}
        If Date.TryParseExact(texte.Trim(), formats, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        If Date.TryParse(texte, CultureInfo.GetCultureInfo("fr-CH"), DateTimeStyles.None, d) Then Return d
        Throw New FormatException("Date illisible : " & texte)
    End Function

    Private Shared Function NombreValide(texte As String) As Decimal
        ' Currency codes, straight and typographic apostrophes, and spaces are removed first, so
        ' "1'234.50 CHF" reads as 1234.50. Blank text gives 0.
        Dim s = texte.Replace("CHF", "").Replace("EUR", "").Replace("'", "").Replace("’", "").Replace(" ", "").Trim()
        If s.Length = 0 Then Return 0D
        ' Séparateur ambigu : "1,000" ou "1.000" peut être un millier ou un décimal à trois chiffres.
        If s.Contains(",") AndAlso s.Contains(".") Then
            ' When both separators appear, the one further right is the decimal, so "1.234,56" and
            ' "1,234.56" both give 1234.56.
            s = If(s.LastIndexOf(","c) > s.LastIndexOf("."c), s.Replace(".", "").Replace(",", "."), s.Replace(",", ""))
        Else
            ' One to three digits, a single separator and exactly three more digits, such as
            ' "1,000" or "-1.000", throws. "12,5" becomes 12.5.
            If Regex.IsMatch(s, "^-?\d{1,3}[,.]\d{3}$") Then Throw New FormatException("Montant ambigu (1,000 / 1.000). Vérifiez le séparateur décimal avant importation : " & texte)
            s = s.Replace(",", ".")
        End If
        Dim d As Decimal
        If Not Decimal.TryParse(s, NumberStyles.Number, CultureInfo.InvariantCulture, d) Then Throw New FormatException("Montant illisible : " & texte)
        Return d
    End Function

    ''' <summary>
    ''' Returns the index of the first header, scanning left to right, that equals any of the names
    ''' after trimming, lower-casing and folding é, è and ê to e. Column order, not the order of the
    ''' names, decides ties. Returns -1 when nothing matches.
    ''' </summary>
    Private Shared Function ChampIndex(enTetes As String(), ParamArray noms As String()) As Integer
        For i = 0 To enTetes.Length - 1
            Dim e = enTetes(i).Trim().ToLowerInvariant().Replace("é", "e").Replace("è", "e").Replace("ê", "e")
            For Each nom In noms
                If e = nom Then Return i
            Next
        Next
        Return -1
    End Function

    Private Shared Function TexteIndex(valeurs As String(), index As Integer) As String
        ' A missing column (index -1) or a short row gives an empty string instead of an
        ' exception.
        If index < 0 OrElse index >= valeurs.Length Then Return ""
        Return valeurs(index).Trim()
    End Function

    Private Shared Function Empreinte(source As String) As String
        ' SHA-256 of the UTF-8 text, as 64 upper-case hex digits. The same input always gives the
        ' same signature.
        Return BitConverter.ToString(SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(source))).Replace("-", "")
    End Function

    ''' <summary>
    ''' Preview result: the account name and the number of movements removed on it and on other
    ''' accounts.
    ''' </summary>
    Public NotInheritable Class BilanSuppressionCompte
        Public Property Nom As String = ""
        Public Property OperationsCompte As Integer
        Public Property OperationsAutresComptes As Integer
    End Class

    ''' <summary>
    ''' One movement as loaded for planning, with its amount still in hundredths.
    ''' </summary>
    Private NotInheritable Class LigneCompteASupprimer
        Public Property Identifiant As Long
        Public Property CompteId As Long
        Public Property Groupe As String = ""
        Public Property Source As String = ""
        Public Property Reference As String = ""
        Public Property Libelle As String = ""
        Public Property MontantCentimes As Long
    End Class

    ''' <summary>
    ''' State of a planned deletion: every movement in Lignes, the ids chosen for deletion in
    ''' Identifiants, and the two preview counts. Identifiants is a set, so adding an id twice has
    ''' no effect.
    ''' </summary>
    Private NotInheritable Class PlanSuppressionCompte
        Public Property Nom As String = ""
        Public Property Devise As String = ""
        Public ReadOnly Identifiants As New HashSet(Of Long)
        Public ReadOnly Lignes As New List(Of LigneCompteASupprimer)
        Public Property NombreCompte As Integer
        Public Property NombreAutres As Integer
    End Class

    ''' <summary>
    ''' One parsed statement line with its signature, ready to be inserted as an 'import' movement.
    ''' </summary>
    Private Class LigneImport
        Public Jour As Date
        Public Libelle As String
        Public Montant As Decimal
        Public Reference As String
        Public Signature As String
    End Class


    ''' <summary>
    ''' Reads a delimited statement: chooses the separator, maps columns by header name, checks
    ''' currency, date and label, computes the signed amount and gives each line a signature.
    ''' </summary>
    Private Shared Function LireCSV(chemin As String, compteId As Long, deviseCompte As String) As List(Of LigneImport)
        Dim lignes As New List(Of LigneImport)
        Using p As New TextFieldParser(chemin, Encoding.UTF8)
            p.TextFieldType = FieldType.Delimited
            ' The first line is read separately, only to choose the separator. An empty file
            ' throws.
            Dim premiere = System.IO.File.ReadLines(chemin).FirstOrDefault()
            If premiere Is Nothing Then Throw New FormatException("Le fichier est vide.")
            ' At least as many semicolons as commas selects ';', so a tie goes to ';'. Any tab
            ' overrides both.
            Dim sep = If(premiere.Count(Function(c) c = ";"c) >= premiere.Count(Function(c) c = ","c), ";", ",")
            If premiere.Contains(vbTab) Then sep = vbTab
            p.SetDelimiters(sep) : p.HasFieldsEnclosedInQuotes = True
            Dim h = p.ReadFields()
            If h Is Nothing Then Throw New FormatException("En-têtes CSV absentes.")
            ' The aliases cover French, English and German headers. The reference can also come
            ' from a column named "id".
            Dim iD = ChampIndex(h, "date", "date operation", "date d'operation", "booking date", "bookingdate", "date comptable", "datum")
            Dim iL = ChampIndex(h, "libelle", "description", "communication", "texte", "memo", "details", "designation", "buchungstext")
            Dim iM = ChampIndex(h, "montant", "amount", "betrag", "montant chf", "valeur")
            Dim iDb = ChampIndex(h, "debit", "sortie", "withdrawal")
            Dim iC = ChampIndex(h, "credit", "entree", "deposit")
            Dim iR = ChampIndex(h, "reference", "reference bancaire", "transaction id", "transactionid", "id", "ref")
            Dim iDev = ChampIndex(h, "devise", "currency", "ccy", "wahrung", "währung")
            ' Date and label columns are required, plus either a signed amount column or both a
            ' debit and a credit column.
            If iD < 0 OrElse iL < 0 OrElse (iM < 0 AndAlso (iDb < 0 OrElse iC < 0)) Then Throw New FormatException("Colonnes requises : Date, Libellé/Description, Montant (signé) OU Débit et Crédit. Vérifiez les en-têtes CSV.")
            Dim dejaVues As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
            While Not p.EndOfData
                Dim v = p.ReadFields()
                If v Is Nothing OrElse v.All(Function(x) String.IsNullOrWhiteSpace(x)) Then Continue While
                ' A row that states a currency must match the account's currency, ignoring case.
                ' One mismatch aborts the whole file.
                Dim devise = TexteIndex(v, iDev) : If devise.Length > 0 AndAlso Not String.Equals(devise, deviseCompte, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException("Devise du relevé (" & devise & ") différente de celle du compte (" & deviseCompte & ").")
                Dim jour = DateValide(TexteIndex(v, iD)), libelle = TexteIndex(v, iL) : If libelle.Length = 0 Then Throw New FormatException("Une ligne ne contient pas de libellé.")
                ' Without a signed column, the amount is credit minus the absolute debit: a blank
                ' credit and a debit of 45.00 give -45.00. Zero-amount lines are dropped.
                Dim montant = If(iM >= 0, NombreValide(TexteIndex(v, iM)), NombreValide(TexteIndex(v, iC)) - Math.Abs(NombreValide(TexteIndex(v, iDb)))) : If montant = 0D Then Continue While
                Dim reference = TexteIndex(v, iR)
                ' The base joins account id, ISO day, upper-cased label, amount in hundredths and
                ' reference with '|'.
                Dim base = compteId.ToString(CultureInfo.InvariantCulture) & "|" & jour.ToString("yyyy-MM-dd") & "|" & libelle.ToUpperInvariant().Trim() & "|" & Unite(montant).ToString(CultureInfo.InvariantCulture) & "|" & reference
                ' occ is the number of earlier lines in this file with the same base. Two
                ' identical lines get occurrences 0 and 1.
                Dim occ As Integer = 0 : dejaVues.TryGetValue(base, occ) : dejaVues(base) = occ + 1
                ' L'occurrence rend l'empreinte unique tout en restant stable d'un export à l'autre pour un mouvement identique.
                lignes.Add(New LigneImport With {.Jour = jour, .Libelle = libelle, .Montant = montant, .Reference = reference, .Signature = Empreinte(base & "|" & occ.ToString(CultureInfo.InvariantCulture))})
            End While
        End Using
        Return lignes
    End Function

    ' Parseur camt.053 minimal : un Ntry par ligne bancaire. Les champs standards sont lus par nom local afin de rester compatible
    ' avec les espaces de noms de versions différentes de la norme.
    Private Shared Function LireCamt(chemin As String, compteId As Long, deviseCompte As String) As List(Of LigneImport)
        ' Each Ntry element anywhere in the document is read. Only its direct Amt child is used,
        ' and entries without one are skipped.
        Dim lignes As New List(Of LigneImport)
        Dim doc As XDocument
        ' DTDs are refused, no external resource is resolved, and a document beyond 30 million
        ' characters raises an error.
        Dim settings As New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Prohibit, .XmlResolver = Nothing, .MaxCharactersInDocument = 30000000}
        Using r = XmlReader.Create(chemin, settings) : doc = XDocument.Load(r) : End Using
        Dim entrees = doc.Descendants().Where(Function(x) x.Name.LocalName = "Ntry").ToList(), dejaVues As New Dictionary(Of String, Integer)
        For Each entree In entrees
            Dim montantXml = entree.Elements().FirstOrDefault(Function(x) x.Name.LocalName = "Amt") : If montantXml Is Nothing Then Continue For
            ' A Ccy attribute different from the account's currency aborts the file. Entries
            ' without Ccy are accepted.
            Dim ccy = montantXml.Attribute("Ccy") : If ccy IsNot Nothing AndAlso Not String.Equals(ccy.Value, deviseCompte, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException("Devise du relevé (" & ccy.Value & ") différente de celle du compte (" & deviseCompte & ").")
            Dim montant = NombreValide(montantXml.Value)
            ' Only an indicator of exactly "DBIT" makes the amount negative; any other value
            ' leaves it as written. Zero amounts are kept here, unlike in LireCSV.
            If entree.Elements().FirstOrDefault(Function(x) x.Name.LocalName = "CdtDbtInd")?.Value = "DBIT" Then montant = -Math.Abs(montant)
            ' The booking date is required and is taken from the first Dt below BookgDt.
            Dim texteDate = If(entree.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "BookgDt")?.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "Dt")?.Value, "") : If texteDate.Length = 0 Then Throw New FormatException("Date d'écriture manquante dans le fichier camt.")
            Dim jour = DateValide(texteDate)
            Dim refNode = entree.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "AcctSvcrRef")
            Dim reference = If(refNode Is Nothing, "", refNode.Value)
            Dim info = entree.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "Ustrd")
            If info Is Nothing Then info = entree.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "AddtlNtryInf")
            ' The label comes from the first Ustrd, then AddtlNtryInf, then a fixed text. The
            ' reference comes from AcctSvcrRef, or stays empty.
            Dim libelle = If(info Is Nothing, "Opération bancaire", info.Value)
            Dim base = compteId.ToString(CultureInfo.InvariantCulture) & "|" & jour.ToString("yyyy-MM-dd") & "|" & libelle.ToUpperInvariant().Trim() & "|" & Unite(montant).ToString(CultureInfo.InvariantCulture) & "|" & reference
            Dim occ As Integer = 0 : dejaVues.TryGetValue(base, occ) : dejaVues(base) = occ + 1
            lignes.Add(New LigneImport With {.Jour = jour, .Libelle = libelle, .Montant = montant, .Reference = reference, .Signature = Empreinte(base & "|" & occ.ToString(CultureInfo.InvariantCulture))})
        Next
        ' A file with no usable Ntry is an error rather than an empty import.
        If lignes.Count = 0 Then Throw New FormatException("Aucune entrée Ntry reconnue dans le camt.053.")
        Return lignes
    End Function

    ''' <summary>
    ''' Parses the file exactly as ImporterReleve does but writes nothing. Returns at most 50 rows,
    ''' with the full line count in ExtendedProperties("total").
    ''' </summary>
    Public Function PrevisualiserReleve(compteId As Long, chemin As String) As DataTable
        Dim devise = DeviseCompte(compteId)
        ' 20971520 bytes is 20 × 1024 × 1024, and larger files are refused before parsing. An
        ' ".xml" extension, in any letter case, selects the camt reader; anything else goes to the
        ' CSV reader.
        If New FileInfo(chemin).Length > 20971520L Then Throw New IOException("Fichier trop volumineux (maximum 20 Mo).")
        Dim lignes = If(String.Equals(Path.GetExtension(chemin), ".xml", StringComparison.OrdinalIgnoreCase), LireCamt(chemin, compteId, devise), LireCSV(chemin, compteId, devise))
        Dim table As New DataTable
        table.Columns.Add("Date") : table.Columns.Add("Libellé") : table.Columns.Add("Montant") : table.Columns.Add("Devise") : table.Columns.Add("Référence")
        For Each ligne In lignes.Take(50) : table.Rows.Add(ligne.Jour.ToString("yyyy-MM-dd"), ligne.Libelle, ligne.Montant.ToString("N2"), devise, ligne.Reference) : Next
        table.ExtendedProperties("total") = lignes.Count
        Return table
    End Function

    ''' <summary>
    ''' Inserts the parsed lines as 'import' movements in one transaction and returns the added and
    ''' ignored counts. Parsing errors surface before the transaction opens, so a bad file inserts
    ''' nothing.
    ''' </summary>
    Public Function ImporterReleve(compteId As Long, chemin As String) As Tuple(Of Integer, Integer)
        Dim devise = DeviseCompte(compteId)
        If New FileInfo(chemin).Length > 20971520L Then Throw New IOException("Fichier trop volumineux (maximum 20 Mo).")
        Dim lignes = If(String.Equals(Path.GetExtension(chemin), ".xml", StringComparison.OrdinalIgnoreCase), LireCamt(chemin, compteId, devise), LireCSV(chemin, compteId, devise))
        Dim ajoutees = 0, ignorees = 0
        Using tr = cn.BeginTransaction()
            For Each m In lignes
                Using cmd = cn.CreateCommand()
                    ' INSERT OR IGNORE skips a line that would break a table constraint. The
                    ' change count is then 0, and the line counts as ignored.
                    cmd.Transaction = tr : cmd.CommandText = "INSERT OR IGNORE INTO banque_mouvements(compte_id,date_operation,libelle,montant,reference,source,empreinte) VALUES($c,$d,$l,$m,$r,'import',$f)"
                    cmd.Parameters.AddWithValue("$c", compteId) : cmd.Parameters.AddWithValue("$d", m.Jour.ToString("yyyy-MM-dd")) : cmd.Parameters.AddWithValue("$l", m.Libelle) : cmd.Parameters.AddWithValue("$m", Unite(m.Montant)) : cmd.Parameters.AddWithValue("$r", m.Reference) : cmd.Parameters.AddWithValue("$f", m.Signature)
                    If cmd.ExecuteNonQuery() = 1 Then ajoutees += 1 Else ignorees += 1
                End Using
            Next
            tr.Commit()
        End Using
        Return Tuple.Create(ajoutees, ignorees)
    End Function

    ''' <summary>
    ''' Loads all records of a screen in id order. Null JSON becomes an empty dictionary, so no
    ''' FicheLocale receives Nothing.
    ''' </summary>
    Public Function AnciennesFiches(ecran As String) As List(Of FicheLocale)
        Dim l As New List(Of FicheLocale)
        Using cmd = cn.CreateCommand()
            cmd.CommandText = "SELECT id,donnees FROM fiches WHERE ecran=$e ORDER BY id" : cmd.Parameters.AddWithValue("$e", ecran)
            Using r = cmd.ExecuteReader()
                While r.Read()
                    Dim d = JsonSerializer.Deserialize(Of Dictionary(Of String, String))(r.GetString(1))
                    l.Add(New FicheLocale(r.GetInt64(0), If(d, New Dictionary(Of String, String))))
                End While
            End Using
        End Using
        Return l
    End Function

    ''' <summary>
    ''' Creates accounts from "Mes comptes" records and returns how many were added. Records without
    ''' a name, or whose name already exists among active or inactive accounts (ignoring case), are
    ''' skipped.
    ''' </summary>
    Public Function ImporterAnciensComptes() As Integer
        Dim n = 0
        For Each fiche In AnciennesFiches("Mes comptes")
            Dim nom = ValeurFiche(fiche.Valeurs, "Nom du compte") : If nom.Length = 0 Then Continue For
            Dim existe = False
            ' Comptes() is queried again for each record, so a name repeated within the old
            ' records is imported only once.
            For Each r As DataRow In Comptes().Rows
                If String.Equals(Convert.ToString(r("Compte")), nom, StringComparison.OrdinalIgnoreCase) Then existe = True : Exit For
            Next
            If existe Then Continue For
            ' A blank currency defaults to CHF. Any code other than CHF, EUR, USD or GBP makes
            ' EnregistrerCompte throw and stops the loop, and the accounts created so far remain.
            Dim devise = ValeurFiche(fiche.Valeurs, "Devise") : If devise.Length = 0 Then devise = "CHF"
            ' Parsed with the current culture; unreadable text leaves 0.
            Dim solde As Decimal = 0D : Decimal.TryParse(ValeurFiche(fiche.Valeurs, "Solde de départ"), NumberStyles.Number, CultureInfo.CurrentCulture, solde)
            EnregistrerCompte(nom, ValeurFiche(fiche.Valeurs, "Établissement"), ValeurFiche(fiche.Valeurs, "IBAN"), devise, solde)
            n += 1
        Next
        Return n
    End Function

    ''' <summary>
    ''' Returns the first key holding non-blank text, trimmed, or "" when none does. A missing key
    ''' is not an error.
    ''' </summary>
    Private Shared Function ValeurFiche(valeurs As Dictionary(Of String, String), ParamArray cles As String()) As String
        For Each cle In cles
            Dim v As String = Nothing
            If valeurs.TryGetValue(cle, v) AndAlso Not String.IsNullOrWhiteSpace(v) Then Return v.Trim()
        Next
        Return ""
    End Function

    Private Shared Function MontantFiche(ecran As String, valeurs As Dictionary(Of String, String)) As Decimal
        ' Income records use the net amount, then the gross amount. Other records take the first
        ' non-blank of the CHF amount, remaining amount, rest to pay and plain amount fields. A
        ' blank result parses as 0.
        Return NombreValide(If(ecran = "Tous mes revenus", ValeurFiche(valeurs, "Montant net", "Montant brut"), ValeurFiche(valeurs, "Montant (CHF)", "Montant restant", "Reste à payer", "Montant")))
    End Function

    ''' <summary>
    ''' Already-settled amount of a record: the absolute values of active 'fiche' movements
    ''' referencing "screen #id", so payments in either direction count. Pass the transaction when
    ''' one is open.
    ''' </summary>
    Private Function DejaComptabilise(ecran As String, ficheId As Long, Optional tr As SqliteTransaction = Nothing) As Decimal
        Using cmd = cn.CreateCommand()
            If tr IsNot Nothing Then cmd.Transaction = tr
            cmd.CommandText = "SELECT COALESCE(SUM(ABS(m.montant)),0) FROM banque_mouvements m WHERE m.source='fiche' AND m.reference=$r AND NOT EXISTS (SELECT 1 FROM banque_annulations a WHERE a.original_id=m.id)"
            ' Encaissement annulé = historique conservé, mais montant de nouveau dû.
            cmd.Parameters.AddWithValue("$r", ecran & " #" & ficheId.ToString(CultureInfo.InvariantCulture))
            Return Montant(Convert.ToInt64(cmd.ExecuteScalar(), CultureInfo.InvariantCulture))
        End Using
    End Function

    ''' <summary>
    ''' Undoes a refund or a credit note. A refund with an active movement goes through
    ''' AnnulerMouvement, which also resets the record. Otherwise the facture_avoirs entry is
    ''' deleted, and the invoice and the refund record are updated in one transaction.
    ''' </summary>
    Public Sub AnnulerRemboursement(remboursementId As Long)
        Dim reference = "Remboursement #" & remboursementId.ToString(CultureInfo.InvariantCulture)
        Dim movementId As Long = 0
        Using lecture = cn.CreateCommand()
            lecture.CommandText = "SELECT m.id FROM banque_mouvements m WHERE m.source='remboursement' AND m.reference=$r AND NOT EXISTS (SELECT 1 FROM banque_annulations a WHERE a.original_id=m.id) ORDER BY m.id DESC LIMIT 1"
            lecture.Parameters.AddWithValue("$r", reference)
            Dim resultat = lecture.ExecuteScalar()
            If resultat IsNot Nothing Then movementId = Convert.ToInt64(resultat, CultureInfo.InvariantCulture)
        End Using
        If movementId > 0 Then AnnulerMouvement(movementId) : Return

        Using tr = cn.BeginTransaction()
            Dim ecranFacture = "", ficheId As Long = 0, avoirTrouve = False
            Using lecture = cn.CreateCommand()
                lecture.Transaction = tr
                lecture.CommandText = "SELECT facture_ecran, facture_id FROM facture_avoirs WHERE remboursement_id=$id"
                lecture.Parameters.AddWithValue("$id", remboursementId)
                Using r = lecture.ExecuteReader()
                    If r.Read() Then ecranFacture = r.GetString(0) : ficheId = r.GetInt64(1) : avoirTrouve = True
                End Using
            End Using
            ' With neither an active movement nor a credit note there is nothing to undo.
            If Not avoirTrouve Then Throw New InvalidOperationException("Aucun remboursement actif trouvé.")

            Using cmd = cn.CreateCommand()
                cmd.Transaction = tr
                cmd.CommandText = "DELETE FROM facture_avoirs WHERE remboursement_id=$id"
                cmd.Parameters.AddWithValue("$id", remboursementId)
                cmd.ExecuteNonQuery()
            End Using
            Using cmd = cn.CreateCommand()
                cmd.Transaction = tr
                cmd.CommandText = "SELECT donnees FROM fiches WHERE ecran=$e AND id=$id"
                cmd.Parameters.AddWithValue("$e", ecranFacture)
                cmd.Parameters.AddWithValue("$id", ficheId)
                Dim res = cmd.ExecuteScalar()
                If res IsNot Nothing Then
                    Dim vals = JsonSerializer.Deserialize(Of Dictionary(Of String, String))(Convert.ToString(res))
                    If vals IsNot Nothing Then
                        ' Recomputed after the credit note was deleted, so the invoice can fall
                        ' back to "Partiellement payé" or "À payer".
                        Dim reste = DejaComptabilise(ecranFacture, ficheId, tr) + AvoirsFiche(ecranFacture, ficheId, tr)
                        vals("Statut") = If(reste <= 0D, "À payer", If(Unite(reste) >= Unite(MontantFiche(ecranFacture, vals)), "Payé", "Partiellement payé"))
                        Using upd = cn.CreateCommand()
                            upd.Transaction = tr : upd.CommandText = "UPDATE fiches SET donnees=$d,modifie_le=CURRENT_TIMESTAMP WHERE ecran=$e AND id=$id"
                            upd.Parameters.AddWithValue("$d", JsonSerializer.Serialize(vals)) : upd.Parameters.AddWithValue("$e", ecranFacture) : upd.Parameters.AddWithValue("$id", ficheId) : upd.ExecuteNonQuery()
                        End Using
                    End If
                End If
            End Using

            ' Le montant encaissé n'appartient plus au propriétaire à compter
            ' de son annulation : le dossier doit donc repasser en attente.
            Using cmd = cn.CreateCommand()
                cmd.Transaction = tr
                cmd.CommandText = "SELECT donnees FROM fiches WHERE ecran='Remboursements et avoirs' AND id=$id"
                cmd.Parameters.AddWithValue("$id", remboursementId)
                Dim res = cmd.ExecuteScalar()
                If res IsNot Nothing Then
                    Dim vals = JsonSerializer.Deserialize(Of Dictionary(Of String, String))(Convert.ToString(res))
                    If vals IsNot Nothing Then
                        vals("Statut") = "À recevoir"
                        vals.Remove("Date reçue")
                        Using upd = cn.CreateCommand()
                            upd.Transaction = tr
                            upd.CommandText = "UPDATE fiches SET donnees=$d,modifie_le=CURRENT_TIMESTAMP WHERE ecran='Remboursements et avoirs' AND id=$id"
                            upd.Parameters.AddWithValue("$d", JsonSerializer.Serialize(vals))
                            upd.Parameters.AddWithValue("$id", remboursementId)
                            upd.ExecuteNonQuery()
                        End Using
                    End If
                End If
            End Using

            tr.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Total of the credit notes attached to an invoice, summed in hundredths and returned in
    ''' units. Returns 0 when there are none.
    ''' </summary>
    Private Function AvoirsFiche(ecran As String, ficheId As Long, Optional tr As SqliteTransaction = Nothing) As Decimal
        Using cmd = cn.CreateCommand()
            If tr IsNot Nothing Then cmd.Transaction = tr
            cmd.CommandText = "SELECT COALESCE(SUM(montant_centimes),0) FROM facture_avoirs WHERE facture_ecran=$e AND facture_id=$id"
            cmd.Parameters.AddWithValue("$e", ecran) : cmd.Parameters.AddWithValue("$id", ficheId)
            Return Montant(Convert.ToInt64(cmd.ExecuteScalar(), CultureInfo.InvariantCulture))
        End Using
    End Function

    ''' <summary>
    ''' Marks a refund record as received. Type "Avoir" attaches a credit note to the linked invoice
    ''' with no bank movement; any other type posts a positive movement.
    ''' </summary>
    Public Sub ComptabiliserRemboursement(remboursementId As Long, compteId As Long, dateOp As Date)
        ' An account is only required for cash refunds, so compteId 0 skips this check. An account
        ' that is given must be active and in CHF.
        If compteId > 0 AndAlso DeviseCompte(compteId) <> "CHF" Then Throw New InvalidOperationException("Le compte d'encaissement doit être en CHF.")
        Using tr = cn.BeginTransaction()
            Dim vals As Dictionary(Of String, String) = Nothing
            Using cmd = cn.CreateCommand()
                cmd.Transaction = tr : cmd.CommandText = "SELECT donnees FROM fiches WHERE id=$id AND ecran='Remboursements et avoirs'" : cmd.Parameters.AddWithValue("$id", remboursementId)
                Dim r = cmd.ExecuteScalar() : If r Is Nothing Then Throw New InvalidOperationException("Remboursement introuvable.")
                vals = JsonSerializer.Deserialize(Of Dictionary(Of String, String))(Convert.ToString(r))
            End Using
            If vals Is Nothing Then Throw New InvalidOperationException("Remboursement vide.")
            If ValeurFiche(vals, "Statut") = "Reçu" Then Throw New InvalidOperationException("Déjà comptabilisé.")
            ' Checked in hundredths, so 0.004 rounds to 0 and is refused.
            Dim montant = NombreValide(ValeurFiche(vals, "Montant")) : If Unite(montant) <= 0 Then Throw New ArgumentException("Le montant doit être positif.")
            If ValeurFiche(vals, "Type (remboursement/avoir)") = "Avoir" Then
                Dim ref = ValeurFiche(vals, "Facture liée")
                ' "Facture liée" must read "<screen> #<id>" and is split at the last " #". The
                ' screen must be one of the three invoice screens.
                Dim diese = ref.LastIndexOf(" #", StringComparison.Ordinal)
                If diese < 0 Then Throw New InvalidOperationException("Indiquez une facture liée : Toutes mes factures #123 (ou Ajouter une facture #123).")
                Dim ecranFacture = ref.Substring(0, diese)
                If Not {"Toutes mes factures", "Ajouter une facture", "Factures à payer"}.Contains(ecranFacture) Then Throw New InvalidOperationException("Type de facture liée incorrect.")
                Dim ficheId As Long
                If Not Long.TryParse(ref.Substring(diese + 2), ficheId) Then Throw New InvalidOperationException("Numéro de facture liée incorrect.")
                Dim facture As Dictionary(Of String, String) = Nothing
                Using cmd = cn.CreateCommand()
                    cmd.Transaction = tr : cmd.CommandText = "SELECT donnees FROM fiches WHERE id=$id AND ecran=$e" : cmd.Parameters.AddWithValue("$id", ficheId) : cmd.Parameters.AddWithValue("$e", ecranFacture)
                    Dim r = cmd.ExecuteScalar() : If r Is Nothing Then Throw New InvalidOperationException("Facture liée introuvable.")
                    facture = JsonSerializer.Deserialize(Of Dictionary(Of String, String))(Convert.ToString(r))
                End Using
                If facture Is Nothing Then Throw New InvalidOperationException("Facture liée vide.")
                ' Remaining = total - paid - earlier credit notes. With 300.00, 100.00 paid and
                ' 50.00 credited, 150.00 remains, so 150.01 (15001 > 15000) is refused.
                Dim resteLie = MontantFiche(ecranFacture, facture) - DejaComptabilise(ecranFacture, ficheId, tr) - AvoirsFiche(ecranFacture, ficheId, tr)
                If Unite(montant) > Unite(resteLie) Then Throw New InvalidOperationException("Avoir supérieur au solde restant de la facture.")
                Using cmd = cn.CreateCommand() : cmd.Transaction = tr : cmd.CommandText = "INSERT INTO facture_avoirs(remboursement_id,facture_ecran,facture_id,montant_centimes) VALUES($id,$e,$f,$m)" : cmd.Parameters.AddWithValue("$id", remboursementId) : cmd.Parameters.AddWithValue("$e", ecranFacture) : cmd.Parameters.AddWithValue("$f", ficheId) : cmd.Parameters.AddWithValue("$m", Unite(montant)) : cmd.ExecuteNonQuery() : End Using
                ' The copy uses case-insensitive keys, so "Statut" overwrites an existing status
                ' key in any letter case.
                Dim valeursFact As New Dictionary(Of String, String)(facture, StringComparer.OrdinalIgnoreCase)
                Dim nouveauReste = DejaComptabilise(ecranFacture, ficheId, tr) + AvoirsFiche(ecranFacture, ficheId, tr)
                ' A positive credit note was just inserted, so the status can only be "Payé" or
                ' "Partiellement payé".
                valeursFact("Statut") = If(Unite(nouveauReste) >= Unite(MontantFiche(ecranFacture, valeursFact)), "Payé", "Partiellement payé")
                Using cmd = cn.CreateCommand() : cmd.Transaction = tr : cmd.CommandText = "UPDATE fiches SET donnees=$d,modifie_le=CURRENT_TIMESTAMP WHERE id=$id AND ecran=$e" : cmd.Parameters.AddWithValue("$d", JsonSerializer.Serialize(valeursFact)) : cmd.Parameters.AddWithValue("$id", ficheId) : cmd.Parameters.AddWithValue("$e", ecranFacture) : cmd.ExecuteNonQuery() : End Using
            Else
                ' A cash refund needs the account where the money actually arrived.
                If compteId <= 0 Then Throw New InvalidOperationException("Choisissez le compte où le remboursement a été réellement encaissé.")
                Using cmd = cn.CreateCommand()
                    cmd.Transaction = tr : cmd.CommandText = "INSERT INTO banque_mouvements(compte_id,date_operation,libelle,montant,categorie,reference,source) VALUES($c,$dt,$l,$m,'Remboursement',$r,'remboursement')"
                    cmd.Parameters.AddWithValue("$c", compteId) : cmd.Parameters.AddWithValue("$dt", dateOp.ToString("yyyy-MM-dd")) : cmd.Parameters.AddWithValue("$l", "Remboursement : " & ValeurFiche(vals, "Tiers")) : cmd.Parameters.AddWithValue("$m", Unite(montant)) : cmd.Parameters.AddWithValue("$r", "Remboursement #" & remboursementId.ToString(CultureInfo.InvariantCulture)) : cmd.ExecuteNonQuery()
                End Using
            End If
            ' The receipt date is stored as dd.MM.yyyy. The "Reçu" status blocks a second posting
            ' until the refund is cancelled.
            vals("Statut") = "Reçu" : vals("Date reçue") = dateOp.ToString("dd.MM.yyyy")
            Using cmd = cn.CreateCommand() : cmd.Transaction = tr : cmd.CommandText = "UPDATE fiches SET donnees=$d,modifie_le=CURRENT_TIMESTAMP WHERE id=$id AND ecran='Remboursements et avoirs'" : cmd.Parameters.AddWithValue("$d", JsonSerializer.Serialize(vals)) : cmd.Parameters.AddWithValue("$id", remboursementId) : cmd.ExecuteNonQuery() : End Using
            tr.Commit()
        End Using
    End Sub

End Class
