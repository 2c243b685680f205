''' <summary>
''' Status window shown by CheckService while it waits for a service.
''' </summary>
Public Class Splash

End Class
