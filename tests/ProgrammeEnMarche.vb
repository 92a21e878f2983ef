Imports System.Threading

''' <summary>
''' Starts the program through its own entry point, Demarrage.Main, on a thread of its own, and
''' lets a test act on the main window through that window's message loop. Boxes the program
''' opens (messages, errors) are listed and closed by the test.
''' </summary>
Public NotInheritable Class ProgrammeEnMarche
    Implements IDisposable

    Public ReadOnly Property Fenetre As FenetrePrincipale
    Private ReadOnly fil As Thread

    Public Sub New()
        fil = New Thread(Sub() Demarrage.Main()) With {.IsBackground = True}
        fil.SetApartmentState(ApartmentState.STA)
        fil.Start()
        _Fenetre = Attendre(Function() Application.OpenForms.OfType(Of FenetrePrincipale)().FirstOrDefault(Function(f) f.Visible))
        ' The start-up check, queued after Shown, has run once it has set the culture, or waits in
        ' its password prompt. Were it still queued, the DoEvents below could open that modal
        ' prompt inside this Invoke, which then never returns, or rebuild the screen under a test.
        Attendre(Function() If(Globalization.CultureInfo.DefaultThreadCurrentCulture IsNot Nothing OrElse Application.OpenForms.Cast(Of Form)().Any(Function(f) f IsNot _Fenetre AndAlso f.Visible), _Fenetre, Nothing))
        Sur(Sub() Application.DoEvents())
    End Sub

    Public Shared Function Attendre(Of T As Class)(condition As Func(Of T), Optional secondes As Integer = 30) As T
        Dim limite = Date.Now.AddSeconds(secondes)
        Do
            Dim resultat = condition()
            If resultat IsNot Nothing Then Return resultat
            If Date.Now > limite Then Throw New TimeoutException()
            Thread.Sleep(100)
        Loop
    End Function

    Public Sub Sur(action As Action)
        Fenetre.Invoke(action)
    End Sub

    ''' <summary>
    ''' Calls one of the main window's private methods on its own thread. A box it opens is
    ''' recorded in Boites and closed, so the call can end.
    ''' </summary>
    Public Function Appeler(methode As String, ParamArray arguments As Object()) As Object
        Dim info = GetType(FenetrePrincipale).GetMethod(methode, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        Dim appel = Fenetre.BeginInvoke(Function() info.Invoke(Fenetre, arguments))
        Do Until appel.AsyncWaitHandle.WaitOne(200)
            Boites.AddRange(FermerBoites())
        Loop
        Return Fenetre.EndInvoke(appel)
    End Function

    Public ReadOnly Property Boites As New List(Of String)

    ''' <summary>Titles and texts (labels, text boxes) of the boxes open beside the main window, which are then closed.</summary>
    Public Function FermerBoites() As List(Of String)
        Dim boites = Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot Fenetre AndAlso f.Visible).ToList()
        Dim textes = boites.Select(Function(f) f.Text & ": " & String.Join(" ", TousLesControles(f).Where(Function(c) TypeOf c Is Label OrElse TypeOf c Is TextBox).Select(Function(l) l.Text))).ToList()
        For Each boite In boites
            boite.Invoke(Sub() boite.Close())
        Next
        Return textes
    End Function

    Public Shared Function TousLesControles(racine As Control) As IEnumerable(Of Control)
        Return racine.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(TousLesControles(c)))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        FermerBoites()
        Sur(Sub() Fenetre.Close())
        fil.Join(10000)
        ' The culture the program set at start-up ends with it, and so does the error handler
        ' its start added: each start in this process adds one more.
        Globalization.CultureInfo.DefaultThreadCurrentCulture = Nothing
        GetType(Application).GetField("ThreadException", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
    End Sub
End Class
