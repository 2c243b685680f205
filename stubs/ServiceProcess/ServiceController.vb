Imports Microsoft.Win32

''' <summary>
''' Stand-in for the Windows service manager, which Mono does not implement. An installed service is
''' the key HKLM\SYSTEM\CurrentControlSet\Services\name in Mono's registry; its Status value holds
''' the name of its state.
''' </summary>
Public Class ServiceController
    Public Const ServicesKey As String = "SYSTEM\CurrentControlSet\Services\"

    Private ReadOnly m_strServiceName As String

    Public Sub New(ByVal name As String)
        m_strServiceName = name
    End Sub

    ''' <summary>
    ''' Read anew at each call. A service that is not installed throws, as on Windows.
    ''' </summary>
    Public ReadOnly Property Status As ServiceControllerStatus
        Get
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(ServicesKey + m_strServiceName, False)
                If key Is Nothing Then
                    Throw New InvalidOperationException("Service " + m_strServiceName + " was not found on computer '.'.")
                End If
                Return CType([Enum].Parse(GetType(ServiceControllerStatus), CStr(key.GetValue("Status", "Stopped"))), ServiceControllerStatus)
            End Using
        End Get
    End Property

    ''' <summary>
    ''' Nothing to release: Status opens and closes its registry key at each call.
    ''' </summary>
    Public Sub Close()
    End Sub
End Class

Public Enum ServiceControllerStatus
    Stopped = 1
    StartPending = 2
    StopPending = 3
    Running = 4
    ContinuePending = 5
    PausePending = 6
    Paused = 7
End Enum
