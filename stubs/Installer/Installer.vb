Imports System.IO
Imports System.ServiceProcess
Imports System.Xml
Imports Microsoft.Win32

''' <summary>
''' Stand-in for the suite's installer. Installer.exe base [port] lays out base\Exes, base\Config and
''' the update server's folder base\Updates, and writes into Mono's registry what the suite and
''' Windows hold for AppLaunch: the install's language, its two services (Stopped) and the handler
''' of http addresses (the browser stand-in). The port, when given, replaces that of WEB_SERVER.
''' </summary>
Module Installer
    Private ReadOnly ExeFiles As String() = {"AppLaunch.exe", "AppLaunch.exe.config", "AppLaunch.config", "ServiceProcessStub.dll", "libwininet.so",
                                             "Browser.exe", "StartService.exe", "AutoImport.exe", "IU-Launch.exe", "InternetUpdate.exe"}

    Sub Main(ByVal args() As String)
        Dim strFrom As String = AppDomain.CurrentDomain.BaseDirectory
        Dim strExes As String = Path.Combine(args(0), "Exes")
        Directory.CreateDirectory(strExes)
        Directory.CreateDirectory(Path.Combine(args(0), "Config"))
        Directory.CreateDirectory(Path.Combine(args(0), "Updates"))
        For Each strFile As String In ExeFiles
            File.Copy(Path.Combine(strFrom, strFile), Path.Combine(strExes, strFile), True)
        Next
        ' The system names a process after its executable, and under Mono that is the runtime; a copy
        ' of the runtime named AppLaunch (started as AppLaunch AppLaunch.exe) gives AppLaunch's
        ' one-copy check the name it looks for, as AppLaunch.exe does on Windows.
        File.Copy("/proc/self/exe", Path.Combine(strExes, "AppLaunch"), True)

        Dim xmlSuite As New XmlDocument()
        xmlSuite.Load(Path.Combine(strFrom, "DalvevoEnterpriseSuiteConfig.config"))
        Dim xmlWebServer As XmlNode = xmlSuite.SelectSingleNode("//Key[@Name='WEB_SERVER']")
        If args.Length > 1 Then
            xmlWebServer.InnerText = xmlWebServer.InnerText.Remove(xmlWebServer.InnerText.Length - 4) + args(1)
        End If
        xmlSuite.Save(Path.Combine(args(0), "Config", "DalvevoEnterpriseSuiteConfig.config"))
        Dim strPort As String = xmlWebServer.InnerText.Substring(xmlWebServer.InnerText.Length - 4)

        Dim xmlOptions As New XmlDocument()
        xmlOptions.Load(Path.Combine(strExes, "AppLaunch.config"))
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\Wow6432Node\DALVEVO\Install\" + strPort)
            key.SetValue("LANGUAGE", xmlOptions.SelectSingleNode("/Options/languages/language/@option").Value)
        End Using
        For Each strService As String In {xmlOptions.SelectSingleNode("/Options/ApacheService").InnerText, "MSSQL$COSSNET" + strPort}
            Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(ServiceController.ServicesKey + strService)
                key.SetValue("Status", ServiceControllerStatus.Stopped.ToString())
            End Using
        Next
        Using key As RegistryKey = Registry.ClassesRoot.CreateSubKey("http\shell\open\command")
            key.SetValue(String.Empty, """" + Path.GetFullPath(Path.Combine(strExes, "Browser.exe")) + """ ""%1""")
        End Using
    End Sub
End Module
