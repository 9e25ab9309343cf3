Imports System.Configuration
Imports System.IO
Imports System.Text
Imports ServicioWindows
Imports Xunit

''' <summary>Needs the stand-ins that stubs/prepare.sh starts.</summary>
Public Class StandInsTests
    Private Shared ReadOnly binarios As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>What the stand-in appends to stubs/run/archivo while accion runs.</summary>
    Private Shared Function Recibido(archivo As String, accion As Action) As String
        Dim ruta = Path.Combine(binarios, "../../../../stubs/run", archivo)
        ' A missing file counts as length 0, so everything written during accion is returned.
        Dim antes = If(File.Exists(ruta), New FileInfo(ruta).Length, 0)
        accion()
        Dim bytes = File.ReadAllBytes(ruta)
        ' Only the bytes appended after antes are decoded, so earlier runs' lines do not count.
        Return Encoding.UTF8.GetString(bytes, CInt(antes), CInt(bytes.Length - antes))
    End Function

    Private Shared Function TokenCifrado() As String
        Return Encriptacion.Encriptar(GetPostDataCloud.ObtenerToken(Servidores.servidor_token, Servidores.user, Servidores.pass))
    End Function

    <Fact>
    Public Sub LecturaDelParqueLlegaALaNube()
        Dim token = TokenCifrado()
        Dim lecturas = Recibido("lecturas.txt", Sub() GetPostDataCloud.LecturaMaquinasParque("1", token))
        ' AppendAllText writes Environment.NewLine, which is a line feed under Mono, so splitting
        ' on vbLf gives one entry per reading.
        Assert.Equal(3, lecturas.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Length)
        Assert.Contains("{""maquina_parque"":7,""valor"":""SN-TEST-0001"",""oid"":1}", lecturas)
        Assert.Contains("{""maquina_parque"":7,""valor"":""123456"",""oid"":2}", lecturas)
        Dim conf = ConfigurationManager.OpenExeConfiguration(GetType(Service1).Assembly.Location)
        Assert.Equal("45", conf.AppSettings.Settings("IntervalMinutes").Value)
    End Sub

    <Fact>
    Public Sub ListadoBulkLlegaPorCorreo()
        Dim correo = Recibido("correos.txt", Sub() SendSnmpBulk.EnviarResultadosSnmpWalk("127.0.0.1", "1.3.6.1.2.1.1"))
        ' Only lines of the form "OID = value" are kept, which drops the separator and any header
        ' lines.
        Dim lineas = correo.Split({vbCrLf}, StringSplitOptions.None).Where(Function(l) l.Contains(" = ")).ToList()
        Assert.Contains("1.3.6.1.2.1.1.1.0 = Copiadora de pruebas", lineas)
        Assert.True(lineas.Count > 20)
        Assert.All(lineas, Sub(l) Assert.StartsWith("1.3.6.1.2.1.1.", l))
    End Sub

    <Fact>
    Public Sub WalkDaElSubarbolYNadaSinAgente()
        Dim lineas = SendSnmpBulk.GetSnmpWalkHost("127.0.0.1", "1.3.6.1.2.1.1")
        Assert.Contains("1.3.6.1.2.1.1.1.0 | Copiadora de pruebas", lineas)
        Assert.True(lineas.Count > 20)
        Assert.All(lineas, Sub(l) Assert.StartsWith("1.3.6.1.2.1.1.", l))
        ' An address where no agent answers must give Nothing, not an empty list.
        Assert.Null(SendSnmpBulk.GetSnmpWalkHost("127.0.0.2", "1.3.6.1.2.1.1"))
    End Sub

    <Fact>
    Public Sub TokenNoEmitidoNoDaDatos()
        Assert.Null(GetPostDataCloud.ObtenerDatos(New Uri(Servidores.servidor_parque & "1"), Encriptacion.Encriptar("nunca-emitido")))
    End Sub

    <Fact>
    Public Sub InstaladorGuardaParqueYToken()
        ' A fresh folder means the installer writes to a copy of the config, leaving the one in
        ' the test binaries untouched.
        Dim carpeta = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
        For Each archivo In {"ServicioWindows.exe", "ServicioWindows.exe.config", "Newtonsoft.Json.dll", "SnmpSharpNet.dll", "Nemiro.OAuth.dll"}
            File.Copy(Path.Combine(binarios, archivo), Path.Combine(carpeta, archivo))
        Next
        Dim exe = Path.Combine(carpeta, "ServicioWindows.exe")
        Dim inicio As New ProcessStartInfo("mono", String.Format("""{0}"" /SETUPTXTIDPARQUE=1 ""{1}""", Path.Combine(binarios, "InstallUtil.exe"), exe))
        inicio.UseShellExecute = False
        inicio.RedirectStandardOutput = True
        Using proceso = Process.Start(inicio)
            Dim salida = proceso.StandardOutput.ReadToEnd()
            proceso.WaitForExit()
            Assert.Contains("AfterInstall of service CaldeRio", salida)
        End Using
        Dim ajustes = ConfigurationManager.OpenExeConfiguration(exe).AppSettings.Settings
        Assert.Equal("1", ajustes("Parque").Value)
        Assert.NotNull(GetPostDataCloud.ObtenerDatos(New Uri(Servidores.servidor_parque & "1"), ajustes("Token").Value))
    End Sub
End Class
