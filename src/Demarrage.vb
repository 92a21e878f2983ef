''' <summary>
''' Point d’entrée : styles visuels, filtre de l’édition d’évaluation, puis la fenêtre principale.
''' </summary>
Public Module Demarrage
    <STAThread>
    Public Sub Main()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        If EditionEvaluation.EstActive Then Application.AddMessageFilter(New FiltreEditionEvaluation())
        ' An error thrown from a click is the program's own message: it is shown and the program
        ' goes on, as Windows does (Mono would end the program).
        AddHandler Application.ThreadException, Sub(sender, e) MessageBox.Show(e.Exception.Message, "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Application.Run(New FenetrePrincipale())
    End Sub
End Module
