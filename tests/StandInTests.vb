Imports System.Reflection

''' <summary>
''' The inactivity lock reads the last keyboard or mouse input through user32.dll, which the
''' stand-in in stubs/user32 answers from the X server.
''' </summary>
Public Class StandInTests

    <Fact>
    Public Sub LaDerniereSaisieSuitLeServeurXSurLHorlogeDuProgramme()
        Dim lire = GetType(FenetrePrincipale).GetMethod("GetLastInputInfo", BindingFlags.NonPublic Or BindingFlags.Static)
        Dim typeInfo = GetType(FenetrePrincipale).GetNestedType("DerniereSaisieUtilisateur", BindingFlags.NonPublic)
        ' Same computation as VerifierInactivite: milliseconds since the last input.
        Dim inactiviteMs = Function() As Long
                               Dim args = {Activator.CreateInstance(typeInfo)}
                               Assert.True(CBool(lire.Invoke(Nothing, args)))
                               Return (((Environment.TickCount And &HFFFFFFFFL) - CUInt(typeInfo.GetField("Moment").GetValue(args(0)))) + 4294967296L) Mod 4294967296L
                           End Function
        ' Moving the pointer is an input for the X server.
        Cursor.Position += New Size(1, 1)
        Assert.InRange(inactiviteMs(), 0L, 1000L)
        Threading.Thread.Sleep(1500)
        Assert.InRange(inactiviteMs(), 1500L, 3000L)
    End Sub

End Class
