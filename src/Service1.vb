Imports Newtonsoft.Json
Imports System.IO
Imports System.Threading
Imports System.Configuration
Imports System.ServiceProcess

''' <summary>
''' Runs the fleet reading on a one-shot timer that is re-armed after each successful run.
''' </summary>
Public Class Service1
    Dim conf As Configuration
    Private Schedular As Timer
    Private RetrySchedular As Timer
    Private Const RetryInterval = 5
    Public Sub New()
        MyBase.New()
        ' SetAppSettings compares against this copy of the exe's config.
        conf = ConfigurationManager.OpenExeConfiguration(Me.GetType().Assembly.Location)
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Writes only when the key and value are non-empty and differ from the stored value. The key
    ''' must already exist in appSettings.
    ''' </summary>
    Public Sub SetAppSettings(clave As String, valor As String)
        ' Verificar si el valor ya está presente
        If Not String.IsNullOrEmpty(clave) And Not String.IsNullOrEmpty(valor) And Not conf.AppSettings.Settings(clave).Value = valor Then
            ' Cargar la configuración del archivo de configuración
            conf = ConfigurationManager.OpenExeConfiguration(Me.GetType().Assembly.Location)

            ' Modificar un valor de la sección "appSettings"
            conf.AppSettings.Settings(clave).Value = valor

            ' Guardar los cambios en el archivo de configuración
            Try
                conf.Save(ConfigurationSaveMode.Modified)
                ' Needed so later reads through ConfigurationManager.AppSettings see the new value
                ' instead of the cached one.
                ConfigurationManager.RefreshSection("appSettings")
            Catch ex As ConfigurationErrorsException
                ' Si la fuente del evento no existe, intentar crearla
                If Not EventLog.SourceExists("CaldeRio") Then
                    EventLog.CreateEventSource("CaldeRio", "Application")
                End If

                ' Escribir un mensaje de error en el registro de eventos
                EventLog.WriteEntry("CaldeRio", "Error al realizar la operación: " & ex.ToString(), EventLogEntryType.Error)
            End Try
        End If

    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        Dim ProximaLectura = ConfigurationManager.AppSettings("ProximaLectura")
        ' This literal marks that no reading has been scheduled yet. The stored value is written
        ' and parsed here as dd-MM-yyyy HH:mm, whatever the current culture.
        If Not ProximaLectura = "dd/MM/yyyy HH:mm" Then
            ' A reading time that passed while the service was stopped is caught up right away.
            ' This happens synchronously inside OnStart.
            If Date.Now > Date.ParseExact(ProximaLectura, "dd-MM-yyyy HH:mm", Globalization.CultureInfo.InvariantCulture) Then
                GetPostDataCloud.LecturaMaquinasParque(ConfigurationManager.AppSettings("Parque"), ConfigurationManager.AppSettings("Token"))
            End If
        End If
        ScheduleService()
    End Sub

    Protected Overrides Sub OnStop()
        Schedular.Dispose()
    End Sub

    Public Sub ScheduleService()
        Try
            Schedular = New Timer(New TimerCallback(AddressOf SchedularCallback))
            ' Mode must be DAILY, MONTH or INTERVAL. Any other value leaves scheduledTime at
            ' MinValue, and the resulting due time ends in the catch block.
            Dim mode = ConfigurationManager.AppSettings("Mode").ToUpper()

            'Get the Scheduled Time from AppSettings
            Dim scheduledTime As DateTime = DateTime.MinValue
            If mode = "DAILY" Then
                'Get the Scheduled Time from AppSettings.
                scheduledTime = DateTime.Parse(ConfigurationManager.AppSettings("ScheduledTime"))
                If Date.Now > scheduledTime Then
                    'If Scheduled Time is passed set Schedule for the next day.
                    scheduledTime = scheduledTime.AddDays(1)
                End If
            End If

            If mode = "MONTH" Then
                'Get the Scheduled Time from AppSettings.
                scheduledTime = DateTime.Parse(ConfigurationManager.AppSettings("ScheduledTime"))
                If Date.Now > scheduledTime Then
                    'If Scheduled Time is passed set Schedule 30 days later.
                    scheduledTime = scheduledTime.AddDays(30)
                End If
            End If

            If mode = "INTERVAL" Then
                'Get the interval in minutes from AppSettings.
                Dim IntervalMinutes As Integer = Convert.ToInt32(ConfigurationManager.AppSettings("IntervalMinutes"))

                'Set the Scheduled Time by adding the Interval to Current Time.
                scheduledTime = DateTime.Now.AddMinutes(IntervalMinutes)
                If DateTime.Now > scheduledTime Then
                    'If Scheduled Time is passed set Schedule for the next Interval.
                    scheduledTime = scheduledTime.AddMinutes(IntervalMinutes)
                End If
            End If

            Dim timeSpan As TimeSpan = scheduledTime.Subtract(DateTime.Now)
            Dim schedule As String = String.Format("{0} day(s) {1} hour(s) {2} minute(s) {3} seconds(s)", timeSpan.Days, timeSpan.Hours, timeSpan.Minutes, timeSpan.Seconds)

            ' OnStart reads this value to detect a missed reading.
            SetAppSettings("ProximaLectura", scheduledTime.ToString("dd-MM-yyyy HH:mm", Globalization.CultureInfo.InvariantCulture))

            'Get the difference in Milliseconds between the Scheduled and Current Time.
            Dim dueTime As Integer = Convert.ToInt32(timeSpan.TotalMilliseconds)

            'Change the Timer's Due Time.
            Schedular.Change(dueTime, Timeout.Infinite)
            ' The timer is replaced on every call and stays idle until Change is called on it.
            RetrySchedular = New Timer(New TimerCallback(AddressOf RetrySchedularCallback))

        Catch ex As Exception
            If Not EventLog.SourceExists("CaldeRio") Then
                EventLog.CreateEventSource("CaldeRio", "Application")
            End If

            ' Escribir un mensaje de error en el registro de eventos
            EventLog.WriteEntry("CaldeRio", "Error al realizar la operación: " & ex.ToString(), EventLogEntryType.Error)
            ' Stops this service under its installed name, not the designer's ServiceName.
            Using stoppingController As New ServiceController("CaldeRio")
                stoppingController.Stop()
            End Using
        End Try
    End Sub

    Private Sub SchedularCallback(e As Object)
        Try
            GetPostDataCloud.LecturaMaquinasParque(ConfigurationManager.AppSettings("Parque"), ConfigurationManager.AppSettings("Token"))
            ScheduleService()
            ' Runs after ScheduleService, so it cancels the newly created retry timer.
            RetrySchedular.Change(Timeout.Infinite, Timeout.Infinite)
        Catch ex As Exception
            ' Retries after RetryInterval minutes. The retry only recomputes the schedule and does
            ' not repeat the reading.
            RetrySchedular.Change(TimeSpan.FromMinutes(RetryInterval), Timeout.InfiniteTimeSpan)
        End Try

    End Sub

    Private Sub RetrySchedularCallback(e As Object)
        ScheduleService()
    End Sub

    ''' <summary>
    ''' Same format-string rule as the module's WriteToFile.
    ''' </summary>
    Sub WriteToFile(ByVal text As String)
        Dim path As String = "C:\SWLogContadorImpresoras.txt"
        Using writer As New StreamWriter(path, append:=True)
            writer.WriteLine(String.Format(text, DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss tt")))
            writer.Close()
        End Using
    End Sub

End Class
