' Translates text into English from a JSON table read once in the constructor. TExact returns only
' whole-string matches, while T falls back to replacing known phrases inside the text. Null or
' empty input, or any language other than "en", comes back unchanged.
Imports System.IO
Imports System.Text.Json

Public NotInheritable Class Traductions
   Private ReadOnly lignes As Dictionary(Of String, String)
   Private ReadOnly fragments As List(Of KeyValuePair(Of String, String))

   Public Sub New()
       Dim chemin = Path.Combine(AppContext.BaseDirectory, "Langues", "en.json")
       If Not File.Exists(chemin) Then Throw New FileNotFoundException("Translations are missing: " & chemin)
       Dim json = File.ReadAllText(chemin, System.Text.Encoding.UTF8)
       lignes = JsonSerializer.Deserialize(Of Dictionary(Of String, String))(json)
       If lignes Is Nothing Then Throw New InvalidDataException("Translation resource is empty.")
       ' Only keys of at least 9 characters whose value differs are kept, longest first, so a long
       ' phrase is replaced before a shorter key it contains can break it up.
       fragments = lignes.Where(Function(kv) kv.Key.Length >= 9 AndAlso kv.Value <> kv.Key) _
                         .OrderByDescending(Function(kv) kv.Key.Length).ToList()
   End Sub

   Public Function TExact(source As String, langue As String) As String
       If String.IsNullOrEmpty(source) OrElse langue <> "en" Then Return source
       Dim v As String = Nothing
       If lignes.TryGetValue(source, v) Then Return v
       Return source
   End Function

   Public Function T(source As String, langue As String) As String
       If String.IsNullOrEmpty(source) OrElse langue <> "en" Then Return source
       Dim v As String = Nothing
       If lignes.TryGetValue(source, v) Then Return v
       Dim sortie = source
       ' Replacements run in sequence on the text as it changes, so a later key can match text an
       ' earlier value inserted.
       For Each frag In fragments
           If sortie.Contains(frag.Key, StringComparison.Ordinal) Then
               sortie = sortie.Replace(frag.Key, frag.Value, StringComparison.Ordinal)
           End If
       Next
       Return sortie
   End Function

End Class
