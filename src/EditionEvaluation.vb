''' <summary>
''' Verrouillage volontaire de l’édition d’évaluation.
''' Ce fichier est facile à retrouver et ne dépend pas du format de sauvegarde.
'''
''' Pour créer l’édition d’évaluation :
'''   Public Const EstActive As Boolean = True
'''
''' Pour repasser à l’édition complète :
'''   Public Const EstActive As Boolean = False
''' </summary>
Public Module EditionEvaluation

    ''' <summary>
    ''' Being a Const, the value is fixed at compile time; switching edition needs a rebuild.
    ''' </summary>
    Public Const EstActive As Boolean = True

    Public Sub RefuserEcriture()
        ' Message is in both languages because no form is available here to choose one.
        Throw New InvalidOperationException("Cette action est indisponible dans la version d'évaluation. / This action is unavailable in the evaluation version.")
    End Sub

    Public Sub Informer(ByVal bouton As Button)
        ' The language is taken only from FenetrePrincipale. Any other form, or a button on no
        ' form, gets the French text.
        Dim parent = bouton.FindForm()
        Dim mainForm = TryCast(parent, FenetrePrincipale)
        Dim enAnglais = mainForm IsNot Nothing AndAlso mainForm.LanguePourEvaluation = "en"
        Dim message = If(enAnglais,
            "Evaluation version of Paiements Pro." & Environment.NewLine & Environment.NewLine &
            "This action is locked in the evaluation edition. You can explore the screens and read the user guides, but you cannot create, edit, delete, pay, import, export or save data.",
            "Version d'évaluation de Paiements Pro." & Environment.NewLine & Environment.NewLine &
            "Cette action est bloquée dans l'édition d'évaluation. Vous pouvez consulter les panneaux et les guides, mais pas créer, modifier, supprimer, payer, importer, exporter ou enregistrer des données.")
        Dim titre = If(enAnglais, "Paiements Pro - Evaluation version", "Paiements Pro - Version d'évaluation")
        MessageBox.Show(parent, message, titre, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

End Module
