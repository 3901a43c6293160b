''' <summary>
''' The model: one grid for each quadro, filled by the imports for the company picked in the list
''' of AB_AZIENDE, with its totals beside it.
''' </summary>
Public Class frmModello

    ''' <summary>A company of AB_AZIENDE as the picker shows it.</summary>
    Private Class Azienda
        Public Codice As String
        Public Descrizione As String
        Public Abaco As Boolean
        Public Gestionale As Boolean
        Public Parcellazione As Boolean

        Public Overrides Function ToString() As String
            Return Descrizione
        End Function
    End Class

    Private Sub frmModello_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        cboTipoDati.SelectedIndex = 0
        CaricaAziende()
    End Sub

    ''' <summary>Fills the company picker from AB_AZIENDE.</summary>
    Private Sub CaricaAziende()
        Dim rs As New ADODB.Recordset
        cboAziende.Items.Clear()
        rs.Open("AB_AZIENDE", Base, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
        While Not rs.EOF
            Dim Voce As New Azienda
            Voce.Codice = rs.Fields("CODICE_ABACO").Value & ""
            Voce.Abaco = rs.Fields("ABACO").Value = True
            Voce.Gestionale = rs.Fields("GESTIONALE").Value = True
            Voce.Parcellazione = rs.Fields("PARCELLAZIONE").Value = True
            Voce.Descrizione = Trim(rs.Fields("DENOMINAZIONE").Value & " " & rs.Fields("COGNOME").Value & " " & rs.Fields("NOME").Value) &
                If(Voce.Abaco, " (Abaco Enterprise)", If(Voce.Gestionale, " (Mondo Abaco fatturazione)", If(Voce.Parcellazione, " (Mondo Abaco parcellazione)", "")))
            cboAziende.Items.Add(Voce)
            rs.MoveNext()
        End While
        rs.Close()
    End Sub

    Private Sub cboAziende_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboAziende.SelectedIndexChanged
        CodAnaAzienda = CType(cboAziende.SelectedItem, Azienda).Codice
    End Sub

    ''' <summary>Imports the chosen data type for the picked company from the database it came from.</summary>
    Private Sub cmdImporta_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdImporta.Click
        Dim Scelta As Azienda = CType(cboAziende.SelectedItem, Azienda)
        If Scelta Is Nothing Then
            MsgBox("Selezionare un'azienda.", MsgBoxStyle.Exclamation, "Spesometro 2014")
            Exit Sub
        End If
        Dim TipoDati As String = Split(cboTipoDati.Text, " ")(0)
        If Scelta.Abaco Then
            ImportaAbaco(TipoDati)
        ElseIf Scelta.Gestionale Then
            ImportaAbacoGestionale(TipoDati)
        ElseIf Scelta.Parcellazione Then
            ImportaAbacoParcellazione(TipoDati)
        End If
    End Sub

    Private Sub cmdImportaAziende_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdImportaAziende.Click
        Using Importazione As New frmImportAziendaAbaco
            Importazione.ShowDialog(Me)
        End Using
        CaricaAziende()
    End Sub

    ''' <summary>Adds a row to the grid: the check box, then the values from column 1 on.</summary>
    Public Sub AggiungiRiga(ByVal Griglia As Janus.Windows.GridEX.GridEX, ByVal Selezionata As Boolean, ByVal ParamArray Valori() As Object)
        Dim Riga As Janus.Windows.GridEX.GridEXRow = Griglia.AddItem
        Riga.BeginEdit()
        Riga.Cells(0).Value = Selezionata
        For i = 0 To UBound(Valori)
            Riga.Cells(i + 1).Value = Valori(i)
        Next
        Riga.EndEdit()
    End Sub

    ''' <summary>Shows under the grid the number of its rows and the sum of each amount column.</summary>
    Public Sub CalcolaTotali(ByVal Griglia As Janus.Windows.GridEX.GridEX)
        Dim Primo, Ultimo As Integer
        Select Case Griglia.Name
            Case "rptcFA" : Primo = 7 : Ultimo = 16
            Case "rptcSA", "rptcDF" : Primo = 3 : Ultimo = 3
            Case "rptcBL" : Primo = 15 : Ultimo = 25
            Case "rptcFE" : Primo = 10 : Ultimo = 11
            Case "rptcFR" : Primo = 8 : Ultimo = 9
            Case "rptcNE" : Primo = 6 : Ultimo = 7
            Case "rptcNR" : Primo = 4 : Ultimo = 5
            Case "rptcFN" : Primo = 14 : Ultimo = 15
            Case "rptcSE" : Primo = 15 : Ultimo = 16
        End Select
        Dim Totali As String = "Righe: " & Griglia.RowCount
        For Colonna = Primo To Ultimo
            Dim Somma As Double = 0
            For Each Riga As DataGridViewRow In Griglia.Rows
                If IsNumeric(Riga.Cells(Colonna).Value) Then Somma += CDbl(Riga.Cells(Colonna).Value)
            Next
            Totali &= "   " & Griglia.Columns(Colonna).HeaderText & ": " & Somma
        Next
        Griglia.Parent.Controls("lbl" & Mid(Griglia.Name, 5)).Text = Totali
    End Sub

End Class
