Imports System.Runtime.CompilerServices

''' <summary>
''' Aide pour ajuster les panneaux dynamiques (badges, chips) à la largeur visible.
''' On calcule ici la hauteur NÉCESSAIRE pour la largeur interne disponible (avec
''' retour à la ligne des badges) et on met à jour la ligne correspondante de la grille.
''' </summary>
Public NotInheritable Class AgencementActions

    Private Sub New()
    End Sub

    ''' <param name="zone">Panneau dynamique à mesurer (vider, mettre à jour ses enfants,
    ''' puis appeler).</param>
    ''' <param name="grille">TableLayoutPanel qui contient le panneau.</param>
    ''' <param name="indexLigne">Ligne du panneau dans la grille.</param>
    ''' <param name="hauteurMinimale">Hauteur minimale quand la zone est vide (réserve
    ''' visuelle ou message d'état).</param>
    Public Shared Sub Ajuster(zone As FlowLayoutPanel, grille As TableLayoutPanel,
                              indexLigne As Integer, hauteurMinimale As Integer)
        If zone Is Nothing OrElse grille Is Nothing OrElse zone.IsDisposed Then Exit Sub
        ' Under 80 pixels of client width the row height is left as it is.
        If zone.ClientSize.Width < 80 Then Exit Sub

        ' Largeur disponible = largeur intérieure moins padding et cadre.
        Dim largeurDispo As Integer = zone.ClientSize.Width - zone.Padding.Horizontal - 3
        If largeurDispo <= 0 Then Exit Sub

        ' Simulation du retour à la ligne façon FlowLayoutPanel (enfants non ancrés).
        Dim xCourant As Integer = 0
        ' Despite its name, this holds the tallest child height, margins included, of the row
        ' being built.
        Dim largeurLigne As Integer = 0
        Dim total As Integer = zone.Padding.Vertical + 12
        For Each enfant As Control In zone.Controls
            If Not enfant.Visible Then Continue For
            Dim largeur As Integer = enfant.Width + enfant.Margin.Horizontal
            Dim hauteur As Integer = enfant.Height + enfant.Margin.Vertical
            ' The xCourant > 0 test keeps a child wider than the space on its own row instead
            ' of wrapping before it, so no empty row is counted.
            If xCourant > 0 AndAlso xCourant + largeur > largeurDispo Then
                total += largeurLigne
                largeurLigne = 0
                xCourant = 0
            End If
            xCourant += largeur
            largeurLigne = Math.Max(largeurLigne, hauteur)
        Next
        total += largeurLigne

        Dim cible As Single = Math.Max(hauteurMinimale, total)
        ' Differences under 2 pixels are ignored, so repeated calls don't keep rewriting the
        ' row style and relaying out the grid.
        If Math.Abs(grille.RowStyles(indexLigne).Height - cible) >= 2 Then
            grille.RowStyles(indexLigne).Height = cible
        End If
    End Sub

End Class

''' <summary>
''' Agencement des grilles de données : chaque colonne visible reçoit une largeur
''' lisible calculée d'après son en-tête, et l'espace restant est réparti entre elles.
''' L'ordre visuel des colonnes est conservé.
''' </summary>
Public NotInheritable Class AgencementGrilles

    ''' <summary>
    ''' Keyed weakly, so a tracked grid can still be collected, and each grid gets exactly one
    ''' Suivi whose event handlers are attached once.
    ''' </summary>
    Private Shared ReadOnly suivis As New ConditionalWeakTable(Of DataGridView, Suivi)

    Private Sub New()
    End Sub

    ''' <param name="figerIdentite">Réservé aux listes larges dont les deux premières
    ''' colonnes sont des repères métier : elles sont figées quand la grille ne tient
    ''' pas dans la zone visible.</param>
    Public Shared Sub Installer(grille As DataGridView, Optional figerIdentite As Boolean = False)
        If grille Is Nothing OrElse grille.IsDisposed Then Exit Sub
        ' Repeated calls reuse the existing Suivi, so handlers are never doubled; the freeze
        ' flag is overwritten each time.
        Dim suivi = suivis.GetValue(grille, Function(g) New Suivi(g))
        suivi.FigerIdentite = figerIdentite
        suivi.Demander()
    End Sub

    ''' <summary>
    ''' Force un recalcul immédiat. Utile quand une page masque/affiche des colonnes
    ''' selon le rôle après les avoir remplies.
    ''' </summary>
    Public Shared Sub Ajuster(grille As DataGridView)
        If grille Is Nothing OrElse grille.IsDisposed Then Exit Sub
        Dim suivi As Suivi = Nothing
        If suivis.TryGetValue(grille, suivi) Then
            suivi.Demander()
        Else
            Installer(grille)
        End If
    End Sub

    Private NotInheritable Class Suivi
        Private ReadOnly grille As DataGridView
        Private occupe As Boolean
        Private enAttente As Boolean

        Public Property FigerIdentite As Boolean

        Public Sub New(cible As DataGridView)
            grille = cible
            AddHandler grille.SizeChanged, AddressOf Changement
            AddHandler grille.DataBindingComplete, AddressOf DonneesChangees
            AddHandler grille.HandleCreated, AddressOf Changement
            AddHandler grille.VisibleChanged, AddressOf Changement
            AddHandler grille.ColumnRemoved, AddressOf ColonneRetiree
        End Sub

        ''' <summary>
        ''' Mono binds the grid again once it is shown and regenerates its columns, all visible and
        ''' headed by their names. The hidden columns and the headers the page set on the columns
        ''' it removes are kept, and given back to the new columns after binding.
        ''' </summary>
        Private ReadOnly colonnesMasquees As New HashSet(Of String)
        Private ReadOnly entetes As New Dictionary(Of String, String)

        Private Sub ColonneRetiree(sender As Object, e As DataGridViewColumnEventArgs)
            If Not e.Column.Visible Then colonnesMasquees.Add(e.Column.Name)
            If e.Column.HeaderText <> e.Column.Name Then entetes(e.Column.Name) = e.Column.HeaderText
        End Sub

        Private Sub Changement(sender As Object, e As EventArgs)
            Demander()
        End Sub

        Private Sub DonneesChangees(sender As Object, e As DataGridViewBindingCompleteEventArgs)
            For Each colonne As DataGridViewColumn In grille.Columns
                If colonnesMasquees.Contains(colonne.Name) Then colonne.Visible = False
                If colonne.HeaderText = colonne.Name AndAlso entetes.ContainsKey(colonne.Name) Then colonne.HeaderText = entetes(colonne.Name)
            Next
            Demander()
        End Sub

        Public Sub Demander()
            ' occupe blocks events raised while this grid's columns are being resized;
            ' enAttente folds a burst of events into one queued pass.
            If occupe OrElse enAttente OrElse grille.IsDisposed Then Exit Sub
            If grille.IsHandleCreated Then
                enAttente = True
                Try
                    ' Queued on the message loop rather than run inline; if the handle can no
                    ' longer take the call, the flag is reset so later requests can queue
                    ' again.
                    grille.BeginInvoke(New MethodInvoker(AddressOf Executer))
                Catch ex As InvalidOperationException
                    enAttente = False
                End Try
            Else
                ' Without a handle nothing can be queued, so the pass runs at once.
                Executer()
            End If
        End Sub

        Private Sub Executer()
            enAttente = False
            If occupe OrElse grille.IsDisposed OrElse grille.Columns.Count = 0 Then Exit Sub
            occupe = True
            Try
                Regler()
            Finally
                occupe = False
            End Try
        End Sub

        Private Sub Regler()
            Dim colonnesVisibles = grille.Columns.Cast(Of DataGridViewColumn)().
                Where(Function(c) c.Visible).
                OrderBy(Function(c) c.DisplayIndex).ToArray()
            If colonnesVisibles.Length = 0 Then Exit Sub

            grille.SuspendLayout()
            Try
                ' Les barres n'apparaissent que si la largeur minimale dépasse malgré tout la vue.
                grille.ScrollBars = ScrollBars.Both
                grille.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.True
                grille.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
                grille.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None

                ' On repart d'un état libre avant de remesurer.
                For Each col In colonnesVisibles
                    ' Freezing is recomputed on every pass, so earlier frozen columns are
                    ' released first.
                    If col.Frozen Then col.Frozen = False
                    col.AutoSizeMode = DataGridViewAutoSizeColumnMode.NotSet
                    col.HeaderCell.Style.WrapMode = DataGridViewTriState.True
                Next

                Dim lisible As New Dictionary(Of DataGridViewColumn, Integer)
                Dim total As Integer = 0
                For Each col In colonnesVisibles
                    Dim largeur = LargeurLisible(col)
                    lisible.Add(col, largeur)
                    total += largeur
                Next

                Dim disponible As Integer = Math.Max(0, grille.ClientSize.Width -
                                                     If(grille.RowHeadersVisible,
                                                        grille.RowHeadersWidth, 0) - 22)
                ' A grid with no usable width takes the overflow branch.
                Dim tientLaZone = (disponible >= total AndAlso disponible > 0)

                If tientLaZone Then
                    Dim surplus As Integer = disponible - total
                    Dim totalLisible As Integer = lisible.Values.Sum()
                    Dim reste As Integer = surplus
                    For i = 0 To colonnesVisibles.Length - 1
                        Dim col = colonnesVisibles(i)
                        ' Surplus is shared in proportion to readable width and floored; the
                        ' last column takes what is left so the sum equals disponible.
                        ' Example: surplus 100, widths 120, 150, 130: 30, 37, then 33.
                        Dim supplement As Integer = If(i = colonnesVisibles.Length - 1, reste,
                                                       CInt(Math.Floor(CDbl(surplus) * CDbl(lisible(col)) /
                                                                      Math.Max(1, totalLisible))))
                        ' Lowering the minimum first keeps a minimum from the previous pass
                        ' from blocking a narrower width; the readable width then becomes the
                        ' floor users cannot drag below.
                        col.MinimumWidth = 55
                        col.Width = lisible(col) + supplement
                        col.MinimumWidth = lisible(col)
                        reste -= supplement
                    Next
                Else
                    For Each col In colonnesVisibles
                        col.MinimumWidth = 55
                        col.Width = lisible(col)
                        col.MinimumWidth = lisible(col)
                    Next
                End If

                ' Les deux premières colonnes sont figées seulement quand la grille déborde.
                If FigerIdentite AndAlso Not tientLaZone AndAlso colonnesVisibles.Length >= 3 Then
                    colonnesVisibles(0).Frozen = True
                    colonnesVisibles(1).Frozen = True
                End If

                ' En-tête multi-lignes sans tronquer le nom complet des colonnes métier.
                Dim hauteurEntete As Integer = 48
                Dim police = If(grille.ColumnHeadersDefaultCellStyle.Font, grille.Font)
                For Each col In colonnesVisibles
                    Dim texte = If(col.HeaderText, "")
                    If texte.Length = 0 Then Continue For
                    ' Height 2000 leaves wrapping unbounded; 18 pixels are reserved around the
                    ' text, and the final height stays between 48 and 300.
                    Dim taille = TextRenderer.MeasureText(
                        texte, police, New Size(Math.Max(32, col.Width - 18), 2000),
                        TextFormatFlags.Top Or TextFormatFlags.WordBreak Or TextFormatFlags.NoPadding)
                    hauteurEntete = Math.Max(hauteurEntete, taille.Height + 18)
                Next
                grille.ColumnHeadersHeight = Math.Min(300, hauteurEntete)
            Finally
                grille.ResumeLayout()
            End Try
        End Sub

        Private Function LargeurLisible(col As DataGridViewColumn) As Integer
            ' Checkbox columns get a fixed width whatever their header says.
            If TypeOf col Is DataGridViewCheckBoxColumn Then Return 92
            Dim titre As String = If(col.HeaderText, "").Replace(vbCr, " ").Replace(vbLf, " ").Trim()
            ' Space, hyphen and slash are the split points here; the longest piece plus 30
            ' pixels sets a floor so it fits on one line.
            Dim segments = titre.Split({" "c, "-"c, "/"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim police = If(grille.ColumnHeadersDefaultCellStyle.Font, grille.Font)
            Dim plusLongMot As Integer = If(segments.Length = 0, 0,
                segments.Max(Function(m) TextRenderer.MeasureText(m, police).Width))
            ' Longer titles get a wider base. Example: a 7-character title whose longest word
            ' measures 100 pixels gives max(120, 130) = 130; results stay between 120 and 250.
            Dim parMots As Integer = If(titre.Length >= 35, 174,
                                  If(titre.Length >= 24, 159,
                                     If(titre.Length >= 15, 142, 120)))
            parMots = Math.Max(parMots, plusLongMot + 30)
            Return Math.Min(250, Math.Max(105, parMots))
        End Function
    End Class

End Class
