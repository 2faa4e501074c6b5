Namespace _Apunte

    '---------------------------------------------------------------------------------------------------
    'Área común de la página: base de datos, usuario conectado, opciones, registro y textos.
    '---------------------------------------------------------------------------------------------------
    Public Class cComunArea
        ''' <summary>
        ''' Read once per instance from the connection string named "BaseDatos"; cSelect_ takes this
        ''' setting to pick its provider factory and open its connection.
        ''' </summary>
        Public BaseDatos As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("BaseDatos")
        Public MiDNI As String

        Public Sub New(ByVal Pagina As Page)
            ' The signed-in user's name becomes MiDNI, which Log prints in brackets on every line
            ' it writes.
            MiDNI = Pagina.User.Identity.Name
        End Sub

        Public Function GetOpcionValue(ByVal Opcion As String) As String
            Return ConfigurationManager.AppSettings(Opcion)
        End Function

        Public Sub Log(ByVal Mensaje As String, ByVal Tipo As String, ByVal Donde As String, ByVal Detalle As String)
            ' Writes to standard error; the "s" format puts a sortable timestamp first, so lines
            ' order by time.
            Console.Error.WriteLine(Now.ToString("s") & " " & Tipo & " [" & MiDNI & "] " & Donde & " " & Mensaje & " " & Detalle)
        End Sub

        'Texto que se muestra para un literal marcado con "¬".
        Public Function GetWord(ByVal Literal As String, ByVal Idioma As Object) As String
            ' Only leading "¬" marks are removed and Idioma is ignored, so "¬Alta" gives "Alta" in
            ' any language.
            Return Literal.TrimStart("¬"c)
        End Function
    End Class

    Public Class cPreferenciasDeUsuario
    End Class

End Namespace
