' Wires the panel's events: resizing either group table or its warning panel re-runs
' AgencementActions.Ajuster, and a bound button runs its action and reports any exception in a
' message box, in English when anglais is set.
Option Strict Off
Partial Public NotInheritable Class PanneauFactures
    Inherits UserControl

    Private taxesGroupe, facturesGroupe As TableLayoutPanel, avertissementFiscauxGroupe, avertissementFacturesGroupe As FlowLayoutPanel

    ''' <summary>
    ''' The four group fields must be set before this runs, since AddHandler on a field that is
    ''' Nothing throws.
    ''' </summary>
    Private Sub AgrandirTablesGroupe()
        For i As Integer = 0 To 1
            ' Declared inside the loop, table and avertissement are new on each pass, so each handler
            ' keeps its own pair.
            Dim table = If(i = 0, taxesGroupe, facturesGroupe)
            Dim avertissement = If(i = 0, avertissementFiscauxGroupe, avertissementFacturesGroupe)
            AddHandler avertissement.Resize, Sub(sender, args) AgencementActions.Ajuster(avertissement, table, 0, 73)
            ' Both tables adjust the same commandes control, so whichever table resized last sets
            ' its layout.
            AddHandler table.Resize, Sub(sender, args) AgencementActions.Ajuster(commandes, table, 1, 66)
        Next
    End Sub

    Private Sub LierAction(bouton As Button, action As Action)
        ' Each call adds another handler, so binding one button twice runs the action twice per
        ' click.
        AddHandler bouton.Click, Sub(sender, args)
                                     Try
                                         action()
                                     Catch ex As Exception
                                         ' Only the exception message is shown, translated to
                                         ' English when anglais is True.
                                         MessageBox.Show(If(anglais, traducteur.T(ex.Message, "en"), ex.Message), L("Opération impossible", "Action unavailable"), MessageBoxButtons.OK, MessageBoxIcon.Stop)
                                     End Try
                                 End Sub
    End Sub

End Class
