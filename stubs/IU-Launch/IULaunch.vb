Imports System.IO

''' <summary>
''' Stand-in for the update checker: IU-Launch.exe check counts the waiting updates into
''' updates_avail.txt, and creates ALQ.txt when AppLaunch.exe is among them.
''' </summary>
Module IULaunch
    Sub Main()
        Dim lstFiles As List(Of String) = PendingFiles()
        WriteCount(lstFiles.Count)
        If lstFiles.Exists(Function(strFile) Path.GetFileName(strFile).ToLower() = "applaunch.exe") Then
            File.WriteAllText(Path.Combine(ExesFolder, "ALQ.txt"), String.Empty)
        End If
    End Sub
End Module
