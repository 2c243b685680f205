Imports System.ServiceProcess
Imports Microsoft.Win32

''' <summary>
''' Stand-in for the program that starts a Windows service: StartService.exe name marks the installed
''' service Running in the service manager stand-in.
''' </summary>
Module StartService
    Sub Main(ByVal args() As String)
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(ServiceController.ServicesKey + args(0), True)
            key.SetValue("Status", ServiceControllerStatus.Running.ToString())
        End Using
    End Sub
End Module
