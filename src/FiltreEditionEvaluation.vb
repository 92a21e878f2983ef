''' <summary>
''' Bloque toutes les actions de modification même lorsqu’elles n’ont pas été
''' repérées séparément. La navigation, la fermeture, l’aide et les boutons
''' de lecture restent disponibles.
''' </summary>
Public NotInheritable Class FiltreEditionEvaluation
    Implements IMessageFilter

    ''' <summary>
    ''' Win32 message codes for the left mouse button, key presses and control notifications.
    ''' </summary>
    Private Const WM_LBUTTONDOWN As Integer = &H201
    Private Const WM_LBUTTONUP As Integer = &H202
    Private Const WM_LBUTTONDBLCLK As Integer = &H203
    Private Const WM_KEYDOWN As Integer = &H100
    Private Const WM_KEYUP As Integer = &H101
    Private Const WM_COMMAND As Integer = &H111

    ''' <summary>
    ''' Navigation titles in French and English, compared without case. The set is built once in
    ''' New, so screens added later are not recognised.
    ''' </summary>
    Private ReadOnly navTitles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private bloquageAffiche As Boolean = False

    Public Sub New()
        Dim traduction As New Traductions()
        For Each ecran In Catalogue.CreerEcrans()
            navTitles.Add(ecran.Titre)
            navTitles.Add(traduction.T(ecran.Titre, "en"))
        Next
        For Each titre In {"Accueil", "Factures et paiements", "Revenus et comptes", "Budget et calendrier", "Documents et rapports", "Statistiques", "Paramètres et aide"}
            navTitles.Add(titre)
            navTitles.Add(traduction.T(titre, "en"))
        Next
    End Sub

    Private Function EstNavigationOuLecture(ByVal bouton As Button) As Boolean
        If bouton Is Nothing Then Return True
        ' Under Mono a MessageBox is a managed form: its buttons only answer the box, like the
        ' native ones on Windows, which this filter never sees.
        If String.Equals(bouton.FindForm()?.GetType().FullName, "System.Windows.Forms.MessageBox+MessageBoxForm", StringComparison.Ordinal) Then Return True
        Dim txt = If(bouton.Text, "").Trim()
        Dim access = If(bouton.AccessibleDescription, "").Trim()
        ' A leading "›" marks a navigation entry, in the text or the accessible description.
        If txt.StartsWith("›", StringComparison.Ordinal) OrElse access.StartsWith("›", StringComparison.Ordinal) Then Return True
        If navTitles.Contains(txt) OrElse navTitles.Contains(access) Then Return True
        If bouton.Tag IsNot Nothing AndAlso navTitles.Contains(Convert.ToString(bouton.Tag)) Then Return True
        ' Window close, restore and minimise buttons.
        If txt = "✕" OrElse txt = "❐" OrElse txt = "—" Then Return True
        If String.Equals(bouton.AccessibleName, "Français", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(bouton.AccessibleName, "English", StringComparison.OrdinalIgnoreCase) Then Return True
        ' Aide, rafraîchissement, filtres et retours restent disponibles
        ' dans l’édition d’évaluation.
        Dim libelle = (txt & " " & access).Trim().ToLowerInvariant()
        ' A word counts only as the whole label or as its first or last word. "aide" allows
        ' "Guide utilisateur aide" but not a label with it in the middle. The label is trimmed,
        ' so an empty description leaves the text's own last word last.
        For Each libelleNeutre In {"aide", "help", "guide", "documentation", "retour à la liste", "back to list", "annuler", "cancel", "retour", "back", "fermer", "close", "précédent", "previous", "suivant", "next", "actualiser", "refresh", "recharger", "reload", "filtrer", "filter", "voir les échéances", "view due"}
            If libelle = libelleNeutre OrElse libelle.StartsWith(libelleNeutre & " ", StringComparison.Ordinal) OrElse libelle.EndsWith(" " & libelleNeutre, StringComparison.Ordinal) Then Return True
        Next
        Return False
    End Function

    Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
        ' Every other message passes through untouched.
        If Not (m.Msg = WM_LBUTTONDOWN OrElse m.Msg = WM_LBUTTONUP OrElse m.Msg = WM_LBUTTONDBLCLK OrElse m.Msg = WM_COMMAND OrElse m.Msg = WM_KEYDOWN OrElse m.Msg = WM_KEYUP) Then Return False

        Dim source As Control = Nothing
        If m.Msg = WM_COMMAND Then
            ' Commands from menus and accelerators carry no control handle and are not
            ' blocked.
            If m.LParam = IntPtr.Zero Then Return False
            source = Control.FromHandle(m.LParam)
            ' Seule la notification de clic (mot haut = 0) est prise en compte.
            If (m.WParam.ToInt64() >> 16) <> 0 Then Return False
        Else
            source = Control.FromHandle(m.HWnd)
        End If

        Dim bouton = TryCast(source, Button)
        If bouton Is Nothing Then Return False
        If EstNavigationOuLecture(bouton) Then Return False
        If m.Msg = WM_KEYDOWN OrElse m.Msg = WM_KEYUP Then
            ' Only Space and Enter are blocked. Other keys such as Tab still reach the button.
            Dim key = m.WParam.ToInt32() And &HFFFF
            ' On intercepte seulement l’activation clavier d’un bouton.
            If key <> 32 AndAlso key <> 13 Then Return False
        End If

        ' Le message d’information est affiché à l’activation (clic relâché,
        ' touche ou commande) ; les autres messages sont simplement consommés.
        If m.Msg = WM_LBUTTONUP OrElse m.Msg = WM_KEYDOWN OrElse m.Msg = WM_COMMAND Then
            ' While the box is open, further activations are consumed without showing a second
            ' box. The flag is reset even if showing fails.
            If Not bloquageAffiche Then
                bloquageAffiche = True
                Try : EditionEvaluation.Informer(bouton) : Finally : bloquageAffiche = False : End Try
            End If
        End If
        ' Consuming the press as well as the release keeps the button from showing as pressed
        ' and from raising Click.
        Return True
    End Function
End Class
