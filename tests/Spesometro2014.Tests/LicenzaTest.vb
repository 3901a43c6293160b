''' <summary>
''' Tests Licenza through its own members: the license checks with an empty or a wrong key, the
''' fallback machine code, saving and rereading the license number and GUID, and reading the
''' activation date. The tests change state that outlives them, namely the program's saved settings
''' under "Spesometro2014" and the thread culture. The culture is put back in a Finally block.
''' </summary>
Public Class LicenzaTest

    <Fact>
    Public Sub SenzaNumeroDiLicenzaNonCeLicenza()
        ' mLicenza starts True, so the False asserted afterwards shows that ControlloLicenza
        ' resets the flag when the key is empty rather than keeping its preset value.
        Dim Licenza As New Licenza With {.mLicenza = True, .NLicenza = ""}
        Licenza.ControlloLicenza()
        Assert.False(Licenza.RestuiscimLicenza())
        Assert.False(Licenza.RestuisciM15GG())
        Assert.False(Licenza.RestuisciMultiAzienda())
        Assert.False(Licenza.VerificaNumeroLicenza())
    End Sub

    <Fact>
    Public Sub UnNumeroDiLicenzaSbagliatoERifiutatoConIlSuoMessaggio()
        Dim Licenza As New Licenza With {.NLicenza = "ABCDEF0123"}
        ' Clicking "OK" on the error box lets ControlloLicenza return, and the box's "title: text"
        ' is captured for the assertion below.
        Using Risposte As New RisposteMessaggi("OK")
            Licenza.ControlloLicenza()
            Assert.Equal({"Controllo Licenza: Chiave di attivazione licenza non valido. Contattare l'assistenza!"}, Risposte.Messaggi)
        End Using
        Assert.False(Licenza.RestuiscimLicenza())
        Assert.Equal("", Licenza.mDataAttivazione)
        Assert.False(Licenza.VerificaNumeroLicenza())
    End Sub

    <Fact>
    Public Sub SenzaProcessoreIlCodiceMacchinaEQuelloPredefinito()
        ' Clearing the remembered flag makes the first call take the detection path instead of the
        ' stored fallback.
        Interaction.SaveSetting("Spesometro2014", "Costanti", "CodiceMacchinaNullo", "")
        Dim Licenza As New Licenza
        Assert.Equal("1F8BFBFF000206C2", Licenza.CodiceMacchinaRilevato())
        ' The fallback is remembered, and the next call takes it without asking WMI.
        Assert.Equal("SI", Interaction.GetSetting("Spesometro2014", "Costanti", "CodiceMacchinaNullo", ""))
        Assert.Equal("1F8BFBFF000206C2", Licenza.CodiceMacchinaRilevato())
    End Sub

    <Fact>
    Public Sub NumeroDiLicenzaEGUIDSalvatiSiRileggono()
        Dim Licenza As New Licenza With {.NLicenza = "00FF00FF00FF", .GUID = "5d1c4f0e-7b1a-4d0e-9a55-0c3e2f6b7a10"}
        Licenza.SalvaLicenza()
        Licenza.SalvaGUID()
        ' A fresh instance proves the values are read back from the saved settings, not from the
        ' first object's fields.
        Dim Riletta As New Licenza
        Assert.Equal("00FF00FF00FF", Riletta.RecuperaLicenza())
        Assert.Equal("5d1c4f0e-7b1a-4d0e-9a55-0c3e2f6b7a10", Riletta.RecuperaGUID())
        ' RecuperaGUID also fills the GUID field, not only its return value.
        Assert.Equal("5d1c4f0e-7b1a-4d0e-9a55-0c3e2f6b7a10", Riletta.GUID)
    End Sub

    <Fact>
    Public Sub LaDataDiAttivazioneSiLeggeGGMMAAAAOppureEOggi()
        ' Its users' dates are Italian: day/month/year.
        Dim Cultura = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("it-IT")
        Try
            ' The value is read as ddMMyyyy, so "15032013" becomes 15 March 2013, shown as
            ' "15/03/2013".
            Dim Licenza As New Licenza With {.mDataAttivazione = "15032013"}
            Assert.Equal("15/03/2013", Licenza.RestituiscimDataAttivazione())
            Licenza.mDataAttivazione = ""
            Assert.Equal(Today, CDate(Licenza.RestituiscimDataAttivazione()).Date)
            ' Day 99 and month 99 form no valid date, so the result falls back to today, as with
            ' the empty string.
            Licenza.mDataAttivazione = "99999999"
            Assert.Equal(Today, CDate(Licenza.RestituiscimDataAttivazione()).Date)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = Cultura
        End Try
    End Sub

End Class
