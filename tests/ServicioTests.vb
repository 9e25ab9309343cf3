Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports ServicioWindows
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Tests run one at a time, as the assembly attribute above makes them, because each Programar run
''' writes ProximaLectura into the one shared ServicioWindows.exe.config and then reads it back, so
''' two runs at once could read each other's value.
''' </summary>
Public Class ServicioTests

    ''' <summary>
    ''' Runs ScheduleService (or accion) in a new domain whose own .config, which
    ''' ConfigurationManager.AppSettings reads, holds these appSettings (Mono reads that section
    ''' once a process), and returns
    ''' ProximaLectura as ScheduleService stored it in ServicioWindows.exe.config.
    ''' </summary>
    Private Shared Function Programar(ajustes As String, Optional accion As CrossAppDomainDelegate = Nothing) As Date
        Dim propia = Path.GetTempFileName()
        File.WriteAllText(propia, "<configuration><appSettings>" & ajustes & "</appSettings></configuration>")
        ' ApplicationBase stays the test folder so the new domain can load ServicioWindows.
        ' ConfigurationFile points at the temporary file, so that domain reads its own
        ' appSettings.
        Dim dominio = AppDomain.CreateDomain("servicio", Nothing, New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, .ConfigurationFile = propia})
        dominio.DoCallBack(If(accion, AddressOf Planificar))
        AppDomain.Unload(dominio)
        ' OpenExeConfiguration reads the file from disk again, which this process's cached
        ' AppSettings would not.
        Dim conf = ConfigurationManager.OpenExeConfiguration(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ServicioWindows.exe"))
        ' The stored text is day first and is parsed with the invariant culture, so the thread's
        ' culture cannot swap day and month.
        Return Date.ParseExact(conf.AppSettings.Settings("ProximaLectura").Value, "dd-MM-yyyy HH:mm", CultureInfo.InvariantCulture)
    End Function

    Private Shared Sub Planificar()
        ' Call lets a method of a newly created object be run as a statement.
        Call New Service1().ScheduleService()
    End Sub

    ''' <summary>OnStart as the service manager calls it, on a month-first culture.</summary>
    Private Shared Sub ArrancarEnIngles()
        ' On en-US, "28-12-…" parsed by the culture would mean month 28 and fail, which is the
        ' case this start covers.
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        ' OnStart is protected, so it is reached by reflection. Its one argument, an empty String
        ' array, is wrapped in the Object array that Invoke takes.
        GetType(Service1).GetMethod("OnStart", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(New Service1(), {New String() {}})
    End Sub

    <Fact>
    Public Sub TokenCifradoSeRecupera()
        Dim cifrado = Encriptacion.Encriptar("token-de-prueba")
        Assert.NotEqual("token-de-prueba", cifrado)
        Assert.Equal("token-de-prueba", Encriptacion.Desencriptar(cifrado))
    End Sub

    <Fact>
    Public Sub IntervaloGuardaProximaLecturaTrasLosMinutos()
        Dim antes = Date.Now
        Dim proxima = Programar("<add key=""Mode"" value=""INTERVAL"" /><add key=""IntervalMinutes"" value=""90"" />")
        ' The stored value keeps only minutes, hence the 89-minute lower bound. For example, antes
        ' at 10:00:40 gives 11:30:40, stored as 11:30. That is below antes + 90 but above antes +
        ' 89.
        Assert.InRange(proxima, antes.AddMinutes(89), Date.Now.AddMinutes(90))
        ' A stored day above 12 still starts the service on a month-first culture.
        Dim guardada = "28-12-" & (Date.Now.Year + 1) & " 08:00"
        proxima = Programar("<add key=""Mode"" value=""INTERVAL"" /><add key=""IntervalMinutes"" value=""90"" /><add key=""ProximaLectura"" value=""" & guardada & """ />", AddressOf ArrancarEnIngles)
        ' The stored date is a year ahead, yet the expected time is 90 minutes from now, so
        ' starting with it still ends with a fresh interval time stored.
        Assert.InRange(proxima, antes.AddMinutes(89), Date.Now.AddMinutes(90))
    End Sub

    <Fact>
    Public Sub DiarioPasadaLaHoraGuardaLaDelDiaSiguiente()
        ' An hour 30 minutes ago has already passed today. At 14:00 it is 13:30, and the next
        ' reading is expected at 13:30 tomorrow, inside the one-day range.
        Dim hora = Date.Now.AddMinutes(-30).ToString("HH:mm")
        Dim proxima = Programar("<add key=""Mode"" value=""DAILY"" /><add key=""ScheduledTime"" value=""" & hora & """ />")
        Assert.Equal(hora, proxima.ToString("HH:mm"))
        Assert.InRange(proxima, Date.Now, Date.Now.AddDays(1))
    End Sub
End Class
