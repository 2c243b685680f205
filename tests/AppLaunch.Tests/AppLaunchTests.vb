Imports System.IO
Imports System.Threading
Imports System.Xml
Imports Xunit

''' <summary>
''' Each test lays out a fresh install with the installer stand-in, with a registry of its own, and
''' starts AppLaunch from base/Exes as a user does, on the display that xvfb-run gives. Dialogs are
''' answered with xdotool. The tests of one class run one at a time, as one copy of AppLaunch at a
''' time must.
''' </summary>
Public Class AppLaunchTests
    Implements IDisposable

    Private Const DefaultTitle As String = "melroVex Velocity Platform"
    Private ReadOnly m_strBase As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly m_strExes As String = Path.Combine(m_strBase, "Exes")
    Private ReadOnly m_lstAnswered As New List(Of String)
    Private ReadOnly m_lstStarted As New List(Of Process)

    Public Sub New()
        Install()
        WaitForNoAppLaunch()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each proc As Process In m_lstStarted
            If Not proc.HasExited Then proc.Kill()
        Next
        Directory.Delete(m_strBase, True)
    End Sub

    <Fact>
    Public Sub PlainStartStartsTheServicesRunsTheImportAndOpensTheClient()
        Finish(Start("/Login"))

        Assert.Equal({"AutoImport ran", "http://127.0.0.1:8090/DalvevoEnterpriseSuite/Login"}, Launched())
        Dim strLog As String = Log()
        Assert.Contains("Starting Apache2.2", strLog)
        Assert.Contains("Apache2.2 started successfully", strLog)
        Assert.Contains("MSSQL$COSSNET8090 started successfully", strLog)
        Assert.Contains("Running AutoImport.exe", strLog)
    End Sub

    <Fact>
    Public Sub MissingSuiteConfigIsLoggedAndPort8082Used()
        Install("8082")
        File.Delete(Path.Combine(m_strBase, "Config", "DalvevoEnterpriseSuiteConfig.config"))
        ' With no install key for the port, the messages keep their default texts.
        Directory.Delete(Path.Combine(m_strBase, "registry", "LocalMachine", "software", "wow6432node", "dalvevo", "install", "8082"), True)

        Finish(Start())

        Assert.Contains("ERROR: Unable to read DalvevoEnterpriseSuiteConfig.config file", Log())
        Assert.Equal({"http://127.0.0.1:8082/DalvevoEnterpriseSuite"}, Launched())
    End Sub

    <Fact>
    Public Sub ServiceNotInstalledShowsTheErrorUnderTheConfiguredTitleAndOpensNothing()
        SetOption("/Options/ApacheService", "NoSuchService")
        SetOption("/Options/FormTitle", "Test Title")

        Dim procApp As Process = Start()
        Answer("Test Title")
        Finish(procApp)

        Dim strLog As String = Log()
        Assert.Contains("NoSuchService failed to start successfully", strLog)
        Assert.DoesNotContain("MSSQL", strLog)
        Assert.Empty(Launched())
    End Sub

    <Fact>
    Public Sub DefaultBrowserIsTheRegisteredHandler()
        SetOption("/Options/Browser", "default")

        Finish(Start())

        Assert.Equal("http://127.0.0.1:8090/DalvevoEnterpriseSuite", Launched().Last())
    End Sub

    <Fact>
    Public Sub MissingImportProgramIsShownAndTheClientStillOpens()
        ' With the services running already, no splash shows under the same title as the message.
        For Each strService As String In {"Apache2.2", "MSSQL$COSSNET8090"}
            Finish(Launch("mono", "StartService.exe " + strService))
        Next
        SetSuiteKey("AUTO_IMPORT_EXE", "NoSuchImport.exe")

        Dim procApp As Process = Start()
        Answer(DefaultTitle)
        Finish(procApp)

        ' Neither a service start nor an import was logged.
        Assert.False(File.Exists(Path.Combine(m_strExes, "AppLaunch.log")))
        Assert.Equal({"http://127.0.0.1:8090/DalvevoEnterpriseSuite"}, Launched())
    End Sub

    <Fact>
    Public Sub SecondCopyShowsItsMessageAndExits()
        ' The first copy waits at its error for a service that isn't installed.
        SetOption("/Options/ApacheService", "NoSuchService")
        SetOption("/Options/FormTitle", "Test Title")
        Dim procFirst As Process = Start()
        WaitForWindow("Test Title")

        Dim procSecond As Process = Start()
        Answer(DefaultTitle)
        Finish(procSecond)

        Assert.False(procFirst.HasExited)
        Answer("Test Title")
        Finish(procFirst)
        Dim strLog As String = Log()
        Assert.Equal(1, strLog.Split({"failed to start"}, StringSplitOptions.None).Length - 1)
    End Sub

    <Fact>
    Public Sub WaitingUpdateIsAppliedOnceADay()
        SetOption("/Options/InternetUpdate", "TRUE")
        SetOption("/Options/languages/language/Message[@Line='2']", "Test Updates")
        File.WriteAllText(Path.Combine(m_strBase, "Updates", "notes.txt"), "new notes")

        Dim procApp As Process = Start()
        Answer(DefaultTitle)
        Answer("Test Updates")
        Finish(procApp)

        Assert.Contains("LAN connection", Log())
        Assert.Equal("new notes", File.ReadAllText(Path.Combine(m_strExes, "notes.txt")))
        Assert.Equal("0", File.ReadAllText(Path.Combine(m_strExes, "updates_avail.txt")))
        ' The check ran today, so a second start asks nothing and opens the client.
        WaitForNoAppLaunch()
        Finish(Start())
        Assert.Equal(2, Launched().Count(Function(strLine) strLine.StartsWith("http")))
    End Sub

    <Fact>
    Public Sub LauncherUpdateStartsTheUpdaterAndExits()
        SetOption("/Options/InternetUpdate", "TRUE")
        Dim strNewLauncher As String = Path.Combine(m_strBase, "Updates", "AppLaunch.exe")
        File.Copy(Path.Combine(m_strExes, "AppLaunch.exe"), strNewLauncher)
        File.AppendAllText(strNewLauncher, "new version")

        Dim procApp As Process = Start()
        Answer(DefaultTitle)
        Answer("Updates Available")
        Answer(DefaultTitle)
        Finish(procApp)

        ' The updater goes on after AppLaunch has exited.
        Dim strCount As String = Path.Combine(m_strExes, "updates_avail.txt")
        For intWait As Integer = 1 To 100
            If File.ReadAllText(strCount) = "0" Then Exit For
            Thread.Sleep(300)
        Next
        Assert.Equal(File.ReadAllBytes(strNewLauncher), File.ReadAllBytes(Path.Combine(m_strExes, "AppLaunch.exe")))
        Assert.False(File.Exists(Path.Combine(m_strExes, "ALQ.txt")))
        Assert.Empty(Launched())
    End Sub

    <Fact>
    Public Sub NoNetworkRunsNoCheck()
        SetOption("/Options/InternetUpdate", "TRUE")

        ' Windows Forms under Mono needs loopback, which a new network namespace has down.
        Finish(Launch("unshare", "-n sh -c ""ip link set lo up && exec ./AppLaunch AppLaunch.exe"" "))

        Assert.Contains("Not connected", Log())
        Assert.False(File.Exists(Path.Combine(m_strExes, "updates_avail.txt")))
        Assert.Equal("http://127.0.0.1:8090/DalvevoEnterpriseSuite", Launched().Last())
    End Sub

    <Fact>
    Public Sub AnsweringNoRunsNoCheck()
        SetOption("/Options/InternetUpdate", "TRUE")
        File.WriteAllText(Path.Combine(m_strBase, "Updates", "notes.txt"), "new notes")

        Dim procApp As Process = Start()
        Answer(DefaultTitle, "n")
        Finish(procApp)

        Assert.False(File.Exists(Path.Combine(m_strExes, "updates_avail.txt")))
        Assert.False(File.Exists(Path.Combine(m_strExes, "notes.txt")))
        Assert.Equal("http://127.0.0.1:8090/DalvevoEnterpriseSuite", Launched().Last())
    End Sub

    Private Sub Install(Optional ByVal strPort As String = "")
        Directory.CreateDirectory(m_strExes)
        Finish(Launch("mono", """" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Installer.exe") + """ """ + m_strBase + """ " + strPort))
    End Sub

    Private Function Start(Optional ByVal strArg As String = "") As Process
        Return Launch(Path.Combine(m_strExes, "AppLaunch"), "AppLaunch.exe " + strArg)
    End Function

    Private Function Launch(ByVal strFile As String, ByVal strArgs As String) As Process
        Dim info As New ProcessStartInfo(strFile, strArgs) With {.UseShellExecute = False, .WorkingDirectory = m_strExes}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(m_strBase, "registry")
        m_lstStarted.Add(Process.Start(info))
        Return m_lstStarted.Last()
    End Function

    ''' <summary>
    ''' Mono runs the programs that AppLaunch starts with AppLaunch's runtime, so they too are named
    ''' AppLaunch until the system has reaped them, and a new AppLaunch would count them.
    ''' </summary>
    Private Shared Sub WaitForNoAppLaunch()
        For intWait As Integer = 1 To 100
            If Process.GetProcessesByName("AppLaunch").Length = 0 Then Exit For
            Thread.Sleep(100)
        Next
    End Sub

    Private Shared Sub Finish(ByVal proc As Process)
        Assert.True(proc.WaitForExit(60000), "still running after a minute")
    End Sub

    Private Sub SetOption(ByVal strXPath As String, ByVal strValue As String)
        SetXml(Path.Combine(m_strExes, "AppLaunch.config"), strXPath, strValue)
    End Sub

    Private Sub SetSuiteKey(ByVal strKey As String, ByVal strValue As String)
        SetXml(Path.Combine(m_strBase, "Config", "DalvevoEnterpriseSuiteConfig.config"), "//Key[@Name='" + strKey + "']", strValue)
    End Sub

    Private Shared Sub SetXml(ByVal strFile As String, ByVal strXPath As String, ByVal strValue As String)
        Dim xmlDoc As New XmlDocument()
        xmlDoc.Load(strFile)
        xmlDoc.SelectSingleNode(strXPath).InnerText = strValue
        xmlDoc.Save(strFile)
    End Sub

    Private Function Log() As String
        Return File.ReadAllText(Path.Combine(m_strExes, "AppLaunch.log"))
    End Function

    ''' <summary>
    ''' What the browser and import stand-ins recorded, in order, once they have ended.
    ''' </summary>
    Private Function Launched() As String()
        WaitForNoAppLaunch()
        Dim strFile As String = Path.Combine(m_strExes, "launched.txt")
        Return If(File.Exists(strFile), File.ReadAllLines(strFile), New String() {})
    End Function

    ''' <summary>
    ''' Waits for a window with this title that has not been answered yet. One waiting xdotool runs
    ''' meanwhile, so no short-lived process ends while AppLaunch looks over the processes.
    ''' </summary>
    Private Function WaitForWindow(ByVal strTitle As String) As String
        Dim dtmLimit As Date = Date.Now.AddSeconds(60)
        Do
            Using procSearch As Process = Xdotool("search --sync --name ""^" + strTitle + "$""")
                Dim taskIds As Task(Of String) = procSearch.StandardOutput.ReadToEndAsync()
                If Not taskIds.Wait(60000) Then procSearch.Kill()
                Assert.True(taskIds.IsCompleted, "no window " + strTitle)
                For Each strId As String In taskIds.Result.Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                    If Not m_lstAnswered.Contains(strId) Then Return strId
                Next
            End Using
            Assert.True(Date.Now < dtmLimit, "no window " + strTitle)
            Thread.Sleep(200)
        Loop
    End Function

    Private Sub Answer(ByVal strTitle As String, Optional ByVal strKey As String = "Return")
        Dim strId As String = WaitForWindow(strTitle)
        m_lstAnswered.Add(strId)
        Xdotool("key --window " + strId + " " + strKey).WaitForExit()
    End Sub

    Private Shared Function Xdotool(ByVal strArgs As String) As Process
        Return Process.Start(New ProcessStartInfo("xdotool", strArgs) With {.UseShellExecute = False, .RedirectStandardOutput = True})
    End Function
End Class
