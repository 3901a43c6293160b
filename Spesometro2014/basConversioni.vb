''' <summary>
''' Brings an existing database schema up to what the application expects, then records the running
''' application's version in the _Release table. Conversioni is the entry point: it reads the stored
''' release, runs Conversione, and stamps the new release. Conversione adds missing columns and
''' fills their NULLs with defaults, resizes text columns in BL, FN, SE, TU, FE and NE, creates
''' _ANA_CLI_FOR, and adds ID_ANA to BL and SE. Each step first probes the schema with the helper
''' functions, so running the whole pass again changes nothing already converted. All work goes
''' through the shared connection Base, which several steps close and reopen.
''' </summary>
Module basConversioni
    ''' <summary>
    ''' Application version as nine digits, three per part, e.g. 2.1.7 gives "002001007".
    ''' </summary>
    Private VersioneCheConverte As String
    ''' <summary>
    ''' Stored database release in the same nine-digit form; stays "001000000" when _Release has no
    ''' usable row.
    ''' </summary>
    Private VersioneDatabase As String
    Private Fase As String = ""
    Public Function Conversioni() As Boolean
        ' Any error jumps to ERR_Conversioni, which reports it and resumes at the statement after
        ' the failing one, so one failure does not stop the later steps.
        On Error GoTo ERR_Conversioni
        Dim rs As New ADODB.Recordset
        Dim Risposta As Boolean
        VersioneCheConverte = Format(My.Application.Info.Version.Major, "000") & Format(My.Application.Info.Version.Minor, "000") & Format(My.Application.Info.Version.Revision, "000")
        VersioneDatabase = "001000000"

        ' Only the first row of _Release is read; each of the three parts must be non-null and
        ' numeric, or the default release is kept.
        rs.Open("SELECT * FROM _Release", Base, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        If Not rs.EOF Then
            If Not IsDBNull(rs.Fields("Major").Value) Then
                If IsNumeric(rs.Fields("Major").Value) Then
                    If Not IsDBNull(rs.Fields("Minor").Value) Then
                        If IsNumeric(rs.Fields("Minor").Value) Then
                            If Not IsDBNull(rs.Fields("Revision").Value) Then
                                If IsNumeric(rs.Fields("Revision").Value) Then
                                    ' Example: Major 1, Minor 2, Revision 15 give "001002015".
                                    VersioneDatabase = Format(CInt(rs.Fields("Major").Value), "000") & Format(CInt(rs.Fields("Minor").Value), "000") & Format(CInt(rs.Fields("Revision").Value), "000")
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        rs.Close()

        ' Runs on every call, whatever the stored release is, relying on the existence and size
        ' checks inside Conversione to skip work already done.
        Conversione()

        Risposta = True

        If Risposta Then
            ' The release is written only after the schema steps; an empty table gets a new row,
            ' otherwise the first row is overwritten.
            rs.Open("SELECT * FROM _Release", Base, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            If rs.EOF Then
                rs.AddNew()
            End If
            rs.Fields("Major").Value = Format(My.Application.Info.Version.Major, "000")
            rs.Fields("Minor").Value = Format(My.Application.Info.Version.Minor, "000")
            rs.Fields("Revision").Value = Format(My.Application.Info.Version.Revision, "000")
            rs.Update()
            rs.Close()
        End If

        Return Risposta
' Reached only by an error; Resume Next sends control back after the failing statement, so the
' function normally ends at the Return above.
ERR_Conversioni:
        GestioneERRORE("Conversioni")
        Resume Next
        Return Risposta
    End Function
    ''' <summary>
    ''' Statements before the Try block are not guarded here, so their errors reach the handler in
    ''' Conversioni. Inside the Try block, the first exception is reported and skips every later
    ''' resize, create and ID_ANA step.
    ''' </summary>
    Private Sub Conversione()
        Dim Apri As Boolean
        Dim Errore As Exception
        ' Each missing column is added as nullable, so existing rows get NULL until the UPDATE
        ' statements below fill them.
        Apri = VerifiEsistenzaCampo("AB_AZIENDE", "ABACO")
        If Not Apri Then
            Base.Execute("ALTER TABLE AB_AZIENDE ADD COLUMN ABACO BIT NULL")
        End If
        Apri = VerifiEsistenzaCampo("AB_AZIENDE", "GESTIONALE")
        If Not Apri Then
            Base.Execute("ALTER TABLE AB_AZIENDE ADD COLUMN GESTIONALE BIT NULL")
        End If
        Apri = VerifiEsistenzaCampo("AB_AZIENDE", "PARCELLAZIONE")
        If Not Apri Then
            Base.Execute("ALTER TABLE AB_AZIENDE ADD COLUMN PARCELLAZIONE BIT NULL")
        End If
        Apri = VerifiEsistenzaCampo("AB_AZIENDE", "INTERMEDIARIORS")
        If Not Apri Then
            Base.Execute("ALTER TABLE AB_AZIENDE ADD COLUMN INTERMEDIARIORS TEXT (60) NULL")
        End If

        Apri = VerifiEsistenzaCampo("AB_FRONTESPIZIO", "TIPO_IMPEGNO")
        If Not Apri Then
            Base.Execute("ALTER TABLE AB_FRONTESPIZIO ADD COLUMN TIPO_IMPEGNO TEXT (1) NULL")
        End If

        ' The connection is reopened before the UPDATE statements that refer to the columns just
        ' added.
        Base.Close()
        Base.Open()
        ' Only NULL values are replaced, so rows already holding data keep it and repeated runs
        ' have no effect.
        Base.Execute("UPDATE AB_AZIENDE SET ABACO=0 WHERE ABACO IS NULL")
        Base.Execute("UPDATE AB_AZIENDE SET GESTIONALE=0 WHERE GESTIONALE IS NULL")
        Base.Execute("UPDATE AB_AZIENDE SET PARCELLAZIONE=0 WHERE PARCELLAZIONE IS NULL")
        Base.Execute("UPDATE AB_AZIENDE SET INTERMEDIARIORS='' WHERE INTERMEDIARIORS IS NULL")
        Base.Execute("UPDATE AB_FRONTESPIZIO SET TIPO_IMPEGNO='1' WHERE TIPO_IMPEGNO IS NULL")

        Try
            ' Apri now means the column needs altering: a resize runs whenever the defined size
            ' differs, whether larger or smaller, e.g. a COGNOME of 30 becomes 24.
            Apri = Not VerificaDimensioneCampo("BL", "COGNOME", 24)
            If Apri Then Base.Execute("ALTER TABLE BL ALTER COLUMN COGNOME TEXT(24)")
            Apri = Not VerificaDimensioneCampo("BL", "NOME", 20)
            If Apri Then Base.Execute("ALTER TABLE BL ALTER COLUMN NOME TEXT(20)")
            Apri = Not VerificaDimensioneCampo("BL", "COMUNE_NASCITA", 40)
            If Apri Then Base.Execute("ALTER TABLE BL ALTER COLUMN COMUNE_NASCITA TEXT(40)")
            Apri = Not VerificaDimensioneCampo("BL", "DENOMINAZIONE", 60)
            If Apri Then Base.Execute("ALTER TABLE BL ALTER COLUMN DENOMINAZIONE TEXT(60)")
            Apri = Not VerificaDimensioneCampo("BL", "CITTA_SEDE_LEGALE", 40)
            If Apri Then Base.Execute("ALTER TABLE BL ALTER COLUMN CITTA_SEDE_LEGALE TEXT(40)")
            Apri = Not VerificaDimensioneCampo("BL", "INDIRIZZO_SEDE_LEGALE", 40)
            If Apri Then Base.Execute("ALTER TABLE BL ALTER COLUMN INDIRIZZO_SEDE_LEGALE TEXT(40)")
            Apri = Not VerificaDimensioneCampo("BL", "CODICE_IVA", 16)
            If Apri Then Base.Execute("ALTER TABLE BL ALTER COLUMN CODICE_IVA TEXT(16)")

            Apri = Not VerificaDimensioneCampo("FN", "COGNOME", 24)
            If Apri Then Base.Execute("ALTER TABLE FN ALTER COLUMN COGNOME TEXT(24)")
            Apri = Not VerificaDimensioneCampo("FN", "NOME", 20)
            If Apri Then Base.Execute("ALTER TABLE FN ALTER COLUMN NOME TEXT(20)")
            Apri = Not VerificaDimensioneCampo("FN", "COMUNE_NASCITA", 40)
            If Apri Then Base.Execute("ALTER TABLE FN ALTER COLUMN COMUNE_NASCITA TEXT(40)")
            Apri = Not VerificaDimensioneCampo("FN", "DENOMINAZIONE", 60)
            If Apri Then Base.Execute("ALTER TABLE FN ALTER COLUMN DENOMINAZIONE TEXT(60)")
            Apri = Not VerificaDimensioneCampo("FN", "CITTA_SEDE_LEGALE", 40)
            If Apri Then Base.Execute("ALTER TABLE FN ALTER COLUMN CITTA_SEDE_LEGALE TEXT(40)")
            Apri = Not VerificaDimensioneCampo("FN", "INDIRIZZO_SEDE_LEGALE", 40)
            If Apri Then Base.Execute("ALTER TABLE FN ALTER COLUMN INDIRIZZO_SEDE_LEGALE TEXT(40)")
            Apri = Not VerificaDimensioneCampo("FN", "N_DOC", 16)
            If Apri Then Base.Execute("ALTER TABLE FN ALTER COLUMN N_DOC TEXT(16)")

            Apri = Not VerificaDimensioneCampo("SE", "COGNOME", 24)
            If Apri Then Base.Execute("ALTER TABLE SE ALTER COLUMN COGNOME TEXT(24)")
            Apri = Not VerificaDimensioneCampo("SE", "NOME", 20)
            If Apri Then Base.Execute("ALTER TABLE SE ALTER COLUMN NOME TEXT(20)")
            Apri = Not VerificaDimensioneCampo("SE", "COMUNE_NASCITA", 40)
            If Apri Then Base.Execute("ALTER TABLE SE ALTER COLUMN COMUNE_NASCITA TEXT(40)")
            Apri = Not VerificaDimensioneCampo("SE", "DENOMINAZIONE", 60)
            If Apri Then Base.Execute("ALTER TABLE SE ALTER COLUMN DENOMINAZIONE TEXT(60)")
            Apri = Not VerificaDimensioneCampo("SE", "CITTA_SEDE_LEGALE", 40)
            If Apri Then Base.Execute("ALTER TABLE SE ALTER COLUMN CITTA_SEDE_LEGALE TEXT(40)")
            Apri = Not VerificaDimensioneCampo("SE", "INDIRIZZO_SEDE_LEGALE", 40)
            If Apri Then Base.Execute("ALTER TABLE SE ALTER COLUMN INDIRIZZO_SEDE_LEGALE TEXT(40)")
            Apri = Not VerificaDimensioneCampo("SE", "CODICE_IVA", 16)
            If Apri Then Base.Execute("ALTER TABLE SE ALTER COLUMN CODICE_IVA TEXT(16)")
            Apri = Not VerificaDimensioneCampo("SE", "N_DOC", 16)
            If Apri Then Base.Execute("ALTER TABLE SE ALTER COLUMN N_DOC TEXT(16)")

            Apri = Not VerificaDimensioneCampo("TU", "COGNOME", 24)
            If Apri Then Base.Execute("ALTER TABLE TU ALTER COLUMN COGNOME TEXT(24)")
            Apri = Not VerificaDimensioneCampo("TU", "NOME", 20)
            If Apri Then Base.Execute("ALTER TABLE TU ALTER COLUMN NOME TEXT(20)")
            Apri = Not VerificaDimensioneCampo("TU", "COMUNE_NASCITA", 40)
            If Apri Then Base.Execute("ALTER TABLE TU ALTER COLUMN COMUNE_NASCITA TEXT(40)")
            Apri = Not VerificaDimensioneCampo("TU", "CITTA_ESTERO_RESIDENZA", 40)
            If Apri Then Base.Execute("ALTER TABLE TU ALTER COLUMN CITTA_ESTERO_RESIDENZA TEXT(40)")
            Apri = Not VerificaDimensioneCampo("TU", "INDIRIZZO_RESIDENZA", 40)
            If Apri Then Base.Execute("ALTER TABLE TU ALTER COLUMN INDIRIZZO_RESIDENZA TEXT(40)")
            Apri = Not VerificaDimensioneCampo("TU", "N_DOC", 16)
            If Apri Then Base.Execute("ALTER TABLE TU ALTER COLUMN N_DOC TEXT(16)")

            Apri = Not VerificaDimensioneCampo("FE", "N_DOC", 16)
            If Apri Then Base.Execute("ALTER TABLE FE ALTER COLUMN N_DOC TEXT(16)")

            Apri = Not VerificaDimensioneCampo("NE", "N_DOC", 16)
            If Apri Then Base.Execute("ALTER TABLE NE ALTER COLUMN N_DOC TEXT(16)")

            ' The table is created only when a probe query against it fails.
            Apri = Not VerificaEsistenzaTabella("_ANA_CLI_FOR")
            If Apri Then
                ' COUNTER makes ID an auto-numbered primary key; the text sizes follow the resized
                ' columns above except CODICE_IVA, which is 50.
                Base.Execute("CREATE TABLE [_ANA_CLI_FOR] (ID COUNTER, COGNOME TEXT (24) NULL, NOME TEXT (20) NULL, DATA_NASCITA TEXT (10) NULL, COMUNE_NASCITA TEXT (40) NULL, PROVINCIA_NASCITA TEXT (2) NULL, STATO_ESTERO_DOMICILIO TEXT (3) NULL, DENOMINAZIONE TEXT (60) NULL, CITTA_SEDE_LEGALE TEXT (40) NULL, STATO_ESTERO_SEDE_LEGALE TEXT (3) NULL, INDIRIZZO_SEDE_LEGALE TEXT (40) NULL, CODICE_IVA TEXT (50) NULL, CONSTRAINT PK__ANA_CLI_FOR PRIMARY KEY (ID));")
            End If

            ' As with the columns above, ID_ANA starts as NULL; after reopening the connection,
            ' existing rows get 0.
            Apri = Not VerifiEsistenzaCampo("BL", "ID_ANA")
            If Apri Then
                Base.Execute("ALTER TABLE BL ADD COLUMN ID_ANA LONG NULL")

                Base.Close()
                Base.Open()
                Base.Execute("UPDATE BL SET ID_ANA=0 WHERE ID_ANA IS NULL")
            End If

            Apri = Not VerifiEsistenzaCampo("SE", "ID_ANA")
            If Apri Then
                Base.Execute("ALTER TABLE SE ADD COLUMN ID_ANA LONG NULL")

                Base.Close()
                Base.Open()
                Base.Execute("UPDATE SE SET ID_ANA=0 WHERE ID_ANA IS NULL")
            End If

        Catch Errore
            GestioneERRORE("Conversione")
        End Try
    End Sub
    ''' <summary>
    ''' Returns True only when the column is found and its DefinedSize equals Dimensione; a column
    ''' not in the table also gives False.
    ''' </summary>
    Private Function VerificaDimensioneCampo(ByVal Tabella As String, ByVal NOME As String, ByVal Dimensione As Integer) As Boolean
        Dim rs As New ADODB.Recordset
        Dim ritorno As Boolean = False
        Dim Campo As ADODB.Field
        ' The table name is bracketed so names starting with an underscore or holding odd
        ' characters can be opened directly; the recordset is read only for its field list.
        rs.Open("[" & Tabella & "]", Base, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
        For Each Campo In rs.Fields
            ' Names are compared without regard to case, and the first match ends the search.
            If UCase(Campo.Name) = UCase(NOME) Then
                If Campo.DefinedSize = Dimensione Then
                    ritorno = True
                Else
                    ritorno = False
                End If
                Exit For
            End If
        Next Campo
        rs.Close()
        rs = Nothing
        Return ritorno
    End Function

    ''' <summary>
    ''' Any failure of the probe query, not just a missing table, makes the result False; the name
    ''' is not bracketed here.
    ''' </summary>
    Function VerificaEsistenzaTabella(ByVal NOME As String) As Boolean
        Dim rs As New ADODB.Recordset
        Dim esito As Boolean = True
        Try
            rs.Open("SELECT TOP 1 * FROM " & NOME & "", Base, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
            rs.Close()
        Catch Errore As Exception
            esito = False
        End Try
        rs = Nothing
        Return esito
    End Function
    ''' <summary>
    ''' Returns True when a SELECT naming every given field succeeds on the table; any error raised
    ''' before the check is reported as a missing field.
    ''' </summary>
    Public Function VerifiEsistenzaCampo(ByVal Tabella As String, ByVal ParamArray Campo() As Object) As Boolean
        On Error Resume Next
        Dim rs As New ADODB.Recordset
        Dim Conta As Integer
        Dim CampoStringa As String
        Dim SQL As String
        CampoStringa = ""
        ' Each call closes and reopens Base with a 120-second command timeout, so callers must not
        ' rely on state held on the connection across this call.
        Base.Close()
        Base.CommandTimeout = 120
        Base.Open()
        ' Builds a comma list, e.g. "A", "B" gives "SELECT TOP 1 A, B FROM [T]"; with no fields
        ' the loop does not run and the query fails, giving False.
        For Conta = LBound(Campo) To UBound(Campo)
            If Conta = LBound(Campo) Then
                CampoStringa = Campo(Conta)
            Else
                CampoStringa = CampoStringa & ", " & Campo(Conta)
            End If
        Next
        SQL = "SELECT TOP 1 " & CampoStringa & " FROM [" & Tabella & "]"
        rs.Open(SQL, Base, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        ' With On Error Resume Next active, a failed open does not raise; the error number is the
        ' only signal that a field or the table is missing.
        If Err.Number <> 0 Then
            VerifiEsistenzaCampo = False
            Exit Function
        End If
        rs.Close()
        VerifiEsistenzaCampo = True
    End Function
End Module
