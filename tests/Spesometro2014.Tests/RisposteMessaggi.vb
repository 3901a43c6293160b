' The tests share the program's connections and message boxes: they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Answers the program's modal message boxes while a test runs, as a user would: it clicks the
''' button named by Risposta where the box has it, else the first one, and keeps "title: text" of
''' each box in Messaggi.
''' </summary>
Friend NotInheritable Class RisposteMessaggi
    Implements IDisposable

    Public ReadOnly Messaggi As New List(Of String)
    Private ReadOnly Orologio As New Timer With {.Interval = 50}
    Private ReadOnly Risposta As String

    Public Sub New(Optional ByVal Risposta As String = "No")
        Me.Risposta = Risposta
        AddHandler Orologio.Tick, AddressOf Rispondi
        Orologio.Start()
    End Sub

    Private Sub Rispondi(ByVal sender As Object, ByVal e As EventArgs)
        For Each Finestra As Form In Application.OpenForms.Cast(Of Form).ToList()
            If Finestra.GetType().Name = "MessageBoxForm" AndAlso Finestra.Visible Then
                Messaggi.Add(Finestra.Text & ": " & Finestra.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Finestra))
                Dim Pulsanti = Finestra.Controls.OfType(Of Button)().ToList()
                Dim Scelto = If(Pulsanti.FirstOrDefault(Function(b) b.Text = Risposta), Pulsanti.First())
                Scelto.PerformClick()
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Orologio.Dispose()
    End Sub
End Class
