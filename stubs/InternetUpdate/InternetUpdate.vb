Imports System.IO

''' <summary>
''' Stand-in for the updater: InternetUpdate.exe auto copies the waiting updates into Exes and
''' writes the count left into updates_avail.txt.
''' </summary>
Module InternetUpdate
    Sub Main()
        For Each strFile As String In PendingFiles()
            File.Copy(strFile, Path.Combine(ExesFolder, Path.GetFileName(strFile)), True)
        Next
        WriteCount(PendingFiles().Count)
    End Sub
End Module
