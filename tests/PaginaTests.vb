' The page's jobs, through the site that ./start runs.
Public Class PaginaTests
    ''' <summary>
    ''' The tests expect the site's data to authorize this DNI for tipo 3 with tipoacceso 1 and to
    ''' refuse NoAutorizado there. NoAutorizado can still add tipo 7 users with tipoacceso 2.
    ''' </summary>
    Const Autorizado As String = "11111111"
    Const NoAutorizado As String = "22222222"

    <Fact>
    Public Sub UnUsuarioAutorizadoVeElFormularioDeAlta()
        Dim Navegador As New Navegador(Autorizado)
        Navegador.Abrir("accion=alta&tipo=3&tipoacceso=1")
        ' An empty result paragraph and an empty name field mean the form loaded without error.
        Assert.Equal("", Navegador.Resultado())
        Assert.Equal("", Navegador.Valor("nombreUsuario"))
        Assert.Contains(">Gestor Alta como Usuario Interno<", Navegador.Html)
    End Sub

    <Fact>
    Public Sub UnUsuarioNoAutorizadoNoVeElFormulario()
        Dim Navegador As New Navegador(NoAutorizado)
        Navegador.Abrir("accion=alta&tipo=3&tipoacceso=1")
        ' When the user is refused, the name input is not rendered at all, so Valor gives Nothing
        ' rather than "".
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
        ' The button opens the directory's user list on port 8091, and the regex requires the
        ' space the page writes before the closing quote.
        Assert.Matches("id=""ButtonSeleccionarUsuario""[^>]*onclick=""window.open\('http://127.0.0.1:8091/usuarios '", Navegador.Html)
        ' Dropping tipo while keeping tipoacceso gives the missing user type error.
        Navegador.Abrir("accion=alta&tipoacceso=1")
        Assert.Equal("Error. No se ha especificado el tipo de usuario", Navegador.Resultado())
    End Sub

    <Fact>
    Public Sub LaBajaMuestraElUsuarioDelContrato()
        Dim Navegador As New Navegador(Autorizado)
        Navegador.Abrir("accion=baja&tipo=3&tipoacceso=1&user=1")
        ' The site's data must hold contract 1 with alias jgarcia, and the name is shown as
        ' NOMBRE, a space, then APELLIDOS.
        Assert.Equal("jgarcia", Navegador.Valor("nombreUsuario"))
        Assert.Equal("Juana García López", Navegador.Valor("descripcionUsuario"))
        Navegador.Abrir("accion=baja&tipo=3&tipoacceso=1&user=99")
        Assert.Equal("Error. El usuario no existe", Navegador.Resultado())
        ' For a contract that does not exist, the delete button is hidden with display:none.
        Assert.Matches("id=""ButtonBorrar""[^>]*display:none", Navegador.Html)
    End Sub

    <Fact>
    Public Sub AltaDeUnUsuarioInterno()
        Dim Navegador As New Navegador(Autorizado)
        Navegador.Abrir("accion=alta&tipo=3&tipoacceso=1")
        Navegador.Pulsar("ButtonAceptar", "nombreUsuario=mlopez", "descripcionUsuario=María López Gil")
        ' A successful alta redirects to the same query plus "&estado=altaok", and Navegador
        ' follows the 302 to reach it.
        Assert.EndsWith("&estado=altaok", Navegador.Url)
        Assert.Equal("El usuario se ha dado de alta en el sistema", Navegador.Resultado())
        Assert.Equal("1", Dira("int/esta?usuario=mlopez"))
        Navegador.Abrir("accion=baja&tipo=3&tipoacceso=1&user=" & Contrato(Navegador, "mlopez"))
        ' Alta stores the whole description as NOMBRE and no APELLIDOS, so the shown name ends
        ' with a space; Trim removes it.
        Assert.Equal("María López Gil", Navegador.Valor("descripcionUsuario").Trim())
        Navegador.Abrir("accion=alta&tipo=3&tipoacceso=1")
        Navegador.Pulsar("ButtonAceptar", "nombreUsuario=mlopez", "descripcionUsuario=María López Gil")
        ' A second alta with the same code and type fails with the database's message and does not
        ' redirect.
        Assert.Equal("El usuario ya está dado de alta", Navegador.Resultado())
        Assert.DoesNotContain("estado=altaok", Navegador.Url)
        Navegador.Abrir("accion=alta&tipo=3&tipoacceso=1")
        ' "&" in the code checks that it is URL-encoded on the way to the directory; %26 then asks
        ' about the same code.
        Navegador.Pulsar("ButtonAceptar", "nombreUsuario=i&d.jruiz", "descripcionUsuario=Javier Ruiz Sanz")
        Assert.EndsWith("&estado=altaok", Navegador.Url)
        Assert.Equal("1", Dira("int/esta?usuario=i%26d.jruiz"))
    End Sub

    <Fact>
    Public Sub AltaSinDatosDeUsuario()
        Dim Navegador As New Navegador(Autorizado)
        Navegador.Abrir("accion=alta&tipo=3&tipoacceso=1")
        Navegador.Pulsar("ButtonAceptar", "nombreUsuario=", "descripcionUsuario=")
        ' Empty fields are caught before any call is made, and the message becomes a body onload
        ' alert.
        Assert.Contains("onload=""alert('Faltan datos de usuario');""", Navegador.Html)
        Assert.DoesNotContain("estado=altaok", Navegador.Url)
    End Sub

    <Fact>
    Public Sub UnErrorDeDiraSeMuestra()
        Dim Navegador As New Navegador(Autorizado)
        Navegador.Abrir("accion=alta&tipo=3&tipoacceso=1")
        Navegador.Pulsar("ButtonAceptar", "nombreUsuario=nadie", "descripcionUsuario=Nadie")
        ' "nadie" is not a user of the directory, so alta answers "4" and the page shows that code
        ' in brackets.
        Assert.Equal("Ha ocurrido un error al grabar/borrar/recuperar usuarios del directorio activo. [4]", Navegador.Resultado())
        Assert.DoesNotContain("estado=altaok", Navegador.Url)
    End Sub

    <Fact>
    Public Sub AltaDeUnUsuarioExterno()
        Dim Navegador As New Navegador(NoAutorizado)
        Navegador.Abrir("accion=alta&tipo=7&tipoacceso=2")
        Navegador.Pulsar("ButtonAceptar", "nombreUsuario=acme01", "descripcionUsuario=ext.acme01")
        Assert.EndsWith("&estado=altaok", Navegador.Url)
        ' The ext group is checked for ext.acme01, which is the value typed as the description.
        Assert.Equal("1", Dira("ext/esta?usuario=ext.acme01"))
        Navegador.Abrir("accion=alta&tipo=7&tipoacceso=2")
        Navegador.Pulsar("ButtonAceptar", "nombreUsuario=x", "descripcionUsuario=nadie")
        Assert.Equal("Ha ocurrido un error al grabar/borrar/recuperar usuarios del directorio activo. [4]", Navegador.Resultado())
    End Sub

    <Fact>
    Public Sub BajaDeUnUsuario()
        Dim Navegador As New Navegador(Autorizado)
        Navegador.Abrir("accion=alta&tipo=3&tipoacceso=1")
        Navegador.Pulsar("ButtonAceptar", "nombreUsuario=aperez", "descripcionUsuario=Antonio Pérez Mora")
        Dim Baja As String = "accion=baja&tipo=3&tipoacceso=1&user=" & Contrato(Navegador, "aperez")
        Navegador.Abrir(Baja)
        ' Borrar posts the same name and description back. The directory then answers "0" for the
        ' internal group, and the contract no longer opens.
        Navegador.Pulsar("ButtonBorrar", "nombreUsuario=aperez", "descripcionUsuario=Antonio Pérez Mora")
        Assert.EndsWith("&estado=bajaok", Navegador.Url)
        Assert.Equal("El usuario se ha dado de baja", Navegador.Resultado())
        Assert.Equal("0", Dira("int/esta?usuario=aperez"))
        Navegador.Abrir(Baja)
        Assert.Equal("Error. El usuario no existe", Navegador.Resultado())
    End Sub

    <Fact>
    Public Sub NuevoVuelveAUnAltaVacia()
        Dim Navegador As New Navegador(NoAutorizado)
        ' Nuevo redirects to the same query without estado, which gives an empty form with Aceptar
        ' shown.
        Navegador.Abrir("accion=alta&tipo=7&tipoacceso=2&estado=altaok")
        Navegador.Pulsar("ButtonNuevo")
        Assert.EndsWith("/SolvarenGestionDeUsuarios.aspx?accion=alta&tipo=7&tipoacceso=2", Navegador.Url)
        Assert.Equal("", Navegador.Valor("descripcionUsuario"))
        Assert.Matches("id=""ButtonAceptar""[^>]*display:inline", Navegador.Html)
    End Sub

    ' What the DIRA stand-in answers.
    Private Function Dira(ByVal Ruta As String) As String
        ' Asks the directory service on port 8091 directly, without going through the page.
        Return New WebClient().DownloadString("http://127.0.0.1:8091/" & Ruta)
    End Function

    ' The contract of the registered user with that code, as the baja screen shows it.
    Private Function Contrato(ByVal Navegador As Navegador, ByVal Codigo As String) As Integer
        ' Tries contracts 1 to 50 on the baja screen until the alias matches, and returns 0 if
        ' none does. The tests therefore rely on staying under 51 contracts.
        For n As Integer = 1 To 50
            Navegador.Abrir("accion=baja&tipo=3&tipoacceso=1&user=" & n)
            If Navegador.Valor("nombreUsuario") = Codigo Then Return n
        Next
        Return 0
    End Function
End Class
