''' <summary>
''' Lists companies from up to three databases in one checkable grid, then copies the checked ones
''' through SalvaAB_AZIENDE. On load, each source whose open function returns True adds its rows,
''' and the source's connection is closed once its rows are read. Column 3 holds the CodiceAna key,
''' and an "X" in column 4, 5 or 6 records which source a row came from. Importa then makes one pass
''' per source: it reopens that source and re-reads every checked row whose marker column matches.
''' The marker columns are therefore the only link between a grid row and its database. The create
''' button runs Importa and then closes the form.
''' </summary>
Public Class frmImportAziendaAbaco

    ''' <summary>
    ''' Each source block is independent; if its open function returns False that source adds no
    ''' rows, and the rows of later sources are appended after those of earlier ones.
    ''' </summary>
    Private Sub frmImportAziendaAbaco_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If ApriDBAbaco() Then
            Dim Riga As Janus.Windows.GridEX.GridEXRow
            Dim rsaz As ADODB.Recordset
            Dim rsana As ADODB.Recordset
            ' Emptying the grid first keeps rows from being duplicated if the form is loaded
            ' again.
            rptcListaAziende.ClearItems()
            'Carico le azienda per abaco enterprise
            rsaz = New ADODB.Recordset
            ' One recordset object is reused for every company's registry lookup, so it must be
            ' closed before the next Open.
            rsana = New ADODB.Recordset
            ' The company coded 'BASE' is excluded from the list.
            rsaz.Open("SELECT * FROM Aziende WHERE CodiceAz<>'BASE'", BaseAbaco, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
            While Not rsaz.EOF
                ' Doubling single quotes keeps the code inside the SQL literal, e.g. O'R becomes
                ' 'O''R'. Companies whose CodiceAz has no row in Anagrafiche are not added to the
                ' grid.
                rsana.Open("SELECT * FROM Anagrafiche WHERE CodiceAna='" & Replace(rsaz.Fields("CodiceAz").Value & "", "'", "''") & "'", BaseAbaco, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
                If Not rsana.EOF Then
                    Riga = rptcListaAziende.AddItem
                    Riga.BeginEdit()
                    ' Rows start unchecked; Importa treats column 0 as the selection flag.
                    Riga.CheckState = Janus.Windows.GridEX.RowCheckState.Unchecked
                    ' Null fields are stored as empty strings, so no cell holds DBNull.
                    If Not IsDBNull(rsana.Fields("CodiceFiscale").Value) Then
                        Riga.Cells(1).Value = rsana.Fields("CodiceFiscale").Value
                    Else
                        Riga.Cells(1).Value = ""
                    End If
                    If Not IsDBNull(rsana.Fields("RagioneSociale").Value) Then
                        Riga.Cells(2).Value = rsana.Fields("RagioneSociale").Value
                    Else
                        Riga.Cells(2).Value = ""
                    End If
                    If Not IsDBNull(rsana.Fields("CodiceAna").Value) Then
                        Riga.Cells(3).Value = rsana.Fields("CodiceAna").Value
                    Else
                        Riga.Cells(3).Value = ""
                    End If
                    ' Column 4 marks rows from this first source; Importa's first pass compares it
                    ' with "X".
                    Riga.Cells(4).Value = "X"
                    Riga.Cells(5).Value = ""
                    Riga.Cells(6).Value = ""
                    Riga.EndEdit()
                End If
                ' Closing sits outside the EOF test, so the recordset is closed whether or not a
                ' registry row was found.
                rsana.Close()
                rsaz.MoveNext()
            End While
            rsaz.Close()
            ' The connection is closed after loading; Importa reopens it with ApriDBAbaco.
            BaseAbaco.Close()
        End If
        If ApriDBMondoAbaco() Then
            Dim Riga As Janus.Windows.GridEX.GridEXRow
            Dim rsaz As ADODB.Recordset
            'Carico le azienda per mondo abaci
            rsaz = New ADODB.Recordset
            ' Here all fields come straight from Aziende, with no second lookup and no excluded
            ' code.
            rsaz.Open("SELECT * FROM Aziende", BaseMondoAbacoFatturazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
            While Not rsaz.EOF

                Riga = rptcListaAziende.AddItem
                Riga.BeginEdit()
                Riga.CheckState = Janus.Windows.GridEX.RowCheckState.Unchecked
                If Not IsDBNull(rsaz.Fields("CodiceFiscale").Value) Then
                    Riga.Cells(1).Value = rsaz.Fields("CodiceFiscale").Value
                Else
                    Riga.Cells(1).Value = ""
                End If
                If Not IsDBNull(rsaz.Fields("RagioneSociale").Value) Then
                    Riga.Cells(2).Value = rsaz.Fields("RagioneSociale").Value
                Else
                    Riga.Cells(2).Value = ""
                End If
                If Not IsDBNull(rsaz.Fields("CodiceAna").Value) Then
                    Riga.Cells(3).Value = rsaz.Fields("CodiceAna").Value
                Else
                    Riga.Cells(3).Value = ""
                End If
                Riga.Cells(4).Value = ""
                ' Column 5 is the marker for this source.
                Riga.Cells(5).Value = "X"
                Riga.Cells(6).Value = ""
                Riga.EndEdit()

                rsaz.MoveNext()
            End While
            rsaz.Close()
            BaseMondoAbacoFatturazione.Close()
        End If


        If ApriDBMondoAbacoParcellazione() Then
            Dim Riga As Janus.Windows.GridEX.GridEXRow
            Dim rsaz As ADODB.Recordset
            'Carico le azienda per mondo abaci
            rsaz = New ADODB.Recordset
            rsaz.Open("SELECT * FROM Aziende", BaseMondoAbacoParcellazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
            While Not rsaz.EOF

                Riga = rptcListaAziende.AddItem
                Riga.BeginEdit()
                Riga.CheckState = Janus.Windows.GridEX.RowCheckState.Unchecked
                If Not IsDBNull(rsaz.Fields("CodiceFiscale").Value) Then
                    Riga.Cells(1).Value = rsaz.Fields("CodiceFiscale").Value
                Else
                    Riga.Cells(1).Value = ""
                End If
                If Not IsDBNull(rsaz.Fields("RagioneSociale").Value) Then
                    Riga.Cells(2).Value = rsaz.Fields("RagioneSociale").Value
                Else
                    Riga.Cells(2).Value = ""
                End If
                If Not IsDBNull(rsaz.Fields("CodiceAna").Value) Then
                    Riga.Cells(3).Value = rsaz.Fields("CodiceAna").Value
                Else
                    Riga.Cells(3).Value = ""
                End If
                Riga.Cells(4).Value = ""
                Riga.Cells(5).Value = ""
                ' Column 6 is the marker for the third source.
                Riga.Cells(6).Value = "X"
                Riga.EndEdit()

                rsaz.MoveNext()
            End While
            rsaz.Close()
            BaseMondoAbacoParcellazione.Close()
        End If
    End Sub

    ''' <summary>
    ''' Runs three separate passes over the whole grid, one per source, each opening and closing its
    ''' own connection. A row is saved only in the pass whose marker column holds "X".
    ''' </summary>
    Private Sub Importa()
        Dim rsana As New ADODB.Recordset
        Dim Riga As Janus.Windows.GridEX.GridEXRow
        If ApriDBAbaco() Then
            For i = 0 To rptcListaAziende.RowCount - 1
                ' Moving the current row to i and reading it back through SelectedItems(0) visits
                ' the rows in grid order.
                rptcListaAziende.Row = i
                Riga = rptcListaAziende.SelectedItems(0).GetRow
                ' Only rows the user checked are imported.
                If Riga.Cells(0).Value = True Then
                    If Riga.Cells(4).Value = "X" Then
                        ' The registry row is fetched again by the code stored in column 3, with
                        ' quotes doubled as on load.
                        rsana.Open("SELECT * FROM Anagrafiche WHERE CodiceAna='" & Replace(Riga.Cells(3).Value & "", "'", "''") & "'", BaseAbaco, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
                        'Importo
                        Dim Persona As Boolean = False
                        ' A null Persona is treated as False, i.e. a company name.
                        If Not IsDBNull(rsana.Fields("Persona").Value) Then
                            Persona = rsana.Fields("Persona").Value
                        End If
                        Dim Nome As String = ""
                        Dim Cognome As String = ""
                        Dim RagSoc As String = ""
                        If Persona Then
                            ' For a person the name field is split at a fixed point. For a
                            ' 75-character value, Nome gets characters 1–60 and Cognome gets
                            ' 61–75, both uppercased. A value of 60 characters or fewer leaves
                            ' Cognome empty.
                            Nome = UCase(Mid(rsana.Fields("RagioneSociale").Value & "", 1, 60))
                            Cognome = UCase(Mid(rsana.Fields("RagioneSociale").Value & "", 61, Len(rsana.Fields("RagioneSociale").Value & "")))
                        Else
                            RagSoc = UCase(rsana.Fields("RagioneSociale").Value & "")
                        End If

                        ' CodAnaAzienda is reset to empty before every call to SalvaAB_AZIENDE in
                        ' all three passes.
                        CodAnaAzienda = ""
                        ' The last three Boolean arguments differ per source: True/False/False
                        ' here, False/True/False in the second pass and False/False/True in the
                        ' third.
                        SalvaAB_AZIENDE(rsana.Fields("CodiceFiscale").Value, rsana.Fields("PartitaIVA").Value, "", rsana.Fields("Email").Value, rsana.Fields("Telefono1").Value, rsana.Fields("Fax").Value, Persona, Nome, Cognome, "", "", "", "", RagSoc, "", "", "", "", "", "", "", "", "", "", "", "", "", "", True, rsana.Fields("CodiceAna").Value, False, False)
                        rsana.Close()
                    End If
                End If
            Next
            BaseAbaco.Close()
        End If
        If ApriDBMondoAbaco() Then
            For i = 0 To rptcListaAziende.RowCount - 1
                Dim rsazMondoAbaco As ADODB.Recordset
                rptcListaAziende.Row = i
                Riga = rptcListaAziende.SelectedItems(0).GetRow
                If Riga.Cells(0).Value = True Then
                    If Riga.Cells(5).Value = "X" Then
                        rsazMondoAbaco = New ADODB.Recordset
                        ' The code is matched as a number, without quotes. Val turns "00123" into
                        ' 123 and "12A" into 12, so leading zeros in the grid do not matter.
                        rsazMondoAbaco.Open("SELECT * FROM AZIENDE WHERE CodiceAna=" & Val(Riga.Cells(3).Value) & "", BaseMondoAbacoFatturazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
                        ' If no company matches, nothing is saved, but the recordset is still
                        ' closed below.
                        If Not rsazMondoAbaco.EOF Then
                            Dim RagSoc As String = ""
                            ' Companies from this source are always saved as non-persons (False),
                            ' with the whole RagioneSociale uppercased.
                            RagSoc = UCase(rsazMondoAbaco.Fields("RagioneSociale").Value & "")
                            CodAnaAzienda = ""

                            SalvaAB_AZIENDE(rsazMondoAbaco.Fields("CodiceFiscale").Value, rsazMondoAbaco.Fields("PartitaIVA").Value, "", rsazMondoAbaco.Fields("Email").Value, rsazMondoAbaco.Fields("Telefono1").Value, rsazMondoAbaco.Fields("Fax").Value, False, "", "", "", "", "", "", RagSoc, "", "", "", "", "", "", "", "", "", "", "", "", "", "", False, rsazMondoAbaco.Fields("CodiceAna").Value, True, False)

                        End If
                        rsazMondoAbaco.Close()
                        ' A fresh recordset is created for each checked row, unlike the reused one
                        ' in the first pass.
                        rsazMondoAbaco = Nothing
                    End If
                End If
            Next
            BaseMondoAbacoFatturazione.Close()
        End If

        If ApriDBMondoAbacoParcellazione() Then
            For i = 0 To rptcListaAziende.RowCount - 1
                Dim rsazMondoAbaco As ADODB.Recordset
                rptcListaAziende.Row = i
                Riga = rptcListaAziende.SelectedItems(0).GetRow
                If Riga.Cells(0).Value = True Then
                    If Riga.Cells(6).Value = "X" Then
                        rsazMondoAbaco = New ADODB.Recordset
                        ' The third pass repeats the second against BaseMondoAbacoParcellazione,
                        ' selected by the column 6 marker.
                        rsazMondoAbaco.Open("SELECT * FROM AZIENDE WHERE CodiceAna=" & Val(Riga.Cells(3).Value) & "", BaseMondoAbacoParcellazione, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
                        If Not rsazMondoAbaco.EOF Then
                            Dim RagSoc As String = ""
                            RagSoc = UCase(rsazMondoAbaco.Fields("RagioneSociale").Value & "")
                            CodAnaAzienda = ""
                            ' Only the final flag is True here, which distinguishes this source
                            ' from the second pass.
                            SalvaAB_AZIENDE(rsazMondoAbaco.Fields("CodiceFiscale").Value, rsazMondoAbaco.Fields("PartitaIVA").Value, "", rsazMondoAbaco.Fields("Email").Value, rsazMondoAbaco.Fields("Telefono1").Value, rsazMondoAbaco.Fields("Fax").Value, False, "", "", "", "", "", "", RagSoc, "", "", "", "", "", "", "", "", "", "", "", "", "", "", False, rsazMondoAbaco.Fields("CodiceAna").Value, False, True)
                        End If
                        rsazMondoAbaco.Close()
                        rsazMondoAbaco = Nothing
                    End If
                End If
            Next
            BaseMondoAbacoParcellazione.Close()
        End If
    End Sub

    ''' <summary>
    ''' Importa finishes all three passes before the form closes, and the form closes even if
    ''' nothing was checked.
    ''' </summary>
    Private Sub cmdCreaNuova_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCreaNuova.Click
        Importa()
        Me.Close()
    End Sub

End Class
