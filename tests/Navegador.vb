' Opens the page over HTTP as a browser does, signed in with a DNI, and posts its form back.
Public Class Navegador
    Public Shared ReadOnly Pagina As String = "http://127.0.0.1:8090/SolvarenGestionDeUsuarios.aspx"
    Public Url As String
    Public Html As String
    Private ReadOnly Dni As String

    Public Sub New(ByVal Dni As String)
        Me.Dni = Dni
    End Sub

    Public Sub Abrir(ByVal Consulta As String)
        Pedir(Pagina & "?" & Consulta, Nothing)
    End Sub

    ' Posts the form back with the page's hidden fields, the given "name=value" fields and the button pressed.
    Public Sub Pulsar(ByVal Boton As String, ByVal ParamArray Campos() As String)
        Dim Cuerpo As New List(Of String)(Campos)
        For Each Oculto As Match In Regex.Matches(Html, "type=""hidden"" name=""(\w+)"" id=""\w+"" value=""([^""]*)""")
            Cuerpo.Add(Oculto.Groups(1).Value & "=" & Oculto.Groups(2).Value)
        Next
        Cuerpo.Add(Boton & "=" & Boton)
        Pedir(Url, String.Join("&", Cuerpo.Select(Function(c) c.Split("="c)(0) & "=" & Uri.EscapeDataString(c.Substring(c.IndexOf("="c) + 1)))))
    End Sub

    ' The value of the input with that id, or Nothing when the page holds no such input.
    Public Function Valor(ByVal Id As String) As String
        Dim m As Match = Regex.Match(Html, "<input[^>]* id=""" & Id & """[^>]*>")
        If Not m.Success Then Return Nothing
        Return Regex.Match(m.Value, " value=""([^""]*)""").Groups(1).Value
    End Function

    Public Function Resultado() As String
        Return Regex.Match(Html, "<p id=""resultadoLlamada"">([^<]*)</p>").Groups(1).Value
    End Function

    Private Sub Pedir(ByVal Direccion As String, ByVal Cuerpo As String)
        Do
            Dim Peticion As HttpWebRequest = WebRequest.Create(Direccion)
            Peticion.AllowAutoRedirect = False
            Peticion.Headers("Authorization") = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(Dni & ":"))
            If Not Cuerpo Is Nothing Then
                Peticion.Method = "POST"
                Peticion.ContentType = "application/x-www-form-urlencoded"
                Dim Bytes() As Byte = Encoding.UTF8.GetBytes(Cuerpo)
                Peticion.GetRequestStream().Write(Bytes, 0, Bytes.Length)
            End If
            Using Respuesta As HttpWebResponse = Peticion.GetResponse()
                If Respuesta.StatusCode <> HttpStatusCode.Found Then
                    Url = Direccion
                    Html = WebUtility.HtmlDecode(New StreamReader(Respuesta.GetResponseStream()).ReadToEnd())
                    Exit Sub
                End If
                Direccion = New Uri(New Uri(Direccion), Respuesta.Headers("Location")).ToString()
                Cuerpo = Nothing
            End Using
        Loop
    End Sub
End Class
