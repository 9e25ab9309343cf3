' Stand-in for the Nemiro.OAuth library (no registry serves it): only the members that the service
' calls, doing real HTTP with HttpWebRequest.
Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json.Linq

''' <summary>Values sent as the request body, one after another.</summary>
Public Class HttpParameterCollection
    Inherits List(Of String)
End Class

Public Class RequestException
    Inherits Exception

    Public Sub New(message As String, inner As Exception)
        MyBase.New(message, inner)
    End Sub
End Class

''' <summary>An answer: its status and body; a JSON object body can be read by name.</summary>
Public Class RequestResult
    Public ReadOnly Property StatusCode As Integer
    Private ReadOnly cuerpo As String
    Private ReadOnly objeto As JObject

    Public Sub New(statusCode As Integer, cuerpo As String)
        Me.StatusCode = statusCode
        Me.cuerpo = cuerpo
        Try
            objeto = TryCast(JToken.Parse(cuerpo), JObject)
        Catch ex As Exception
            objeto = Nothing
        End Try
    End Sub

    Public Function ContainsKey(name As String) As Boolean
        Return objeto IsNot Nothing AndAlso objeto.ContainsKey(name)
    End Function

    Default Public ReadOnly Property Item(name As String) As JToken
        Get
            Return objeto(name)
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return cuerpo
    End Function

    Public Shared Widening Operator CType(result As RequestResult) As String
        Return result.cuerpo
    End Operator
End Class

Public Class OAuthUtility

    Public Shared Function [Get](endpoint As String, parameters As HttpParameterCollection, authorization As Object, headers As NameValueCollection) As RequestResult
        ' Parameters and authorization are ignored here, so nothing is added to the query string
        ' or the Authorization header as the library would do. Callers must put any Authorization
        ' in headers.
        Return Enviar("GET", endpoint, Nothing, headers, Nothing, True, False, -1)
    End Function

    ''' <summary>Posts the collection's values as the body.</summary>
    Public Shared Function Post(endpoint As String, parameters As HttpParameterCollection, authorization As Object, headers As NameValueCollection, contentType As String, accessToken As Object, allowWriteStreamBuffering As Boolean, allowSendChunked As Boolean, Optional contentLength As Long = -1) As RequestResult
        ' Authorization and accessToken are ignored here too.
        Return Enviar("POST", endpoint, Encoding.UTF8.GetBytes(String.Concat(parameters)), headers, contentType, allowWriteStreamBuffering, allowSendChunked, contentLength)
    End Function

    ''' <summary>Posts the fields as a form.</summary>
    Public Shared Function Post(endpoint As String, parameters As NameValueCollection, authorization As Object, headers As NameValueCollection, contentType As String, accessToken As Object, allowWriteStreamBuffering As Boolean, allowSendChunked As Boolean) As RequestResult
        Dim campos As New List(Of String)
        For Each nombre As String In parameters
            campos.Add(Uri.EscapeDataString(nombre) & "=" & Uri.EscapeDataString(parameters(nombre)))
        Next
        Return Enviar("POST", endpoint, Encoding.UTF8.GetBytes(String.Join("&", campos)), headers, If(contentType, "application/x-www-form-urlencoded"), allowWriteStreamBuffering, allowSendChunked, -1)
    End Function

    ''' <summary>An answer that is not 2xx comes back as a result; a failed connection throws.</summary>
    Private Shared Function Enviar(method As String, endpoint As String, body As Byte(), headers As NameValueCollection, contentType As String, allowWriteStreamBuffering As Boolean, allowSendChunked As Boolean, contentLength As Long) As RequestResult
        Dim request = CType(WebRequest.Create(endpoint), HttpWebRequest)
        request.Method = method
        request.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
        If headers IsNot Nothing Then request.Headers.Add(headers)
        Try
            If body IsNot Nothing Then
                request.ContentType = contentType
                request.AllowWriteStreamBuffering = allowWriteStreamBuffering
                request.SendChunked = allowSendChunked
                If Not allowSendChunked Then request.ContentLength = If(contentLength >= 0, contentLength, body.Length)
                Using stream = request.GetRequestStream()
                    stream.Write(body, 0, body.Length)
                End Using
            End If
            Return Leer(CType(request.GetResponse(), HttpWebResponse))
        Catch ex As WebException When ex.Response IsNot Nothing
            Return Leer(CType(ex.Response, HttpWebResponse))
        Catch ex As WebException
            Throw New RequestException(ex.Message, ex)
        End Try
    End Function

    Private Shared Function Leer(response As HttpWebResponse) As RequestResult
        Using response
            Dim reader As New StreamReader(response.GetResponseStream())
            Return New RequestResult(CInt(response.StatusCode), reader.ReadToEnd())
        End Using
    End Function
End Class
