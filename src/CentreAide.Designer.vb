Partial Class CentreAide
    Inherits Form

    Private ReadOnly liste As New ListBox
    Private ReadOnly recherche As New TextBox
    Private ReadOnly detail As New RichTextBox
    Private ReadOnly miniature As New PictureBox
    Private ReadOnly visuelLegende As New Label
    Private contactMail As Button
    Private contactSite As Button
    Private ouvrirGuide As Button
    Private ReadOnly filtre As New ComboBox

End Class
