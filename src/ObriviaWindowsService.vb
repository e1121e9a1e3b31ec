' Hosts AutoUpdaterService as a Windows service and installs or uninstalls itself from the command
' line. OnStart builds a WCF host around one service instance and makes it discoverable over UDP.
' It then replays any operation a restart interrupted and subscribes to the instance's StopService
' event and to assembly resolution. OnStop closes the host and removes both subscriptions. Log
' writes to the Application event log under ServicePackageName, which is also the service name
' ProjectInstaller registers.
Option Compare Text

Imports System.IO
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.ServiceModel.Discovery
Imports System.ServiceProcess
Imports System.Configuration.Install
Imports System.ComponentModel

Public Class ObriviaWindowsService
    Inherits ServiceBase

    Public serviceHost As ServiceHost = Nothing

    Shared ResolvedAssemblies As New List(Of String)

    Public Sub New()
        Me.ServiceName = My.Settings.ServicePackageName
    End Sub


    ''' <summary>
    ''' Returns the assembly version for the start-up log, or the error text so that logging still
    ''' goes ahead.
    ''' </summary>
    Private Function CurrentServiceVersion() As String
        Try
            Return System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
        Catch ex As Exception
            Return "ObriViaWindowsService.CurrentServiceVersion.ERROR:" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Every failure is swallowed, for example when the event source cannot be created, so logging
    ''' never stops the caller.
    ''' </summary>
    Friend Shared Sub Log(ByVal str As String, ByVal type As EventLogEntryType)
        Try
            Using EventLog1 As New EventLog("Application")
                EventLog1.Source = My.Settings.ServicePackageName
                EventLog1.WriteEntry(str, type)
            End Using
        Catch ex As Exception

        End Try
    End Sub

    Public Shared Sub Main(ByVal args As String())
        Try
            Dim servicePath As String = System.Reflection.Assembly.GetExecutingAssembly().Location
            Dim params As String() = Nothing
            Dim successMessage As String = ""

            ' /I installs and /U uninstalls through ManagedInstallerClass, with the argument
            ' compared case-insensitively. With no argument the process runs under the service
            ' control manager. Errors are printed to the console.
            If (args.Length > 0) Then
                Select Case (args(0).ToUpper())
                    Case "/I"
                        params = New String() {servicePath}
                        successMessage = "Service installed sucessfully!"
                    Case "/U"
                        params = New String() {"/u", servicePath}
                        successMessage = "Service uninstalled sucessfully!"
                    Case Else
                        Throw New ArgumentException("Invalid command line argument.")
                End Select
                ManagedInstallerClass.InstallHelper(params)
                Console.WriteLine(successMessage)
            Else

                ServiceBase.Run(New ObriviaWindowsService)

            End If
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub

    Protected Overrides Sub OnStart(ByVal args As String())
        Log("OnStart:" & CurrentServiceVersion(), EventLogEntryType.Information)
        ' A host left from a previous start is closed before a new one replaces it.
        If serviceHost IsNot Nothing Then
            serviceHost.Close()
        End If


        ' Create a ServiceHost for a single AutoUpdaterService instance.
        serviceHost = New ServiceHost(New AutoUpdaterService())

        ' Open the ServiceHostBase to create listeners and start listening for messages.
        serviceHost.Description.Behaviors.Add(New ServiceDiscoveryBehavior())
        ' The discovery behavior together with the UDP discovery endpoint lets clients find the
        ' service on the network without knowing its address.
        serviceHost.AddServiceEndpoint(New UdpDiscoveryEndpoint())

        serviceHost.Open()

        Log("ObriViaWindowsService.OnStart:U.State = " & AutoUpdaterService.Cfg.State.ToString(), EventLogEntryType.Information)

        ' Restart runs synchronously here, before the StopService handler is attached.
        If AutoUpdaterService.Cfg.State = AutoUpdaterState.eStateServiceRestarted Then
            DirectCast(serviceHost.SingletonInstance, AutoUpdaterService).Restart()
        End If

        AddHandler DirectCast(serviceHost.SingletonInstance, AutoUpdaterService).StopService, AddressOf HostedService_StopService

        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ServiceAssemblyResolver

    End Sub

    Private Shared Function ServiceAssemblyResolver(ByVal sender As Object, ByVal args As ResolveEventArgs) As Reflection.Assembly

        Dim a As Reflection.Assembly = Nothing

        ' Each full assembly name is tried only once per process, since ResolvedAssemblies is
        ' never cleared; another version of the same assembly counts as a new name.
        If args IsNot Nothing AndAlso args.Name IsNot Nothing AndAlso Not ResolvedAssemblies.Contains(args.Name) Then

            ResolvedAssemblies.Add(args.Name)

            Dim DllFileExists As Boolean = False
            Dim DllFilePath As String = ""
            Try

                ' The file is looked up by simple name in the base directory: "NuGet.Protocol,
                ' Version=..., Culture=neutral" maps to BaseDirectory\NuGet.Protocol.dll.
                Dim dllName As String = args.Name.Split(","c)(0)
                DllFilePath = AppDomain.CurrentDomain.BaseDirectory
                If Not DllFilePath.EndsWith("\") Then
                    DllFilePath += "\"
                End If
                DllFilePath += dllName + ".dll"
                DllFileExists = IO.File.Exists(DllFilePath)

            Catch ex As Exception
                Log($"ObriViaWindowsService.ServiceAssemblyResolver.Error:{ex.ToString()}", EventLogEntryType.Error)
            End Try

            Log($"ObriViaWindowsService.ServiceAssemblyResolver:Name={args.Name};Requesting={If(args.RequestingAssembly Is Nothing, "NULL", args.RequestingAssembly.FullName)};FilePath={DllFilePath};Exists={DllFileExists}", EventLogEntryType.Warning)

            If DllFileExists Then
                Try

                    ' LoadFrom is tried first, and LoadFile is used only when LoadFrom throws.
                    a = Reflection.Assembly.LoadFrom(DllFilePath)
                Catch ex As Exception
                    Log($"ObriViaWindowsService.ServiceAssemblyResolver:Assembly.LoadFrom.Error:{ex.ToString()}", EventLogEntryType.Error)
                    Try
                        a = Reflection.Assembly.LoadFile(DllFilePath)
                    Catch ex2 As Exception
                        Log($"ObriViaWindowsService.ServiceAssemblyResolver:Assembly.LoadFile.Error:{ex2.ToString()}", EventLogEntryType.Error)
                    End Try

                End Try

            End If
        End If

        If a IsNot Nothing Then
            Log($"ObriViaWindowsService.ServiceAssemblyResolver.AssemblyLoaded:{a.FullName}", EventLogEntryType.Information)
        End If
        ' Returning Nothing tells the runtime that this handler could not resolve the assembly.
        Return a

    End Function

    Private Sub HostedService_StopService()
        ' OnStop releases the host and the handlers, and Stop informs the service control manager.
        ' Aborting then throws ThreadAbortException on the thread that raised the event.
        OnStop()
        Me.Stop()
        Threading.Thread.CurrentThread.Abort()
    End Sub

    Protected Overrides Sub OnStop()
        ' serviceHost is set to Nothing, so a second OnStop skips this block; Stop triggers one
        ' after HostedService_StopService has already called OnStop.
        If serviceHost IsNot Nothing Then
            RemoveHandler DirectCast(serviceHost.SingletonInstance, AutoUpdaterService).StopService, AddressOf HostedService_StopService
            serviceHost.Close()
            serviceHost = Nothing
        End If
        RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ServiceAssemblyResolver


    End Sub
End Class

<RunInstaller(True)> _
Public Class ProjectInstaller
    Inherits Installer
    Private process As ServiceProcessInstaller
    Private service As ServiceInstaller

    Public Sub New()
        ' Registers the service to run as LocalSystem and start automatically, under the same name
        ' that the service and its log source use.
        process = New ServiceProcessInstaller()
        process.Account = ServiceAccount.LocalSystem
        service = New ServiceInstaller()
        service.StartType = ServiceStartMode.Automatic
        service.ServiceName = My.Settings.ServicePackageName
        Installers.Add(process)
        Installers.Add(service)
    End Sub
End Class
