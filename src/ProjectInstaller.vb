Imports System.ComponentModel
Imports System.Configuration
Imports System.Configuration.Install
Imports System.ServiceProcess

<RunInstaller(True)>
Public Class ProjectInstaller
    Inherits Installer

    'Installer overrides Dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.ServiceProcessInstaller1 = New System.ServiceProcess.ServiceProcessInstaller()
        Me.ServiceInstaller1 = New System.ServiceProcess.ServiceInstaller()
        '
        'ServiceProcessInstaller1
        '
        Me.ServiceProcessInstaller1.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.ServiceProcessInstaller1.Password = Nothing
        Me.ServiceProcessInstaller1.Username = Nothing
        '
        'ServiceInstaller1
        '
        Me.ServiceInstaller1.DelayedAutoStart = True
        Me.ServiceInstaller1.Description = "Gestión de fotocopiadoras"
        Me.ServiceInstaller1.DisplayName = "Gestión de fotocopiadoras"
        Me.ServiceInstaller1.ServiceName = "CaldeRio"
        Me.ServiceInstaller1.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.ServiceProcessInstaller1, Me.ServiceInstaller1})

    End Sub

    Public WithEvents ServiceInstaller1 As ServiceInstaller
    Public WithEvents ServiceProcessInstaller1 As ServiceProcessInstaller

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add initialization code after the call to InitializeComponent

    End Sub

    Private Sub ServiceInstaller1_AfterInstall(sender As Object, e As InstallEventArgs) Handles ServiceInstaller1.AfterInstall
        ' Obtener el token después de la instalación
        Dim token = GetPostDataCloud.ObtenerToken(Servidores.servidor_token, Servidores.user, Servidores.pass)
        ' assemblypath is the installed exe, so this is the same .config that Service1 opens.
        ' Mode, ScheduledTime and ProximaLectura are not added here, so they must already be in
        ' that file.
        Dim conf As Configuration = ConfigurationManager.OpenExeConfiguration(Context.Parameters("assemblypath"))

        ' Modificar un valor de la sección "appSettings"
        conf.AppSettings.Settings.Add("Parque", Context.Parameters("SETUPTXTIDPARQUE"))
        conf.AppSettings.Settings.Add("Token", Encriptacion.Encriptar(If(token, "")))
        ' Guardar los cambios en el archivo de configuración
        conf.Save()

        ' Comprobar la impresora de prueba
        If Not Context.Parameters("SETUPTXTIPTEST") = "" Then
            Dim txtResult As String = ""
            Dim serial As String = ""
            Dim snmp As New GetPostDataCloud.SNMPHandler
            Try
                ' The value read is reported as the printer's serial number. An empty result is
                ' treated as an SNMP failure.
                serial = snmp.GetSnmpHost(Context.Parameters("SETUPTXTIPTEST"), "1.3.6.1.2.1.43.5.1.1.17.1", "public", 5000, 3)
                If serial = "" Then
                    txtResult = "ERROR - SNMP IMPRESORA " & Environment.NewLine &
                            "    verificar la IP," & Environment.NewLine &
                            "    si la impresora está encendida," & Environment.NewLine &
                            "    si está activado el SNMP en la impresora." & Environment.NewLine & Environment.NewLine & txtResult
                Else
                    ' Each check prepends its line, so the box lists ping first, then internet,
                    ' then SNMP.
                    txtResult = "OK - SNMP IMPRESORA correcto: " & serial & " (número de serie) " & Environment.NewLine & Environment.NewLine & txtResult
                End If
                If token = "" Then
                    txtResult = "ERROR - CONEXIÓN INTERNET, no se ha podido conectar" & Environment.NewLine &
                        "    añadir excepción en antivirus/cortafuegos, comprobar si abre una página Web desde el navegador." & Environment.NewLine & Environment.NewLine & txtResult
                Else
                    txtResult = "OK - CONEXIÓN INTERNET correcta " & Environment.NewLine & Environment.NewLine & txtResult
                End If
                ' Ping waits up to 2000 ms.
                If My.Computer.Network.Ping(Context.Parameters("SETUPTXTIPTEST"), 2000) = True Then
                    txtResult = "OK - PING IMPRESORA encontrada " & Environment.NewLine & Environment.NewLine & txtResult
                Else
                    txtResult = "ERROR - PING IMPRESORA NO encontrada " & Environment.NewLine &
                    "    verificar la IP," & Environment.NewLine &
                    "    si la impresora está encendida." & Environment.NewLine & Environment.NewLine & txtResult
                End If
                MsgBox(txtResult, MsgBoxStyle.Information + MsgBoxStyle.SystemModal + 131072, "Comprobando impresora " & Context.Parameters("SETUPTXTIPTEST"))
            Catch ex As Exception
                ' Errors in the checks are only shown, and installation continues.
                MsgBox(ex.ToString(), MsgBoxStyle.Critical + MsgBoxStyle.SystemModal + MsgBoxStyle.MsgBoxSetForeground)
            End Try
        End If

        ' Iniciar el servicio después de la instalación
        Dim serviceController As New ServiceController()
        serviceController.ServiceName = Me.ServiceInstaller1.ServiceName

        ' WaitForStatus gives up after 30 seconds. A start failure or timeout is rethrown, so the
        ' install reports the failure.
        If serviceController.Status = ServiceControllerStatus.Stopped Then
            Try
                serviceController.Start()
                serviceController.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(30))
            Catch ex As Exception
                ' Manejar el error de inicio del servicio si es necesario
                Throw
            End Try
        End If

    End Sub

    Private Sub ServiceProcessInstaller1_AfterInstall(sender As Object, e As InstallEventArgs) Handles ServiceProcessInstaller1.AfterInstall

    End Sub

End Class
