' STAND-IN: Jet (Microsoft.Jet.OLEDB.4.0) cannot run under Mono. These classes take the place of
' System.Data.OleDb with only the members the program calls, and hand the work to PostgreSQL
' through Npgsql. Each Jet file is the PostgreSQL database named after the file (GestGare.mdb ->
' gestgare); only the Jet dialect the program writes is translated.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Npgsql

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Friend ReadOnly Npg As NpgsqlConnection

        Public Sub New(stringa As String)
            Dim sorgente As String = Regex.Match(stringa, "Data Source=([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value
            Dim database As String = Path.GetFileNameWithoutExtension(sorgente.Replace("\", "/")).ToLowerInvariant()
            Npg = New NpgsqlConnection("Host=localhost;Username=postgres;Pooling=false;Database=" & database)
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return Npg.State
            End Get
        End Property

        Public Sub Open()
            Npg.Open()
        End Sub

        Public Sub Close()
            Npg.Close()
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly Valori As New List(Of Object)

        ' Jet binds parameters by position, whatever their names.
        Public Function AddWithValue(nome As String, valore As Object) As Object
            Valori.Add(valore)
            Return valore
        End Function

        Public Sub Clear()
            Valori.Clear()
        End Sub
    End Class

    Public Class OleDbCommand
        Public Property Connection As OleDbConnection
        Public Property CommandType As CommandType = CommandType.Text
        Public Property CommandText As String
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New()
        End Sub

        Public Sub New(testo As String, connessione As OleDbConnection)
            CommandText = testo
            Connection = connessione
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Return Traduci().ExecuteNonQuery()
        End Function

        ' Jet SQL to PostgreSQL: "text" and #MM/dd/yyyy# literals, TOP n, ? and @name parameters.
        Friend Function Traduci() As NpgsqlCommand
            Dim comando As New NpgsqlCommand With {.Connection = Connection.Npg}
            Dim limite As String = ""
            Dim testo As String = Regex.Replace(CommandText, "^\s*select\s+top\s+(\d+)\s", Function(m)
                                                                                                limite = " LIMIT " & m.Groups(1).Value
                                                                                                Return "select "
                                                                                            End Function, RegexOptions.IgnoreCase)
            Dim numero As Integer = 0
            testo = Regex.Replace(testo, "'[^']*'|""([^""]*)""|#(\d{1,2})/(\d{1,2})/(\d{4})#|\?|@\w+",
                Function(m)
                    If m.Value.StartsWith("'") Then Return m.Value
                    If m.Value.StartsWith("""") Then Return "'" & m.Groups(1).Value.Replace("'", "''") & "'"
                    If m.Value.StartsWith("#") Then Return "'" & m.Groups(4).Value & "-" & m.Groups(2).Value & "-" & m.Groups(3).Value & "'"
                    Dim nome As String = "p" & numero.ToString()
                    Dim valore As Object = If(numero < Parameters.Valori.Count, Parameters.Valori(numero), DBNull.Value)
                    comando.Parameters.Add(New NpgsqlParameter(nome, NpgsqlTypes.NpgsqlDbType.Unknown) With {.Value = If(valore Is Nothing, DBNull.Value, valore.ToString())})
                    numero += 1
                    Return "@" & nome
                End Function)
            comando.CommandText = testo & limite
            Return comando
        End Function
    End Class

    Public Class OleDbDataAdapter
        Public Property SelectCommand As OleDbCommand

        ' Like Jet's adapter: opens a closed connection, fills (or adds to) the named table with
        ' typed columns, and closes the connection again.
        Public Function Fill(dati As DataSet, tabella As String) As Integer
            Using adattatore As New NpgsqlDataAdapter(SelectCommand.Traduci())
                Return adattatore.Fill(dati, tabella)
            End Using
        End Function
    End Class

End Namespace
