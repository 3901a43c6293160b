''' <summary>
''' Builds a year's rows for the grids on frmModello from the BaseAbaco connection, reading VAT
''' movements (MovIVA), receipts (CorrispettiviGest3000) and counterparty records (Anagrafiche,
''' AnaPerFis, StatiEsteri). ImportaAbaco runs ImportaAggregati for per-counterparty totals in
''' rptcFA, rptcSA and rptcBL, or ImportaDettagliato for one row per document in rptcFE, rptcFR,
''' rptcNE, rptcNR, rptcDF, rptcFN and rptcSE. Both open the connection with ApriDBAbaco and delete
''' the desktop log that CreaLog appends to. For each grid row they clear the shared Dato array with
''' SvuotaDato, fill it, and pass it to frmModello.AggiungiRiga, then close BaseAbaco at the end.
''' The lookup helpers each run their own query on BaseAbaco, so they only work while the connection
''' is open. InsRigoDaImportazione stays True while rows are being added.
''' </summary>
Module basImportaAbaco
    
    ''' <summary>
    ''' Picks the import from a type code. "A" runs the aggregated import and "D" runs the detailed
    ''' one. "BL" and "SE" only show a warning. Any other value matches no case, so nothing is
    ''' imported.
    ''' </summary>
    Public Sub ImportaAbaco(ByVal TipoDati_A_D_BL_SE As String)

        Select Case TipoDati_A_D_BL_SE
            Case "A"
                ImportaAggregati()
            Case "BL"
                MsgBox("Casistica non gestita!", vbExclamation, "Abaco Enterprise")
            Case "D"
                ImportaDettagliato()
            Case "SE"
                MsgBox("Casistica non gestita!", vbExclamation, "Abaco Enterprise")
        End Select

        ' Runs after every branch, including the two warning-only codes and codes that match no
        ' case.
        Messaggio()


    End Sub
    ''' <summary>
    ''' Fills three grids in turn. rptcFA gets one row per domestic counterparty, with document
    ''' counts and taxable/tax totals. rptcSA gets one row per codice fiscale from the receipts
    ''' table. rptcBL gets one row per foreign counterparty whose state has neither the BL nor the
    ''' IntraUE flag, with its name and address data and the same totals. Nothing is done if
    ''' ApriDBAbaco returns False.
    ''' </summary>
    Private Sub ImportaAggregati()
        ' Any runtime error jumps to errore, which reports it and resumes at the statement after
        ' the failing one. One bad record therefore does not stop the import, but the row being
        ' built may keep partial or stale Dato values.
        On Error GoTo errore

        If ApriDBAbaco() = True Then

            Dim DirectoryDesktop, NomeFileLog As String
            DirectoryDesktop = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)

            NomeFileLog = "abacospesometro2014"

            ' The log is deleted before any rows are read. That way its existence at the end of
            ' the run means CreaLog recorded at least one anomaly in this run.
            If System.IO.File.Exists(DirectoryDesktop & "\" & NomeFileLog & ".txt") Then
                System.IO.File.Delete(DirectoryDesktop & "\" & NomeFileLog & ".txt")
            End If

            ' rec1 walks the outer list, rec2 holds the movement lines of one counterparty, and
            ' rs2 holds that counterparty's first lines. Each recordset object is reused by
            ' closing it and opening it again, so every Open must be matched by a Close before the
            ' next Open on the same object.
            Dim rec1 As New ADODB.Recordset
            Dim rec2 As New ADODB.Recordset
            Dim rs2 As New ADODB.Recordset

            ' Kept as a string because every query compares AnnoIVA to it as a quoted text
            ' literal.
            Dim AnnoDAimportare As String = "2013"

            ' Held True for the whole import and set back to False only after the last grid is
            ' totalled.
            InsRigoDaImportazione = True

            ' Disables the form and shows the wait cursor. DoEvents then lets the form repaint
            ' before the long loops, which do not yield except through the DoEvents calls inside
            ' them.
            frmModello.Enabled = False
            frmModello.UseWaitCursor = True
            frmModello.Cursor = Cursors.WaitCursor
            frmModello.stbPanelLeftTempo.Visible = True
            frmModello.pgbTempo.Visible = True
            Application.DoEvents()

            Dim FiltroCodCF As String
            ' Points at the grid being filled. Each pass reassigns it before adding rows, and
            ' CalcolaTotali is called on it when the pass ends.
            Dim ReportM As Janus.Windows.GridEX.GridEX

            Dim PIVA As String
            Dim CFA As String
            Dim Intra As Boolean

            Dim ImponibileVendita As Double
            Dim ImponibileVenditaNI As Double
            Dim ImponibileAcquisto As Double
            Dim ImponibileAcquistoNI As Double
            Dim ImpostaVendita As Double
            Dim ImpostaVenditaNI As Double
            Dim ImpostaAcquisto As Double
            Dim ImpostaAcquistoNI As Double

            ' Document counters for the two count columns of an FA row. They are reset for every
            ' counterparty.
            Dim coutFE As Long
            Dim coutNE As Long

            ' Stays empty in this method, so every query that appends it is unchanged. A non-empty
            ' value would have to begin with " AND " to keep the SQL valid.
            FiltroCodCF = ""

            ReportM = frmModello.rptcFA

            ' Gets the distinct non-blank counterparty codes with movements in the year, so each
            ' code yields at most one FA row. The same query is run again for the BL pass.
            rec1.Open("SELECT CodCF FROM MovIVA WHERE " & _
                "CODICEAZ='" & TestoSQL(CodAnaAzienda) & _
                "' AND AnnoIVA='" & AnnoDAimportare & _
                "'" & FiltroCodCF & _
                " AND CodCF<>'' GROUP BY CodCF ORDER BY CodCF", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            ' MoveLast followed by MoveFirst makes RecordCount reliable before it sizes the
            ' progress bar. The maximum is the count plus one, so one increment per code cannot
            ' exceed it. For example, 50 codes give Maximum 51 and the value climbs by at most 50
            ' from Minimum.
            If Not rec1.EOF Then
                rec1.MoveLast()
                rec1.MoveFirst()
                frmModello.pgbTempo.Maximum = rec1.RecordCount + 1
                frmModello.pgbTempo.Value = frmModello.pgbTempo.Minimum
            End If


            While rec1.EOF = False
                ' Only counterparties that AnaEstera reports as not foreign go into FA. Foreign
                ' ones are handled in the BL pass further down.
                If AnaEstera(CStr(rec1.Fields("CodCF").Value)) = False Then

                    ' Clears every Dato slot, so fields left over from the previous counterparty
                    ' cannot leak into this row.
                    SvuotaDato()

                    ' The codice fiscale is fetched only when the partita IVA is blank. A
                    ' counterparty with both gets only the partita IVA in Dato(1), and Dato(2)
                    ' stays empty.
                    PIVA = PIVAAna(CStr(rec1.Fields("CodCF").Value))
                    CFA = ""

                    If Trim(PIVA) = "" Then
                        CFA = CFAAna(CStr(rec1.Fields("CodCF").Value))
                    End If

                    ' TogliSpazi removes separators and VBL cuts the result to the column width.
                    ' For example, "IT 012.345" becomes "IT012345" and is then limited to 11
                    ' characters. The codice fiscale is also upper-cased and limited to 16
                    ' characters.
                    Dato(1) = VBL(TogliSpazi(PIVA), 11)
                    Dato(2) = UCase(VBL(TogliSpazi(CFA), 16))
                    Dato(3) = ""

                    coutFE = 0
                    coutNE = 0
                    ImponibileVendita = 0
                    ImponibileAcquisto = 0
                    ImponibileVenditaNI = 0
                    ImponibileAcquistoNI = 0
                    ImpostaVendita = 0
                    ImpostaAcquisto = 0
                    ImpostaVenditaNI = 0
                    ImpostaAcquistoNI = 0

                    ' Gets all non-intra movement lines of this counterparty for the year. The
                    ' same recordset is read twice: once to find an includable VAT code, then
                    ' again to build the sums.
                    rec2.Open("SELECT * FROM MovIVA WHERE " & _
                              "CODICEAZ='" & TestoSQL(CodAnaAzienda) & "'" & _
                              " AND AnnoIVA='" & AnnoDAimportare & "'" & _
                              FiltroCodCF & _
                              " AND CodCF='" & TestoSQL(rec1.Fields("CodCF").Value) & "'" & _
                              " AND IntraUE=0", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                    ' Intra ends up True when at least one line has a VAT code that
                    ' CodiceIVADaconsiderare accepts, meaning its Tipo is not "Escluso". If no
                    ' line qualifies, no FA row is added for this counterparty.
                    Intra = False
                    While Not rec2.EOF
                        If CodiceIVADaconsiderare(rec2.Fields("CodiceIVA").Value) = True Then
                            Intra = True
                        End If
                        rec2.MoveNext()
                    End While
                    ' Rewinds the lines for the summing pass. This happens only when a qualifying
                    ' line was found, because otherwise the lines are not read again.
                    If Intra = True Then rec2.MoveFirst()

                    If Intra = True Then
                        If Not (rec2.EOF) Then

                            ' Restricting to NRigo=1 counts a registration once through its first
                            ' line, however many lines it has. The counted rows are not filtered
                            ' by VAT code.
                            rs2.Open("SELECT * FROM MovIVA WHERE " & _
                                     "CODICEAZ='" & TestoSQL(CodAnaAzienda) & "'" & _
                                     " AND AnnoIVA='" & AnnoDAimportare & "'" & _
                                     FiltroCodCF & _
                                     " AND CodCF='" & TestoSQL(rec1.Fields("CodCF").Value) & "'" & _
                                     " AND IntraUE=0  AND NRigo=1", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)


                            ' Counting rule: a VE row with SNC false and an AQ row with SNC true
                            ' add to coutFE. A VE row with SNC true and an AQ row with SNC false
                            ' add to coutNE. Rows from any other TipoRegistro are not counted.
                            While Not rs2.EOF
                                If rs2.Fields("TipoRegistro").Value = "VE" Then
                                    If rs2.Fields("SNC").Value = False Then
                                        coutFE = coutFE + 1
                                    Else
                                        coutNE = coutNE + 1
                                    End If
                                Else
                                    If rs2.Fields("TipoRegistro").Value = "AQ" Then
                                        If rs2.Fields("SNC").Value = False Then
                                            coutNE = coutNE + 1
                                        Else
                                            coutFE = coutFE + 1
                                        End If
                                    End If
                                End If
                                rs2.MoveNext()
                            End While
                            rs2.Close()
                        End If

                        ' Sums only lines whose VAT code is includable. They fall into four
                        ' buckets by register (VE or AQ) and SNC flag, and lines from other
                        ' registers are skipped.
                        While Not rec2.EOF
                            If CodiceIVADaconsiderare(rec2.Fields("CodiceIVA").Value) = True Then
                                If rec2.Fields("TipoRegistro").Value = "VE" Then
                                    If rec2.Fields("SNC").Value = False Then
                                        ImponibileVendita = ImponibileVendita + rec2.Fields("Imponibile").Value
                                        ImpostaVendita = ImpostaVendita + rec2.Fields("Imposta").Value
                                    Else
                                        ImponibileVenditaNI = ImponibileVenditaNI + rec2.Fields("Imponibile").Value
                                        ImpostaVenditaNI = ImpostaVenditaNI + rec2.Fields("Imposta").Value
                                    End If
                                Else
                                    If rec2.Fields("TipoRegistro").Value = "AQ" Then
                                        If rec2.Fields("SNC").Value = False Then
                                            ImponibileAcquisto = ImponibileAcquisto + rec2.Fields("Imponibile").Value
                                            ImpostaAcquisto = ImpostaAcquisto + rec2.Fields("Imposta").Value
                                        Else
                                            ImponibileAcquistoNI = ImponibileAcquistoNI + rec2.Fields("Imponibile").Value
                                            ImpostaAcquistoNI = ImpostaAcquistoNI + rec2.Fields("Imposta").Value
                                        End If
                                    End If
                                End If
                            End If

                            rec2.MoveNext()
                        End While

                        ' CLng rounds half to even, so 1234.5 becomes 1234 and 1235.5 becomes
                        ' 1236. If the rounded sales and the rounded AQ-with-SNC amounts add up to
                        ' zero, coutFE is zeroed. Documents therefore count only when they carry a
                        ' nonzero total.
                        ImponibileVendita = CLng(ImponibileVendita)
                        ImpostaVendita = CLng(ImpostaVendita)
                        ImponibileAcquistoNI = CLng(ImponibileAcquistoNI)
                        ImpostaAcquistoNI = CLng(ImpostaAcquistoNI)
                        If (ImponibileVendita + ImpostaVendita) + (ImponibileAcquistoNI + ImpostaAcquistoNI) = 0 Then
                            coutFE = 0
                        End If

                        ' The same rule applies to coutNE, using the rounded AQ-without-SNC and
                        ' VE-with-SNC amounts.
                        ImponibileAcquisto = CLng(ImponibileAcquisto)
                        ImpostaAcquisto = CLng(ImpostaAcquisto)
                        ImponibileVenditaNI = CLng(ImponibileVenditaNI)
                        ImpostaVenditaNI = CLng(ImpostaVenditaNI)
                        If (ImponibileAcquisto + ImpostaAcquisto) + (ImponibileVenditaNI + ImpostaVenditaNI) = 0 Then
                            coutNE = 0
                        End If

                        ' Counts are cut to 4 characters and amounts to 9. VBL keeps the leftmost
                        ' characters, so a 10-digit total loses its last digit. TogliSpazi also
                        ' removes the minus sign, so a total of -150 is written as 150.
                        Dato(4) = VBL(TogliSpazi(coutFE), 4)
                        Dato(5) = VBL(TogliSpazi(coutNE), 4)
                        Dato(6) = ""
                        Dato(7) = VBL(TogliSpazi(ImponibileVendita), 9)
                        Dato(8) = VBL(TogliSpazi(ImpostaVendita), 9)
                        ' Dato(9) and Dato(14) are fixed at "0". No amounts are collected for
                        ' them.
                        Dato(9) = "0"
                        Dato(10) = VBL(TogliSpazi(ImponibileAcquistoNI), 9)
                        Dato(11) = VBL(TogliSpazi(ImpostaAcquistoNI), 9)
                        Dato(12) = VBL(TogliSpazi(ImponibileAcquisto), 9)
                        Dato(13) = VBL(TogliSpazi(ImpostaAcquisto), 9)
                        Dato(14) = "0"
                        Dato(15) = VBL(TogliSpazi(ImponibileVenditaNI), 9)
                        Dato(16) = VBL(TogliSpazi(ImpostaVenditaNI), 9)

                        ' Makes the amount columns numeric. A non-numeric value, including an
                        ' empty string, becomes 0, and any other value is converted with CLng. The
                        ' fixed "0" slots pass through as 0.
                        For i = 7 To 16
                            If IsNumeric(Dato(i)) = False Then
                                Dato(i) = 0
                            Else
                                Dato(i) = CLng(Dato(i))
                            End If
                        Next

                        ' The row is still added when both identifiers are empty. The anomaly is
                        ' only written to the log.
                        If Trim(CFA & PIVA) = "" Then

                            CreaLog("FA - Operazioni documentate da fattura esposte in forma aggregata: " & _
                                "Il codice anagrafico " & rec1.Fields("CodCF").Value & " non ha né partita iva né codice fiscale")
                        End If

                        ' aggiungo alla griglia aggregata 
                        frmModello.AggiungiRiga(ReportM, False, Dato(1), Dato(2), Dato(3), _
                                                Dato(4), Dato(5), Dato(6), _
                                                Dato(7), Dato(8), Dato(9), _
                                                Dato(10), Dato(11), Dato(12), _
                                                Dato(13), Dato(14), Dato(15), _
                                                Dato(16))

                    End If

                    ' Runs whether or not a row was added, so rec2 can be reopened for the next
                    ' counterparty.
                    rec2.Close()

                    ' Advances only for domestic counterparties. Foreign codes are skipped in this
                    ' pass without moving the bar.
                    frmModello.pgbTempo.Value = frmModello.pgbTempo.Value + 1

                End If

                rec1.MoveNext()

            End While
            rec1.Close()
            Application.DoEvents()

            ' Totals the FA grid once all its rows are in place, before ReportM moves to the next
            ' grid.
            frmModello.CalcolaTotali(ReportM)

            ReportM = frmModello.rptcSA

            ' Gets the distinct codici fiscali with receipts in the year. The <>'' comparison also
            ' leaves out NULL values, because a NULL compared with '' is not true in SQL.
            rec1.Open("SELECT CodiceFiscale FROM CorrispettiviGest3000 WHERE " & _
                      "CODICEAZ='" & TestoSQL(CodAnaAzienda) & _
                      "' AND AnnoIVA='" & AnnoDAimportare & _
                      "' AND CodiceFiscale<>" & _
                      "'' GROUP BY CodiceFiscale ORDER BY CodiceFiscale", _
                      BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

            If Not rec1.EOF Then
                rec1.MoveLast()
                rec1.MoveFirst()
                frmModello.pgbTempo.Maximum = rec1.RecordCount + 1
                frmModello.pgbTempo.Value = frmModello.pgbTempo.Minimum
            End If

            ' The per-codice-fiscale tallies of the SA pass. Both are reset at the top of each
            ' iteration.
            Dim NumeroOperazioni As Long
            Dim Corrispettivi As Double

            While rec1.EOF = False

                NumeroOperazioni = 0
                Corrispettivi = 0

                ' Only receipts of 3600 or more are counted. A codice fiscale whose receipts are
                ' all below that still gets a row with 0 operations and 0 amount. For example,
                ' receipts of 4000 and 2000 give 1 operation and 4000.
                rec2.Open("SELECT * FROM CorrispettiviGest3000 WHERE " & _
                          "CODICEAZ='" & TestoSQL(CodAnaAzienda) & _
                          "' AND AnnoIVA='" & AnnoDAimportare & _
                          "' AND CodiceFiscale='" & TestoSQL(rec1.Fields("CodiceFiscale").Value) & _
                          "' AND Importo>=3600", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

                While rec2.EOF = False
                    NumeroOperazioni = NumeroOperazioni + 1
                    Corrispettivi = Corrispettivi + rec2.Fields("Importo").Value
                    rec2.MoveNext()
                End While
                rec2.Close()
                ' Rounds the total half to even before it is formatted.
                Corrispettivi = CLng(Corrispettivi)

                ' This loop does not call SvuotaDato. Dato(1) is overwritten only when the value
                ' is not null, but the outer query already excludes NULL codes, so every row gets
                ' its own code.
                If IsDBNull(rec1.Fields("CodiceFiscale").Value) = False Then
                    Dato(1) = VBL(TogliSpazi(rec1.Fields("CodiceFiscale").Value), 16)
                End If
                Dato(2) = VBL(TogliSpazi(NumeroOperazioni), 4)
                Dato(3) = VBL(TogliSpazi(Corrispettivi), 9)
                Dato(4) = ""

                ' The SA grid takes four values: codice fiscale, number of operations, amount and
                ' an empty column.
                frmModello.AggiungiRiga(ReportM, False, Dato(1), Dato(2), Dato(3), Dato(4))

                frmModello.pgbTempo.Value = frmModello.pgbTempo.Value + 1

                rec1.MoveNext()
            End While

            rec1.Close()
            Application.DoEvents()

            frmModello.CalcolaTotali(ReportM)

            ' The third pass walks the same counterparty codes again, this time keeping only the
            ' foreign ones.
            ReportM = frmModello.rptcBL

            ' This is the same query as the FA pass. Rows are kept only when AnaEstera is True and
            ' AnaEsteraBL_o_Intra is False.
            rec1.Open("SELECT CodCF FROM MovIVA WHERE " & _
                   "CODICEAZ='" & TestoSQL(CodAnaAzienda) & _
                   "' AND AnnoIVA='" & AnnoDAimportare & _
                   "'" & FiltroCodCF & _
                   " AND CodCF<>'' GROUP BY CodCF ORDER BY CodCF", _
                   BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

            If Not rec1.EOF Then
                rec1.MoveLast()
                rec1.MoveFirst()
                frmModello.pgbTempo.Maximum = rec1.RecordCount + 1
                frmModello.pgbTempo.Value = frmModello.pgbTempo.Minimum
            End If

            While rec1.EOF = False
                If AnaEstera(CStr(rec1.Fields("CodCF").Value)) = True Then
                    If AnaEsteraBL_o_Intra(CStr(rec1.Fields("CodCF").Value)) = False Then

                        SvuotaDato()

                        ' A new recordset is created on every iteration. recAnaPF is only created
                        ' when a personal record code is present.
                        Dim recAnag As New ADODB.Recordset
                        Dim recAnaPF As ADODB.Recordset

                        recAnag.Open("SELECT * FROM Anagrafiche WHERE CodiceAna='" & TestoSQL(rec1.Fields("CodCF").Value) & "'", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                        If recAnag.EOF = False Then

                            ' When Persona equals 1, slots 1 to 6 are filled from AnaPerFis
                            ' through CodicePF. Otherwise, slots 7 to 10 are filled from the
                            ' Anagrafiche row itself. If CodicePF is blank or AnaPerFis has no
                            ' matching row, slots 1 to 6 stay empty.
                            If recAnag.Fields("Persona").Value = 1 Then
                                If IsDBNull(recAnag.Fields("CodicePF").Value) = False Then
                                    If Trim(recAnag.Fields("CodicePF").Value) <> "" Then
                                        recAnaPF = New ADODB.Recordset
                                        recAnaPF.Open("SELECT * FROM AnaPerFis WHERE CodiceAna='" & TestoSQL(recAnag.Fields("CodicePF").Value) & "'", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

                                        If recAnaPF.EOF = False Then
                                            If IsDBNull(recAnaPF.Fields("Cognome").Value) = False Then
                                                Dato(1) = VBL(recAnaPF.Fields("Cognome").Value, 24)
                                            End If

                                            If IsDBNull(recAnaPF.Fields("Nome").Value) = False Then
                                                Dato(2) = VBL(recAnaPF.Fields("Nome").Value, 20)
                                            End If

                                            If IsDBNull(recAnaPF.Fields("DataNascita").Value) = False Then
                                                ' The birth date is formatted as a short date, then
                                                ' TogliSpazi removes dots, dashes and spaces. For
                                                ' example, "dd-mm-yyyy" becomes "ddmmyyyy", but a
                                                ' format separated by "/" keeps its slashes. The
                                                ' result is then cut to 10 characters.
                                                Dato(3) = VBL(TogliSpazi(FormatDateTime(recAnaPF.Fields("DataNascita").Value, DateFormat.ShortDate)), 10)
                                            End If

                                            If IsDBNull(recAnaPF.Fields("ComuneNascita").Value) = False Then
                                                Dato(4) = VBL(recAnaPF.Fields("ComuneNascita").Value, 40)
                                            End If

                                            If IsDBNull(recAnaPF.Fields("ProvinciaNascita").Value) = False Then
                                                Dato(5) = VBL(TogliSpazi(recAnaPF.Fields("ProvinciaNascita").Value), 2)
                                            End If

                                            ' CodiceStato_da_IDStato returns "000" when
                                            ' StatiEsteri has no row for this IDStato. The code is
                                            ' cut to 3 characters.
                                            Dato(6) = VBL(TogliSpazi(CodiceStato_da_IDStato(recAnag.Fields("IDStato").Value)), 3)

                                        End If

                                        recAnaPF.Close()
                                    End If
                                End If
                            Else

                                If IsDBNull(recAnag.Fields("RagioneSociale").Value) = False Then
                                    Dato(7) = VBL(recAnag.Fields("RagioneSociale").Value, 60)
                                End If

                                If IsDBNull(recAnag.Fields("Comune").Value) = False Then
                                    Dato(8) = VBL(recAnag.Fields("Comune").Value, 40)
                                End If

                                ' Companies get their state code in slot 9, while natural persons
                                ' have it in slot 6. Later checks read both slots.
                                Dato(9) = VBL(TogliSpazi(CodiceStato_da_IDStato(recAnag.Fields("IDStato").Value)), 3)

                                If IsDBNull(recAnag.Fields("Indirizzo").Value) = False Then
                                    Dato(10) = VBL(recAnag.Fields("Indirizzo").Value, 40)
                                End If
                                If IsDBNull(recAnag.Fields("NumeroCivico").Value) = False Then
                                    ' Appends the house number to the street and cuts the result
                                    ' to 40 characters again. When Indirizzo is NULL, the result
                                    ' starts with a space, for example " 12".
                                    Dato(10) = VBL(Dato(10) & " " & recAnag.Fields("NumeroCivico").Value, 40)
                                End If

                            End If

                        End If

                        ' Replaces carriage-return/line-feed pairs in the text slots with spaces,
                        ' so multi-line values fit on one grid row. A lone CR or LF is left
                        ' unchanged.
                        For i = 1 To 10
                            If Dato(i) <> "" Then
                                Dato(i) = Replace(Dato(i), vbCrLf, " ")
                            End If
                        Next

                        Dato(11) = ""

                        ' recAnag is closed only after every field it supplies has been copied
                        ' into Dato.
                        recAnag.Close()


                        Dato(12) = ""
                        Dato(13) = ""
                        Dato(14) = ""

                        ImponibileVendita = 0
                        ImponibileAcquisto = 0
                        ImponibileVenditaNI = 0
                        ImponibileAcquistoNI = 0
                        ImpostaVendita = 0
                        ImpostaAcquisto = 0
                        ImpostaVenditaNI = 0
                        ImpostaAcquistoNI = 0

                        ' Gets the counterparty's non-intra lines for the year again. As in FA,
                        ' they are scanned once for an includable VAT code and then summed.
                        rec2.Open("SELECT * FROM MovIVA WHERE " & _
                                  "CODICEAZ='" & TestoSQL(CodAnaAzienda) & "'" & _
                                  " AND AnnoIVA='" & AnnoDAimportare & "'" & _
                                  FiltroCodCF & _
                                  " AND CodCF='" & TestoSQL(rec1.Fields("CodCF").Value) & "'" & _
                                  " AND IntraUE=0", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                        ' True when at least one line has a VAT code not marked "Escluso". Only
                        ' then is a BL row built.
                        Intra = False
                        While Not rec2.EOF
                            If CodiceIVADaconsiderare(rec2.Fields("CodiceIVA").Value) = True Then
                                Intra = True
                            End If
                            rec2.MoveNext()
                        End While
                        rec2.MoveFirst()

                        If Intra = True Then
                            If Not (rec2.EOF) Then

                                rs2.Open("SELECT * FROM MovIVA WHERE " & _
                                         "CODICEAZ='" & TestoSQL(CodAnaAzienda) & "'" & _
                                         " AND AnnoIVA='" & AnnoDAimportare & "'" & _
                                         FiltroCodCF & _
                                         " AND CodCF='" & TestoSQL(rec1.Fields("CodCF").Value) & "'" & _
                                         " AND IntraUE=0  AND NRigo=1", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

                                ' Sets the two flag columns from the first lines. Dato(14) becomes
                                ' "X" when any AQ first line exists. Dato(13) is set to "X" by
                                ' each VE row and cleared when that row has a nonzero NTESTATAAF
                                ' or NTestataUE, so its final value reflects the last VE row
                                ' returned.
                                While Not rs2.EOF

                                    If rs2.Fields("TipoRegistro").Value = "VE" Then
                                        Dato(13) = "X"
                                        If rs2.Fields("NTESTATAAF").Value <> 0 Then
                                            Dato(13) = ""
                                        End If
                                        If rs2.Fields("NTestataUE").Value <> 0 Then
                                            Dato(13) = ""
                                        End If
                                    Else
                                        If rs2.Fields("TipoRegistro").Value = "AQ" Then
                                            Dato(14) = "X"
                                        End If
                                    End If
                                    rs2.MoveNext()
                                End While
                                rs2.Close()
                            End If

                            ' VE lines are summed only when both NTESTATAAF and NTestataUE are 0.
                            ' AQ lines are summed whatever those fields hold. Only lines with
                            ' includable VAT codes count.
                            While Not rec2.EOF

                                If CodiceIVADaconsiderare(rec2.Fields("CodiceIVA").Value) = True Then
                                    If rec2.Fields("TipoRegistro").Value = "VE" Then
                                        If rec2.Fields("NTESTATAAF").Value = 0 Then
                                            If rec2.Fields("NTestataUE").Value = 0 Then
                                                If rec2.Fields("SNC").Value = False Then
                                                    ImponibileVendita = ImponibileVendita + rec2.Fields("Imponibile").Value
                                                    ImpostaVendita = ImpostaVendita + rec2.Fields("Imposta").Value
                                                Else
                                                    ImponibileVenditaNI = ImponibileVenditaNI + rec2.Fields("Imponibile").Value
                                                    ImpostaVenditaNI = ImpostaVenditaNI + rec2.Fields("Imposta").Value
                                                End If
                                            End If
                                        End If
                                    Else
                                        If rec2.Fields("TipoRegistro").Value = "AQ" Then
                                            If rec2.Fields("SNC").Value = False Then
                                                ImponibileAcquisto = ImponibileAcquisto + rec2.Fields("Imponibile").Value
                                                ImpostaAcquisto = ImpostaAcquisto + rec2.Fields("Imposta").Value
                                            Else
                                                ImponibileAcquistoNI = ImponibileAcquistoNI + rec2.Fields("Imponibile").Value
                                                ImpostaAcquistoNI = ImpostaAcquistoNI + rec2.Fields("Imposta").Value
                                            End If
                                        End If
                                    End If
                                End If
                                rec2.MoveNext()
                            End While

                            ' CLng rounds each total half to even, as in the FA pass. No counts
                            ' are zeroed here because BL rows carry no count columns.
                            ImponibileVendita = CLng(ImponibileVendita)
                            ImpostaVendita = CLng(ImpostaVendita)
                            ImponibileVenditaNI = CLng(ImponibileVenditaNI)
                            ImpostaVenditaNI = CLng(ImpostaVenditaNI)

                            ImponibileAcquisto = CLng(ImponibileAcquisto)
                            ImpostaAcquisto = CLng(ImpostaAcquisto)
                            ImponibileAcquistoNI = CLng(ImponibileAcquistoNI)
                            ImpostaAcquistoNI = CLng(ImpostaAcquistoNI)

                            ' Slots 15 to 25 are the amount columns. Slots 17, 18 and 23 are fixed
                            ' at "0", and slot 26 is set to the number 0.
                            Dato(15) = VBL(TogliSpazi(ImponibileVendita), 9)
                            Dato(16) = VBL(TogliSpazi(ImpostaVendita), 9)
                            Dato(17) = "0"
                            Dato(18) = "0"
                            Dato(19) = VBL(TogliSpazi(ImponibileAcquistoNI), 9)
                            Dato(20) = VBL(TogliSpazi(ImpostaAcquistoNI), 9)
                            Dato(21) = VBL(TogliSpazi(ImponibileAcquisto), 9)
                            Dato(22) = VBL(TogliSpazi(ImpostaAcquisto), 9)
                            Dato(23) = "0"
                            Dato(24) = VBL(TogliSpazi(ImponibileVenditaNI), 9)
                            Dato(25) = VBL(TogliSpazi(ImpostaVenditaNI), 9)
                            Dato(26) = 0

                            ' Converts slots 15 to 25 as in FA: non-numeric values become 0, the
                            ' rest go through CLng. Slot 26 is already numeric and is left out of
                            ' the loop.
                            For i = 15 To 25
                                If IsNumeric(Dato(i)) = False Then
                                    Dato(i) = 0
                                Else
                                    Dato(i) = CLng(Dato(i))
                                End If
                            Next

                            ' aggiungo alla griglia aggregata 
                            frmModello.AggiungiRiga(ReportM, False, Dato(1), Dato(2), Dato(3), Dato(4), _
                                                   Dato(5), Dato(6), Dato(7), Dato(8), Dato(9), _
                                                   Dato(10), Dato(11), Dato(12), Dato(13), Dato(14), _
                                                   Dato(15), Dato(16), Dato(17), Dato(18), Dato(19), _
                                                   Dato(20), Dato(21), Dato(22), Dato(23), Dato(24), _
                                                   Dato(25), Dato(26))
                        End If

                        ' Closes the lines for every foreign, non-BL, non-intra counterparty,
                        ' whether or not a row was added.
                        rec2.Close()

                    End If
                End If

                ' Unlike the FA pass, this increment is outside the foreign check, so the bar
                ' moves for every code.
                frmModello.pgbTempo.Value = frmModello.pgbTempo.Value + 1

                rec1.MoveNext()
            End While


            rec1.Close()
            Application.DoEvents()

            frmModello.CalcolaTotali(ReportM)

            ' Restores the flag and the form state only after all three grids are totalled.
            InsRigoDaImportazione = False

            frmModello.stbPanelLeftTempo.Visible = False
            frmModello.pgbTempo.Visible = False

            frmModello.Enabled = True
            frmModello.UseWaitCursor = False
            frmModello.Cursor = Cursors.Default

            Application.DoEvents()

            ' The log can exist only if CreaLog ran during this import, because it was deleted at
            ' the start. The user is asked whether to open it; otherwise, a completion message is
            ' shown.
            If System.IO.File.Exists(DirectoryDesktop & "\" & NomeFileLog & ".txt") Then

                If (MsgBox("Riscontrate anomalie nei quadri importati. Vuoi visualizzare il file con le anomalie?", MsgBoxStyle.Critical Or MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Controllo Import Abaco") = MsgBoxResult.Yes) Then
                    ApriLink(DirectoryDesktop & "\" & NomeFileLog & ".txt")
                End If
            Else
                MsgBox("Importazione terminata.", vbInformation, "Importazione dati dettaglio Abaco")
            End If

            ' BaseAbaco is closed only on this success path. Every helper query above depends on
            ' it staying open until this point.
            BaseAbaco.Close()
        End If

        Exit Sub
' Reports through GestioneERRORE, then Resume Next continues after the statement that failed.
errore:
        GestioneERRORE("Importazione dati dettaglio Abaco")
        Resume Next
    End Sub

    ''' <summary>
    ''' Fills seven grids in sequence: rptcFE, rptcFR, rptcNE, rptcNR, rptcDF, rptcFN and rptcSE.
    ''' Each register-based section reads the register count from Aziende and loops NRegistro from 1
    ''' to that count. It takes NRigo=1 lines ordered by NProtocollo as one entry per registration,
    ''' then re-reads every line with the same Anno and NTestata to sum the includable taxable and
    ''' tax amounts.
    ''' </summary>
    Private Sub ImportaDettagliato()
        On Error GoTo errore

        If ApriDBAbaco() = True Then

            Dim DirectoryDesktop, NomeFileLog As String
            DirectoryDesktop = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)

            NomeFileLog = "abacospesometro2014"

            If System.IO.File.Exists(DirectoryDesktop & "\" & NomeFileLog & ".txt") Then
                System.IO.File.Delete(DirectoryDesktop & "\" & NomeFileLog & ".txt")
            End If

            ' rec1 holds the first lines of one register, and rec2 holds all lines of one
            ' registration. Each is closed before it is reopened.
            Dim rec1 As New ADODB.Recordset
            Dim rec2 As New ADODB.Recordset

            Dim AnnoDAimportare As String = "2013"


            InsRigoDaImportazione = True


            frmModello.Enabled = False
            frmModello.UseWaitCursor = True
            frmModello.Cursor = Cursors.WaitCursor
            frmModello.stbPanelLeftTempo.Visible = True
            frmModello.pgbTempo.Visible = True
            Application.DoEvents()

            Dim FiltroCodCF As String
            Dim ReportM As Janus.Windows.GridEX.GridEX

            ' NRegistri bounds the register loop, TR is the register type put into the query, and
            ' FiltroSC is the extra WHERE text for the current section.
            Dim NRegistri As Integer
            Dim TR As String
            Dim FiltroSC As String

            Dim C1 As Integer 'contatori
            ' Declared as Long, so each line is rounded by CLng before it is added. Per-line
            ' rounding can differ from rounding the total (see the summing loops).
            Dim Imponibile As Long
            Dim Imposta As Long
            Dim PIVA As String

            Dim PIVAAzienda As String
            Dim ImponibileSorgente As Long
            Dim ImpostaSorgente As Long
            Dim CFA As String

            Dim ImponibileVendita As Long
            Dim ImpostaVendita As Long
            Dim ImponibileAcquisto As Long
            Dim ImpostaAcquisto As Long


            '###############################FATTURE EMESSE############################################
            NRegistri = 0
            ' A NULL register count leaves NRegistri at 0, and the For loop then runs no
            ' iterations. The section adds no rows but is still totalled.
            rec1.Open("SELECT NRegistriIVAVendite FROM Aziende WHERE CODICEAZ='" & TestoSQL(CodAnaAzienda) & "'", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            If IsDBNull(rec1.Fields("NRegistriIVAVendite").Value) = False Then
                NRegistri = rec1.Fields("NRegistriIVAVendite").Value
            End If
            rec1.Close()

            ReportM = frmModello.rptcFE
            TR = "VE"
            ' FE keeps VE registrations with SNC=0 and IntraUE=0.
            FiltroSC = " AND SNC=0 AND IntraUE=0"

            For C1 = 1 To NRegistri


                ' Gets the first line of each qualifying registration in register C1, in protocol
                ' order.
                rec1.Open("SELECT * FROM MovIVA WHERE " & _
                         "CODICEAZ='" & TestoSQL(CodAnaAzienda) & _
                         "' AND AnnoIVA='" & AnnoDAimportare & _
                         "' AND TipoRegistro='" & TR & _
                         "' AND NRegistro=" & C1 & _
                         FiltroCodCF & _
                         FiltroSC & _
                         " AND NRigo=1 ORDER BY NProtocollo", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

                ' The progress bar is resized and reset for each register, so it restarts from
                ' Minimum for every register in turn.
                If rec1.EOF = False Then
                    rec1.MoveLast()
                    rec1.MoveFirst()
                    frmModello.pgbTempo.Maximum = rec1.RecordCount + 1
                    frmModello.pgbTempo.Value = frmModello.pgbTempo.Minimum
                End If

                While rec1.EOF = False
                    ' Only domestic counterparties get an FE row. Foreign ones still move the
                    ' progress bar below.
                    If AnaEstera(CStr(rec1.Fields("CodCF").Value)) = False Then

                        SvuotaDato()

                        PIVA = PIVAAna(CStr(rec1.Fields("CodCF").Value))

                        CFA = ""
                        If Trim(PIVA) = "" Then
                            CFA = CFAAna(CStr(rec1.Fields("CodCF").Value))
                        End If

                        Imponibile = 0
                        Imposta = 0
                        ' The lines of the registration are matched on Anno and NTestata, not on
                        ' AnnoIVA. Every line is read, not only NRigo=1, so multi-line documents
                        ' are summed in full.
                        rec2.Open("SELECT Imponibile, Imposta, CodiceIVA  FROM MovIVA WHERE " & _
                            "CODICEAZ='" & TestoSQL(CodAnaAzienda) & "'" & _
                            " AND Anno='" & TestoSQL(rec1.Fields("Anno").Value) & "'" & _
                            " AND NTestata=" & rec1.Fields("Ntestata").Value & "" & _
                            "", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                        While rec2.EOF = False
                            If CodiceIVADaconsiderare(rec2.Fields("CodiceIVA").Value) = True Then
                                ' Each line is rounded before it is added. For example, two lines
                                ' of 10.5 each round to 10 (half to even) and sum to 20, while
                                ' rounding the exact sum of 21.0 would give 21.
                                Imponibile = Imponibile + CLng(rec2.Fields("Imponibile").Value)
                                Imposta = Imposta + CLng(rec2.Fields("Imposta").Value)
                            End If
                            rec2.MoveNext()
                        End While
                        rec2.Close()

                        Dato(1) = VBL(TogliSpazi(PIVA), 11)
                        Dato(2) = UCase(VBL(TogliSpazi(CFA), 16))
                        Dato(3) = ""
                        Dato(4) = ""
                        Dato(5) = ""
                        ' NULL flags leave the slot empty, as SvuotaDato set it.
                        If IsDBNull(rec1.Fields("Autofattura").Value) = False Then
                            Dato(6) = DaBooleanAX(rec1.Fields("Autofattura").Value)
                        End If

                        If IsDBNull(rec1.Fields("DataDoc").Value) = False Then
                            ' The document date uses the general date format, which can include a
                            ' time part. These dates are not passed through TogliSpazi, so their
                            ' separators are kept.
                            Dato(7) = FormatDateTime(rec1.Fields("DataDoc").Value, DateFormat.GeneralDate)
                        End If

                        If IsDBNull(rec1.Fields("DataOperazione").Value) = False Then
                            Dato(8) = FormatDateTime(rec1.Fields("DataOperazione").Value, DateFormat.GeneralDate)
                        End If

                        If IsDBNull(rec1.Fields("NDoc").Value) = False Then
                            Dato(9) = VBL(rec1.Fields("NDoc").Value, 10)
                        End If

                        ' The rounded totals are written through TogliSpazi and cut to 9
                        ' characters. A negative total loses its minus sign.
                        Dato(10) = VBL(TogliSpazi(Imponibile), 9)
                        Dato(11) = VBL(TogliSpazi(Imposta), 9)

                        ' Logs the registration number, document number and date when both
                        ' identifiers are missing. The row is added anyway.
                        If Trim(CFA & PIVA) = "" Then
                            CreaLog("FE-Fatture emesse: La reg. N. " & _
                                CStr(rec1.Fields("NTestata").Value) & " doc. n." & Dato(9) & " del  " & Dato(7) & " con codice anagrafico " & _
                                rec1.Fields("CodCF").Value & " non ha né partita iva né codice fiscale")
                        End If

                        ' aggiungo alla griglia aggregata 
                        frmModello.AggiungiRiga(ReportM, False, Dato(1), Dato(2), Dato(3), Dato(4), Dato(5), _
                                                Dato(6), Dato(7), Dato(8), Dato(9), Dato(10), Dato(11))

                        Application.DoEvents()

                    End If

                    ' Advances for every first line, domestic or foreign.
                    frmModello.pgbTempo.Value = frmModello.pgbTempo.Value + 1

                    rec1.MoveNext()
                End While
                rec1.Close()
            Next
            Application.DoEvents()
            frmModello.CalcolaTotali(ReportM)

            '################################FATTURE RICEVUTE##################################
            NRegistri = 0
            rec1.Open("SELECT NRegistriIVAAcquisti FROM Aziende WHERE CODICEAZ='" & TestoSQL(CodAnaAzienda) & "'", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            If IsDBNull(rec1.Fields("NRegistriIVAAcquisti").Value) = False Then
                NRegistri = rec1.Fields("NRegistriIVAAcquisti").Value
            End If
            rec1.Close()

            ' FR reads the purchase registers with the same filter as FE.
            ReportM = frmModello.rptcFR
            TR = "AQ"
            FiltroSC = " AND SNC=0 AND IntraUE=0"

            For C1 = 1 To NRegistri


                rec1.Open("SELECT * FROM MovIVA WHERE " & _
                         "CODICEAZ='" & TestoSQL(CodAnaAzienda) & _
                         "' AND AnnoIVA='" & AnnoDAimportare & _
                         "' AND TipoRegistro='" & TR & _
                         "' AND NRegistro=" & C1 & _
                         FiltroCodCF & _
                         FiltroSC & _
                         " AND NRigo=1 ORDER BY NProtocollo", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

                If rec1.EOF = False Then
                    rec1.MoveLast()
                    rec1.MoveFirst()
                    frmModello.pgbTempo.Maximum = rec1.RecordCount + 1
                    frmModello.pgbTempo.Value = frmModello.pgbTempo.Minimum
                End If

                While rec1.EOF = False

                    ' Domestic counterparties give a row keyed on partita IVA only. No codice
                    ' fiscale is looked up, so Dato(2) stays empty.
                    If AnaEstera(CStr(rec1.Fields("CodCF").Value)) = False Then

                        SvuotaDato()

                        PIVA = PIVAAna(CStr(rec1.Fields("CodCF").Value))

                        Imponibile = 0
                        Imposta = 0
                        rec2.Open("SELECT Imponibile, Imposta, CodiceIVA  FROM MovIVA WHERE " & _
                            "CODICEAZ='" & TestoSQL(CodAnaAzienda) & "'" & _
                            " AND Anno='" & TestoSQL(rec1.Fields("Anno").Value) & "'" & _
                            " AND NTestata=" & rec1.Fields("Ntestata").Value & "" & _
                            "", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                        While rec2.EOF = False
                            If CodiceIVADaconsiderare(rec2.Fields("CodiceIVA").Value) = True Then
                                Imponibile = Imponibile + CLng(rec2.Fields("Imponibile").Value)
                                Imposta = Imposta + CLng(rec2.Fields("Imposta").Value)
                            End If
                            rec2.MoveNext()
                        End While
                        rec2.Close()

                        ' For FR, slot 2 stays empty, slots 3 and 4 hold the two dates, slot 5 is
                        ' empty, and slots 6 and 7 hold the two flags.
                        Dato(1) = VBL(TogliSpazi(PIVA), 11)
                        Dato(2) = ""

                        If IsDBNull(rec1.Fields("DataDoc").Value) = False Then
                            Dato(3) = FormatDateTime(rec1.Fields("DataDoc").Value, DateFormat.GeneralDate)
                        End If

                        If IsDBNull(rec1.Fields("DataOperazione").Value) = False Then
                            Dato(4) = FormatDateTime(rec1.Fields("DataOperazione").Value, DateFormat.GeneralDate)
                        End If
                        Dato(5) = ""

                        If IsDBNull(rec1.Fields("ReverseCharge").Value) = False Then
                            Dato(6) = DaBooleanAX(rec1.Fields("ReverseCharge").Value)
                        End If

                        If IsDBNull(rec1.Fields("Autofattura").Value) = False Then
                            Dato(7) = DaBooleanAX(rec1.Fields("Autofattura").Value)
                        End If


                        Dato(8) = VBL(TogliSpazi(Imponibile), 9)
                        Dato(9) = VBL(TogliSpazi(Imposta), 9)

                        ' Only a missing partita IVA is logged here, because FR rows do not use
                        ' the codice fiscale.
                        If Trim(PIVA) = "" Then
                            CreaLog("FR-Fatture ricevute: La reg. N. " & CStr(rec1.Fields("NTestata").Value) & "  del  " & _
                                Dato(4) & " con codice anagrafico " & rec1.Fields("CodCF").Value & " non ha partita iva.")
                        End If

                        ' aggiungo alla griglia aggregata 
                        frmModello.AggiungiRiga(ReportM, False, Dato(1), Dato(2), Dato(3), Dato(4), Dato(5), _
                                                Dato(6), Dato(7), Dato(8), Dato(9))

                        Application.DoEvents()

                    Else
                        ' A foreign counterparty whose state has neither the BL nor the IntraUE
                        ' flag yields an FR row only when Autofattura is True. That row is keyed
                        ' on the company's own partita IVA instead of the counterparty's.
                        If AnaEsteraBL_o_Intra(CStr(rec1.Fields("CodCF").Value)) = False Then
                            If rec1.Fields("Autofattura").Value Then

                                ' Looks up CodAnaAzienda as an Anagrafiche code. If no such row
                                ' exists, the result is empty and the row is logged below.
                                PIVAAzienda = PIVAAna(CodAnaAzienda)

                                ImponibileSorgente = 0
                                ImpostaSorgente = 0
                                ' The amounts are summed in the same way as for a domestic FR row.
                                rec2.Open("SELECT Imponibile, Imposta, CodiceIVA FROM MovIVA WHERE " & _
                                    "CODICEAZ='" & TestoSQL(CodAnaAzienda) & "'" & _
                                    " AND Anno='" & TestoSQL(rec1.Fields("Anno").Value) & "'" & _
                                    " AND NTestata=" & rec1.Fields("Ntestata").Value & "" & _
                                    "", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                                While rec2.EOF = False
                                    If CodiceIVADaconsiderare(rec2.Fields("CodiceIVA").Value) = True Then
                                        ImponibileSorgente = ImponibileSorgente + CLng(rec2.Fields("Imponibile").Value)
                                        ImpostaSorgente = ImpostaSorgente + CLng(rec2.Fields("Imposta").Value)
                                    End If
                                    rec2.MoveNext()
                                End While
                                rec2.Close()

                                Dato(1) = VBL(TogliSpazi(PIVAAzienda), 11)
                                Dato(2) = ""

                                If IsDBNull(rec1.Fields("DataDoc").Value) = False Then
                                    Dato(3) = FormatDateTime(rec1.Fields("DataDoc").Value, DateFormat.GeneralDate)
                                End If

                                If IsDBNull(rec1.Fields("DataOperazione").Value) = False Then
                                    Dato(4) = FormatDateTime(rec1.Fields("DataOperazione").Value, DateFormat.GeneralDate)
                                End If
                                Dato(5) = ""

                                If IsDBNull(rec1.Fields("ReverseCharge").Value) = False Then
                                    Dato(6) = DaBooleanAX(rec1.Fields("ReverseCharge").Value)
                                End If

                                If IsDBNull(rec1.Fields("Autofattura").Value) = False Then
                                    Dato(7) = DaBooleanAX(rec1.Fields("Autofattura").Value)
                                End If

                                Dato(8) = VBL(TogliSpazi(ImponibileSorgente), 9)
                                Dato(9) = VBL(TogliSpazi(ImpostaSorgente), 9)

                                ' Logs the registration when the company's own partita IVA is
                                ' empty. The counterparty code is included for reference.
                                If Trim(PIVAAzienda) = "" Then
                                    CreaLog("FR-Fatture ricevute: La reg. N. " & CStr(rec1.Fields("NTestata").Value) & "  del  " & _
                                        Dato(4) & " con codice anagrafico " & rec1.Fields("CodCF").Value & " non ha partita iva.")
                                End If

                                ' aggiungo alla griglia aggregata 
                                frmModello.AggiungiRiga(ReportM, False, Dato(1), Dato(2), Dato(3), Dato(4), Dato(5), _
                                                        Dato(6), Dato(7), Dato(8), Dato(9))

                                Application.DoEvents()

                            End If
                        End If
                    End If

                    ' Advances for every first line, including foreign ones that produce no row.
                    frmModello.pgbTempo.Value = frmModello.pgbTempo.Value + 1

                    rec1.MoveNext()
                End While
                rec1.Close()
            Next
            Application.DoEvents()
            frmModello.CalcolaTotali(ReportM)

            '#########################NOTE EMESSE########################################
            NRegistri = 0
            rec1.Open("SELECT NRegistriIVAVendite FROM Aziende WHERE CODICEAZ='" & TestoSQL(CodAnaAzienda) & "'", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            If IsDBNull(rec1.Fields("NRegistriIVAVendite").Value) = False Then
                NRegistri = rec1.Fields("NRegistriIVAVendite").Value
            End If
            rec1.Close()

            ' NE reads the sales registers again, this time with SNC<>0.
            ReportM = frmModello.rptcNE
            TR = "VE"
            FiltroSC = " AND SNC<>0 AND IntraUE=0"

            For C1 = 1 To NRegistri
                rec1.Open("SELECT * FROM MovIVA WHERE " & _
                         "CODICEAZ='" & TestoSQL(CodAnaAzienda) & _
                         "' AND AnnoIVA='" & AnnoDAimportare & _
                         "' AND TipoRegistro='" & TR & _
                         "' AND NRegistro=" & C1 & _
                         FiltroCodCF & _
                         FiltroSC & _
                         " AND NRigo=1 ORDER BY NProtocollo", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                If rec1.EOF = False Then
                    rec1.MoveLast()
                    rec1.MoveFirst()
                    frmModello.pgbTempo.Maximum = rec1.RecordCount + 1
                    frmModello.pgbTempo.Value = frmModello.pgbTempo.Minimum
                End If
                While rec1.EOF = False

                    If AnaEstera(CStr(rec1.Fields("CodCF").Value)) = False Then

                        SvuotaDato()

                        PIVA = PIVAAna(CStr(rec1.Fields("CodCF").Value))
                        CFA = ""
                        ' Unlike FE, this test has no Trim. A partita IVA made only of spaces
                        ' therefore skips the codice fiscale lookup. TogliSpazi then empties it,
                        ' so Dato(1) and Dato(2) are both empty and the anomaly is logged.
                        If PIVA = "" Then
                            CFA = CFAAna(CStr(rec1.Fields("CodCF").Value))
                        End If

                        Imponibile = 0
                        Imposta = 0
                        rec2.Open("SELECT Imponibile, Imposta, CodiceIVA  FROM MovIVA WHERE " & _
                            "CODICEAZ='" & TestoSQL(CodAnaAzienda) & "'" & _
                            " AND Anno='" & TestoSQL(rec1.Fields("Anno").Value) & "'" & _
                            " AND NTestata=" & rec1.Fields("Ntestata").Value & "" & _
                            "", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                        While rec2.EOF = False
                            If CodiceIVADaconsiderare(rec2.Fields("CodiceIVA").Value) = True Then
                                Imponibile = Imponibile + CLng(rec2.Fields("Imponibile").Value)
                                Imposta = Imposta + CLng(rec2.Fields("Imposta").Value)
                            End If
                            rec2.MoveNext()
                        End While
                        rec2.Close()

                        ' NE rows hold partita IVA, codice fiscale, the two dates, the document
                        ' number and the two amounts.
                        Dato(1) = VBL(TogliSpazi(PIVA), 11)

                        Dato(2) = UCase(VBL(TogliSpazi(CFA), 16))


                        If IsDBNull(rec1.Fields("DataDoc").Value) = False Then
                            Dato(3) = FormatDateTime(rec1.Fields("DataDoc").Value, DateFormat.GeneralDate)
                        End If

                        If IsDBNull(rec1.Fields("DataOperazione").Value) = False Then
                            Dato(4) = FormatDateTime(rec1.Fields("DataOperazione").Value, DateFormat.GeneralDate)
                        End If
                        If IsDBNull(rec1.Fields("NDoc").Value) = False Then
                            Dato(5) = VBL(rec1.Fields("NDoc").Value, 10)
                        End If
                        Dato(6) = VBL(TogliSpazi(Imponibile), 9)
                        Dato(7) = VBL(TogliSpazi(Imposta), 9)


                        ' The same anomaly check as FE, with the NE wording and the document
                        ' number in slot 5.
                        If Trim(CFA & PIVA) = "" Then
                            CreaLog("NE-Note variazione emesse: La reg. N. " & _
                                CStr(rec1.Fields("NTestata").Value) & " doc. n." & Dato(5) & " del  " & _
                                Dato(3) & " con codice anagrafico " & rec1.Fields("CodCF").Value & " non ha ne partita iva ne codice fiscale")
                        End If

                        ' aggiungo alla griglia aggregata 
                        frmModello.AggiungiRiga(ReportM, False, Dato(1), Dato(2), Dato(3), Dato(4), Dato(5), Dato(6), Dato(7))

                        Application.DoEvents()

                    End If

                    frmModello.pgbTempo.Value = frmModello.pgbTempo.Value + 1

                    rec1.MoveNext()
                End While
                rec1.Close()
            Next
            Application.DoEvents()
            frmModello.CalcolaTotali(ReportM)

            '#########################NOTE RICEVUTE########################################
            NRegistri = 0
            rec1.Open("SELECT NRegistriIVAAcquisti FROM Aziende WHERE CODICEAZ='" & TestoSQL(CodAnaAzienda) & "'", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            If IsDBNull(rec1.Fields("NRegistriIVAAcquisti").Value) = False Then
                NRegistri = rec1.Fields("NRegistriIVAAcquisti").Value
            End If
            rec1.Close()

            ' NR reads the purchase registers with SNC<>0. Rows are keyed on partita IVA only.
            ReportM = frmModello.rptcNR
            TR = "AQ"
            FiltroSC = " AND SNC<>0 AND IntraUE=0"


            For C1 = 1 To NRegistri

                rec1.Open("SELECT * FROM MovIVA WHERE " & _
                          "CODICEAZ='" & TestoSQL(CodAnaAzienda) & _
                          "' AND AnnoIVA='" & AnnoDAimportare & _
                          "' AND TipoRegistro='" & TR & _
                          "' AND NRegistro=" & C1 & _
                          FiltroCodCF & _
                          FiltroSC & _
                          " AND NRigo=1 ORDER BY NProtocollo", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

                If rec1.EOF = False Then
                    rec1.MoveLast()
                    rec1.MoveFirst()
                    frmModello.pgbTempo.Maximum = rec1.RecordCount + 1
                    frmModello.pgbTempo.Value = frmModello.pgbTempo.Minimum
                End If

                While rec1.EOF = False

                    If AnaEstera(CStr(rec1.Fields("CodCF").Value)) = False Then
                        SvuotaDato()

                        PIVA = PIVAAna(CStr(rec1.Fields("CodCF").Value))

                        Imponibile = 0
                        Imposta = 0
                        rec2.Open("SELECT Imponibile, Imposta, CodiceIVA  FROM MovIVA WHERE " & _
                            "CODICEAZ='" & TestoSQL(CodAnaAzienda) & "'" & _
                            " AND Anno='" & TestoSQL(rec1.Fields("Anno").Value) & "'" & _
                            " AND NTestata=" & rec1.Fields("Ntestata").Value & "" & _
                            "", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                        While rec2.EOF = False
                            If CodiceIVADaconsiderare(rec2.Fields("CodiceIVA").Value) = True Then
                                Imponibile = Imponibile + CLng(rec2.Fields("Imponibile").Value)
                                Imposta = Imposta + CLng(rec2.Fields("Imposta").Value)
                            End If
                            rec2.MoveNext()
                        End While
                        rec2.Close()

                        ' NR rows hold partita IVA, document date, operation date and the two
                        ' amounts. There is no document-number column.
                        Dato(1) = VBL(TogliSpazi(PIVA), 11)

                        If IsDBNull(rec1.Fields("DataDoc").Value) = False Then
                            Dato(2) = FormatDateTime(rec1.Fields("DataDoc").Value, DateFormat.GeneralDate)
                        End If

                        If IsDBNull(rec1.Fields("DataOperazione").Value) = False Then
                            Dato(3) = FormatDateTime(rec1.Fields("DataOperazione").Value, DateFormat.GeneralDate)
                        End If

                        Dato(4) = VBL(TogliSpazi(Imponibile), 9)
                        Dato(5) = VBL(TogliSpazi(Imposta), 9)

                        ' Logs only a missing partita IVA.
                        If Trim(PIVA) = "" Then
                            CreaLog("NR-Note variazione ricevute: La reg. N. " & CStr(rec1.Fields("NTestata").Value) & "  del  " & _
                                Dato(2) & " con codice anagrafico " & rec1.Fields("CodCF").Value & " non ha partita iva.")
                        End If

                        ' aggiungo alla griglia aggregata 
                        frmModello.AggiungiRiga(ReportM, False, Dato(1), Dato(2), Dato(3), Dato(4), Dato(5))

                        Application.DoEvents()

                        ' In this section the increment sits inside the domestic branch, so
                        ' foreign first lines do not move the bar.
                        frmModello.pgbTempo.Value = frmModello.pgbTempo.Value + 1


                    End If
                    rec1.MoveNext()
                End While
                rec1.Close()

            Next
            Application.DoEvents()
            frmModello.CalcolaTotali(ReportM)

            '######################CORRISPETTIVI############################################
            NRegistri = 0
            ' The receipts section runs only when the company has at least one receipts register.
            ' A NULL count leaves it at 0 and the section is skipped.
            rec1.Open("SELECT NRegistriIVACorrispettivi FROM Aziende WHERE CODICEAZ='" & TestoSQL(CodAnaAzienda) & "'", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            If IsDBNull(rec1.Fields("NRegistriIVACorrispettivi").Value) = False Then
                NRegistri = rec1.Fields("NRegistriIVACorrispettivi").Value
            End If
            rec1.Close()

            ReportM = frmModello.rptcDF

            If NRegistri > 0 Then
                ' Each receipt of 3600 or more becomes its own row, in DataOp order. This differs
                ' from the SA pass, which groups receipts by codice fiscale.
                rec1.Open("SELECT * FROM CorrispettiviGest3000 WHERE " & _
                          "CODICEAZ='" & TestoSQL(CodAnaAzienda) & _
                          "' AND AnnoIVA='" & AnnoDAimportare & _
                          "' AND Importo>=3600" & _
                          " ORDER BY DataOp", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

                If rec1.EOF = False Then
                    rec1.MoveLast()
                    rec1.MoveFirst()
                    frmModello.pgbTempo.Maximum = rec1.RecordCount + 1
                    frmModello.pgbTempo.Value = frmModello.pgbTempo.Minimum
                End If

                While rec1.EOF = False

                    SvuotaDato()

                    ' A NULL codice fiscale leaves Dato(1) empty after SvuotaDato. The row is
                    ' logged and still added.
                    If IsDBNull(rec1.Fields("CodiceFiscale").Value) = False Then
                        Dato(1) = VBL(TogliSpazi(rec1.Fields("CodiceFiscale").Value), 16)
                    End If

                    If IsDBNull(rec1.Fields("DataOP").Value) = False Then
                        Dato(2) = FormatDateTime(rec1.Fields("DataOp").Value, DateFormat.GeneralDate)
                    End If

                   
                    If IsDBNull(rec1.Fields("Importo").Value) = False Then
                        ' The amount is rounded with CLng before separators are removed and it is
                        ' cut to 9 characters.
                        Dato(3) = VBL(TogliSpazi(CLng(rec1.Fields("Importo").Value)), 9)
                    End If

                    Dato(4) = ""

                    If Trim(Dato(1)) = "" Then
                        CreaLog("DF-Operazioni senza fattura: Il dettaglio scontrino del  " & Dato(2) & " non ha il codice fiscale")
                    End If


                    frmModello.AggiungiRiga(ReportM, False, Dato(1), Dato(2), Dato(3), Dato(4))

                    Application.DoEvents()

                    frmModello.pgbTempo.Value = frmModello.pgbTempo.Value + 1

                    rec1.MoveNext()
                End While
                rec1.Close()
            End If

            '##############################FATTURE EMESSE########################################
            NRegistri = 0
            rec1.Open("SELECT NRegistriIVAVendite FROM Aziende WHERE CODICEAZ='" & TestoSQL(CodAnaAzienda) & "'", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            If IsDBNull(rec1.Fields("NRegistriIVAVendite").Value) = False Then
                NRegistri = rec1.Fields("NRegistriIVAVendite").Value
            End If
            rec1.Close()

            ' FN keeps VE registrations with SNC=0, IntraUE=0 and both NTESTATAAF and NTESTATAUE
            ' equal to 0.
            ReportM = frmModello.rptcFN
            TR = "VE"
            FiltroSC = " AND SNC=0 AND IntraUE=0 AND NTESTATAAF=0 AND NTESTATAUE=0"

            For C1 = 1 To NRegistri


                rec1.Open("SELECT * FROM MovIVA WHERE " & _
                         "CODICEAZ='" & TestoSQL(CodAnaAzienda) & _
                         "' AND AnnoIVA='" & AnnoDAimportare & _
                         "' AND TipoRegistro='" & TR & _
                         "' AND NRegistro=" & C1 & _
                         FiltroCodCF & _
                         FiltroSC & _
                         " AND NRigo=1 ORDER BY NProtocollo", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

                If rec1.EOF = False Then
                    rec1.MoveLast()
                    rec1.MoveFirst()
                    frmModello.pgbTempo.Maximum = rec1.RecordCount + 1
                    frmModello.pgbTempo.Value = frmModello.pgbTempo.Minimum
                End If

                While rec1.EOF = False

                    ' Only foreign counterparties whose state has neither the BL nor the IntraUE
                    ' flag produce FN rows.
                    If AnaEstera(CStr(rec1.Fields("CodCF").Value)) = True Then
                        If AnaEsteraBL_o_Intra(CStr(rec1.Fields("CodCF").Value)) = False Then

                            SvuotaDato()

                            Dim recAnag As New ADODB.Recordset

                            recAnag.Open("SELECT * FROM Anagrafiche WHERE CodiceAna='" & TestoSQL(rec1.Fields("CodCF").Value) & "'", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                            ' When the counterparty code has no Anagrafiche row, no FN row is
                            ' built, but recAnag is still closed below.
                            If recAnag.EOF = False Then

                                PIVA = PIVAAna(CStr(rec1.Fields("CodCF").Value))

                                CFA = ""
                                If PIVA = "" Then
                                    CFA = CFAAna(CStr(rec1.Fields("CodCF").Value))
                                End If

                                ImponibileVendita = 0
                                ImpostaVendita = 0
                                rec2.Open("SELECT Imponibile, Imposta, CodiceIVA FROM MovIVA WHERE " & _
                                    "CODICEAZ='" & TestoSQL(CodAnaAzienda) & "'" & _
                                    " AND Anno='" & TestoSQL(rec1.Fields("Anno").Value) & "'" & _
                                    " AND NTestata=" & rec1.Fields("Ntestata").Value & "" & _
                                    "", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                                ' Sums the includable lines of the registration with per-line
                                ' rounding, as in FE.
                                While rec2.EOF = False
                                    If CodiceIVADaconsiderare(rec2.Fields("CodiceIVA").Value) = True Then
                                        ImponibileVendita = ImponibileVendita + CLng(rec2.Fields("Imponibile").Value)
                                        ImpostaVendita = ImpostaVendita + CLng(rec2.Fields("Imposta").Value)
                                    End If
                                    rec2.MoveNext()
                                End While
                                rec2.Close()

                                ' Follows the same person/company split as the BL pass. Slots 1 to
                                ' 6 hold personal data and slots 7 to 10 hold company data.
                                If recAnag.Fields("Persona").Value = 1 Then
                                    If IsDBNull(recAnag.Fields("CodicePF").Value) = False Then
                                        If Trim(recAnag.Fields("CodicePF").Value) <> "" Then
                                            Dim recAnaPF As New ADODB.Recordset
                                            recAnaPF.Open("SELECT * FROM AnaPerFis WHERE CodiceAna='" & TestoSQL(recAnag.Fields("CodicePF").Value) & "'", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

                                            If recAnaPF.EOF = False Then
                                                If IsDBNull(recAnaPF.Fields("Cognome").Value) = False Then
                                                    Dato(1) = VBL(recAnaPF.Fields("Cognome").Value, 24)
                                                End If

                                                If IsDBNull(recAnaPF.Fields("Nome").Value) = False Then
                                                    Dato(2) = VBL(recAnaPF.Fields("Nome").Value, 20)
                                                End If

                                                If IsDBNull(recAnaPF.Fields("DataNascita").Value) = False Then
                                                    Dato(3) = VBL(TogliSpazi(FormatDateTime(recAnaPF.Fields("DataNascita").Value, DateFormat.ShortDate)), 10)
                                                End If

                                                If IsDBNull(recAnaPF.Fields("ComuneNascita").Value) = False Then
                                                    Dato(4) = VBL(recAnaPF.Fields("ComuneNascita").Value, 40)
                                                End If

                                                If IsDBNull(recAnaPF.Fields("ProvinciaNascita").Value) = False Then
                                                    Dato(5) = VBL(TogliSpazi(recAnaPF.Fields("ProvinciaNascita").Value), 2)
                                                End If

                                                Dato(6) = VBL(TogliSpazi(CodiceStato_da_IDStato(recAnag.Fields("IDStato").Value)), 3)

                                            End If

                                            recAnaPF.Close()

                                        End If
                                    End If

                                Else

                                    If IsDBNull(recAnag.Fields("RagioneSociale").Value) = False Then
                                        Dato(7) = VBL(recAnag.Fields("RagioneSociale").Value, 60)
                                    End If

                                    If IsDBNull(recAnag.Fields("Comune").Value) = False Then
                                        Dato(8) = VBL(recAnag.Fields("Comune").Value, 40)
                                    End If

                                    Dato(9) = VBL(TogliSpazi(CodiceStato_da_IDStato(recAnag.Fields("IDStato").Value)), 3)

                                    If IsDBNull(recAnag.Fields("Indirizzo").Value) = False Then
                                        Dato(10) = VBL(recAnag.Fields("Indirizzo").Value, 40)
                                    End If

                                    If IsDBNull(recAnag.Fields("NumeroCivico").Value) = False Then
                                        Dato(10) = VBL(Dato(10) & " " & recAnag.Fields("NumeroCivico").Value, 40)
                                    End If

                                End If

                                ' Removes line breaks from the name and address slots, as in the
                                ' BL pass.
                                For i = 1 To 10
                                    If Dato(i) <> "" Then
                                        Dato(i) = Replace(Dato(i), vbCrLf, " ")
                                    End If
                                Next


                                If IsDBNull(rec1.Fields("DataDoc").Value) = False Then
                                    Dato(11) = FormatDateTime(rec1.Fields("DataDoc").Value, DateFormat.GeneralDate)
                                End If

                                If IsDBNull(rec1.Fields("DataOperazione").Value) = False Then
                                    Dato(12) = FormatDateTime(rec1.Fields("DataOperazione").Value, DateFormat.GeneralDate)
                                End If

                                ' When an operation date is present, the document date is dropped,
                                ' so only one of slots 11 and 12 is non-empty. A registration
                                ' without DataOperazione keeps its DataDoc in slot 11.
                                If Trim(Dato(12)) <> "" Then
                                    Dato(11) = ""
                                End If

                                If IsDBNull(rec1.Fields("NDoc").Value) = False Then
                                    Dato(13) = VBL(rec1.Fields("NDoc").Value, 10)
                                End If


                                ' Slot 14 is cleared and then left out of the AggiungiRiga call,
                                ' so the FN row has fifteen values after the grid argument.
                                Dato(14) = ""
                                Dato(15) = VBL(TogliSpazi(ImponibileVendita), 9)
                                Dato(16) = VBL(TogliSpazi(ImpostaVendita), 9)


                                ' aggiungo alla griglia aggregata 
                                frmModello.AggiungiRiga(ReportM, False, Dato(1), Dato(2), Dato(3), Dato(4), Dato(5), Dato(6), _
                                                        Dato(7), Dato(8), Dato(9), Dato(10), Dato(11), _
                                                        Dato(12), Dato(13), Dato(15), Dato(16))

                                Application.DoEvents()

                            End If
                            ' Closed for every counterparty that reaches this branch, whether or
                            ' not its Anagrafiche row was found.
                            recAnag.Close()

                        End If
                    End If

                    frmModello.pgbTempo.Value = frmModello.pgbTempo.Value + 1

                    rec1.MoveNext()
                End While
                rec1.Close()
            Next

            '#################################FATTURE RICEVUTE #######################################
            NRegistri = 0
            rec1.Open("SELECT NRegistriIVAAcquisti FROM Aziende WHERE CODICEAZ='" & TestoSQL(CodAnaAzienda) & "'", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            If IsDBNull(rec1.Fields("NRegistriIVAAcquisti").Value) = False Then
                NRegistri = rec1.Fields("NRegistriIVAAcquisti").Value
            End If
            rec1.Close()

            ' SE repeats the FN flow for purchase registers with SNC=0 and IntraUE=0. It has no
            ' NTESTATAAF/NTESTATAUE filter.
            ReportM = frmModello.rptcSE
            TR = "AQ"
            FiltroSC = " AND SNC=0 AND IntraUE=0"

            For C1 = 1 To NRegistri


                rec1.Open("SELECT * FROM MovIVA WHERE " & _
                         "CODICEAZ='" & TestoSQL(CodAnaAzienda) & _
                         "' AND AnnoIVA='" & AnnoDAimportare & _
                         "' AND TipoRegistro='" & TR & _
                         "' AND NRegistro=" & C1 & _
                         FiltroCodCF & _
                         FiltroSC & _
                         " AND NRigo=1 ORDER BY NProtocollo", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

                If rec1.EOF = False Then
                    rec1.MoveLast()
                    rec1.MoveFirst()
                    frmModello.pgbTempo.Maximum = rec1.RecordCount + 1
                    frmModello.pgbTempo.Value = frmModello.pgbTempo.Minimum
                End If

                While rec1.EOF = False

                    If AnaEstera(CStr(rec1.Fields("CodCF").Value)) = True Then
                        If AnaEsteraBL_o_Intra(CStr(rec1.Fields("CodCF").Value)) = False Then

                            SvuotaDato()

                            Dim recAnag As New ADODB.Recordset

                            recAnag.Open("SELECT * FROM Anagrafiche WHERE CodiceAna='" & TestoSQL(rec1.Fields("CodCF").Value) & "'", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                            If recAnag.EOF = False Then

                                ' The partita IVA and codice fiscale are looked up here, but the
                                ' row below fills slot 11 from recAnag directly.
                                PIVA = PIVAAna(CStr(rec1.Fields("CodCF").Value))

                                CFA = ""
                                If PIVA = "" Then
                                    CFA = CFAAna(CStr(rec1.Fields("CodCF").Value))
                                End If

                                ImponibileAcquisto = 0
                                ImpostaAcquisto = 0
                                rec2.Open("SELECT Imponibile, Imposta, CodiceIVA FROM MovIVA WHERE " & _
                                    "CODICEAZ='" & TestoSQL(CodAnaAzienda) & "'" & _
                                    " AND Anno='" & TestoSQL(rec1.Fields("Anno").Value) & "'" & _
                                    " AND NTestata=" & rec1.Fields("Ntestata").Value & "" & _
                                    "", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                                ' Sums includable purchase lines with per-line rounding.
                                While rec2.EOF = False
                                    If CodiceIVADaconsiderare(rec2.Fields("CodiceIVA").Value) = True Then
                                        ImponibileAcquisto = ImponibileAcquisto + CLng(rec2.Fields("Imponibile").Value)
                                        ImpostaAcquisto = ImpostaAcquisto + CLng(rec2.Fields("Imposta").Value)
                                    End If
                                    rec2.MoveNext()
                                End While
                                rec2.Close()

                                ' Follows the same person/company split as FN. A natural person
                                ' without a usable CodicePF gets no name or state slots.
                                If recAnag.Fields("Persona").Value = 1 Then
                                    If IsDBNull(recAnag.Fields("CodicePF").Value) = False Then
                                        If Trim(recAnag.Fields("CodicePF").Value) <> "" Then
                                            Dim recAnaPF As New ADODB.Recordset
                                            recAnaPF.Open("SELECT * FROM AnaPerFis WHERE CodiceAna='" & TestoSQL(recAnag.Fields("CodicePF").Value) & "'", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

                                            If recAnaPF.EOF = False Then

                                                If IsDBNull(recAnaPF.Fields("Cognome").Value) = False Then
                                                    Dato(1) = VBL(recAnaPF.Fields("Cognome").Value, 24)
                                                End If

                                                If IsDBNull(recAnaPF.Fields("Nome").Value) = False Then
                                                    Dato(2) = VBL(recAnaPF.Fields("Nome").Value, 20)
                                                End If

                                                If IsDBNull(recAnaPF.Fields("DataNascita").Value) = False Then
                                                    Dato(3) = VBL(TogliSpazi(FormatDateTime(recAnaPF.Fields("DataNascita").Value, DateFormat.ShortDate)), 10)
                                                End If

                                                If IsDBNull(recAnaPF.Fields("ComuneNascita").Value) = False Then
                                                    Dato(4) = VBL(recAnaPF.Fields("ComuneNascita").Value, 40)
                                                End If

                                                If IsDBNull(recAnaPF.Fields("ProvinciaNascita").Value) = False Then
                                                    Dato(5) = VBL(TogliSpazi(recAnaPF.Fields("ProvinciaNascita").Value), 2)
                                                End If

                                                Dato(6) = VBL(TogliSpazi(CodiceStato_da_IDStato(recAnag.Fields("IDStato").Value)), 3)

                                            End If
                                            recAnaPF.Close()
                                        End If
                                    End If
                                Else

                                    If IsDBNull(recAnag.Fields("RagioneSociale").Value) = False Then
                                        Dato(7) = VBL(recAnag.Fields("RagioneSociale").Value, 60)
                                    End If

                                    If IsDBNull(recAnag.Fields("Comune").Value) = False Then
                                        Dato(8) = VBL(recAnag.Fields("Comune").Value, 40)
                                    End If

                                    Dato(9) = VBL(TogliSpazi(CodiceStato_da_IDStato(recAnag.Fields("IDStato").Value)), 3)

                                    If IsDBNull(recAnag.Fields("Indirizzo").Value) = False Then
                                        Dato(10) = VBL(recAnag.Fields("Indirizzo").Value, 40)
                                    End If
                                    If IsDBNull(recAnag.Fields("NumeroCivico").Value) = False Then
                                        Dato(10) = VBL(Dato(10) & " " & recAnag.Fields("NumeroCivico").Value, 40)
                                    End If
                                End If

                                For i = 1 To 10
                                    If Dato(i) <> "" Then
                                        Dato(i) = Replace(Dato(i), vbCrLf, " ")
                                    End If
                                Next

                                Dato(11) = ""

                                ' Fills slot 11 with the counterparty's partita IVA, cut to 11
                                ' characters, only when the state code in slot 6 or slot 9 equals
                                ' "037". For any other state code, slot 11 stays empty.
                                If Dato(6) = "037" Then
                                    Dato(11) = VBL(recAnag.Fields("PartitaIVA").Value, 11)
                                End If
                                If Dato(9) = "037" Then
                                    Dato(11) = VBL(recAnag.Fields("PartitaIVA").Value, 11)
                                End If


                                ' Slot 12 takes the document date and slot 13 the operation date.
                                ' Unlike FN, both are kept.
                                If IsDBNull(rec1.Fields("DataDoc").Value) = False Then
                                    Dato(12) = FormatDateTime(rec1.Fields("DataDoc").Value, DateFormat.GeneralDate)
                                End If

                                If IsDBNull(rec1.Fields("DataOperazione").Value) = False Then
                                    Dato(13) = FormatDateTime(rec1.Fields("DataOperazione").Value, DateFormat.GeneralDate)
                                End If


                                ' Slot 14 first takes the operation date. A non-NULL NDoc then
                                ' overwrites it, so the operation date remains in slot 14 only
                                ' when the document number is NULL.
                                If IsDBNull(rec1.Fields("DataOperazione").Value) = False Then
                                    Dato(14) = FormatDateTime(rec1.Fields("DataOperazione").Value, DateFormat.GeneralDate)
                                End If


                                If IsDBNull(rec1.Fields("NDoc").Value) = False Then
                                    Dato(14) = VBL(rec1.Fields("NDoc").Value, 10)
                                End If

                                ' Unlike FN, the row passes Dato(14), the document number.
                                Dato(15) = VBL(TogliSpazi(ImponibileAcquisto), 9)
                                ' The purchase totals go in slots 15 and 16, cut to 9 characters.
                                ' A negative total loses its minus sign.
                                Dato(16) = VBL(TogliSpazi(ImpostaAcquisto), 9)

                                ' aggiungo alla griglia aggregata 
                                frmModello.AggiungiRiga(ReportM, False, Dato(1), Dato(2), Dato(3), Dato(4), Dato(5), Dato(6), _
                                                        Dato(7), Dato(8), Dato(9), Dato(10), Dato(11), _
                                                        Dato(12), Dato(13), Dato(14), Dato(15), Dato(16))


                                Application.DoEvents()

                            End If
                            recAnag.Close()

                        End If
                    End If

                    frmModello.pgbTempo.Value = frmModello.pgbTempo.Value + 1

                    rec1.MoveNext()
                End While
                rec1.Close()
            Next
            Application.DoEvents()
            ' Only the FR, FE, NE, NR and SE grids are passed to CalcolaTotali in this method.
            frmModello.CalcolaTotali(ReportM)

            ' Clears the import flag and re-enables the form after the last section.
            InsRigoDaImportazione = False

            frmModello.stbPanelLeftTempo.Visible = False
            frmModello.pgbTempo.Visible = False

            frmModello.Enabled = True
            frmModello.UseWaitCursor = False
            frmModello.Cursor = Cursors.Default

            Application.DoEvents()

            ' Uses the same log-existence test as the aggregated import to choose between offering
            ' the anomaly file and showing the completion message.
            If System.IO.File.Exists(DirectoryDesktop & "\" & NomeFileLog & ".txt") Then

                If (MsgBox("Riscontrate anomalie nei quadri importati. Vuoi visualizzare il file con le anomalie?", MsgBoxStyle.Critical Or MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Controllo Import Abaco") = MsgBoxResult.Yes) Then
                    ApriLink(DirectoryDesktop & "\" & NomeFileLog & ".txt")
                End If
            Else
                MsgBox("Importazione terminata.", vbInformation, "Importazione dati dettaglio Abaco")
            End If

            ' Closed here so that every helper call above could run against the open connection.
            BaseAbaco.Close()
        End If

        Exit Sub
errore:
        GestioneERRORE("Importazione dati dettaglio Abaco")
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns the PartitaIVA of an Anagrafiche code. The result is empty when the code has no row
    ''' or the field is NULL. The result is set to empty before the error handler is armed, so it
    ''' stays empty unless the assignment succeeds.
    ''' </summary>
    Private Function PIVAAna(ByVal CodiceAna As String) As String
        Dim rec1 As New ADODB.Recordset
        PIVAAna = ""
        On Error GoTo errore
        rec1.Open("SELECT PartitaIVA FROM Anagrafiche WHERE CodiceAna='" & TestoSQL(CodiceAna) & "'", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        If rec1.EOF = False Then
            If IsDBNull(rec1.Fields("PartitaIVA").Value) = False Then
                PIVAAna = rec1.Fields("PartitaIVA").Value
            End If
        End If
        rec1.Close()
        Exit Function
errore:
        GestioneERRORE("PIVAAna")
        Resume Next
    End Function
    ''' <summary>
    ''' Returns the CodiceFiscale of an Anagrafiche code in the same way as PIVAAna. It is empty
    ''' when the row is missing or the field is NULL.
    ''' </summary>
    Private Function CFAAna(ByVal CodiceAna As String) As String
        Dim rec1 As New ADODB.Recordset
        CFAAna = ""
        On Error GoTo errore
        rec1.Open("SELECT CodiceFiscale FROM Anagrafiche WHERE CodiceAna='" & TestoSQL(CodiceAna) & "'", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        If rec1.EOF = False Then
            If IsDBNull(rec1.Fields("CodiceFiscale").Value) = False Then
                CFAAna = rec1.Fields("CodiceFiscale").Value
            End If
        End If
        rec1.Close()
        Exit Function
errore:
        GestioneERRORE("CFAAna")
        Resume Next
    End Function

    ''' <summary>
    ''' True only when the code has an Anagrafiche row with a non-NULL, nonzero IDStato. An unknown
    ''' code or IDStato 0 gives False, so such counterparties go into the domestic sections.
    ''' </summary>
    Private Function AnaEstera(ByVal CodiceAna As String) As Boolean
        Dim rec1 As New ADODB.Recordset
        AnaEstera = False
        On Error GoTo errore
        rec1.Open("SELECT IDStato FROM Anagrafiche WHERE CodiceAna='" & TestoSQL(CodiceAna) & "'", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        If rec1.EOF = False Then
            If IsDBNull(rec1.Fields("IDStato").Value) = False Then
                If rec1.Fields("IDStato").Value <> 0 Then
                    AnaEstera = True
                End If
            End If
        End If
        rec1.Close()
        Exit Function
errore:
        GestioneERRORE("AnaEstera")
        Resume Next
    End Function

    ''' <summary>
    ''' True when the counterparty's StatiEsteri row has BL or IntraUE set. A missing row, IDStato 0
    ''' or a NULL IDStato gives False. Both flags are tested, and either one is enough.
    ''' </summary>
    Private Function AnaEsteraBL_o_Intra(ByVal CodiceAna As String) As Boolean
        Dim rec1 As New ADODB.Recordset
        Dim rec2 As New ADODB.Recordset
        AnaEsteraBL_o_Intra = False

        On Error GoTo errore

        rec1.Open("SELECT IDStato FROM Anagrafiche WHERE CodiceAna='" & TestoSQL(CodiceAna) & "'", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        If rec1.EOF = False Then
            If IsDBNull(rec1.Fields("IDStato").Value) = False Then
                If rec1.Fields("IDStato").Value <> 0 Then

                    rec2.Open("SELECT * FROM StatiEsteri WHERE ID=" & rec1.Fields("IDStato").Value & "", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                    If rec2.EOF = False Then
                        If rec2.Fields("BL").Value = True Then
                            AnaEsteraBL_o_Intra = True
                        End If

                        If rec2.Fields("IntraUE").Value = True Then
                            AnaEsteraBL_o_Intra = True
                        End If
                    End If
                    rec2.Close()
                End If
            End If
        End If
        rec1.Close()
        Exit Function
errore:
        GestioneERRORE("AnaEsteraNoBL_e_NoIntra")
        Resume Next
    End Function

    ''' <summary>
    ''' Returns the CodiceStato for a StatiEsteri ID. It falls back to "000" when no row matches.
    ''' </summary>
    Private Function CodiceStato_da_IDStato(ByVal IDStato As Integer) As String
        Dim rec1 As New ADODB.Recordset
        CodiceStato_da_IDStato = "000"
        On Error GoTo errore
        rec1.Open("SELECT CodiceStato FROM StatiEsteri WHERE ID=" & IDStato & "", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        If rec1.EOF = False Then
            CodiceStato_da_IDStato = rec1.Fields("CodiceStato").Value
        End If
        rec1.Close()
        Exit Function
errore:
        GestioneERRORE("CodiceStato_da_IDStato")
        Resume Next
    End Function

    ''' <summary>
    ''' Removes spaces, dots, dashes, colons, semicolons, commas and CR/LF pairs, then trims. For
    ''' example, "IT 01-23.45" becomes "IT012345" and -1234 becomes "1234". The parameter is
    ''' untyped, so numbers are converted to text first.
    ''' </summary>
    Private Function TogliSpazi(ByVal tsCampo) As String
        TogliSpazi = Trim(Replace(tsCampo, " ", ""))
        TogliSpazi = Trim(Replace(TogliSpazi, ".", ""))
        TogliSpazi = Trim(Replace(TogliSpazi, "-", ""))
        TogliSpazi = Trim(Replace(TogliSpazi, ":", ""))
        TogliSpazi = Trim(Replace(TogliSpazi, ";", ""))
        TogliSpazi = Trim(Replace(TogliSpazi, ",", ""))
        TogliSpazi = Trim(Replace(TogliSpazi, vbCrLf, ""))
    End Function

    ''' <summary>
    ''' Keeps at most the first vblLen characters. Shorter values are returned unchanged and are not
    ''' padded, for example VBL("ABCDEFGHIJKL", 11) returns "ABCDEFGHIJK".
    ''' </summary>
    Private Function VBL(ByVal vblCampo As String, ByVal vblLen As Integer) As String
        VBL = Left$(vblCampo, vblLen)
    End Function

    ''' <summary>
    ''' Nothing and DBNull become empty. Any other value is converted to a string with each single
    ''' quote doubled, so l'ape becomes l''ape and can sit inside a quoted SQL literal.
    ''' </summary>
    Private Function TestoSQL(ByVal Valore As Object) As String
        If Valore Is Nothing OrElse IsDBNull(Valore) Then
            Return ""
        End If
        Return Replace(CStr(Valore), "'", "''")
    End Function

    ''' <summary>
    ''' Resets every slot from 0 to UBound. Sections that write only some slots rely on this to
    ''' leave the remaining columns empty.
    ''' </summary>
    Private Sub SvuotaDato()
        For i = 0 To UBound(Dato)
            Dato(i) = ""
        Next
    End Sub

    ''' <summary>
    ''' Appends one line to the same desktop file the import methods delete and check. AppendText
    ''' creates the file if it does not exist. The writer is flushed and closed on every call, so
    ''' each entry is on disk before the import continues.
    ''' </summary>
    Private Sub CreaLog(ByVal Testo As String)
        Dim DirectoryDesktop As String
        DirectoryDesktop = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
        Dim sw As System.IO.StreamWriter = System.IO.File.AppendText(DirectoryDesktop & "\abacospesometro2014.txt")
        sw.WriteLine(Testo)
        sw.Flush()
        sw.Close()
    End Sub

    ''' <summary>
    ''' Defaults to True, so a VAT code that is missing from CodiciIVA, or has a NULL Tipo, is
    ''' counted. Only a Tipo exactly equal to "Escluso" makes it False.
    ''' </summary>
    Private Function CodiceIVADaconsiderare(ByVal CIVA As String) As Boolean
        Dim rec1 As New ADODB.Recordset
        CodiceIVADaconsiderare = True
        On Error GoTo errore

        rec1.Open("SELECT Tipo From CodiciIVA WHERE CodiceIVA='" & TestoSQL(CIVA) & "'", BaseAbaco, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

        If rec1.EOF = False Then
            If IsDBNull(rec1.Fields("Tipo").Value) = False Then
                If rec1.Fields("Tipo").Value = "Escluso" Then
                    CodiceIVADaconsiderare = False
                End If
            End If
        End If
        rec1.Close()
        Exit Function
errore:
        GestioneERRORE("CodiceIVADaconsiderare")
        Resume Next
    End Function

End Module
