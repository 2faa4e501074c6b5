' Stand-in for SQL Server, for this machine only (no SQL Server can be had here): an ADO.NET provider
' that runs the page's statements, as the page writes them, on tables held in memory for the host's run
' and loaded from the XML file that the connection string's Data Source names. Any other text fails.
Namespace Stubs

    Public Class SqlServerFactory
        Inherits DbProviderFactory
        Public Shared ReadOnly Instance As New SqlServerFactory

        Public Overrides Function CreateConnection() As DbConnection
            Return New SqlServerConnection
        End Function
    End Class

    Public Class SqlServerException
        Inherits DbException
        Public Sub New(ByVal Mensaje As String)
            MyBase.New(Mensaje)
        End Sub
    End Class

    Public Class SqlServerConnection
        Inherits DbConnection
        ''' <summary>
        ''' Shared by every connection and loaded only on the first Open. Later connection strings
        ''' are never read, and rows added through one connection are seen by all. With
        ''' SqlConnection, each connection uses its own string.
        ''' </summary>
        Private Shared Tablas As DataSet
        Private Shared UltimoContrato As Long
        Private Estado As ConnectionState = ConnectionState.Closed

        Public Overrides Property ConnectionString As String
        Public Overrides ReadOnly Property Database As String = ""
        Public Overrides ReadOnly Property DataSource As String = ""
        Public Overrides ReadOnly Property ServerVersion As String = ""
        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return Estado
            End Get
        End Property

        Public Overrides Sub Open()
            SyncLock GetType(SqlServerConnection)
                If Tablas Is Nothing Then
                    Dim Cadena As New DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
                    Tablas = New DataSet
                    Tablas.ReadXml(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Cadena("Data Source")))
                    For Each Fila As DataRow In Tablas.Tables("USUARIOS").Rows
                        UltimoContrato = Math.Max(UltimoContrato, CLng(Fila("CONTRATO")))
                    Next
                End If
            End SyncLock
            Estado = ConnectionState.Open
        End Sub

        Public Overrides Sub Close()
            Estado = ConnectionState.Closed
        End Sub

        Public Overrides Sub ChangeDatabase(ByVal databaseName As String)
            ' Throws in this stub, unlike SqlConnection.ChangeDatabase, which switches the
            ' database.
            Throw New NotSupportedException
        End Sub

        Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As IsolationLevel) As DbTransaction
            ' Throws in this stub, unlike SqlConnection.BeginTransaction, which starts a
            ' transaction.
            Throw New NotSupportedException
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New SqlServerCommand With {.Connection = Me}
        End Function

        ' Runs one statement and returns its result set (an empty one for a procedure that returns none).
        Friend Function Ejecutar(ByVal Sql As String) As DataTable
            ' Only the five statement shapes below are run; any other text throws, whereas SQL
            ' Server accepts any valid T-SQL.
            Dim Texto As String = Regex.Replace(Sql.Trim, "\s+", " ")
            Dim Resultado As New DataTable
            Dim m As Match
            SyncLock Tablas
                m = Regex.Match(Texto, "^DECLARE @EXIT AS INT EXEC PC_PRERUSUARIOSAUTORIZADO (\d+|[A-Z_]\w*),(\d+), @EXIT OUTPUT; SELECT @EXIT$", RegexOptions.IgnoreCase)
                If m.Success Then
                    Resultado.Columns.Add("", GetType(Integer))
                    Resultado.Rows.Add(IIf(Tablas.Tables("AUTORIZADOS").Select("DNI='" & m.Groups(1).Value & "' AND TIPO='" & CInt(m.Groups(2).Value) & "'").Length > 0, 1, 0))
                    Return Resultado
                End If
                m = Regex.Match(Texto, "^SELECT NOMBRE FROM TIPOSDEUSUARIO WHERE ID=(-?\d+)$", RegexOptions.IgnoreCase)
                If m.Success Then
                    Resultado.Columns.Add("NOMBRE")
                    For Each Fila As DataRow In Tablas.Tables("TIPOSDEUSUARIO").Select("ID='" & CLng(m.Groups(1).Value) & "'")
                        Resultado.Rows.Add(Fila("NOMBRE"))
                    Next
                    Return Resultado
                End If
                m = Regex.Match(Texto, "^SELECT ALIAS, LTRIM\(ISNULL\(NOMBRE,''\) \+ ' ' \+ ISNULL\(APELLIDOS,''\)\) AS NOMBRE FROM VIEW_MASTER WHERE CONTRATO=(-?\d+)$", RegexOptions.IgnoreCase)
                If m.Success Then
                    Resultado.Columns.Add("ALIAS")
                    Resultado.Columns.Add("NOMBRE")
                    For Each Fila As DataRow In Tablas.Tables("USUARIOS").Select("CONTRATO='" & CLng(m.Groups(1).Value) & "'")
                        Resultado.Rows.Add(Fila("ALIAS"), (Fila("NOMBRE").ToString & " " & Fila("APELLIDOS").ToString).TrimStart(" "c))
                    Next
                    Return Resultado
                End If
                m = Regex.Match(Texto, "^DECLARE @EXIT AS INT EXEC PC_PRERUSUARIOSALTA '((?:[^']|'')*)','((?:[^']|'')*)',(\d+),([01])$", RegexOptions.IgnoreCase)
                If m.Success Then
                    If Tablas.Tables("USUARIOS").Select("ALIAS='" & m.Groups(2).Value & "' AND TIPO='" & CInt(m.Groups(3).Value) & "'").Length > 0 Then
                        Throw New SqlServerException("El usuario ya está dado de alta")
                    End If
                    Dim Nueva As DataRow = Tablas.Tables("USUARIOS").NewRow()
                    UltimoContrato += 1
                    Nueva("CONTRATO") = UltimoContrato
                    Nueva("NOMBRE") = m.Groups(1).Value.Replace("''", "'")
                    Nueva("ALIAS") = m.Groups(2).Value.Replace("''", "'")
                    Nueva("TIPO") = CInt(m.Groups(3).Value)
                    Nueva("EXTERNO") = m.Groups(4).Value
                    Tablas.Tables("USUARIOS").Rows.Add(Nueva)
                    Return Resultado
                End If
                m = Regex.Match(Texto, "^DECLARE @EXIT AS INT EXEC PC_PRERUSUARIOSBAJA (-?\d+),(\d+)$", RegexOptions.IgnoreCase)
                If m.Success Then
                    For Each Fila As DataRow In Tablas.Tables("USUARIOS").Select("CONTRATO='" & CLng(m.Groups(1).Value) & "' AND TIPO='" & CInt(m.Groups(2).Value) & "'")
                        Tablas.Tables("USUARIOS").Rows.Remove(Fila)
                    Next
                    Return Resultado
                End If
            End SyncLock
            Throw New SqlServerException("Incorrect syntax near '" & Texto & "'.")
        End Function
    End Class

    Public Class SqlServerCommand
        Inherits DbCommand

        Public Overrides Property CommandText As String
        Public Overrides Property CommandTimeout As Integer
        Public Overrides Property CommandType As CommandType
        Public Overrides Property DesignTimeVisible As Boolean
        Public Overrides Property UpdatedRowSource As UpdateRowSource
        Protected Overrides Property DbConnection As DbConnection
        Protected Overrides Property DbTransaction As DbTransaction
        ''' <summary>
        ''' Nothing in this stub, so commands take no parameters, unlike SqlCommand.Parameters.
        ''' </summary>
        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection = Nothing

        Protected Overrides Function ExecuteDbDataReader(ByVal behavior As CommandBehavior) As DbDataReader
            Return CType(DbConnection, SqlServerConnection).Ejecutar(CommandText).CreateDataReader()
        End Function

        ''' <summary>
        ''' ExecuteNonQuery and ExecuteScalar throw in this stub; SqlCommand runs the statement for
        ''' both.
        ''' </summary>
        Public Overrides Function ExecuteNonQuery() As Integer
            Throw New NotSupportedException
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Throw New NotSupportedException
        End Function

        Protected Overrides Function CreateDbParameter() As DbParameter
            Throw New NotSupportedException
        End Function

        Public Overrides Sub Prepare()
        End Sub

        Public Overrides Sub Cancel()
        End Sub
    End Class

End Namespace
