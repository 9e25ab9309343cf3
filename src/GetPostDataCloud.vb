Imports Newtonsoft.Json
Imports Nemiro.OAuth
Imports ServicioWindows.JsonModelsCloud
Imports Newtonsoft.Json.Linq
Imports SnmpSharpNet
Imports System.Text.RegularExpressions
Imports System.Net

Module GetPostDataCloud

	Private Sub Log(ByVal message As String)
		' Each call opens the file, appends one timestamped line and closes it again. A write
		' failure throws back to whoever called Log.
		IO.File.AppendAllText("C:\SWLogContadorImpresoras.txt", DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss tt") & " " & message & Environment.NewLine)
	End Sub

	''' <summary>
	''' Fetches one park's machine list and reads each machine's OIDs over SNMP. It then posts all
	''' the readings in a single JSON array. The token stays encrypted here; ObtenerDatos and
	''' EnviarDatos each decrypt their own copy. Every exception is logged and swallowed.
	''' </summary>
	Public Sub LecturaMaquinasParque(idParque As String, tokenEncriptado As String)
		Try
			Dim uriLecturas As New Uri(Servidores.servidor_lecturas)
			Dim uriParques As New Uri(Servidores.servidor_parque + idParque)
			Log("Obteniendo datos de: " & uriParques.ToString())

			Dim dataJsonParque As String = ObtenerDatos(uriParques, tokenEncriptado)

			' ObtenerDatos returns Nothing both when the request fails and when the response
			' contains an "error" key, so this one check covers both cases.
			If IsNothing(dataJsonParque) Then
				Log("No se pudieron obtener datos del servidor.")
				Return
			End If

			Log("Datos obtenidos correctamente. Deserializando JSON...")
			Dim maquinasParque As Maquinas = JsonConvert.DeserializeObject(Of Maquinas)(dataJsonParque)
			If IsNothing(maquinasParque) Then
				Log("Error al deserializar los datos JSON.")
				Return
			End If

			' If the JSON has no maquinas array, the property is Nothing. Count then throws, and
			' the run ends in the Catch below.
			Log("JSON deserializado correctamente. Número de máquinas: " & maquinasParque.maquinas.Count)

			Dim jsonLecturas As New JArray

			Dim service As New Service1()

			' Verificar si hay un cambio de intervalo
			If maquinasParque.intervalo > 0 Then
				' An intervalo that is missing deserializes to 0. A value of 0 or less leaves the
				' stored interval unchanged.
				Log("Actualizando intervalo del temporizador a: " & maquinasParque.intervalo)
				service.SetAppSettings("IntervalMinutes", maquinasParque.intervalo.ToString())
			End If

			Dim manejadorSnmp As New SNMPHandler()

			For Each maquinaParque In maquinasParque.maquinas
				Dim listOidsString As New List(Of String)
				' The map is keyed by OID text. If one machine lists the same OID twice, the later
				' item wins in the map, while the list keeps both copies and queries that OID
				' twice.
				Dim oidMap As New Dictionary(Of String, JsonModelsCloud.Oid)

				' Crear lista de OIDs y mapa para búsqueda rápida
				For Each oidItem In maquinaParque.oids
					listOidsString.Add(oidItem.oid)
					oidMap(oidItem.oid) = oidItem
				Next

				Log("Consultando " & listOidsString.Count & " OIDs para la máquina")
				' Nothing comes back only when SimpleSnmp reports the target invalid. Otherwise
				' the result is a dictionary, which may be empty if every OID failed.
				Dim resultadosSnmp = manejadorSnmp.GetMultipleSnmpValues(maquinaParque.ip, listOidsString)

				If resultadosSnmp IsNot Nothing Then
					Log("Resultados SNMP obtenidos. Número de resultados: " & resultadosSnmp.Count)

					For Each resultado In resultadosSnmp
						' Keys come from the response OID's ToString. A configured OID written in
						' a different textual form than that will not match, and it is logged as
						' not found.
						If oidMap.ContainsKey(resultado.Key) Then
							Dim oidObjeto As JsonModelsCloud.Oid = oidMap(resultado.Key)
							' Values are capped at 1024 characters. A 3000-character value keeps
							' its first 1024; a 10-character value is kept whole.
							Dim valorTruncado As String = resultado.Value.Substring(0, Math.Min(resultado.Value.Length, 1024))
							Log("Añadiendo resultado para OID: " & oidObjeto.id & ", Valor: " & valorTruncado)

							jsonLecturas.Add(New JObject(
                                New JProperty("maquina_parque", maquinaParque.id),
                                New JProperty("valor", valorTruncado),
                                New JProperty("oid", oidObjeto.id)))
							' For tipo 49, SendSnmpBulk also walks this OID with community
							' "public". The single reading above has already been added to
							' jsonLecturas.
							If oidObjeto.tipo = 49 Then
								SendSnmpBulk.EnviarResultadosSnmpWalk(maquinaParque.ip, oidObjeto.oid, "public")
							End If

						Else
							Log("OID no encontrado en el mapa: " & resultado.Key)
						End If
					Next
				Else
					Log("No se obtuvieron resultados SNMP para la máquina")
				End If
			Next


			' All machines share one request, and no POST is made when nothing was read.
			If jsonLecturas.Count > 0 Then
				Log("Enviando " & jsonLecturas.Count & " resultados al servidor")
				EnviarDatos(uriLecturas, jsonLecturas.ToString(), tokenEncriptado)
			Else
				Log("No hay resultados para enviar")
			End If

		Catch ex As Exception
			Log("Error en LecturaMaquinasParque: " & ex.Message)
			Log("StackTrace: " & ex.StackTrace)
		End Try
	End Sub


	''' <summary>
	''' Posts the JSON body with a "Token" Authorization header. The outcome is only logged; nothing
	''' is returned, so the caller cannot tell success from failure.
	''' </summary>
	Private Sub EnviarDatos(requestURL As Uri, jsonData As String, tokenEncriptado As String)
		Try
			Log("Iniciando envío de datos a: " & requestURL.ToString())
			Dim tokenDesencriptado As String = Encriptacion.Desencriptar(tokenEncriptado)


			Dim parsedParemetros As New HttpParameterCollection
			Log("JSON a enviar: " + jsonData)
			Dim bytesData() As Byte = System.Text.Encoding.UTF8.GetBytes(jsonData)

			parsedParemetros.Add(jsonData)
			Log("JSON a enviar: " + jsonData)
			' bytesData.Length is the UTF-8 byte count, not the character count. The two differ
			' for non-ASCII text: "ñ" is one character but two bytes.
			Dim result = OAuthUtility.Post(requestURL.ToString(), parsedParemetros, Nothing, New System.Collections.Specialized.NameValueCollection From {
									   {"Authorization", String.Format("Token {0}", tokenDesencriptado)},
									   {"Accept-Encoding", "gzip, deflate"}}, "application/json; charset=utf-8", Nothing, True, False, bytesData.Length)

			Log("Respuesta recibida. Código de estado: " & result.StatusCode)

			' Any 2xx status counts as success; for example, 201 passes and 302 does not.
			If 200 <= result.StatusCode AndAlso result.StatusCode < 300 Then
				Log("Datos enviados correctamente")
			Else
				Log("Error al enviar datos.")
				Log("Status Code: " & result.StatusCode)
				Log("Error al enviar datos. Respuesta: " & result.ToString)
			End If
		Catch ex As Exception
			Log("Error en EnviarDatos: " & ex.Message)
			Log("StackTrace: " & ex.StackTrace)
		End Try
	End Sub

	''' <summary>
	''' Returns the response text, or Nothing on a request error or an "error" key. Decryption
	''' happens outside the Try, so a bad token throws to the caller; LecturaMaquinasParque catches
	''' it.
	''' </summary>
	Public Function ObtenerDatos(requestUrl As Uri, tokenEncriptado As String) As String

		Dim tokenDesencriptado As String = Encriptacion.Desencriptar(tokenEncriptado)

		Try
			Dim result = OAuthUtility.Get(requestUrl.ToString, Nothing, Nothing,
					New System.Collections.Specialized.NameValueCollection From {{"Authorization", String.Format("Token {0}", tokenDesencriptado)}})

			If result.ContainsKey("error") = False Then
				Return result

			End If
		Catch Excp As Nemiro.OAuth.RequestException
			Log("Error en ObtenerDatos: " & Excp.Message)
		Catch ExpWeb As System.Net.WebException
			Log("Error en ObtenerDatos: " & ExpWeb.Message)
		Catch Ex As Exception
			Log("Error en ObtenerDatos: " & Ex.Message)
		End Try

		Return Nothing
	End Function

	''' <summary>
	''' Sends username and password as form fields and returns the response's "token" value. On
	''' failure it shows a message box and returns Nothing, so it needs a context where a dialog can
	''' appear.
	''' </summary>
	Public Function ObtenerToken(ByVal requestUrl As String, ByVal username As String, ByVal password As String) As String

		Dim parsedParametros As New System.Collections.Specialized.NameValueCollection
		parsedParametros.Add("username", username)
		parsedParametros.Add("password", password)

		Try
			Dim result = OAuthUtility.Post(requestUrl, parsedParametros, Nothing, Nothing, Nothing, Nothing, False, True)


			If result.ContainsKey("error") Then
				MsgBox("No se ha podido conectar con el servidor para identificarse. Servidor: " + Servidores.servidor, MsgBoxStyle.OkOnly)
			Else
				Return result("token").ToString()
			End If
		Catch Ex As Exception
			MsgBox("ERROR - CONEXIÓN INTERNET, no se ha podido conectar para la identificación del parque" + Environment.NewLine + Environment.NewLine + "      comprueba si se abre una página Web desde el navegador de este PC.", MsgBoxStyle.Information, "Comprobando conexión " & Servidores.servidor)
		End Try

		Return Nothing
	End Function

	Public Class SNMPHandler
		''' <summary>
		''' Reads one OID with SNMP v2 and returns its value with NUL characters stripped. It
		''' returns Nothing when the target is invalid or no value comes back. The timeout is in
		''' milliseconds.
		''' </summary>
		Function GetSnmpHost(host As String, oid As String, Optional community As String = "public", Optional timeout As Integer = 5000, Optional retries As Integer = 3) As String
			Dim snmpClient As New SimpleSnmp(host, community)
			snmpClient.Timeout = timeout
			snmpClient.Retry = retries

			' No request is sent when SimpleSnmp rejects the host or community.
			If Not snmpClient.Valid Then
				Return Nothing
			End If

			Dim result As Dictionary(Of SnmpSharpNet.Oid, AsnType) = snmpClient.Get(SnmpVersion.Ver2, {oid})

			If Not result Is Nothing AndAlso result.Count > 0 Then
				Return Regex.Replace(result.First().Value.ToString(), vbNullChar, String.Empty)
			Else
				Return Nothing
			End If
		End Function

		Function GetMultipleSnmpValues(host As String, oids As List(Of String), Optional community As String = "public", Optional timeout As Integer = 5000, Optional retries As Integer = 3) As Dictionary(Of String, String)
			Dim snmpClient As New SimpleSnmp(host, community)
			snmpClient.Timeout = timeout
			snmpClient.Retry = retries

			If Not snmpClient.Valid Then
				Log("SNMP conexión no válida")
				Return Nothing
			End If

			Dim resultados As New Dictionary(Of String, String)

			' Each OID is requested on its own. A failing or unanswered OID loses only its own
			' value, but it still costs its full timeout and retries before the next OID starts.
			For Each oidTexto As String In oids
				Try
					Dim result As Dictionary(Of SnmpSharpNet.Oid, AsnType) = snmpClient.Get(SnmpVersion.Ver2, {oidTexto})

					If Not result Is Nothing AndAlso result.Count > 0 Then
						Dim firstKeyValue As KeyValuePair(Of SnmpSharpNet.Oid, AsnType) = result.First()
						Dim sanitizedString As String = Regex.Replace(firstKeyValue.Value.ToString(), vbNullChar, String.Empty)
						' Add throws when the same OID is requested twice. The Catch logs the
						' error, and the first value is kept.
						resultados.Add(firstKeyValue.Key.ToString(), sanitizedString)
						Log("Dentro de MultipleSnmp: Value: " & sanitizedString & " Key: " & firstKeyValue.Key.ToString())
					Else
						Log("No se pudo obtener valor para OID: " & oidTexto)
					End If
				Catch ex As Exception
					Log("Error al procesar OID " & oidTexto & ": " & ex.Message)
				End Try
			Next

			Return resultados
		End Function

	End Class
End Module

Namespace JsonModelsCloud

	''' <summary>
	''' Shape of the park response. intervalo is 0 when the JSON omits it.
	''' </summary>
	Public Class Maquinas
		Public Property maquinas As Maquina()
		Public Property intervalo As Integer
	End Class

	Public Class Maquina
		Public Property id As Integer
		Public Property ip As String
		Public Property oids As Oid()
	End Class

	Public Class User
	End Class

	''' <summary>
	''' id is the server's identifier, sent back as "oid" in each reading. oid is the dotted text
	''' queried over SNMP. tipo 49 triggers an extra walk.
	''' </summary>
	Public Class Oid
		Public Property id As Integer
		Public Property oid As String
		Public Property tipo As Integer
	End Class

	''' <summary>
	''' Same fields as the JObject built for each reading in LecturaMaquinasParque.
	''' </summary>
	Public Class Lecturas
		Public Property maquina_parque As Integer
		Public Property oid As Integer
		Public Property valor As String
	End Class

	Public Class Token
		Public Property token As String
		Public Property user As User
	End Class

End Namespace
