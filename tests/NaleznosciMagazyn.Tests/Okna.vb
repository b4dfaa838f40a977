''' <summary>
''' Answers the modal windows that a test's call opens: a Windows Forms timer made on the test's
''' thread fires inside the modal loop, notes each window's text and hands the window to Obsluz.
''' </summary>
Public Class Okna
    Implements IDisposable

    Public ReadOnly Teksty As New List(Of String)
    ''' <summary>What to do with a window: close a message box with a result, click in a dialog.</summary>
    Public Obsluz As Action(Of Form)
    Private ReadOnly Zegar As New Timer With {.Interval = 150}
    Private ReadOnly Obsluzone As New HashSet(Of Form)

    Public Sub New(Optional Obsluga As Action(Of Form) = Nothing)
        Obsluz = If(Obsluga, Sub(okno) Zamknij(okno, DialogResult.OK))
        AddHandler Zegar.Tick, AddressOf Tyk
        Zegar.Start()
    End Sub

    Public Shared Function Tekst(Okno As Form) As String
        Dim pole = Okno.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        If pole IsNot Nothing Then Return CStr(pole.GetValue(Okno))
        Return Okno.Text & " " & String.Join(" ", Kontrolki(Okno).Select(Function(k) k.Text))
    End Function

    Public Shared Function Kontrolki(Rodzic As Control) As IEnumerable(Of Control)
        Return Rodzic.Controls.Cast(Of Control).SelectMany(Function(k) {k}.Concat(Kontrolki(k)))
    End Function

    Public Shared Sub Zamknij(Okno As Form, Wynik As DialogResult)
        Okno.DialogResult = Wynik
    End Sub

    Public Shared Sub Kliknij(Okno As Form, Nazwa As String)
        Kontrolki(Okno).OfType(Of Button).First(Function(b) b.Name = Nazwa OrElse b.Text.Replace("&", "") = Nazwa).PerformClick()
    End Sub

    Public Shared Sub Wpisz(Okno As Form, Nazwa As String, Wartosc As String)
        Kontrolki(Okno).First(Function(k) k.Name = Nazwa).Text = Wartosc
    End Sub

    Private Sub Tyk(sender As Object, e As EventArgs)
        For Each okno As Form In Application.OpenForms.Cast(Of Form).ToList()
            If okno.Visible AndAlso okno.Modal AndAlso Obsluzone.Add(okno) Then
                Teksty.Add(Tekst(okno))
                okno.BeginInvoke(Sub() Obsluz(okno))
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Zegar.Dispose()
    End Sub

End Class
