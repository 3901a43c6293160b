Public Class AvvioTest

    <Fact>
    Public Sub LAvvioConverteUnDatabaseNuovoEUnaSecondaVoltaLoLasciaComE()
        PreparaDatabase()
        Using Risposte As New RisposteMessaggi()
            ConIlProgramma(Sub(Modello) Assert.Equal(10, Modello.tabQuadri.TabCount))
            Dim Schema = Leggi("SELECT name || ': ' || sql FROM sqlite_master ORDER BY name")
            Assert.Equal({"ABACO", "GESTIONALE", "PARCELLAZIONE", "INTERMEDIARIORS"}, Leggi("SELECT name FROM pragma_table_info('AB_AZIENDE')").Skip(30))
            Assert.Contains("TIPO_IMPEGNO", Leggi("SELECT name FROM pragma_table_info('AB_FRONTESPIZIO')"))
            Assert.Contains("ID_ANA", Leggi("SELECT name FROM pragma_table_info('BL')"))
            Assert.Contains("ID_ANA", Leggi("SELECT name FROM pragma_table_info('SE')"))
            Assert.Equal(12, Leggi("SELECT name FROM pragma_table_info('_ANA_CLI_FOR')").Count)
            ' My.Application.Info gives the version of the program that started: here, the test host.
            Dim Versione = Reflection.Assembly.GetEntryAssembly().GetName().Version
            Assert.Equal({Format(Versione.Major, "000") & "|" & Format(Versione.Minor, "000") & "|" & Format(Versione.Revision, "000")}, Leggi("SELECT Major, Minor, Revision FROM _Release"))

            ConIlProgramma(Sub(Modello) Assert.Empty(Modello.cboAziende.Items))
            Assert.Equal(Schema, Leggi("SELECT name || ': ' || sql FROM sqlite_master ORDER BY name"))
            Assert.Single(Leggi("SELECT * FROM _Release"))
            Assert.Empty(Risposte.Messaggi)
        End Using
    End Sub

    <Fact>
    Public Sub UnDatabaseCheNonCeNonSiApreESenzaMessaggi()
        PreparaDatabase()
        With Spesometro2014.My.MySettings.Default
            .DatabaseAbaco &= ".manca"
            .DatabaseMondoAbacoFatturazione &= ".manca"
            .DatabaseMondoAbacoParcellazione &= ".manca"
        End With
        Using Risposte As New RisposteMessaggi()
            Assert.False(ApriDBAbaco())
            Assert.False(ApriDBMondoAbaco())
            Assert.False(ApriDBMondoAbacoParcellazione())
            Assert.Empty(Risposte.Messaggi)
        End Using
    End Sub
End Class
