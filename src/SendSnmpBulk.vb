' Reads SNMP data from a host and mails or logs it. GetSnmpWalkHost and GetSnmpBulkHost each turn
' an SNMP subtree into one text line per OID. EnviarResultadosSnmpWalk runs the bulk reader and
' passes the joined lines to EnviarCorreo, which sends over SMTP and, if sending fails, writes the
' error through WriteToFile and the console.
Imports System.Net.Mail
Imports System.IO
Imports SnmpSharpNet

Module SendSnmpBulk

    Public Function GetSnmpWalkHost(ByVal host As String, oid As String, Optional community As String = "public") As List(Of String)
        ' Create SimpleSnmp class instance:
        Dim snmpObj As New SimpleSnmp(host, community)
        Dim val = New List(Of String)
        If Not snmpObj.Valid Then
            ' An invalid session returns Nothing rather than an empty list, so callers must test
            ' for Nothing.
            Return Nothing
        End If
        ' A Dictionary containing the results from Walk method:
        Dim result As Dictionary(Of Oid, AsnType) = snmpObj.Walk(SnmpVersion.Ver2, oid)
        If result IsNot Nothing Then
            For Each kvp As KeyValuePair(Of Oid, AsnType) In result
                ' Lines here put " | " between OID and value, unlike the " = " of GetSnmpBulkHost.
                val.Add(kvp.Key.ToString & " | " & kvp.Value.ToString)
            Next
            Return val
        Else
            Return Nothing
        End If
    End Function

    Public Function GetSnmpBulkHost(ByVal host As String, oid As String, Optional community As String = "public") As List(Of String)
        Dim snmpObj As New SimpleSnmp(host, community)
        Dim val = New List(Of String)

        Dim oidRoot As New Oid(oid)
        Dim oidLast As Oid = oidRoot
        Dim SeguirBuscando As Boolean = True

        If Not snmpObj.Valid Then
            Return Nothing
        End If

        ' Each GetBulk request asks for up to 20 successors of oidLast, with no non-repeating
        ' variables.
        snmpObj.NonRepeaters = 0
        snmpObj.MaxRepetitions = 20

        Do While SeguirBuscando
            ' Each pass resumes after the last in-subtree OID seen, so the read moves forward in
            ' blocks of up to 20.
            Dim result As Dictionary(Of Oid, AsnType) = snmpObj.GetBulk(New String() {oidLast.ToString()})
            If Not result Is Nothing Then
                For Each kvp As KeyValuePair(Of Oid, AsnType) In result
                    ' For example, with root 1.2 and a block holding 1.2.1, 1.2.2 and 1.3.0, the
                    ' first two are added, oidLast becomes 1.2.2, and 1.3.0 ends the loop after
                    ' this block.
                    If (oidRoot.IsRootOf(kvp.Key)) Then
                        val.Add(kvp.Key.ToString & " = " & kvp.Value.ToString)
                        oidLast = kvp.Key
                    Else
                        SeguirBuscando = False
                    End If
                Next
            Else
                SeguirBuscando = False
            End If
        Loop
        ' An empty list comes back when the first response is Nothing or holds no key under the
        ' root.
        Return val
    End Function

    Public Sub EnviarResultadosSnmpWalk(ByVal host As String, oid As String, Optional community As String = "public")
        ' A Nothing result sends no mail, while an empty list still sends a body with only the
        ' header line.
        Dim list As List(Of String) = GetSnmpBulkHost(host, oid, community)
        ' Crear el cuerpo del correo con los resultados de SNMP Bulk
        If list IsNot Nothing Then
            Dim cuerpo As String = "Resultados del SNMP Bulk:" & Environment.NewLine
            For Each resultado As String In list
                cuerpo &= resultado & Environment.NewLine
            Next
            Dim destinatario As String = "avisos@example.com"
            ' Llamar a la función para enviar el correo
            EnviarCorreo(destinatario, "Resultado SNMP Bulk " & Servidores.servidor & " " & host & " zCMDSnmpWalk OID: " & oid, cuerpo)
        End If
    End Sub


    Sub WriteToFile(ByVal text As String)
        Dim path As String = "C:\SWLogContadorImpresoras.txt"
        Using writer As New StreamWriter(path, append:=True)
            ' A {0} in text is replaced by the current time, and text without {0} is written with
            ' no timestamp.
            writer.WriteLine(String.Format(text, DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss tt")))
            writer.Close()
        End Using
    End Sub

    Public Sub EnviarCorreo(destinatario As String, asunto As String, cuerpo As String)

        ' Configurar el cliente SMTP
        Dim smtpClient As New SmtpClient()
        smtpClient.Host = "smtp.correo.example"
        smtpClient.Port = 587
        smtpClient.Credentials = New Net.NetworkCredential("notificaciones@example.com", "SMTP_PASSWORD")
        smtpClient.EnableSsl = True

        ' The callback is set on the process-wide ServicePointManager, so it decides certificate
        ' checks for every later connection in the process, not just this one.
        Net.ServicePointManager.ServerCertificateValidationCallback = New Net.Security.RemoteCertificateValidationCallback(AddressOf ValidateServerCertificate)

        ' Configurar el mensaje
        Dim mailMessage As New MailMessage()
        mailMessage.From = New MailAddress("avisos@example.com")
        mailMessage.To.Add(destinatario)
        mailMessage.Subject = asunto
        mailMessage.Body = cuerpo
        mailMessage.Priority = MailPriority.Normal

        ' Enviar el mensaje
        Try
            ' A send failure is logged and swallowed, so callers get no exception or result back.
            smtpClient.Send(mailMessage)
        Catch ex As Exception
            WriteToFile(ex.Message)
            Console.WriteLine("Error al enviar el correo: " & ex.Message)
        Finally
            mailMessage.Dispose()
            smtpClient.Dispose()
        End Try
    End Sub


    ' Función de devolución de llamada para validar el certificado del servidor
    Private Function ValidateServerCertificate(sender As Object, certificate As Security.Cryptography.X509Certificates.X509Certificate, chain As Security.Cryptography.X509Certificates.X509Chain, sslPolicyErrors As Net.Security.SslPolicyErrors) As Boolean
        ' Acepta el certificado solo si no hay errores de validación
        Return sslPolicyErrors = Net.Security.SslPolicyErrors.None
    End Function
End Module
