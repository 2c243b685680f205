Imports System.IO

''' <summary>
''' The update server of the stand-in updaters: the Updates folder of the install, beside Exes.
''' </summary>
Module UpdateServer
    ' AppLaunch starts the updaters by a Windows path (base\Exes\name.exe), so the folder is
    ' taken from that path with its backslashes read as separators.
    Public ReadOnly ExesFolder As String = Path.GetDirectoryName(Reflection.Assembly.GetEntryAssembly().Location.Replace("\"c, Path.DirectorySeparatorChar))
    Public ReadOnly ServerFolder As String = Path.Combine(ExesFolder, "..", "Updates")

    ''' <summary>
    ''' The server's files that are missing from Exes or differ from the installed ones.
    ''' </summary>
    Public Function PendingFiles() As List(Of String)
        Dim lstFiles As New List(Of String)
        For Each strFile As String In Directory.GetFiles(ServerFolder)
            Dim strInstalled As String = Path.Combine(ExesFolder, Path.GetFileName(strFile))
            If Not File.Exists(strInstalled) OrElse Not File.ReadAllBytes(strInstalled).SequenceEqual(File.ReadAllBytes(strFile)) Then
                lstFiles.Add(strFile)
            End If
        Next
        Return lstFiles
    End Function

    ''' <summary>
    ''' AppLaunch reads the count of waiting updates from updates_avail.txt.
    ''' </summary>
    Public Sub WriteCount(ByVal intCount As Integer)
        File.WriteAllText(Path.Combine(ExesFolder, "updates_avail.txt"), intCount.ToString())
    End Sub
End Module
