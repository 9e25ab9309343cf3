' Stand-in for InstallUtil, the Windows tool that runs a program's installers, doing only its part:
' `/NAME=value` arguments, then the program's path. It creates each installer class marked
' RunInstaller(True) with that install context and raises AfterInstall of each ServiceInstaller
' among its installers, where the service manager would register the service. Nothing is
' registered: there is no service manager here (Mono's installutil raises no AfterInstall).
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.IO
Imports System.Reflection
Imports System.ServiceProcess

Module InstallUtil
    Function Main(args As String()) As Integer
        Dim ruta = Path.GetFullPath(args.Last())
        Dim contexto As New InstallContext()
        For Each argumento In args.Take(args.Length - 1)
            Dim partes = argumento.TrimStart("/"c, "-"c).Split({"="c}, 2)
            contexto.Parameters(partes(0)) = If(partes.Length = 2, partes(1), "")
        Next
        contexto.Parameters("assemblypath") = ruta
        Try
            For Each tipo In Assembly.LoadFrom(ruta).GetTypes()
                Dim marca = tipo.GetCustomAttribute(Of RunInstallerAttribute)()
                If marca Is Nothing OrElse Not marca.RunInstaller Then Continue For
                Console.WriteLine("Installing with " & tipo.FullName)
                Dim instalador = CType(Activator.CreateInstance(tipo), Installer)
                instalador.Context = contexto
                For Each servicio In instalador.Installers.OfType(Of ServiceInstaller)()
                    Console.WriteLine("AfterInstall of service " & servicio.ServiceName)
                    GetType(Installer).GetMethod("OnAfterInstall", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(servicio, {New Hashtable()})
                Next
            Next
            Console.WriteLine("Installation done")
            Return 0
        Catch ex As Exception
            Console.WriteLine(ex)
            Return 1
        End Try
    End Function
End Module
