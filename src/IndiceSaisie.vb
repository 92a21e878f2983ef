Imports System.Runtime.CompilerServices

''' <summary>
''' Texte indicatif d’une zone de saisie vide. Windows Forms sous Mono n’a pas
''' TextBox.PlaceholderText : une étiquette grise posée dans la zone le remplace et
''' reste visible tant que la zone est vide et n’a pas le focus.
''' </summary>
Public Module IndiceSaisie
    Private Const NOM_ETIQUETTE As String = "indiceSaisie"

    <Extension>
    Public Function Indice(zone As TextBox) As String
        Dim etiquette = zone.Controls(NOM_ETIQUETTE)
        Return If(etiquette Is Nothing, "", etiquette.Text)
    End Function

    <Extension>
    Public Function DefinirIndice(zone As TextBox, texte As String) As TextBox
        Dim etiquette = zone.Controls(NOM_ETIQUETTE)
        If etiquette Is Nothing Then
            etiquette = New Label With {.Name = NOM_ETIQUETTE, .Dock = DockStyle.Fill, .ForeColor = SystemColors.GrayText, .BackColor = Color.Transparent, .Cursor = Cursors.IBeam}
            Dim actualiser = Sub() etiquette.Visible = zone.TextLength = 0 AndAlso Not zone.Focused
            AddHandler etiquette.Click, Sub() zone.Focus()
            AddHandler zone.TextChanged, Sub() actualiser()
            AddHandler zone.GotFocus, Sub() actualiser()
            AddHandler zone.LostFocus, Sub() actualiser()
            zone.Controls.Add(etiquette)
            actualiser()
        End If
        ' The main window translates labels from their AccessibleDescription: keeping the
        ' shown hint there makes that pass leave it as it is.
        etiquette.Text = texte
        etiquette.AccessibleDescription = texte
        Return zone
    End Function
End Module
