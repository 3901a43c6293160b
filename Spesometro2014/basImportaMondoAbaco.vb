Module basImportaMondoAbaco

    ''' <summary>
    ''' Entry point for the import. The code is matched exactly and is case-sensitive. Only "D" runs
    ''' an import; "A", "BL" and "SE" just show a message box. A value that matches no Case runs
    ''' nothing inside the Select and falls straight through to Messaggio.
    ''' </summary>
    Public Sub ImportaAbacoGestionale(ByVal TipoDati_A_D_BL_SE As String)
        Select Case TipoDati_A_D_BL_SE

            Case "A" '  Aggregato
                MsgBox("Il programma importa solo i dati dei quadri analitici (FE - FR -NE - DF - FN - TU - SE)", vbInformation, "Controllo:")
                ' Returning here skips the Messaggio call below, so "A" is the only code that ends
                ' without it.
                Exit Sub
            Case "BL" '  BL
                MsgBox("Casistica non gestita!", vbExclamation + vbOKOnly, "Mondo Abaco Gestionale")
            Case "D" ' Dettagliato
                ImportaDettagliato()
            Case "SE"
                MsgBox("Casistica non gestita!", vbExclamation + vbOKOnly, "Mondo Abaco Gestionale")

        End Select

        ' Reached after "BL", "SE", "D" and any unmatched code, so Messaggio runs even when
        ' nothing was imported.
        Messaggio()
    End Sub

    ''' <summary>
    ''' Builds aggregated rows in four passes that share the rptc variable. First, domestic
    ''' customers get one FA row each, with totals from their sales headers plus the purchase
    ''' headers that carry the same fiscal code and VAT number. Second, the same customer groups are
    ''' walked again, and purchase totals are added as new FA rows only for pairs not already in the
    ''' grid. Third, foreign customers whose state is flagged neither BL nor IntraUE get BL rows.
    ''' Fourth, foreign suppliers on the same terms get BL rows. Totals are recomputed on a grid
    ''' after the passes that fill it.
    ''' </summary>
    Private Sub ImportaAggregati()
        ' Any runtime error goes to Errore, where GestioneERRORE reports it, and Resume Next then
        ' goes on with the statement after the one that failed. A bad field value therefore leaves
        ' one sum or cell unchanged instead of stopping the import.
        On Error GoTo Errore

        ' The year is kept as text and spliced into the SQL strings.
        Dim sAnno       As String


        ' A failed connection returns before the form is disabled, so there is no wait cursor or
        ' progress bar to restore on that path.
        If ApriDBMondoAbaco() = False Then Exit Sub

        '  Cancello il file ABACOSPESOMETRO2014.TXT se esiste
        Dim s_desktop = System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)

        ' CreaLog only appends to this file. Deleting it first means that, at the end, the file
        ' exists only if this run logged at least one anomaly, and that is the test used before
        ' the closing message.
        If IO.File.Exists(s_desktop & "\abacospesometro2014.txt") Then
            IO.File.Delete(s_desktop & "\abacospesometro2014.txt")
        End If

        ' Points at whichever grid the current pass fills. It is reassigned before the BL passes,
        ' and AggiungiRiga and CalcolaTotali use whatever it holds at the time.
        Dim rptc As Janus.Windows.GridEX.GridEX
        Dim rstTestate As New ADODB.Recordset
        Dim rstTipoPartita As New ADODB.Recordset

        ' Fixed year used by every query in this method. It is concatenated without quotes, so
        ' YEAR(DataFattura)=2013 compares numbers.
        sAnno = "2013"

        Dim bTrovatoRecord As Boolean = False

        ' Shared flag raised for the whole import and lowered again after the last CalcolaTotali.
        ' Code that checks it can tell rows added by the import from rows entered by hand.
        InsRigoDaImportazione = True


        ' Disables the form and shows the progress controls before the long loops. DoEvents lets
        ' the window repaint so the wait cursor and bar show at once.
        With frmModello
            .Enabled = False
            .UseWaitCursor = True
            .Cursor = Cursors.WaitCursor
            .stbPanelLeftTempo.Visible = True
            .pgbTempo.Visible = True
            Application.DoEvents()
        End With

        '********************************************
        '* Inserisco i dati dei docu emessi (FA)   *
        '********************************************

        rptc = frmModello.rptcFA
        ' Gives one row per distinct combination of CODICEANA, PARTITAIVA and CODICEFISCALE on the
        ' year's sales headers. CodAnaAzienda and sAnno are concatenated unquoted, so both must be
        ' numeric text.
        rstTestate.Open("SELECT CODICEANA, PARTITAIVA, CODICEFISCALE FROM TESTATEDOC WHERE CODICEAZ=" & CodAnaAzienda & " AND YEAR(DataFattura)=" & sAnno & " GROUP BY CODICEANA, PARTITAIVA, CODICEFISCALE ORDER BY CODICEANA", BaseMondoAbacoFatturazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

        ' With a keyset cursor, MoveLast then MoveFirst makes RecordCount reliable before the
        ' loop. The maximum is one more than the number of groups, so one increment per group
        ' never goes past it. For example, 3 groups give a maximum of 4 and the value ends at 3 at
        ' most. On an empty result the bar is left as it was.
        If rstTestate.EOF = False Then
            rstTestate.MoveLast()
            rstTestate.MoveFirst()
            frmModello.pgbTempo.Maximum = rstTestate.RecordCount + 1
            frmModello.pgbTempo.Value = frmModello.pgbTempo.Minimum
        End If

        ' One pass of this loop per distinct CODICEANA, PARTITAIVA and CODICEFISCALE group, in
        ' CODICEANA order.
        Do Until rstTestate.EOF


            ' A group with neither a VAT number nor a fiscal code jumps straight to MoveNext. No
            ' row is produced and the progress bar does not move for it.
            If Len(rstTestate.Fields("PARTITAIVA").Value) = 0 And Len(rstTestate.Fields("CODICEFISCALE").Value) = 0 Then
                GoTo ProssimoRecordTestateFA
            End If

            ' Set to True only when at least one VAT slot on one of the group's documents passes
            ' CodiceIVADaconsiderare. A row is added only in that case.
            bTrovatoRecord = False

            ' AnaEstera is True when the client has a non-empty CODICESTERO. Foreign clients are
            ' left to the BL pass further down.
            If Not AnaEstera(rstTestate.Fields("CODICEANA").Value, "C") Then

                ' Clears every cell of Dato, so values from the previous group cannot reach cells
                ' this pass does not set, such as cell 6.
                SvuotaDato()

                Dim sPIVA As String
                Dim sCFANOPIVA As String

                Dim iCelle As Integer

                ' Declared inside the loop body. A local declared in a VB.NET block without an
                ' initializer keeps its value from the previous iteration, which is why every
                ' counter is set to zero explicitly below.
                Dim ImponibileF_TOTNumFatt As Long
                Dim ImponibileF_NC As Long
                Dim ImpostaF As Long
                Dim ImpostaF_NC As Long

                Dim NumFattF As Long
                Dim NumFattA As Long

                Dim bIvaDaConsiderare As Boolean

                Dim TogliImponibileA As Long
                Dim AggiungiImponibileA As Long
                Dim TogliImpostaA As Long
                Dim AggiungiImpostaA As Long


                ' The VAT number comes from the CLIENTI record for CODICEANA, not from the
                ' PARTITAIVA of the grouped header. The fiscal code is fetched only when that VAT
                ' number is blank after Trim, so at most one of cells 1 and 2 ends up non-empty.
                sPIVA = PIVAAna(rstTestate.Fields("CODICEANA").Value, "C")

                sCFANOPIVA = ""
                If Trim(sPIVA) = "" Then
                    sCFANOPIVA = CFAAna(rstTestate.Fields("CODICEANA").Value, "C")
                End If


                ' TogliSpazi removes spaces and the characters . - : ; , and VBL then keeps at
                ' most the first 11 characters. For example, "0123 456-7890" becomes
                ' "01234567890".
                Dato(1) = VBL(TogliSpazi(sPIVA), 11)                                '  Partita IVA su 11 caratteri solo del destinatario
                Dato(2) = UCase(VBL(TogliSpazi(sCFANOPIVA), 16))        '  Codice Fiscale su 16 caratteri solo del destinatario alfanumerico
                Dato(3) = ""   '  codice fiscale dell'intermediario

                ' Zeroes all ten per-group accumulators. Without this, totals from the previous
                ' group would carry over, because of the block-local Dim behaviour noted above.
                NumFattF = 0
                NumFattA = 0
                ImponibileF_TOTNumFatt = 0
                ImponibileF_NC = 0
                ImpostaF = 0
                ImpostaF_NC = 0

                TogliImponibileA = 0
                AggiungiImponibileA = 0
                TogliImpostaA = 0
                AggiungiImpostaA = 0

                rstTipoPartita = New ADODB.Recordset
                ' All of this client's sales headers in the year with TIPODOC '1', '2' or '4',
                ' selected by CODICEANA alone. CODICEANA is concatenated unquoted, so it must be
                ' numeric.
                rstTipoPartita.Open("SELECT * FROM TESTATEDOC WHERE CODICEAZ=" & CodAnaAzienda & " AND YEAR(DataFattura)=" & sAnno & " AND CODICEANA=" & rstTestate.Fields("CODICEANA").Value & " AND (TIPODOC='1' OR TIPODOC='2' OR TIPODOC='4')", BaseMondoAbacoFatturazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

                bIvaDaConsiderare = False

                ' Each header carries up to five VAT slots, CodIVAn with ImponibileN and ImpostaN.
                ' Each slot is tested on its own, so only the included slots of a mixed document
                ' enter the totals.
                Do Until rstTipoPartita.EOF

                    bIvaDaConsiderare = False
                    If CodiceIVADaconsiderare(rstTipoPartita.Fields("CodIVA1").Value) = True Then bIvaDaConsiderare = True

                    If bIvaDaConsiderare = True Then
                        bTrovatoRecord = True

                        ' TIPODOC '2' headers feed NumFattA and the Aggiungi totals (cells 15 and
                        ' 16); the other sales types feed NumFattF and the F totals (cells 7 and
                        ' 8). The document counters move only on slot 1. A header whose slot 1 is
                        ' excluded but slot 2 is included adds amounts without adding to the
                        ' count.
                        If rstTipoPartita.Fields("tipodoc").Value = "2" Then
                            NumFattA = NumFattA + 1
                            ' CLng rounds to a whole number using banker's rounding: 100.5 becomes
                            ' 100 and 101.5 becomes 102. If the field is null, CLng fails, the
                            ' handler runs and Resume Next skips this addition, so the total stays
                            ' as it was.
                            AggiungiImponibileA = AggiungiImponibileA + CLng(rstTipoPartita.Fields("IMPONIBILE1").Value)
                            AggiungiImpostaA = AggiungiImpostaA + CLng(rstTipoPartita.Fields("Imposta1").Value)
                        Else
                            NumFattF = NumFattF + 1
                            ImponibileF_TOTNumFatt = ImponibileF_TOTNumFatt + CLng(rstTipoPartita.Fields("IMPONIBILE1").Value)
                            ImpostaF = ImpostaF + CLng(rstTipoPartita.Fields("Imposta1").Value)
                        End If

                    End If


                    ' Slots 2 to 5 are checked for a null code before the lookup, so an empty slot
                    ' never reaches CodiceIVADaconsiderare. That function returns True for codes
                    ' it cannot find.
                    bIvaDaConsiderare = False
                    If IsDBNull(rstTipoPartita.Fields("CodIVA2").Value) = False Then
                        If CodiceIVADaconsiderare(rstTipoPartita.Fields("CodIVA2").Value) = True Then bIvaDaConsiderare = True
                    End If

                    If bIvaDaConsiderare = True Then
                        bTrovatoRecord = True

                        If rstTipoPartita.Fields("tipodoc").Value = "2" Then
                            AggiungiImponibileA = AggiungiImponibileA + CLng(rstTipoPartita.Fields("IMPONIBILE2").Value)
                            AggiungiImpostaA = AggiungiImpostaA + CLng(rstTipoPartita.Fields("Imposta2").Value)
                        Else
                            ImponibileF_TOTNumFatt = ImponibileF_TOTNumFatt + CLng(rstTipoPartita.Fields("IMPONIBILE2").Value)
                            ImpostaF = ImpostaF + CLng(rstTipoPartita.Fields("Imposta2").Value)
                        End If

                    End If

                    bIvaDaConsiderare = False
                    If IsDBNull(rstTipoPartita.Fields("CodIVA3").Value) = False Then
                        If CodiceIVADaconsiderare(rstTipoPartita.Fields("CodIVA3").Value) = True Then bIvaDaConsiderare = True
                    End If

                    If bIvaDaConsiderare = True Then
                        bTrovatoRecord = True
                        If rstTipoPartita.Fields("tipodoc").Value = "2" Then
                            AggiungiImponibileA = AggiungiImponibileA + CLng(rstTipoPartita.Fields("IMPONIBILE3").Value)
                            AggiungiImpostaA = AggiungiImpostaA + CLng(rstTipoPartita.Fields("Imposta3").Value)
                        Else
                            ImponibileF_TOTNumFatt = ImponibileF_TOTNumFatt + CLng(rstTipoPartita.Fields("IMPONIBILE3").Value)
                            ImpostaF = ImpostaF + CLng(rstTipoPartita.Fields("Imposta3").Value)
                        End If
                    End If

                    bIvaDaConsiderare = False
                    If IsDBNull(rstTipoPartita.Fields("CodIVA4").Value) = False Then
                        If CodiceIVADaconsiderare(rstTipoPartita.Fields("CodIVA4").Value) = True Then bIvaDaConsiderare = True
                    End If

                    If bIvaDaConsiderare = True Then
                        bTrovatoRecord = True
                        If rstTipoPartita.Fields("tipodoc").Value = "2" Then
                            AggiungiImponibileA = AggiungiImponibileA + CLng(rstTipoPartita.Fields("IMPONIBILE4").Value)
                            AggiungiImpostaA = AggiungiImpostaA + CLng(rstTipoPartita.Fields("Imposta4").Value)
                        Else
                            ImponibileF_TOTNumFatt = ImponibileF_TOTNumFatt + CLng(rstTipoPartita.Fields("IMPONIBILE4").Value)
                            ImpostaF = ImpostaF + CLng(rstTipoPartita.Fields("Imposta4").Value)
                        End If
                    End If

                    bIvaDaConsiderare = False
                    If IsDBNull(rstTipoPartita.Fields("CodIVA5").Value) = False Then
                        If CodiceIVADaconsiderare(rstTipoPartita.Fields("CodIVA5").Value) = True Then bIvaDaConsiderare = True
                    End If

                    If bIvaDaConsiderare = True Then
                        bTrovatoRecord = True
                        If rstTipoPartita.Fields("tipodoc").Value = "2" Then
                            AggiungiImponibileA = AggiungiImponibileA + CLng(rstTipoPartita.Fields("IMPONIBILE5").Value)
                            AggiungiImpostaA = AggiungiImpostaA + CLng(rstTipoPartita.Fields("Imposta5").Value)
                        Else
                            ImponibileF_TOTNumFatt = ImponibileF_TOTNumFatt + CLng(rstTipoPartita.Fields("IMPONIBILE5").Value)
                            ImpostaF = ImpostaF + CLng(rstTipoPartita.Fields("Imposta5").Value)
                        End If
                    End If

                    ' Advances to the next sales header of this client. The recordset is closed
                    ' and released right after the loop, and a fresh one is built for the purchase
                    ' query.
                    rstTipoPartita.MoveNext()
                Loop
                rstTipoPartita.Close()
                rstTipoPartita = Nothing

                rstTipoPartita = New ADODB.Recordset
                ' Purchases are matched on the exact fiscal code and VAT number stored on this
                ' sales group, not on CODICEANA. Purchase headers' CODICEANA is looked up in
                ' FORNITORI elsewhere in this module. TestoSQL turns a null into '', and in SQL
                ' that matches an empty string in the column but not a NULL.
                rstTipoPartita.Open("SELECT * FROM TESTATEDOCACQ WHERE CODICEAZ=" & CodAnaAzienda & " AND YEAR(DATAOPERAZIONE)=" & sAnno & " AND CODICEFISCALE='" & TestoSQL(rstTestate.Fields("CODICEFISCALE").Value) & "'  AND PARTITAIVA='" & TestoSQL(rstTestate.Fields("PARTITAIVA").Value) & "' AND (TIPODOC='A' OR TIPODOC='N')", BaseMondoAbacoFatturazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

                ' Purchase headers with TIPODOC 'N' feed NumFattF and the F_NC totals (cells 12
                ' and 13). The others, which the query restricts to 'A', feed NumFattA and the
                ' Togli totals (cells 10 and 11). As with sales, counters move only on slot 1.
                Do Until rstTipoPartita.EOF

                    bIvaDaConsiderare = False
                    If IsDBNull(rstTipoPartita.Fields("CodIVA1").Value) = False Then
                        If CodiceIVADaconsiderare(rstTipoPartita.Fields("CodIVA1").Value) = True Then bIvaDaConsiderare = True
                    End If

                    If bIvaDaConsiderare = True Then
                        bTrovatoRecord = True
                        If rstTipoPartita.Fields("tipodoc").Value = "N" Then
                            NumFattF = NumFattF + 1
                            ImponibileF_NC = ImponibileF_NC + CLng(rstTipoPartita.Fields("Imponibile1").Value)
                            ImpostaF_NC = ImpostaF_NC + CLng(rstTipoPartita.Fields("Imposta1").Value)

                        Else
                            NumFattA = NumFattA + 1
                            TogliImponibileA = TogliImponibileA + CLng(rstTipoPartita.Fields("Imponibile1").Value)
                            TogliImpostaA = TogliImpostaA + CLng(rstTipoPartita.Fields("Imposta1").Value)
                        End If

                    End If

                    bIvaDaConsiderare = False
                    If IsDBNull(rstTipoPartita.Fields("CodIVA2").Value) = False Then
                        If CodiceIVADaconsiderare(rstTipoPartita.Fields("CodIVA2").Value) = True Then bIvaDaConsiderare = True
                    End If

                    If bIvaDaConsiderare = True Then
                        bTrovatoRecord = True
                        If rstTipoPartita.Fields("tipodoc").Value = "N" Then
                            ImponibileF_NC = ImponibileF_NC + CLng(rstTipoPartita.Fields("Imponibile2").Value)
                            ImpostaF_NC = ImpostaF_NC + CLng(rstTipoPartita.Fields("Imposta2").Value)
                        Else
                            TogliImponibileA = TogliImponibileA + CLng(rstTipoPartita.Fields("Imponibile2").Value)
                            TogliImpostaA = TogliImpostaA + CLng(rstTipoPartita.Fields("Imposta2").Value)
                        End If
                    End If

                    bIvaDaConsiderare = False
                    If IsDBNull(rstTipoPartita.Fields("CodIVA3").Value) = False Then
                        If CodiceIVADaconsiderare(rstTipoPartita.Fields("CodIVA3").Value) = True Then bIvaDaConsiderare = True
                    End If

                    If bIvaDaConsiderare = True Then
                        bTrovatoRecord = True
                        If rstTipoPartita.Fields("tipodoc").Value = "N" Then
                            ImponibileF_NC = ImponibileF_NC + CLng(rstTipoPartita.Fields("Imponibile3").Value)
                            ImpostaF_NC = ImpostaF_NC + CLng(rstTipoPartita.Fields("Imposta3").Value)
                        Else
                            TogliImponibileA = TogliImponibileA + CLng(rstTipoPartita.Fields("Imponibile3").Value)
                            TogliImpostaA = TogliImpostaA + CLng(rstTipoPartita.Fields("Imposta3").Value)
                        End If
                    End If

                    bIvaDaConsiderare = False
                    If IsDBNull(rstTipoPartita.Fields("CodIVA4").Value) = False Then
                        If CodiceIVADaconsiderare(rstTipoPartita.Fields("CodIVA4").Value) = True Then bIvaDaConsiderare = True
                    End If

                    If bIvaDaConsiderare = True Then
                        bTrovatoRecord = True
                        If rstTipoPartita.Fields("tipodoc").Value = "N" Then
                            ImponibileF_NC = ImponibileF_NC + CLng(rstTipoPartita.Fields("Imponibile4").Value)
                            ImpostaF_NC = ImpostaF_NC + CLng(rstTipoPartita.Fields("Imposta4").Value)
                        Else
                            TogliImponibileA = TogliImponibileA + CLng(rstTipoPartita.Fields("Imponibile4").Value)
                            TogliImpostaA = TogliImpostaA + CLng(rstTipoPartita.Fields("Imposta4").Value)
                        End If
                    End If

                    bIvaDaConsiderare = False
                    If IsDBNull(rstTipoPartita.Fields("CodIVA5").Value) = False Then
                        If CodiceIVADaconsiderare(rstTipoPartita.Fields("CodIVA5").Value) = True Then bIvaDaConsiderare = True
                    End If

                    If bIvaDaConsiderare = True Then
                        bTrovatoRecord = True
                        If rstTipoPartita.Fields("tipodoc").Value = "N" Then
                            ImponibileF_NC = ImponibileF_NC + CLng(rstTipoPartita.Fields("Imponibile5").Value)
                            ImpostaF_NC = ImpostaF_NC + CLng(rstTipoPartita.Fields("Imposta5").Value)
                        Else
                            TogliImponibileA = TogliImponibileA + CLng(rstTipoPartita.Fields("Imponibile5").Value)
                            TogliImpostaA = TogliImpostaA + CLng(rstTipoPartita.Fields("Imposta5").Value)
                        End If


                    End If

                    rstTipoPartita.MoveNext()
                Loop
                rstTipoPartita.Close()
                rstTipoPartita = Nothing


                ' A group whose documents all have excluded VAT codes, or that has no documents of
                ' the selected types, gets no row. Its progress step is still counted below.
                If bTrovatoRecord = True Then
                    ' A count is turned into text by TogliSpazi and cut to four characters by VBL.
                    ' A count of 12345 would become "1234".
                    Dato(4) = VBL(TogliSpazi(NumFattF), 4)                                  '  Numero fatture emesse che si comunicano
                    Dato(5) = VBL(TogliSpazi(NumFattA), 4)                                  '  Numero fatture emesse annullate che si comunicano
                    Dato(6) = ""                                                                                                           '  Numero NC emesse che si comunicano
                    ' Amounts are cut to nine characters. TogliSpazi also removes "-", so a
                    ' negative total such as -1500 becomes "1500".
                    Dato(7) = VBL(TogliSpazi(ImponibileF_TOTNumFatt), 9)       '  Ammontare delle operazioni documentati da fatture
                    Dato(8) = VBL(TogliSpazi(ImpostaF), 9)                                                   '  Ammontare delle operazioni documentati da fatture non considerati NC emesse 
                    Dato(9) = "0"                                                                                                          '  Ammontare delle operazioni documentati da fatture non considerati Service Company
                    Dato(10) = VBL(TogliSpazi(TogliImponibileA), 9)         '  Importo complessivo delle NC ricevute
                    Dato(11) = VBL(TogliSpazi(TogliImpostaA), 9)                                               '  Ammontare delle operazioni relative a note rettificati per riduzione delle operazioni documentate da fatture
                    Dato(12) = VBL(TogliSpazi(ImponibileF_NC), 9)                                               '  Importo complessivo della note rettificati per riduzione delle operazioni documentate da fatture emesse
                    Dato(13) = VBL(TogliSpazi(ImpostaF_NC), 9)                                                  '  Ammontare delle operazioni relative a note rettificati per riduzione delle operazioni documentate da fatture
                    Dato(14) = "0"                                                                                                          '  Rettifica all’ammontare delle operazioni rettificato a seguito di emissione di note rettificate Service Company
                    Dato(15) = VBL(TogliSpazi(AggiungiImponibileA), 9)      '  Ammontare delle operazioni rettificato a seguito di emissione di note di debito
                    Dato(16) = VBL(TogliSpazi(AggiungiImpostaA), 9)

                    ' Cells 7 to 16 are turned back into Long before they reach the grid. Any cell
                    ' that is not numeric text becomes 0, for example an empty string; this covers
                    ' the amount cells, while cells 4 to 6 stay text.
                    For iCelle = 7 To 16
                        If Not IsNumeric(Dato(iCelle)) Then
                            Dato(iCelle) = 0
                        Else
                            Dato(iCelle) = CLng(Dato(iCelle))
                        End If
                    Next iCelle

                    ' Only logs. The row is still added with empty identity cells. Since a group
                    ' with both header fields empty was skipped above, this fires when the CLIENTI
                    ' record lacks both values even though the header has one.
                    If Trim(sCFANOPIVA & sPIVA) = "" Then
                        CreaLog("FA - Operazioni documentate da fattura esposte in forma aggregata: Il codice anagrafico " & rstTestate.Fields("codiceana").Value & " non ha né partita iva né codice fiscale")
                    End If

                    ' Adds the 16-cell FA row to the grid held in rptc, which is the FA grid in
                    ' this pass.
                    frmModello.AggiungiRiga(rptc, False, Dato(1), Dato(2), Dato(3), Dato(4), Dato(5), Dato(6), Dato(7), Dato(8), Dato(9), Dato(10), Dato(11), Dato(12), Dato(13), Dato(14), Dato(15), Dato(16))

                End If

                ' Advances only for domestic groups. Foreign groups skip this step, so the bar may
                ' stop short of its maximum.
                frmModello.pgbTempo.Value = frmModello.pgbTempo.Value + 1

            End If

' Jump target for groups with no identity fields. It only moves to the next group.
ProssimoRecordTestateFA:
            rstTestate.MoveNext()
        Loop
        rstTestate.Close()
        rstTestate = Nothing

        '********************************************
        '* Inserisco i dati dei docu pervenuti (FA)   *
        '********************************************

        rstTestate = New ADODB.Recordset
        ' The same grouped sales query as the first pass, run again so that purchase totals can be
        ' added for customer groups that got no row from the first pass.
        rstTestate.Open("SELECT CODICEANA, PARTITAIVA, CODICEFISCALE FROM TESTATEDOC WHERE CODICEAZ=" & CodAnaAzienda & " AND YEAR(DataFattura)=" & sAnno & " GROUP BY CODICEANA, PARTITAIVA, CODICEFISCALE ORDER BY CODICEANA", BaseMondoAbacoFatturazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

        ' Resizes and resets the progress bar for this pass, the same way as in the first pass.
        If rstTestate.EOF = False Then
            rstTestate.MoveLast()
            rstTestate.MoveFirst()
            frmModello.pgbTempo.Maximum = rstTestate.RecordCount + 1
            frmModello.pgbTempo.Value = frmModello.pgbTempo.Minimum
        End If

        Do Until rstTestate.EOF

            ' Skips groups with no VAT number and no fiscal code, as in the first pass.
            If Len(rstTestate.Fields("PARTITAIVA").Value) = 0 And Len(rstTestate.Fields("CODICEFISCALE").Value) = 0 Then
                GoTo ProssimoRecordB
            End If

            bTrovatoRecord = False

            ' Again only domestic customers. Foreign ones are left to the BL pass.
            If Not AnaEstera(rstTestate.Fields("CODICEANA").Value, "C") Then

                SvuotaDato()

                Dim sPIVA As String
                Dim sCFANOPIVA As String

                Dim iCelle As Integer

                Dim ImponibileF_TOTNumFatt As Long
                Dim ImponibileF_NC As Long
                Dim ImpostaF As Long
                Dim ImpostaF_NC As Long

                Dim NumFattF As Long
                Dim NumFattA As Long

                Dim bIvaDaConsiderare As Boolean

                Dim TogliImponibileA As Long
                Dim AggiungiImponibileA As Long
                Dim TogliImpostaA As Long
                Dim AggiungiImpostaA As Long


                ' Same identity lookup as the first pass. The cells built here are the search key
                ' for the duplicate check below.
                sPIVA = PIVAAna(rstTestate.Fields("CODICEANA").Value, "C")

                sCFANOPIVA = ""
                If Trim(sPIVA) = "" Then
                    sCFANOPIVA = CFAAna(rstTestate.Fields("CODICEANA").Value, "C")
                End If

                Dato(1) = VBL(TogliSpazi(sPIVA), 11) ' Partita IVA su 11 caratteri solo del destinatario
                Dato(2) = UCase(VBL(TogliSpazi(sCFANOPIVA), 16))        '  Codice Fiscale su 16 caratteri solo del destinatario alfanumerico
                Dato(3) = ""   '  codice fiscale dell'intermediario

                ' The group is worked only when CercaCFPIVAInItem, given the FA grid, column 1
                ' with Dato(1) and column 2 with Dato(2), returns Nothing. The first pass added
                ' its rows to the same grid with these same two cells, so identities that already
                ' have a row are not added a second time.
                If CercaCFPIVAInItem(rptc, 1, Dato(1), 2, Dato(2)) Is Nothing Then

                    ' Zeroes the accumulators for this group, for the same block-local Dim reason
                    ' as in the first pass.
                    NumFattF = 0
                    NumFattA = 0
                    ImponibileF_TOTNumFatt = 0
                    ImponibileF_NC = 0
                    ImpostaF = 0
                    ImpostaF_NC = 0

                    TogliImponibileA = 0
                    AggiungiImponibileA = 0
                    TogliImpostaA = 0
                    AggiungiImpostaA = 0

                    rstTipoPartita = New ADODB.Recordset
                    ' Purchases are matched on the fiscal code and VAT number stored on the
                    ' grouped sales header, through TestoSQL quoting, and not on CODICEANA.
                    rstTipoPartita.Open("SELECT * FROM TESTATEDOCACQ WHERE CODICEAZ=" & CodAnaAzienda & " AND YEAR(DATAOPERAZIONE)=" & sAnno & " AND CODICEFISCALE='" & TestoSQL(rstTestate.Fields("CODICEFISCALE").Value) & "'  AND PARTITAIVA='" & TestoSQL(rstTestate.Fields("PARTITAIVA").Value) & "' AND (TIPODOC='A' OR TIPODOC='N')", BaseMondoAbacoFatturazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

                    Do Until rstTipoPartita.EOF

                        bIvaDaConsiderare = False


                        bIvaDaConsiderare = False
                        If IsDBNull(rstTipoPartita.Fields("CodIVA1").Value) = False Then
                            If CodiceIVADaconsiderare(rstTipoPartita.Fields("CodIVA1").Value) = True Then bIvaDaConsiderare = True
                        End If

                        If bIvaDaConsiderare = True Then
                            bTrovatoRecord = True
                            ' In this pass the counters are the other way round from the first
                            ' pass: an 'N' header raises NumFattA and any other raises NumFattF.
                            ' The amounts still go to F_NC for 'N' and to Togli for the others.
                            If rstTipoPartita.Fields("tipodoc").Value = "N" Then
                                NumFattA = NumFattA + 1
                                ImponibileF_NC = ImponibileF_NC + CLng(rstTipoPartita.Fields("Imponibile1").Value)
                                ImpostaF_NC = ImpostaF_NC + CLng(rstTipoPartita.Fields("Imposta1").Value)
                            Else
                                NumFattF = NumFattF + 1
                                TogliImponibileA = TogliImponibileA + CLng(rstTipoPartita.Fields("Imponibile1").Value)
                                TogliImpostaA = TogliImpostaA + CLng(rstTipoPartita.Fields("Imposta1").Value)
                            End If

                        End If

                        bIvaDaConsiderare = False
                        If IsDBNull(rstTipoPartita.Fields("CodIVA2").Value) = False Then
                            If CodiceIVADaconsiderare(rstTipoPartita.Fields("CodIVA2").Value) = True Then bIvaDaConsiderare = True
                        End If

                        If bIvaDaConsiderare = True Then
                            bTrovatoRecord = True
                            If rstTipoPartita.Fields("tipodoc").Value = "N" Then
                                ImponibileF_NC = ImponibileF_NC + CLng(rstTipoPartita.Fields("Imponibile2").Value)
                                ImpostaF_NC = ImpostaF_NC + CLng(rstTipoPartita.Fields("Imposta2").Value)
                            Else
                                TogliImponibileA = TogliImponibileA + CLng(rstTipoPartita.Fields("Imponibile2").Value)
                                TogliImpostaA = TogliImpostaA + CLng(rstTipoPartita.Fields("Imposta2").Value)
                            End If

                        End If

                        bIvaDaConsiderare = False
                        If IsDBNull(rstTipoPartita.Fields("CodIVA3").Value) = False Then
                            If CodiceIVADaconsiderare(rstTipoPartita.Fields("CodIVA3").Value) = True Then bIvaDaConsiderare = True
                        End If

                        If bIvaDaConsiderare = True Then
                            bTrovatoRecord = True
                            If rstTipoPartita.Fields("tipodoc").Value = "N" Then
                                ImponibileF_NC = ImponibileF_NC + CLng(rstTipoPartita.Fields("Imponibile3").Value)
                                ImpostaF_NC = ImpostaF_NC + CLng(rstTipoPartita.Fields("Imposta3").Value)
                            Else
                                TogliImponibileA = TogliImponibileA + CLng(rstTipoPartita.Fields("Imponibile3").Value)
                                TogliImpostaA = TogliImpostaA + CLng(rstTipoPartita.Fields("Imposta3").Value)
                            End If

                        End If

                        bIvaDaConsiderare = False
                        If IsDBNull(rstTipoPartita.Fields("CodIVA4").Value) = False Then
                            If CodiceIVADaconsiderare(rstTipoPartita.Fields("CodIVA4").Value) = True Then bIvaDaConsiderare = True
                        End If

                        If bIvaDaConsiderare = True Then
                            bTrovatoRecord = True
                            If rstTipoPartita.Fields("tipodoc").Value = "N" Then
                                ImponibileF_NC = ImponibileF_NC + CLng(rstTipoPartita.Fields("Imponibile4").Value)
                                ImpostaF_NC = ImpostaF_NC + CLng(rstTipoPartita.Fields("Imposta4").Value)
                            Else
                                TogliImponibileA = TogliImponibileA + CLng(rstTipoPartita.Fields("Imponibile4").Value)
                                TogliImpostaA = TogliImpostaA + CLng(rstTipoPartita.Fields("Imposta4").Value)
                            End If

                        End If

                        bIvaDaConsiderare = False
                        If IsDBNull(rstTipoPartita.Fields("CodIVA5").Value) = False Then
                            If CodiceIVADaconsiderare(rstTipoPartita.Fields("CodIVA5").Value) = True Then bIvaDaConsiderare = True
                        End If

                        If bIvaDaConsiderare = True Then
                            bTrovatoRecord = True
                            If rstTipoPartita.Fields("tipodoc").Value = "N" Then
                                ImponibileF_NC = ImponibileF_NC + CLng(rstTipoPartita.Fields("Imponibile5").Value)
                                ImpostaF_NC = ImpostaF_NC + CLng(rstTipoPartita.Fields("Imposta5").Value)
                            Else
                                TogliImponibileA = TogliImponibileA + CLng(rstTipoPartita.Fields("Imponibile5").Value)
                                TogliImpostaA = TogliImpostaA + CLng(rstTipoPartita.Fields("Imposta5").Value)
                            End If

                        End If


                        rstTipoPartita.MoveNext()
                    Loop
                    rstTipoPartita.Close()
                    rstTipoPartita = Nothing

                    ' Only groups that found at least one purchase with an included VAT code add a
                    ' row. Cells 7, 8, 15 and 16 stay at zero here, because no sales are read in
                    ' this pass.
                    If bTrovatoRecord = True Then

                        Dato(4) = VBL(TogliSpazi(NumFattF), 4)                                  '  Numero fatture emesse che si comunicano
                        Dato(5) = VBL(TogliSpazi(NumFattA), 4)                                  '  Numero fatture emesse annullate che si comunicano
                        Dato(6) = ""                                                                '  Numero NC emesse che si comunicano
                        Dato(7) = VBL(TogliSpazi(ImponibileF_TOTNumFatt), 9)       '  Ammontare delle operazioni documentati da fatture
                        Dato(8) = VBL(TogliSpazi(ImpostaF), 9)                                                   '  Ammontare delle operazioni documentati da fatture non considerati NC emesse 
                        Dato(9) = "0"                                                                                                          '  Ammontare delle operazioni documentati da fatture non considerati Service Company
                        Dato(10) = VBL(TogliSpazi(TogliImponibileA), 9)         '  Importo complessivo delle NC ricevute
                        Dato(11) = VBL(TogliSpazi(TogliImpostaA), 9)                                               '  Ammontare delle operazioni relative a note rettificati per riduzione delle operazioni documentate da fatture
                        Dato(12) = VBL(TogliSpazi(ImponibileF_NC), 9)                                               '  Importo complessivo della note rettificati per riduzione delle operazioni documentate da fatture emesse
                        Dato(13) = VBL(TogliSpazi(ImpostaF_NC), 9)                                                  '  Ammontare delle operazioni relative a note rettificati per riduzione delle operazioni documentate da fatture
                        Dato(14) = "0"                                                                                                          '  Rettifica all’ammontare delle operazioni rettificato a seguito di emissione di note rettificate Service Company
                        Dato(15) = VBL(TogliSpazi(AggiungiImponibileA), 9)      '  Ammontare delle operazioni rettificato a seguito di emissione di note di debito
                        Dato(16) = VBL(TogliSpazi(AggiungiImpostaA), 9)

                        ' Same conversion of cells 7 to 16 to Long, with 0 for anything that is
                        ' not numeric.
                        For iCelle = 7 To 16
                            If Not IsNumeric(Dato(iCelle)) Then
                                Dato(iCelle) = 0
                            Else
                                Dato(iCelle) = CLng(Dato(iCelle))
                            End If
                        Next iCelle

                        If Trim(sCFANOPIVA & sPIVA) = "" Then
                            CreaLog("FA - Operazioni documentate da fattura esposte in forma aggregata: Il codice anagrafico " & rstTestate.Fields("codiceana").Value & " non ha né partita iva né codice fiscale")
                        End If

                        frmModello.AggiungiRiga(rptc, False, Dato(1), Dato(2), Dato(3), Dato(4), Dato(5), Dato(6), Dato(7), Dato(8), Dato(9), Dato(10), Dato(11), Dato(12), Dato(13), Dato(14), Dato(15), Dato(16))

                    End If

                    ' Placed inside the duplicate check, so groups that already have a row do not
                    ' move the bar.
                    frmModello.pgbTempo.Value = frmModello.pgbTempo.Value + 1

                End If

                '***********************************************************************
                '* Fine pescata e inserimento dati anagrafici per documenti pervenuti  *
                '***********************************************************************

            End If

ProssimoRecordB:
            rstTestate.MoveNext()
        Loop
        rstTestate.Close()
        rstTestate = Nothing


        ' Lets pending window messages run so the grid shows the new rows before its totals are
        ' computed.
        System.Windows.Forms.Application.DoEvents()

        '   ************************************************************
        '   * Calcolo dei totali prima di iniziare l'inserimento del BL*
        '   * Se non lo faccio qui il valore della finestra a destra   *
        '   * di KB e MB è errato
        '   ************************************************************
        frmModello.CalcolaTotali(rptc)


        '********************************************
        '* Inserisco i dati dei docu emessi (BL)    *
        '********************************************

        rstTestate = New ADODB.Recordset
        ' From here on rptc is the BL grid, so every AggiungiRiga call and the final CalcolaTotali
        ' in the next two passes target it.
        rptc = frmModello.rptcBL
        ' Same grouped sales query as before. The BL pass uses the opposite filter: only foreign
        ' customers.
        rstTestate.Open("SELECT CODICEANA, PARTITAIVA, CODICEFISCALE FROM TESTATEDOC WHERE CODICEAZ=" & CodAnaAzienda & " AND YEAR(DataFattura)=" & sAnno & " GROUP BY CODICEANA, PARTITAIVA, CODICEFISCALE ORDER BY CODICEANA", BaseMondoAbacoFatturazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

        If rstTestate.EOF = False Then
            rstTestate.MoveLast()
            rstTestate.MoveFirst()
            frmModello.pgbTempo.Maximum = rstTestate.RecordCount + 1
            frmModello.pgbTempo.Value = frmModello.pgbTempo.Minimum
        End If

        ' Declared once outside the loop. A new recordset is made for each group and closed before
        ' the group's totals are worked out.
        Dim rstAnag As ADODB.Recordset


        Do Until rstTestate.EOF

            ' Groups with no identity fields skip even the progress step and go straight to
            ' MoveNext.
            If Len(rstTestate.Fields("PARTITAIVA").Value) = 0 And Len(rstTestate.Fields("CODICEFISCALE").Value) = 0 Then
                GoTo ProssimoRecordClientiBL
            End If

            bTrovatoRecord = False

            ' Only foreign customers get a BL row. Domestic ones fall through to
            ' AggiornaTempoClientiBL and just move the bar.
            If AnaEstera(rstTestate.Fields("CODICEANA").Value, "C") Then

                ' Customers whose state row has the BL or IntraUE flag set jump to the progress
                ' step without a row.
                If AnaEsteraBL_o_Intra(rstTestate.Fields("CODICEANA").Value, "C") Then GoTo AggiornaTempoClientiBL

                SvuotaDato()


                rstAnag = New ADODB.Recordset
                ' Reads the client's name, city, state and address. CODICEANA is concatenated
                ' unquoted, so it must be numeric.
                rstAnag.Open("SELECT * FROM CLIENTI WHERE CodiceAna=" & rstTestate.Fields("codiceana").Value & "", BaseMondoAbacoFatturazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

                If rstAnag.EOF = False Then


                    ' Null name and city fields leave cells 7 and 8 at the empty string set by
                    ' SvuotaDato.
                    If Not IsDBNull(rstAnag.Fields("RagioneSociale").Value) Then
                        Dato(7) = VBL(rstAnag.Fields("RagioneSociale").Value, 60)  '  Ragione sociale cognome e nome
                    End If
                    If Not IsDBNull(rstAnag.Fields("Comune").Value) Then
                        Dato(8) = VBL(rstAnag.Fields("Comune").Value, 40)                      '  città
                    End If

                    ' CODICESTERO is known to be non-empty here, since AnaEstera returned True.
                    ' The state code comes back as "000" when StatiEsteri has no row for it, and
                    ' it is cut to three characters.
                    Dato(9) = VBL(TogliSpazi(CodiceStato_da_CODICESTERO(rstAnag.Fields("CODICESTERO").Value)), 3)                                             '  stato estero
                    '****************************************************************************************************************************

                    If Not IsDBNull(rstAnag.Fields("Indirizzo").Value) Then
                        ' Street and house number are joined with a space and then cut to 40
                        ' characters together: "Via Roma" and "12" give "Via Roma 12". A null
                        ' street with a number present gives " 12".
                        Dato(10) = VBL(rstAnag.Fields("Indirizzo").Value, 40)       '  indirizzo
                    End If

                    If Not IsDBNull(rstAnag.Fields("NumeroCivico").Value) Then
                        Dato(10) = VBL(Dato(10) & " " & rstAnag.Fields("NumeroCivico").Value, 40)       '  indirizzo
                    End If

                    '****************************************************************************************************************************
                End If
                ' Set whether or not the client record was found.
                Dato(11) = ""   '  codice fiscale dell'intermediario

                ' Closed here, before the totals are computed, so the same variable can take a new
                ' recordset for the next group.
                rstAnag.Close()

                ' Cells 12 to 14 start empty. Cell 13 is overwritten with "X" below when a row is
                ' added.
                Dato(12) = ""                                           '  data prima operazione
                Dato(13) = ""                                           '  data ultima operazione
                Dato(14) = ""                                           '  numero ordine o riferimento




                ' Declared inside the loop and zeroed explicitly just below, because block-local
                ' variables keep their values between iterations.
                Dim NumFattEmesse As Long
                Dim NumNC As Long

                Dim TOTImponibileFE As Long
                Dim TOTImponibileNE As Long
                Dim TOTImponibileDF As Long
                Dim TOTImponibileFR As Long

                Dim TOTImpostaFE As Long
                Dim TOTImpostaNE As Long
                Dim TOTImpostaDF As Long
                Dim TOTImpostaFR As Long


                NumFattEmesse = 0
                NumNC = 0

                TOTImponibileFE = 0
                TOTImponibileDF = 0
                TOTImpostaFE = 0
                TOTImpostaDF = 0
                TOTImponibileNE = 0
                TOTImponibileFR = 0
                TOTImpostaNE = 0
                TOTImpostaFR = 0

                rstTipoPartita = New ADODB.Recordset
                ' All of this client's sales of TIPODOC '1', '2' or '4' in the year, selected by
                ' CODICEANA.
                rstTipoPartita.Open("SELECT * FROM TESTATEDOC WHERE CODICEAZ=" & CodAnaAzienda & " AND YEAR(DataFattura)=" & sAnno & " AND CODICEANA=" & rstTestate.Fields("CODICEANA").Value & " AND (TIPODOC='1' OR TIPODOC='2' OR TIPODOC='4')", BaseMondoAbacoFatturazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

                Dim bIvaDaConsiderare As Boolean

                bIvaDaConsiderare = False
                Do Until rstTipoPartita.EOF

                    bIvaDaConsiderare = False

                    If Not IsDBNull(rstTipoPartita.Fields("CodIVA1").Value) Then
                        If CodiceIVADaconsiderare(rstTipoPartita.Fields("CodIVA1").Value) = True Then bIvaDaConsiderare = True
                    End If

                    If bIvaDaConsiderare = True Then
                        bTrovatoRecord = True
                        ' TIPODOC '2' goes to NumNC and the FR totals (cells 24 and 25); other
                        ' sales go to NumFattEmesse and the FE totals (cells 15 and 16). Counts
                        ' move only on slot 1.
                        If rstTipoPartita.Fields("tipodoc").Value = "2" Then
                            NumNC = NumNC + 1
                            TOTImponibileFR = TOTImponibileFR + CLng(rstTipoPartita.Fields("Imponibile1").Value)
                            TOTImpostaFR = TOTImpostaFR + CLng(rstTipoPartita.Fields("Imposta1").Value)
                        Else
                            NumFattEmesse = NumFattEmesse + 1
                            TOTImponibileFE = TOTImponibileFE + CLng(rstTipoPartita.Fields("Imponibile1").Value)
                            TOTImpostaFE = TOTImpostaFE + CLng(rstTipoPartita.Fields("Imposta1").Value)
                        End If
                    End If




                    bIvaDaConsiderare = False
                    If Not IsDBNull(rstTipoPartita.Fields("CodIVA2").Value) Then
                        If CodiceIVADaconsiderare(rstTipoPartita.Fields("CodIVA2").Value) = True Then bIvaDaConsiderare = True
                    End If

                    If bIvaDaConsiderare = True Then
                        bTrovatoRecord = True
                        If rstTipoPartita.Fields("tipodoc").Value = "2" Then
                            TOTImponibileFR = TOTImponibileFR + CLng(rstTipoPartita.Fields("Imponibile2").Value)
                            TOTImpostaFR = TOTImpostaFR + CLng(rstTipoPartita.Fields("Imposta2").Value)
                        Else
                            TOTImponibileFE = TOTImponibileFE + CLng(rstTipoPartita.Fields("Imponibile2").Value)
                            TOTImpostaFE = TOTImpostaFE + CLng(rstTipoPartita.Fields("Imposta2").Value)
                        End If
                    End If


                    bIvaDaConsiderare = False
                    If Not IsDBNull(rstTipoPartita.Fields("CodIVA3").Value) Then
                        If CodiceIVADaconsiderare(rstTipoPartita.Fields("CodIVA3").Value) = True Then bIvaDaConsiderare = True
                    End If

                    If bIvaDaConsiderare = True Then
                        bTrovatoRecord = True
                        If rstTipoPartita.Fields("tipodoc").Value = "2" Then
                            TOTImponibileFR = TOTImponibileFR + CLng(rstTipoPartita.Fields("Imponibile3").Value)
                            TOTImpostaFR = TOTImpostaFR + CLng(rstTipoPartita.Fields("Imposta3").Value)
                        Else
                            TOTImponibileFE = TOTImponibileFE + CLng(rstTipoPartita.Fields("Imponibile3").Value)
                            TOTImpostaFE = TOTImpostaFE + CLng(rstTipoPartita.Fields("Imposta3").Value)
                        End If
                    End If

                    bIvaDaConsiderare = False
                    If Not IsDBNull(rstTipoPartita.Fields("CodIVA4").Value) Then
                        If CodiceIVADaconsiderare(rstTipoPartita.Fields("CodIVA4").Value) = True Then bIvaDaConsiderare = True
                    End If

                    If bIvaDaConsiderare = True Then
                        bTrovatoRecord = True
                        If rstTipoPartita.Fields("tipodoc").Value = "2" Then
                            TOTImponibileFR = TOTImponibileFR + CLng(rstTipoPartita.Fields("Imponibile4").Value)
                            TOTImpostaFR = TOTImpostaFR + CLng(rstTipoPartita.Fields("Imposta4").Value)
                        Else
                            TOTImponibileFE = TOTImponibileFE + CLng(rstTipoPartita.Fields("Imponibile4").Value)
                            TOTImpostaFE = TOTImpostaFE + CLng(rstTipoPartita.Fields("Imposta4").Value)
                        End If
                    End If

                    bIvaDaConsiderare = False
                    If Not IsDBNull(rstTipoPartita.Fields("CodIVA5").Value) Then
                        If CodiceIVADaconsiderare(rstTipoPartita.Fields("CodIVA5").Value) = True Then bIvaDaConsiderare = True
                    End If

                    If bIvaDaConsiderare = True Then
                        bTrovatoRecord = True
                        If rstTipoPartita.Fields("tipodoc").Value = "2" Then
                            TOTImponibileFR = TOTImponibileFR + CLng(rstTipoPartita.Fields("Imponibile5").Value)
                            TOTImpostaFR = TOTImpostaFR + CLng(rstTipoPartita.Fields("Imposta5").Value)
                        Else
                            TOTImponibileFE = TOTImponibileFE + CLng(rstTipoPartita.Fields("Imponibile5").Value)
                            TOTImpostaFE = TOTImpostaFE + CLng(rstTipoPartita.Fields("Imposta5").Value)
                        End If


                    End If


                    rstTipoPartita.MoveNext()
                Loop
                rstTipoPartita.Close()
                rstTipoPartita = Nothing

                rstTipoPartita = New ADODB.Recordset
                ' Purchases are matched on the group's fiscal code and VAT number. 'N' headers go
                ' to NumNC and the DF totals (cells 21 and 22); 'A' headers go to NumFattEmesse
                ' and the NE totals (cells 19 and 20).
                rstTipoPartita.Open("SELECT * FROM TESTATEDOCACQ WHERE CODICEAZ=" & CodAnaAzienda & " AND YEAR(DATAOPERAZIONE)=" & sAnno & " AND CODICEFISCALE='" & TestoSQL(rstTestate.Fields("CODICEFISCALE").Value) & "'  AND PARTITAIVA='" & TestoSQL(rstTestate.Fields("PARTITAIVA").Value) & "' AND (TIPODOC='A' OR TIPODOC='N')", BaseMondoAbacoFatturazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

                Do Until rstTipoPartita.EOF

                    bIvaDaConsiderare = False

                    If Not IsDBNull(rstTipoPartita.Fields("CodIVA1").Value) Then
                        If CodiceIVADaconsiderare(rstTipoPartita.Fields("CodIVA1").Value) = True Then bIvaDaConsiderare = True
                    End If

                    If bIvaDaConsiderare = True Then
                        bTrovatoRecord = True
                        If rstTipoPartita.Fields("tipodoc").Value = "N" Then
                            NumNC = NumNC + 1
                            TOTImponibileDF = TOTImponibileDF + CLng(rstTipoPartita.Fields("Imponibile1").Value)
                            TOTImpostaDF = TOTImpostaDF + CLng(rstTipoPartita.Fields("Imposta1").Value)
                        Else
                            NumFattEmesse = NumFattEmesse + 1
                            TOTImponibileNE = TOTImponibileNE + CLng(rstTipoPartita.Fields("Imponibile1").Value)
                            TOTImpostaNE = TOTImpostaNE + CLng(rstTipoPartita.Fields("Imposta1").Value)
                        End If
                    End If


                    bIvaDaConsiderare = False
                    If Not IsDBNull(rstTipoPartita.Fields("CodIVA2").Value) Then
                        If CodiceIVADaconsiderare(rstTipoPartita.Fields("CodIVA2").Value) = True Then bIvaDaConsiderare = True
                    End If

                    If bIvaDaConsiderare = True Then
                        bTrovatoRecord = True
                        If rstTipoPartita.Fields("tipodoc").Value = "N" Then
                            TOTImponibileDF = TOTImponibileDF + CLng(rstTipoPartita.Fields("Imponibile2").Value)
                            TOTImpostaDF = TOTImpostaDF + CLng(rstTipoPartita.Fields("Imposta2").Value)
                        Else
                            TOTImponibileNE = TOTImponibileNE + CLng(rstTipoPartita.Fields("Imponibile2").Value)
                            TOTImpostaNE = TOTImpostaNE + CLng(rstTipoPartita.Fields("Imposta2").Value)
                        End If
                    End If

                    bIvaDaConsiderare = False
                    If Not IsDBNull(rstTipoPartita.Fields("CodIVA3").Value) Then
                        If CodiceIVADaconsiderare(rstTipoPartita.Fields("CodIVA3").Value) = True Then bIvaDaConsiderare = True
                    End If

                    If bIvaDaConsiderare = True Then
                        bTrovatoRecord = True
                        If rstTipoPartita.Fields("tipodoc").Value = "N" Then
                            TOTImponibileDF = TOTImponibileDF + CLng(rstTipoPartita.Fields("Imponibile3").Value)
                            TOTImpostaDF = TOTImpostaDF + CLng(rstTipoPartita.Fields("Imposta3").Value)
                        Else
                            TOTImponibileNE = TOTImponibileNE + CLng(rstTipoPartita.Fields("Imponibile3").Value)
                            TOTImpostaNE = TOTImpostaNE + CLng(rstTipoPartita.Fields("Imposta3").Value)
                        End If
                    End If

                    bIvaDaConsiderare = False
                    If Not IsDBNull(rstTipoPartita.Fields("CodIVA4").Value) Then
                        If CodiceIVADaconsiderare(rstTipoPartita.Fields("CodIVA4").Value) = True Then bIvaDaConsiderare = True
                    End If

                    If bIvaDaConsiderare = True Then
                        bTrovatoRecord = True
                        If rstTipoPartita.Fields("tipodoc").Value = "N" Then
                            TOTImponibileDF = TOTImponibileDF + CLng(rstTipoPartita.Fields("Imponibile4").Value)
                            TOTImpostaDF = TOTImpostaDF + CLng(rstTipoPartita.Fields("Imposta4").Value)
                        Else
                            TOTImponibileNE = TOTImponibileNE + CLng(rstTipoPartita.Fields("Imponibile4").Value)
                            TOTImpostaNE = TOTImpostaNE + CLng(rstTipoPartita.Fields("Imposta4").Value)
                        End If
                    End If

                    bIvaDaConsiderare = False
                    If Not IsDBNull(rstTipoPartita.Fields("CodIVA5").Value) Then
                        If CodiceIVADaconsiderare(rstTipoPartita.Fields("CodIVA5").Value) = True Then bIvaDaConsiderare = True
                    End If

                    If bIvaDaConsiderare = True Then
                        bTrovatoRecord = True
                        If rstTipoPartita.Fields("tipodoc").Value = "N" Then
                            TOTImponibileDF = TOTImponibileDF + CLng(rstTipoPartita.Fields("Imponibile5").Value)
                            TOTImpostaDF = TOTImpostaDF + CLng(rstTipoPartita.Fields("Imposta5").Value)
                        Else
                            TOTImponibileNE = TOTImponibileNE + CLng(rstTipoPartita.Fields("Imponibile5").Value)
                            TOTImpostaNE = TOTImpostaNE + CLng(rstTipoPartita.Fields("Imposta5").Value)
                        End If
                    End If

                    rstTipoPartita.MoveNext()
                Loop
                rstTipoPartita.Close()
                rstTipoPartita = Nothing

                ' The row is added only when some slot of some sales or purchase document passed
                ' the VAT filter. Otherwise the identity cells already filled are discarded at the
                ' next SvuotaDato.
                If bTrovatoRecord = True Then

                    Dato(13) = "X"                                          '  Operazione per le quali è stata emessa fattura (casella obbligatoria)

                    Dato(15) = VBL(TogliSpazi(TOTImponibileFE), 9)
                    Dato(16) = VBL(TogliSpazi(TOTImpostaFE), 9)
                    Dato(17) = "0"                                          '  Importo complessivo delle operazioni per le quali sono state emesse fatture NON considerati Service COmpany
                    Dato(18) = "0"
                    Dato(19) = VBL(TogliSpazi(TOTImponibileNE), 9)
                    Dato(20) = VBL(TogliSpazi(TOTImpostaNE), 9)
                    Dato(21) = VBL(TogliSpazi(TOTImponibileDF), 9)
                    Dato(22) = VBL(TogliSpazi(TOTImpostaDF), 9)
                    Dato(23) = "0"
                    Dato(24) = VBL(TogliSpazi(TOTImponibileFR), 9)
                    Dato(25) = VBL(TogliSpazi(TOTImpostaFR), 9)

                    Dim ik1 As Integer

                    ' Turns cells 15 to 25 into Long, with 0 for any cell that is not numeric.
                    ' Cells 17, 18 and 23 are fixed at "0" above, so they become 0.
                    For ik1 = 15 To 25
                        If Not IsNumeric(Dato(ik1)) Then
                            Dato(ik1) = 0
                        Else
                            Dato(ik1) = CLng(Dato(ik1))
                        End If
                    Next ik1

                    ' Adds a 25-cell BL row. Cells 1 to 6 stay empty, since this pass fills only
                    ' the name, address, state and amount cells.
                    frmModello.AggiungiRiga(rptc, False, Dato(1), Dato(2), Dato(3), Dato(4), Dato(5), Dato(6), Dato(7), Dato(8), Dato(9), Dato(10), Dato(11), Dato(12), Dato(13), Dato(14), Dato(15), Dato(16), Dato(17), Dato(18), Dato(19), Dato(20), Dato(21), Dato(22), Dato(23), Dato(24), Dato(25))

                End If

            End If

' Reached by every customer group that has an identity field, whether it was domestic, BL or
' Intra, or given a row, so the bar counts all of them.
AggiornaTempoClientiBL:
            frmModello.pgbTempo.Value = frmModello.pgbTempo.Value + 1
ProssimoRecordClientiBL:

            rstTestate.MoveNext()
        Loop
        rstTestate.Close()
        rstTestate = Nothing

        '********************************************
        '* Inserisco i dati dei docu pervenuti (BL) *
        '********************************************

        rstTestate = New ADODB.Recordset
        ' Groups purchase headers, by year of DataFattura, by supplier identity. The detail query
        ' below filters the year on DATAOPERAZIONE instead, so the two dates decide membership
        ' separately.
        rstTestate.Open("SELECT CODICEANA, PARTITAIVA, CODICEFISCALE FROM TESTATEDOCACQ WHERE CODICEAZ=" & CodAnaAzienda & " AND YEAR(DataFattura)=" & sAnno & " GROUP BY CODICEANA, PARTITAIVA, CODICEFISCALE ORDER BY CODICEANA", BaseMondoAbacoFatturazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

        If rstTestate.EOF = False Then
            rstTestate.MoveLast()
            rstTestate.MoveFirst()
            frmModello.pgbTempo.Maximum = rstTestate.RecordCount + 1
            frmModello.pgbTempo.Value = frmModello.pgbTempo.Minimum
        End If

        Dim rstAnagFor As ADODB.Recordset


        Do Until rstTestate.EOF


            ' Suppliers with no VAT number and no fiscal code on the header are skipped without
            ' moving the bar.
            If Len(rstTestate.Fields("PARTITAIVA").Value) = 0 And Len(rstTestate.Fields("CODICEFISCALE").Value) = 0 Then
                GoTo ProssimoRecordFornitoriBL
            End If

            bTrovatoRecord = False

            ' Tipo "F" makes AnaEstera read CODICESTERO from FORNITORI.
            If AnaEstera(rstTestate.Fields("CODICEANA").Value, "F") Then


                ' Suppliers in a state flagged BL or IntraUE jump to ProssimoRecordF, which still
                ' moves the bar.
                If AnaEsteraBL_o_Intra(rstTestate.Fields("CODICEANA").Value, "F") Then GoTo ProssimoRecordF

                SvuotaDato()

                rstAnagFor = New ADODB.Recordset
                ' The supplier record fills the same name, city, state and address cells as the
                ' customer BL pass.
                rstAnagFor.Open("SELECT * FROM FORNITORI WHERE CodiceAna=" & rstTestate.Fields("codiceana").Value & "", BaseMondoAbacoFatturazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

                If rstAnagFor.EOF = False Then


                    If Not IsDBNull(rstAnagFor.Fields("RagioneSociale").Value) Then
                        Dato(7) = VBL(rstAnagFor.Fields("RagioneSociale").Value, 60)  '  Ragione sociale cognome e nome
                    End If
                    If Not IsDBNull(rstAnagFor.Fields("Comune").Value) Then
                        Dato(8) = VBL(rstAnagFor.Fields("Comune").Value, 40)                      '  città
                    End If

                    ' The state code is looked up the same way as for customers, with "000" when
                    ' no StatiEsteri row matches.
                    Dato(9) = VBL(TogliSpazi(CodiceStato_da_CODICESTERO(rstAnagFor.Fields("CODICESTERO").Value)), 3)                                             '  stato estero
                    '****************************************************************************************************************************

                    If Not IsDBNull(rstAnagFor.Fields("Indirizzo").Value) Then
                        Dato(10) = VBL(rstAnagFor.Fields("Indirizzo").Value, 40)       '  indirizzo
                    End If

                    If Not IsDBNull(rstAnagFor.Fields("NumeroCivico").Value) Then
                        Dato(10) = VBL(Dato(10) & " " & rstAnagFor.Fields("NumeroCivico").Value, 40)       '  indirizzo
                    End If

                    '****************************************************************************************************************************

                End If
                Dato(11) = ""  '  codice fiscale dell'intermediario


                ' Closed before the search below, so this recordset is never open while the
                ' purchase query runs.
                rstAnagFor.Close()

                Dato(12) = ""                                           '  data prima operazione
                Dato(13) = ""                                           '  data ultima operazione
                Dato(14) = ""                                           '  numero ordine o riferimento




                Dim NumFattEmesse As Long
                Dim NumNC As Long

                Dim TOTImponibileFE As Long
                Dim TOTImponibileNE As Long
                Dim TOTImponibileDF As Long
                Dim TOTImponibileFR As Long

                Dim TOTImpostaFE As Long
                Dim TOTImpostaNE As Long
                Dim TOTImpostaDF As Long
                Dim TOTImpostaFR As Long


                ' Zeroes the per-supplier totals for this iteration. Only the NE, DF and NumNC
                ' slots can change in this pass; FE and FR stay at zero because no sales are read.
                NumFattEmesse = 0
                NumNC = 0

                TOTImponibileFE = 0
                TOTImponibileDF = 0
                TOTImpostaFE = 0
                TOTImpostaDF = 0
                TOTImponibileNE = 0
                TOTImponibileFR = 0
                TOTImpostaNE = 0
                TOTImpostaFR = 0

                Dim bIvaDaConsiderare As Boolean = False

                ' Purchases are summed only when CercaRAGSOCInItem, searching column 7 of the BL
                ' grid for the name in Dato(7), returns Nothing. A supplier whose name is already
                ' a row, for example one added in the customer pass, gets no second row.
                If CercaRAGSOCInItem(rptc, 7, Dato(7)) Is Nothing Then

                    rstTipoPartita = New ADODB.Recordset
                    ' Purchase headers matched by the group's fiscal code and VAT number, quoted
                    ' through TestoSQL, in the year of DATAOPERAZIONE.
                    rstTipoPartita.Open("SELECT * FROM TESTATEDOCACQ WHERE CODICEAZ=" & CodAnaAzienda & " AND YEAR(DATAOPERAZIONE)=" & sAnno & " AND CODICEFISCALE='" & TestoSQL(rstTestate.Fields("CODICEFISCALE").Value) & "'  AND PARTITAIVA='" & TestoSQL(rstTestate.Fields("PARTITAIVA").Value) & "' AND (TIPODOC='A' OR TIPODOC='N')", BaseMondoAbacoFatturazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

                    Do Until rstTipoPartita.EOF

                        bIvaDaConsiderare = False

                        If Not IsDBNull(rstTipoPartita.Fields("CodIVA1").Value) Then
                            If CodiceIVADaconsiderare(rstTipoPartita.Fields("CodIVA1").Value) = True Then bIvaDaConsiderare = True
                        End If

                        If bIvaDaConsiderare = True Then
                            bTrovatoRecord = True
                            ' 'N' headers feed NumNC and the DF totals; 'A' headers feed
                            ' NumFattEmesse and the NE totals. Counts move only on slot 1.
                            If rstTipoPartita.Fields("tipodoc").Value = "N" Then
                                NumNC = NumNC + 1
                                TOTImponibileDF = TOTImponibileDF + CLng(rstTipoPartita.Fields("Imponibile1").Value)
                                TOTImpostaDF = TOTImpostaDF + CLng(rstTipoPartita.Fields("Imposta1").Value)
                            Else
                                NumFattEmesse = NumFattEmesse + 1
                                TOTImponibileNE = TOTImponibileNE + CLng(rstTipoPartita.Fields("Imponibile1").Value)
                                TOTImpostaNE = TOTImpostaNE + CLng(rstTipoPartita.Fields("Imposta1").Value)
                            End If
                        End If

                        bIvaDaConsiderare = False
                        If Not IsDBNull(rstTipoPartita.Fields("CodIVA2").Value) Then
                            If CodiceIVADaconsiderare(rstTipoPartita.Fields("CodIVA2").Value) = True Then bIvaDaConsiderare = True
                        End If

                        If bIvaDaConsiderare = True Then
                            bTrovatoRecord = True
                            If rstTipoPartita.Fields("tipodoc").Value = "N" Then
                                TOTImponibileDF = TOTImponibileDF + CLng(rstTipoPartita.Fields("Imponibile2").Value)
                                TOTImpostaDF = TOTImpostaDF + CLng(rstTipoPartita.Fields("Imposta2").Value)
                            Else
                                TOTImponibileNE = TOTImponibileNE + CLng(rstTipoPartita.Fields("Imponibile2").Value)
                                TOTImpostaNE = TOTImpostaNE + CLng(rstTipoPartita.Fields("Imposta2").Value)
                            End If
                        End If

                        bIvaDaConsiderare = False
                        If Not IsDBNull(rstTipoPartita.Fields("CodIVA3").Value) Then
                            If CodiceIVADaconsiderare(rstTipoPartita.Fields("CodIVA3").Value) = True Then bIvaDaConsiderare = True
                        End If


                        If bIvaDaConsiderare = True Then
                            bTrovatoRecord = True
                            If rstTipoPartita.Fields("tipodoc").Value = "N" Then
                                TOTImponibileDF = TOTImponibileDF + CLng(rstTipoPartita.Fields("Imponibile3").Value)
                                TOTImpostaDF = TOTImpostaDF + CLng(rstTipoPartita.Fields("Imposta3").Value)
                            Else
                                TOTImponibileNE = TOTImponibileNE + CLng(rstTipoPartita.Fields("Imponibile3").Value)
                                TOTImpostaNE = TOTImpostaNE + CLng(rstTipoPartita.Fields("Imposta3").Value)
                            End If
                        End If

                        bIvaDaConsiderare = False
                        If Not IsDBNull(rstTipoPartita.Fields("CodIVA4").Value) Then
                            If CodiceIVADaconsiderare(rstTipoPartita.Fields("CodIVA4").Value) = True Then bIvaDaConsiderare = True
                        End If

                        If bIvaDaConsiderare = True Then
                            bTrovatoRecord = True
                            If rstTipoPartita.Fields("tipodoc").Value = "N" Then
                                TOTImponibileDF = TOTImponibileDF + CLng(rstTipoPartita.Fields("Imponibile4").Value)
                                TOTImpostaDF = TOTImpostaDF + CLng(rstTipoPartita.Fields("Imposta4").Value)
                            Else
                                TOTImponibileNE = TOTImponibileNE + CLng(rstTipoPartita.Fields("Imponibile4").Value)
                                TOTImpostaNE = TOTImpostaNE + CLng(rstTipoPartita.Fields("Imposta4").Value)
                            End If
                        End If

                        bIvaDaConsiderare = False
                        If Not IsDBNull(rstTipoPartita.Fields("CodIVA5").Value) Then
                            If CodiceIVADaconsiderare(rstTipoPartita.Fields("CodIVA5").Value) = True Then bIvaDaConsiderare = True
                        End If

                        If bIvaDaConsiderare = True Then
                            bTrovatoRecord = True
                            If rstTipoPartita.Fields("tipodoc").Value = "N" Then
                                TOTImponibileDF = TOTImponibileDF + CLng(rstTipoPartita.Fields("Imponibile5").Value)
                                TOTImpostaDF = TOTImpostaDF + CLng(rstTipoPartita.Fields("Imposta5").Value)
                            Else
                                TOTImponibileNE = TOTImponibileNE + CLng(rstTipoPartita.Fields("Imponibile5").Value)
                                TOTImpostaNE = TOTImpostaNE + CLng(rstTipoPartita.Fields("Imposta5").Value)
                            End If
                        End If


                        rstTipoPartita.MoveNext()
                    Loop
                    rstTipoPartita.Close()
                    rstTipoPartita = Nothing

                    If bTrovatoRecord = True Then

                        ' In this pass the "X" goes into cell 14, while cell 13 stays as set
                        ' above. The customer pass puts it in cell 13.
                        Dato(14) = "X"                                          '  Operazione per le quali è stata emessa fattura (casella obbligatoria)

                        Dato(15) = VBL(TogliSpazi(TOTImponibileFE), 9)
                        Dato(16) = VBL(TogliSpazi(TOTImpostaFE), 9)
                        Dato(17) = "0"                                          '  Importo complessivo delle operazioni per le quali sono state emesse fatture NON considerati Service COmpany
                        Dato(18) = "0"
                        Dato(19) = VBL(TogliSpazi(TOTImponibileNE), 9)
                        Dato(20) = VBL(TogliSpazi(TOTImpostaNE), 9)
                        Dato(21) = VBL(TogliSpazi(TOTImponibileDF), 9)
                        Dato(22) = VBL(TogliSpazi(TOTImpostaDF), 9)
                        Dato(23) = "0"
                        Dato(24) = VBL(TogliSpazi(TOTImponibileFR), 9)
                        Dato(25) = VBL(TogliSpazi(TOTImpostaFR), 9)

                        Dim ik1 As Integer

                        ' Same conversion of cells 15 to 25 to Long, with 0 for text that is not
                        ' numeric.
                        For ik1 = 15 To 25
                            If Not IsNumeric(Dato(ik1)) Then
                                Dato(ik1) = 0
                            Else
                                Dato(ik1) = CLng(Dato(ik1))
                            End If
                        Next ik1

                        frmModello.AggiungiRiga(rptc, False, Dato(1), Dato(2), Dato(3), Dato(4), Dato(5), Dato(6), Dato(7), Dato(8), Dato(9), Dato(10), Dato(11), Dato(12), Dato(13), Dato(14), Dato(15), Dato(16), Dato(17), Dato(18), Dato(19), Dato(20), Dato(21), Dato(22), Dato(23), Dato(24), Dato(25))

                    End If

                End If

            End If

' Reached by domestic suppliers, BL or Intra suppliers, duplicates and rows added alike, so each
' supplier group that has an identity field moves the bar once.
ProssimoRecordF:
            frmModello.pgbTempo.Value = frmModello.pgbTempo.Value + 1
ProssimoRecordFornitoriBL:
            rstTestate.MoveNext()
        Loop
        rstTestate.Close()
        rstTestate = Nothing

        System.Windows.Forms.Application.DoEvents()
        ' Recomputes totals on the BL grid after both BL passes.
        frmModello.CalcolaTotali(rptc)


        ' Lowered before the form is enabled again, so rows entered by hand after the import are
        ' not taken as imported.
        InsRigoDaImportazione = False

        With frmModello
            .stbPanelLeftTempo.Visible = False
            .pgbTempo.Visible = False
            .Enabled = True
            .UseWaitCursor = False
            .Cursor = Cursors.Default
            Application.DoEvents()
        End With

        ' The log file exists only if CreaLog ran during this import, since it was deleted at the
        ' start.
        If IO.File.Exists(s_desktop & "\abacospesometro2014.txt") Then
            Dim iRisposta As Integer
            ' MsgBox returns the button pressed, and only Yes opens the log through ApriLink.
            iRisposta = MsgBox("Riscontrate anomalie nei quadri importati. Vuoi visualizzare il file con le anomalie?", vbCritical + vbYesNo + vbQuestion, "Controllo Import Abaco")
            If iRisposta = vbYes Then
                ApriLink(s_desktop & "\abacospesometro2014.txt")
            End If
        Else
            MsgBox("Importazione terminata.", vbInformation + vbOKOnly, "Importazione dati dettaglio Abaco")
        End If
        ' Closes the connection opened by ApriDBMondoAbaco at the start. The early exit on a
        ' failed open never reaches this line.
        BaseMondoAbacoFatturazione.Close()

        Exit Sub
' Error handler shared by the whole method. After GestioneERRORE, Resume Next continues just past
' the statement that failed.
Errore:
        GestioneERRORE("Importazione dati dettaglio Abaco")
        Resume Next
    End Sub

    ''' <summary>
    ''' Builds one row per document in six passes, each filling its own grid. FE takes domestic
    ''' customer sales of TIPODOC '1', '4', '7' and '8'. FR takes purchase TIPODOC 'A' from domestic
    ''' suppliers and from foreign suppliers outside BL and IntraUE states. NE takes domestic
    ''' customer TIPODOC '2'. NR takes domestic supplier purchases of TIPODOC 'N'. FN takes foreign
    ''' customer sales with the FE filter but outside BL and IntraUE states. SE takes foreign
    ''' supplier purchases of TIPODOC 'N' on the same terms.
    ''' </summary>
    Private Sub ImportaDettagliato()
        On Error GoTo Errore

        Dim sAnno       As String

        ' One recordset is used for all six passes. Each pass closes it before the next Open,
        ' which ADO allows on a closed Recordset.
        Dim rstTestate As ADODB.Recordset

        ' A failed connection returns before any UI state is changed.
        If ApriDBMondoAbaco() = False Then Exit Sub

        '  Cancello il file ABACOSPESOMETRO2014.TXT se esiste
        Dim s_desktop = System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
        ' Deleting the old log means its presence at the end signals anomalies found in this run
        ' only.
        If IO.File.Exists(s_desktop & "\abacospesometro2014.txt") Then
            IO.File.Delete(s_desktop & "\abacospesometro2014.txt")
        End If

        Dim rptc As Janus.Windows.GridEX.GridEX

        rstTestate = New ADODB.Recordset
        ' Fixed year. The sales queries compare it unquoted; the purchase queries in this method
        ' wrap it in quotes.
        sAnno = "2013"


        ' Raised for the duration of the import and lowered after the last pass.
        InsRigoDaImportazione = True


        ' Locks the form and shows the progress controls. DoEvents makes the change visible before
        ' the first query runs.
        With frmModello
            .Enabled = False
            .UseWaitCursor = True
            .Cursor = Cursors.WaitCursor
            .stbPanelLeftTempo.Visible = True
            .pgbTempo.Visible = True
            Application.DoEvents()
        End With
        '********************************************
        '* Inserisco i dati dei docu emessi (FE)    *
        '********************************************

        rptc = frmModello.rptcFE
        ' Every sales header of the year with TIPODOC '1', '4', '7' or '8'. The same query is run
        ' again for FN with the opposite foreign filter.
        rstTestate.Open("SELECT * FROM TESTATEDOC WHERE CODICEAZ=" & CodAnaAzienda & " AND YEAR(DATAFATTURA)=" & sAnno & " AND (TIPODOC='1' OR TIPODOC='4'  OR TIPODOC='7'  OR TIPODOC='8')", BaseMondoAbacoFatturazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

        ' Populates RecordCount with MoveLast and MoveFirst, and sizes the bar to one more than
        ' the number of headers.
        If rstTestate.EOF = False Then
            rstTestate.MoveLast()
            rstTestate.MoveFirst()
            frmModello.pgbTempo.Maximum = rstTestate.RecordCount + 1
            frmModello.pgbTempo.Value = frmModello.pgbTempo.Minimum
        End If

        Do Until rstTestate.EOF

            ' Domestic customers only. Foreign ones are handled in the FN pass.
            If Not AnaEstera(rstTestate.Fields("CODICEANA").Value, "C") Then


                ' Clears Dato so cells that this pass does not set, such as 12 onward, reach the
                ' grid empty.
                SvuotaDato()

                Dim sPIVA As String
                Dim sCFANOPIVA As String


                ' VAT number from CLIENTI. The fiscal code is fetched only when the VAT number is
                ' blank after Trim.
                sPIVA = PIVAAna(rstTestate.Fields("CODICEANA").Value, "C")

                sCFANOPIVA = ""
                If Trim(sPIVA) = "" Then
                    sCFANOPIVA = CFAAna(rstTestate.Fields("CODICEANA").Value, "C")
                End If


                '  per lo sconosciuto IMPONIBILE e IMPOSTA sono = a ZERO.
                Dim Imponibile&
                ' The & suffix declares Long. Both totals are zeroed just below, because
                ' block-local variables keep their values from the previous header.
                Dim Imposta&

                Imponibile& = 0
                Imposta& = 0


                ' Adds each VAT slot whose code is present and not excluded. For example, slot 1
                ' included with 1000 and 220 and slot 2 excluded with 500 and 0 give Imponibile
                ' 1000 and Imposta 220.
                If Not IsDBNull(rstTestate.Fields("CodIVA1").Value) Then
                    If CodiceIVADaconsiderare(rstTestate.Fields("CodIVA1").Value) Then
                        Imponibile& = Imponibile& + CLng(rstTestate.Fields("Imponibile1").Value)
                        Imposta& = Imposta& + CLng(rstTestate.Fields("Imposta1").Value)
                    End If
                End If


                If Not IsDBNull(rstTestate.Fields("CodIVA2").Value) Then
                    If CodiceIVADaconsiderare(rstTestate.Fields("CodIVA2").Value) Then
                        Imponibile& = Imponibile& + CLng(rstTestate.Fields("Imponibile2").Value)
                        Imposta& = Imposta& + CLng(rstTestate.Fields("Imposta2").Value)
                    End If
                End If

                If Not IsDBNull(rstTestate.Fields("CodIVA3").Value) Then
                    If CodiceIVADaconsiderare(rstTestate.Fields("CodIVA3").Value) Then
                        Imponibile& = Imponibile& + CLng(rstTestate.Fields("Imponibile3").Value)
                        Imposta& = Imposta& + CLng(rstTestate.Fields("Imposta3").Value)
                    End If
                End If

                If Not IsDBNull(rstTestate.Fields("CodIVA4").Value) Then
                    If CodiceIVADaconsiderare(rstTestate.Fields("CodIVA4").Value) Then
                        Imponibile& = Imponibile& + CLng(rstTestate.Fields("Imponibile4").Value)
                        Imposta& = Imposta& + CLng(rstTestate.Fields("Imposta4").Value)
                    End If
                End If

                If Not IsDBNull(rstTestate.Fields("CodIVA5").Value) Then
                    If CodiceIVADaconsiderare(rstTestate.Fields("CodIVA5").Value) Then
                        Imponibile& = Imponibile& + CLng(rstTestate.Fields("Imponibile5").Value)
                        Imposta& = Imposta& + CLng(rstTestate.Fields("Imposta5").Value)
                    End If
                End If

                ' Only one of cells 1 and 2 can be non-empty, because the fiscal code is fetched
                ' only when the VAT number is blank.
                Dato(1) = VBL(TogliSpazi(sPIVA), 11)                                '  Partita IVA su 11 caratteri solo del destinatario
                Dato(2) = UCase(VBL(TogliSpazi(sCFANOPIVA), 16))        '  Codice Fiscale su 16 caratteri solo del destinatario alfanumerico
                Dato(3) = ""                                                            '  codice fiscale dell'intermediario
                Dato(4) = ""


                '******************************************************************
                '* il Field("CODICESTATO").Value  NON lo inserisco nel tracciato  *
                '******************************************************************

                Dato(5) = ""
                Dato(6) = ""


                ' Cells 7 and 8 both take DataFattura. FormatDateTime with GeneralDate gives the
                ' short date, plus the time when the value has a non-zero time part.
                If Not IsDBNull(rstTestate.Fields("DataFattura").Value) Then
                    Dato(7) = FormatDateTime(rstTestate.Fields("DataFattura").Value, DateFormat.GeneralDate)
                End If
                If Not IsDBNull(rstTestate.Fields("DataFattura").Value) Then
                    Dato(8) = FormatDateTime(rstTestate.Fields("DataFattura").Value, DateFormat.GeneralDate)
                End If

                '******************************************************************************************************
                '* Il TipoDocumento non lo metto perchè è sempre TDO1 - tipo documentato da fattura, per cui lo sposto *
                '* esplicitamente al momento della creazione del file                                                 *
                '******************************************************************************************************

                If Not IsDBNull(rstTestate.Fields("NumeroFattura").Value) Then
                    ' The document number is cut to 10 characters.
                    Dato(9) = VBL(rstTestate.Fields("NumeroFattura").Value, 10)
                End If
                ' Totals become text of at most nine characters. TogliSpazi drops any "-", so
                ' -1500 becomes "1500".
                Dato(10) = VBL(TogliSpazi(Imponibile&), 9)
                Dato(11) = VBL(TogliSpazi(Imposta&), 9)


                ' The log line uses the header's own NTestata and RAGIONESOCIALE, and the number
                ' and date already placed in cells 9 and 7.
                If Trim(sCFANOPIVA & sPIVA) = "" Then
                    CreaLog("FE-Fatture emesse: La reg. N. " & rstTestate.Fields("NTestata").Value & " doc. n." & Dato(9) & " del  " & Dato(7) & " con codice anagrafico " & rstTestate.Fields("RAGIONESOCIALE").Value & " non ha né partita iva né codice fiscale")
                End If

                ' Adds an 11-cell FE row. DoEvents after each row keeps the window responsive
                ' during long imports.
                frmModello.AggiungiRiga(rptc, False, Dato(1), Dato(2), Dato(3), Dato(4), Dato(5), Dato(6), Dato(7), Dato(8), Dato(9), Dato(10), Dato(11))
                Application.DoEvents()

            End If

            ' Outside the domestic test, so foreign headers skipped here still move the bar.
            frmModello.pgbTempo.Value = frmModello.pgbTempo.Value + 1


            rstTestate.MoveNext()
        Loop
        rstTestate.Close()
        System.Windows.Forms.Application.DoEvents()
        ' Totals for the FE grid are computed once all its rows are in.
        frmModello.CalcolaTotali(rptc)

        '********************************************
        '* Inserisco i dati dei docu acquisizione   *
        '* esteri (FR)                              *
        '********************************************
        rptc = frmModello.rptcFR
        ' Purchase headers of TIPODOC 'A' whose DATAOPERAZIONE year equals the quoted year.
        rstTestate.Open("SELECT * FROM TESTATEDOCACQ WHERE CODICEAZ=" & CodAnaAzienda & " AND YEAR(DATAOPERAZIONE)='" & sAnno & "' AND TIPODOC='A'", BaseMondoAbacoFatturazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

        If rstTestate.EOF = False Then
            rstTestate.MoveLast()
            rstTestate.MoveFirst()
            frmModello.pgbTempo.Maximum = rstTestate.RecordCount + 1
            frmModello.pgbTempo.Value = frmModello.pgbTempo.Minimum
        End If
        Do Until rstTestate.EOF

            ' Both branches below give the same 9-cell row. Foreign suppliers differ only in that
            ' BL and Intra states are skipped first.
            If Not AnaEstera(rstTestate.Fields("codiceana").Value, "F") Then
                '  Prima metto tutti quelli che NON sono operazioni con l'estero

                SvuotaDato()

                '  per lo sconosciuto IMPONIBILE e IMPOSTA sono = a ZERO.
                Dim Imponibile&
                Dim Imposta&


                Dim sPIVA As String

                ' Only the VAT number is taken for FR. Cell 2 is left empty and no fiscal code is
                ' looked up.
                sPIVA = PIVAAna(rstTestate.Fields("codiceana").Value, "F")


                Imponibile& = 0
                Imposta& = 0

                ' Five slots summed under the same inclusion rule as the sales passes.
                If Not IsDBNull(rstTestate.Fields("CodIVA1").Value) Then
                    If CodiceIVADaconsiderare(rstTestate.Fields("CodIVA1").Value) Then
                        Imponibile& = Imponibile& + CLng(rstTestate.Fields("Imponibile1").Value)
                        Imposta& = Imposta& + CLng(rstTestate.Fields("Imposta1").Value)
                    End If
                End If

                If Not IsDBNull(rstTestate.Fields("CodIVA2").Value) Then
                    If CodiceIVADaconsiderare(rstTestate.Fields("CodIVA2").Value) Then
                        Imponibile& = Imponibile& + CLng(rstTestate.Fields("Imponibile2").Value)
                        Imposta& = Imposta& + CLng(rstTestate.Fields("Imposta2").Value)
                    End If
                End If

                If Not IsDBNull(rstTestate.Fields("CodIVA3").Value) Then
                    If CodiceIVADaconsiderare(rstTestate.Fields("CodIVA3").Value) Then
                        Imponibile& = Imponibile& + CLng(rstTestate.Fields("Imponibile3").Value)
                        Imposta& = Imposta& + CLng(rstTestate.Fields("Imposta3").Value)
                    End If
                End If

                If Not IsDBNull(rstTestate.Fields("CodIVA4").Value) Then
                    If CodiceIVADaconsiderare(rstTestate.Fields("CodIVA4").Value) Then
                        Imponibile& = Imponibile& + CLng(rstTestate.Fields("Imponibile4").Value)
                        Imposta& = Imposta& + CLng(rstTestate.Fields("Imposta4").Value)
                    End If
                End If

                If Not IsDBNull(rstTestate.Fields("CodIVA5").Value) Then
                    If CodiceIVADaconsiderare(rstTestate.Fields("CodIVA5").Value) Then
                        Imponibile& = Imponibile& + CLng(rstTestate.Fields("Imponibile5").Value)
                        Imposta& = Imposta& + CLng(rstTestate.Fields("Imposta5").Value)
                    End If
                End If

                Dato(1) = VBL(TogliSpazi(sPIVA), 11)
                Dato(2) = ""

                '****************************************************************************
                '* il Field("CODICESTATO").Value  NON lo inserisco nel tracciato            *
                '****************************************************************************


                If Not IsDBNull(rstTestate.Fields("DataFattura").Value) Then
                    ' Cell 3 holds the invoice date and cell 4 the operation date, each only when
                    ' not null.
                    Dato(3) = FormatDateTime(rstTestate.Fields("DataFattura").Value, DateFormat.GeneralDate)
                End If
                If Not IsDBNull(rstTestate.Fields("DataOperazione").Value) Then
                    Dato(4) = FormatDateTime(rstTestate.Fields("DataOperazione").Value, DateFormat.GeneralDate)
                End If

                Dato(5) = ""
                Dato(6) = ""
                Dato(7) = ""

                ' Amount cells follow the three empty text cells 5 to 7.
                Dato(8) = VBL(TogliSpazi(Imponibile&), 9)
                Dato(9) = VBL(TogliSpazi(Imposta&), 9)

                ' Logs only when the supplier has no VAT number. The row is still added.
                If Trim(sPIVA) = "" Then
                    CreaLog("FR-Fatture ricevute: La reg. N. " & rstTestate.Fields("NTestata").Value & "  del  " & Dato(4) & " con codice anagrafico " & rstTestate.Fields("RAGIONESOCIALE").Value & " non ha partita iva.")
                End If
                frmModello.AggiungiRiga(rptc, False, Dato(1), Dato(2), Dato(3), Dato(4), Dato(5), Dato(6), Dato(7), Dato(8), Dato(9))
                Application.DoEvents()

            Else


                ' Foreign suppliers in BL or IntraUE states go to ProssimoRecordE, which still
                ' moves the bar.
                If AnaEsteraBL_o_Intra(rstTestate.Fields("CODICEANA").Value, "F") Then GoTo ProssimoRecordE

                '  Poi tutti gli esteri
                Dim sPIVA As String = PIVAAna(rstTestate.Fields("CODICEANA").Value, "F")

                '  per lo sconosciuto IMPONIBILE e IMPOSTA sono = a ZERO.
                Dim Imponibile&
                Dim Imposta&

                Imponibile& = 0
                Imposta& = 0

                If Not IsDBNull(rstTestate.Fields("CodIVA1").Value) Then
                    If CodiceIVADaconsiderare(rstTestate.Fields("CodIVA1").Value) Then
                        Imponibile& = Imponibile& + CLng(rstTestate.Fields("Imponibile1").Value)
                        Imposta& = Imposta& + CLng(rstTestate.Fields("Imposta1").Value)
                    End If
                End If

                If Not IsDBNull(rstTestate.Fields("CodIVA2").Value) Then
                    If CodiceIVADaconsiderare(rstTestate.Fields("CodIVA2").Value) Then
                        Imponibile& = Imponibile& + CLng(rstTestate.Fields("Imponibile2").Value)
                        Imposta& = Imposta& + CLng(rstTestate.Fields("Imposta2").Value)
                    End If
                End If

                If Not IsDBNull(rstTestate.Fields("CodIVA3").Value) Then
                    If CodiceIVADaconsiderare(rstTestate.Fields("CodIVA3").Value) Then
                        Imponibile& = Imponibile& + CLng(rstTestate.Fields("Imponibile3").Value)
                        Imposta& = Imposta& + CLng(rstTestate.Fields("Imposta3").Value)
                    End If
                End If

                If Not IsDBNull(rstTestate.Fields("CodIVA4").Value) Then
                    If CodiceIVADaconsiderare(rstTestate.Fields("CodIVA4").Value) Then
                        Imponibile& = Imponibile& + CLng(rstTestate.Fields("Imponibile4").Value)
                        Imposta& = Imposta& + CLng(rstTestate.Fields("Imposta4").Value)
                    End If
                End If

                If Not IsDBNull(rstTestate.Fields("CodIVA5").Value) Then
                    If CodiceIVADaconsiderare(rstTestate.Fields("CodIVA5").Value) Then
                        Imponibile& = Imponibile& + CLng(rstTestate.Fields("Imponibile5").Value)
                        Imposta& = Imposta& + CLng(rstTestate.Fields("Imposta5").Value)
                    End If
                End If

                Dato(1) = VBL(TogliSpazi(sPIVA), 11)
                Dato(2) = ""
                '****************************************************************************
                '* il Field("CODICESTATO").Value  NON lo inserisco nel tracciato            *
                '****************************************************************************
                If Not IsDBNull(rstTestate.Fields("datafattura").Value) Then
                    Dato(3) = FormatDateTime(rstTestate.Fields("datafattura").Value, DateFormat.GeneralDate)
                End If
                If Not IsDBNull(rstTestate.Fields("DataOperazione").Value) Then
                    Dato(4) = FormatDateTime(rstTestate.Fields("DataOperazione").Value, DateFormat.GeneralDate)
                End If

                Dato(5) = ""
                Dato(6) = ""
                Dato(7) = ""

                Dato(8) = VBL(TogliSpazi(Imponibile&), 9)
                Dato(9) = VBL(TogliSpazi(Imposta&), 9)

                If Trim(sPIVA) = "" Then
                    CreaLog("FR-Fatture ricevute: La reg. N. " & rstTestate.Fields("NTestata").Value & "  del  " & Dato(4) & " con codice anagrafico " & rstTestate.Fields("RAGIONESOCIALE").Value & " non ha partita iva.")
                End If
                frmModello.AggiungiRiga(rptc, False, Dato(1), Dato(2), Dato(3), Dato(4), Dato(5), Dato(6), Dato(7), Dato(8), Dato(9))
                Application.DoEvents()
            End If

' Reached by every header, whether or not a row was added.
ProssimoRecordE:
            frmModello.pgbTempo.Value = frmModello.pgbTempo.Value + 1


            rstTestate.MoveNext()
        Loop
        rstTestate.Close()
        System.Windows.Forms.Application.DoEvents()
        ' Totals for the FR grid.
        frmModello.CalcolaTotali(rptc)


        '********************************************
        '* Inserisco i dati delle note credito (NE) *
        '********************************************
        rptc = frmModello.rptcNE
        ' Sales headers of TIPODOC '2' in the year.
        rstTestate.Open("SELECT * FROM TESTATEDOC WHERE CODICEAZ=" & CodAnaAzienda & " AND YEAR(DATAFATTURA)=" & sAnno & " AND TIPODOC='2'", BaseMondoAbacoFatturazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

        If rstTestate.EOF = False Then
            rstTestate.MoveLast()
            rstTestate.MoveFirst()
            frmModello.pgbTempo.Maximum = rstTestate.RecordCount + 1
            frmModello.pgbTempo.Value = frmModello.pgbTempo.Minimum
        End If
        Do Until rstTestate.EOF

            ' Domestic customers only. No foreign-customer pass takes TIPODOC '2' headers.
            If Not AnaEstera(rstTestate.Fields("codiceana").Value, "C") Then


                ' per lo sconosciuto IMPONIBILE e IMPOSTA sono = a ZERO.
                Dim Imponibile&
                Dim Imposta&

                Dim sPIVA As String
                Dim sCFANOPIVA As String

                SvuotaDato()
                sPIVA = PIVAAna(rstTestate.Fields("codiceana").Value, "C")

                sCFANOPIVA = ""
                ' Unlike FE, this test does not trim. A VAT number made only of spaces blocks the
                ' fiscal code lookup; TogliSpazi then empties it, both identity cells end empty
                ' and the log line below fires.
                If sPIVA = "" Then
                    sCFANOPIVA = CFAAna(rstTestate.Fields("codiceana").Value, "C")
                End If

                Imponibile& = 0
                Imposta& = 0

                ' Same five-slot sum with the same inclusion rule.
                If Not IsDBNull(rstTestate.Fields("CodIVA1").Value) Then
                    If CodiceIVADaconsiderare(rstTestate.Fields("CodIVA1").Value) Then
                        Imponibile& = Imponibile& + CLng(rstTestate.Fields("Imponibile1").Value)
                        Imposta& = Imposta& + CLng(rstTestate.Fields("Imposta1").Value)
                    End If
                End If

                If Not IsDBNull(rstTestate.Fields("CodIVA2").Value) Then
                    If CodiceIVADaconsiderare(rstTestate.Fields("CodIVA2").Value) Then
                        Imponibile& = Imponibile& + CLng(rstTestate.Fields("Imponibile2").Value)
                        Imposta& = Imposta& + CLng(rstTestate.Fields("Imposta2").Value)
                    End If
                End If

                If Not IsDBNull(rstTestate.Fields("CodIVA3").Value) Then
                    If CodiceIVADaconsiderare(rstTestate.Fields("CodIVA3").Value) Then
                        Imponibile& = Imponibile& + CLng(rstTestate.Fields("Imponibile3").Value)
                        Imposta& = Imposta& + CLng(rstTestate.Fields("Imposta3").Value)
                    End If
                End If

                If Not IsDBNull(rstTestate.Fields("CodIVA4").Value) Then
                    If CodiceIVADaconsiderare(rstTestate.Fields("CodIVA4").Value) Then
                        Imponibile& = Imponibile& + CLng(rstTestate.Fields("Imponibile4").Value)
                        Imposta& = Imposta& + CLng(rstTestate.Fields("Imposta4").Value)
                    End If
                End If

                If Not IsDBNull(rstTestate.Fields("CodIVA5").Value) Then
                    If CodiceIVADaconsiderare(rstTestate.Fields("CodIVA5").Value) Then
                        Imponibile& = Imponibile& + CLng(rstTestate.Fields("Imponibile5").Value)
                        Imposta& = Imposta& + CLng(rstTestate.Fields("Imposta5").Value)
                    End If
                End If

                Dato(1) = VBL(TogliSpazi(sPIVA), 11)                                          '  Partita IVA su 11 caratteri solo del destinatario
                Dato(2) = UCase(VBL(TogliSpazi(sCFANOPIVA), 16))       '  Codice Fiscale su 16 caratteri solo del destinatario alfanumerico
                If Not IsDBNull(rstTestate.Fields("datafattura").Value) Then
                    ' Cells 3 and 4 both hold DataFattura.
                    Dato(3) = FormatDateTime(rstTestate.Fields("datafattura").Value, DateFormat.GeneralDate)     '  Data di emissione della variazione originale che si rettifica
                End If
                If Not IsDBNull(rstTestate.Fields("datafattura").Value) Then
                    Dato(4) = FormatDateTime(rstTestate.Fields("datafattura").Value, DateFormat.GeneralDate)     ' Data dell’ operazione se diversa da quella della variazione 
                End If

                If Not IsDBNull(rstTestate.Fields("NUMEROFATTURA").Value) Then
                    ' Document number cut to 10 characters.
                    Dato(5) = VBL(rstTestate.Fields("NUMEROFATTURA").Value, 10)
                End If
                ' TogliSpazi removes any "-", so a negative amount reaches the grid without its
                ' sign.
                Dato(6) = VBL(TogliSpazi(Imponibile&), 9)       '  Importo delle operazioni al netto dell’IVA originali che si rettificano
                Dato(7) = VBL(TogliSpazi(Imposta&), 9)          '  ammontare dell’IVA

                If Trim(sCFANOPIVA & sPIVA) = "" Then
                    CreaLog("NE-Note variazione emesse: La reg. N. " & rstTestate.Fields("NTestata").Value & " doc. n." & Dato(5) & " del  " & Dato(3) & " con codice anagrafico " & rstTestate.Fields("RAGIONESOCIALE").Value & " non ha ne partita iva ne codice fiscale")
                End If

                ' Adds a 7-cell NE row.
                frmModello.AggiungiRiga(rptc, False, Dato(1), Dato(2), Dato(3), Dato(4), Dato(5), Dato(6), Dato(7))
                Application.DoEvents()


            End If

            ' Moves once for every header, domestic or not.
            frmModello.pgbTempo.Value = frmModello.pgbTempo.Value + 1


            rstTestate.MoveNext()
        Loop
        rstTestate.Close()
        System.Windows.Forms.Application.DoEvents()
        ' Totals for the NE grid.
        frmModello.CalcolaTotali(rptc)


        '********************************************
        '* Inserisco i dati delle note credito      *
        '* Da acquisizioni escluse soggetti esteri  *
        '********************************************
        rptc = frmModello.rptcNR
        ' Purchase headers of TIPODOC 'N' in the quoted year of DATAOPERAZIONE.
        rstTestate.Open("SELECT * FROM TESTATEDOCACQ WHERE CODICEAZ=" & CodAnaAzienda & " AND YEAR(DATAOPERAZIONE)='" & sAnno & "' AND TIPODOC='N'", BaseMondoAbacoFatturazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

        If rstTestate.EOF = False Then
            rstTestate.MoveLast()
            rstTestate.MoveFirst()
            frmModello.pgbTempo.Maximum = rstTestate.RecordCount + 1
            frmModello.pgbTempo.Value = frmModello.pgbTempo.Minimum
        End If
        Do Until rstTestate.EOF

            ' Domestic suppliers only. Foreign ones of the same type are read again in the SE
            ' pass.
            If Not AnaEstera(rstTestate.Fields("codiceana").Value, "F") Then
                '  Prima metto tutti quelli che NON sono operazioni con l'estero

                Dim sPIVA As String
                SvuotaDato()
                ' Only the VAT number is used for NR rows.
                sPIVA = PIVAAna(rstTestate.Fields("codiceana").Value, "F")

                '  per lo sconosciuto IMPONIBILE e IMPOSTA sono = a ZERO.
                Dim Imponibile&
                Dim Imposta&

                Imponibile& = 0
                Imposta& = 0

                ' Five-slot sum with the same inclusion rule.
                If Not IsDBNull(rstTestate.Fields("CodIVA1").Value) Then
                    If CodiceIVADaconsiderare(rstTestate.Fields("CodIVA1").Value) Then
                        Imponibile& = Imponibile& + CLng(rstTestate.Fields("Imponibile1").Value)
                        Imposta& = Imposta& + CLng(rstTestate.Fields("Imposta1").Value)
                    End If
                End If

                If Not IsDBNull(rstTestate.Fields("CodIVA2").Value) Then
                    If CodiceIVADaconsiderare(rstTestate.Fields("CodIVA2").Value) Then
                        Imponibile& = Imponibile& + CLng(rstTestate.Fields("Imponibile2").Value)
                        Imposta& = Imposta& + CLng(rstTestate.Fields("Imposta2").Value)
                    End If
                End If

                If Not IsDBNull(rstTestate.Fields("CodIVA3").Value) Then
                    If CodiceIVADaconsiderare(rstTestate.Fields("CodIVA3").Value) Then
                        Imponibile& = Imponibile& + CLng(rstTestate.Fields("Imponibile3").Value)
                        Imposta& = Imposta& + CLng(rstTestate.Fields("Imposta3").Value)
                    End If
                End If

                If Not IsDBNull(rstTestate.Fields("CodIVA4").Value) Then
                    If CodiceIVADaconsiderare(rstTestate.Fields("CodIVA4").Value) Then
                        Imponibile& = Imponibile& + CLng(rstTestate.Fields("Imponibile4").Value)
                        Imposta& = Imposta& + CLng(rstTestate.Fields("Imposta4").Value)
                    End If
                End If

                If Not IsDBNull(rstTestate.Fields("CodIVA5").Value) Then
                    If CodiceIVADaconsiderare(rstTestate.Fields("CodIVA5").Value) Then
                        Imponibile& = Imponibile& + CLng(rstTestate.Fields("Imponibile5").Value)
                        Imposta& = Imposta& + CLng(rstTestate.Fields("Imposta5").Value)
                    End If
                End If

                Dato(1) = VBL(TogliSpazi(sPIVA), 11)

                If Not IsDBNull(rstTestate.Fields("datafattura").Value) Then
                    ' Cell 2 is the invoice date and cell 3 the operation date.
                    Dato(2) = FormatDateTime(rstTestate.Fields("datafattura").Value, DateFormat.GeneralDate)
                End If
                If Not IsDBNull(rstTestate.Fields("DataOperazione").Value) Then
                    Dato(3) = FormatDateTime(rstTestate.Fields("DataOperazione").Value, DateFormat.GeneralDate)
                End If

                Dato(4) = VBL(TogliSpazi(Imponibile&), 9)
                Dato(5) = VBL(TogliSpazi(Imposta&), 9)

                If Trim(sPIVA) = "" Then
                    CreaLog("NR-Note variazione ricevute: La reg. N. " & rstTestate.Fields("NTestata").Value & "  del  " & Dato(2) & " con codice anagrafico " & rstTestate.Fields("RAGIONESOCIALE").Value & " non ha partita iva.")
                End If
                ' Adds a 5-cell NR row.
                frmModello.AggiungiRiga(rptc, False, Dato(1), Dato(2), Dato(3), Dato(4), Dato(5))
                Application.DoEvents()

                ' Inside the domestic test, so foreign supplier notes do not move the bar in this
                ' pass.
                frmModello.pgbTempo.Value = frmModello.pgbTempo.Value + 1

            End If

            rstTestate.MoveNext()
        Loop
        rstTestate.Close()
        System.Windows.Forms.Application.DoEvents()
        ' Totals for the NR grid.
        frmModello.CalcolaTotali(rptc)

        '********************************************
        '* Inserisco i dati delle fatture emesse    *
        '* verso soggetti esteri (FN)               *
        '********************************************
        rptc = frmModello.rptcFN
        ' Same sales filter as FE, here keeping only foreign customers.
        rstTestate.Open("SELECT * FROM TESTATEDOC WHERE CODICEAZ=" & CodAnaAzienda & " AND YEAR(DATAFATTURA)=" & sAnno & " AND (TIPODOC='1' OR TIPODOC='4'  OR TIPODOC='7'  OR TIPODOC='8')", BaseMondoAbacoFatturazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

        If rstTestate.EOF = False Then
            rstTestate.MoveLast()
            rstTestate.MoveFirst()
            frmModello.pgbTempo.Maximum = rstTestate.RecordCount + 1
            frmModello.pgbTempo.Value = frmModello.pgbTempo.Minimum
        End If
        Do Until rstTestate.EOF

            If AnaEstera(rstTestate.Fields("codiceana").Value, "C") Then
                ' Customers in BL or IntraUE states go to ProssimoRecordE1, which still moves the
                ' bar.
                If AnaEsteraBL_o_Intra(rstTestate.Fields("codiceana").Value, "C") Then GoTo ProssimoRecordE1

                SvuotaDato()


                ' per lo sconosciuto IMPONIBILE e IMPOSTA sono = a ZERO.
                Dim Imponibile&
                Dim Imposta&
                Dim rstAnag As ADODB.Recordset

                Dim sPIVA As String
                Dim sCFANOPIVA As String

                rstAnag = New ADODB.Recordset
                ' The client record supplies the name, city, state and address cells. With no
                ' CLIENTI row, no FN row is added for the header.
                rstAnag.Open("SELECT * FROM CLIENTI WHERE CodiceAna=" & rstTestate.Fields("codiceana").Value & "", BaseMondoAbacoFatturazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

                If rstAnag.EOF = False Then

                    ' The VAT number and the fallback fiscal code are read here, but cells 1 to 6
                    ' stay as SvuotaDato left them.
                    sPIVA = PIVAAna(rstTestate.Fields("codiceana").Value, "C")

                    sCFANOPIVA = ""
                    If sPIVA = "" Then
                        sCFANOPIVA = CFAAna(rstTestate.Fields("codiceana").Value, "C")
                    End If

                    Imponibile& = 0
                    Imposta& = 0
                    ' Five-slot sum with the same inclusion rule, done only when the client record
                    ' exists.
                    If Not IsDBNull(rstTestate.Fields("CodIVA1").Value) Then
                        If CodiceIVADaconsiderare(rstTestate.Fields("CodIVA1").Value) = True Then
                            Imponibile& = Imponibile& + CLng(rstTestate.Fields("Imponibile1").Value)
                            Imposta& = Imposta& + CLng(rstTestate.Fields("Imposta1").Value)
                        End If
                    End If
                    If Not IsDBNull(rstTestate.Fields("CodIVA2").Value) Then
                        If CodiceIVADaconsiderare(rstTestate.Fields("CodIVA2").Value) = True Then
                            Imponibile& = Imponibile& + CLng(rstTestate.Fields("Imponibile2").Value)
                            Imposta& = Imposta& + CLng(rstTestate.Fields("Imposta2").Value)
                        End If
                    End If
                    If Not IsDBNull(rstTestate.Fields("CodIVA3").Value) Then
                        If CodiceIVADaconsiderare(rstTestate.Fields("CodIVA3").Value) = True Then
                            Imponibile& = Imponibile& + CLng(rstTestate.Fields("Imponibile3").Value)
                            Imposta& = Imposta& + CLng(rstTestate.Fields("Imposta3").Value)
                        End If
                    End If
                    If Not IsDBNull(rstTestate.Fields("CodIVA4").Value) Then
                        If CodiceIVADaconsiderare(rstTestate.Fields("CodIVA4").Value) = True Then
                            Imponibile& = Imponibile& + CLng(rstTestate.Fields("Imponibile4").Value)
                            Imposta& = Imposta& + CLng(rstTestate.Fields("Imposta4").Value)
                        End If
                    End If
                    If Not IsDBNull(rstTestate.Fields("CodIVA5").Value) Then
                        If CodiceIVADaconsiderare(rstTestate.Fields("CodIVA5").Value) = True Then
                            Imponibile& = Imponibile& + CLng(rstTestate.Fields("Imponibile5").Value)
                            Imposta& = Imposta& + CLng(rstTestate.Fields("Imposta5").Value)
                        End If
                    End If

                    If Not IsDBNull(rstAnag.Fields("RagioneSociale").Value) Then
                        Dato(7) = VBL(rstAnag.Fields("RagioneSociale").Value, 60)        '  Ragione sociale cognome e nome
                    End If
                    If Not IsDBNull(rstAnag.Fields("Comune").Value) Then
                        Dato(8) = VBL(rstAnag.Fields("Comune").Value, 40)                      ' città
                    End If

                    ' State code from StatiEsteri, with "000" when no row matches, cut to three
                    ' characters.
                    Dato(9) = VBL(TogliSpazi(CodiceStato_da_CODICESTERO(rstAnag.Fields("CODICESTERO").Value)), 3)                                             '  stato estero
                    '****************************************************************************************************************************

                    If Not IsDBNull(rstAnag.Fields("Indirizzo").Value) Then
                        Dato(10) = VBL(rstAnag.Fields("Indirizzo").Value, 40)       '  indirizzo
                    End If

                    ' Appends the house number to the street, then cuts the whole to 40
                    ' characters.
                    If Not IsDBNull(rstAnag.Fields("NumeroCivico").Value) Then
                        Dato(10) = VBL(Dato(10) & " " & rstAnag.Fields("NumeroCivico").Value, 40)       '  indirizzo
                    End If

                    ' Cells 11 and 12 both take DataFattura.
                    If Not IsDBNull(rstTestate.Fields("datafattura").Value) Then
                        Dato(11) = FormatDateTime(rstTestate.Fields("datafattura").Value, DateFormat.GeneralDate)    ' Data dell’ operazione se diversa da quella della fattura
                    End If
                    If Not IsDBNull(rstTestate.Fields("datafattura").Value) Then
                        Dato(12) = FormatDateTime(rstTestate.Fields("datafattura").Value, DateFormat.GeneralDate)    ' Data dell’ operazione se diversa da quella della fattura
                    End If

                    ' Since both cells hold the same date, cell 11 is always emptied whenever the
                    ' date exists. A null date leaves both empty.
                    If Trim(Dato(12)) <> "" Then Dato(11) = ""

                    If Not IsDBNull(rstTestate.Fields("numerofattura").Value) Then
                        ' Document number cut to 10 characters.
                        Dato(13) = VBL(rstTestate.Fields("numerofattura").Value, 10)
                    End If

                    Dato(14) = ""   '   Data dell’ operazione se diversa da quella della variazione

                    Dato(15) = VBL(TogliSpazi(Imponibile&), 9)          'importo delle operazioni al netto dell'IVA
                    Dato(16) = VBL(TogliSpazi(Imposta&), 9)             'ammontare dell'IVA

                    ' Cell 14 is not passed, so the grid gets 15 values, with cell 15 fourteenth
                    ' and cell 16 fifteenth.
                    frmModello.AggiungiRiga(rptc, False, Dato(1), Dato(2), Dato(3), Dato(4), Dato(5), Dato(6), Dato(7), Dato(8), Dato(9), Dato(10), Dato(11), Dato(12), Dato(13), Dato(15), Dato(16))
                    Application.DoEvents()

                End If
                ' Closed for every foreign, non-BL, non-Intra header, whether or not a row was
                ' added.
                rstAnag.Close()


            End If

' Every header reaches this step, domestic ones included, so the bar counts them all.
ProssimoRecordE1:
            frmModello.pgbTempo.Value = frmModello.pgbTempo.Value + 1

            rstTestate.MoveNext()
        Loop
        ' The FN pass ends without a separate CalcolaTotali call on its grid.
        rstTestate.Close()


        '********************************************
        '* Inserisco i dati delle fatture ricevute  *
        '* Acquisti Dogane                          *
        '********************************************
        rptc = frmModello.rptcSE
        ' Purchase headers of TIPODOC 'N'. Only foreign suppliers outside BL and IntraUE states
        ' are kept, the complement of NR.
        rstTestate.Open("SELECT * FROM TESTATEDOCACQ WHERE CODICEAZ=" & CodAnaAzienda & " AND YEAR(DATAOPERAZIONE)='" & sAnno & "' AND TIPODOC='N'", BaseMondoAbacoFatturazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

        If rstTestate.EOF = False Then
            rstTestate.MoveLast()
            rstTestate.MoveFirst()
            frmModello.pgbTempo.Maximum = rstTestate.RecordCount + 1
            frmModello.pgbTempo.Value = frmModello.pgbTempo.Minimum
        End If
        Do Until rstTestate.EOF

            If AnaEstera(rstTestate.Fields("codiceana").Value, "F") Then
                ' BL and Intra suppliers go to ProssimoRecordE2, which still moves the bar.
                If AnaEsteraBL_o_Intra(rstTestate.Fields("codiceana").Value, "F") Then GoTo ProssimoRecordE2


                ' per lo sconosciuto IMPONIBILE e IMPOSTA sono = a ZERO.
                Dim Imponibile&
                Dim Imposta&
                Dim rstAnag As ADODB.Recordset

                Dim sPIVA As String
                Dim sCFANOPIVA As String

                SvuotaDato()

                rstAnag = New ADODB.Recordset
                ' The supplier record supplies the name, address, state and, for one state code,
                ' the VAT number in cell 11. With no FORNITORI row, no SE row is added.
                rstAnag.Open("SELECT * FROM FORNITORI WHERE CodiceAna=" & rstTestate.Fields("codiceana").Value & "", BaseMondoAbacoFatturazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

                If rstAnag.EOF = False Then

                    sPIVA = PIVAAna(rstTestate.Fields("codiceana").Value, "F")

                    sCFANOPIVA = ""
                    If sPIVA = "" Then
                        sCFANOPIVA = CFAAna(rstTestate.Fields("codiceana").Value, "F")
                    End If

                    Imponibile& = 0
                    Imposta& = 0
                    ' Five-slot sum with the same inclusion rule.
                    If Not IsDBNull(rstTestate.Fields("CodIVA1").Value) Then
                        If CodiceIVADaconsiderare(rstTestate.Fields("CodIVA1").Value) = True Then
                            Imponibile& = Imponibile& + CLng(rstTestate.Fields("Imponibile1").Value)
                            Imposta& = Imposta& + CLng(rstTestate.Fields("Imposta1").Value)
                        End If
                    End If
                    If Not IsDBNull(rstTestate.Fields("CodIVA2").Value) Then
                        If CodiceIVADaconsiderare(rstTestate.Fields("CodIVA2").Value) = True Then
                            Imponibile& = Imponibile& + CLng(rstTestate.Fields("Imponibile2").Value)
                            Imposta& = Imposta& + CLng(rstTestate.Fields("Imposta2").Value)
                        End If
                    End If
                    If Not IsDBNull(rstTestate.Fields("CodIVA3").Value) Then
                        If CodiceIVADaconsiderare(rstTestate.Fields("CodIVA3").Value) = True Then
                            Imponibile& = Imponibile& + CLng(rstTestate.Fields("Imponibile3").Value)
                            Imposta& = Imposta& + CLng(rstTestate.Fields("Imposta3").Value)
                        End If
                    End If
                    If Not IsDBNull(rstTestate.Fields("CodIVA4").Value) Then
                        If CodiceIVADaconsiderare(rstTestate.Fields("CodIVA4").Value) = True Then
                            Imponibile& = Imponibile& + CLng(rstTestate.Fields("Imponibile4").Value)
                            Imposta& = Imposta& + CLng(rstTestate.Fields("Imposta4").Value)
                        End If
                    End If
                    If Not IsDBNull(rstTestate.Fields("CodIVA5").Value) Then
                        If CodiceIVADaconsiderare(rstTestate.Fields("CodIVA5").Value) = True Then
                            Imponibile& = Imponibile& + CLng(rstTestate.Fields("Imponibile5").Value)
                            Imposta& = Imposta& + CLng(rstTestate.Fields("Imposta5").Value)
                        End If
                    End If

                    If Not IsDBNull(rstAnag.Fields("RagioneSociale").Value) Then
                        Dato(7) = VBL(rstAnag.Fields("RagioneSociale").Value, 60)        '  Ragione sociale cognome e nome
                    End If
                    If Not IsDBNull(rstAnag.Fields("Comune").Value) Then
                        Dato(8) = VBL(rstAnag.Fields("Comune").Value, 40)                      ' città
                    End If

                    ' State code looked up from CODICESTERO, with "000" as the fallback, three
                    ' characters at most.
                    Dato(9) = VBL(TogliSpazi(CodiceStato_da_CODICESTERO(rstAnag.Fields("CODICESTERO").Value)), 3)                                             '  stato estero
                    '****************************************************************************************************************************

                    If Not IsDBNull(rstAnag.Fields("Indirizzo").Value) Then
                        Dato(10) = VBL(rstAnag.Fields("Indirizzo").Value, 40)       '  indirizzo
                    End If

                    If Not IsDBNull(rstAnag.Fields("NumeroCivico").Value) Then
                        Dato(10) = VBL(Dato(10) & " " & rstAnag.Fields("NumeroCivico").Value, 40)       '  indirizzo
                    End If

                    ' Cell 11 stays empty unless the state code equals "037". Cell 6 is never set
                    ' in this pass, so only the cell 9 test below can match.
                    Dato(11) = ""
                    If Dato(6) = "037" Then   '  se  ITALIANO
                        Dato(11) = VBL(rstAnag.Fields("PartitaIVA").Value, 11)
                    End If
                    If Dato(9) = "037" Then   '  se  ITALIANO
                        Dato(11) = VBL(rstAnag.Fields("PartitaIVA").Value, 11)
                    End If

                    ' Cell 12 is the invoice date. Cells 13 and 14 start as the operation date.
                    If Not IsDBNull(rstTestate.Fields("datafattura").Value) Then
                        Dato(12) = FormatDateTime(rstTestate.Fields("datafattura").Value, DateFormat.GeneralDate)    ' Data dell’ operazione se diversa da quella della fattura
                    End If
                    If Not IsDBNull(rstTestate.Fields("DataOperazione").Value) Then
                        Dato(13) = FormatDateTime(rstTestate.Fields("DataOperazione").Value, DateFormat.GeneralDate)    ' Data dell’ operazione se diversa da quella della fattura
                    End If
                    If Not IsDBNull(rstTestate.Fields("DataOperazione").Value) Then
                        Dato(14) = FormatDateTime(rstTestate.Fields("DataOperazione").Value, DateFormat.GeneralDate)    ' Data dell’ operazione se diversa da quella della fattura
                    End If
                    ' Cell 14 is then replaced by the document number whenever one exists. For
                    ' example, an operation date with number "A12" leaves "A12".
                    If Not IsDBNull(rstTestate.Fields("numerofattura").Value) Then
                        Dato(14) = VBL(rstTestate.Fields("numerofattura").Value, 10)
                    End If

                    ' Both amounts lose any "-" through TogliSpazi, as in the other passes.
                    Dato(15) = VBL(TogliSpazi(Imponibile&), 9)          'importo delle operazioni al netto dell'IVA
                    Dato(16) = VBL(TogliSpazi(Imposta&), 9)             'ammontare dell'IVA

                    ' Unlike the FN row, cell 14, the document number, is passed.
                    frmModello.AggiungiRiga(rptc, False, Dato(1), Dato(2), Dato(3), Dato(4), Dato(5), Dato(6), Dato(7), Dato(8), Dato(9), Dato(10), Dato(11), Dato(12), Dato(13), Dato(14), Dato(15), Dato(16))
                    Application.DoEvents()

                End If
                ' Closed for each header that reached the supplier lookup.
                rstAnag.Close()


            End If

' Each header moves the bar once, whatever branch it took.
ProssimoRecordE2:
            frmModello.pgbTempo.Value = frmModello.pgbTempo.Value + 1

            rstTestate.MoveNext()
        Loop
        rstTestate.Close()
        System.Windows.Forms.Application.DoEvents()
        ' Totals for the SE grid.
        frmModello.CalcolaTotali(rptc)

        ' Lowered before the form is enabled again.
        InsRigoDaImportazione = False

        With frmModello
            .stbPanelLeftTempo.Visible = False
            .pgbTempo.Visible = False
            .Enabled = True
            .UseWaitCursor = False
            .Cursor = Cursors.Default
            Application.DoEvents()
        End With

        ' Yes opens the anomaly log. Otherwise the plain completion message is shown.
        If IO.File.Exists(s_desktop & "\abacospesometro2014.txt") Then
            Dim iRisposta As Integer
            iRisposta = MsgBox("Riscontrate anomalie nei quadri importati. Vuoi visualizzare il file con le anomalie?", vbCritical + vbYesNo + vbQuestion, "Controllo Import Abaco")
            If iRisposta = vbYes Then
                ApriLink(s_desktop & "\abacospesometro2014.txt")
            End If
        Else
            MsgBox("Importazione terminata.", vbInformation + vbOKOnly, "Importazione dati dettaglio Abaco")
        End If
        ' Closes the connection opened at the start of this method.
        BaseMondoAbacoFatturazione.Close()

        Exit Sub
' Reports the error and resumes after the failing statement, so the import goes on to the next
' steps.
Errore:
        GestioneERRORE("Importazione dati dettaglio Abaco")
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns the PartitaIVA of the client ("C") or supplier ("F") with this CodiceAna. It returns
    ''' "" when no row matches or the field is null. CodiceAna is concatenated unquoted, so it must
    ''' be numeric text.
    ''' </summary>
    Private Function PIVAAna(ByVal CodiceAna As String, ByVal Tipo As String) As String
        On Error GoTo Errore

        Dim rstAnag As New ADODB.Recordset

        ' The default return value. It stays in place when the record or field is missing.
        PIVAAna = ""
        Select Case Tipo
            Case "C"
                rstAnag.Open("SELECT PartitaIVA FROM CLIENTI WHERE CodiceAna=" & CodiceAna & "", BaseMondoAbacoFatturazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
            Case "F"
                rstAnag.Open("SELECT PartitaIVA FROM FORNITORI WHERE CodiceAna=" & CodiceAna & "", BaseMondoAbacoFatturazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
        End Select
        If rstAnag.EOF = False Then
            If Not IsDBNull(rstAnag.Fields("PartitaIVA").Value) Then
                PIVAAna = rstAnag.Fields("PartitaIVA").Value
            End If
        End If
        ' Closes the lookup recordset before returning.
        rstAnag.Close()

        Exit Function
' The handler reports through GestioneERRORE and resumes after the failing statement.
Errore:
        GestioneERRORE("PIVAAna")
        Resume Next
    End Function

    ''' <summary>
    ''' Returns the CodiceFiscale of the client ("C") or supplier ("F") with this CodiceAna, or ""
    ''' when no row matches or the field is null. The callers use it only when the VAT number is
    ''' blank.
    ''' </summary>
    Private Function CFAAna(ByVal CodiceAna As String, ByVal Tipo As String) As String
        On Error GoTo Errore

        Dim rstAnag As New ADODB.Recordset

        ' The default return value for a missing record or a null field.
        CFAAna = ""
        Select Case Tipo
            Case "C"
                rstAnag.Open("SELECT CodiceFiscale FROM CLIENTI WHERE CodiceAna=" & CodiceAna & "", BaseMondoAbacoFatturazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
            Case "F"
                rstAnag.Open("SELECT CodiceFiscale FROM FORNITORI WHERE CodiceAna=" & CodiceAna & "", BaseMondoAbacoFatturazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
        End Select
        If rstAnag.EOF = False Then
            If Not IsDBNull(rstAnag.Fields("CodiceFiscale").Value) Then
                CFAAna = rstAnag.Fields("CodiceFiscale").Value
            End If
        End If
        ' Closes the lookup recordset before returning.
        rstAnag.Close()

        Exit Function
Errore:
        GestioneERRORE("CFAAna")
        Resume Next
    End Function

    '******************************************************************************************************************
    'controllo se l'anagrafe è estera verificando la presenza del codicestero
    '******************************************************************************************************************

    Private Function AnaEstera(ByVal CodiceAna As String, ByVal Tipo As String) As Boolean
        ' A counterparty counts as foreign exactly when its CODICESTERO is neither null nor empty.
        ' A missing record gives False, so the callers treat it as domestic.
        On Error GoTo Errore

        Dim rstAnag As New ADODB.Recordset

        AnaEstera = False
        Select Case Tipo
            Case "C"
                rstAnag.Open("SELECT CODICESTERO FROM CLIENTI WHERE CodiceAna=" & CodiceAna & "", BaseMondoAbacoFatturazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
            Case "F"
                rstAnag.Open("SELECT CODICESTERO FROM FORNITORI WHERE CodiceAna=" & CodiceAna & "", BaseMondoAbacoFatturazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
        End Select
        If rstAnag.EOF = False Then
            If Not IsDBNull(rstAnag.Fields("CODICESTERO").Value) Then
                ' The length check treats an empty string the same as null.
                If Len(rstAnag.Fields("CODICESTERO").Value) > 0 Then
                    AnaEstera = True
                End If
            End If
        End If
        ' Closes the recordset before returning.
        rstAnag.Close()

        Exit Function
Errore:
        GestioneERRORE("AnaEstera")
        Resume Next
    End Function

    '**********************************************************************************************************************
    'AnaEstera con stato in BL oppure Stato UE (Intra)
    '**********************************************************************************************************************

    Private Function AnaEsteraBL_o_Intra(ByVal CodiceAna As String, ByVal Tipo As String) As Boolean
        ' Returns True when the counterparty's CODICESTERO points to a StatiEsteri row with the BL
        ' flag or the IntraUE flag set. It returns False when the code is empty, null, or has no
        ' state row. The import passes use True to leave such counterparties out.
        On Error GoTo Errore

        Dim rstAnag As New ADODB.Recordset
        Dim rstStatiEsteri As New ADODB.Recordset

        AnaEsteraBL_o_Intra = False
        Select Case Tipo
            Case "C"
                rstAnag.Open("SELECT CODICESTERO FROM CLIENTI WHERE CodiceAna=" & CodiceAna & "", BaseMondoAbacoFatturazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
            Case "F"
                rstAnag.Open("SELECT CODICESTERO FROM FORNITORI WHERE CodiceAna=" & CodiceAna & "", BaseMondoAbacoFatturazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
        End Select
        If rstAnag.EOF = False Then
            If Not IsDBNull(rstAnag.Fields("CODICESTERO").Value) Then
                If Len(rstAnag.Fields("CODICESTERO").Value) > 0 Then
                    ' CODICESTERO is concatenated unquoted into the ID filter, so it must be
                    ' numeric.
                    rstStatiEsteri.Open("SELECT * FROM StatiEsteri WHERE ID=" & rstAnag.Fields("CODICESTERO").Value & "", BaseMondoAbacoFatturazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
                    If rstStatiEsteri.EOF = False Then
                        ' Both flags are checked on their own, so either one alone is enough to
                        ' return True.
                        If rstStatiEsteri.Fields("BL").Value Then
                            AnaEsteraBL_o_Intra = True
                        End If
                        If rstStatiEsteri.Fields("IntraUE").Value Then
                            AnaEsteraBL_o_Intra = True
                        End If
                    End If
                    ' Closed inside the branch that opened it, so no unopened recordset is ever
                    ' closed.
                    rstStatiEsteri.Close()
                End If
            End If
        End If
        rstAnag.Close()

        Exit Function
Errore:
        ' The name passed to GestioneERRORE differs from this function's name.
        GestioneERRORE("AnaEsteraNoBL_e_NoIntra")
        Resume Next
    End Function

    ''' <summary>
    ''' Maps a StatiEsteri ID to its CodiceStato. The parameter is Integer, so callers pass a value
    ''' that converts to a number.
    ''' </summary>
    Private Function CodiceStato_da_CODICESTERO(ByVal CODICESTERO As Integer) As String
        On Error GoTo Errore

        Dim rstStatiEsteri As New ADODB.Recordset

        ' "000" is returned when no StatiEsteri row has this ID.
        CodiceStato_da_CODICESTERO = "000"

        rstStatiEsteri.Open("SELECT CodiceStato FROM StatiEsteri WHERE ID=" & CODICESTERO & "", BaseMondoAbacoFatturazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
        If rstStatiEsteri.EOF = False Then
            ' The value is returned as stored. The callers then strip it with TogliSpazi and cut
            ' it to three characters.
            CodiceStato_da_CODICESTERO = rstStatiEsteri.Fields("CodiceStato").Value
        End If
        rstStatiEsteri.Close()

        Exit Function
Errore:
        GestioneERRORE("CodiceStato_da_CODICESTERO")
        Resume Next
    End Function

    ''' <summary>
    ''' Removes spaces and the characters . - : ; and , from the value, then trims it. For example,
    ''' "12.345,6" becomes "123456". The untyped parameter also takes numbers, which become their
    ''' digit string, so 1500 gives "1500" and -1500 gives "1500".
    ''' </summary>
    Private Function TogliSpazi(ByVal tsCampo) As String
        Dim sTESTO As String

        sTESTO = Trim(Replace(tsCampo, " ", ""))
        sTESTO = Trim(Replace(sTESTO, ".", ""))
        sTESTO = Trim(Replace(sTESTO, "-", ""))
        sTESTO = Trim(Replace(sTESTO, ":", ""))
        sTESTO = Trim(Replace(sTESTO, ";", ""))
        sTESTO = Trim(Replace(sTESTO, ",", ""))

        TogliSpazi = sTESTO
    End Function

    ''' <summary>
    ''' Cuts a string to at most vblLen characters from the left. Shorter strings come back
    ''' unchanged with no padding, so VBL("ABC", 11) gives "ABC".
    ''' </summary>
    Private Function VBL(ByVal vblCampo As String, ByVal vblLen As Integer) As String
        VBL = Left(vblCampo, vblLen)
    End Function

    ''' <summary>
    ''' Sets every element of the shared array basModulo.Dato, from 0 to its upper bound, to the
    ''' empty string. Each import pass calls it before building a row.
    ''' </summary>
    Private Sub SvuotaDato()
        Dim i As Integer

        For i = 0 To UBound(basModulo.Dato)
            basModulo.Dato(i) = ""
        Next i

    End Sub

    ''' <summary>
    ''' Appends one line to the desktop anomaly file. File.AppendText creates the file if it does
    ''' not exist, which is why the imports can test its existence to know whether anything was
    ''' logged.
    ''' </summary>
    Private Sub CreaLog(ByVal Testo As String)
        Dim s_desktop = System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
        ' Crea il file di testo
        Dim logStreamW As IO.StreamWriter = IO.File.AppendText(s_desktop & "\abacospesometro2014.txt")
        logStreamW.WriteLine(Testo)
        ' Flushing and closing after each line leaves the file complete even if the import stops
        ' later.
        logStreamW.Flush()
        logStreamW.Close()
    End Sub


    ''' <summary>
    ''' Tells whether a VAT code's amounts count. The result is False only when CodiciIVA has a row
    ''' for the code whose Tipo is exactly "Escluso". Unknown codes and a null Tipo count, so a code
    ''' missing from the table is included.
    ''' </summary>
    Private Function CodiceIVADaconsiderare(ByVal CIVA As String) As Boolean
        Dim rstDATI As New ADODB.Recordset

        ' The default is True, so the lookup only turns a code off.
        CodiceIVADaconsiderare = True
        ' The code is quoted through TestoSQL. A code containing an apostrophe is still matched.
        rstDATI.Open("SELECT Tipo From CodiciIVA WHERE CodiceIVA='" & TestoSQL(CIVA) & "'", BaseMondoAbacoFatturazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
        If rstDATI.EOF = False Then
            If IsDBNull(rstDATI.Fields("Tipo").Value) = False Then
                ' The match is exact and case-sensitive in VB, so "escluso" would still count.
                If rstDATI.Fields("Tipo").Value = "Escluso" Then CodiceIVADaconsiderare = False
            End If
        End If
        ' Closes the lookup recordset before returning.
        rstDATI.Close()



        Exit Function
Errore:
        GestioneERRORE("CodiceIVADaconsiderare")
        Resume Next
    End Function

    ' Raddoppia gli apici di un valore testuale da inserire tra apici in una query
    Private Function TestoSQL(ByVal valore As Object) As String
        ' Nothing and DBNull both become "", so the value can be spliced between quotes without a
        ' null check. O'Neil becomes O''Neil.
        If valore Is Nothing OrElse IsDBNull(valore) Then Return ""
        Return Replace(CStr(valore), "'", "''")
    End Function


End Module
