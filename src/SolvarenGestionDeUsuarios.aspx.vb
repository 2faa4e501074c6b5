Imports system.io
Imports system.net
Imports _Comunes

Public Class clientes_SOLVAREN_SolvarenGestionDeUsuarios
    Inherits System.Web.UI.Page

    Protected WithEvents MyStylesheet As Global.System.Web.UI.HtmlControls.HtmlLink
    Protected WithEvents SpanTitulo As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents nombreUsuario As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents TRnombreUsuario As Global.System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents descripcionUsuario As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents TRdescripcionUsuario As Global.System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents resultadoLlamada As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents ButtonNuevo As Global.System.Web.UI.WebControls.Button
    Protected WithEvents ButtonAceptar As Global.System.Web.UI.WebControls.Button
    Protected WithEvents ButtonBorrar As Global.System.Web.UI.WebControls.Button
    Protected WithEvents ButtonSeleccionarUsuario As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents MyBody As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    ''' <summary>
    ''' Access type read from the "tipoacceso" query value. _SinDefinir (0) stops Page_Load with an
    ''' error. The screens take the external branch only for Externo (2). Any other non-zero value
    ''' is shown as internal, so "tipoacceso=5" gets the internal layout, but ButtonAceptar_Click
    ''' then falls to its Case Else alert.
    ''' </summary>
    Public Enum eTipoDeAcceso
        _SinDefinir = 0
        Interno = 1
        Externo = 2
    End Enum
    ''' <summary>
    ''' User type read from the "tipo" query value. Its number goes straight into SQL: the
    ''' TIPOSDEUSUARIO lookup, the permission procedure and the add and remove procedures. There is
    ''' no member for 1. A numeric value outside the enum is still stored and sent as it stands.
    ''' </summary>
    Public Enum eTipoDeUsuario
        _SinDefinir = 0
        Administrador = 2
        Gestor = 3
        TecnicoSOLVAREN = 4
        CoordinadorDeSeguridad = 5
        SupervisorDeObra = 6
        Proveedor = 7
    End Enum

    ''' <summary>
    ''' Option keys read through Com.GetOpcionValue. Each configured value is a base URL, and the
    ''' escaped user code is appended to its end. The _EX keys below are the external-access
    ''' counterparts.
    ''' </summary>
    Public Const SOLVAREN_URL_USERLIST As String = "SOLVAREN_URL_USERLIST"
    Public Const SOLVAREN_URL_ADDUSER As String = "SOLVAREN_URL_ADDUSER"
    Public Const SOLVAREN_URL_DELETEUSER As String = "SOLVAREN_URL_DELETEUSER"
    Public Const SOLVAREN_URL_ISUSERGROUP As String = "SOLVAREN_URL_ISUSERGROUP"

    Public Const SOLVAREN_URL_ADDUSER_EX As String = "SOLVAREN_URL_ADDUSER_EX"
    Public Const SOLVAREN_URL_DELETEUSER_EX As String = "SOLVAREN_URL_DELETEUSER_EX"
    Public Const SOLVAREN_URL_ISUSERGROUP_EX As String = "SOLVAREN_URL_ISUSERGROUP_EX"

    ''' <summary>
    ''' Messages chosen by the body text returned from the remote calls. There is no Err1 because
    ''' "1" is the success answer. Err4 and Err5 have the same text, so callers append the raw code
    ''' in brackets to tell them apart.
    ''' </summary>
    Public Const Err0 As String = "El usuario no está dado de alta en el grupo de usuarios del directorio activo. "
    Public Const Err2 As String = "Ha ocurrido un error en la conexión con el directorio activo. "
    Public Const Err3 As String = "Ha ocurrido un error al leer del fichero de propiedades del directorio activo. "
    Public Const Err4 As String = "Ha ocurrido un error al grabar/borrar/recuperar usuarios del directorio activo. "
    Public Const Err5 As String = "Ha ocurrido un error al grabar/borrar/recuperar usuarios del directorio activo. "

    Public Const ErrElse As String = "Respuesta no esperada. "


    ''' <summary>
    ''' Validation messages passed to TrataERRor from the screen builders and from BajaPlan.
    ''' </summary>
    Public Const Err_FaltaUsuario As String = "Error. No se ha especificado el usuario"
    Public Const Err_FaltaTipoUsuario As String = "Error. No se ha especificado el tipo de usuario"
    Public Const Err_FaltaTipoAcceso As String = "Error. No se ha especificado el tipo de acceso"

    Public Const Error_NoAutorizado As String = "Error. No está autorizado a realizar esta operación"
    Public Const Err_UsuarioDesconocido As String = "Error. El usuario no existe"

    ''' <summary>
    ''' Labels appended to the page title after the user type name and the operation word.
    ''' </summary>
    Public Const INTERNO As String = "Usuario Interno"
    Public Const EXTERNO As String = "Usuario Externo"
    
    ''' <summary>
    ''' Confirmation texts placed in resultadoLlamada when the "estado" query value is "altaok" or
    ''' "bajaok".
    ''' </summary>
    Public Const MsjconfirmacionBaja As String = "El usuario se ha dado de baja"
    Public Const MsjconfirmacionAlta As String = "El usuario se ha dado de alta en el sistema"

    ''' <summary>
    ''' Set at the start of Page_Load by PrepararPagina_. Every database query, option lookup and
    ''' log call goes through it, so nothing that uses it can run before Page_Load.
    ''' </summary>
    protected Com As  _Apunte.cComunArea = Nothing

    ''' <summary>
    ''' These values are parsed from the query string on every request, postbacks included. The
    ''' button handlers run after Page_Load and rely on them being filled again.
    ''' </summary>
    protected pTipoUsuario As eTipoDeUsuario = eTipoDeUsuario._SinDefinir
    Protected pTipoAcceso As eTipoDeAcceso = eTipoDeAcceso._SinDefinir
    protected pTipoAccion As String = ""
    protected pIdentificadorUsuario As String = ""
    ''' <summary>
    ''' Set only when "nocomprobar" is exactly "1" after trimming. It is read only by
    ''' ButtonNuevo_Click, which carries it into the next URL.
    ''' </summary>
    protected pNoComprobar As Boolean = False    
    Protected PreferenciasDeUsuario As _Apunte.cPreferenciasDeUsuario = Nothing
    ''' <summary>
    ''' Lower-cased, trimmed "estado" query value, with "" when it is absent. "altaok" or "bajaok"
    ''' switches the screen to its confirmation state.
    ''' </summary>
    Protected Shadows Estado As String = ""
    ''' <summary>
    ''' Looks up the display name of a user type in TIPOSDEUSUARIO by numeric id; for example,
    ''' Gestor builds "... WHERE ID=3". It returns "" when there is no row and also on any
    ''' exception, so a failed lookup only leaves the title without its prefix.
    ''' </summary>
    Public Function Tipo2String(ByVal Tipo As eTipoDeUsuario) As String
        Try
            
            Dim sqlSel As String = "SELECT NOMBRE FROM TIPOSDEUSUARIO WHERE ID=" & CInt(Tipo).ToString
            dim rs As new   _Comunes.cSelect_ (   Com.BaseDatos   ,   sqlSel)
                If rs.EOF Then
                    rs.Close()
                    Return ""
                End If
            
                       ' Assigning to the function name sets the return value, which the function
                       ' returns when it reaches its end after the recordset is closed.
                       Tipo2String = rs.Campo(0).ToString.Trim
                       rs.Close()
        Catch objException As Exception
            Return ""
        End Try
    End Function

    
    ''' <summary>
    ''' Asks the database whether the current user (Com.MiDNI) may manage users of type
    ''' pTipoUsuario. Only a first column equal to "1" authorizes. No row, any other value or an
    ''' exception reports the error and returns False. The form is cleared in every False case, so
    ''' no inputs or buttons are rendered.
    ''' </summary>
    Protected Function ComprobarPermisos() As Boolean
        Try
            ' The batch declares @EXIT, passes it as the OUTPUT argument and then selects it, so
            ' the procedure's result arrives as column 0 of an ordinary result set. With
            ' pTipoUsuario = Gestor, the argument list ends in ",3, @EXIT OUTPUT; SELECT @EXIT".
            dim sqlSel As String = "DECLARE @EXIT AS INT  " &
			"EXEC PC_PRERUSUARIOSAUTORIZADO " & Com.MiDNI & "," & CInt(pTipoUsuario).ToString   & ", @EXIT OUTPUT; "&
			"SELECT @EXIT"
            dim rs As new   _Comunes.cSelect_ (   Com.BaseDatos   ,   sqlSel)
                if  rs.EOF then
                    TrataERRor(Error_NoAutorizado)
                    Ocultarform()
                    rs.Close()
                    Return False
                end if
                if   rs.Campo(0).ToString = "1" Then            
                    rs.Close()
                    Return True                    
                end if
                TrataERRor(Error_NoAutorizado)                        
                Ocultarform()
                rs.Close()
                Return False
        Catch objException As Exception
            form1.Controls.Clear
            TrataERRor("Error."  &  objException.Message)
            Return False
        End Try
    End Function

    '---------------------------------------------------------------------------------------------------
    'Página de entrada.
    '---------------------------------------------------------------------------------------------------
    protected Overloads sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles me.Load
        
        ' Must run first: it returns the shared Com used by every later step, including the
        ' permission check below.
        com = cUtilMisc.PrepararPagina_(me, PreferenciasDeUsuario, False, Nothing, False, False, False, 0, True)        
        MyBody.Attributes("onload")="" 
        
        ' Prefixed only on the first GET. The link's attributes are kept across postbacks, so
        ' prefixing again would add another "../../" each time.
        if not MyStylesheet is nothing andalso not IsPostBack then
           MyStylesheet.Href = "../../" & MyStylesheet.Href
        end if
        
        ' The string is converted implicitly to the enum; "tipo=3" gives Gestor. When "tipo" is
        ' missing or not numeric, the permission check runs with _SinDefinir (0).
        If IsNumeric(Request.QueryString("tipo")) Then
            pTipoUsuario = Request.QueryString("tipo")
        End If

        ' The Then branch is empty because ComprobarPermisos has already reported the refusal and
        ' cleared the form; nothing else is parsed or shown.
        if Not ComprobarPermisos() then
        else
            If IsNumeric(Request.QueryString("tipoacceso")) Then
                pTipoAcceso = Request.QueryString("tipoacceso")
            End If
            
            If Not cUtilCadena.IsNull(Request.QueryString("nocomprobar")) Then
                pNoComprobar = Request.QueryString("nocomprobar").Trim = "1"
            End If
            Estado = Request.QueryString("estado")
            If cUtilCadena.IsNull(Estado) Then
                Estado = ""
            End If
            Estado = Estado.ToLower.Trim

            pTipoAccion = Request.QueryString("accion")
            If cUtilCadena.IsNull(pTipoAccion) Then
                pTipoAccion = ""
            End If
            pTipoAccion = pTipoAccion.ToLower.Trim

            ' The access type is required before any action. A missing or non-numeric "tipoacceso"
            ' ends the request here with only the error text shown.
            If pTipoAcceso = eTipoDeAcceso._SinDefinir Then
                TrataERRor("Error. Falta el tipo de acceso")
                Exit Sub
            End If
            ' The action is matched case-insensitively, so "ALTA" and " baja " both work. Any
            ' other value, or none at all, is an error.
            Select Case pTipoAccion.ToLower.Trim
                Case "alta"
                    PresentarPantallaAltaUsuarios()
                Case "baja"
                    PresentarPantallaBajaUsuarios()
                Case Else
                    TrataERRor("Error. Falta tipo de operación")
                    Exit Sub
            End Select
        end if
    End Sub

     ''' <summary>
     ''' The title is the type name from the database plus the access label. For tipo=3,
     ''' tipoacceso=2 and estado=AltaOK, it ends in " Alta como Usuario Externo", and the external
     ''' layout is shown in its confirmed state.
     ''' </summary>
     Protected Sub PresentarPantallaAltaUsuarios()
        SpanTitulo.InnerText = Tipo2String(pTipoUsuario) & " Alta como " & IIf(pTipoAcceso = eTipoDeAcceso.Externo, EXTERNO, INTERNO)

        If pTipoAcceso = eTipoDeAcceso.Externo Then
            PresentacionPantallaAltaUsuariosExternos(Estado = "altaok")
        Else
            PresentacionPantallaAltaUsuariosInternos(Estado = "altaok")
        End If

    End Sub
    ''' <summary>
    ''' Reuses the internal layout, then adjusts it: the list-selection button is always hidden for
    ''' external access. After a successful add, the description row is shown again as read-only,
    ''' while the name row stays hidden. Before the add, the description is made editable.
    ''' </summary>
    Protected Sub PresentacionPantallaAltaUsuariosExternos(ByVal altaOk As Boolean)
        PresentacionPantallaAltaUsuariosInternos(altaOk)
        ButtonSeleccionarUsuario.Style("display") = "none"
        If altaOk Then
            nombreUsuario.Attributes("readonly") = "true"
            nombreUsuario.Attributes("class") = " form-control PWTextBox " & " PWTextBoxDisabled "
            TRdescripcionUsuario.Style("display") = "inline"
            descripcionUsuario.Attributes("readonly") = "true"
            descripcionUsuario.Attributes("class") = " form-control PWTextBox " & " PWTextBoxDisabled "
        Else
            TRdescripcionUsuario.Style("display") = "block"
            descripcionUsuario.Attributes.Remove("readonly")
            descripcionUsuario.Attributes("class") = " form-control PWTextBox "
        End If
    End Sub
    ''' <summary>
    ''' There are two states. Confirmed shows only the "new" button and the message. Otherwise, the
    ''' select and accept buttons are shown, unless no user type was given: then both are hidden and
    ''' an error is raised. With a type, the select button opens the configured user-list URL in a
    ''' pop-up, or alerts when no URL is configured.
    ''' </summary>
    Protected Sub PresentacionPantallaAltaUsuariosInternos(ByVal altaOk As Boolean)
        ' Alta de usuario Interno
        If altaOk Then
            ButtonSeleccionarUsuario.Style("display") = "none"
            ButtonAceptar.Style("display") = "none"
            ButtonBorrar.Style("display") = "none"
            ButtonNuevo.Style("display") = "inline"
            TRnombreUsuario.Style("display") = "none"
            TRdescripcionUsuario.Style("display") = "none"
            resultadoLlamada.InnerText = MsjconfirmacionAlta
        Else
            ButtonSeleccionarUsuario.Style("display") = "inline"
            ButtonAceptar.Style("display") = "inline"
            ButtonBorrar.Style("display") = "none"
            ButtonNuevo.Style("display") = "none"
            TRnombreUsuario.Style("display") = "block"
            TRdescripcionUsuario.Style("display") = "block"

            If pTipoUsuario = eTipoDeUsuario._SinDefinir Then
                TrataERRor(Err_FaltaTipoUsuario)
                ButtonAceptar.Style("display") = "none"
                ButtonSeleccionarUsuario.Style("display") = "none"
            Else
                Dim SolvarenUrlUserList As String = Com.GetOpcionValue(SOLVAREN_URL_USERLIST)
                If cUtilCadena.IsNull(SolvarenUrlUserList) Then
                    ButtonSeleccionarUsuario.Attributes("onclick") = "alert('Error. no está configurada la URL de acceso a DIRA')"
                Else
                    ButtonSeleccionarUsuario.Attributes("onclick") = "window.open('" & SolvarenUrlUserList.Replace("'", "''") & " ','DIRA','toolbar=0,menubar=0,resizable=1,scrollbars=1,fullscreen=0,location=0,directories=0,status=1,width=1000,height=800')"
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds the removal screen in the same way as the add screen; "estado=bajaok" selects the
    ''' confirmation state.
    ''' </summary>
    Protected Sub PresentarPantallaBajaUsuarios()

        SpanTitulo.InnerText = Tipo2String(pTipoUsuario) & " Baja como " & IIf(pTipoAcceso = eTipoDeAcceso.Externo, EXTERNO, INTERNO)

        If pTipoAcceso = eTipoDeAcceso.Externo Then

            PresentacionPantallaBajaUsuariosExternos(Estado = "bajaok")

        Else

            PresentacionPantallaBajaUsuariosInternos(Estado = "bajaok")

        End If

    End Sub
    ''' <summary>
    ''' Delegates to the internal removal layout and then hides the selection button.
    ''' </summary>
    Protected Sub PresentacionPantallaBajaUsuariosExternos(ByVal bajaOk As Boolean)
        PresentacionPantallaBajaUsuariosInternos(bajaOk)
        ButtonSeleccionarUsuario.Style("display") = "none"
    End Sub

    ''' <summary>
    ''' Confirmed hides every control and shows the message. Otherwise, only the delete button is
    ''' offered, for the user named by the numeric "user" query value. A missing, non-numeric or
    ''' unknown contract shows an error and hides the delete button. For example, "user= 42 " is
    ''' trimmed, parsed to 42, and queried with CONTRATO=42.
    ''' </summary>
    Protected Sub PresentacionPantallaBajaUsuariosInternos(ByVal bajaOk As Boolean)

        If bajaOk Then
            ButtonSeleccionarUsuario.Style("display") = "none"
            ButtonAceptar.Style("display") = "none"
            ButtonBorrar.Style("display") = "none"
            ButtonNuevo.Style("display") = "none"
            TRnombreUsuario.Style("display") = "none"
            TRdescripcionUsuario.Style("display") = "none"
            resultadoLlamada.InnerText = MsjconfirmacionBaja
        Else
            ButtonSeleccionarUsuario.Style("display") = "none"
            ButtonAceptar.Style("display") = "none"
            ButtonBorrar.Style("display") = "inline"
            ButtonNuevo.Style("display") = "none"
            TRnombreUsuario.Style("display") = "block"
            TRdescripcionUsuario.Style("display") = "block"

            Dim cUser As String = Request.QueryString("user")
            Dim contrato As Long
            If cUtilCadena.IsNull(cUser) Then
                TrataERRor(Err_FaltaUsuario)
                ButtonBorrar.Style("display") = "none"
            ElseIf Not Long.TryParse(cUser.Trim, contrato) Then
                TrataERRor(Err_UsuarioDesconocido)
                ButtonBorrar.Style("display") = "none"
            Else
                ' ISNULL keeps a null part from turning the whole name null. LTRIM removes the
                ' leading space left when NOMBRE is null: a null NOMBRE with APELLIDOS "X" gives "
                ' X", which becomes "X".
                Dim sqlSel As String = "SELECT ALIAS, LTRIM(ISNULL(NOMBRE,'') + ' ' + ISNULL(APELLIDOS,'')) AS NOMBRE FROM VIEW_MASTER WHERE CONTRATO=" & contrato.ToString
                Dim rs As New cSelect_(Com.BaseDatos, sqlSel)
                If rs.EOF Then
                    TrataERRor(Err_UsuarioDesconocido)
                    ButtonBorrar.Style("display") = "none"
                    rs.Close()
                    Exit Sub
                End If
                ' The alias placed here is the value ButtonBorrar_Click later passes to
                ' EstaEnDIRA_INT and BajaDIRA_INT.
                nombreUsuario.Value = rs.Campo("alias").ToString
                descripcionUsuario.Value = rs.Campo("nombre").ToString
                rs.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Appends the escaped code to the configured external add URL and sends it through LlamarDIRA;
    ''' for example, the code "a b" is appended as "a%20b". Any failure is reported through
    ''' TrataERRor, and the method returns False.
    ''' </summary>
    Public Function AltaDIRA_EXT(ByVal CodigoDeUsuario As String) As Boolean
      Try
            Dim ExecUrl As String = Com.GetOpcionValue(SOLVAREN_URL_ADDUSER_EX)
            If cUtilCadena.IsNull(ExecUrl) Then
                TrataERRor("Error. no está configurada la URL de acceso a DIRA para el alta de usuarios externos")
                Return False
            End If
            Dim MensajeErrorDira As String = ""
            ' The message is filled by LlamarDIRA only when the answer is not "1", so it is shown
            ' only on failure.
            If LlamarDIRA(ExecUrl & Uri.EscapeDataString(CodigoDeUsuario), MensajeErrorDira) Then Return True
            TrataERRor(MensajeErrorDira)
            Return False

        Catch objException As Exception
            TrataERRor( "AltaDIRA_EXT.Excepcion:" & objException.Message)
                Return False
        End Try
    End Function

    
    ''' <summary>
    ''' Issues a GET to the configured internal add URL with the escaped code appended, then maps
    ''' the body text. "1" means success. "2" to "5" select Err2 to Err5, and anything else, "0"
    ''' included, selects ErrElse. Every failure is reported through TrataERRor, and an exception is
    ''' reported with the "Altadira.Excepcion:" prefix.
    ''' </summary>
    public Function AltaDIRA_INT(ByVal CodigoDeUsuario As String) As Boolean
        Try
            Dim urlResult As String = ""
            Dim objWResponse As HttpWebResponse
            Dim objWRequest As HttpWebRequest
            Dim objReader As StreamReader

            Dim ExecUrl As String = Com.GetOpcionValue(SOLVAREN_URL_ADDUSER)
            If cUtilCadena.IsNull(ExecUrl) Then
                TrataERRor( "Error. no está configurada la URL de acceso a DIRA para el alta de usuarios")
                Return False
            End If
            ExecUrl += Uri.EscapeDataString(CodigoDeUsuario)
           
            com.Log( "ExecUrl:" & ExecUrl, "OpenUrl", "", "")
            
            objWRequest = HttpWebRequest.Create(ExecUrl)
            If objWRequest Is Nothing Then
                TrataERRor("Error al Crear la Llamada a la url:" & ExecUrl)
                Return False
            End If
            ' GetResponse throws a WebException for an HTTP error status, so that case ends in the
            ' Catch below and not in the Select.
            objWResponse = objWRequest.GetResponse()
            objReader = New StreamReader(objWResponse.GetResponseStream())

            urlResult = objReader.ReadToEnd()
            objReader.Close()
            objWResponse.Close()
            com.Log ( "AltaDIRA.REceivedFromUrl:[" & urlResult & "]", "OpenUrl", "", "")
            com.Log ( "AltaDIRA.REceivedFromUrl.tostring:[" & objWResponse.ToString() & "]", "OpenUrl", "", "")
            
            ' The body must equal the code exactly, with no trimming; a "1" followed by a line
            ' break does not match and is reported as ErrElse.
            Select case urlResult
                Case "2"
                    TrataERRor(Err2 & "[" & urlResult  & "]")
                    Return False
                Case "1"
                    Return True
                Case "3"
                    TrataERRor(Err3 & "[" & urlResult  & "]")
                    Return False
                Case "4"
                    TrataERRor(Err4 & "[" & urlResult  & "]")
                    Return False
                Case "5"
                    TrataERRor(Err5 & "[" & urlResult  & "]")
                    Return False
                Case Else 
                    TrataERRor(ErrElse & "[" & urlResult  & "]")
                    Return False
            End Select
        Catch objException As Exception
            TrataERRor( "Altadira.Excepcion:" & objException.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks first whether the user is present. A negative check with a message only reports it,
    ''' and the remove request is still sent. The message variable is then cleared so that
    ''' LlamarDIRA can reuse it for the removal result.
    ''' </summary>
    Public Function BajaDIRA_EXT(ByVal CodigoDeUsuario As String) As Boolean
      Try
            Dim MensajeErrorDira As String=""
            If not EstaEnDIRA_EXT (CodigoDeUsuario , MensajeErrorDira) AndAlso not cUtilCadena.IsNull(MensajeErrorDira) Then
                TrataERRor( "Error en la comprobación antes de baja:" & MensajeErrorDira)
                MensajeErrorDira = ""
            End If
            Dim ExecUrl As String = Com.GetOpcionValue(SOLVAREN_URL_DELETEUSER_EX)
            If cUtilCadena.IsNull(ExecUrl) Then
                TrataERRor( "Error. no está configurada la URL de acceso a DIRA para la baja de usuarios Externos.")
                Return False
            End If
            If LlamarDIRA(ExecUrl & Uri.EscapeDataString(CodigoDeUsuario), MensajeErrorDira) Then Return True
            TrataERRor(MensajeErrorDira)
            Return False
        Catch objException As Exception
            TrataERRor( "BajaDIRA_EXT.Excepcion:" & objException.Message)
                Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs the same pre-check as BajaDIRA_EXT, then sends the internal remove request inline. The
    ''' answer is mapped with "0" handled as Err0 in addition to "2" to "5", and every failure goes
    ''' through TrataERRor.
    ''' </summary>
    Public Function BajaDIRA_INT(ByVal CodigoDeUsuario As String) As Boolean
        Try
            Dim urlResult As String = ""
            Dim objWResponse As HttpWebResponse
            Dim objWRequest As HttpWebRequest
            Dim objReader As StreamReader
            Dim MensajeErrorDira As String=""
            ' A failed membership check is reported but does not stop the removal below.
            If not EstaEnDIRA_INT (CodigoDeUsuario , MensajeErrorDira) AndAlso not cUtilCadena.IsNull(MensajeErrorDira) Then
                TrataERRor( "Error en la comprobación antes de baja:" & MensajeErrorDira)
                MensajeErrorDira = ""
            End If



            Dim ExecUrl As String = Com.GetOpcionValue(SOLVAREN_URL_DELETEUSER)
            If cUtilCadena.IsNull(ExecUrl) Then
                TrataERRor( "Error. no está configurada la URL de acceso a DIRA para la baja de usuarios. SOLVAREN_URL_DELETEUSER")
                Return False
            End If
            ExecUrl += Uri.EscapeDataString(CodigoDeUsuario)
           
            com.Log( "ExecUrl:" & ExecUrl, "OpenUrl", "", "")

            objWRequest = HttpWebRequest.Create(ExecUrl)
            If objWRequest Is Nothing Then
                TrataERRor("Error al Crear la Llamada a la url:" & ExecUrl)
                Return False
            End If
            objWResponse = objWRequest.GetResponse()
            If objWResponse Is Nothing Then
                TrataERRor("Error al Obtener Respuesta de la url:" & ExecUrl)
                Return False
            End If

            objReader = New StreamReader(objWResponse.GetResponseStream())
            urlResult = objReader.ReadToEnd()
            objReader.Close()
            objWResponse.Close()
            com.Log ( "BajaDIRA.REceivedFromUrl:[" & urlResult & "]", "OpenUrl", "", "")
            com.Log ( "BajaDIRA.REceivedFromUrl.tostring:[" & objWResponse.ToString() & "]", "OpenUrl", "", "")

            Select case urlResult
                Case "0"
                    TrataERRor(Err0 & "[" & urlResult  & "]")
                    Return False
                Case "1"
                    Return True
                Case "2"
                    TrataERRor(Err2 & "[" & urlResult  & "]")
                    Return False
                Case "3"
                    TrataERRor(Err3 & "[" & urlResult  & "]")
                    Return False
                Case "4"
                    TrataERRor(Err4 & "[" & urlResult  & "]")
                    Return False
                Case "5"
                    TrataERRor(Err5 & "[" & urlResult  & "]")
                    Return False
                Case Else 
                    TrataERRor(ErrElse & "[" & urlResult  & "]")
                    Return False
            End Select
        Catch objException As Exception
            TrataERRor( "BajaDIRA.Excepcion:" & objException.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when the external membership URL answers "1". Errors are never shown here:
    ''' they come back through MensajeError for the caller to decide on, and exceptions are only
    ''' logged.
    ''' </summary>
    Public Function EstaEnDIRA_EXT(ByVal CodigoDeUsuario As String , ByRef MensajeError As String) As Boolean
       
        Try
             Dim ExecUrl As String = Com.GetOpcionValue(SOLVAREN_URL_ISUSERGROUP_EX)
            If cUtilCadena.IsNull(ExecUrl) Then
                MensajeError = "No está configurada la URL de acceso a DIRA para el comprobar el usuario Externo"
                Return False
            End If
            ExecUrl += Uri.EscapeDataString(CodigoDeUsuario)
            Return LlamarDIRA(ExecUrl, MensajeError)
        Catch objException As Exception
            com.Log( "EstaEnDIRA_EXT.Excepcion:" & objException.Message, "ERROR", "", "")
            MensajeError = "Excepcion:" & objException.Message
                Return False
        End Try

    End Function

    '---------------------------------------------------------------------------------------------------
    'Llama a DIRA y lee su respuesta: True si es "1"; si no, deja en MensajeError el error que indica.
    '---------------------------------------------------------------------------------------------------
    Protected Function LlamarDIRA(ByVal ExecUrl As String, ByRef MensajeError As String) As Boolean
        ' There is no Try here. Exceptions reach the caller, and each caller (AltaDIRA_EXT,
        ' BajaDIRA_EXT and EstaEnDIRA_EXT) wraps the call in its own Try.
        com.Log( "ExecUrl:" & ExecUrl, "OpenUrl", "", "")
        Dim objWResponse As HttpWebResponse = HttpWebRequest.Create(ExecUrl).GetResponse()
        ' The whole body is read as a single string and compared without trimming in the Select
        ' below.
        Dim urlResult As String = New StreamReader(objWResponse.GetResponseStream()).ReadToEnd()
        objWResponse.Close()
        com.Log ( "LlamarDIRA.REceivedFromUrl:[" & urlResult & "]", "OpenUrl", "", "")
        Select case urlResult
            Case "1"
                Return True
            Case "0"
                MensajeError = Err0
            Case "2"
                MensajeError = Err2
            Case "3"
                MensajeError = Err3
            Case "4"
                MensajeError = Err4
            Case "5"
                MensajeError = Err5
            Case Else
                MensajeError = ErrElse
        End Select
        ' The raw answer is appended for the log and the user; for example, a body of "7" gives
        ' ErrElse followed by "[7]".
        MensajeError &= "[" & urlResult & "]"
        Return False
    End Function

    ''' <summary>
    ''' Internal membership check with the same mapping as LlamarDIRA, written inline and with an
    ''' explicit GET. ButtonBorrar_Click and AltaUsuarioInterno treat any False as "not present",
    ''' including a configuration error or an exception.
    ''' </summary>
    public Function EstaEnDIRA_INT(ByVal CodigoDeUsuario As String , ByRef MensajeError As String) As Boolean
        
        Try
            Dim urlResult As String = ""
            Dim objWResponse As HttpWebResponse
            Dim objWRequest As HttpWebRequest
            Dim objReader As StreamReader
            Dim ExecUrl As String = Com.GetOpcionValue(SOLVAREN_URL_ISUSERGROUP)
            If cUtilCadena.IsNull(ExecUrl) Then
                MensajeError = "No está configurada la URL de acceso a DIRA para el comprobar el usuario"
                Return False
            End If
            ExecUrl += Uri.EscapeDataString(CodigoDeUsuario)
            com.Log( "ExecUrl:" & ExecUrl, "OpenUrl", "", "")
            objWRequest = HttpWebRequest.Create(ExecUrl)
            objWRequest.Method="GET"
            If objWRequest Is Nothing Then
                MensajeError =  "Error al Crear la Llamada a la url:" & ExecUrl
                com.Log(MensajeError, "ERROR", "", "")
                Return False
            End If

            objWResponse = objWRequest.GetResponse()
            objReader = New StreamReader(objWResponse.GetResponseStream())
            urlResult = objReader.ReadToEnd()
            objReader.Close()
            objWResponse.Close()
            com.Log ( "EstaEnDira.REceivedFromUrl:[" & urlResult & "]", "OpenUrl", "", "")

            com.Log ( "EstaEnDira.REceivedFromUrl.tostring:[" & objWResponse.ToString() & "]", "OpenUrl", "", "")

            Select case urlResult
                Case "0"
                    MensajeError = Err0 & "[" & urlResult  & "]"
                    Return False

                Case "1"
                    Return True

                Case "2"
                    MensajeError = Err2 & "[" & urlResult  & "]"
                    Return False

                Case "3"
                    MensajeError =  Err3 & "[" & urlResult  & "]"
                    Return False

                Case "4"
                    MensajeError =  Err4 & "[" & urlResult  & "]"
                    Return False

                Case "5"
                    MensajeError = Err5 & "[" & urlResult  & "]"
                    Return False
                Case Else 
                    MensajeError = ErrElse & "[" & urlResult  & "]"
                    Return False
            End Select
           
        Catch objException As Exception
            com.Log( "EstaEnDIRA_INT.Excepcion:" & objException.Message, "ERROR", "", "")
            MensajeError = "Excepcion:" & objException.Message
                Return False
        End Try

    End Function

    ''' <summary>
    ''' Runs the add procedure with the name, code, user type and an access flag ("1" for external,
    ''' "0" otherwise). Single quotes are doubled inside the string literals, so "O'Neil" is sent as
    ''' 'O''Neil'. No result is read: the method returns True unless the call throws, in which case
    ''' the exception message is reported.
    ''' </summary>
    Public Function AltaPlan(ByVal CodUser As String,  ByVal NombreUser As String) As Boolean       
        Try
            Dim sql As string = "DECLARE @EXIT AS INT  " &
			"EXEC PC_PRERUSUARIOSALTA " &
			"'" & NombreUser.Replace("'", "''") & "'" & ",'" & CodUser.Replace("'", "''") & "'" & "," & _
             CInt(pTipoUsuario ).ToString     & "," & IIf(pTipoAcceso = eTipoDeAcceso.Externo, "1", "0")   
            dim rs as   _Comunes.cSelect_       = new   _Comunes.cSelect_    (    Com.BaseDatos      ,   sql)
                rs.Close
                Return True
        Catch objException As Exception
           TrataERRor(objException.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The contract number comes from the "user" query value, not from CodUser. For user=42 and
    ''' type Gestor, it runs "EXEC PC_PRERUSUARIOSBAJA 42,3". A missing or non-numeric value reports
    ''' an error and returns False without touching the database.
    ''' </summary>
    Public Function BajaPlan(ByVal CodUser As String) As Boolean
        Try
            Dim sql As String
            Dim cUser As String = Request.QueryString("user")
            Dim contrato As Long

            If cUtilCadena.IsNull(cUser) Then
                TrataERRor(Err_FaltaUsuario)
                ButtonBorrar.Style("display") = "none"
                Return False
            ElseIf Not Long.TryParse(cUser.Trim, contrato) Then
                TrataERRor(Err_UsuarioDesconocido)
                Return False
            Else
                sql = "DECLARE @EXIT AS INT  " &
			    "EXEC PC_PRERUSUARIOSBAJA " & contrato.ToString & "," & CInt(pTipoUsuario).ToString     

            End If
            Dim rs = New _Comunes.cSelect_(Com.BaseDatos, sql)
            rs.Close
            Return True
        Catch objException As Exception
            TrataERRor(objException.Message)
            Return False
        End Try

    End Function


    '----------------------------------------------------------------------
    ' TRATAMIENTO DE ERRORES DE INTERFAZ DE USUARIO
    '----------------------------------------------------------------------
    public Sub TrataERRor(ByVal Mensaje As String)
        ' Shows the message as an alert on the page and also writes it into resultadoLlamada.
        cUtilMisc.LogErrorYAlert(Me, Mensaje, com, "", me.Page, "MyBody")


        resultadoLlamada.InnerText = Mensaje
        
        ' Com is Nothing only before PrepararPagina_ has run, so logging is skipped in that case.
        if com is nothing then exit sub
        Com.Log(Mensaje, "ERROR", "", "")
    End Sub

    ''' <summary>
    ''' Removes the user shown on the screen: first from the directory, but only when the membership
    ''' check says the user is present, and then locally through BajaPlan. A failed directory
    ''' removal stops before the local one. The page then reloads in its confirmed state.
    ''' </summary>
    Protected Sub ButtonBorrar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonBorrar.Click
      Try

                    If cUtilCadena.IsNull(nombreUsuario.Value) Then
                        cUtilMisc.LogErrorYAlert(Me, Com.GetWord("¬Faltan datos de usuario", Nothing), Com, "", me.Page, "MyBody")
                        Exit Sub
                    End If

                    Dim MensajeErrorDira As String = ""

                    If EstaEnDIRA_INT(nombreUsuario.Value, MensajeErrorDira) Then
                        If Not BajaDIRA_INT(nombreUsuario.Value) Then
                            Exit Sub
                        End If
                    End If
                    If Not BajaPlan(nombreUsuario.Value) Then Exit Sub

                    ' The current URL already carries "accion" and its other values, so
                    ' "&estado=bajaok" is appended. For example,
                    ' "?accion=baja&tipo=3&tipoacceso=1&user=42" becomes
                    ' "...&user=42&estado=bajaok".
                    Response.Redirect(Request.Url.ToString() & "&estado=bajaok")

        Catch objException As Exception
            cUtilMisc.LogExcepcionYAlert(me, objException, Com, "ButtonBorrar_Click", me.Page, "MyBody")

        End Try
    End sub

    ''' <summary>
    ''' Dispatches on the access type parsed from the query string during this request's Page_Load.
    ''' </summary>
    Protected Sub ButtonAceptar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonAceptar.Click
        Select Case pTipoAcceso
            Case eTipoDeAcceso.Interno
                AltaUsuarioInterno()
            Case eTipoDeAcceso.Externo
                AltaUsuarioExterno()
            Case Else 
                    cUtilMisc.LogErrorYAlert(Me, Com.GetWord("¬No se ha especificado el tipo de acceso", Nothing), Com, "", me.Page, "MyBody")
                    return
        End Select
    End Sub


    ''' <summary>
    ''' Runs only in "alta" mode and needs both the name and the description. The user is added to
    ''' the directory only when not already present. If the local add then fails, only an entry
    ''' created by this call is removed again, so an existing directory entry is never deleted here.
    ''' On success, the page reloads with "estado=altaok".
    ''' </summary>
    Public Sub AltaUsuarioInterno()
        Try
            If Not pTipoAccion = "alta" Then Exit Sub

            If cUtilCadena.IsNull(nombreUsuario.Value) Or cUtilCadena.IsNull(descripcionUsuario.Value) Then
                        cUtilMisc.LogErrorYAlert(Me, Com.GetWord("¬Faltan datos de usuario", Nothing), Com, "", me.Page, "MyBody")
                Exit Sub
            End If

            Dim MensajeErrorDira As String = ""
            Dim yaEstaba As Boolean = EstaEnDIRA_INT(nombreUsuario.Value, MensajeErrorDira)

            Dim DadoDeAltaEnDira As Boolean = False

            If Not yaEstaba Then
                If Not AltaDIRA_INT(nombreUsuario.Value.Trim) Then
                    Exit Sub
                Else
                    yaEstaba = True
                    DadoDeAltaEnDira = True
                End If
            End If

            If Not AltaPlan(nombreUsuario.Value, descripcionUsuario.Value) Then
                If DadoDeAltaEnDira Then
                    BajaDIRA_INT(nombreUsuario.Value)
                End If
                Exit Sub
            End If

                    Response.Redirect(Request.Url.ToString() & "&estado=altaok")
        Catch objException As Exception
            cUtilMisc.LogExcepcionYAlert(me, objException, Com, "AltaUsuarioInterno", me.Page, "MyBody")
        End Try

    End Sub
    
    ''' <summary>
    ''' Needs only the description, whose trimmed value is sent as the code to AltaDIRA_EXT. If the
    ''' local add then fails, BajaDIRA_EXT is called with the name field before leaving. On success,
    ''' the page reloads with "estado=altaok".
    ''' </summary>
    Public Sub AltaUsuarioExterno()
        Try
            If Not pTipoAccion = "alta" Then Exit Sub

            If cUtilCadena.IsNull(descripcionUsuario.Value) Then
                cUtilMisc.LogErrorYAlert(Me, Com.GetWord("¬Faltan datos de usuario", Nothing), Com, "", me.Page, "MyBody")
                Exit Sub
            End If

            Dim DadoDeAltaEnDira As Boolean = False

            If Not AltaDIRA_EXT(descripcionUsuario.Value.Trim) Then
                Exit Sub
            Else
                DadoDeAltaEnDira = True
            End If

            If Not AltaPlan(nombreUsuario.Value, descripcionUsuario.Value) Then
                If DadoDeAltaEnDira Then
                    BajaDIRA_EXT(nombreUsuario.Value)
                    Exit Sub
                End If
            End If

            Response.Redirect(Request.Url.ToString() & "&estado=altaok")
        Catch objException As Exception
            cUtilMisc.LogExcepcionYAlert(me, objException, Com, "AltaUsuarioInterno", me.Page, "MyBody")
        End Try

    End Sub

    ''' <summary>
    ''' Removes every child control of the form, so no input or button is rendered; this is used
    ''' when authorization is refused.
    ''' </summary>
    Public Sub Ocultarform()        
        Me.form1.Controls.Clear()
    End Sub
    ''' <summary>
    ''' Rebuilds a fresh add URL from the current state without "estado", so the empty form is shown
    ''' again. For tipo 3, access 2 and the flag set, the URL is
    ''' "./SolvarenGestionDeUsuarios.aspx?accion=alta&amp;tipo=3&amp;tipoacceso=2&amp;nocomprobar=1".
    ''' Any exception is ignored.
    ''' </summary>
    protected Sub ButtonNuevo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonNuevo.Click
        Try
            Response.Redirect("./SolvarenGestionDeUsuarios.aspx" & "?accion=alta" & "&tipo=" & CInt(pTipoUsuario).ToString & "&tipoacceso=" & CInt(pTipoAcceso).ToString & IIf(pNoComprobar, "&nocomprobar=1", ""))
        Catch objException As Exception
            Exit Sub
        End Try
    End Sub

End Class
