Imports Microsoft.Data.Sqlite
Imports System.Text.Json

Public NotInheritable Class BaseLocale : Implements IDisposable
    ''' <summary>
    ''' Opened in read-only mode with pooling off, so disposing it closes the file handle instead of
    ''' returning it to a pool.
    ''' </summary>
    Private ReadOnly connexion As SqliteConnection
    ''' <summary>
    ''' Full path of the database file, set once in the constructor; Restaurer compares against it
    ''' and places its pre-restore copy in the same folder.
    ''' </summary>
    Public ReadOnly Property Chemin As String
    Public Sub New()
        Dim racine As String = RechercherRacineSolution()
        ' Prefers the Data folder at the solution root, so a run from a build output folder still
        ' finds the file in the source tree; without a root it falls back to Data under the
        ' executable's base directory.
        Dim dossierData As String = If(String.IsNullOrEmpty(racine), IO.Path.Combine(AppContext.BaseDirectory, "Data"), IO.Path.Combine(racine, "Data"))
        _Chemin = IO.Path.Combine(dossierData, "PaiementsPro.sqlite")
        ' The file must already exist because the connection below opens read-only and cannot
        ' create it.
        If Not IO.File.Exists(Chemin) Then Throw New IO.IOException("La base de démonstration vierge manque dans le dossier Data. / The evaluation database is missing from Data.")
        connexion = New SqliteConnection($"Data Source={Chemin};Mode=ReadOnly;Pooling=False")
        connexion.Open()
    End Sub
    ''' <summary>
    ''' Walks from the base directory through each parent and returns the first folder holding both
    ''' the solution and the project file. From a path ending in src/bin/Debug it checks Debug, then
    ''' bin, then src. It returns Nothing after passing the filesystem root.
    ''' </summary>
    Private Shared Function RechercherRacineSolution() As String
        Dim repertoire As New IO.DirectoryInfo(AppContext.BaseDirectory)
        Do Until repertoire Is Nothing
            If IO.File.Exists(IO.Path.Combine(repertoire.FullName, "PaiementsPro.sln")) AndAlso IO.File.Exists(IO.Path.Combine(repertoire.FullName, "PaiementsPro.vbproj")) Then Return repertoire.FullName
            repertoire = repertoire.Parent
        Loop
        Return Nothing
    End Function
    ''' <summary>
    ''' Copies an older database and its Documents, Rapports and PiecesJointes folders from the
    ''' per-user local application data folder into the given directory. It does nothing when the
    ''' target database already exists, when the old one is absent, or when both paths resolve to
    ''' the same file.
    ''' </summary>
    Private Shared Sub MigrerAnciennesDonnees(repertoire As String)
        Dim ancienDossier As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "PaiementsPro", "Data")
        Dim ancienneBase As String = IO.Path.Combine(ancienDossier, "PaiementsPro.sqlite")
        Dim nouvelleBase As String = IO.Path.Combine(repertoire, "PaiementsPro.sqlite")
        If IO.File.Exists(nouvelleBase) OrElse Not IO.File.Exists(ancienneBase) OrElse String.Equals(IO.Path.GetFullPath(ancienneBase), IO.Path.GetFullPath(nouvelleBase), StringComparison.OrdinalIgnoreCase) Then Return
        ' The backup first goes to a uniquely named temporary file, so the real target name only
        ' appears once the copy is complete and verified.
        Dim baseMigree As String = IO.Path.Combine(repertoire, ".migration-" & Guid.NewGuid().ToString("N") & ".sqlite")
        Try
            Using source As New SqliteConnection($"Data Source={ancienneBase};Mode=ReadOnly;Pooling=False")
                source.Open()
                Using cible As New SqliteConnection($"Data Source={baseMigree};Mode=ReadWriteCreate;Pooling=False")
                    cible.Open()
                    source.BackupDatabase(cible)
                End Using
            End Using
            ' Reopened read-only after the writer has closed, so integrity_check reads the
            ' finished file; any result other than ok aborts the migration.
            Using verification As New SqliteConnection($"Data Source={baseMigree};Mode=ReadOnly;Pooling=False")
                verification.Open()
                Using commande As SqliteCommand = verification.CreateCommand()
                    commande.CommandText = "PRAGMA integrity_check;"
                    If Not String.Equals(Convert.ToString(commande.ExecuteScalar()), "ok", StringComparison.OrdinalIgnoreCase) Then Throw New IO.IOException("La base migrée a échoué au contrôle d'intégrité SQLite.")
                End Using
            End Using
            ' Files are copied recursively with their relative paths kept, and existing target
            ' files are left untouched, so a rerun never overwrites them.
            For Each dossier As String In {"Documents", "Rapports", "PiecesJointes"}
                Dim sourceDossier As String = IO.Path.Combine(ancienDossier, dossier)
                Dim cibleDossier As String = IO.Path.Combine(repertoire, dossier)
                If IO.Directory.Exists(sourceDossier) Then
                    For Each fichier As String In IO.Directory.GetFiles(sourceDossier, "*", IO.SearchOption.AllDirectories)
                        Dim cible As String = IO.Path.Combine(cibleDossier, IO.Path.GetRelativePath(sourceDossier, fichier))
                        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(cible))
                        If Not IO.File.Exists(cible) Then IO.File.Copy(fichier, cible, overwrite:=False)
                    Next
                End If
            Next
            ' The move comes last, so a failure at any earlier step leaves no database at the
            ' target and the next call retries the migration.
            IO.File.Move(baseMigree, nouvelleBase)
        Catch
            ' Only the temporary database is removed before rethrowing; attachments already copied
            ' stay in place.
            If IO.File.Exists(baseMigree) Then IO.File.Delete(baseMigree)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Returns every record of all screens, ordered by screen and then id. A stored JSON null
    ''' becomes an empty dictionary, while malformed JSON throws from the serializer.
    ''' </summary>
    Public Function LireTout() As List(Of FicheAvecEcran)
        Dim resultat As New List(Of FicheAvecEcran)
        Using commande As SqliteCommand = connexion.CreateCommand()
            commande.CommandText = "SELECT id,ecran,donnees FROM fiches ORDER BY ecran,id"
            Using lecteur As SqliteDataReader = commande.ExecuteReader()
                Do While lecteur.Read()
                    Dim valeurs As Dictionary(Of String, String) = JsonSerializer.Deserialize(Of Dictionary(Of String, String))(lecteur.GetString(2))
                    resultat.Add(New FicheAvecEcran(lecteur.GetInt64(0), lecteur.GetString(1), If(valeurs, New Dictionary(Of String, String))))
                Loop
            End Using
        End Using
        Return resultat
    End Function
    Public Sub Restaurer(source As String)
        EditionEvaluation.RefuserEcriture()
        ' Paths are compared in full form and without regard to case, so a relative or differently
        ' cased spelling of the active file is also refused.
        If String.Equals(IO.Path.GetFullPath(source), IO.Path.GetFullPath(Chemin), StringComparison.OrdinalIgnoreCase) Then Throw New IO.IOException("La sauvegarde doit être différente de la base active.")
        ' The name has a local timestamp down to the second; because Sauvegarder throws on an
        ' existing file, a second restore within the same second fails before the database is
        ' touched.
        Dim sauvegardeAvant As String = IO.Path.Combine(IO.Path.GetDirectoryName(Chemin), "Avant_Restauration_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".sqlite")
        Sauvegarder(sauvegardeAvant)
        Using connexionSource As New SqliteConnection($"Data Source={source};Mode=ReadOnly;Pooling=False")
            connexionSource.Open()
            Using verification As SqliteCommand = connexionSource.CreateCommand()
                ' The check runs before the copy, so a damaged source is rejected while the active
                ' database is unchanged and its pre-restore copy already exists.
                verification.CommandText = "PRAGMA quick_check;"
                If Not String.Equals(Convert.ToString(verification.ExecuteScalar()), "ok", StringComparison.OrdinalIgnoreCase) Then Throw New IO.IOException("Le fichier SQLite choisi ne passe pas le contrôle d’intégrité.")
            End Using
            ' The copy runs from the source connection into the shared connection, replacing the
            ' active content.
            connexionSource.BackupDatabase(connexion)
        End Using
    End Sub
    ''' <summary>
    ''' Returns the first stored value for the key. When no row exists or the value is SQL NULL it
    ''' returns valeurDefaut, so LirePreference("x", "0") gives "0" when x is absent.
    ''' </summary>
    Public Function LirePreference(cle As String, Optional valeurDefaut As String = "") As String
        Using commande As SqliteCommand = connexion.CreateCommand()
            commande.CommandText = "SELECT valeur FROM preferences WHERE cle=$c LIMIT 1"
            commande.Parameters.AddWithValue("$c", cle)
            Dim valeur As Object = commande.ExecuteScalar()
            Return If(valeur Is Nothing OrElse valeur Is DBNull.Value, valeurDefaut, Convert.ToString(valeur))
        End Using
    End Function

    Public Sub EnregistrerPreference(cle As String, valeur As String)
    End Sub
    Private Sub Executer(sql As String)
        Using commande As SqliteCommand = connexion.CreateCommand()
            commande.CommandText = sql
            commande.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' Reads one screen's records in id order, with the same null-JSON handling as LireTout.
    ''' </summary>
    Public Function Lire(ecran As String) As List(Of FicheLocale)
        Dim resultat As New List(Of FicheLocale)
        Using commande As SqliteCommand = connexion.CreateCommand()
            commande.CommandText = "SELECT id, donnees FROM fiches WHERE ecran=$e ORDER BY id"
            commande.Parameters.AddWithValue("$e", ecran)
            Using lecteur As SqliteDataReader = commande.ExecuteReader()
                Do While lecteur.Read()
                    Dim donnees As Dictionary(Of String, String) = JsonSerializer.Deserialize(Of Dictionary(Of String, String))(lecteur.GetString(1))
                    resultat.Add(New FicheLocale(lecteur.GetInt64(0), If(donnees, New Dictionary(Of String, String))))
                Loop
            End Using
        End Using
        Return resultat
    End Function
    ''' <summary>
    ''' An id of 0 inserts and returns the new rowid. Any other id updates only a row that also
    ''' belongs to the given screen and stamps modifie_le. SELECT $id echoes the passed id even when
    ''' no row matched, and the history row is still written.
    ''' </summary>
    Public Function Enregistrer(ecran As String, donnees As Dictionary(Of String, String), Optional id As Long = 0) As Long
        EditionEvaluation.RefuserEcriture()
        Dim json As String = JsonSerializer.Serialize(donnees)
        Using transaction As SqliteTransaction = connexion.BeginTransaction()
            Dim resultat As Long
            Using commande As SqliteCommand = connexion.CreateCommand()
                commande.Transaction = transaction
                If id = 0 Then
                    commande.CommandText = "INSERT INTO fiches(ecran, donnees) VALUES ($e,$d); SELECT last_insert_rowid();"
                Else
                    commande.CommandText = "UPDATE fiches SET donnees=$d, modifie_le=CURRENT_TIMESTAMP WHERE id=$id AND ecran=$e; SELECT $id;"
                    commande.Parameters.AddWithValue("$id", id)
                End If
                commande.Parameters.AddWithValue("$e", ecran)
                commande.Parameters.AddWithValue("$d", json)
                ' ExecuteScalar yields the final SELECT of the batch, which is either the new
                ' rowid or the echoed id.
                resultat = CLng(commande.ExecuteScalar())
                Journaliser(transaction, If(id = 0, "Création", "Modification"), ecran, resultat)
                ' Leaving the Using block without this commit disposes the transaction
                ' uncommitted, which discards both the change and its history row.
                transaction.Commit()
                Return resultat
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Inserts each dictionary as a new record of one screen with one history row each, all in one
    ''' transaction, so a single failure keeps none of them.
    ''' </summary>
    Public Sub EnregistrerLot(ecran As String, fichesLot As IEnumerable(Of Dictionary(Of String, String)))
        EditionEvaluation.RefuserEcriture()
        Using transaction As SqliteTransaction = connexion.BeginTransaction()
            For Each valeurs As Dictionary(Of String, String) In fichesLot
                Using commande As SqliteCommand = connexion.CreateCommand()
                    commande.Transaction = transaction
                    commande.CommandText = "INSERT INTO fiches(ecran,donnees) VALUES($e,$d); SELECT last_insert_rowid();"
                    commande.Parameters.AddWithValue("$e", ecran)
                    commande.Parameters.AddWithValue("$d", JsonSerializer.Serialize(valeurs))
                    Dim nouvelId As Long = CLng(commande.ExecuteScalar())
                    Journaliser(transaction, "Création", ecran, nouvelId)
                End Using
            Next
            transaction.Commit()
        End Using
    End Sub

    Public Sub AppliquerMutationsBudgets(mutations As IEnumerable(Of MutationBudget))
        ' The input is copied to a list so it is enumerated only once, and an empty batch returns
        ' before the write check or any transaction.
        Dim listeMutations As New List(Of MutationBudget)(mutations)
        If listeMutations.Count = 0 Then Return
        EditionEvaluation.RefuserEcriture()
        Using transaction As SqliteTransaction = connexion.BeginTransaction()
            For Each mutation As MutationBudget In listeMutations
                Using commande As SqliteCommand = connexion.CreateCommand()
                    commande.Transaction = transaction
                    ' Deletion is tested first; the constructor already forbids deletion with id
                    ' 0, so a deletion never reaches the insert branch.
                    If mutation.EstSuppression Then
                        commande.CommandText = "DELETE FROM fiches WHERE id=$id AND ecran=$e"
                        commande.Parameters.AddWithValue("$id", mutation.Id)
                    ElseIf mutation.Id = 0 Then
                        commande.CommandText = "INSERT INTO fiches(ecran,donnees) VALUES ($e,$d); SELECT last_insert_rowid();"
                        commande.Parameters.AddWithValue("$d", JsonSerializer.Serialize(mutation.Valeurs))
                    Else
                        commande.CommandText = "UPDATE fiches SET donnees=$d,modifie_le=CURRENT_TIMESTAMP WHERE id=$id AND ecran=$e"
                        commande.Parameters.AddWithValue("$id", mutation.Id)
                        commande.Parameters.AddWithValue("$d", JsonSerializer.Serialize(mutation.Valeurs))
                    End If
                    commande.Parameters.AddWithValue("$e", mutation.Ecran)
                    Dim idModifie As Long = mutation.Id
                    ' Inserts read back the new rowid, while updates and deletes must affect
                    ' exactly one row. Deleting annual-budget id 42 when that id belongs to the
                    ' monthly screen affects 0 rows, and the exception rolls back every earlier
                    ' mutation in the batch.
                    If mutation.Id = 0 Then
                        idModifie = CLng(commande.ExecuteScalar())
                    ElseIf commande.ExecuteNonQuery() <> 1 Then
                        Throw New InvalidOperationException("Fiche budgétaire introuvable lors de la synchronisation.")
                    End If
                    Journaliser(transaction, If(mutation.EstSuppression, "Suppression", If(mutation.Id = 0, "Création", "Modification")), mutation.Ecran, idModifie)
                End Using
            Next
            transaction.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Deletes only when both screen and id match; the history row is written whether or not a row
    ''' was removed.
    ''' </summary>
    Public Sub Supprimer(ecran As String, id As Long)
        EditionEvaluation.RefuserEcriture()
        Using transaction As SqliteTransaction = connexion.BeginTransaction()
            Using commande As SqliteCommand = connexion.CreateCommand()
                commande.Transaction = transaction
                commande.CommandText = "DELETE FROM fiches WHERE ecran=$e AND id=$id"
                commande.Parameters.AddWithValue("$e", ecran)
                commande.Parameters.AddWithValue("$id", id)
                commande.ExecuteNonQuery()
                Journaliser(transaction, "Suppression", ecran, id)
                transaction.Commit()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Takes the caller's open transaction so the history insert shares its fate; it never commits
    ''' by itself.
    ''' </summary>
    Private Sub Journaliser(transaction As SqliteTransaction, evenement As String, ecran As String, id As Long)
        Using commande As SqliteCommand = connexion.CreateCommand()
            commande.Transaction = transaction
            commande.CommandText = "INSERT INTO historique(evenement,ecran,fiche_id) VALUES ($a,$e,$id)"
            commande.Parameters.AddWithValue("$a", evenement)
            commande.Parameters.AddWithValue("$e", ecran)
            commande.Parameters.AddWithValue("$id", id)
            commande.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' Writes a full copy of the active database to a new file. It creates the parent folder when
    ''' needed and refuses an existing destination.
    ''' </summary>
    Public Sub Sauvegarder(destination As String)
        EditionEvaluation.RefuserEcriture()
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.GetFullPath(destination)))
        If IO.File.Exists(destination) Then Throw New IO.IOException("Le fichier de sauvegarde existe déjà.")
        ' No Mode is given, so the default read-write-create mode creates the destination file.
        Using cible As New SqliteConnection($"Data Source={destination};Pooling=False")
            cible.Open()
            connexion.BackupDatabase(cible)
        End Using
    End Sub
    ''' <summary>
    ''' Every other member uses this connection, so none may be called after disposal.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        connexion.Dispose()
    End Sub

    ''' <summary>
    ''' Immutable description of one budget change, validated at construction so
    ''' AppliquerMutationsBudgets can rely on its fields.
    ''' </summary>
    Public NotInheritable Class MutationBudget
        Public ReadOnly Property Ecran As String
        Public ReadOnly Property Id As Long
        Public ReadOnly Property Valeurs As Dictionary(Of String, String)
        Public ReadOnly Property EstSuppression As Boolean

        Public Sub New(ecranCible As String, valeursCible As Dictionary(Of String, String), Optional identifiant As Long = 0, Optional supprimer As Boolean = False)
            ' Only the two budget screen names are accepted.
            If ecranCible <> "Mon budget mensuel" AndAlso ecranCible <> "Budget annuel" Then Throw New ArgumentException("La synchronisation est réservée aux deux budgets.", NameOf(ecranCible))
            ' Negative ids are rejected and a deletion needs a real id; id 0 without deletion
            ' means insert.
            If identifiant < 0 OrElse (supprimer AndAlso identifiant = 0) Then Throw New ArgumentOutOfRangeException(NameOf(identifiant))
            _Ecran = ecranCible
            _Id = identifiant
            _EstSuppression = supprimer
            ' The dictionary is copied so later changes by the caller don't alter the queued
            ' mutation; Nothing becomes an empty dictionary.
            _Valeurs = If(valeursCible Is Nothing, New Dictionary(Of String, String), New Dictionary(Of String, String)(valeursCible))
        End Sub
    End Class
End Class

''' <summary>
''' One record of a known screen, as built by Lire from a deserialized row.
''' </summary>
Public NotInheritable Class FicheLocale
    Public ReadOnly Property Id As Long
    Public ReadOnly Property Valeurs As Dictionary(Of String, String)
    Public Sub New(id As Long, valeurs As Dictionary(Of String, String))
        Me.Id = id
        Me.Valeurs = valeurs
    End Sub
End Class

''' <summary>
''' One record together with its screen name, as built by LireTout.
''' </summary>
Public NotInheritable Class FicheAvecEcran
    Public ReadOnly Property Id As Long
    Public ReadOnly Property Ecran As String
    Public ReadOnly Property Valeurs As Dictionary(Of String, String)
    Public Sub New(id As Long, ecran As String, valeurs As Dictionary(Of String, String))
        Me.Id = id
        Me.Ecran = ecran
        Me.Valeurs = valeurs
    End Sub
End Class
