' Stand-in for System.Data.OleDb with the Jet provider (not the project's own code), used when the
' library is not built on Windows. It holds only what the library calls and hands the work to
' SQLite through Mono.Data.Sqlite: the connection string's Data Source is the database file,
' the SQL runs as given with its ? parameters bound in order, and Access's CBool is registered.
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Private ReadOnly sDataSource As String = ""
        Friend Sqlite As SqliteConnection
        Friend ReadOnly Readers As New Collections.Generic.List(Of OleDbDataReader)

        Shared Sub New()
            SqliteFunction.RegisterFunction(GetType(CBoolFunction))
        End Sub

        Public Sub New(ByVal connectionString As String)
            For Each sPart As String In connectionString.Split(";"c)
                Dim iPos As Integer = sPart.IndexOf("="c)
                If iPos > 0 AndAlso String.Equals(sPart.Substring(0, iPos).Trim(), "Data Source", StringComparison.OrdinalIgnoreCase) Then
                    sDataSource = sPart.Substring(iPos + 1).Trim().Replace("\"c, "/"c)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Opens the database file; a file that does not exist, or a connection that is already
        ''' open, fails, as with Jet.
        ''' </summary>
        Public Sub Open()
            If Sqlite IsNot Nothing Then
                Throw New InvalidOperationException("The connection was not closed. The connection's current state is open.")
            End If
            If Not IO.File.Exists(sDataSource) Then
                Throw New IO.FileNotFoundException("Could not find file '" & sDataSource & "'.", sDataSource)
            End If
            Sqlite = New SqliteConnection("Data Source=" & sDataSource)
            Sqlite.Open()
        End Sub

        ''' <summary>Closes the readers still open on it, then the database.</summary>
        Public Sub Close()
            For Each Reader As OleDbDataReader In Readers.ToArray()
                Reader.Close()
            Next
            If Sqlite IsNot Nothing Then Sqlite.Close()
            Sqlite = Nothing
        End Sub
    End Class

    Public Class OleDbCommand
        Private ReadOnly Connection As OleDbConnection
        Private ReadOnly sSql As String
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New(ByVal sql As String, ByVal connection As OleDbConnection)
            sSql = sql
            Me.Connection = connection
        End Sub

        Public Function ExecuteReader() As OleDbDataReader
            Dim Command As SqliteCommand = Connection.Sqlite.CreateCommand()
            Command.CommandText = sSql
            For Each Value As Object In Parameters.Values
                Command.Parameters.Add(New SqliteParameter() With {.Value = Value})
            Next
            Return New OleDbDataReader(Command.ExecuteReader(), Connection)
        End Function
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly Values As New Collections.Generic.List(Of Object)

        Public Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
            Values.Add(value)
        End Sub
    End Class

    Public Class OleDbDataReader
        Private ReadOnly Reader As SqliteDataReader
        Private ReadOnly Connection As OleDbConnection

        Friend Sub New(ByVal reader As SqliteDataReader, ByVal connection As OleDbConnection)
            Me.Reader = reader
            Me.Connection = connection
            connection.Readers.Add(Me)
        End Sub

        Public Function Read() As Boolean
            Return Reader.Read()
        End Function

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return Reader.Item(name)
            End Get
        End Property

        Public Sub Close()
            Reader.Close()
            Connection.Readers.Remove(Me)
        End Sub
    End Class

    ''' <summary>Access's CBool: true for any value other than 0.</summary>
    <SqliteFunction(Name:="CBool", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class CBoolFunction
        Inherits SqliteFunction

        Public Overrides Function Invoke(ByVal args() As Object) As Object
            If IsDBNull(args(0)) Then Return DBNull.Value
            Return If(Convert.ToDouble(args(0)) <> 0, 1L, 0L)
        End Function
    End Class

End Namespace
