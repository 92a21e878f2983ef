Partial Public Class PanneauQrSuisse
    Inherits UserControl

    Private ReadOnly cheminFichier As New TextBox()
    Private ReadOnly saisieBrute As New TextBox()
    Private ReadOnly statut As New Label()
    Private ReadOnly donneesAffichees As New TextBox()
    Private ReadOnly calendrier As New DateTimePicker()
    Private ReadOnly compteDebit As New ComboBox()
    Private ReadOnly montantFacture As New NumericUpDown()
    Private ReadOnly boutonCreer As New Button()
End Class
