' Stand-in for the mail server smtp.correo.example:587 that SendSnmpBulk.vb sends through: SMTP on
' this machine with STARTTLS (stubs/run/server.pfx) and AUTH, writing each message to
' stubs/run/correos.txt. Run from the stubs folder.
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

Module MailServer
    Private Const Usuario = "notificaciones@example.com"
    Private Const Clave = "SMTP_PASSWORD"
    Private ReadOnly certificado As New X509Certificate2("run/server.pfx", "")
    Private lector As StreamReader
    Private escritor As StreamWriter

    Sub Main()
        Dim listener As New TcpListener(IPAddress.Loopback, 587)
        listener.Start()
        Console.WriteLine("Mail stand-in listening on 127.0.0.1:587")
        Do
            Using cliente = listener.AcceptTcpClient()
                Try
                    Atender(cliente.GetStream())
                Catch ex As Exception
                    Console.WriteLine(ex)
                End Try
            End Using
        Loop
    End Sub

    Private Sub Usar(red As Stream)
        lector = New StreamReader(red, Encoding.ASCII)
        escritor = New StreamWriter(red, Encoding.ASCII) With {.AutoFlush = True, .NewLine = vbCrLf}
    End Sub

    Private Function Preguntar(respuesta As String) As String
        escritor.WriteLine(respuesta)
        Return Encoding.UTF8.GetString(Convert.FromBase64String(lector.ReadLine()))
    End Function

    Private Sub Atender(red As Stream)
        Usar(red)
        escritor.WriteLine("220 smtp.correo.example ESMTP")
        Dim tls = False, autenticado = False
        Do
            Dim linea = lector.ReadLine()
            If linea Is Nothing Then Return
            Dim orden = linea.ToUpperInvariant()
            If orden.StartsWith("EHLO") OrElse orden.StartsWith("HELO") Then
                escritor.WriteLine("250-smtp.correo.example")
                escritor.WriteLine(If(tls, "250 AUTH LOGIN PLAIN", "250 STARTTLS"))
            ElseIf orden = "STARTTLS" AndAlso Not tls Then
                escritor.WriteLine("220 2.0.0 Ready to start TLS")
                Dim ssl As New SslStream(red)
                ssl.AuthenticateAsServer(certificado)
                Usar(ssl)
                tls = True
            ElseIf orden.StartsWith("AUTH ") AndAlso tls Then
                Dim credenciales As String()
                If orden.StartsWith("AUTH PLAIN") Then
                    Dim datos = linea.Substring(10).Trim()
                    credenciales = If(datos = "", Preguntar("334 "), Encoding.UTF8.GetString(Convert.FromBase64String(datos))).Split(ChrW(0)).Skip(1).ToArray()
                Else
                    credenciales = {Preguntar("334 VXNlcm5hbWU6"), Preguntar("334 UGFzc3dvcmQ6")}
                End If
                autenticado = credenciales.Length = 2 AndAlso credenciales(0) = Usuario AndAlso credenciales(1) = Clave
                escritor.WriteLine(If(autenticado, "235 2.7.0 Authentication successful", "535 5.7.8 Authentication credentials invalid"))
            ElseIf orden.StartsWith("MAIL FROM:") OrElse orden.StartsWith("RCPT TO:") Then
                ' MAIL FROM and RCPT TO get 250 in any order and for any address once
                ' authenticated, and DATA needs no recipient first, whereas a standard SMTP server
                ' answers 503 to commands out of sequence.
                escritor.WriteLine(If(autenticado, "250 2.1.0 OK", "530 5.7.0 Authentication required"))
            ElseIf orden = "DATA" AndAlso autenticado Then
                escritor.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                Dim mensaje As New StringBuilder("----- " & DateTime.Now.ToString("s") & vbCrLf)
                linea = lector.ReadLine()
                Do Until linea = "."
                    mensaje.Append(If(linea.StartsWith("."), linea.Substring(1), linea)).Append(vbCrLf)
                    linea = lector.ReadLine()
                Loop
                File.AppendAllText("run/correos.txt", mensaje.ToString())
                Console.Write(mensaje)
                escritor.WriteLine("250 2.0.0 Message accepted")
            ElseIf orden = "QUIT" Then
                escritor.WriteLine("221 2.0.0 Bye")
                Return
            ElseIf orden = "RSET" OrElse orden = "NOOP" Then
                escritor.WriteLine("250 2.0.0 OK")
            Else
                escritor.WriteLine("502 5.5.2 Command not recognized")
            End If
        Loop
    End Sub
End Module
