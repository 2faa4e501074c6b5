' The page's jobs, through the site that ./start runs.
Public Class PaginaTests
    Const Autorizado As String = "11111111"
    Const NoAutorizado As String = "22222222"

    <Fact>
    Public Sub UnUsuarioAutorizadoVeElFormularioDeAlta()
        Dim Navegador As New Navegador(Autorizado)
        Navegador.Abrir("accion=alta&tipo=3&tipoacceso=1")
        Assert.Equal("", Navegador.Resultado())
        Assert.Equal("", Navegador.Valor("nombreUsuario"))
        Assert.Contains("Alta como Usuario Interno", Navegador.Html)
    End Sub

    <Fact>
    Public Sub UnUsuarioNoAutorizadoNoVeElFormulario()
        Dim Navegador As New Navegador(NoAutorizado)
        Navegador.Abrir("accion=alta&tipo=3&tipoacceso=1")
        Assert.Equal("Error. No está autorizado a realizar esta operación", Navegador.Resultado())
        Assert.Null(Navegador.Valor("nombreUsuario"))
    End Sub

    <Fact>
    Public Sub SinTipoDeAccesoDaSuError()
        Dim Navegador As New Navegador(Autorizado)
        Navegador.Abrir("accion=alta&tipo=3")
        Assert.Equal("Error. Falta el tipo de acceso", Navegador.Resultado())
    End Sub

    <Fact>
    Public Sub SeleccionarUsuarioAbreLaListaDeDira()
        Dim Navegador As New Navegador(Autorizado)
        Navegador.Abrir("accion=alta&tipo=3&tipoacceso=1")
        Assert.Matches("id=""ButtonSeleccionarUsuario""[^>]*onclick=""window.open\('http://127.0.0.1:8091/usuarios '", Navegador.Html)
        Navegador.Abrir("accion=alta&tipoacceso=1")
        Assert.Equal("Error. No se ha especificado el tipo de usuario", Navegador.Resultado())
    End Sub

    <Fact>
    Public Sub LaBajaMuestraElUsuarioDelContrato()
        Dim Navegador As New Navegador(Autorizado)
        Navegador.Abrir("accion=baja&tipo=3&tipoacceso=1&user=1")
        Assert.Equal("jgarcia", Navegador.Valor("nombreUsuario"))
        Assert.Equal("Juana García López", Navegador.Valor("descripcionUsuario"))
        Navegador.Abrir("accion=baja&tipo=3&tipoacceso=1&user=99")
        Assert.Equal("Error. El usuario no existe", Navegador.Resultado())
        Assert.Matches("id=""ButtonBorrar""[^>]*display:none", Navegador.Html)
    End Sub
End Class
