' Paints a titled bar chart that puts two series side by side, with a legend entry for each series
' that has a name. OnPaint draws the background, title and legend first. It then stops if there
' are no points or the plot area has no height. Otherwise it scales every bar against the largest
' absolute value and shows at most the last 24 points, with labels under the bars. The shown
' setters do not repaint, so a change to Donnees only appears after the control is invalidated.
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Public NotInheritable Class GraphiqueStatistiques
    Inherits Control

    Public Property Titre As String = ""
    Public Property Serie1 As String = ""
    Public Property Serie2 As String = ""
    Public Property Donnees As New List(Of PointStat)

    Public Sub New()
        DoubleBuffered = True
        BackColor = Color.FromArgb(246, 250, 255)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.Clear(BackColor)

        Using police = New Font("Segoe UI", 11, FontStyle.Bold)
            g.DrawString(Titre, police, Brushes.DarkSlateBlue, 13, 8)
        End Using

        Using police = New Font("Segoe UI", 8.2)
            ' The legend starts 290 px from the right edge but never left of x=150: a width of 600
            ' puts it at 310, and a width of 400 puts it at 150.
            Dim zoneLegende = Math.Max(150, Width - 290)
            Using pinceauSerie1 = New SolidBrush(Color.FromArgb(5, 118, 214))
                Using pinceauSerie2 = New SolidBrush(Color.FromArgb(49, 176, 147))
                    If Serie1.Length > 0 Then
                        g.FillRectangle(pinceauSerie1, zoneLegende, 13, 10, 10)
                        g.DrawString(Serie1, police, Brushes.DimGray, zoneLegende + 14, 10)
                    End If

                    If Serie2.Length > 0 Then
                        g.FillRectangle(pinceauSerie2, zoneLegende + 135, 13, 10, 10)
                        g.DrawString(Serie2, police, Brushes.DimGray, zoneLegende + 149, 10)
                    End If
                End Using
            End Using
        End Using

        ' The title and legend are still drawn when there is no data.
        If Donnees Is Nothing OrElse Donnees.Count = 0 Then Exit Sub

        Dim largeur = Math.Max(1, Width - 86)
        Dim depart = 52
        Dim bas = Height - 37
        Dim haut = 68
        ' With a height under 106 px there is no vertical room, so nothing is plotted.
        If bas <= haut Then Exit Sub
        Dim zoneHauteur = bas - haut
        ' The maximum is taken over all points, including ones scrolled out of view, so the scale
        ' does not jump as old points drop off.
        Dim valeurMax = Donnees.Max(Function(p) Math.Max(Math.Abs(p.Valeur1), Math.Abs(p.Valeur2)))
        ' When every value is zero, this keeps the division defined, and all bars get zero height.
        If valeurMax <= 0 Then valeurMax = 1
        Dim visibles = Math.Min(Donnees.Count, 24)
        ' With 30 points, the first 6 are skipped.
        Dim points = Donnees.Skip(Donnees.Count - visibles).ToList()

        Using axe = New Pen(Color.FromArgb(170, 180, 195), 1)
            g.DrawLine(axe, depart, haut, depart, bas)
            g.DrawLine(axe, depart, bas, depart + largeur, bas)
        End Using

        Dim espace = CSng(largeur) / CSng(visibles)
        ' Example: a width of 486 gives largeur 400, and 10 points give espace 40, so each bar is
        ' 14.8 px wide.
        Dim largeurBarre = Math.Min(24.0F, espace * 0.37F)
        For i = 0 To visibles - 1
            Dim p = points(i)
            ' The series-1 bar sits left of the slot centre and the series-2 bar sits right of it,
            ' with 1 px on each side of the centre.
            Dim centre = depart + i * espace + espace / 2
            Dim h1 = CSng(Math.Abs(p.Valeur1) / valeurMax) * zoneHauteur
            Dim h2 = CSng(Math.Abs(p.Valeur2) / valeurMax) * zoneHauteur

            Using pinceauSerie1 = New SolidBrush(Color.FromArgb(5, 118, 214))
                Using pinceauSerie2 = New SolidBrush(Color.FromArgb(49, 176, 147))
                    ' Heights use absolute values, so negative bars also rise from the axis and
                    ' only their red colour marks them.
                    If p.Valeur1 < 0 Then
                        Using pinceauNegatif1 = New SolidBrush(Color.FromArgb(209, 74, 76))
                            g.FillRectangle(pinceauNegatif1, centre - largeurBarre - 1, bas - h1, largeurBarre, h1)
                        End Using
                    Else
                        g.FillRectangle(pinceauSerie1, centre - largeurBarre - 1, bas - h1, largeurBarre, h1)
                    End If
                    If p.Valeur2 < 0 Then
                        Using pinceauNegatif2 = New SolidBrush(Color.FromArgb(209, 74, 76))
                            g.FillRectangle(pinceauNegatif2, centre + 1, bas - h2, largeurBarre, h2)
                        End Using
                    Else
                        g.FillRectangle(pinceauSerie2, centre + 1, bas - h2, largeurBarre, h2)
                    End If
                End Using
            End Using

            ' Above 14 points, only every ceil(n/12)th point is labelled; with 24 points, every
            ' second one gets a label.
            If visibles <= 14 OrElse i Mod CInt(Math.Ceiling(visibles / 12)) = 0 Then
                Using police = New Font("Segoe UI", 7.5)
                    g.DrawString(If(p.Texte.Length > 8, p.Texte.Substring(0, 8), p.Texte), police, Brushes.DimGray, centre - largeurBarre - 3, bas + 5)
                End Using
            End If
        Next
    End Sub

    Public NotInheritable Class PointStat
        Public ReadOnly Property Texte As String
        Public ReadOnly Property Valeur1 As Decimal
        Public ReadOnly Property Valeur2 As Decimal

        Public Sub New(libelle As String, v1 As Decimal, v2 As Decimal)
            Texte = libelle
            Valeur1 = v1
            Valeur2 = v2
        End Sub
    End Class
End Class
