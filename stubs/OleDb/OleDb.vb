' Stand-in of the Access engine (ACE OLE DB) for Mono, where System.Data.OleDb is not implemented.
' The System.Data.OleDb types and members that NetServer calls, over Mono.Data.Sqlite on the file that
' "Data Source" names. Parameters bind to "?" by position, as OleDb's do; their names are not used.
Imports Mono.Data.Sqlite

Namespace System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable
        Friend ReadOnly Connessione As SqliteConnection

        Public Sub New(ByVal connectionString As String)
            Dim sFile As String = ""
            For Each sParte As String In Split(connectionString, ";")
                If LCase(Trim(Split(sParte, "=")(0))) = "data source" Then sFile = Trim(Mid(sParte, InStr(sParte, "=") + 1))
            Next
            ' Only Data Source is kept, and Provider and every other key are ignored. Real OleDb
            ' loads the provider the string names, and here the SQL runs in SQLite's dialect
            ' instead of Access's.
            Connessione = New SqliteConnection("Data Source=" & sFile)
        End Sub

        Public Sub Open()
            Connessione.Open()
        End Sub

        Public Sub Close()
            Connessione.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Connessione.Dispose()
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable
        Private ReadOnly oComando As SqliteCommand
        Public ReadOnly Property Parameters As OleDbParameterCollection

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            oComando = New SqliteCommand(cmdText, connection.Connessione)
            Parameters = New OleDbParameterCollection(oComando)
        End Sub

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(oComando.ExecuteReader())
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return oComando.ExecuteNonQuery()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            oComando.Dispose()
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Private ReadOnly oComando As SqliteCommand

        Friend Sub New(ByVal comando As SqliteCommand)
            oComando = comando
        End Sub

        ' un parametro senza nome: si lega al prossimo "?"
        Public Function AddWithValue(ByVal parameterName As String, ByVal value As Object) As Object
            Dim oParametro As New SqliteParameter() With {.Value = value}
            oComando.Parameters.Add(oParametro)
            Return oParametro
        End Function
    End Class

    Public Class OleDbDataReader
        Private ReadOnly oLettore As SqliteDataReader

        Friend Sub New(ByVal lettore As SqliteDataReader)
            oLettore = lettore
        End Sub

        Public ReadOnly Property HasRows As Boolean
            Get
                Return oLettore.HasRows
            End Get
        End Property

        Public Function Read() As Boolean
            Return oLettore.Read()
        End Function

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return oLettore(name)
            End Get
        End Property
    End Class
End Namespace
