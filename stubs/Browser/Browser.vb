Imports System.IO

''' <summary>
''' Stand-in for a web browser: appends the address it is asked to open to launched.txt in its
''' folder.
''' </summary>
Module Browser
    Sub Main(ByVal args() As String)
        File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "launched.txt"), String.Join(" ", args) + Environment.NewLine)
    End Sub
End Module
