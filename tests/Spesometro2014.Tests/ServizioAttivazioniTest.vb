''' <summary>
''' Checks that all six asynchronous operations of the ServizioAttivazioni client complete with a
''' SoapException when the server rejects every request. The completion handlers run off the test
''' thread. Each one records its event arguments, plus a deferred read of Result, into concurrent
''' dictionaries keyed by operation name. The test thread polls for up to 30 seconds until all six
''' have arrived, then checks each error and that reading Result rethrows it.
''' </summary>
Public Class ServizioAttivazioniTest
    ''' <summary>
    ''' Its Count reaching 6 is the signal that every operation has completed; a repeated key would
    ''' overwrite the earlier entry rather than add to the count.
    ''' </summary>
    Private ReadOnly Arrivati As New Concurrent.ConcurrentDictionary(Of String, System.ComponentModel.AsyncCompletedEventArgs)
    ''' <summary>
    ''' Reading e.Result is deferred in a Func so the test can later assert that the read itself
    ''' throws.
    ''' </summary>
    Private ReadOnly Risultati As New Concurrent.ConcurrentDictionary(Of String, Func(Of Object))

    Private Sub Registra(ByVal Operazione As String, ByVal Esito As System.ComponentModel.AsyncCompletedEventArgs, ByVal Result As Func(Of Object))
        ' Risultati is written before Arrivati, so once an operation is counted as arrived its
        ' Result accessor is already present.
        Risultati(Operazione) = Result
        Arrivati(Operazione) = Esito
    End Sub

    <Fact>
    Public Sub OgniOperazioneArrivaConErroreDalServerDiLicenzeCheRifiuta()
        ' The listener refuses every request on this local port, and closing it in Finally frees
        ' the port even when an assertion fails.
        Dim Ascolto = ServizioAttivazioniStandIn.ServizioAttivazioniRifiuta.Avvia("http://127.0.0.1:8731/")
        Try
            ' The test host reads no configuration file of the tests, so the address is set here.
            Dim Servizio As New ServizioAttivazioni With {.Url = "http://127.0.0.1:8731/ServizioAttivazioni.asmx"}
            AddHandler Servizio.CodiceAttivazioneCompleted, Sub(s, e) Registra("CodiceAttivazione", e, Function() e.Result)
            AddHandler Servizio.AttivaLicenzaCompleted, Sub(s, e) Registra("AttivaLicenza", e, Function() e.Result)
            AddHandler Servizio.VerificaLicenzaCompleted, Sub(s, e) Registra("VerificaLicenza", e, Function() e.Result)
            AddHandler Servizio.PubblicaGUIDClienteCompleted, Sub(s, e) Registra("PubblicaGUIDCliente", e, Function() e.Result)
            AddHandler Servizio.DisattivazioneLicenzaCompleted, Sub(s, e) Registra("DisattivazioneLicenza", e, Function() e.Result)
            AddHandler Servizio.RestituisciDatasetCompleted, Sub(s, e) Registra("RestituisciDataset", e, Function() e.Result)

            ' Calls outstanding together need each its own userState.
            Servizio.CodiceAttivazioneAsync("1F8BFBFF000206C2", 1)
            Servizio.AttivaLicenzaAsync("1F8BFBFF000206C2", "0000-0000", 2)
            Servizio.VerificaLicenzaAsync("1F8BFBFF000206C2", "ABCDEF", 3)
            Servizio.PubblicaGUIDClienteAsync(Guid.Empty.ToString(), 4)
            Servizio.DisattivazioneLicenzaAsync("1F8BFBFF000206C2", "ABCDEF", 5)
            Servizio.RestituisciDatasetAsync(Guid.Empty.ToString(), 6)

            ' Polling every 50 ms bounds the wait, so a handler that never fires makes the test
            ' fail instead of hang.
            Dim Limite = Now.AddSeconds(30)
            While Arrivati.Count < 6 AndAlso Now < Limite
                Threading.Thread.Sleep(50)
            End While

            ' A count below 6 means at least one completion did not arrive within 30 seconds.
            Assert.Equal(6, Arrivati.Count)
            For Each Operazione In Arrivati.Keys
                Dim Errore = Assert.IsAssignableFrom(Of Web.Services.Protocols.SoapException)(Arrivati(Operazione).Error)
                Assert.Contains("rifiutata", Errore.Message)
                ' The Result getter wraps the operation's error in a TargetInvocationException,
                ' and Assert.Same checks that the inner exception is the very same instance as
                ' Error.
                Dim Eccezione = Assert.Throws(Of Reflection.TargetInvocationException)(Function() Risultati(Operazione)())
                Assert.Same(Errore, Eccezione.InnerException)
            Next
        Finally
            Ascolto.Close()
        End Try
    End Sub

End Class
