''' <summary>
''' Holds one screen's description as read-only values: its group, title and description, plus
''' string arrays for fields, table columns and actions, all set once by the constructor. The arrays
''' are kept as passed, not copied. AQualifieSelection matches a choice exactly and case-sensitively
''' against fields and actions only, so a column name never qualifies.
''' </summary>
Public Class EcranDefinition
    Public ReadOnly Property Groupe As String
    Public ReadOnly Property Titre As String
    Public ReadOnly Property Description As String
    Public ReadOnly Property Champs As String()
    Public ReadOnly Property Colonnes As String()
    Public ReadOnly Property Actions As String()

    Public Sub New(ByVal groupe As String, ByVal titre As String, ByVal description As String,
                   ByVal champs As String(), ByVal colonnes As String(), ByVal actions As String())
        Me.Groupe = groupe
        Me.Titre = titre
        Me.Description = description
        Me.Champs = champs
        Me.Colonnes = colonnes
        Me.Actions = actions
    End Sub

    ''' <summary>
    ''' Whether this screen offers the option, as one of its fields or actions.
    ''' </summary>
    Public Function AQualifieSelection(ByVal choix As String) As Boolean
        Return Champs.Contains(choix) OrElse Actions.Contains(choix)
    End Function
End Class
