''' <summary>
''' Runs Spesometro2014 as its user does: databases made from the schema and the stand-ins' SQL
''' files, the start through Sub Main, the forms driven through their own buttons.
''' </summary>
Friend Module Programma

    ''' <summary>Makes the four databases in a new folder and points the program's settings at them.</summary>
    Public Sub PreparaDatabase()
        Dim Cartella = IO.Path.Combine(IO.Path.GetTempPath(), "spesometro-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(Cartella)
        IO.Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory))
        With Spesometro2014.My.MySettings.Default
            .DatabaseSpesometro2014 = Crea(Cartella, "Spesometro2014.db", "Spesometro2014.sql")
            .DatabaseAbaco = Crea(Cartella, "AbacoEnterprise.db", "AbacoEnterprise.sql")
            .DatabaseMondoAbacoFatturazione = Crea(Cartella, "MondoAbacoFatturazione.db", "MondoAbaco.sql", "MondoAbacoFatturazione.sql")
            .DatabaseMondoAbacoParcellazione = Crea(Cartella, "MondoAbacoParcellazione.db", "MondoAbaco.sql", "MondoAbacoParcellazione.sql")
        End With
    End Sub

    Private Function Crea(ByVal Cartella As String, ByVal Nome As String, ByVal ParamArray Script() As String) As String
        Dim Percorso = IO.Path.Combine(Cartella, Nome)
        For Each File In Script
            Esegui(Percorso, IO.File.ReadAllText(IO.Path.Combine(IO.Path.GetDirectoryName(New Uri(GetType(Programma).Assembly.CodeBase).LocalPath), File)))
        Next
        Return Percorso
    End Function

    ''' <summary>Runs a statement on one of the databases.</summary>
    Public Sub Esegui(ByVal Database As String, ByVal Sql As String)
        Using Connessione As New SqliteConnection("Data Source=" & Database), Comando As New SqliteCommand(Sql, Connessione)
            Connessione.Open()
            Comando.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>The rows of a query on Spesometro2014's database, each as "value|value|...".</summary>
    Public Function Leggi(ByVal Sql As String) As List(Of String)
        Dim Righe As New List(Of String)
        Using Connessione As New SqliteConnection("Data Source=" & Spesometro2014.My.MySettings.Default.DatabaseSpesometro2014)
            Connessione.Open()
            Using Comando As New SqliteCommand(Sql, Connessione), Lettore = Comando.ExecuteReader()
                While Lettore.Read()
                    Righe.Add(String.Join("|", Enumerable.Range(0, Lettore.FieldCount).Select(Function(i) Convert.ToString(Lettore.GetValue(i)))))
                End While
            End Using
        End Using
        Return Righe
    End Function

    ''' <summary>Runs Azione once a form of type T shows, within the program's message loop.</summary>
    Public Sub QuandoSiApre(Of T As Form)(ByVal Azione As Action(Of T))
        Dim AlMomentoLibero As EventHandler = Nothing
        AlMomentoLibero = Sub(s, e)
                              Dim Finestra = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(f) f.Visible)
                              If Finestra Is Nothing Then Return
                              RemoveHandler Application.Idle, AlMomentoLibero
                              Azione(Finestra)
                          End Sub
        AddHandler Application.Idle, AlMomentoLibero
    End Sub

    ''' <summary>
    ''' Starts the program through Sub Main, in Italian as its users, runs Azione on frmModello
    ''' once it shows, then closes it; a failure inside Azione fails the test.
    ''' </summary>
    Public Sub ConIlProgramma(ByVal Azione As Action(Of frmModello))
        Dim Errore As Exception = Nothing
        Dim Eseguita As Boolean = False
        Dim Cultura = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("it-IT")
        QuandoSiApre(Of frmModello)(Sub(Modello)
                                       Try
                                           Azione(Modello)
                                       Catch ex As Exception
                                           Errore = ex
                                       End Try
                                       Eseguita = True
                                       Modello.Close()
                                   End Sub)
        Try
            basModulo.Main()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = Cultura
        End Try
        If Errore IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(Errore).Throw()
        Assert.True(Eseguita, "frmModello non si è aperto")
    End Sub

    ''' <summary>
    ''' Imports every company the three sources list, through frmImportAziendaAbaco; gives the
    ''' rows that it listed. A failure of the import closes the form and fails the test.
    ''' </summary>
    Public Function ImportaAziende(ByVal Modello As frmModello) As List(Of String)
        Dim Elenco As List(Of String) = Nothing
        Dim Errore As Exception = Nothing
        QuandoSiApre(Of frmImportAziendaAbaco)(Sub(Importazione)
                                                   Elenco = Righe(Importazione.rptcListaAziende)
                                                   For Each Riga As DataGridViewRow In Importazione.rptcListaAziende.Rows
                                                       Riga.Cells(0).Value = True
                                                   Next
                                                   Try
                                                       Importazione.cmdCreaNuova.PerformClick()
                                                   Catch ex As Exception
                                                       Errore = ex
                                                       Importazione.Close()
                                                   End Try
                                               End Sub)
        Modello.cmdImportaAziende.PerformClick()
        If Errore IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(Errore).Throw()
        Return Elenco
    End Function

    ''' <summary>Picks the company whose name starts with Azienda, the data type, and imports.</summary>
    Public Sub Importa(ByVal Modello As frmModello, ByVal Azienda As String, ByVal TipoDati As String)
        Modello.cboAziende.SelectedItem = Modello.cboAziende.Items.Cast(Of Object).First(Function(a) a.ToString().StartsWith(Azienda))
        Modello.cboTipoDati.SelectedItem = Modello.cboTipoDati.Items.Cast(Of Object).First(Function(t) t.ToString().StartsWith(TipoDati & " "))
        Modello.cmdImporta.PerformClick()
    End Sub

    ''' <summary>The grid's rows, each as its values from column 1 on joined by "|".</summary>
    Public Function Righe(ByVal Griglia As Janus.Windows.GridEX.GridEX) As List(Of String)
        Return Griglia.Rows.Cast(Of DataGridViewRow).Select(Function(r) String.Join("|", r.Cells.Cast(Of DataGridViewCell).Skip(1).Select(Function(c) Convert.ToString(c.Value)))).ToList()
    End Function

    ''' <summary>The totals shown under the grid.</summary>
    Public Function Totali(ByVal Griglia As Janus.Windows.GridEX.GridEX) As String
        Return Griglia.Parent.Controls("lbl" & Mid(Griglia.Name, 5)).Text
    End Function
End Module
