' Stand-in for the cloud API at https://api.servidor.example (Servidores.vb), served on this machine
' by Mono's HttpListener: it issues tokens, answers fleets from stubs/parques.json and takes readings
' into stubs/run/lecturas.txt. Run from the stubs folder.
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Handles one request at a time on port 443 and turns any thrown exception into a 500 JSON error.
''' A token request must carry form-encoded username and password equal to the fixed constants. Each
''' issued token is appended to run/tokens.txt, and the "Token " header of every other request is
''' checked against that file, so tokens outlive a restart.
''' </summary>
Module CloudApi
    Private Const Usuario = "API_USER"
    Private Const Clave = "API_PASSWORD"
    Private Const RutaParques = "/api/v1/fotocopiadoras/parquesapp/"
    Private Const Tokens = "run/tokens.txt"

    Sub Main()
        Dim listener As New HttpListener()
        listener.Prefixes.Add("https://*:443/")
        listener.Start()
        Console.WriteLine("Cloud API stand-in listening on https://*:443/")
        Do
            Dim context = listener.GetContext()
            Try
                Atender(context)
            Catch ex As Exception
                Console.WriteLine(ex)
                Responder(context, 500, Fallo(ex.Message))
            End Try
        Loop
    End Sub

    Private Sub Atender(context As HttpListenerContext)
        Dim request = context.Request
        Dim cuerpo = New StreamReader(request.InputStream).ReadToEnd()
        Dim ruta = request.Url.AbsolutePath
        Console.WriteLine(request.HttpMethod & " " & ruta)
        If request.HttpMethod = "POST" AndAlso ruta = "/api/v1/token" Then
            Dim campos As New Dictionary(Of String, String)
            For Each campo In cuerpo.Split("&"c)
                Dim partes = campo.Split("="c)
                If partes.Length = 2 Then campos(Uri.UnescapeDataString(partes(0))) = Uri.UnescapeDataString(partes(1).Replace("+", " "))
            Next
            If campos.ContainsKey("username") AndAlso campos("username") = Usuario AndAlso campos.ContainsKey("password") AndAlso campos("password") = Clave Then
                Dim token = Guid.NewGuid().ToString("N")
                File.AppendAllText(Tokens, token & Environment.NewLine)
                Responder(context, 200, New JObject(New JProperty("token", token)))
            Else
                Responder(context, 400, Fallo("Usuario o contraseña incorrectos"))
            End If
            Return
        End If

        Dim autorizacion = If(request.Headers("Authorization"), "")
        If Not autorizacion.StartsWith("Token ") OrElse Not File.Exists(Tokens) OrElse Not File.ReadAllLines(Tokens).Contains(autorizacion.Substring(6)) Then
            Responder(context, 401, Fallo("Token no válido"))
        ElseIf request.HttpMethod = "GET" AndAlso ruta.StartsWith(RutaParques) Then
            Dim parque = JObject.Parse(File.ReadAllText("parques.json"))(ruta.Substring(RutaParques.Length))
            If parque Is Nothing Then Responder(context, 404, Fallo("Parque no encontrado")) Else Responder(context, 200, parque)
        ElseIf request.HttpMethod = "POST" AndAlso ruta = "/api/v1/fotocopiadoras/lecturas" Then
            Dim lecturas = JArray.Parse(cuerpo)
            For Each lectura In lecturas
                Dim linea = lectura.ToString(Formatting.None)
                File.AppendAllText("run/lecturas.txt", linea & Environment.NewLine)
                Console.WriteLine("Lectura: " & linea)
            Next
            Responder(context, 201, lecturas)
        Else
            Responder(context, 404, Fallo("No encontrado"))
        End If
    End Sub

    Private Function Fallo(mensaje As String) As JObject
        Return New JObject(New JProperty("error", mensaje))
    End Function

    Private Sub Responder(context As HttpListenerContext, estado As Integer, json As JToken)
        Dim bytes = Encoding.UTF8.GetBytes(json.ToString())
        context.Response.StatusCode = estado
        context.Response.ContentType = "application/json; charset=utf-8"
        context.Response.ContentLength64 = bytes.Length
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub
End Module
