''' <summary>
''' The anomaly file of an import, answered "Yes", goes to the desktop's opener: a recording
''' xdg-open put first on PATH stands in for it.
''' </summary>
Public Class ApriLinkTest

    <Fact>
    Public Sub IlFileDelleAnomalieVaAllApritoreDelDesktop()
        PreparaDatabase()
        Dim Cartella = IO.Path.GetDirectoryName(Spesometro2014.My.MySettings.Default.DatabaseSpesometro2014)
        Dim Registro = IO.Path.Combine(Cartella, "aperto.txt")
        Dim Apritore = IO.Path.Combine(Cartella, "xdg-open")
        IO.File.WriteAllText(Apritore, "#!/bin/sh" & vbLf & "echo ""$@"" > '" & Registro & "'" & vbLf)
        Process.Start("chmod", "+x """ & Apritore & """").WaitForExit()
        Dim Percorsi = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", Cartella & ":" & Percorsi)
        Try
            Using Risposte As New RisposteMessaggi("Yes")
                ConIlProgramma(Sub(Modello)
                                   ImportaAziende(Modello)
                                   Importa(Modello, "ROSSI", "A")
                               End Sub)
                Assert.DoesNotContain(Risposte.Messaggi, Function(m) m.StartsWith("ApriLink"))
            End Using
        Finally
            Environment.SetEnvironmentVariable("PATH", Percorsi)
        End Try
        Assert.True(Threading.SpinWait.SpinUntil(Function() IO.File.Exists(Registro), 5000), "xdg-open non è stato chiamato")
        Assert.Equal(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), "abacospesometro2014.txt"), IO.File.ReadAllText(Registro).TrimEnd())
    End Sub

End Class
