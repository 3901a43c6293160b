''' <summary>
''' What every part of the program shares: the databases, the current company, the row buffer of
''' the imports, the common messages and the start.
''' </summary>
Module basModulo
    ' Spesometro2014's own database and the three databases the imports read.
    Public Base As New ADODB.Connection
    Public BaseAbaco As New ADODB.Connection
    Public BaseMondoAbacoFatturazione As New ADODB.Connection
    Public BaseMondoAbacoParcellazione As New ADODB.Connection

    ' The values of the grid row being built by an import, from index 1 on.
    Public Dato(26) As String
    ' The current company's code in its source database (Aziende.CodiceAz in Abaco Enterprise,
    ' AZIENDE.CodiceAna in Mondo Abaco). "" makes SalvaAB_AZIENDE write a new company.
    Public CodAnaAzienda As String = ""
    ' True while an import is adding rows to the grids.
    Public InsRigoDaImportazione As Boolean

    Private Const Provider As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source="

    ''' <summary>The start: opens the program's database, converts it and shows the model.</summary>
    Public Sub Main()
        Application.EnableVisualStyles()
        If Not ApriDB(Base, My.Settings.DatabaseSpesometro2014) Then
            MsgBox("Impossibile aprire il database " & My.Settings.DatabaseSpesometro2014, MsgBoxStyle.Critical, "Spesometro 2014")
            Exit Sub
        End If
        Conversioni()
        Application.Run(frmModello)
        Base.Close()
    End Sub

    Public Function ApriDBAbaco() As Boolean
        Return ApriDB(BaseAbaco, My.Settings.DatabaseAbaco)
    End Function

    Public Function ApriDBMondoAbaco() As Boolean
        Return ApriDB(BaseMondoAbacoFatturazione, My.Settings.DatabaseMondoAbacoFatturazione)
    End Function

    Public Function ApriDBMondoAbacoParcellazione() As Boolean
        Return ApriDB(BaseMondoAbacoParcellazione, My.Settings.DatabaseMondoAbacoParcellazione)
    End Function

    ' A database that does not open gives False, with no message.
    Private Function ApriDB(ByVal Connessione As ADODB.Connection, ByVal Percorso As String) As Boolean
        Try
            Connessione.Open(Provider & Percorso)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>Reports the current error with the procedure's name; the caller then carries on.</summary>
    Public Sub GestioneERRORE(ByVal Procedura As String)
        MsgBox("Errore " & Err.Number & ": " & Err.Description, MsgBoxStyle.Critical, Procedura)
    End Sub

    ''' <summary>The closing notice after an import.</summary>
    Public Sub Messaggio()
        MsgBox("Controllare i dati importati nei quadri prima di generare la comunicazione.", MsgBoxStyle.Information, "Spesometro 2014")
    End Sub

    ''' <summary>Opens the file with the program the system has for it (on Unix, the desktop's opener xdg-open).</summary>
    Public Sub ApriLink(ByVal Percorso As String)
        Try
            If Environment.OSVersion.Platform = PlatformID.Unix Then
                Process.Start("xdg-open", """" & Percorso.Replace("\", "/") & """")
            Else
                Process.Start(New ProcessStartInfo(Percorso) With {.UseShellExecute = True})
            End If
        Catch
            GestioneERRORE("ApriLink")
        End Try
    End Sub

    Public Function DaBooleanAX(ByVal Valore As Object) As String
        Return If(Valore = True, "X", "")
    End Function

    ''' <summary>
    ''' Writes a company into AB_AZIENDE, after the frontispiece's fields: the company, the person
    ''' it may be, its legal representative, its source database and its code there. A new row while
    ''' CodAnaAzienda is "", else the row of that code.
    ''' </summary>
    Public Sub SalvaAB_AZIENDE(ByVal CodiceFiscale As Object, ByVal PartitaIVA As Object, ByVal CodiceAttivita As Object, ByVal Email As Object, ByVal Telefono As Object, ByVal Fax As Object,
                               ByVal PersonaFisica As Boolean, ByVal Nome As Object, ByVal Cognome As Object, ByVal Sesso As Object, ByVal DataNascita As Object, ByVal ComuneNascita As Object, ByVal ProvinciaNascita As Object,
                               ByVal Denominazione As Object, ByVal RLCodiceFiscale As Object, ByVal RLCodiceCarica As Object, ByVal RLDataInizioProcedura As Object, ByVal RLDataFineProcedura As Object,
                               ByVal RLProceduraNonConclusa As Object, ByVal RLCodiceFiscaleSocieta As Object, ByVal RLCognome As Object, ByVal RLNome As Object, ByVal RLSesso As Object, ByVal RLDataNascita As Object,
                               ByVal RLComuneNascita As Object, ByVal RLProvinciaNascita As Object, ByVal RLStatoFederato As Object, ByVal RLStatoEsteroResidenza As Object,
                               ByVal Abaco As Boolean, ByVal CodiceAbaco As Object, ByVal Gestionale As Boolean, ByVal Parcellazione As Boolean)
        On Error GoTo errore
        Dim rs As New ADODB.Recordset
        rs.Open("AB_AZIENDE", Base, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)
        Do Until rs.EOF OrElse CodAnaAzienda = ""
            If rs.Fields("CODICE_ABACO").Value & "" = CodAnaAzienda Then Exit Do
            rs.MoveNext()
        Loop
        If rs.EOF OrElse CodAnaAzienda = "" Then rs.AddNew()
        rs.Fields("CODICE_FISCALE").Value = CodiceFiscale
        rs.Fields("PARTITA_IVA").Value = PartitaIVA
        rs.Fields("CODICE_ATTIVITA").Value = CodiceAttivita
        rs.Fields("EMAIL").Value = Email
        rs.Fields("TELEFONO").Value = Telefono
        rs.Fields("FAX").Value = Fax
        rs.Fields("PERSONA_FISICA").Value = PersonaFisica
        rs.Fields("NOME").Value = Nome
        rs.Fields("COGNOME").Value = Cognome
        rs.Fields("SESSO").Value = Sesso
        rs.Fields("DATA_NASCITA").Value = DataNascita
        rs.Fields("COMUNE_NASCITA").Value = ComuneNascita
        rs.Fields("PROVINCIA_NASCITA").Value = ProvinciaNascita
        rs.Fields("DENOMINAZIONE").Value = Denominazione
        rs.Fields("RL_CODICE_FISCALE").Value = RLCodiceFiscale
        rs.Fields("RL_CODICE_CARICA").Value = RLCodiceCarica
        rs.Fields("RL_DATA_INIZIO_PROCEDURA").Value = RLDataInizioProcedura
        rs.Fields("RL_DATA_FINE_PROCEDURA").Value = RLDataFineProcedura
        rs.Fields("RL_PROCEDURA_NON_CONCLUSA").Value = RLProceduraNonConclusa
        rs.Fields("RL_CODICE_FISCALE_SOCIETA").Value = RLCodiceFiscaleSocieta
        rs.Fields("RL_COGNOME").Value = RLCognome
        rs.Fields("RL_NOME").Value = RLNome
        rs.Fields("RL_SESSO").Value = RLSesso
        rs.Fields("RL_DATA_NASCITA").Value = RLDataNascita
        rs.Fields("RL_COMUNE_NASCITA").Value = RLComuneNascita
        rs.Fields("RL_PROVINCIA_NASCITA").Value = RLProvinciaNascita
        rs.Fields("RL_STATO_FEDERATO").Value = RLStatoFederato
        rs.Fields("RL_STATO_ESTERO_RESIDENZA").Value = RLStatoEsteroResidenza
        rs.Fields("ABACO").Value = Abaco
        rs.Fields("CODICE_ABACO").Value = CodiceAbaco
        rs.Fields("GESTIONALE").Value = Gestionale
        rs.Fields("PARCELLAZIONE").Value = Parcellazione
        rs.Update()
        rs.Close()
        Exit Sub
errore:
        GestioneERRORE("SalvaAB_AZIENDE")
        Resume Next
    End Sub

    ''' <summary>The grid row whose column ColonnaPIVA holds PIVA or whose ColonnaCF holds CF; Nothing if none.</summary>
    Public Function CercaCFPIVAInItem(ByVal Griglia As Janus.Windows.GridEX.GridEX, ByVal ColonnaPIVA As Integer, ByVal PIVA As String, ByVal ColonnaCF As Integer, ByVal CF As String) As Janus.Windows.GridEX.GridEXRow
        For i = 0 To Griglia.RowCount - 1
            Griglia.Row = i
            Dim Riga As Janus.Windows.GridEX.GridEXRow = Griglia.SelectedItems(0).GetRow
            If (PIVA <> "" AndAlso Riga.Cells(ColonnaPIVA).Value & "" = PIVA) OrElse (CF <> "" AndAlso Riga.Cells(ColonnaCF).Value & "" = CF) Then Return Riga
        Next
        Return Nothing
    End Function

    ''' <summary>The grid row whose column Colonna holds RagioneSociale; Nothing if none.</summary>
    Public Function CercaRAGSOCInItem(ByVal Griglia As Janus.Windows.GridEX.GridEX, ByVal Colonna As Integer, ByVal RagioneSociale As String) As Janus.Windows.GridEX.GridEXRow
        For i = 0 To Griglia.RowCount - 1
            Griglia.Row = i
            Dim Riga As Janus.Windows.GridEX.GridEXRow = Griglia.SelectedItems(0).GetRow
            If Riga.Cells(Colonna).Value & "" = RagioneSociale Then Return Riga
        Next
        Return Nothing
    End Function
End Module
