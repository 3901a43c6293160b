''' <summary>
''' Loads a company's sales and purchase document headers for a fixed year from the source database
''' into the section grids of frmModello. Entries that lack a partita IVA or codice fiscale are
''' logged to a text file on the desktop. ImportaAbacoParcellazione picks the import from a type
''' code. The detailed import adds one row per document, and ImportaAggregati builds
''' per-counterparty totals for the FA and BL grids. Each row is staged in the shared Dato array,
''' which SvuotaDato clears, filled through helpers that query CLIENTI, FORNITORI, StatiEsteri and
''' CodiciIVA, and passed to frmModello.AggiungiRiga; CalcolaTotali then runs once per grid. Both
''' imports open the connection through ApriDBMondoAbacoParcellazione, delete the log first and
''' close the connection at the end.
''' </summary>
Module basImportaMondoAbacoParc

    ''' <summary>
    ''' Dispatches on the import type code. "A" only shows a notice listing the sections that are
    ''' imported, "D" runs the detailed import, and "BL" and "SE" show a not-handled warning. The
    ''' comparison is exact and case-sensitive in the Select, so a lowercase "d" matches no Case and
    ''' imports nothing.
    ''' </summary>
    Public Sub ImportaAbacoParcellazione(ByVal TipoDati_A_D_BL_SE As String)
        If TipoDati_A_D_BL_SE = "A" Then
            MsgBox("Il programma importa solo i dati dei quadri analitici (FE - FR -NE - DF - FN - TU - SE)", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "Controllo:")
        Else
            Select Case TipoDati_A_D_BL_SE
                Case "BL"
                    MsgBox("Casistica non gestita!", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Mondo Abaco Parcellazione")
                Case "D"
                    ' ImportaDettagliato opens the database connection itself and returns early if
                    ' that fails, so the caller does not have to prepare a connection before
                    ' choosing "D".
                    Call ImportaDettagliato()
                Case "SE"
                    MsgBox("Casistica non gestita!", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Mondo Abaco Parcellazione")
            End Select

            ' Messaggio sits after the Select, so it runs for every code other than "A": for "D"
            ' after the import has finished, for "BL" and "SE" after their warning, and for any
            ' unrecognised code with nothing imported.
            Call Messaggio()
        End If

    End Sub

    ''' <summary>
    ''' Builds totals per counterparty in four passes and writes one row per counterparty. The first
    ''' pass takes domestic customers with their sales and matching purchases into the FA grid. The
    ''' second takes customers whose identifiers the grid lookup does not return, using purchases
    ''' only. The third and fourth take foreign customers and foreign suppliers outside BL and intra
    ''' into the BL grid. Each pass resets its accumulators for every counterparty and writes a row
    ''' only when at least one VAT line passed CodiceIVADaconsiderare.
    ''' </summary>
    Private Sub ImportaAggregati()

        ' With On Error GoTo and Resume Next in the handler, a statement that raises an error is
        ' reported through GestioneERRORE and execution carries on at the following statement. One
        ' bad value therefore does not end the import: a failed CLng leaves that amount out of its
        ' total, and the loop goes on to the next record.
        On Error GoTo GestisciError

        ' A False result ends the sub before the log is touched and before the form is disabled,
        ' so a failed connection leaves the grids and the form as they were.
        If ApriDBMondoAbacoParcellazione() = False Then Exit Sub

        Dim PATHDESKTOP As String = System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)

        Dim DirFileLOG As String = PATHDESKTOP + "\abacospesometro2014.txt"

        ' The log is deleted first because CreaLog only appends. Whether the file exists at the
        ' end decides between the anomaly prompt and the plain completion message, so lines left
        ' from an earlier run would otherwise trigger the prompt.
        If System.IO.File.Exists(DirFileLOG) = True Then System.IO.File.Delete(DirFileLOG)

        ' rptc first points to the FA grid and is later switched to the BL grid. Every
        ' AggiungiRiga, grid lookup and CalcolaTotali call below uses whichever grid rptc points
        ' to at that moment.
        Dim rptc As Janus.Windows.GridEX.GridEX
        Dim rsClientiFornitori As New ADODB.Recordset
        Dim rsLetturaTestata As New ADODB.Recordset
        Dim rsAnag As ADODB.Recordset

        Dim AnnoDAimportare As String
        ' Every query below compares YEAR(...) with this value, so all four passes always read the
        ' same year together.
        AnnoDAimportare = "2013"
        Dim ImportaCliente As Boolean
        ImportaCliente = False
        ' The flag stays True for the whole import and is set back to False only after the last
        ' grid has its totals. The form is disabled, shows a wait cursor and shows the progress
        ' bar. DoEvents lets it repaint before the first query blocks the UI thread.
        InsRigoDaImportazione = True
        frmModello.Enabled = False
        frmModello.UseWaitCursor = True
        frmModello.Cursor = Cursors.WaitCursor
        frmModello.stbPanelLeftTempo.Visible = True
        frmModello.pgbTempo.Visible = True
        Application.DoEvents()

        '****  Imposto il riferimento del rapporto   "Fatture emesse"
        rptc = frmModello.rptcFA

        '// *********** FATTURE EMESSE ***********
        '// Carico i clienti
        rsClientiFornitori.Open("SELECT CODICEANA, PARTITAIVA, CODICEFISCALE FROM TESTATEDOC WHERE CODICEAZ=" & CodAnaAzienda & " AND YEAR(DataFattura)=" & AnnoDAimportare & " GROUP BY CODICEANA, PARTITAIVA, CODICEFISCALE ORDER BY CODICEANA", BaseMondoAbacoParcellazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

        ' With the keyset cursor, MoveLast followed by MoveFirst makes RecordCount hold the full
        ' row count before the loop starts. The progress maximum is that count plus one: 40
        ' grouped rows give a maximum of 41, and the value restarts at the minimum. On an empty
        ' result the bar keeps its previous range and the loop below does not run.
        If rsClientiFornitori.EOF = False Then
            '// NUMERO RECORD MOLTO PICCOLO
            rsClientiFornitori.MoveLast()
            rsClientiFornitori.MoveFirst()
            frmModello.pgbTempo.Maximum = rsClientiFornitori.RecordCount + 1
            frmModello.pgbTempo.Value = frmModello.pgbTempo.Minimum
        End If

        ' These ten accumulators are shared by all four passes and are zeroed for each
        ' counterparty. TotaleN and TotaleNA count documents. The Imponibile/Imposta pairs hold
        ' the taxable amount and the tax for the FE, FA, NE and NN buckets. They are Long, so each
        ' line amount is rounded by CLng before it is added.
        Dim TotaleN As Long, TotaleNA As Long
        Dim ImponibileFE As Long, ImponibileFA As Long, ImponibileNE As Long, ImponibileNN As Long
        Dim ImpostaFE As Long, ImpostaFA As Long, ImpostaNE As Long, ImpostaNN As Long
        Dim CFA As String, PIVA As String

        ' The list is grouped on CODICEANA, PARTITAIVA and CODICEFISCALE, so there is one
        ' iteration per distinct combination. A CODICEANA whose headers carry different identifier
        ' text appears once for each combination.
        While rsClientiFornitori.EOF = False
            ' A combination whose header carries neither a partita IVA nor a codice fiscale is
            ' skipped entirely, and the progress bar does not move for it.
            If Len(rsClientiFornitori.Fields("PARTITAIVA").Value) = 0 And Len(rsClientiFornitori.Fields("CODICEFISCALE").Value) = 0 Then
                ''ESCLUDO IL CLIENTE
            Else
                '' CONTROLLA SE IL CLIENTE E' ESTERO
                ImportaCliente = False
                ' ImportaCliente has just been reset and turns True as soon as any VAT line of any
                ' of this customer's documents passes CodiceIVADaconsiderare. Only customers
                ' without a foreign state code in CLIENTI go on here; foreign ones are left to the
                ' BL passes.
                If AnaEstera(rsClientiFornitori.Fields("CODICEANA").Value, "C") = False Then
                    Call SvuotaDato()

                    ' The identifiers that go into the row come from the CLIENTI record, not from
                    ' the grouped header values. The codice fiscale is fetched only when the
                    ' partita IVA is blank after Trim, so a customer that has both gets an empty
                    ' slot 2.
                    PIVA = PIVAAna(rsClientiFornitori.Fields("CODICEANA").Value, "C")

                    CFA = ""
                    If Trim(PIVA) = "" Then
                        CFA = CFAAna(rsClientiFornitori.Fields("CODICEANA").Value, "C")
                    End If


                    ' Slot 1 keeps at most 11 characters of the partita IVA after TogliSpazi has
                    ' removed separators. Slot 2 keeps at most 16 characters of the codice
                    ' fiscale, upper-cased. For example "01 234.567-89" becomes "0123456789".
                    Dato(1) = VBL(TogliSpazi(PIVA), 11)
                    Dato(2) = UCase(VBL(TogliSpazi(CFA), 16))
                    'NAZIONE
                    Dato(3) = ""

                    ' Zeroing every accumulator here keeps one customer's totals from carrying
                    ' into the next row, because the variables are declared once outside the loop.
                    TotaleN = 0
                    'SE TIPODOC='1' E' UNA FATTURA, SE 'TIPODOC='2' E' UNA NOTA
                    'CONTATORE NOTE.
                    TotaleNA = 0
                    'Imponibili da inserire nel file.
                    ImponibileFE = 0
                    ImponibileFA = 0
                    'Imponibili NOTE
                    ImponibileNE = 0
                    ImponibileNN = 0
                    'Imposta da inserire nel file.
                    ImpostaFE = 0
                    ImpostaFA = 0
                    'imposta note dedotte dall'I.V.A. dell'azienda.
                    ImpostaNE = 0
                    ImpostaNN = 0

                    '////////////////////////////////////////
                    '// LEGGO I DATI DELLE FATTURE EMESSE CON CLIENTE 
                    '////////////////////////////////////////
                    rsLetturaTestata = New ADODB.RecordsetClass
                    ' Reads this customer's sales headers of the year with TIPODOC '1', '2' or
                    ' '4'. CODICEANA is concatenated without quotes, so the key has to be numeric
                    ' for the SQL to be valid.
                    rsLetturaTestata.Open("SELECT * FROM TESTATEDOC WHERE CODICEAZ=" & CodAnaAzienda & " AND YEAR(DataFattura)=" & AnnoDAimportare & " AND CODICEANA=" & rsClientiFornitori.Fields("CODICEANA").Value & " AND (TIPODOC='1' OR TIPODOC='2' OR TIPODOC='4')", BaseMondoAbacoParcellazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

                    'Indica se il codice IVA del rigo è da considerare
                    Dim bIvaDaConsiderare As Boolean
                    bIvaDaConsiderare = False

                    While rsLetturaTestata.EOF = False
                        bIvaDaConsiderare = False
                        'VERIFICA IL CODICE IVA PER VEDERE SE E' DA CONSIDERARE

                        If CodiceIVADaconsiderare(rsLetturaTestata.Fields("CodIVA1").Value) = True Then
                            bIvaDaConsiderare = True
                        End If
                        If bIvaDaConsiderare = True Then
                            ImportaCliente = True
                            If rsLetturaTestata.Fields("tipodoc").Value = "2" Then
                                TotaleNA = TotaleNA + 1
                                ImponibileNN = ImponibileNN + CLng(rsLetturaTestata.Fields("IMPONIBILE1").Value)
                                ImpostaNN = ImpostaNN + CLng(rsLetturaTestata.Fields("Imposta1").Value)
                            Else
                                TotaleN = TotaleN + 1
                                ImponibileFE = ImponibileFE + CLng(rsLetturaTestata.Fields("IMPONIBILE1").Value)
                                ImpostaFE = ImpostaFE + CLng(rsLetturaTestata.Fields("Imposta1").Value)
                            End If
                        End If

                        ' The flag is cleared before each line, so a qualifying earlier line
                        ' cannot make a later line count. A line with a NULL code is treated as
                        ' unused and adds nothing.
                        bIvaDaConsiderare = False

                        '''RIGO2
                        If Not IsDBNull(rsLetturaTestata.Fields("CodIVA2").Value) Then
                            ' CodiceIVADaconsiderare runs one query against CodiciIVA for each
                            ' call, so a header with five coded lines costs five lookups.
                            If CodiceIVADaconsiderare(rsLetturaTestata.Fields("CodIVA2").Value) = True Then
                                bIvaDaConsiderare = True
                            End If
                        End If
                        If bIvaDaConsiderare = True Then
                            ImportaCliente = True
                            If rsLetturaTestata.Fields("tipodoc").Value = "2" Then
                                ImponibileNN = ImponibileNN + CLng(rsLetturaTestata.Fields("IMPONIBILE2").Value)
                                ImpostaNN = ImpostaNN + CLng(rsLetturaTestata.Fields("Imposta2").Value)
                            Else
                                ImponibileFE = ImponibileFE + CLng(rsLetturaTestata.Fields("IMPONIBILE2").Value)
                                ImpostaFE = ImpostaFE + CLng(rsLetturaTestata.Fields("Imposta2").Value)
                            End If
                        End If


                        bIvaDaConsiderare = False

                        '''RIGO3
                        If Not IsDBNull(rsLetturaTestata.Fields("CodIVA3").Value) Then
                            If CodiceIVADaconsiderare(rsLetturaTestata.Fields("CodIVA3").Value) = True Then
                                bIvaDaConsiderare = True
                            End If
                        End If
                        If bIvaDaConsiderare = True Then
                            ImportaCliente = True
                            If rsLetturaTestata.Fields("tipodoc").Value = "2" Then
                                ImponibileNN = ImponibileNN + CLng(rsLetturaTestata.Fields("IMPONIBILE3").Value)
                                ImpostaNN = ImpostaNN + CLng(rsLetturaTestata.Fields("Imposta3").Value)
                            Else
                                ImponibileFE = ImponibileFE + CLng(rsLetturaTestata.Fields("IMPONIBILE3").Value)
                                ImpostaFE = ImpostaFE + CLng(rsLetturaTestata.Fields("Imposta3").Value)
                            End If
                        End If

                        bIvaDaConsiderare = False

                        '''RIGO4
                        If Not IsDBNull(rsLetturaTestata.Fields("CodIVA4").Value) Then
                            If CodiceIVADaconsiderare(rsLetturaTestata.Fields("CodIVA4").Value) = True Then
                                bIvaDaConsiderare = True
                            End If
                        End If
                        If bIvaDaConsiderare = True Then
                            ImportaCliente = True
                            If rsLetturaTestata.Fields("tipodoc").Value = "2" Then
                                ImponibileNN = ImponibileNN + CLng(rsLetturaTestata.Fields("IMPONIBILE4").Value)
                                ImpostaNN = ImpostaNN + CLng(rsLetturaTestata.Fields("Imposta4").Value)
                            Else
                                ImponibileFE = ImponibileFE + CLng(rsLetturaTestata.Fields("IMPONIBILE4").Value)
                                ImpostaFE = ImpostaFE + CLng(rsLetturaTestata.Fields("Imposta4").Value)
                            End If
                        End If

                        bIvaDaConsiderare = False

                        '''RIGO5
                        If Not IsDBNull(rsLetturaTestata.Fields("CodIVA5").Value) Then
                            If CodiceIVADaconsiderare(rsLetturaTestata.Fields("CodIVA5").Value) = True Then
                                bIvaDaConsiderare = True
                            End If
                        End If
                        If bIvaDaConsiderare = True Then
                            ImportaCliente = True
                            If rsLetturaTestata.Fields("tipodoc").Value = "2" Then
                                ImponibileNN = ImponibileNN + CLng(rsLetturaTestata.Fields("IMPONIBILE5").Value)
                                ImpostaNN = ImpostaNN + CLng(rsLetturaTestata.Fields("Imposta5").Value)
                            Else
                                ImponibileFE = ImponibileFE + CLng(rsLetturaTestata.Fields("IMPONIBILE5").Value)
                                ImpostaFE = ImpostaFE + CLng(rsLetturaTestata.Fields("Imposta5").Value)
                            End If
                        End If

                        rsLetturaTestata.MoveNext()
                    End While
                    ' The recordset is closed and released here, and the next block creates a new
                    ' instance before opening the purchase query.
                    rsLetturaTestata.Close()
                    rsLetturaTestata = Nothing

                    '********************************************
                    '// LEGGO I DATI DELLE FATTURE CON FORNITORI 
                    '********************************************
                    rsLetturaTestata = New ADODB.RecordsetClass
                    ' Purchase documents are matched on the codice fiscale and partita IVA text
                    ' taken from the sales header, not on CODICEANA. Both strings must be
                    ' identical in TESTATEDOCACQ. TestoSQL sends a NULL as '', which matches only
                    ' rows holding an empty string there.
                    rsLetturaTestata.Open("SELECT * FROM TESTATEDOCACQ WHERE CODICEAZ=" & CodAnaAzienda & " AND YEAR(DATAOPERAZIONE)=" & AnnoDAimportare & " AND CODICEFISCALE='" & TestoSQL(rsClientiFornitori.Fields("CODICEFISCALE").Value) & "'  AND PARTITAIVA='" & TestoSQL(rsClientiFornitori.Fields("PARTITAIVA").Value) & "' AND (TIPODOC='A' OR TIPODOC='N')", BaseMondoAbacoParcellazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

                    While rsLetturaTestata.EOF = False
                        bIvaDaConsiderare = False
                        '''RIGO1
                        If Not IsDBNull(rsLetturaTestata.Fields("CodIVA1").Value) Then
                            If CodiceIVADaconsiderare(rsLetturaTestata.Fields("CodIVA1").Value) = True Then
                                bIvaDaConsiderare = True
                            End If
                        End If
                        If bIvaDaConsiderare = True Then
                            ImportaCliente = True
                            If rsLetturaTestata.Fields("tipodoc").Value = "N" Then
                                TotaleN = TotaleN + 1
                                ImponibileNE = ImponibileNE + CLng(rsLetturaTestata.Fields("Imponibile1").Value)
                                ImpostaNE = ImpostaNE + CLng(rsLetturaTestata.Fields("Imposta1").Value)
                            Else
                                TotaleNA = TotaleNA + 1
                                ImponibileFA = ImponibileFA + CLng(rsLetturaTestata.Fields("Imponibile1").Value)
                                ImpostaFA = ImpostaFA + CLng(rsLetturaTestata.Fields("Imposta1").Value)
                            End If
                        End If


                        bIvaDaConsiderare = False
                        '''RIGO2
                        If Not IsDBNull(rsLetturaTestata.Fields("CodIVA2").Value) Then
                            If CodiceIVADaconsiderare(rsLetturaTestata.Fields("CodIVA2").Value) = True Then
                                bIvaDaConsiderare = True
                            End If
                        End If
                        If bIvaDaConsiderare = True Then
                            ImportaCliente = True
                            If rsLetturaTestata.Fields("tipodoc").Value = "N" Then
                                ImponibileNE = ImponibileNE + CLng(rsLetturaTestata.Fields("Imponibile2").Value)
                                ImpostaNE = ImpostaNE + CLng(rsLetturaTestata.Fields("Imposta2").Value)
                            Else
                                ImponibileFA = ImponibileFA + CLng(rsLetturaTestata.Fields("Imponibile2").Value)
                                ImpostaFA = ImpostaFA + CLng(rsLetturaTestata.Fields("Imposta2").Value)
                            End If
                        End If


                        bIvaDaConsiderare = False
                        '''RIGO3
                        If Not IsDBNull(rsLetturaTestata.Fields("CodIVA3").Value) Then
                            If CodiceIVADaconsiderare(rsLetturaTestata.Fields("CodIVA3").Value) = True Then
                                bIvaDaConsiderare = True
                            End If
                        End If
                        If bIvaDaConsiderare = True Then
                            ImportaCliente = True
                            If rsLetturaTestata.Fields("tipodoc").Value = "N" Then
                                ImponibileNE = ImponibileNE + CLng(rsLetturaTestata.Fields("Imponibile3").Value)
                                ImpostaNE = ImpostaNE + CLng(rsLetturaTestata.Fields("Imposta3").Value)
                            Else
                                ImponibileFA = ImponibileFA + CLng(rsLetturaTestata.Fields("Imponibile3").Value)
                                ImpostaFA = ImpostaFA + CLng(rsLetturaTestata.Fields("Imposta3").Value)
                            End If
                        End If

                        bIvaDaConsiderare = False
                        '''RIGO4
                        If Not IsDBNull(rsLetturaTestata.Fields("CodIVA4").Value) Then
                            If CodiceIVADaconsiderare(rsLetturaTestata.Fields("CodIVA4").Value) = True Then
                                bIvaDaConsiderare = True
                            End If
                        End If
                        If bIvaDaConsiderare = True Then
                            ImportaCliente = True
                            If rsLetturaTestata.Fields("tipodoc").Value = "N" Then
                                ImponibileNE = ImponibileNE + CLng(rsLetturaTestata.Fields("Imponibile4").Value)
                                ImpostaNE = ImpostaNE + CLng(rsLetturaTestata.Fields("Imposta4").Value)
                            Else
                                ImponibileFA = ImponibileFA + CLng(rsLetturaTestata.Fields("Imponibile4").Value)
                                ImpostaFA = ImpostaFA + CLng(rsLetturaTestata.Fields("Imposta4").Value)
                            End If
                        End If


                        bIvaDaConsiderare = False
                        '''RIGO5
                        If Not IsDBNull(rsLetturaTestata.Fields("CodIVA5").Value) Then
                            If CodiceIVADaconsiderare(rsLetturaTestata.Fields("CodIVA5").Value) = True Then
                                bIvaDaConsiderare = True
                            End If
                        End If
                        If bIvaDaConsiderare = True Then
                            ImportaCliente = True
                            If rsLetturaTestata.Fields("tipodoc").Value = "N" Then
                                ImponibileNE = ImponibileNE + CLng(rsLetturaTestata.Fields("Imponibile5").Value)
                                ImpostaNE = ImpostaNE + CLng(rsLetturaTestata.Fields("Imposta5").Value)
                            Else
                                ImponibileFA = ImponibileFA + CLng(rsLetturaTestata.Fields("Imponibile5").Value)
                                ImpostaFA = ImpostaFA + CLng(rsLetturaTestata.Fields("Imposta5").Value)
                            End If
                        End If
                        rsLetturaTestata.MoveNext()
                    End While
                    rsLetturaTestata.Close()
                    rsLetturaTestata = Nothing

                    ''// Imposta i valori della Sezione FE
                    If ImportaCliente = True Then
                        ' The totals are written as text. TogliSpazi turns each Long into a string
                        ' of digits, and VBL keeps the first 4 characters for counts and the first
                        ' 9 for amounts. Slots 6, 9 and 14 get fixed values and carry no total.
                        Dato(4) = VBL(TogliSpazi(TotaleN), 4)
                        Dato(5) = VBL(TogliSpazi(TotaleNA), 4)
                        Dato(6) = ""
                        Dato(7) = VBL(TogliSpazi(ImponibileFE), 9)
                        Dato(8) = VBL(TogliSpazi(ImpostaFE), 9)
                        Dato(9) = "0"

                        Dato(10) = VBL(TogliSpazi(ImponibileFA), 9)
                        Dato(11) = VBL(TogliSpazi(ImpostaFA), 9)
                        Dato(12) = VBL(TogliSpazi(ImponibileNE), 9)
                        Dato(13) = VBL(TogliSpazi(ImpostaNE), 9)
                        Dato(14) = "0"

                        Dato(15) = VBL(TogliSpazi(ImponibileNN), 9)
                        Dato(16) = VBL(TogliSpazi(ImpostaNN), 9)

                        ' Slots 7 to 16 are turned back into Long for the grid. An empty or
                        ' non-numeric slot becomes 0, so slots 9 and 14 end as 0 while slot 6
                        ' stays the empty string because it is outside the range.
                        For i As Integer = 7 To 16
                            If IsNumeric(Dato(i)) = False Then
                                Dato(i) = 0
                            Else
                                Dato(i) = CLng(Dato(i))
                            End If
                        Next

                        ' CFA and PIVA come from CLIENTI, so both can be blank even though the
                        ' grouped header had an identifier. The anomaly is logged, and the row is
                        ' still added below.
                        If Trim(CFA & PIVA) = "" Then
                            CreaLog("FA - Operazioni documentate da fattura esposte in forma aggregata: Il codice anagrafico " & rsClientiFornitori.Fields("codiceana").Value & " non ha né partita iva né codice fiscale")
                        End If

                        ' The 16 slots are passed in order, after the grid reference and a False
                        ' flag. The grid's column order has to match this slot order.
                        frmModello.AggiungiRiga(rptc, False, Dato(1), Dato(2), Dato(3), Dato(4), Dato(5), Dato(6), Dato(7), Dato(8), Dato(9), Dato(10), Dato(11), Dato(12), Dato(13), Dato(14), Dato(15), Dato(16))
                    End If

                    ' The progress bar advances only for domestic customers that reached this
                    ' point, so a list with foreign customers stops short of its maximum.
                    frmModello.pgbTempo.Value = frmModello.pgbTempo.Value + 1
                End If
            End If
            rsClientiFornitori.MoveNext()
        End While
        ' The customer list is closed and released because the second pass opens the same query
        ' again on a new instance.
        rsClientiFornitori.Close()
        rsClientiFornitori = Nothing

        'Re-istanzio il recordset
        rsClientiFornitori = New ADODB.RecordsetClass

        '************************
        '// Carico i Clienti
        '************************
        'GRUPPO 2 - OPERAZIONI NON DOCUMENTATE DA FATTURE
        rsClientiFornitori.Open("SELECT CODICEANA, PARTITAIVA, CODICEFISCALE FROM TESTATEDOC WHERE CODICEAZ=" & CodAnaAzienda & " AND YEAR(DataFattura)=" & AnnoDAimportare & " GROUP BY CODICEANA, PARTITAIVA, CODICEFISCALE ORDER BY CODICEANA", BaseMondoAbacoParcellazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

        ' Same progress setup as the first pass: the bar's maximum is reset to this list's count
        ' plus one.
        If rsClientiFornitori.EOF = False Then
            '// NUMERO RECORD MOLTO PICCOLO
            rsClientiFornitori.MoveLast()
            rsClientiFornitori.MoveFirst()
            frmModello.pgbTempo.Maximum = rsClientiFornitori.RecordCount + 1
            frmModello.pgbTempo.Value = frmModello.pgbTempo.Minimum
        End If

        ' The second pass walks the same grouped customer list again. It builds totals only for
        ' customers that pass the grid check below, and it reads their purchase documents alone.
        While rsClientiFornitori.EOF = False
            If Len(rsClientiFornitori.Fields("PARTITAIVA").Value) = 0 And Len(rsClientiFornitori.Fields("CODICEFISCALE").Value) = 0 Then
                ''ESCLUDO IL CLIENTE
            Else
                ''CONTROLLA SE IL CLIENTE E' ESTERO
                ImportaCliente = False
                If AnaEstera(rsClientiFornitori.Fields("CODICEANA").Value, "C") = False Then
                    ' SvuotaDato has to run before slots 1 and 2 are rebuilt, because the grid
                    ' check below compares those two slots.
                    Call SvuotaDato()
                    PIVA = PIVAAna(rsClientiFornitori.Fields("CODICEANA").Value, "C")

                    CFA = ""
                    If Trim(PIVA) = "" Then
                        CFA = CFAAna(rsClientiFornitori.Fields("CODICEANA").Value, "C")
                    End If

                    ' Slot 1 and slot 2 are built the same way as in the first pass, so the grid
                    ' check below compares values in the same format as the rows already added.
                    Dato(1) = VBL(TogliSpazi(PIVA), 11)
                    Dato(2) = UCase(VBL(TogliSpazi(CFA), 16))

                    'NAZIONE
                    Dato(3) = ""

                    '// CONTROLLO CHE IL CLIENTE NON SIA STATO INSERITO NEI DATI AGGREGATI DELLE FATTURE EMESSE
                    If CercaCFPIVAInItem(rptc, 1, Dato(1), 2, Dato(2)) Is Nothing Then

                        ' Reached only when CercaCFPIVAInItem returns Nothing for column 1 with
                        ' slot 1 and column 2 with slot 2 of the FA grid. Otherwise no totals are
                        ' built, no row is added and the progress bar does not move for this
                        ' customer.
                        TotaleN = 0
                        'CONTATORE NOTE.
                        TotaleNA = 0
                        'Imponibili da inserire nel file.
                        ImponibileFE = 0
                        ImponibileFA = 0
                        'Imponibili NOTE
                        ImponibileNE = 0
                        ImponibileNN = 0
                        'Imposta da inserire nel file.
                        ImpostaFE = 0
                        ImpostaFA = 0
                        'imposta note dedotte dall'I.V.A. dell'azienda.
                        ImpostaNE = 0
                        ImpostaNN = 0

                        '////////////////////////////////////////
                        '// LEGGO I DATI DELLE FATTURE E DELLE NOTE CON FORNITORI
                        '////////////////////////////////////////
                        rsLetturaTestata = New ADODB.RecordsetClass
                        ' Only purchase headers are read in this pass, so FE, NN and their tax
                        ' stay 0 in every row this pass adds.
                        rsLetturaTestata.Open("SELECT * FROM TESTATEDOCACQ WHERE CODICEAZ=" & CodAnaAzienda & " AND YEAR(DATAOPERAZIONE)=" & AnnoDAimportare & " AND CODICEFISCALE='" & TestoSQL(rsClientiFornitori.Fields("CODICEFISCALE").Value) & "'  AND PARTITAIVA='" & TestoSQL(rsClientiFornitori.Fields("PARTITAIVA").Value) & "' AND (TIPODOC='A' OR TIPODOC='N')", BaseMondoAbacoParcellazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

                        Dim bIvaDaConsiderare As Boolean

                        While rsLetturaTestata.EOF = False
                            bIvaDaConsiderare = False
                            bIvaDaConsiderare = False
                            '''RIGO1
                            If Not IsDBNull(rsLetturaTestata.Fields("CodIVA1").Value) Then
                                If CodiceIVADaconsiderare(rsLetturaTestata.Fields("CodIVA1").Value) = True Then
                                    bIvaDaConsiderare = True
                                End If
                            End If
                            If bIvaDaConsiderare = True Then
                                ImportaCliente = True
                                If rsLetturaTestata.Fields("tipodoc").Value = "N" Then
                                    TotaleNA = TotaleNA + 1
                                    ImponibileNE = ImponibileNE + CLng(rsLetturaTestata.Fields("Imponibile1").Value)
                                    ImpostaNE = ImpostaNE + CLng(rsLetturaTestata.Fields("Imposta1").Value)
                                Else
                                    TotaleN = TotaleN + 1
                                    ImponibileFA = ImponibileFA + CLng(rsLetturaTestata.Fields("Imponibile1").Value)
                                    ImpostaFA = ImpostaFA + CLng(rsLetturaTestata.Fields("Imposta1").Value)
                                End If
                            End If

                            bIvaDaConsiderare = False
                            '''RIGO2
                            If Not IsDBNull(rsLetturaTestata.Fields("CodIVA2").Value) Then
                                If CodiceIVADaconsiderare(rsLetturaTestata.Fields("CodIVA2").Value) = True Then
                                    bIvaDaConsiderare = True
                                End If
                            End If
                            If bIvaDaConsiderare = True Then
                                ImportaCliente = True
                                If rsLetturaTestata.Fields("tipodoc").Value = "N" Then
                                    ImponibileNE = ImponibileNE + CLng(rsLetturaTestata.Fields("Imponibile2").Value)
                                    ImpostaNE = ImpostaNE + CLng(rsLetturaTestata.Fields("Imposta2").Value)
                                Else
                                    ImponibileFA = ImponibileFA + CLng(rsLetturaTestata.Fields("Imponibile2").Value)
                                    ImpostaFA = ImpostaFA + CLng(rsLetturaTestata.Fields("Imposta2").Value)
                                End If
                            End If

                            bIvaDaConsiderare = False
                            '''RIGO3
                            If Not IsDBNull(rsLetturaTestata.Fields("CodIVA3").Value) Then
                                If CodiceIVADaconsiderare(rsLetturaTestata.Fields("CodIVA3").Value) = True Then
                                    bIvaDaConsiderare = True
                                End If
                            End If
                            If bIvaDaConsiderare = True Then
                                ImportaCliente = True
                                If rsLetturaTestata.Fields("tipodoc").Value = "N" Then
                                    ImponibileNE = ImponibileNE + CLng(rsLetturaTestata.Fields("Imponibile3").Value)
                                    ImpostaNE = ImpostaNE + CLng(rsLetturaTestata.Fields("Imposta3").Value)
                                Else
                                    ImponibileFA = ImponibileFA + CLng(rsLetturaTestata.Fields("Imponibile3").Value)
                                    ImpostaFA = ImpostaFA + CLng(rsLetturaTestata.Fields("Imposta3").Value)
                                End If
                            End If

                            bIvaDaConsiderare = False
                            '''RIGO4
                            If Not IsDBNull(rsLetturaTestata.Fields("CodIVA4").Value) Then
                                If CodiceIVADaconsiderare(rsLetturaTestata.Fields("CodIVA4").Value) = True Then
                                    bIvaDaConsiderare = True
                                End If
                            End If
                            If bIvaDaConsiderare = True Then
                                ImportaCliente = True
                                If rsLetturaTestata.Fields("tipodoc").Value = "N" Then
                                    ImponibileNE = ImponibileNE + CLng(rsLetturaTestata.Fields("Imponibile4").Value)
                                    ImpostaNE = ImpostaNE + CLng(rsLetturaTestata.Fields("Imposta4").Value)
                                Else
                                    ImponibileFA = ImponibileFA + CLng(rsLetturaTestata.Fields("Imponibile4").Value)
                                    ImpostaFA = ImpostaFA + CLng(rsLetturaTestata.Fields("Imposta4").Value)
                                End If
                            End If

                            bIvaDaConsiderare = False
                            '''RIGO5
                            If Not IsDBNull(rsLetturaTestata.Fields("CodIVA5").Value) Then
                                If CodiceIVADaconsiderare(rsLetturaTestata.Fields("CodIVA5").Value) = True Then
                                    bIvaDaConsiderare = True
                                End If
                            End If
                            If bIvaDaConsiderare = True Then
                                ImportaCliente = True
                                If rsLetturaTestata.Fields("tipodoc").Value = "N" Then
                                    ImponibileNE = ImponibileNE + CLng(rsLetturaTestata.Fields("Imponibile5").Value)
                                    ImpostaNE = ImpostaNE + CLng(rsLetturaTestata.Fields("Imposta5").Value)
                                Else
                                    ImponibileFA = ImponibileFA + CLng(rsLetturaTestata.Fields("Imponibile5").Value)
                                    ImpostaFA = ImpostaFA + CLng(rsLetturaTestata.Fields("Imposta5").Value)
                                End If
                            End If

                            rsLetturaTestata.MoveNext()
                        End While
                        rsLetturaTestata.Close()
                        rsLetturaTestata = Nothing

                        ' The row is formatted exactly as in the first pass, so it lines up with
                        ' the FA grid's columns.
                        If ImportaCliente = True Then

                            Dato(4) = VBL(TogliSpazi(TotaleN), 4)
                            Dato(5) = VBL(TogliSpazi(TotaleNA), 4)
                            Dato(6) = ""
                            Dato(7) = VBL(TogliSpazi(ImponibileFE), 9)
                            Dato(8) = VBL(TogliSpazi(ImpostaFE), 9)
                            Dato(9) = "0"

                            Dato(10) = VBL(TogliSpazi(ImponibileFA), 9)
                            Dato(11) = VBL(TogliSpazi(ImpostaFA), 9)
                            Dato(12) = VBL(TogliSpazi(ImponibileNE), 9)
                            Dato(13) = VBL(TogliSpazi(ImpostaNE), 9)
                            Dato(14) = "0"

                            Dato(15) = VBL(TogliSpazi(ImponibileNN), 9)
                            Dato(16) = VBL(TogliSpazi(ImpostaNN), 9)


                            ' As in the first pass, any slot from 7 to 16 that is not numeric
                            ' becomes 0 before the row is added.
                            For i As Integer = 7 To 16
                                If IsNumeric(Dato(i)) = False Then
                                    Dato(i) = 0
                                Else
                                    Dato(i) = CLng(Dato(i))
                                End If
                            Next

                            ' The log text carries the same FA label as the first pass, so the log
                            ' does not tell which pass wrote the entry.
                            If Trim(CFA & PIVA) = "" Then
                                CreaLog("FA - Operazioni documentate da fattura esposte in forma aggregata: Il codice anagrafico " & rsClientiFornitori.Fields("codiceana").Value & " non ha né partita iva né codice fiscale")
                            End If

                            frmModello.AggiungiRiga(rptc, False, Dato(1), Dato(2), Dato(3), Dato(4), Dato(5), Dato(6), Dato(7), Dato(8), Dato(9), Dato(10), Dato(11), Dato(12), Dato(13), Dato(14), Dato(15), Dato(16))
                        End If

                        ' Advances only for customers that passed the grid check.
                        frmModello.pgbTempo.Value = frmModello.pgbTempo.Value + 1
                    End If
                End If
            End If
            rsClientiFornitori.MoveNext()
        End While
        rsClientiFornitori.Close()
        rsClientiFornitori = Nothing

        ' DoEvents lets pending UI work run before the totals are computed. CalcolaTotali runs
        ' once on the FA grid after both passes have added their rows.
        System.Windows.Forms.Application.DoEvents()
        Call frmModello.CalcolaTotali(rptc)

        '*************************************************************
        '// QUADRO BL - CLIENTI ESTERI
        '*************************************************************

        'Re-istanzio il recordset
        rsClientiFornitori = New ADODB.RecordsetClass

        'Imposto il riferimento della griglia
        rptc = frmModello.rptcBL

        '/////////////////////////////////////
        '// Carico i Clienti
        '/////////////////////////////////////
        rsClientiFornitori.Open("SELECT CODICEANA, PARTITAIVA, CODICEFISCALE FROM TESTATEDOC WHERE CODICEAZ=" & CodAnaAzienda & " AND YEAR(DataFattura)=" & AnnoDAimportare & " GROUP BY CODICEANA, PARTITAIVA, CODICEFISCALE ORDER BY CODICEANA", BaseMondoAbacoParcellazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

        ' From here on, rptc points to rptcBL, so every row below lands in the BL grid. The
        ' customer list comes from the same query as the domestic passes.
        If rsClientiFornitori.EOF = False Then
            '// NUMERO RECORD MOLTO PICCOLO
            rsClientiFornitori.MoveLast()
            rsClientiFornitori.MoveFirst()
            ' The bar's maximum is reset for the foreign-customer list. This query is the same
            ' customer list as the domestic passes.
            frmModello.pgbTempo.Maximum = rsClientiFornitori.RecordCount + 1
            frmModello.pgbTempo.Value = frmModello.pgbTempo.Minimum
        End If

        While rsClientiFornitori.EOF = False
            ' Empty identifiers skip the customer here too. Below, only customers that AnaEstera
            ' reports as foreign and AnaEsteraBL_o_Intra reports as neither BL nor intra get a
            ' row.
            If Len(rsClientiFornitori.Fields("PARTITAIVA").Value) = 0 And Len(rsClientiFornitori.Fields("CODICEFISCALE").Value) = 0 Then
                ''ESCLUDO IL CLIENTE
            Else
                ' The reset is repeated for each customer, so a previous customer's True flag
                ' cannot cause a row for this one.
                ImportaCliente = False
                ''SOLO I CLIENTI ESTERI
                If AnaEstera(rsClientiFornitori.Fields("CODICEANA").Value, "C") = True Then
                    'CONTROLLA SE IL CLIENTE E' INTRA O BL
                    If AnaEsteraBL_o_Intra(rsClientiFornitori.Fields("CODICEANA").Value, "C") = False Then
                        ' SvuotaDato clears every slot, so slots 1 to 6 and any master field
                        ' without data stay empty strings in the BL row.
                        Call SvuotaDato()

                        rsAnag = New ADODB.RecordsetClass
                        ' CODICEANA is concatenated unquoted into the CLIENTI lookup. If no record
                        ' is found, slots 7 to 10 stay empty, but the totals are still computed
                        ' and the row can still be added.
                        rsAnag.Open("SELECT * FROM CLIENTI WHERE CodiceAna=" & rsClientiFornitori.Fields("codiceana").Value & "", BaseMondoAbacoParcellazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

                        ' The name is cut to 60 characters, the city and the address to 40, and
                        ' the state code to 3. The civic number is added after a space and the
                        ' result cut to 40 again, so a 38-character street plus "12" ends as the
                        ' street, a space and "1". The state code comes from
                        ' CodiceStato_da_CODICESTERO, which returns "000" when no StatiEsteri row
                        ' matches.
                        If rsAnag.EOF = False Then

                            'RAGIONE SOCIALE
                            If Not IsDBNull(rsAnag.Fields("RagioneSociale").Value) Then Dato(7) = VBL(rsAnag.Fields("RagioneSociale").Value, 60)
                            'CITTA'
                            If Not IsDBNull(rsAnag.Fields("Comune").Value) Then Dato(8) = VBL(rsAnag.Fields("Comune").Value, 40)
                            ' CODICE STATO
                            Dato(9) = VBL(TogliSpazi(CodiceStato_da_CODICESTERO(CInt(rsAnag.Fields("CODICESTERO").Value))), 3)
                            'INDIRIZZO
                            If Not IsDBNull(rsAnag.Fields("Indirizzo").Value) Then Dato(10) = VBL(rsAnag.Fields("Indirizzo").Value, 40)
                            'INDIRIZZO E NUMERO CIVICO
                            If Not IsDBNull(rsAnag.Fields("NumeroCivico").Value) Then Dato(10) = VBL(Dato(10) & " " & rsAnag.Fields("NumeroCivico").Value, 40)

                        End If
                        ' Slots 11 to 14 start empty. Slot 13 is set to "X" further down only if
                        ' the customer has qualifying lines.
                        Dato(11) = ""

                        ' rsAnag is closed here and a new instance is created for the next foreign
                        ' counterparty.
                        rsAnag.Close()

                        Dato(12) = ""
                        Dato(13) = ""
                        Dato(14) = ""

                        ' The accumulators are zeroed after the master lookup and before the
                        ' document queries, so only this customer's documents go into its totals.
                        TotaleN = 0
                        TotaleNA = 0
                        ImponibileFE = 0
                        ImponibileNE = 0
                        ImpostaFE = 0
                        ImpostaNE = 0
                        ImponibileFA = 0
                        ImponibileNN = 0
                        ImpostaFA = 0
                        ImpostaNN = 0

                        '////////////////////////////////////////
                        '// LEGGO I DATI DELLE FATTURE EMESSE CON CLIENTE 
                        '////////////////////////////////////////
                        rsLetturaTestata = New ADODB.RecordsetClass
                        ' The same sales query as the first pass, run for a foreign customer.
                        rsLetturaTestata.Open("SELECT * FROM TESTATEDOC WHERE CODICEAZ=" & CodAnaAzienda & " AND YEAR(DataFattura)=" & AnnoDAimportare & " AND CODICEANA=" & rsClientiFornitori.Fields("CODICEANA").Value & " AND (TIPODOC='1' OR TIPODOC='2' OR TIPODOC='4')", BaseMondoAbacoParcellazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

                        Dim bIvaDaConsiderare As Boolean
                        bIvaDaConsiderare = False

                        While rsLetturaTestata.EOF = False
                            bIvaDaConsiderare = False
                            '''RIGO1
                            If Not IsDBNull(rsLetturaTestata.Fields("CodIVA1").Value) Then
                                If CodiceIVADaconsiderare(rsLetturaTestata.Fields("CodIVA1").Value) = True Then
                                    bIvaDaConsiderare = True
                                End If
                            End If
                            If bIvaDaConsiderare = True Then
                                ImportaCliente = True
                                If rsLetturaTestata.Fields("tipodoc").Value = "2" Then
                                    TotaleNA = TotaleNA + 1
                                    ImponibileNN = ImponibileNN + CLng(rsLetturaTestata.Fields("Imponibile1").Value)
                                    ImpostaNN = ImpostaNN + CLng(rsLetturaTestata.Fields("Imposta1").Value)
                                Else
                                    TotaleN = TotaleN + 1
                                    ImponibileFE = ImponibileFE + CLng(rsLetturaTestata.Fields("Imponibile1").Value)
                                    ImpostaFE = ImpostaFE + CLng(rsLetturaTestata.Fields("Imposta1").Value)
                                End If
                            End If

                            bIvaDaConsiderare = False

                            '''RIGO2
                            If Not IsDBNull(rsLetturaTestata.Fields("CodIVA2").Value) Then
                                If CodiceIVADaconsiderare(rsLetturaTestata.Fields("CodIVA2").Value) = True Then
                                    bIvaDaConsiderare = True
                                End If
                            End If
                            If bIvaDaConsiderare = True Then
                                ImportaCliente = True
                                If rsLetturaTestata.Fields("tipodoc").Value = "2" Then
                                    ImponibileNN = ImponibileNN + CLng(rsLetturaTestata.Fields("Imponibile2").Value)
                                    ImpostaNN = ImpostaNN + CLng(rsLetturaTestata.Fields("Imposta2").Value)
                                Else
                                    ImponibileFE = ImponibileFE + CLng(rsLetturaTestata.Fields("Imponibile2").Value)
                                    ImpostaFE = ImpostaFE + CLng(rsLetturaTestata.Fields("Imposta2").Value)
                                End If
                            End If

                            bIvaDaConsiderare = False

                            '''RIGO3
                            If Not IsDBNull(rsLetturaTestata.Fields("CodIVA3").Value) Then
                                If CodiceIVADaconsiderare(rsLetturaTestata.Fields("CodIVA3").Value) = True Then
                                    bIvaDaConsiderare = True
                                End If
                            End If
                            If bIvaDaConsiderare = True Then
                                ImportaCliente = True
                                If rsLetturaTestata.Fields("tipodoc").Value = "2" Then
                                    ImponibileNN = ImponibileNN + CLng(rsLetturaTestata.Fields("Imponibile3").Value)
                                    ImpostaNN = ImpostaNN + CLng(rsLetturaTestata.Fields("Imposta3").Value)
                                Else
                                    ImponibileFE = ImponibileFE + CLng(rsLetturaTestata.Fields("Imponibile3").Value)
                                    ImpostaFE = ImpostaFE + CLng(rsLetturaTestata.Fields("Imposta3").Value)
                                End If
                            End If

                            bIvaDaConsiderare = False

                            '''RIGO4
                            If Not IsDBNull(rsLetturaTestata.Fields("CodIVA4").Value) Then
                                If CodiceIVADaconsiderare(rsLetturaTestata.Fields("CodIVA4").Value) = True Then
                                    bIvaDaConsiderare = True
                                End If
                            End If
                            If bIvaDaConsiderare = True Then
                                ImportaCliente = True
                                If rsLetturaTestata.Fields("tipodoc").Value = "2" Then
                                    ImponibileNN = ImponibileNN + CLng(rsLetturaTestata.Fields("Imponibile4").Value)
                                    ImpostaNN = ImpostaNN + CLng(rsLetturaTestata.Fields("Imposta4").Value)
                                Else
                                    ImponibileFE = ImponibileFE + CLng(rsLetturaTestata.Fields("Imponibile4").Value)
                                    ImpostaFE = ImpostaFE + CLng(rsLetturaTestata.Fields("Imposta4").Value)
                                End If
                            End If

                            bIvaDaConsiderare = False

                            '''RIGO5
                            If Not IsDBNull(rsLetturaTestata.Fields("CodIVA5").Value) Then
                                If CodiceIVADaconsiderare(rsLetturaTestata.Fields("CodIVA5").Value) = True Then
                                    bIvaDaConsiderare = True
                                End If
                            End If
                            If bIvaDaConsiderare = True Then
                                ImportaCliente = True
                                If rsLetturaTestata.Fields("tipodoc").Value = "2" Then
                                    ImponibileNN = ImponibileNN + CLng(rsLetturaTestata.Fields("Imponibile5").Value)
                                    ImpostaNN = ImpostaNN + CLng(rsLetturaTestata.Fields("Imposta5").Value)
                                Else
                                    ImponibileFE = ImponibileFE + CLng(rsLetturaTestata.Fields("Imponibile5").Value)
                                    ImpostaFE = ImpostaFE + CLng(rsLetturaTestata.Fields("Imposta5").Value)
                                End If
                            End If

                            rsLetturaTestata.MoveNext()
                        End While
                        rsLetturaTestata.Close()
                        rsLetturaTestata = Nothing

                        '********************************************
                        '// LEGGO I DATI DELLE FATTURE CON FORNITORI 
                        '********************************************
                        rsLetturaTestata = New ADODB.RecordsetClass
                        ' Purchases are matched on the header's codice fiscale and partita IVA
                        ' text, as in the first pass.
                        rsLetturaTestata.Open("SELECT * FROM TESTATEDOCACQ WHERE CODICEAZ=" & CodAnaAzienda & " AND YEAR(DATAOPERAZIONE)=" & AnnoDAimportare & " AND CODICEFISCALE='" & TestoSQL(rsClientiFornitori.Fields("CODICEFISCALE").Value) & "'  AND PARTITAIVA='" & TestoSQL(rsClientiFornitori.Fields("PARTITAIVA").Value) & "' AND (TIPODOC='A' OR TIPODOC='N')", BaseMondoAbacoParcellazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

                        While rsLetturaTestata.EOF = False
                            bIvaDaConsiderare = False
                            '''RIGO1
                            If Not IsDBNull(rsLetturaTestata.Fields("CodIVA1").Value) Then
                                If CodiceIVADaconsiderare(rsLetturaTestata.Fields("CodIVA1").Value) = True Then
                                    bIvaDaConsiderare = True
                                End If
                            End If
                            If bIvaDaConsiderare = True Then
                                ImportaCliente = True
                                ' Here 'N' increments TotaleNA and 'A' increments TotaleN, as in
                                ' the second pass. Neither counter is written to the BL row, so
                                ' only the amounts reach the grid.
                                If rsLetturaTestata.Fields("tipodoc").Value = "N" Then
                                    TotaleNA = TotaleNA + 1
                                    ImponibileNE = ImponibileNE + CLng(rsLetturaTestata.Fields("Imponibile1").Value)
                                    ImpostaNE = ImpostaNE + CLng(rsLetturaTestata.Fields("Imposta1").Value)
                                Else
                                    TotaleN = TotaleN + 1
                                    ImponibileFA = ImponibileFA + CLng(rsLetturaTestata.Fields("Imponibile1").Value)
                                    ImpostaFA = ImpostaFA + CLng(rsLetturaTestata.Fields("Imposta1").Value)
                                End If
                            End If

                            bIvaDaConsiderare = False

                            '''RIGO2
                            If Not IsDBNull(rsLetturaTestata.Fields("CodIVA2").Value) Then
                                If CodiceIVADaconsiderare(rsLetturaTestata.Fields("CodIVA2").Value) = True Then
                                    bIvaDaConsiderare = True
                                End If
                            End If
                            If bIvaDaConsiderare = True Then
                                ImportaCliente = True
                                If rsLetturaTestata.Fields("tipodoc").Value = "N" Then
                                    ImponibileNE = ImponibileNE + CLng(rsLetturaTestata.Fields("Imponibile2").Value)
                                    ImpostaNE = ImpostaNE + CLng(rsLetturaTestata.Fields("Imposta2").Value)
                                Else
                                    ImponibileFA = ImponibileFA + CLng(rsLetturaTestata.Fields("Imponibile2").Value)
                                    ImpostaFA = ImpostaFA + CLng(rsLetturaTestata.Fields("Imposta2").Value)
                                End If
                            End If

                            bIvaDaConsiderare = False

                            '''RIGO3
                            If Not IsDBNull(rsLetturaTestata.Fields("CodIVA3").Value) Then
                                If CodiceIVADaconsiderare(rsLetturaTestata.Fields("CodIVA3").Value) = True Then
                                    bIvaDaConsiderare = True
                                End If
                            End If
                            If bIvaDaConsiderare = True Then
                                ImportaCliente = True
                                If rsLetturaTestata.Fields("tipodoc").Value = "N" Then
                                    ImponibileNE = ImponibileNE + CLng(rsLetturaTestata.Fields("Imponibile3").Value)
                                    ImpostaNE = ImpostaNE + CLng(rsLetturaTestata.Fields("Imposta3").Value)
                                Else
                                    ImponibileFA = ImponibileFA + CLng(rsLetturaTestata.Fields("Imponibile3").Value)
                                    ImpostaFA = ImpostaFA + CLng(rsLetturaTestata.Fields("Imposta3").Value)
                                End If
                            End If

                            bIvaDaConsiderare = False

                            '''RIGO4
                            If Not IsDBNull(rsLetturaTestata.Fields("CodIVA4").Value) Then
                                If CodiceIVADaconsiderare(rsLetturaTestata.Fields("CodIVA4").Value) = True Then
                                    bIvaDaConsiderare = True
                                End If
                            End If
                            If bIvaDaConsiderare = True Then
                                ImportaCliente = True
                                If rsLetturaTestata.Fields("tipodoc").Value = "N" Then
                                    ImponibileNE = ImponibileNE + CLng(rsLetturaTestata.Fields("Imponibile4").Value)
                                    ImpostaNE = ImpostaNE + CLng(rsLetturaTestata.Fields("Imposta4").Value)
                                Else
                                    ImponibileFA = ImponibileFA + CLng(rsLetturaTestata.Fields("Imponibile4").Value)
                                    ImpostaFA = ImpostaFA + CLng(rsLetturaTestata.Fields("Imposta4").Value)
                                End If
                            End If

                            bIvaDaConsiderare = False

                            '''RIGO5
                            If Not IsDBNull(rsLetturaTestata.Fields("CodIVA5").Value) Then
                                If CodiceIVADaconsiderare(rsLetturaTestata.Fields("CodIVA5").Value) = True Then
                                    bIvaDaConsiderare = True
                                End If
                            End If
                            If bIvaDaConsiderare = True Then
                                ImportaCliente = True
                                If rsLetturaTestata.Fields("tipodoc").Value = "N" Then
                                    ImponibileNE = ImponibileNE + CLng(rsLetturaTestata.Fields("Imponibile5").Value)
                                    ImpostaNE = ImpostaNE + CLng(rsLetturaTestata.Fields("Imposta5").Value)
                                Else
                                    ImponibileFA = ImponibileFA + CLng(rsLetturaTestata.Fields("Imponibile5").Value)
                                    ImpostaFA = ImpostaFA + CLng(rsLetturaTestata.Fields("Imposta5").Value)
                                End If
                            End If

                            rsLetturaTestata.MoveNext()
                        End While
                        rsLetturaTestata.Close()
                        rsLetturaTestata = Nothing

                        '//Inserimento dati in tabella
                        If ImportaCliente = True Then
                            ' Slot 13 "X" marks a customer row, while supplier rows below mark
                            ' slot 14. Amounts start at slot 15. Slots 17, 18 and 23 are fixed at
                            ' "0", and no document counts appear in BL rows.
                            Dato(13) = "X"
                            'Imponibile FE
                            Dato(15) = VBL(TogliSpazi(ImponibileFE), 9)
                            'imposta FE
                            Dato(16) = VBL(TogliSpazi(ImpostaFE), 9)

                            Dato(17) = "0"
                            Dato(18) = "0"

                            'Imponibile FA
                            Dato(19) = VBL(TogliSpazi(ImponibileFA), 9)
                            'imposta FA
                            Dato(20) = VBL(TogliSpazi(ImpostaFA), 9)

                            'Imponibile NE
                            Dato(21) = VBL(TogliSpazi(ImponibileNE), 9)
                            'imposta NE
                            Dato(22) = VBL(TogliSpazi(ImpostaNE), 9)

                            Dato(23) = "0"

                            'Imponibile NN
                            Dato(24) = VBL(TogliSpazi(ImponibileNN), 9)
                            'imposta NN
                            Dato(25) = VBL(TogliSpazi(ImpostaNN), 9)

                            ' Slots 15 to 25 are converted to Long the same way as in the FA
                            ' passes; for example the fixed "0" becomes 0. The identity slots are
                            ' left as text.
                            For i As Integer = 15 To 25
                                If IsNumeric(Dato(i)) = False Then
                                    Dato(i) = 0
                                Else
                                    Dato(i) = CLng(Dato(i))
                                End If
                            Next

                            ' Passes all 25 slots. The grid's column order has to match slot
                            ' order, including the empty slots 1 to 6.
                            frmModello.AggiungiRiga(rptc, False, Dato(1), Dato(2), Dato(3), Dato(4), Dato(5), Dato(6), Dato(7), Dato(8), Dato(9), Dato(10), Dato(11), Dato(12), Dato(13), Dato(14), Dato(15), Dato(16), Dato(17), Dato(18), Dato(19), Dato(20), Dato(21), Dato(22), Dato(23), Dato(24), Dato(25))
                        End If

                    End If
                End If
                ' In this pass the bar advances for every counterparty with an identifier, foreign
                ' or not.
                frmModello.pgbTempo.Value = frmModello.pgbTempo.Value + 1
            End If
            rsClientiFornitori.MoveNext()
        End While
        rsClientiFornitori.Close()
        rsClientiFornitori = Nothing

        '*************************************************************
        '// QUADRO BL - FORNITORI ESTERI
        '*************************************************************

        'Re-istanzio il recordset
        rsClientiFornitori = New ADODB.RecordsetClass

        '/////////////////////////////////////
        '// Carico tutti i Fornitori
        '/////////////////////////////////////
        rsClientiFornitori.Open("SELECT CODICEANA, PARTITAIVA, CODICEFISCALE FROM TESTATEDOCACQ WHERE CODICEAZ=" & CodAnaAzienda & " AND YEAR(DataFattura)=" & AnnoDAimportare & " GROUP BY CODICEANA, PARTITAIVA, CODICEFISCALE ORDER BY CODICEANA", BaseMondoAbacoParcellazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

        ' The supplier list is taken from purchase headers and filtered on YEAR(DataFattura),
        ' while the document queries below select by YEAR(DATAOPERAZIONE). A supplier is listed by
        ' invoice year, and its documents are read by operation year.
        If rsClientiFornitori.EOF = False Then
            '// NUMERO RECORD MOLTO PICCOLO
            rsClientiFornitori.MoveLast()
            rsClientiFornitori.MoveFirst()
            frmModello.pgbTempo.Maximum = rsClientiFornitori.RecordCount + 1
            frmModello.pgbTempo.Value = frmModello.pgbTempo.Minimum
        End If

        While rsClientiFornitori.EOF = False
            ' Same exclusion as for customers: both identifiers empty means the supplier is
            ' skipped and the bar does not move.
            If Len(rsClientiFornitori.Fields("PARTITAIVA").Value) = 0 And Len(rsClientiFornitori.Fields("CODICEFISCALE").Value) = 0 Then
                ''ESCLUDO IL FORNITORE
            Else
                ImportaCliente = False
                ''SOLO I FORNITORI ESTERI
                If AnaEstera(rsClientiFornitori.Fields("CODICEANA").Value, "F") = True Then
                    'CONTROLLA SE IL FORNITORE E' INTRA O BL
                    If AnaEsteraBL_o_Intra(rsClientiFornitori.Fields("CODICEANA").Value, "F") = False Then
                        ' From here the supplier is foreign and neither BL nor intra, and the
                        ' slots start empty.
                        Call SvuotaDato()

                        rsAnag = New ADODB.RecordsetClass
                        ' The supplier master record comes from FORNITORI. It fills slots 7 to 10
                        ' with the same limits as for customers.
                        rsAnag.Open("SELECT * FROM FORNITORI WHERE CodiceAna=" & rsClientiFornitori.Fields("codiceana").Value & "", BaseMondoAbacoParcellazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

                        If rsAnag.EOF = False Then

                            'RAGIONE SOCIALE
                            If Not IsDBNull(rsAnag.Fields("RagioneSociale").Value) Then Dato(7) = VBL(rsAnag.Fields("RagioneSociale").Value, 60)
                            'CITTA'
                            If Not IsDBNull(rsAnag.Fields("Comune").Value) Then Dato(8) = VBL(rsAnag.Fields("Comune").Value, 40)
                            ' CODICE STATO
                            Dato(9) = VBL(TogliSpazi(CodiceStato_da_CODICESTERO(CInt(rsAnag.Fields("CODICESTERO").Value))), 3)
                            'INDIRIZZO
                            If Not IsDBNull(rsAnag.Fields("Indirizzo").Value) Then Dato(10) = VBL(rsAnag.Fields("Indirizzo").Value, 40)
                            'INDIRIZZO E NUMERO CIVICO
                            If Not IsDBNull(rsAnag.Fields("NumeroCivico").Value) Then Dato(10) = VBL(Dato(10) & " " & rsAnag.Fields("NumeroCivico").Value, 40)

                        End If
                        Dato(11) = ""

                        rsAnag.Close()

                        Dato(12) = ""
                        Dato(13) = ""
                        Dato(14) = ""

                        ' The accumulators are zeroed even when the name check below skips the
                        ' document reading, so a skipped supplier has no leftover totals.
                        TotaleN = 0
                        TotaleNA = 0
                        ImponibileFE = 0
                        ImponibileNE = 0
                        ImpostaFE = 0
                        ImpostaNE = 0
                        ImponibileFA = 0
                        ImponibileNN = 0
                        ImpostaFA = 0
                        ImpostaNN = 0

                        Dim bIvaDaConsiderare As Boolean
                        bIvaDaConsiderare = False

                        '// CONTROLLO CHE IL FORNITORE NON SIA GIA' STATO INSERITO PER RAGIONE SOCIALE
                        If CercaRAGSOCInItem(rptc, 7, Dato(7)) Is Nothing Then

                            '****************************************************************
                            '// *********** FATTURE CON FORNITORI ***********
                            '****************************************************************
                            rsLetturaTestata = New ADODB.RecordsetClass

                            ' Reached only when CercaRAGSOCInItem returns Nothing for column 7 of
                            ' the BL grid and this name. The grid already holds the customer rows
                            ' added above. A supplier whose name returns a result, whether from a
                            ' customer row or an earlier supplier, keeps ImportaCliente False and
                            ' adds no row.
                            rsLetturaTestata.Open("SELECT * FROM TESTATEDOCACQ WHERE CODICEAZ=" & CodAnaAzienda & " AND YEAR(DATAOPERAZIONE)=" & AnnoDAimportare & " AND CODICEFISCALE='" & TestoSQL(rsClientiFornitori.Fields("CODICEFISCALE").Value) & "'  AND PARTITAIVA='" & TestoSQL(rsClientiFornitori.Fields("PARTITAIVA").Value) & "' AND (TIPODOC='A' OR TIPODOC='N')", BaseMondoAbacoParcellazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

                            ' Only purchase headers are read, so the FE and NN amounts stay 0 in
                            ' supplier rows.
                            While rsLetturaTestata.EOF = False
                                bIvaDaConsiderare = False
                                '''RIGO1
                                If Not IsDBNull(rsLetturaTestata.Fields("CodIVA1").Value) Then
                                    If CodiceIVADaconsiderare(rsLetturaTestata.Fields("CodIVA1").Value) = True Then
                                        bIvaDaConsiderare = True
                                    End If
                                End If
                                If bIvaDaConsiderare = True Then
                                    ImportaCliente = True
                                    If rsLetturaTestata.Fields("tipodoc").Value = "N" Then
                                        TotaleNA = TotaleNA + 1
                                        ImponibileNE = ImponibileNE + CLng(rsLetturaTestata.Fields("Imponibile1").Value)
                                        ImpostaNE = ImpostaNE + CLng(rsLetturaTestata.Fields("Imposta1").Value)
                                    Else
                                        TotaleN = TotaleN + 1
                                        ImponibileFA = ImponibileFA + CLng(rsLetturaTestata.Fields("Imponibile1").Value)
                                        ImpostaFA = ImpostaFA + CLng(rsLetturaTestata.Fields("Imposta1").Value)
                                    End If
                                End If

                                bIvaDaConsiderare = False

                                '''RIGO2
                                If Not IsDBNull(rsLetturaTestata.Fields("CodIVA2").Value) Then
                                    If CodiceIVADaconsiderare(rsLetturaTestata.Fields("CodIVA2").Value) = True Then
                                        bIvaDaConsiderare = True
                                    End If
                                End If
                                If bIvaDaConsiderare = True Then
                                    ImportaCliente = True
                                    If rsLetturaTestata.Fields("tipodoc").Value = "N" Then
                                        ImponibileNE = ImponibileNE + CLng(rsLetturaTestata.Fields("Imponibile2").Value)
                                        ImpostaNE = ImpostaNE + CLng(rsLetturaTestata.Fields("Imposta2").Value)
                                    Else
                                        ImponibileFA = ImponibileFA + CLng(rsLetturaTestata.Fields("Imponibile2").Value)
                                        ImpostaFA = ImpostaFA + CLng(rsLetturaTestata.Fields("Imposta2").Value)
                                    End If
                                End If

                                bIvaDaConsiderare = False

                                '''RIGO3
                                If Not IsDBNull(rsLetturaTestata.Fields("CodIVA3").Value) Then
                                    If CodiceIVADaconsiderare(rsLetturaTestata.Fields("CodIVA3").Value) = True Then
                                        bIvaDaConsiderare = True
                                    End If
                                End If
                                If bIvaDaConsiderare = True Then
                                    ImportaCliente = True
                                    If rsLetturaTestata.Fields("tipodoc").Value = "N" Then
                                        ImponibileNE = ImponibileNE + CLng(rsLetturaTestata.Fields("Imponibile3").Value)
                                        ImpostaNE = ImpostaNE + CLng(rsLetturaTestata.Fields("Imposta3").Value)
                                    Else
                                        ImponibileFA = ImponibileFA + CLng(rsLetturaTestata.Fields("Imponibile3").Value)
                                        ImpostaFA = ImpostaFA + CLng(rsLetturaTestata.Fields("Imposta3").Value)
                                    End If
                                End If

                                bIvaDaConsiderare = False

                                '''RIGO4
                                If Not IsDBNull(rsLetturaTestata.Fields("CodIVA4").Value) Then
                                    If CodiceIVADaconsiderare(rsLetturaTestata.Fields("CodIVA4").Value) = True Then
                                        bIvaDaConsiderare = True
                                    End If
                                End If
                                If bIvaDaConsiderare = True Then
                                    ImportaCliente = True
                                    If rsLetturaTestata.Fields("tipodoc").Value = "N" Then
                                        ImponibileNE = ImponibileNE + CLng(rsLetturaTestata.Fields("Imponibile4").Value)
                                        ImpostaNE = ImpostaNE + CLng(rsLetturaTestata.Fields("Imposta4").Value)
                                    Else
                                        ImponibileFA = ImponibileFA + CLng(rsLetturaTestata.Fields("Imponibile4").Value)
                                        ImpostaFA = ImpostaFA + CLng(rsLetturaTestata.Fields("Imposta4").Value)
                                    End If
                                End If

                                bIvaDaConsiderare = False

                                '''RIGO5
                                If Not IsDBNull(rsLetturaTestata.Fields("CodIVA5").Value) Then
                                    If CodiceIVADaconsiderare(rsLetturaTestata.Fields("CodIVA5").Value) = True Then
                                        bIvaDaConsiderare = True
                                    End If
                                End If
                                If bIvaDaConsiderare = True Then
                                    ImportaCliente = True
                                    If rsLetturaTestata.Fields("tipodoc").Value = "N" Then
                                        ImponibileNE = ImponibileNE + CLng(rsLetturaTestata.Fields("Imponibile5").Value)
                                        ImpostaNE = ImpostaNE + CLng(rsLetturaTestata.Fields("Imposta5").Value)
                                    Else
                                        ImponibileFA = ImponibileFA + CLng(rsLetturaTestata.Fields("Imponibile5").Value)
                                        ImpostaFA = ImpostaFA + CLng(rsLetturaTestata.Fields("Imposta5").Value)
                                    End If
                                End If

                                rsLetturaTestata.MoveNext()
                            End While
                            rsLetturaTestata.Close()
                            rsLetturaTestata = Nothing
                        End If

                        '//Inserimento dati in tabella
                        If ImportaCliente = True Then
                            ' Slot 14 "X" marks a supplier row, and slot 13 stays empty. The
                            ' remaining slots follow the customer layout.
                            Dato(14) = "X"
                            'Imponibile FE
                            Dato(15) = VBL(TogliSpazi(ImponibileFE), 9)
                            'imposta FE
                            Dato(16) = VBL(TogliSpazi(ImpostaFE), 9)

                            Dato(17) = "0"
                            Dato(18) = "0"

                            'Imponibile FA
                            Dato(19) = VBL(TogliSpazi(ImponibileFA), 9)
                            'imposta FA
                            Dato(20) = VBL(TogliSpazi(ImpostaFA), 9)

                            'Imponibile NE
                            Dato(21) = VBL(TogliSpazi(ImponibileNE), 9)
                            'imposta NE
                            Dato(22) = VBL(TogliSpazi(ImpostaNE), 9)

                            Dato(23) = "0"

                            'Imponibile NN
                            Dato(24) = VBL(TogliSpazi(ImponibileNN), 9)
                            'imposta NN
                            Dato(25) = VBL(TogliSpazi(ImpostaNN), 9)

                            For i As Integer = 15 To 25
                                If IsNumeric(Dato(i)) = False Then
                                    Dato(i) = 0
                                Else
                                    Dato(i) = CLng(Dato(i))
                                End If
                            Next

                            ' The same 25-slot call as for customers, so customer and supplier
                            ' rows share the BL grid's columns.
                            frmModello.AggiungiRiga(rptc, False, Dato(1), Dato(2), Dato(3), Dato(4), Dato(5), Dato(6), Dato(7), Dato(8), Dato(9), Dato(10), Dato(11), Dato(12), Dato(13), Dato(14), Dato(15), Dato(16), Dato(17), Dato(18), Dato(19), Dato(20), Dato(21), Dato(22), Dato(23), Dato(24), Dato(25))
                        End If

                    End If
                End If
                ' Advances for every supplier with an identifier, foreign or not.
                frmModello.pgbTempo.Value = frmModello.pgbTempo.Value + 1
            End If
            rsClientiFornitori.MoveNext()
        End While
        rsClientiFornitori.Close()
        rsClientiFornitori = Nothing

        System.Windows.Forms.Application.DoEvents()
        ' CalcolaTotali runs once on the BL grid and covers customer and supplier rows together.
        Call frmModello.CalcolaTotali(rptc)

        ' The form is re-enabled before the closing message box so the user can look at the grids
        ' afterwards. Any form state changed at the start is restored here.
        InsRigoDaImportazione = False
        frmModello.stbPanelLeftTempo.Visible = False
        frmModello.pgbTempo.Visible = False
        frmModello.Enabled = True
        frmModello.UseWaitCursor = False
        frmModello.Cursor = Cursors.Default

        System.Windows.Forms.Application.DoEvents()

        ' The log exists only if CreaLog ran during this import, because it was deleted at the
        ' start.
        If System.IO.File.Exists(DirFileLOG) = True Then
            If MsgBox("Riscontrate anomalie nei quadri importati. Vuoi visualizzare il file con le anomalie?", MsgBoxStyle.YesNo + MsgBoxStyle.Critical + MsgBoxStyle.Question, "Controllo Import Abaco") = MsgBoxResult.Yes Then
                ' ApriLink receives the log's full desktop path.
                ApriLink(DirFileLOG)
            End If
        Else
            MsgBox("Importazione terminata.", MsgBoxStyle.OkOnly + MsgBoxStyle.Information, "Importazione dati dettaglio Abaco")
        End If

        ' The connection is closed after the last query, so a later import depends on
        ' ApriDBMondoAbacoParcellazione at its start.
        BaseMondoAbacoParcellazione.Close()

        ' Exit Sub keeps normal flow from falling into the handler below.
        Exit Sub
GestisciError:
        Call GestioneERRORE("Importazione dati dettaglio Abaco")
        ' Resume Next continues at the statement after the one that failed, so the import
        ' completes with whatever data it could read.
        Resume Next
    End Sub

    ''' <summary>
    ''' Fills six detail grids in a fixed order, FE, FR, NE, NR, FN and SE, with one row per
    ''' document header. A single recordset is closed after each section and opened again with the
    ''' next query. Domestic counterparties feed FE, FR, NE and NR; FR also takes foreign suppliers
    ''' outside BL and intra. FN and SE take only foreign customers and suppliers outside BL and
    ''' intra. Each section ends with CalcolaTotali on its own grid.
    ''' </summary>
    Private Sub ImportaDettagliato()

        ' Same error policy as the aggregated import: a failing statement is reported through
        ' GestioneERRORE and execution continues at the next statement.
        On Error GoTo GestisciError

        ' A failed connection returns before the log is deleted or the form is disabled.
        If ApriDBMondoAbacoParcellazione() = False Then Exit Sub

        Dim PATHDESKTOP As String = System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)

        Dim DirFileLOG As String = PATHDESKTOP + "\abacospesometro2014.txt"

        ' The log is cleared so that at the end its existence shows only this run's anomalies.
        If System.IO.File.Exists(DirFileLOG) = True Then System.IO.File.Delete(DirFileLOG)

        Dim rptc As Janus.Windows.GridEX.GridEX
        ' rsTestate is opened, read and closed once per section. ADO allows Open again on a closed
        ' Recordset, so no new instance is needed between sections.
        Dim rsTestate As New ADODB.Recordset

        Dim AnnoDAimportare As String
        AnnoDAimportare = "2013"

        InsRigoDaImportazione = True
        frmModello.Enabled = False
        frmModello.UseWaitCursor = True
        frmModello.Cursor = Cursors.WaitCursor
        frmModello.stbPanelLeftTempo.Visible = True
        frmModello.pgbTempo.Visible = True
        Application.DoEvents()

        '****  Imposto il riferimento del rapporto   "Fatture emesse"
        rptc = frmModello.rptcFE

        '// *********** FATTURE EMESSE ***********
        '// Carico le fatture emesse
        rsTestate.Open("SELECT * FROM TESTATEDOC WHERE CODICEAZ=" & CodAnaAzienda & " AND YEAR(DATAFATTURA)=" & AnnoDAimportare & " AND (TIPODOC='1' OR TIPODOC='4'  OR TIPODOC='7'  OR TIPODOC='8')", BaseMondoAbacoParcellazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

        ' The progress bar is reset at the start of every section to that section's header count
        ' plus one.
        If rsTestate.EOF = False Then
            '// NUMERO RECORD MOLTO PICCOLO
            rsTestate.MoveLast()
            rsTestate.MoveFirst()
            frmModello.pgbTempo.Maximum = rsTestate.RecordCount + 1
            frmModello.pgbTempo.Value = frmModello.pgbTempo.Minimum
        End If

        Dim CFA As String, PIVA As String
        Dim Imponibile As Long, Imposta As Long
        ' Adds one FE row per sales header with TIPODOC '1', '4', '7' or '8' for a domestic
        ' customer. No ImportaCliente check is made here, so a header with no qualifying line
        ' still gets a row, with Imponibile and Imposta at 0.
        While rsTestate.EOF = False

            '// CONTROLLA SE IL CLIENTE E' ESTERO
            If AnaEstera(rsTestate.Fields("CODICEANA").Value, "C") = False Then
                ' Slots are cleared per header, so fields left unset below stay empty.
                Call SvuotaDato()
                ' The partita IVA comes from CLIENTI. The codice fiscale is fetched only when the
                ' partita IVA is blank after Trim, so slot 2 is empty whenever slot 1 has a value.
                PIVA = PIVAAna(rsTestate.Fields("CODICEANA").Value, "C")

                CFA = ""
                If Trim(PIVA) = "" Then
                    CFA = CFAAna(rsTestate.Fields("CODICEANA").Value, "C")
                End If

                'Calcolo Imponibile e imposta 
                Imponibile = 0
                ' Imponibile sums the taxable amounts and Imposta the tax over the five VAT lines
                ' whose code counts. A line with a NULL code is skipped, and each amount is rounded
                ' by CLng before it is added.
                Imposta = 0

                '//// RIGO1
                If Not IsDBNull(rsTestate.Fields("CodIVA1").Value) Then
                    If CodiceIVADaconsiderare(rsTestate.Fields("CodIVA1").Value) = True Then

                        Imponibile = Imponibile + CLng(rsTestate.Fields("Imponibile1").Value)
                        Imposta = Imposta + CLng(rsTestate.Fields("Imposta1").Value)
                    End If
                End If

                '//// RIGO2  
                If Not IsDBNull(rsTestate.Fields("CodIVA2").Value) Then
                    If CodiceIVADaconsiderare(rsTestate.Fields("CodIVA2").Value) = True Then

                        Imponibile = Imponibile + CLng(rsTestate.Fields("Imponibile2").Value)
                        Imposta = Imposta + CLng(rsTestate.Fields("Imposta2").Value)
                    End If
                End If

                '//// RIGO3  
                If Not IsDBNull(rsTestate.Fields("CodIVA3").Value) Then
                    If CodiceIVADaconsiderare(rsTestate.Fields("CodIVA3").Value) = True Then

                        Imponibile = Imponibile + CLng(rsTestate.Fields("Imponibile3").Value)
                        Imposta = Imposta + CLng(rsTestate.Fields("Imposta3").Value)
                    End If
                End If

                '//// RIGO4  
                If Not IsDBNull(rsTestate.Fields("CodIVA4").Value) Then
                    If CodiceIVADaconsiderare(rsTestate.Fields("CodIVA4").Value) = True Then

                        Imponibile = Imponibile + CLng(rsTestate.Fields("Imponibile4").Value)
                        Imposta = Imposta + CLng(rsTestate.Fields("Imposta4").Value)
                    End If
                End If

                '//// RIGO5  
                If Not IsDBNull(rsTestate.Fields("CodIVA5").Value) Then
                    If CodiceIVADaconsiderare(rsTestate.Fields("CodIVA5").Value) = True Then

                        Imponibile = Imponibile + CLng(rsTestate.Fields("Imponibile5").Value)
                        Imposta = Imposta + CLng(rsTestate.Fields("Imposta5").Value)
                    End If
                End If

                ' FE layout: slot 1 partita IVA (11 characters), slot 2 codice fiscale (16, upper
                ' case), slots 3 to 6 empty, slots 7 and 8 both the invoice date, slot 9 the
                ' invoice number (10 characters).
                Dato(1) = VBL(TogliSpazi(PIVA), 11)
                Dato(2) = UCase(VBL(TogliSpazi(CFA), 16))
                'NAZIONE
                Dato(3) = ""
                Dato(4) = ""
                Dato(5) = ""
                Dato(6) = ""
                'DATA FATTURA
                If Not IsDBNull(rsTestate.Fields("DataFattura").Value) Then Dato(7) = FormatDateTime(rsTestate.Fields("DataFattura").Value)
                ' FormatDateTime is called with its default general format: a date without a time
                ' shows as a short date, and a value with a time shows both.
                If Not IsDBNull(rsTestate.Fields("DataFattura").Value) Then Dato(8) = FormatDateTime(rsTestate.Fields("DataFattura").Value)
                'NUMERO FATTURA
                If Not IsDBNull(rsTestate.Fields("NumeroFattura").Value) Then Dato(9) = VBL(rsTestate.Fields("NumeroFattura").Value, 10)

                'Esportare gli elementi di FE
                Dato(10) = VBL(TogliSpazi(Imponibile), 9)
                ' Imponibile and Imposta become digit strings cut to 9 characters. They are not
                ' converted back to Long here, unlike in the aggregated passes.
                Dato(11) = VBL(TogliSpazi(Imposta), 9)

                ' The log line uses RAGIONESOCIALE from the document header and the registration
                ' number NTestata. The row is still added below.
                If Trim(CFA & PIVA) = "" Then
                    CreaLog("FE-Fatture emesse: La reg. N. " & CStr(rsTestate.Fields("NTestata").Value) & " doc. n." & Dato(9) & " del  " & Dato(7) & " con codice anagrafico " & rsTestate.Fields("RAGIONESOCIALE").Value & " non ha né partita iva né codice fiscale")
                End If

                ' Passes 11 slots, matching the FE grid's column order.
                frmModello.AggiungiRiga(rptc, False, Dato(1), Dato(2), Dato(3), Dato(4), Dato(5), Dato(6), Dato(7), Dato(8), Dato(9), Dato(10), Dato(11))

                ' DoEvents after each row keeps the disabled form repainting during long sections.
                System.Windows.Forms.Application.DoEvents()

            End If
            ' The bar advances for every header, including foreign ones that add no row, so it
            ' reaches its maximum minus one.
            frmModello.pgbTempo.Value = frmModello.pgbTempo.Value + 1

            rsTestate.MoveNext()
        End While
        rsTestate.Close()

        System.Windows.Forms.Application.DoEvents()
        ' CalcolaTotali runs on the FE grid before rptc is moved to the FR grid.
        Call frmModello.CalcolaTotali(rptc)

        '****  Imposto il riferimento del rapporto   "FATTURE RICEVUTE"
        rptc = frmModello.rptcFR

        '// *********** FATTURE RICEVUTE ***********
        '// Carico le fatture ricevute
        rsTestate.Open("SELECT * FROM TESTATEDOCACQ WHERE CODICEAZ=" & CodAnaAzienda & " AND YEAR(DATAOPERAZIONE)='" & AnnoDAimportare & "' AND TIPODOC='A'", BaseMondoAbacoParcellazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

        ' This query selects purchase headers of type 'A' by YEAR(DATAOPERAZIONE), compared with
        ' the year as a quoted literal.
        If rsTestate.EOF = False Then
            '// NUMERO RECORD MOLTO PICCOLO
            rsTestate.MoveLast()
            rsTestate.MoveFirst()
            frmModello.pgbTempo.Maximum = rsTestate.RecordCount + 1
            frmModello.pgbTempo.Value = frmModello.pgbTempo.Minimum
        End If


        ' A domestic supplier adds an FR row. A foreign supplier adds one only when
        ' AnaEsteraBL_o_Intra returns False, with the same layout. Foreign suppliers that are BL
        ' or intra add nothing.
        While rsTestate.EOF = False

            '// CONTROLLA SE IL FORNITORE E' ESTERO
            If AnaEstera(rsTestate.Fields("codiceana").Value, "F") = False Then
                Call SvuotaDato()
                ' For suppliers only the partita IVA is looked up, and slot 2 is always left empty
                ' in FR rows.
                PIVA = PIVAAna(rsTestate.Fields("codiceana").Value, "F")

                'Calcolo Imponibile e imposta 
                Imponibile = 0
                Imposta = 0

                '//// RIGO1
                If Not IsDBNull(rsTestate.Fields("CodIVA1").Value) Then
                    If CodiceIVADaconsiderare(rsTestate.Fields("CodIVA1").Value) = True Then

                        Imponibile = Imponibile + CLng(rsTestate.Fields("Imponibile1").Value)
                        Imposta = Imposta + CLng(rsTestate.Fields("Imposta1").Value)
                    End If
                End If

                '//// RIGO2  
                If Not IsDBNull(rsTestate.Fields("CodIVA2").Value) Then
                    If CodiceIVADaconsiderare(rsTestate.Fields("CodIVA2").Value) = True Then

                        Imponibile = Imponibile + CLng(rsTestate.Fields("Imponibile2").Value)
                        Imposta = Imposta + CLng(rsTestate.Fields("Imposta2").Value)
                    End If
                End If

                '//// RIGO3  
                If Not IsDBNull(rsTestate.Fields("CodIVA3").Value) Then
                    If CodiceIVADaconsiderare(rsTestate.Fields("CodIVA3").Value) = True Then

                        Imponibile = Imponibile + CLng(rsTestate.Fields("Imponibile3").Value)
                        Imposta = Imposta + CLng(rsTestate.Fields("Imposta3").Value)
                    End If
                End If

                '//// RIGO4  
                If Not IsDBNull(rsTestate.Fields("CodIVA4").Value) Then
                    If CodiceIVADaconsiderare(rsTestate.Fields("CodIVA4").Value) = True Then

                        Imponibile = Imponibile + CLng(rsTestate.Fields("Imponibile4").Value)
                        Imposta = Imposta + CLng(rsTestate.Fields("Imposta4").Value)
                    End If
                End If

                '//// RIGO5  
                If Not IsDBNull(rsTestate.Fields("CodIVA5").Value) Then
                    If CodiceIVADaconsiderare(rsTestate.Fields("CodIVA5").Value) = True Then

                        Imponibile = Imponibile + CLng(rsTestate.Fields("Imponibile5").Value)
                        Imposta = Imposta + CLng(rsTestate.Fields("Imposta5").Value)
                    End If
                End If

                ' FR layout: slot 1 partita IVA, slot 2 empty, slot 3 invoice date, slot 4
                ' operation date, slots 5 to 7 empty, slots 8 and 9 taxable amount and tax.
                Dato(1) = VBL(TogliSpazi(PIVA), 11)
                Dato(2) = ""

                'DATA FATTURA
                If Not IsDBNull(rsTestate.Fields("DataFattura").Value) Then Dato(3) = FormatDateTime(rsTestate.Fields("DataFattura").Value)
                'DATA OPERAZIONE
                If Not IsDBNull(rsTestate.Fields("DataOperazione").Value) Then Dato(4) = FormatDateTime(rsTestate.Fields("DataOperazione").Value)

                Dato(5) = ""
                Dato(6) = ""
                Dato(7) = ""

                Dato(8) = VBL(TogliSpazi(Imponibile), 9)
                Dato(9) = VBL(TogliSpazi(Imposta), 9)


                ' For received invoices only a missing partita IVA is logged, because no codice
                ' fiscale is looked up.
                If Trim(PIVA) = "" Then
                    CreaLog("FR-Fatture ricevute: La reg. N. " & CStr(rsTestate.Fields("NTestata").Value) & "  del  " & Dato(4) & " con codice anagrafico " & rsTestate.Fields("RAGIONESOCIALE").Value & " non ha partita iva.")
                End If

                frmModello.AggiungiRiga(rptc, False, Dato(1), Dato(2), Dato(3), Dato(4), Dato(5), Dato(6), Dato(7), Dato(8), Dato(9))
                System.Windows.Forms.Application.DoEvents()

            Else
                ' Foreign supplier branch: if AnaEsteraBL_o_Intra returns False, the totals and
                ' slots are built the same way as in the domestic branch.
                If AnaEsteraBL_o_Intra(rsTestate.Fields("CODICEANA").Value, "F") = False Then
                    PIVA = PIVAAna(rsTestate.Fields("CODICEANA").Value, "F")

                    'Calcolo Imponibile e imposta 
                    Imponibile = 0
                    Imposta = 0

                    '//// RIGO1
                    If Not IsDBNull(rsTestate.Fields("CodIVA1").Value) Then
                        If CodiceIVADaconsiderare(rsTestate.Fields("CodIVA1").Value) = True Then

                            Imponibile = Imponibile + CLng(rsTestate.Fields("Imponibile1").Value)
                            Imposta = Imposta + CLng(rsTestate.Fields("Imposta1").Value)
                        End If
                    End If

                    '//// RIGO2  
                    If Not IsDBNull(rsTestate.Fields("CodIVA2").Value) Then
                        If CodiceIVADaconsiderare(rsTestate.Fields("CodIVA2").Value) = True Then

                            Imponibile = Imponibile + CLng(rsTestate.Fields("Imponibile2").Value)
                            Imposta = Imposta + CLng(rsTestate.Fields("Imposta2").Value)
                        End If
                    End If

                    '//// RIGO3  
                    If Not IsDBNull(rsTestate.Fields("CodIVA3").Value) Then
                        If CodiceIVADaconsiderare(rsTestate.Fields("CodIVA3").Value) = True Then

                            Imponibile = Imponibile + CLng(rsTestate.Fields("Imponibile3").Value)
                            Imposta = Imposta + CLng(rsTestate.Fields("Imposta3").Value)
                        End If
                    End If

                    '//// RIGO4  
                    If Not IsDBNull(rsTestate.Fields("CodIVA4").Value) Then
                        If CodiceIVADaconsiderare(rsTestate.Fields("CodIVA4").Value) = True Then

                            Imponibile = Imponibile + CLng(rsTestate.Fields("Imponibile4").Value)
                            Imposta = Imposta + CLng(rsTestate.Fields("Imposta4").Value)
                        End If
                    End If

                    '//// RIGO5  
                    If Not IsDBNull(rsTestate.Fields("CodIVA5").Value) Then
                        If CodiceIVADaconsiderare(rsTestate.Fields("CodIVA5").Value) = True Then

                            Imponibile = Imponibile + CLng(rsTestate.Fields("Imponibile5").Value)
                            Imposta = Imposta + CLng(rsTestate.Fields("Imposta5").Value)
                        End If
                    End If

                    ' Same slot layout as the domestic branch, so both kinds of row line up in the
                    ' FR grid.
                    Dato(1) = VBL(TogliSpazi(PIVA), 11)
                    Dato(2) = ""

                    'DATA FATTURA
                    If Not IsDBNull(rsTestate.Fields("datafattura").Value) Then Dato(3) = FormatDateTime(rsTestate.Fields("datafattura").Value)
                    'DATA OPERAZIONE
                    If Not IsDBNull(rsTestate.Fields("DataOperazione").Value) Then Dato(4) = FormatDateTime(rsTestate.Fields("DataOperazione").Value)

                    Dato(5) = ""
                    Dato(6) = ""
                    Dato(7) = ""

                    Dato(8) = VBL(TogliSpazi(Imponibile), 9)
                    Dato(9) = VBL(TogliSpazi(Imposta), 9)

                    If Trim(PIVA) = "" Then
                        CreaLog("FR-Fatture ricevute: La reg. N. " & CStr(rsTestate.Fields("NTestata").Value) & "  del  " & Dato(4) & " con codice anagrafico " & rsTestate.Fields("RAGIONESOCIALE").Value & " non ha partita iva.")
                    End If

                    frmModello.AggiungiRiga(rptc, False, Dato(1), Dato(2), Dato(3), Dato(4), Dato(5), Dato(6), Dato(7), Dato(8), Dato(9))
                    System.Windows.Forms.Application.DoEvents()
                End If
            End If

            ' Advances for every header, whichever branch ran.
            frmModello.pgbTempo.Value = frmModello.pgbTempo.Value + 1

            rsTestate.MoveNext()
        End While
        rsTestate.Close()
        System.Windows.Forms.Application.DoEvents()

        Call frmModello.CalcolaTotali(rptc)

        '****  Imposto il riferimento del rapporto   "NOTE CREDITO EMESSE"
        rptc = frmModello.rptcNE

        '// *********** NOTE CREDITO EMESSE ***********
        '// Carico le note emesse
        rsTestate.Open("SELECT * FROM TESTATEDOC WHERE CODICEAZ=" & CodAnaAzienda & " AND YEAR(DATAFATTURA)=" & AnnoDAimportare & " AND TIPODOC='2'", BaseMondoAbacoParcellazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

        ' This section selects sales headers with TIPODOC '2' by invoice year.
        If rsTestate.EOF = False Then
            '// NUMERO RECORD MOLTO PICCOLO
            rsTestate.MoveLast()
            rsTestate.MoveFirst()
            frmModello.pgbTempo.Maximum = rsTestate.RecordCount + 1
            frmModello.pgbTempo.Value = frmModello.pgbTempo.Minimum
        End If

        ' One NE row per '2' header of a domestic customer. As in FE, a header with no qualifying
        ' line still adds a row with zero amounts.
        While rsTestate.EOF = False

            '// CONTROLLA SE IL CLIENTE E' ESTERO
            If AnaEstera(rsTestate.Fields("codiceana").Value, "C") = False Then
                Call SvuotaDato()
                'Carico i campi dei dati
                PIVA = PIVAAna(rsTestate.Fields("codiceana").Value, "C")

                ' The codice fiscale is fetched only when the partita IVA is empty, so at most one
                ' of slots 1 and 2 is filled.
                CFA = ""
                If PIVA = "" Then
                    CFA = CFAAna(rsTestate.Fields("codiceana").Value, "C")
                End If

                'Calcolo Imponibile e imposta 
                Imponibile = 0
                Imposta = 0

                '//// RIGO1
                If Not IsDBNull(rsTestate.Fields("CodIVA1").Value) Then
                    If CodiceIVADaconsiderare(rsTestate.Fields("CodIVA1").Value) = True Then

                        Imponibile = Imponibile + CLng(rsTestate.Fields("Imponibile1").Value)
                        Imposta = Imposta + CLng(rsTestate.Fields("Imposta1").Value)
                    End If
                End If

                '//// RIGO2  
                If Not IsDBNull(rsTestate.Fields("CodIVA2").Value) Then
                    If CodiceIVADaconsiderare(rsTestate.Fields("CodIVA2").Value) = True Then

                        Imponibile = Imponibile + CLng(rsTestate.Fields("Imponibile2").Value)
                        Imposta = Imposta + CLng(rsTestate.Fields("Imposta2").Value)
                    End If
                End If

                '//// RIGO3  
                If Not IsDBNull(rsTestate.Fields("CodIVA3").Value) Then
                    If CodiceIVADaconsiderare(rsTestate.Fields("CodIVA3").Value) = True Then

                        Imponibile = Imponibile + CLng(rsTestate.Fields("Imponibile3").Value)
                        Imposta = Imposta + CLng(rsTestate.Fields("Imposta3").Value)
                    End If
                End If

                '//// RIGO4  
                If Not IsDBNull(rsTestate.Fields("CodIVA4").Value) Then
                    If CodiceIVADaconsiderare(rsTestate.Fields("CodIVA4").Value) = True Then

                        Imponibile = Imponibile + CLng(rsTestate.Fields("Imponibile4").Value)
                        Imposta = Imposta + CLng(rsTestate.Fields("Imposta4").Value)
                    End If
                End If

                '//// RIGO5  
                If Not IsDBNull(rsTestate.Fields("CodIVA5").Value) Then
                    If CodiceIVADaconsiderare(rsTestate.Fields("CodIVA5").Value) = True Then

                        Imponibile = Imponibile + CLng(rsTestate.Fields("Imponibile5").Value)
                        Imposta = Imposta + CLng(rsTestate.Fields("Imposta5").Value)
                    End If
                End If

                ' NE layout: slot 1 partita IVA, slot 2 codice fiscale, slots 3 and 4 the document
                ' date, slot 5 number (10 characters), slots 6 and 7 taxable amount and tax.
                Dato(1) = VBL(TogliSpazi(PIVA), 11)

                Dato(2) = UCase(VBL(TogliSpazi(CFA), 16))
                If Not IsDBNull(rsTestate.Fields("datafattura").Value) Then Dato(3) = FormatDateTime(rsTestate.Fields("datafattura").Value)
                If Not IsDBNull(rsTestate.Fields("datafattura").Value) Then Dato(4) = FormatDateTime(rsTestate.Fields("datafattura").Value)
                If Not IsDBNull(rsTestate.Fields("NUMEROFATTURA").Value) Then Dato(5) = VBL(rsTestate.Fields("NUMEROFATTURA").Value, 10)
                Dato(6) = VBL(TogliSpazi(Imponibile), 9)
                Dato(7) = VBL(TogliSpazi(Imposta), 9)


                If Trim(CFA & PIVA) = "" Then
                    CreaLog("NE-Note variazione emesse: La reg. N. " & CStr(rsTestate.Fields("NTestata").Value) & " doc. n." & Dato(5) & " del  " & Dato(3) & " con codice anagrafico " & rsTestate.Fields("RAGIONESOCIALE").Value & " non ha ne partita iva ne codice fiscale")
                End If

                ' Passes 7 slots, matching the NE grid's column order.
                frmModello.AggiungiRiga(rptc, False, Dato(1), Dato(2), Dato(3), Dato(4), Dato(5), Dato(6), Dato(7))
                System.Windows.Forms.Application.DoEvents()
            End If
            ' Advances for every header, including foreign customers that add no row.
            frmModello.pgbTempo.Value = frmModello.pgbTempo.Value + 1
            rsTestate.MoveNext()
        End While
        'Chiudo il Recordset
        rsTestate.Close()
        System.Windows.Forms.Application.DoEvents()
        Call frmModello.CalcolaTotali(rptc)

        '****  Imposto il riferimento del rapporto   "NOTE CREDITO RICEVUTE"
        rptc = frmModello.rptcNR

        '// *********** NOTE CREDITO RICEVUTE ***********
        '// Carico le note ricevute
        rsTestate.Open("SELECT * FROM TESTATEDOCACQ WHERE CODICEAZ=" & CodAnaAzienda & " AND YEAR(DATAOPERAZIONE)='" & AnnoDAimportare & "' AND TIPODOC='N'", BaseMondoAbacoParcellazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

        ' This section selects purchase headers with TIPODOC 'N' by operation year.
        If rsTestate.EOF = False Then
            '// NUMERO RECORD MOLTO PICCOLO
            rsTestate.MoveLast()
            rsTestate.MoveFirst()
            frmModello.pgbTempo.Maximum = rsTestate.RecordCount + 1
            frmModello.pgbTempo.Value = frmModello.pgbTempo.Minimum
        End If


        ' One NR row per 'N' header from a domestic supplier. Foreign suppliers add nothing here,
        ' unlike in FR.
        While rsTestate.EOF = False

            '// CONTROLLA SE IL FORNITORE E' ESTERO
            If AnaEstera(rsTestate.Fields("codiceana").Value, "F") = False Then
                Call SvuotaDato()
                ' Only the partita IVA is looked up, and it is the only identifier written to NR
                ' rows.
                PIVA = PIVAAna(rsTestate.Fields("codiceana").Value, "F")

                'Calcolo Imponibile e imposta 
                Imponibile = 0
                Imposta = 0

                '//// RIGO1
                If Not IsDBNull(rsTestate.Fields("CodIVA1").Value) Then
                    If CodiceIVADaconsiderare(rsTestate.Fields("CodIVA1").Value) = True Then

                        Imponibile = Imponibile + CLng(rsTestate.Fields("Imponibile1").Value)
                        Imposta = Imposta + CLng(rsTestate.Fields("Imposta1").Value)
                    End If
                End If

                '//// RIGO2  
                If Not IsDBNull(rsTestate.Fields("CodIVA2").Value) Then
                    If CodiceIVADaconsiderare(rsTestate.Fields("CodIVA2").Value) = True Then

                        Imponibile = Imponibile + CLng(rsTestate.Fields("Imponibile2").Value)
                        Imposta = Imposta + CLng(rsTestate.Fields("Imposta2").Value)
                    End If
                End If

                '//// RIGO3  
                If Not IsDBNull(rsTestate.Fields("CodIVA3").Value) Then
                    If CodiceIVADaconsiderare(rsTestate.Fields("CodIVA3").Value) = True Then

                        Imponibile = Imponibile + CLng(rsTestate.Fields("Imponibile3").Value)
                        Imposta = Imposta + CLng(rsTestate.Fields("Imposta3").Value)
                    End If
                End If

                '//// RIGO4  
                If Not IsDBNull(rsTestate.Fields("CodIVA4").Value) Then
                    If CodiceIVADaconsiderare(rsTestate.Fields("CodIVA4").Value) = True Then

                        Imponibile = Imponibile + CLng(rsTestate.Fields("Imponibile4").Value)
                        Imposta = Imposta + CLng(rsTestate.Fields("Imposta4").Value)
                    End If
                End If

                '//// RIGO5  
                If Not IsDBNull(rsTestate.Fields("CodIVA5").Value) Then
                    If CodiceIVADaconsiderare(rsTestate.Fields("CodIVA5").Value) = True Then

                        Imponibile = Imponibile + CLng(rsTestate.Fields("Imponibile5").Value)
                        Imposta = Imposta + CLng(rsTestate.Fields("Imposta5").Value)
                    End If
                End If

                ' NR layout: slot 1 partita IVA, slot 2 invoice date, slot 3 operation date, slots
                ' 4 and 5 taxable amount and tax.
                Dato(1) = VBL(TogliSpazi(PIVA), 11)

                'DATA FATTURA
                If Not IsDBNull(rsTestate.Fields("datafattura").Value) Then Dato(2) = FormatDateTime(rsTestate.Fields("datafattura").Value)
                'DATA OPERAZIONE
                If Not IsDBNull(rsTestate.Fields("DataOperazione").Value) Then Dato(3) = FormatDateTime(rsTestate.Fields("DataOperazione").Value)

                Dato(4) = VBL(TogliSpazi(Imponibile), 9)
                Dato(5) = VBL(TogliSpazi(Imposta), 9)


                If Trim(PIVA) = "" Then
                    CreaLog("NR-Note variazione ricevute: La reg. N. " & CStr(rsTestate.Fields("NTestata").Value) & "  del  " & Dato(2) & " con codice anagrafico " & rsTestate.Fields("RAGIONESOCIALE").Value & " non ha partita iva.")
                End If

                ' Passes 5 slots, matching the NR grid's column order.
                frmModello.AggiungiRiga(rptc, False, Dato(1), Dato(2), Dato(3), Dato(4), Dato(5))
                System.Windows.Forms.Application.DoEvents()

                ' Here the bar advances only inside the domestic branch, so foreign headers do not
                ' move it.
                frmModello.pgbTempo.Value = frmModello.pgbTempo.Value + 1
            End If

            rsTestate.MoveNext()
        End While
        rsTestate.Close()
        System.Windows.Forms.Application.DoEvents()

        ' CalcolaTotali covers the NR grid before rptc moves to the FN grid.
        Call frmModello.CalcolaTotali(rptc)

        'FALLIMENTO: FN
        '****  Imposto il riferimento del rapporto   "FALLIMENTO"
        rptc = frmModello.rptcFN

        '// Carico le fatture emesse
        rsTestate.Open("SELECT * FROM TESTATEDOC WHERE CODICEAZ=" & CodAnaAzienda & " AND YEAR(DATAFATTURA)=" & AnnoDAimportare & " AND (TIPODOC='1' OR TIPODOC='4'  OR TIPODOC='7'  OR TIPODOC='8')", BaseMondoAbacoParcellazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

        ' FN reads the same sales selection as FE and resets the progress range for it.
        If rsTestate.EOF = False Then
            '// NUMERO RECORD MOLTO PICCOLO
            rsTestate.MoveLast()
            rsTestate.MoveFirst()
            frmModello.pgbTempo.Maximum = rsTestate.RecordCount + 1
            frmModello.pgbTempo.Value = frmModello.pgbTempo.Minimum
        End If

        ' rsAnag gets a new instance for each qualifying header and is closed after use.
        Dim rsAnag As ADODB.Recordset

        ' FN takes only headers of foreign customers outside BL and intra. Their identity goes in
        ' slots 7 to 10 from CLIENTI, and slots 1 to 6 stay empty.
        While rsTestate.EOF = False
            '// CONTROLLA SE IL CLIENTE E' ESTERO
            If AnaEstera(rsTestate.Fields("codiceana").Value, "C") = True Then
                'CONTROLLA SE IL CLIENTE E' INTRA O BL
                If AnaEsteraBL_o_Intra(rsTestate.Fields("codiceana").Value, "C") = False Then
                    ' Clearing every slot here keeps a previous FN row's values out of fields this
                    ' row does not set.
                    Call SvuotaDato()

                    rsAnag = New ADODB.Recordset

                    ' CODICEANA is concatenated unquoted. A header whose customer has no CLIENTI
                    ' record adds no row, but the recordset is still closed below.
                    rsAnag.Open("SELECT * FROM CLIENTI WHERE CodiceAna=" & rsTestate.Fields("codiceana").Value & "", BaseMondoAbacoParcellazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

                    ' The state code comes from StatiEsteri through CODICESTERO, cut to 3
                    ' characters. Name, city and address have the same limits as in the BL passes.
                    If rsAnag.EOF = False Then
                        PIVA = PIVAAna(rsTestate.Fields("codiceana").Value, "C")

                        CFA = ""
                        If PIVA = "" Then
                            CFA = CFAAna(rsTestate.Fields("codiceana").Value, "C")
                        End If

                        'Calcolo Imponibile e imposta 
                        Imponibile = 0
                        Imposta = 0

                        '//// RIGO1
                        If Not IsDBNull(rsTestate.Fields("CodIVA1").Value) Then
                            If CodiceIVADaconsiderare(rsTestate.Fields("CodIVA1").Value) = True Then
                                Imponibile = Imponibile + CLng(rsTestate.Fields("Imponibile1").Value)
                                Imposta = Imposta + CLng(rsTestate.Fields("Imposta1").Value)
                            End If
                        End If

                        '//// RIGO2  
                        If Not IsDBNull(rsTestate.Fields("CodIVA2").Value) Then
                            If CodiceIVADaconsiderare(rsTestate.Fields("CodIVA2").Value) = True Then
                                Imponibile = Imponibile + CLng(rsTestate.Fields("Imponibile2").Value)
                                Imposta = Imposta + CLng(rsTestate.Fields("Imposta2").Value)
                            End If
                        End If

                        '//// RIGO3  
                        If Not IsDBNull(rsTestate.Fields("CodIVA3").Value) Then
                            If CodiceIVADaconsiderare(rsTestate.Fields("CodIVA3").Value) = True Then
                                Imponibile = Imponibile + CLng(rsTestate.Fields("Imponibile3").Value)
                                Imposta = Imposta + CLng(rsTestate.Fields("Imposta3").Value)
                            End If
                        End If

                        '//// RIGO4  
                        If Not IsDBNull(rsTestate.Fields("CodIVA4").Value) Then
                            If CodiceIVADaconsiderare(rsTestate.Fields("CodIVA4").Value) = True Then
                                Imponibile = Imponibile + CLng(rsTestate.Fields("Imponibile4").Value)
                                Imposta = Imposta + CLng(rsTestate.Fields("Imposta4").Value)
                            End If
                        End If

                        '//// RIGO5  
                        If Not IsDBNull(rsTestate.Fields("CodIVA5").Value) Then
                            If CodiceIVADaconsiderare(rsTestate.Fields("CodIVA5").Value) = True Then
                                Imponibile = Imponibile + CLng(rsTestate.Fields("Imponibile5").Value)
                                Imposta = Imposta + CLng(rsTestate.Fields("Imposta5").Value)
                            End If
                        End If

                        'RAGIONE SOCIALE
                        If Not IsDBNull(rsAnag.Fields("RagioneSociale").Value) Then Dato(7) = VBL(rsAnag.Fields("RagioneSociale").Value, 60)
                        'CITTA'
                        If Not IsDBNull(rsAnag.Fields("Comune").Value) Then Dato(8) = VBL(rsAnag.Fields("Comune").Value, 40)
                        ' CODICE STATO
                        Dato(9) = VBL(TogliSpazi(CodiceStato_da_CODICESTERO(CInt(rsAnag.Fields("CODICESTERO").Value))), 3)
                        'INDIRIZZO
                        If Not IsDBNull(rsAnag.Fields("Indirizzo").Value) Then Dato(10) = VBL(rsAnag.Fields("Indirizzo").Value, 40)
                        'INDIRIZZO E NUMERO CIVICO
                        If Not IsDBNull(rsAnag.Fields("NumeroCivico").Value) Then Dato(10) = VBL(Dato(10) & " " & rsAnag.Fields("NumeroCivico").Value, 40)

                        'DATA FATTURA
                        If Not IsDBNull(rsTestate.Fields("datafattura").Value) Then Dato(11) = FormatDateTime(rsTestate.Fields("datafattura").Value)
                        ' Slots 11 and 12 both take the invoice date, and slot 11 is then cleared
                        ' whenever slot 12 is not blank. A dated invoice ends with only slot 12
                        ' filled; a NULL date leaves both empty.
                        If Not IsDBNull(rsTestate.Fields("datafattura").Value) Then Dato(12) = FormatDateTime(rsTestate.Fields("datafattura").Value)
                        If Trim(Dato(12)) <> "" Then Dato(11) = ""
                        'NUMERO FATTURA
                        If Not IsDBNull(rsTestate.Fields("numerofattura").Value) Then Dato(13) = VBL(rsTestate.Fields("numerofattura").Value, 10)
                        ' Slot 14 is cleared and is not passed to AggiungiRiga. Slots 15 and 16
                        ' carry the taxable amount and the tax.
                        Dato(14) = ""

                        'Esportare gli elementi di FN
                        Dato(15) = VBL(TogliSpazi(Imponibile), 9)
                        Dato(16) = VBL(TogliSpazi(Imposta), 9)
                        ' Passes 15 values, slots 1 to 13 followed by 15 and 16, matching the FN
                        ' grid's columns.
                        frmModello.AggiungiRiga(rptc, False, Dato(1), Dato(2), Dato(3), Dato(4), Dato(5), Dato(6), Dato(7), Dato(8), Dato(9), Dato(10), Dato(11), Dato(12), Dato(13), Dato(15), Dato(16))
                        System.Windows.Forms.Application.DoEvents()
                    End If
                    ' Closed inside the BL/intra check, the only place it was opened.
                    rsAnag.Close()

                End If
            End If
            ' Advances for every header, foreign or not.
            frmModello.pgbTempo.Value = frmModello.pgbTempo.Value + 1
            rsTestate.MoveNext()
        End While
        rsTestate.Close()

        '*************************************************************
        '// GRUPPO 3 DATI DELLE SERVIZI PRESTATI IN AMBITO SANITARIO (SE)
        '// I DATI PER QUESTO GRUPPO C SVERANNO DALLE NOTE DI CREDITO RICEVUTE
        '*************************************************************

        'Imposto il riferimento della griglia
        rptc = frmModello.rptcSE

        '// CARICO LE NOTE DI CREDITO RICEVUTE
        rsTestate.Open("SELECT * FROM TESTATEDOCACQ WHERE CODICEAZ=" & CodAnaAzienda & " AND YEAR(DATAOPERAZIONE)='" & AnnoDAimportare & "' AND TIPODOC='N'", BaseMondoAbacoParcellazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

        ' SE reads the purchase 'N' headers again by operation year, the same selection as NR.
        If rsTestate.EOF = False Then
            '// NUMERO RECORD MOLTO PICCOLO
            rsTestate.MoveLast()
            rsTestate.MoveFirst()
            frmModello.pgbTempo.Maximum = rsTestate.RecordCount + 1
            frmModello.pgbTempo.Value = frmModello.pgbTempo.Minimum
        End If

        ' Only foreign suppliers outside BL and intra get an SE row. Domestic suppliers were
        ' already handled in NR.
        While rsTestate.EOF = False
            ' '//SE E' UN FORNITORE ESTERO
            If AnaEstera(rsTestate.Fields("codiceana").Value, "F") = True Then
                'CONTROLLA SE IL FORNITORE E' INTRA O BL
                If AnaEsteraBL_o_Intra(rsTestate.Fields("codiceana").Value, "F") = False Then
                    Call SvuotaDato()

                    rsAnag = New ADODB.Recordset

                    ' A supplier without a FORNITORI record adds no row. The recordset is closed
                    ' either way.
                    rsAnag.Open("SELECT * FROM FORNITORI WHERE CodiceAna=" & rsTestate.Fields("codiceana").Value & "", BaseMondoAbacoParcellazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

                    If rsAnag.EOF = False Then
                        PIVA = PIVAAna(rsTestate.Fields("codiceana").Value, "F")

                        CFA = ""
                        If PIVA = "" Then
                            CFA = CFAAna(rsTestate.Fields("codiceana").Value, "F")
                        End If

                        'Calcolo Imponibile e imposta 
                        Imponibile = 0
                        Imposta = 0

                        '//// RIGO1
                        If Not IsDBNull(rsTestate.Fields("CodIVA1").Value) Then
                            If CodiceIVADaconsiderare(rsTestate.Fields("CodIVA1").Value) = True Then
                                Imponibile = Imponibile + CLng(rsTestate.Fields("Imponibile1").Value)
                                Imposta = Imposta + CLng(rsTestate.Fields("Imposta1").Value)
                            End If
                        End If

                        '//// RIGO2  
                        If Not IsDBNull(rsTestate.Fields("CodIVA2").Value) Then
                            If CodiceIVADaconsiderare(rsTestate.Fields("CodIVA2").Value) = True Then
                                Imponibile = Imponibile + CLng(rsTestate.Fields("Imponibile2").Value)
                                Imposta = Imposta + CLng(rsTestate.Fields("Imposta2").Value)
                            End If
                        End If

                        '//// RIGO3  
                        If Not IsDBNull(rsTestate.Fields("CodIVA3").Value) Then
                            If CodiceIVADaconsiderare(rsTestate.Fields("CodIVA3").Value) = True Then
                                Imponibile = Imponibile + CLng(rsTestate.Fields("Imponibile3").Value)
                                Imposta = Imposta + CLng(rsTestate.Fields("Imposta3").Value)
                            End If
                        End If

                        '//// RIGO4  
                        If Not IsDBNull(rsTestate.Fields("CodIVA4").Value) Then
                            If CodiceIVADaconsiderare(rsTestate.Fields("CodIVA4").Value) = True Then
                                Imponibile = Imponibile + CLng(rsTestate.Fields("Imponibile4").Value)
                                Imposta = Imposta + CLng(rsTestate.Fields("Imposta4").Value)
                            End If
                        End If

                        '//// RIGO5  
                        If Not IsDBNull(rsTestate.Fields("CodIVA5").Value) Then
                            If CodiceIVADaconsiderare(rsTestate.Fields("CodIVA5").Value) = True Then
                                Imponibile = Imponibile + CLng(rsTestate.Fields("Imponibile5").Value)
                                Imposta = Imposta + CLng(rsTestate.Fields("Imposta5").Value)
                            End If
                        End If

                        'RAGIONE SOCIALE
                        If Not IsDBNull(rsAnag.Fields("RagioneSociale").Value) Then Dato(7) = VBL(rsAnag.Fields("RagioneSociale").Value, 60)
                        'CITTA'
                        If Not IsDBNull(rsAnag.Fields("Comune").Value) Then Dato(8) = VBL(rsAnag.Fields("Comune").Value, 40)
                        ' CODICE STATO
                        Dato(9) = VBL(TogliSpazi(CodiceStato_da_CODICESTERO(CInt(rsAnag.Fields("CODICESTERO").Value))), 3)
                        'INDIRIZZO
                        If Not IsDBNull(rsAnag.Fields("Indirizzo").Value) Then Dato(10) = VBL(rsAnag.Fields("Indirizzo").Value, 40)
                        'INDIRIZZO E NUMERO CIVICO
                        If Not IsDBNull(rsAnag.Fields("NumeroCivico").Value) Then Dato(10) = VBL(Dato(10) & " " & rsAnag.Fields("NumeroCivico").Value, 40)

                        ' Slot 11 starts empty and takes up to 11 characters of the FORNITORI
                        ' partita IVA when slot 6 or slot 9 equals "037". Slot 6 is cleared by
                        ' SvuotaDato and not set in this section, so only slot 9, the state code,
                        ' can match here.
                        Dato(11) = ""

                        If Dato(6) = "037" Then
                            Dato(11) = VBL(rsAnag.Fields("PartitaIVA").Value, 11)
                        End If
                        If Dato(9) = "037" Then
                            Dato(11) = VBL(rsAnag.Fields("PartitaIVA").Value, 11)
                        End If

                        'DATA FATTURA
                        If Not IsDBNull(rsTestate.Fields("datafattura").Value) Then Dato(12) = FormatDateTime(rsTestate.Fields("datafattura").Value)
                        'DATAOPERAZIONE
                        If Not IsDBNull(rsTestate.Fields("DataOperazione").Value) Then Dato(13) = FormatDateTime(rsTestate.Fields("DataOperazione").Value)
                        ' Slot 13 keeps the operation date. Slot 14 first takes the operation date
                        ' and is then replaced by the document number when numerofattura is not
                        ' NULL. With a NULL number, slot 14 keeps the date.
                        If Not IsDBNull(rsTestate.Fields("DataOperazione").Value) Then Dato(14) = FormatDateTime(rsTestate.Fields("DataOperazione").Value)
                        'DOCUMENTO
                        If Not IsDBNull(rsTestate.Fields("numerofattura").Value) Then Dato(14) = VBL(rsTestate.Fields("numerofattura").Value, 10)

                        'VALORE
                        Dato(15) = VBL(TogliSpazi(Imponibile), 9)
                        'IMPOSTE
                        Dato(16) = VBL(TogliSpazi(Imposta), 9)

                        ' Unlike FN, slot 14, the document number, is passed.
                        frmModello.AggiungiRiga(rptc, False, Dato(1), Dato(2), Dato(3), Dato(4), Dato(5), Dato(6), Dato(7), Dato(8), Dato(9), Dato(10), Dato(11), Dato(12), Dato(13), Dato(14), Dato(15), Dato(16))
                        System.Windows.Forms.Application.DoEvents()
                    End If
                    rsAnag.Close()

                End If
            End If
            frmModello.pgbTempo.Value = frmModello.pgbTempo.Value + 1
            rsTestate.MoveNext()
        End While
        rsTestate.Close()

        System.Windows.Forms.Application.DoEvents()
        ' CalcolaTotali covers the SE grid, the last one filled.
        Call frmModello.CalcolaTotali(rptc)

        ' The flag and the form state set at the start are restored before the closing message, so
        ' the grids are usable once the box is dismissed.
        InsRigoDaImportazione = False
        frmModello.stbPanelLeftTempo.Visible = False
        frmModello.pgbTempo.Visible = False
        frmModello.Enabled = True
        frmModello.UseWaitCursor = False
        frmModello.Cursor = Cursors.Default
        Application.DoEvents()

        ' The anomaly prompt appears only if some section called CreaLog during this run.
        If System.IO.File.Exists(DirFileLOG) = True Then
            If MsgBox("Riscontrate anomalie nei quadri importati. Vuoi visualizzare il file con le anomalie?", MsgBoxStyle.YesNo + MsgBoxStyle.Critical + MsgBoxStyle.Question, "Controllo Import Abaco") = MsgBoxResult.Yes Then
                ApriLink(DirFileLOG)
            End If
        Else
            MsgBox("Importazione terminata.", MsgBoxStyle.OkOnly + MsgBoxStyle.Information, "Importazione dati dettaglio Abaco")
        End If

        ' The connection is closed after the last section, so a later import reopens it through
        ' ApriDBMondoAbacoParcellazione.
        BaseMondoAbacoParcellazione.Close()

        ' Exit Sub keeps normal flow from reaching the handler.
        Exit Sub
GestisciError:
        Call GestioneERRORE("Importazione dati dettaglio Abaco")
        ' Resume Next continues at the statement after the one that failed, so later sections
        ' still run after an error in an earlier one.
        Resume Next
    End Sub


    ''' <summary>
    ''' Returns the PartitaIVA stored for CodiceAna in CLIENTI for "C" or in FORNITORI for "F". The
    ''' result is "" when no record exists or the field is NULL, and callers treat "" as no partita
    ''' IVA. Each call runs one query.
    ''' </summary>
    Private Function PIVAAna(ByVal CodiceAna As String, ByVal Tipo As String) As String

        On Error GoTo GestisciError

        Dim rsAna As New ADODB.Recordset
        ' The empty default is what callers receive when the record is missing or the field is
        ' NULL.
        PIVAAna = ""

        ' Only "C" and "F" open a recordset. The key is concatenated unquoted, so it has to be
        ' numeric.
        Select Case Tipo
            Case "C"
                rsAna.Open("SELECT PartitaIVA FROM CLIENTI WHERE CodiceAna=" & CodiceAna & "", BaseMondoAbacoParcellazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
            Case "F"
                rsAna.Open("SELECT PartitaIVA FROM FORNITORI WHERE CodiceAna=" & CodiceAna & "", BaseMondoAbacoParcellazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
        End Select

        If rsAna.EOF = False Then
            If Not IsDBNull(rsAna.Fields("PartitaIVA").Value) Then
                PIVAAna = rsAna.Fields("PartitaIVA").Value
            End If
        End If
        rsAna.Close()

        Exit Function
GestisciError:
        Call GestioneERRORE("PIVAAna")
        Resume Next
    End Function


    ''' <summary>
    ''' Returns the CodiceFiscale from CLIENTI ("C") or FORNITORI ("F"), or "" when the record is
    ''' missing or the field is NULL. Callers fetch it only after the partita IVA came back blank.
    ''' </summary>
    Private Function CFAAna(ByVal CodiceAna As String, ByVal Tipo As String) As String

        On Error GoTo GestisciError

        Dim rsAna As New ADODB.Recordset
        ' The result starts empty so that a missing record or a NULL field returns "".
        CFAAna = ""

        Select Case Tipo
            Case "C"
                rsAna.Open("SELECT CodiceFiscale FROM CLIENTI WHERE CodiceAna=" & CodiceAna & "", BaseMondoAbacoParcellazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
            Case "F"
                rsAna.Open("SELECT CodiceFiscale FROM FORNITORI WHERE CodiceAna=" & CodiceAna & "", BaseMondoAbacoParcellazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
        End Select

        If rsAna.EOF = False Then
            If Not IsDBNull(rsAna.Fields("CodiceFiscale").Value) Then
                CFAAna = rsAna.Fields("CodiceFiscale").Value
            End If
        End If
        rsAna.Close()

        Exit Function
GestisciError:
        Call GestioneERRORE("CFAAna")
        Resume Next
    End Function

    ''' <summary>
    ''' Returns True only when the counterparty's master record exists and its CODICESTERO is
    ''' neither NULL nor empty. A missing record returns False, so the imports treat such a
    ''' counterparty as domestic.
    ''' </summary>
    Private Function AnaEstera(ByVal CodiceAna As String, ByVal Tipo As String) As Boolean

        On Error GoTo GestisciError

        Dim rsAna As New ADODB.Recordset
        AnaEstera = False

        Select Case Tipo
            Case "C"
                rsAna.Open("SELECT CODICESTERO FROM CLIENTI WHERE CodiceAna=" & CodiceAna & "", BaseMondoAbacoParcellazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
            Case "F"
                rsAna.Open("SELECT CODICESTERO FROM FORNITORI WHERE CodiceAna=" & CodiceAna & "", BaseMondoAbacoParcellazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
        End Select

        ' Any non-empty foreign code counts as foreign. The code is not checked against
        ' StatiEsteri here.
        If rsAna.EOF = False Then
            If Not IsDBNull(rsAna.Fields("CODICESTERO").Value) Then
                If Len(rsAna.Fields("CODICESTERO").Value) > 0 Then
                    AnaEstera = True
                End If
            End If
        End If
        rsAna.Close()

        Exit Function
GestisciError:
        Call GestioneERRORE("AnaEstera")
        Resume Next
    End Function

    ''' <summary>
    ''' Returns True when the counterparty's CODICESTERO points to a StatiEsteri row whose BL or
    ''' IntraUE flag converts to True. It returns False when there is no code or no such row.
    ''' Callers ask only after AnaEstera returned True and then treat False as foreign outside BL
    ''' and intra. Example: BL False and IntraUE True give True, so that counterparty is left out of
    ''' BL, FN, SE and the foreign FR branch.
    ''' </summary>
    Private Function AnaEsteraBL_o_Intra(ByVal CodiceAna As String, ByVal Tipo As String) As Boolean

        On Error GoTo GestisciError

        Dim rsAna As New ADODB.Recordset, rsStatoEstero As New ADODB.Recordset
        AnaEsteraBL_o_Intra = False

        Select Case Tipo
            Case "C"
                rsAna.Open("SELECT CODICESTERO FROM CLIENTI WHERE CodiceAna=" & CodiceAna & "", BaseMondoAbacoParcellazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
            Case "F"
                rsAna.Open("SELECT CODICESTERO FROM FORNITORI WHERE CodiceAna=" & CodiceAna & "", BaseMondoAbacoParcellazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
        End Select

        If rsAna.EOF = False Then
            If Not IsDBNull(rsAna.Fields("CODICESTERO").Value) Then
                If Len(rsAna.Fields("CODICESTERO").Value) > 0 Then
                    ' The foreign code is concatenated unquoted as the ID of StatiEsteri.
                    rsStatoEstero.Open("SELECT * FROM StatiEsteri WHERE ID=" & rsAna.Fields("CODICESTERO").Value & "", BaseMondoAbacoParcellazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
                    If rsStatoEstero.EOF = False Then
                        ' The two checks are independent, and either flag alone makes the result
                        ' True. Neither check sets it back to False.
                        If CBool(rsStatoEstero.Fields("BL").Value) = True Then
                            AnaEsteraBL_o_Intra = True
                        End If
                        If CBool(rsStatoEstero.Fields("IntraUE").Value) = True Then
                            AnaEsteraBL_o_Intra = True
                        End If
                    End If
                    ' rsStatoEstero is closed only in this branch because it is opened only here.
                    rsStatoEstero.Close()
                End If
            End If
        End If
        rsAna.Close()

        Exit Function
GestisciError:
        Call GestioneERRORE("AnaEsteraNoBL_e_NoIntra")
        Resume Next
    End Function

    ''' <summary>
    ''' Looks up CodiceStato in StatiEsteri by ID. Callers pass the result through TogliSpazi and
    ''' cut it to 3 characters for the state slot.
    ''' </summary>
    Private Function CodiceStato_da_CODICESTERO(ByVal CODICESTERO As Integer) As String

        On Error GoTo GestisciError

        Dim rsAna As New ADODB.Recordset
        ' "000" is the result when no StatiEsteri row has this ID.
        CodiceStato_da_CODICESTERO = "000"

        rsAna.Open("SELECT CodiceStato FROM StatiEsteri WHERE ID=" & CODICESTERO & "", BaseMondoAbacoParcellazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

        If rsAna.EOF = False Then
            ' A row that exists overwrites the default, so a matching row always replaces "000".
            CodiceStato_da_CODICESTERO = rsAna.Fields("CodiceStato").Value
        End If
        rsAna.Close()

        Exit Function
GestisciError:
        Call GestioneERRORE("CodiceStato_da_CODICESTERO")
        Resume Next
    End Function


    ''' <summary>
    ''' Removes every space, dot, dash, colon, semicolon and comma anywhere in the value, trimming
    ''' after each step. It takes Object, so Long totals are first converted to their text form.
    ''' Example: "01 234.567-89" becomes "0123456789".
    ''' </summary>
    Private Function TogliSpazi(ByVal tsCampo As Object) As String
        ' Each Replace works on the result of the previous one, so the order of removals does not
        ' change the outcome.
        TogliSpazi = Trim(Replace(tsCampo, " ", ""))
        TogliSpazi = Trim(Replace(TogliSpazi, ".", ""))
        TogliSpazi = Trim(Replace(TogliSpazi, "-", ""))
        TogliSpazi = Trim(Replace(TogliSpazi, ":", ""))
        TogliSpazi = Trim(Replace(TogliSpazi, ";", ""))
        TogliSpazi = Trim(Replace(TogliSpazi, ",", ""))
    End Function

    ''' <summary>
    ''' Keeps the first vblLen characters and returns a shorter string unchanged. Example:
    ''' VBL("ABCDEFGHIJKL", 9) gives "ABCDEFGHI".
    ''' </summary>
    Private Function VBL(ByVal vblCampo As String, ByVal vblLen As Integer) As String
        VBL = Left(vblCampo, vblLen)
    End Function

    ''' <summary>
    ''' Sets every slot of Dato from 0 to its upper bound to "". A row built right after this call
    ''' starts with every slot empty, and a slot the code does not set reaches the grid as "".
    ''' </summary>
    Private Sub SvuotaDato()
        For i As Integer = 0 To UBound(Dato)
            Dato(i) = ""
        Next
    End Sub

    ''' <summary>
    ''' Appends one line to the desktop log. File.AppendText creates the file when it does not
    ''' exist, and the imports check for that file at the end.
    ''' </summary>
    Private Sub CreaLog(ByVal Testo As String)

        Dim PATHDESKTOP As String = System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)

        ' The writer is opened, flushed and closed on every call, so the lines already written
        ' stay in the file if the import stops later.
        Dim sw As System.IO.StreamWriter = System.IO.File.AppendText(PATHDESKTOP + "\abacospesometro2014.txt")
        sw.WriteLine(Testo)
        sw.Flush()
        sw.Close()

    End Sub

    ''' <summary>
    ''' Prepares a value for use inside a quoted SQL literal by doubling each single quote. Example:
    ''' AB'C becomes AB''C.
    ''' </summary>
    Private Function TestoSQL(ByVal Valore As Object) As String
        TestoSQL = ""
        If Valore Is Nothing OrElse IsDBNull(Valore) Then Exit Function
        ' CStr turns non-string values into text before the quotes are doubled.
        TestoSQL = Replace(CStr(Valore), "'", "''")
    End Function

    ''' <summary>
    ''' Tells whether a VAT line's code counts toward the totals. The answer is True unless
    ''' CodiciIVA has a row for this code whose Tipo equals "Escluso". An unknown code or a NULL
    ''' Tipo therefore counts.
    ''' </summary>
    Private Function CodiceIVADaconsiderare(ByVal CIVA As String) As Boolean
        Dim rs As New ADODB.Recordset
        ' True is the default, so every code counts unless the lookup finds a row marked as
        ' excluded.
        CodiceIVADaconsiderare = True
        ' Quotes in the code are doubled as in TestoSQL so the value stays inside its literal.
        rs.Open("SELECT Tipo From CodiciIVA WHERE CodiceIVA='" & Replace(CIVA, "'", "''") & "'", BaseMondoAbacoParcellazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
        If rs.EOF = False Then
            If Not IsDBNull(rs.Fields("Tipo").Value) Then
                ' Only this exact Tipo text excludes a code, and any other value leaves the
                ' default True.
                If rs.Fields("Tipo").Value = "Escluso" Then
                    CodiceIVADaconsiderare = False
                End If
            End If
        End If
        rs.Close()

        Exit Function
GestisciError:
        Call GestioneERRORE("CodiceIVADaconsiderare")
        Resume Next
    End Function

End Module
