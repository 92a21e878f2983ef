' Finds every four-card indicator band in a control tree and restyles it in place. UniformiserDans
' walks the tree recursively and asks EstBandeauIndicateurs whether each TableLayoutPanel has the
' expected shape. Each matching band goes to UniformiserBandeau, which resets its columns, card
' colours and docking, then passes each card's title and number labels to UniformiserEtiquette.
' The band's row in a TableLayoutPanel parent is then fixed at 166 pixels. The colours are shared
' read-only fields, and the private constructor leaves only the shared methods usable.
Option Explicit On
Option Strict On

''' <summary>
''' Uniformise l’apparence des tableaux d’indicateurs existants :
''' fond légèrement coloré, alternance des colonnes, titre au-dessus du nombre
''' et nombre presque collé au titre, sans modifier le placement global du tableau.
''' </summary>
Public NotInheritable Class ApparenceIndicateursAccueil
    ''' <summary>
    ''' Cards take FondPair or FondImpair from col Mod 2, so columns 0 and 2 get the first colour
    ''' and columns 1 and 3 the second.
    ''' </summary>
    Private Shared ReadOnly FondPair As Color = Color.FromArgb(231, 242, 253)
    Private Shared ReadOnly FondImpair As Color = Color.FromArgb(242, 247, 251)
    Private Shared ReadOnly CouleurTitre As Color = Color.FromArgb(68, 89, 115)
    Private Shared ReadOnly CouleurNombre As Color = Color.FromArgb(9, 28, 105)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns True only for a 4×1 grid holding exactly four controls, one in each cell of row 0,
    ''' where each card has exactly two labels. UniformiserBandeau relies on this when it casts
    ''' without further checks.
    ''' </summary>
    Private Shared Function EstBandeauIndicateurs(bandeau As TableLayoutPanel) As Boolean
        If bandeau Is Nothing Then Return False
        If bandeau.ColumnCount <> 4 OrElse bandeau.RowCount <> 1 Then Return False
        If bandeau.Controls.Count <> 4 Then Return False

        For i As Integer = 0 To 3
            Dim carte = bandeau.GetControlFromPosition(i, 0)

            ' Accepte deux variantes de carte telles qu’elles existent dans le projet :
            ' soit un TableLayoutPanel d’une colonne sur deux lignes, soit un Panel avec deux libellés.
            If carte Is Nothing Then Return False
            ' TableLayoutPanel derives from Panel, so the grid variant is tested first. A grid
            ' card that fails its own checks returns False instead of falling through to the Panel
            ' branch.
            Dim grille = TryCast(carte, TableLayoutPanel)
            If grille IsNot Nothing Then
                If grille.ColumnCount <> 1 OrElse grille.RowCount <> 2 OrElse grille.Controls.Count <> 2 Then Return False
                If TryCast(grille.GetControlFromPosition(0, 0), Label) Is Nothing OrElse TryCast(grille.GetControlFromPosition(0, 1), Label) Is Nothing Then Return False
            Else
                Dim panneau = TryCast(carte, Panel)
                If panneau Is Nothing OrElse panneau.Controls.Count <> 2 Then Return False
                For Each ctl As Control In panneau.Controls
                    If TryCast(ctl, Label) Is Nothing Then Return False
                Next
            End If
        Next

        Return True
    End Function

    Private Shared Sub UniformiserEtiquette(titre As Label, valeur As Label)
        ' Layout is suspended while both labels are changed, and ResumeLayout(False) does not
        ' force a layout pass. The card's ResumeLayout(True) in UniformiserBandeau performs that
        ' pass afterwards.
        titre.SuspendLayout()
        valeur.SuspendLayout()

        titre.AutoSize = False
        titre.AutoEllipsis = False
        titre.Font = New Font("Segoe UI", 10.0F, FontStyle.Bold)
        titre.ForeColor = CouleurTitre
        titre.TextAlign = ContentAlignment.MiddleLeft
        ' The title has no bottom padding and the number has only 2 pixels of top padding, which
        ' keeps the number close under the title.
        titre.Padding = New Padding(14, 10, 10, 0)
        titre.Margin = Padding.Empty

        valeur.AutoSize = False
        valeur.AutoEllipsis = False
        valeur.Font = New Font("Segoe UI", 16.0F, FontStyle.Bold)
        valeur.ForeColor = CouleurNombre
        valeur.TextAlign = ContentAlignment.MiddleLeft
        valeur.Padding = New Padding(14, 2, 10, 12)
        valeur.Margin = Padding.Empty

        titre.ResumeLayout(False)
        valeur.ResumeLayout(False)
    End Sub

    Private Shared Sub UniformiserBandeau(bandeau As TableLayoutPanel)
        bandeau.SuspendLayout()

        bandeau.Dock = DockStyle.Fill
        bandeau.BackColor = Color.White
        bandeau.Padding = New Padding(0, 0, 0, 9)
        bandeau.Margin = New Padding(3, 3, 3, 3)
        bandeau.CellBorderStyle = TableLayoutPanelCellBorderStyle.None
        bandeau.AutoScroll = False

        ' La largeur réellement appliquée dépend du tableau parent d’accueil,
        ' car Dock = Fill conserve son parent. Ici, on range donc les colonnes
        ' en pourcentages afin que le partage reste équilibré dans tous les écrans.
        bandeau.ColumnStyles.Clear()
        ' Each column gets 25 percent, so the four shares add up to 100. GetControlFromPosition
        ' cannot return Nothing here because EstBandeauIndicateurs has already checked every cell.
        For col = 0 To 3
            bandeau.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25.0F))
            Dim carte = bandeau.GetControlFromPosition(col, 0)
            carte.SuspendLayout()
            carte.Dock = DockStyle.Fill
            carte.Margin = New Padding(0, 0, 10, 0)
            carte.Padding = Padding.Empty
            carte.BackColor = If(col Mod 2 = 0, FondPair, FondImpair)

            Dim grille = TryCast(carte, TableLayoutPanel)
            If grille IsNot Nothing Then
                grille.CellBorderStyle = TableLayoutPanelCellBorderStyle.None
                grille.AutoScroll = False
                grille.RowStyles.Clear()
                ' The title row is fixed at 62 pixels, matching the 62-pixel title height in the
                ' Panel branch, and the number row takes all remaining height.
                grille.RowStyles.Add(New RowStyle(SizeType.Absolute, 62.0F))
                grille.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

                Dim titreCel = DirectCast(grille.GetControlFromPosition(0, 0), Label)
                Dim valeurCel = DirectCast(grille.GetControlFromPosition(0, 1), Label)
                UniformiserEtiquette(titreCel, valeurCel)
                titreCel.Dock = DockStyle.Fill
                valeurCel.Dock = DockStyle.Fill
            Else
                Dim titre As Label = Nothing
                Dim valeur As Label = Nothing
                ' The title is the last label docked Top. If no label is docked Top, the first
                ' child is used instead.
                For Each candidat As Control In carte.Controls
                    Dim etiquette = DirectCast(candidat, Label)
                    If etiquette.Dock = DockStyle.Top Then titre = etiquette
                Next
                If titre Is Nothing Then titre = DirectCast(carte.Controls(0), Label)
                ' With exactly two labels, the value is the child that is not the title.
                For Each candidat As Control In carte.Controls
                    If Not ReferenceEquals(candidat, titre) Then valeur = DirectCast(candidat, Label)
                Next

                If valeur IsNot Nothing Then
                    UniformiserEtiquette(titre, valeur)
                    titre.Dock = DockStyle.Top
                    titre.Height = 62
                    valeur.Dock = DockStyle.Fill
                    ' WinForms docks children from the highest index down to index 0. Giving the
                    ' title index 1 docks it at the top first, and the value at index 0 then fills
                    ' the space that is left.
                    carte.Controls.SetChildIndex(valeur, 0)
                    carte.Controls.SetChildIndex(titre, 1)
                End If
            End If

            carte.ResumeLayout(True)
        Next

        bandeau.RowStyles.Clear()
        bandeau.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        bandeau.ResumeLayout(True)

        ' GetPositionFromControl can report row -1, and RowStyles may hold fewer entries than the
        ' grid has rows, so the row index is checked before the 166-pixel height is set.
        Dim accueil = TryCast(bandeau.Parent, TableLayoutPanel)
        If accueil IsNot Nothing Then
            Dim position = accueil.GetPositionFromControl(bandeau)
            If position.Row >= 0 AndAlso position.Row < accueil.RowStyles.Count Then
                accueil.RowStyles(position.Row).SizeType = SizeType.Absolute
                accueil.RowStyles(position.Row).Height = 166
            End If
        End If
    End Sub

    ''' <summary>
    ''' Checks the root itself, then recurses into every child, so nested bands are found at any
    ''' depth. Running it again gives the same result, because the Panel branch finds the title
    ''' through the Dock = Top it set on the first run.
    ''' </summary>
    Public Shared Sub UniformiserDans(racine As Control)
        If racine Is Nothing OrElse racine.IsDisposed Then Return

        Dim tableau = TryCast(racine, TableLayoutPanel)
        If EstBandeauIndicateurs(tableau) Then UniformiserBandeau(tableau)

        For Each enfant As Control In racine.Controls
            UniformiserDans(enfant)
        Next
    End Sub
End Class
