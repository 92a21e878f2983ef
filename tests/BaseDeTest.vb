Imports Microsoft.Data.Sqlite
Imports System.Text.Json

' The tests share the database file beside the program and the Windows Forms machinery.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Puts a database in place of the shipped blank one beside the program, for the length of a
''' test, and puts the blank one back on Dispose. BaseLocale always opens that file.
''' </summary>
Public NotInheritable Class BaseDeTest
    Implements IDisposable

    Public Shared ReadOnly Property CheminProgramme As String = IO.Path.Combine(AppContext.BaseDirectory, "Data", "PaiementsPro.sqlite")
    Private ReadOnly sauvegarde As String = IO.Path.Combine(IO.Path.GetTempPath(), "PaiementsProVierge_" & Guid.NewGuid().ToString("N") & ".sqlite")

    ''' <summary>A copy of the shipped blank database, in a temporary file that the test may write.</summary>
    Public Shared Function CopieVierge() As String
        Dim copie = IO.Path.Combine(IO.Path.GetTempPath(), "PaiementsProTest_" & Guid.NewGuid().ToString("N") & ".sqlite")
        IO.File.Copy(CheminProgramme, copie)
        Return copie
    End Function

    ''' <summary>Fills the database beside the program through plain SQL on a writable connection.</summary>
    Public Sub New(remplir As Action(Of SqliteConnection))
        IO.File.Copy(CheminProgramme, sauvegarde)
        Try
            Using cn As New SqliteConnection($"Data Source={CheminProgramme};Mode=ReadWrite;Pooling=False")
                cn.Open()
                remplir(cn)
            End Using
        Catch
            Dispose()
            Throw
        End Try
    End Sub

    Public Shared Function AjouterFiche(cn As SqliteConnection, ecran As String, ParamArray paires As String()) As Long
        Dim valeurs As New Dictionary(Of String, String)
        For i = 0 To paires.Length - 2 Step 2
            valeurs(paires(i)) = paires(i + 1)
        Next
        Return CLng(Executer(cn, "INSERT INTO fiches(ecran,donnees) VALUES($p0,$p1); SELECT last_insert_rowid();", ecran, JsonSerializer.Serialize(valeurs)))
    End Function

    Public Shared Function Executer(cn As SqliteConnection, sql As String, ParamArray valeurs As Object()) As Object
        Using cmd = cn.CreateCommand()
            cmd.CommandText = sql
            For i = 0 To valeurs.Length - 1
                cmd.Parameters.AddWithValue("$p" & i.ToString(), valeurs(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.File.Copy(sauvegarde, CheminProgramme, True)
        IO.File.Delete(sauvegarde)
    End Sub
End Class
