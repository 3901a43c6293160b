' Stand-in for the licence server of the activation web service. It listens on this machine only
' (127.0.0.1) and answers every SOAP call with a fault: no licence is ever issued or confirmed.
Public Module ServizioAttivazioniRifiuta
    Private Const Rifiuto As String = "<?xml version=""1.0"" encoding=""utf-8""?>" &
        "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body><soap:Fault>" &
        "<faultcode>soap:Server</faultcode><faultstring>Richiesta rifiutata: servizio di attivazione non disponibile.</faultstring>" &
        "</soap:Fault></soap:Body></soap:Envelope>"

    ''' <summary>Starts listening on the given prefix (http://127.0.0.1:port/) and refuses each call.</summary>
    Public Function Avvia(ByVal Prefisso As String) As HttpListener
        Dim Ascolto As New HttpListener()
        Ascolto.Prefixes.Add(Prefisso)
        Ascolto.Start()
        Dim Servizio As New Threading.Thread(Sub()
                                                 While Ascolto.IsListening
                                                     Try
                                                         Rifiuta(Ascolto.GetContext())
                                                     Catch ex As Exception
                                                     End Try
                                                 End While
                                             End Sub)
        Servizio.IsBackground = True
        Servizio.Start()
        Return Ascolto
    End Function

    Private Sub Rifiuta(ByVal Contesto As HttpListenerContext)
        Dim Corpo As Byte() = Encoding.UTF8.GetBytes(Rifiuto)
        Contesto.Response.StatusCode = 500
        Contesto.Response.ContentType = "text/xml; charset=utf-8"
        Contesto.Response.ContentLength64 = Corpo.Length
        Contesto.Response.OutputStream.Write(Corpo, 0, Corpo.Length)
        Contesto.Response.Close()
    End Sub

    Sub Main(ByVal Argomenti As String())
        Dim Prefisso As String = If(Argomenti.Length > 0, Argomenti(0), "http://127.0.0.1:8731/")
        Avvia(Prefisso)
        Console.WriteLine("Servizio attivazioni (stand-in) in ascolto su " & Prefisso & ": ogni chiamata è rifiutata.")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
