' Stand-in for the SnmpSharpNet library (no registry serves it): only the members that the service
' calls. The SNMP work is handed to net-snmp's tools (Debian's package snmp), version 2c.
Imports System.Net
Imports System.Text.RegularExpressions

Public Enum SnmpVersion
    Ver1
    Ver2
End Enum

''' <summary>An OID as dotted numbers, without a leading dot.</summary>
Public Class Oid
    Private ReadOnly texto As String

    Public Sub New(oid As String)
        texto = oid.Trim().TrimStart("."c)
    End Sub

    Public Function IsRootOf(oid As Oid) As Boolean
        Return oid.texto.StartsWith(texto & ".")
    End Function

    Public Overrides Function ToString() As String
        Return texto
    End Function
End Class

''' <summary>A value as the agent's text, strings without their quotes.</summary>
Public Class AsnType
    Private ReadOnly texto As String

    Public Sub New(valor As String)
        If valor.Length > 1 AndAlso valor.StartsWith("""") AndAlso valor.EndsWith("""") Then valor = valor.Substring(1, valor.Length - 2)
        texto = valor
    End Sub

    Public Overrides Function ToString() As String
        Return texto
    End Function
End Class

Public Class SimpleSnmp
    Private ReadOnly host As String
    Private ReadOnly community As String
    Public Property Timeout As Integer = 2000
    Public Property Retry As Integer = 2
    Public Property NonRepeaters As Integer = 0
    Public Property MaxRepetitions As Integer = 10
    Public ReadOnly Property Valid As Boolean

    Public Sub New(host As String, community As String)
        Me.host = host
        Me.community = community
        Try
            Valid = Not String.IsNullOrEmpty(community) AndAlso Dns.GetHostAddresses(host).Length > 0
        Catch ex As Exception
            Valid = False
        End Try
    End Sub

    Public Function [Get](version As SnmpVersion, oids As String()) As Dictionary(Of Oid, AsnType)
        Return Ejecutar("snmpget", version, "", oids)
    End Function

    Public Function Walk(version As SnmpVersion, oid As String) As Dictionary(Of Oid, AsnType)
        Return Ejecutar("snmpwalk", version, "", {oid})
    End Function

    Public Function GetBulk(oids As String()) As Dictionary(Of Oid, AsnType)
        Return Ejecutar("snmpbulkget", SnmpVersion.Ver2, String.Format("-Cn{0} -Cr{1} ", NonRepeaters, MaxRepetitions), oids)
    End Function

    ''' <summary>
    ''' Runs one tool with -On -Oq: each line "OID value", a line without a leading dot continuing the
    ''' value above. Nothing when the agent gives no answer or only end-of-view entries.
    ''' </summary>
    Private Function Ejecutar(herramienta As String, version As SnmpVersion, opciones As String, oids As String()) As Dictionary(Of Oid, AsnType)
        Dim inicio As New ProcessStartInfo(herramienta, String.Format("-v {0} -c ""{1}"" -On -Oq -t {2} -r {3} {4}{5} {6}",
            If(version = SnmpVersion.Ver1, "1", "2c"), community, Math.Max(1, Timeout \ 1000), Retry, opciones, host, String.Join(" ", oids)))
        inicio.UseShellExecute = False
        inicio.RedirectStandardOutput = True
        inicio.RedirectStandardError = True
        Dim resultado As New Dictionary(Of Oid, AsnType)
        Using proceso = Process.Start(inicio)
            Dim salida = proceso.StandardOutput.ReadToEnd()
            proceso.StandardError.ReadToEnd()
            proceso.WaitForExit()
            If proceso.ExitCode <> 0 Then Return Nothing
            For Each entrada In Regex.Split(salida.TrimEnd(), "\n(?=\.)")
                Dim espacio = (entrada & " ").IndexOf(" "c)
                Dim valor = entrada.Substring(Math.Min(espacio + 1, entrada.Length))
                If entrada.StartsWith(".") AndAlso Not valor.StartsWith("No more variables left in this MIB View") Then resultado.Add(New Oid(entrada.Substring(0, espacio)), New AsnType(valor))
            Next
        End Using
        Return If(resultado.Count > 0, resultado, Nothing)
    End Function
End Class
