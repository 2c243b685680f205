' Launcher that checks some conditions and then opens the local web client in a browser. Main
' reads the port from the suite config file, the language from the registry, and its options and
' localized messages from AppLaunch.config. It exits if another launcher or a matching browser
' window is already running. If enabled, it runs at most one online update check per day and
' offers to apply updates. It then makes sure the web server and database services run through
' CheckService, runs the auto import program and finally starts the browser. Module fields carry
' state between these steps: m_blnError, set by CheckService, stops every later step, and
' m_astrMessages must be filled before MessageTxt can return localized text.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml
Imports Microsoft.Win32
Imports System.ServiceProcess

Module Module1
    ' Used to bring an already running browser window to the front.
    Private Declare Function SetForegroundWindow Lib "user32.dll" (ByVal hWnd As IntPtr) As Boolean

    ' Used to check that the computer is connected to the internet.
    Private Declare Function InternetGetConnectedState Lib "wininet.dll" (ByRef dwFlags As Integer, ByVal dwReserved As Integer) As Boolean
    Private Declare Function InternetCheckConnection Lib "wininet.dll" Alias "InternetCheckConnectionA" (ByVal lpszUrl As String, ByVal dwFlags As Integer, ByVal dwReserved As Integer) As Boolean

    ''' <summary>
    ''' Four-character port taken from the WEB_SERVER config value, or 8082 when that read fails; it
    ''' selects the registry install key, builds the database service name and sets the URL port.
    ''' </summary>
    Private m_strPortNumber As String = String.Empty
    Private m_strAppPath As String = String.Empty
    Private m_strCESBaseDirectory As String = String.Empty
    ''' <summary>
    ''' Relative path, so the log is written in the current working directory, which need not be the
    ''' startup folder.
    ''' </summary>
    Private m_strLogFile As String = "AppLaunch.log"
    ''' <summary>
    ''' Set by CheckService when a service does not reach Running; each later step in Main checks
    ''' it, and Main then shows the failure message naming m_strServiceFailure instead of launching.
    ''' </summary>
    Private m_blnError As Boolean = False
    Private m_strSupportMsg As String = String.Empty
    Private m_strApacheService As String = "Apache2.2"
    Private m_strBrowser As String = "IExplore.exe"
    Private m_strFormTitle As String = "melroVex Velocity Platform"
    Private m_strServiceFailure As String = String.Empty
    ''' <summary>
    ''' Options read as text; InternetUpdate is compared to TRUE case-insensitively, while
    ''' AskToCheck must be exactly uppercase TRUE.
    ''' </summary>
    Private m_strInternetUpdate As String = "FALSE"
    Private m_strAskToUpdate As String = "TRUE"
    ''' <summary>
    ''' Browser executable name without path or extension, compared with running process names by
    ''' AlreadyRunningInBrowser.
    ''' </summary>
    Private m_strProcessName As String = String.Empty
    ''' <summary>
    ''' Holds the Wow6432Node\ prefix only in a 64-bit process, so the registry read reaches the
    ''' 32-bit view of the install key.
    ''' </summary>
    Private m_strWow6432Node As String = String.Empty
    Private m_strLanguage As String = String.Empty
    ''' <summary>
    ''' Flag bits reported by InternetGetConnectedState; several can be set at once.
    ''' </summary>
    Private Enum ConnectionStates
        Modem = 1
        LAN = 2
        Proxy = 4
        RasInstalled = 16
        Offline = 32
        Configured = 64
    End Enum
    ''' <summary>
    ''' Index 0 holds the language id and index n holds message line n from the config; MessageTxt
    ''' relies on this numbering.
    ''' </summary>
    Private m_astrMessages As New ArrayList()

    ''' <summary>
    ''' Single-threaded apartment is needed for the Windows Forms message boxes and splash form. The
    ''' single-instance check runs before any config is read, so its message and title are the
    ''' built-in defaults.
    ''' </summary>
    <STAThread()> _
    Public Sub Main()
        If AlreadyRunning() Then Environment.Exit(0)
        Main(Environment.GetCommandLineArgs())
    End Sub

    ''' <summary>
    ''' Launch the eRES client application
    ''' </summary>
    Private Sub Main(ByVal args() As String)

        Dim strArg1 As String = String.Empty
        ' GetCommandLineArgs puts the program path at index 0, so a length of 2 means exactly one
        ' user argument, which is later appended to the launch URL.
        If args Is Nothing OrElse args.Length = 2 Then
            strArg1 = args(1)
        End If

        m_strAppPath = Application.StartupPath
        ' Removing every occurrence of Exes from the startup path gives the install root, e.g.
        ' C:\Suite\Exes becomes C:\Suite\, under which the Config and Exes folders are found.
        m_strCESBaseDirectory = m_strAppPath.Replace("Exes", "")
        Dim strPath As String = String.Empty
        Try
            Dim xmlDocument As System.Xml.XPath.XPathDocument
            Dim xmlNavigator As System.Xml.XPath.XPathNavigator
            ' Load the document and display the needed node values
            xmlDocument = New System.Xml.XPath.XPathDocument(m_strCESBaseDirectory + "\Config\DalvevoEnterpriseSuiteConfig.config")
            xmlNavigator = xmlDocument.CreateNavigator()
            strPath = xmlNavigator.SelectSingleNode("/DalvevoEnterpriseSuiteConfig/Section[@Name='DEFAULTS']/Key[@Name='WEB_SERVER']").Value
            ' The port is the last four characters of the WEB_SERVER value, e.g. server:8082 gives
            ' 8082; a missing node or a value shorter than four characters throws and falls back
            ' to 8082.
            m_strPortNumber = strPath.Substring(strPath.Length - 4, 4)
        Catch ex As Exception
            UpdateLog("ERROR: Unable to read DalvevoEnterpriseSuiteConfig.config file")
            m_strPortNumber = "8082"
        End Try

        If IntPtr.Size = 8 Then m_strWow6432Node = "Wow6432Node\"
        ' If the key is absent, OpenSubKey returns Nothing and the null-conditional calls leave
        ' m_strLanguage as Nothing instead of throwing.
        Dim regLang As Microsoft.Win32.RegistryKey = Registry.LocalMachine.OpenSubKey("Software\" + m_strWow6432Node + "DALVEVO\Install\" + m_strPortNumber, False)
        m_strLanguage = CType(regLang?.GetValue("LANGUAGE"), String)
        regLang?.Close()

        ' Add the language id as the first item
        m_astrMessages.Add(m_strLanguage)

        Dim xmlConfig As New XmlDocument
        Dim strOnlyChoice As String = String.Empty
        Dim strBrowserPath As String = String.Empty
        Dim strReboot As String = String.Empty
        Dim strCount As String = "1"
        Dim lngCount As Integer = 1
        Try
            ' A missing node below throws, and the empty catch ends the whole read, so options
            ' after the missing one keep their field defaults.
            xmlConfig.Load(m_strAppPath + "\AppLaunch.config")
            Dim xmlNode As XmlNode = xmlConfig.SelectSingleNode("/Options/Browser")
            ' The name of the browser to launch.  Default will find the default browser.
            m_strBrowser = xmlNode.InnerText

            ' Name of the Apache service
            xmlNode = xmlConfig.SelectSingleNode("/Options/ApacheService")
            m_strApacheService = xmlNode.InnerText

            ' Form title
            xmlNode = xmlConfig.SelectSingleNode("/Options/FormTitle")
            m_strFormTitle = xmlNode.InnerText

            ' check for internet updates
            xmlNode = xmlConfig.SelectSingleNode("/Options/InternetUpdate")
            m_strInternetUpdate = xmlNode.InnerText

            ' get the messages from the config file
            While xmlNode.InnerText <> ""
                Try
                    xmlNode = xmlConfig.SelectSingleNode("/Options/languages/language[@option='" + m_strLanguage + "']/Message[@Line='" + strCount + "']")
                    m_astrMessages.Add(xmlNode.InnerText)
                Catch
                    Exit While
                End Try
                lngCount = lngCount + 1
                strCount = lngCount.ToString
            End While

            ' ask before checking for internet updates
            xmlNode = xmlConfig.SelectSingleNode("/Options/AskToCheck")
            m_strAskToUpdate = xmlNode.InnerText
        Catch ex2 As Exception
        End Try

        If m_strBrowser.ToLower = "default" Then
            ' Default browser path, e.g. C:\B\b.exe, whose file name b.exe becomes the process
            ' name here.
            m_strBrowser = GetDefaultBrowserPath()
            m_strProcessName = m_strBrowser.Substring(m_strBrowser.LastIndexOf("\") + 1)
        Else
            m_strProcessName = m_strBrowser
        End If
        ' Keeps the text before the first dot, e.g. b.exe or a configured IExplore.exe gives b or
        ' IExplore.
        m_strProcessName = m_strProcessName.Substring(0, InStr(m_strProcessName, ".") - 1)

        'check for already running browser
        If AlreadyRunningInBrowser() Then Environment.Exit(0)

        ' The update flow runs only when InternetUpdate is TRUE in any letter case and a usable
        ' connection is reported.
        If m_strInternetUpdate.ToUpper = "TRUE" Then
            'check if internet is available
            Dim blnUpdate As Boolean = InternetConnectionAvailable()
            If blnUpdate Then
                blnUpdate = True
                ' The last write time of updates_avail.txt marks the last check; a missing file
                ' yields the library's 1601 placeholder date, so a check is due. When the date is
                ' today, no new check runs, but the earlier result is still read below.
                Dim dateUpdate As Date = File.GetLastWriteTime(m_strCESBaseDirectory + "\Exes\updates_avail.txt")
                'make sure update check is only done once a day
                If dateUpdate.ToShortDateString <> Date.Today.ToShortDateString Then

                    ' Answering No here turns off both the check and the later offer to apply
                    ' updates.
                    If m_strAskToUpdate = "TRUE" AndAlso _
                        MessageBox.Show(MessageTxt("To ensure the application is always up-to-date, we recommend that you run a daily check for updates which may take several minutes.", 13) _
                        + Environment.NewLine + Environment.NewLine + MessageTxt("Would you like to check for updates now?", 14), _
                        m_strFormTitle, _
                        MessageBoxButtons.YesNo, _
                        MessageBoxIcon.Question, _
                        MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.No Then
                        blnUpdate = False
                    End If

                    If blnUpdate Then
                        Try
                            'if custom update is invoked (launched manually) then we check regardless of time stamp on updates_avail.txt
                            Dim p_inu_cust As Process = Process.Start(m_strCESBaseDirectory + "\Exes\IU-Launch.exe", "check")
                            p_inu_cust.WaitForExit()
                        Catch
                            MessageBox.Show(MessageTxt("Error launching ", 1) + "IU-Launch.exe", m_strFormTitle)
                            End
                        End Try
                    End If
                End If

                If blnUpdate Then
                    Dim sr As StreamReader
                    Dim strLine As String = String.Empty
                    Dim strMessage As String
                    Dim intLine As Integer

                    Try
                        sr = New StreamReader(m_strCESBaseDirectory + "\Exes\updates_avail.txt")
                        strLine = sr.ReadToEnd()
                        sr.Close()
                        ' The file holds the number of files to update; Convert.ToInt32 accepts
                        ' surrounding whitespace, but non-numeric content throws and shows the
                        ' error message.
                        intLine = Convert.ToInt32(strLine)
                        If intLine > 0 Then
                            strMessage = MessageTxt("An update is now available. Would you like to download and apply the update now? - Files to update: ", 3) + strLine
                            If MessageBox.Show(strMessage, MessageTxt("Updates Available", 2), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                                Try
                                    ' ALQ.txt marks an update that includes a new launcher,
                                    ' matching the notice shown. In that case the updater is
                                    ' started without waiting, the marker is deleted and this
                                    ' program ends, so the user relaunches afterwards.
                                    If File.Exists(m_strCESBaseDirectory + "\Exes\ALQ.txt") Then
                                        MessageBox.Show(MessageTxt("Once the Internet Update has completed, you will need to relaunch the application from the desktop shortcut.  " _
                                                                 + "This is due to the update including a new version of the application launch program.", 4), _
                                                                 m_strFormTitle, _
                                                                 MessageBoxButtons.OK, _
                                                                 MessageBoxIcon.Information)
                                        Dim p_inu As Process = Process.Start(m_strCESBaseDirectory + "\Exes\InternetUpdate.exe", "auto")
                                        File.Delete(m_strCESBaseDirectory + "\Exes\ALQ.txt")
                                        End
                                    Else
                                        ' Otherwise waits for the updater to finish before the
                                        ' service checks continue.
                                        Dim p_inu As Process = Process.Start(m_strCESBaseDirectory + "\Exes\InternetUpdate.exe", "auto")
                                        p_inu.WaitForExit()
                                    End If
                                Catch
                                    MessageBox.Show(MessageTxt("Error launching ", 1) + "InternetUpdate.exe", m_strFormTitle)
                                End Try
                            End If
                        End If
                    Catch
                        MessageBox.Show(MessageTxt("Error launching ", 1) + "Internet Update!", m_strFormTitle)
                    End Try
                End If
            End If
        End If

        ' The web server service is checked first; the database service below is checked only if
        ' this one reached Running.
        CheckService(m_strApacheService)

        ' The service sql$cosserpnet# must start before the click of the Connect or chart add won't be able to find the xml definition files.
        If Not m_blnError Then
            ' The database instance service name is built from the port, e.g. port 8082 gives
            ' MSSQL$COSSNET8082.
            CheckService("MSSQL$COSSNET" + m_strPortNumber)
        End If

        ' see if auto imports should be run...
        If Not m_blnError Then
            Dim strAutoImport As String = String.Empty
            Try
                Dim xmlDocument As System.Xml.XPath.XPathDocument
                Dim xmlNavigator As System.Xml.XPath.XPathNavigator
                Dim strAutoImportProg As String
                ' Load the document and display the needed node values
                xmlDocument = New System.Xml.XPath.XPathDocument(m_strCESBaseDirectory + "\Config\DalvevoEnterpriseSuiteConfig.config")
                xmlNavigator = xmlDocument.CreateNavigator()

                ' Takes the first AUTO_IMPORT_EXE key in any section; if none exists, Value throws
                ' and the empty outer catch skips the auto import without a message.
                strAutoImportProg = xmlNavigator.SelectSingleNode("/DalvevoEnterpriseSuiteConfig/Section/Key[@Name='AUTO_IMPORT_EXE']").Value
                Try
                    If strPath <> String.Empty Then
                        If File.Exists(strAutoImportProg) Then
                            UpdateLog("Running " + strAutoImportProg)
                            ' Waits for the import to finish before the browser is started.
                            Dim procAutoImport As Process = Process.Start(strAutoImportProg)
                            procAutoImport.WaitForExit()
                        Else
                            MessageBox.Show("Auto Import program missing: " + strAutoImportProg, m_strFormTitle)
                        End If
                    End If
                Catch exI As Exception
                    UpdateLog("Error: " + exI.Message)
                End Try
            Catch
            End Try
        End If

        ' Launch the eRES client
        If Not m_blnError Then
            Try
                ' strArg1 is appended right after the path with no separator, so with no argument
                ' the base page opens.
                Process.Start(m_strBrowser, "http://127.0.0.1:" + m_strPortNumber + "/DalvevoEnterpriseSuite" + strArg1)
            Catch
                MessageBox.Show(MessageTxt("Error launching ", 1) + m_strBrowser, m_strFormTitle)
                End
            End Try
        Else
            MessageBox.Show( _
                                MessageTxt("This program was unable to start the ", 5) + m_strServiceFailure + _
                                MessageTxt("This may be due to a timeout or limited rights on this computer.", 6) + Environment.NewLine + _
                                Environment.NewLine + MessageTxt("Please try again in a few moments or after rebooting the computer. ", 7) + _
                                MessageTxt("If the issue persists, contact your helpdesk support.", 8), _
                                m_strFormTitle, _
                                MessageBoxButtons.OK, _
                                MessageBoxIcon.Error _
                                )
        End If
    End Sub

    ''' <summary>
    ''' Reads the default value of HKCR\http\shell\open\command and returns its first quoted part,
    ''' the executable path. E.g. "C:\B\b.exe" -- "%1" splits on quotes into an empty string,
    ''' C:\B\b.exe and the rest, so element 1 is the path. A missing key, a missing value or an
    ''' unquoted value throws, and the fallback browser name is returned.
    ''' </summary>
    Private Function GetDefaultBrowserPath() As String

        'http://support.microsoft.com/kb/914334 - Reference for all browsers, NS and OP not available 02-27-2008
        ' hklm\Software\Classes\Applications\iexplore.exe\shell\open\command
        ' hklm\Software\Classes\ChromeHTML\Shell\Open\Command
        ' hklm\Software\Classes\FirefoxURL\Shell\Open\Command
        ' hklm\Software\Classes\OperaStable\Shell\Open\Command

        Dim strPath As String
        Dim returndefault As Microsoft.Win32.RegistryKey
        Try
            Dim defaultbrowser As String = "http\shell\open\command"
            returndefault = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(defaultbrowser, False)
            strPath = DirectCast(returndefault.GetValue(Nothing, Nothing), String).Split(New Char() {""""c})(1)
        Catch ex As Exception
            Return "iexplore.exe"
        End Try

        Return strPath

    End Function

    Public Function MessageTxt(ByVal p_strDefault As String, ByVal p_intLineNum As Integer) As String
        If m_astrMessages.Count < p_intLineNum + 1 Then
            MessageTxt = p_strDefault
        Else
            MessageTxt = TryCast(m_astrMessages(p_intLineNum), String)
        End If
    End Function

    ' check if app is running in browser window
    Private Function AlreadyRunningInBrowser() As Boolean
        ' Matches the browser process name case-insensitively, plus a main window title that
        ' contains both marker words. On the first match the user is told and that window is
        ' brought to the front. An exception while reading any process ends the whole scan through
        ' the empty catch, which then reports False.
        Try
            For Each localProcess As Diagnostics.Process In Diagnostics.Process.GetProcesses()
                If UCase(localProcess.ProcessName) = UCase(m_strProcessName) _
                        AndAlso (InStr(UCase(localProcess.MainWindowTitle), UCase("DISCONNECTED")) > 0 _
                        And InStr(UCase(localProcess.MainWindowTitle), UCase("MELROVEX")) > 0) Then
                    MessageBox.Show(MessageTxt("The melroVex Velocity Disconnected application is already running.", 9), m_strFormTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    SetForegroundWindow(localProcess.MainWindowHandle)
                    Return True
                End If
            Next
        Catch
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Asks wininet for the connection flags and maps them to a description, checking LAN before
    ''' modem before proxy. E.g. flags 18 (LAN plus RasInstalled) give LAN connection and True,
    ''' while flags 64 alone give Other connection state and False. The description is logged, and
    ''' both it and the raw flags are returned through the ByRef parameters.
    ''' </summary>
    Public Function Get_InternetConnectedState(ByRef p_lngFlags As Long, Optional ByRef p_return_str As String = "") As Boolean

        Dim lngValue As Long = 0
        Get_InternetConnectedState = False
        p_return_str = "Not set"

        If InternetGetConnectedState(lngValue, 0) Then
            Get_InternetConnectedState = True

            If (lngValue And ConnectionStates.LAN) Then
                p_return_str = "LAN connection"
            ElseIf (lngValue And ConnectionStates.Modem) Then
                p_return_str = "Modem connection"
            ElseIf (lngValue And ConnectionStates.Proxy) Then
                p_return_str = "Proxy connection"
            Else
                p_return_str = "Other connection state"
                Get_InternetConnectedState = False
            End If
        Else
            p_return_str = "Not connected"
            Get_InternetConnectedState = False
        End If
        UpdateLog(p_return_str)
        p_lngFlags = lngValue

    End Function

    Private Function InternetConnectionAvailable() As Boolean
        Dim lngFlags As Long
        Dim strConnectionState As String = String.Empty

        ' Discards the flags and description and returns only the connected result.
        Return Get_InternetConnectedState(lngFlags, strConnectionState)
    End Function

    ''' <summary>
    ''' Does nothing when the service already runs. Otherwise it shows the splash and launches
    ''' StartService.exe only when the state is Stopped; a pending state is just waited on. It then
    ''' polls with a fresh ServiceController once a second for up to 59 seconds. A service still not
    ''' running, or any exception such as an unknown service name, sets m_blnError and
    ''' m_strServiceFailure for Main.
    ''' </summary>
    Private Sub CheckService(ByVal p_strServiceName As String)
        Try
            Dim serviceInstance As ServiceController = New ServiceController(p_strServiceName)
            Dim intCheckCount As Integer
            If serviceInstance.Status <> ServiceControllerStatus.Running Then
                Dim objSplash As Splash = New Splash()
                ' Main never calls Application.Run, so these DoEvents calls are what let the
                ' splash paint and update.
                Application.DoEvents()
                objSplash.lblStatus.Text = MessageTxt("Starting the essential service ", 10) + p_strServiceName + ".  " + MessageTxt("This could take a minute...", 11)
                objSplash.Text = m_strFormTitle
                objSplash.Show()
                Application.DoEvents()

                UpdateLog(p_strServiceName + " service isn't running...")
                If serviceInstance.Status = ServiceControllerStatus.Stopped Then
                    UpdateLog("Starting " + p_strServiceName)
                    ' Starting is delegated to StartService.exe, which is awaited before polling
                    ' begins.
                    Dim p_svc As Process = Process.Start("StartService.exe", p_strServiceName)
                    p_svc.WaitForExit()
                End If
                Application.DoEvents()
                serviceInstance.Close()
                serviceInstance = New ServiceController(p_strServiceName)
                For intCheckCount = 1 To 59
                    System.Threading.Thread.Sleep(1000)
                    Application.DoEvents()
                    serviceInstance.Close()
                    serviceInstance = New ServiceController(p_strServiceName)
                    If serviceInstance.Status = ServiceControllerStatus.Running Then
                        ' Setting the counter to 60 ends the For loop early, because Next raises
                        ' it past 59.
                        intCheckCount = 60
                    End If
                Next
                If serviceInstance.Status = ServiceControllerStatus.Running Then
                    UpdateLog(p_strServiceName + " started successfully...")
                Else
                    UpdateLog(p_strServiceName + " failed to start successfully - STATUS: " + serviceInstance.Status.ToString)
                    m_blnError = True
                    m_strServiceFailure = p_strServiceName
                End If
                objSplash.Close()
                Application.DoEvents()

            End If
        Catch exp As Exception
            UpdateLog(p_strServiceName + " failed to start successfully: " + exp.Message)
            m_blnError = True
            m_strServiceFailure = p_strServiceName
        End Try
    End Sub

    ''' <summary>
    ''' Opens the log in append mode for each message and closes it again, with a month/day/year
    ''' 24-hour timestamp; the empty catch ignores any write error.
    ''' </summary>
    Private Sub UpdateLog(ByVal p_strMessage As String)
        Try
            Dim objLogFile As StreamWriter = New StreamWriter(m_strLogFile, True)
            objLogFile.WriteLine(DateTime.Now.ToString("MM/dd/yyyy HH:mm:ss") + " || " + p_strMessage)
            objLogFile.Close()
        Catch exp As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The current launcher is itself one of the processes named AppLaunch, so a second match means
    ''' another instance is running. Exceptions are rethrown to the caller.
    ''' </summary>
    Public Function AlreadyRunning() As Boolean

        Try
            Dim myProcess As System.Diagnostics.Process
            Dim sName As String = "AppLaunch"
            Dim count As Integer = 0

            For Each myProcess In System.Diagnostics.Process.GetProcesses
                If UCase(myProcess.ProcessName) = UCase(sName) Then
                    count += 1
                    If count > 1 Then
                        MessageBox.Show(MessageTxt("The application is already running.", 12), m_strFormTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Return True
                    End If
                End If
            Next
        Catch ex As Exception
            Throw
        End Try

        Return False

    End Function

End Module
