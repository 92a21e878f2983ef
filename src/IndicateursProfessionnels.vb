''' <summary>
''' Builds a one-row, four-column band of indicator cards. Each card is a single-column, two-row
''' grid with a title label above a number label, so the band has the shape that
''' ApparenceIndicateursAccueil.EstBandeauIndicateurs accepts. The constructor throws unless it gets
''' exactly four titles and fills the lists cartes and nombres in column order, so index 0 to 3
''' always refers to the same card. MettreAJour ignores any call without exactly four values, shows
''' "—" for a Nothing entry and copies the text to the accessible description and tooltip.
''' SignalerAttention switches a card between its alert and normal colours, and Installer fixes the
''' host row at 166 pixels.
''' </summary>
Public NotInheritable Class IndicateursProfessionnels
    Inherits TableLayoutPanel

    Private ReadOnly cartes As New List(Of TableLayoutPanel)()
    Private ReadOnly nombres As New List(Of Label)()
    Private ReadOnly infobulles As New ToolTip()

    ''' <summary>
    ''' Construit la bande d'indicateurs sans imposer ses coordonnées au parent.
    ''' </summary>
    Public Sub New(intitules As String())
        If intitules Is Nothing OrElse intitules.Length <> 4 Then
            Throw New ArgumentException("Quatre titres d'indicateurs sont requis.", NameOf(intitules))
        End If

        Dock = DockStyle.Fill
        BackColor = Color.White
        Padding = New Padding(0, 0, 0, 8)
        CellBorderStyle = TableLayoutPanelCellBorderStyle.None
        AutoScroll = False
        GrowStyle = TableLayoutPanelGrowStyle.FixedSize

        ColumnCount = 4
        RowCount = 1
        RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        For i = 0 To 3
            ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25))

            Dim carte As New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 1,
                .RowCount = 2,
                .BackColor = Color.FromArgb(239, 246, 254),
                .Padding = New Padding(12, 6, 9, 6),
                .Margin = New Padding(3, 2, 8, 3)
            }
            carte.RowStyles.Add(New RowStyle(SizeType.Percent, 48))
            carte.RowStyles.Add(New RowStyle(SizeType.Percent, 52))

            Dim titre As New Label() With {
                .Text = intitules(i),
                .AccessibleDescription = intitules(i),
                .Dock = DockStyle.Fill,
                .AutoEllipsis = False,
                .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold),
                .ForeColor = Color.FromArgb(22, 72, 128),
                .TextAlign = ContentAlignment.MiddleLeft
            }

            Dim valeur As New Label() With {
                .Text = "0",
                .Dock = DockStyle.Fill,
                .AutoEllipsis = False,
                .Font = New Font("Segoe UI", 16.0F, FontStyle.Bold),
                .ForeColor = Color.FromArgb(7, 7, 182),
                .TextAlign = ContentAlignment.MiddleLeft
            }

            carte.Controls.Add(titre, 0, 0)
            carte.Controls.Add(valeur, 0, 1)
            Controls.Add(carte, i, 0)
            cartes.Add(carte)
            nombres.Add(valeur)
            infobulles.SetToolTip(titre, intitules(i))
            infobulles.SetToolTip(valeur, "0")
        Next
    End Sub

    ''' <summary>
    ''' Installe la bande dans la ligne désignée du tableau d'accueil.
    ''' </summary>
    Public Sub Installer(parent As TableLayoutPanel, indexLigne As Integer)
        parent.Controls.Add(Me, 0, indexLigne)
        If indexLigne >= 0 AndAlso indexLigne < parent.RowStyles.Count Then
            parent.RowStyles(indexLigne).SizeType = SizeType.Absolute
            parent.RowStyles(indexLigne).Height = 166
        End If
    End Sub

    Public Sub MettreAJour(ParamArray valeurs As String())
        If valeurs Is Nothing OrElse valeurs.Length <> 4 Then Return
        For i = 0 To 3
            nombres(i).Text = If(valeurs(i), "—")
            nombres(i).AccessibleDescription = nombres(i).Text
            infobulles.SetToolTip(nombres(i), nombres(i).Text)
        Next
    End Sub

    Public Sub SignalerAttention(index As Integer, attention As Boolean)
        If index >= 0 AndAlso index < nombres.Count Then
            nombres(index).ForeColor = If(attention, Color.FromArgb(165, 61, 40), Color.FromArgb(7, 7, 182))
            cartes(index).BackColor = If(attention, Color.FromArgb(255, 246, 239), Color.FromArgb(239, 246, 254))
        End If
    End Sub
End Class
