' Stand-in for DIRA, the directory service, for this machine only: a small HTTP service that answers
' the page's calls as DIRA does, with a bare code: "1" done or in the group, "0" not in the group,
' "4" a code that is not a user of its directory. It keeps the members of its two groups, internal
' (int) and external (ext), in memory for its run, and lists its directory's users.
' mono Stubs.exe <prefix, such as http://127.0.0.1:8091/> <file of users, one "code;name" a line>
Namespace Stubs

    Public Module Dira

        Public Sub Main(ByVal Argumentos() As String)
            Dim Usuarios As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each Linea As String In File.ReadAllLines(Argumentos(1))
                Usuarios(Linea.Split(";"c)(0)) = Linea.Split(";"c)(1)
            Next
            Dim Grupos As New Dictionary(Of String, HashSet(Of String)) From {
                {"int", New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)},
                {"ext", New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)}}
            Dim Servidor As New HttpListener
            Servidor.Prefixes.Add(Argumentos(0))
            Servidor.Start()
            Do
                Dim Contexto As HttpListenerContext = Servidor.GetContext()
                Dim Ruta() As String = Contexto.Request.Url.AbsolutePath.Trim("/"c).Split("/"c)
                Dim Codigo As String = Contexto.Request.QueryString("usuario")
                Dim Respuesta As String = Nothing
                If Ruta(0) = "usuarios" Then
                    Respuesta = "<html><body><ul>"
                    For Each Usuario As KeyValuePair(Of String, String) In Usuarios
                        Respuesta &= "<li>" & WebUtility.HtmlEncode(Usuario.Key & " - " & Usuario.Value) & "</li>"
                    Next
                    Respuesta &= "</ul></body></html>"
                ElseIf Ruta.Length = 2 AndAlso Grupos.ContainsKey(Ruta(0)) AndAlso Not Codigo Is Nothing Then
                    Dim Grupo As HashSet(Of String) = Grupos(Ruta(0))
                    Select Case Ruta(1)
                        Case "esta"
                            Respuesta = IIf(Grupo.Contains(Codigo), "1", "0")
                        Case "alta"
                            If Usuarios.ContainsKey(Codigo) Then Grupo.Add(Codigo)
                            Respuesta = IIf(Grupo.Contains(Codigo), "1", "4")
                        Case "baja"
                            Respuesta = IIf(Grupo.Remove(Codigo), "1", "0")
                    End Select
                End If
                If Respuesta Is Nothing Then Contexto.Response.StatusCode = 404
                Dim Bytes() As Byte = Encoding.UTF8.GetBytes(If(Respuesta, ""))
                Contexto.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
                Contexto.Response.Close()
            Loop
        End Sub

    End Module

End Namespace
