' Stand-in for the larger application's sign-in, for this machine only: an HTTP module that asks for
' HTTP Basic credentials and makes the user name (the DNI) the request's user. It checks no password.
Namespace Stubs

    Public Class SignIn
        Implements IHttpModule

        Public Sub Init(ByVal Aplicacion As HttpApplication) Implements IHttpModule.Init
            AddHandler Aplicacion.AuthenticateRequest, AddressOf Autenticar
        End Sub

        Public Sub Dispose() Implements IHttpModule.Dispose
        End Sub

        Private Sub Autenticar(ByVal sender As Object, ByVal e As EventArgs)
            Dim Aplicacion As HttpApplication = sender
            Dim Cabecera As String = Aplicacion.Request.Headers("Authorization")
            If Not Cabecera Is Nothing AndAlso Cabecera.StartsWith("Basic ") Then
                Dim Usuario As String = Encoding.UTF8.GetString(Convert.FromBase64String(Cabecera.Substring(6))).Split(":"c)(0)
                If Usuario <> "" Then
                    Aplicacion.Context.User = New GenericPrincipal(New GenericIdentity(Usuario, "Basic"), New String() {})
                    Exit Sub
                End If
            End If
            Aplicacion.Response.StatusCode = 401
            Aplicacion.Response.AddHeader("WWW-Authenticate", "Basic realm=""SOLVAREN""")
            Aplicacion.CompleteRequest()
        End Sub
    End Class

End Namespace
