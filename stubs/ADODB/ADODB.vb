' Stand-in for ADODB (ActiveX Data Objects), the COM library through which Spesometro2014 reads
' Access databases. There is no COM nor Jet here: the databases are SQLite files, named by
' "Data Source=" in the connection string, and the work is handed on to Mono.Data.Sqlite. Only
' the members the program calls are here. The Access SQL it writes is turned into SQLite's:
' "SELECT TOP n ..." reads the first n rows and YEAR(date) gives the year as a number.
Namespace ADODB

    Public Enum CursorTypeEnum
        adOpenKeyset = 1
        adOpenDynamic = 2
    End Enum

    Public Enum LockTypeEnum
        adLockReadOnly = 1
        adLockOptimistic = 3
    End Enum

    Public Class Connection
        Public Property ConnectionString As String = ""
        Public Property CommandTimeout As Integer = 30
        Friend Sqlite As SqliteConnection

        ''' <summary>Opens the file of "Data Source="; a file that does not exist fails, as with Jet.</summary>
        Public Sub Open(Optional ByVal ConnectionString As String = "")
            If ConnectionString <> "" Then Me.ConnectionString = ConnectionString
            Dim File As String = Regex.Match(Me.ConnectionString, "Data Source\s*=\s*([^;]+)", RegexOptions.IgnoreCase).Groups(1).Value.Trim()
            If File = "" OrElse Not IO.File.Exists(File) Then
                Throw New IO.FileNotFoundException("Impossibile trovare il file '" & File & "'.", File)
            End If
            ' Opening a connection that is already open closes it and reopens on the new file
            ' here, where ADO refuses to open an object that is already open.
            Close()
            Sqlite = New SqliteConnection("Data Source=" & File & ";Version=3")
            Sqlite.Open()
        End Sub

        Public Sub Close()
            ' Closing a connection that is not open does nothing here, unlike ADO, which raises an
            ' error for an operation on a closed object.
            If Sqlite IsNot Nothing Then Sqlite.Close()
            Sqlite = Nothing
        End Sub

        Public Sub Execute(ByVal CommandText As String)
            Using Comando As SqliteCommand = NuovoComando(CommandText)
                Comando.ExecuteNonQuery()
            End Using
        End Sub

        Friend Function NuovoComando(ByVal CommandText As String) As SqliteCommand
            If Sqlite Is Nothing Then Throw New InvalidOperationException("Operazione non consentita se l'oggetto è chiuso.")
            Dim Comando As New SqliteCommand(SqlDiSqlite(CommandText), Sqlite)
            Comando.CommandTimeout = CommandTimeout
            Return Comando
        End Function

        Private Shared Function SqlDiSqlite(ByVal Sql As String) As String
            Dim Top As Match = Regex.Match(Sql, "^\s*SELECT\s+TOP\s+(\d+)\s+(.*?)\s*;?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Top.Success Then Sql = "SELECT " & Top.Groups(2).Value & " LIMIT " & Top.Groups(1).Value
            Return Regex.Replace(Sql, "\bYEAR\s*\(([^()]*)\)", "CAST(strftime('%Y', $1) AS INTEGER)", RegexOptions.IgnoreCase)
        End Function
    End Class

    Public Class Recordset
        Private ReadOnly Colonne As New List(Of Field)
        Private ReadOnly Righe As New List(Of Object())
        Private Posizione As Integer
        Private Originale As Object()
        Private NuovaRiga As Boolean
        Private Tabella As String
        Private Connessione As Connection

        ''' <summary>Reads every row of Source: a SELECT, or a table name with or without brackets.</summary>
        Public Sub Open(ByVal Source As String, ByVal ActiveConnection As Connection, Optional ByVal CursorType As CursorTypeEnum = CursorTypeEnum.adOpenKeyset, Optional ByVal LockType As LockTypeEnum = LockTypeEnum.adLockReadOnly)
            ' CursorType and LockType are ignored here, so a recordset opened adLockReadOnly still
            ' takes new field values and writes them on Update, unlike ADO, which refuses changes
            ' under a read-only lock.
            If Connessione IsNot Nothing Then Close()
            If Not Regex.IsMatch(Source, "^\s*SELECT\s", RegexOptions.IgnoreCase) Then
                Source = "SELECT * FROM [" & Source.Trim().Trim("["c, "]"c) & "]"
            End If
            Tabella = Regex.Match(Source, "\bFROM\s+\[?(\w+)", RegexOptions.IgnoreCase).Groups(1).Value
            Using Comando As SqliteCommand = ActiveConnection.NuovoComando(Source), Lettore As SqliteDataReader = Comando.ExecuteReader()
                Dim Schema As DataTable = Lettore.GetSchemaTable()
                For i = 0 To Lettore.FieldCount - 1
                    Colonne.Add(New Field(Me, i, Lettore.GetName(i), CInt(Schema.Rows(i)("ColumnSize"))))
                Next
                While Lettore.Read()
                    Dim Valori(Lettore.FieldCount - 1) As Object
                    For i = 0 To Lettore.FieldCount - 1
                        Valori(i) = Lettore.GetValue(i)
                    Next
                    Righe.Add(Valori)
                End While
            End Using
            Connessione = ActiveConnection
        End Sub

        ''' <summary>Closes the recordset; closing one that is not open fails, as in ADO.</summary>
        Public Sub Close()
            If Connessione Is Nothing Then Throw New InvalidOperationException("Operazione non consentita se l'oggetto è chiuso.")
            Connessione = Nothing
            Colonne.Clear()
            Righe.Clear()
            Posizione = 0
            Originale = Nothing
            NuovaRiga = False
        End Sub

        Public ReadOnly Property EOF As Boolean
            Get
                Return Posizione >= Righe.Count
            End Get
        End Property

        Public ReadOnly Property RecordCount As Integer
            Get
                Return Righe.Count
            End Get
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(Colonne)
            End Get
        End Property

        Public Sub MoveFirst()
            Posizione = 0
        End Sub

        Public Sub MoveLast()
            ' On an empty recordset this just leaves EOF True, whereas ADO raises an error for
            ' MoveFirst or MoveLast when both BOF and EOF are True.
            Posizione = Math.Max(Righe.Count - 1, 0)
        End Sub

        Public Sub MoveNext()
            ' Moving past the end only raises the position here, while ADO raises an error when
            ' MoveNext is called with EOF already True.
            Posizione += 1
        End Sub

        ''' <summary>Adds an empty row and makes it the current one; Update writes it.</summary>
        Public Sub AddNew()
            Dim Valori(Colonne.Count - 1) As Object
            For i = 0 To Valori.Length - 1
                Valori(i) = DBNull.Value
            Next
            Righe.Add(Valori)
            Posizione = Righe.Count - 1
            ' Edits pending on the previous row are dropped here, not written, whereas ADO saves
            ' pending changes to the current record before it adds a new one.
            Originale = Nothing
            NuovaRiga = True
        End Sub

        ''' <summary>
        ''' Writes the current row: a new one is inserted, a row that was read is written back over
        ''' the first row of the table that still holds the values it was read with.
        ''' </summary>
        Public Sub Update()
            Dim Valori As Object() = Righe(Posizione)
            Using Comando As SqliteCommand = Connessione.NuovoComando("")
                Dim Nomi As New List(Of String)
                Dim Segnaposti As New List(Of String)
                For i = 0 To Colonne.Count - 1
                    If Not (NuovaRiga AndAlso IsDBNull(Valori(i))) Then
                        Nomi.Add("[" & Colonne(i).Name & "]")
                        Segnaposti.Add("@v" & i)
                        Comando.Parameters.AddWithValue("@v" & i, Valori(i))
                    End If
                Next
                If NuovaRiga Then
                    Comando.CommandText = "INSERT INTO [" & Tabella & "] (" & String.Join(", ", Nomi) & ") VALUES (" & String.Join(", ", Segnaposti) & ")"
                ElseIf Originale IsNot Nothing Then
                    Dim Condizioni As New List(Of String)
                    For i = 0 To Colonne.Count - 1
                        Comando.Parameters.AddWithValue("@o" & i, Originale(i))
                        Condizioni.Add("[" & Colonne(i).Name & "] IS @o" & i)
                    Next
                    Comando.CommandText = "UPDATE [" & Tabella & "] SET " & String.Join(", ", Nomi.Select(Function(n, i) n & " = " & Segnaposti(i))) &
                        " WHERE rowid = (SELECT rowid FROM [" & Tabella & "] WHERE " & String.Join(" AND ", Condizioni) & " LIMIT 1)"
                Else
                    Return
                End If
                Comando.ExecuteNonQuery()
            End Using
            NuovaRiga = False
            Originale = Nothing
        End Sub

        Friend Function Valore(ByVal Indice As Integer) As Object
            If EOF Then Throw New InvalidOperationException("BOF o EOF è True oppure il record corrente è stato eliminato.")
            Return Righe(Posizione)(Indice)
        End Function

        Friend Sub ImpostaValore(ByVal Indice As Integer, ByVal Nuovo As Object)
            If EOF Then Throw New InvalidOperationException("BOF o EOF è True oppure il record corrente è stato eliminato.")
            If Originale Is Nothing AndAlso Not NuovaRiga Then Originale = CType(Righe(Posizione).Clone(), Object())
            Righe(Posizione)(Indice) = If(Nuovo, DBNull.Value)
        End Sub
    End Class

    Public Class RecordsetClass
        Inherits Recordset
    End Class

    Public Class Fields
        Implements IEnumerable

        Private ReadOnly Elenco As List(Of Field)

        Friend Sub New(ByVal Campi As List(Of Field))
            Elenco = Campi
        End Sub

        ''' <summary>The field by name, without regard to case as in Access.</summary>
        Default Public ReadOnly Property Item(ByVal Nome As String) As Field
            Get
                Dim Trovato As Field = Elenco.Find(Function(f) String.Equals(f.Name, Nome, StringComparison.OrdinalIgnoreCase))
                If Trovato Is Nothing Then Throw New ArgumentException("Impossibile trovare l'elemento '" & Nome & "' nell'insieme.")
                Return Trovato
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Elenco.GetEnumerator()
        End Function
    End Class

    Public Class Field
        Private ReadOnly Insieme As Recordset
        Private ReadOnly Indice As Integer

        Friend Sub New(ByVal Recordset As Recordset, ByVal Posizione As Integer, ByVal Nome As String, ByVal Dimensione As Integer)
            Insieme = Recordset
            Indice = Posizione
            Name = Nome
            DefinedSize = Dimensione
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property DefinedSize As Integer

        Public Property Value As Object
            Get
                Return Insieme.Valore(Indice)
            End Get
            Set(ByVal Nuovo As Object)
                Insieme.ImpostaValore(Indice, Nuovo)
            End Set
        End Property
    End Class

End Namespace
