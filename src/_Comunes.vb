Namespace _Comunes

    '---------------------------------------------------------------------------------------------------
    'Ejecuta una sentencia SQL sobre la base de datos y lee la primera fila de lo que devuelve.
    '---------------------------------------------------------------------------------------------------
    Public Class cSelect_
        ''' <summary>
        ''' The connection and reader stay open after the constructor returns; the caller must call
        ''' Close once it has finished reading fields.
        ''' </summary>
        Protected Conexion As DbConnection
        Protected Lector As DbDataReader
        Public EOF As Boolean

        ''' <summary>
        ''' Opens a connection through the provider named in the settings and runs Sql exactly as
        ''' given, with no parameters, then moves to the first row.
        ''' </summary>
        Public Sub New(ByVal BaseDatos As ConnectionStringSettings, ByVal Sql As String)
            Conexion = DbProviderFactories.GetFactory(BaseDatos.ProviderName).CreateConnection()
            Conexion.ConnectionString = BaseDatos.ConnectionString
            Conexion.Open()
            Dim Comando As DbCommand = Conexion.CreateCommand()
            Comando.CommandText = Sql
            Lector = Comando.ExecuteReader()
            ' EOF is True when the statement returns no rows, and Campo should only be read while
            ' EOF is False.
            EOF = Not Lector.Read()
        End Sub

        Public Function Campo(ByVal Indice As Object) As Object
            ' Indice may be a column name or an ordinal, because DbDataReader's indexer accepts
            ' both.
            Return Lector(Indice)
        End Function

        Public Sub Close()
            ' The reader is closed before its connection, which it depends on.
            Lector.Close()
            Conexion.Close()
        End Sub
    End Class

    Public Class cUtilCadena
        Public Shared Function IsNull(ByVal Valor As Object) As Boolean
            ' Nothing, DBNull and whitespace-only text all count as null, so "  " gives True while
            ' "0" gives False.
            Return Valor Is Nothing OrElse IsDBNull(Valor) OrElse Valor.ToString.Trim = ""
        End Function
    End Class

    Public Class cUtilMisc
        '---------------------------------------------------------------------------------------------------
        'Crea el área común de la página y devuelve las preferencias del usuario.
        '---------------------------------------------------------------------------------------------------
        Public Shared Function PrepararPagina_(ByVal Pagina As Page, ByRef Preferencias As _Apunte.cPreferenciasDeUsuario, ByVal ParamArray Opciones() As Object) As _Apunte.cComunArea
            ' Opciones is ignored, and Preferencias always receives a new, empty object.
            Preferencias = New _Apunte.cPreferenciasDeUsuario
            Return New _Apunte.cComunArea(Pagina)
        End Function

        '---------------------------------------------------------------------------------------------------
        'Registra el mensaje y lo muestra en un alert al cargar el body de la página.
        '---------------------------------------------------------------------------------------------------
        Public Shared Sub LogErrorYAlert(ByVal Origen As Object, ByVal Mensaje As String, ByVal Com As _Apunte.cComunArea, ByVal Donde As String, ByVal Pagina As Page, ByVal IdBody As String)
            ' With no Com the message is not logged, but the alert is still attached.
            If Not Com Is Nothing Then Com.Log(Mensaje, "ERROR", Donde, "")
            Dim Body As HtmlControls.HtmlControl = Pagina.FindControl(IdBody)
            ' If the page has no control with that id, the message is only logged.
            If Body Is Nothing Then Exit Sub
            ' Appends instead of replacing, so two errors in one request give two alerts in order.
            ' JavaScriptStringEncode escapes quotes, so a message such as "it's" does not end the
            ' alert's string early.
            Body.Attributes("onload") &= "alert('" & HttpUtility.JavaScriptStringEncode(Mensaje) & "');"
        End Sub

        'La ThreadAbortException de un Response.Redirect no es un error.
        Public Shared Sub LogExcepcionYAlert(ByVal Origen As Object, ByVal Excepcion As Exception, ByVal Com As _Apunte.cComunArea, ByVal Donde As String, ByVal Pagina As Page, ByVal IdBody As String)
            ' Response.Redirect ends the request by aborting the thread, so that exception is
            ' neither logged nor shown.
            If TypeOf Excepcion Is Threading.ThreadAbortException Then Exit Sub
            ' For example, Donde "Cargar" with the message "x" is shown as "Cargar: x".
            LogErrorYAlert(Origen, Donde & ": " & Excepcion.Message, Com, Donde, Pagina, IdBody)
        End Sub
    End Class

End Namespace
