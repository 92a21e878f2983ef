''' <summary>
''' Point d’entrée : styles visuels, filtre de l’édition d’évaluation, puis la fenêtre principale.
''' </summary>
Public Module Demarrage
    <STAThread>
    Public Sub Main()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        If EditionEvaluation.EstActive Then Application.AddMessageFilter(New FiltreEditionEvaluation())
        Application.Run(New FenetrePrincipale())
    End Sub
End Module
