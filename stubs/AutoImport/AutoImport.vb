Imports System.IO

''' <summary>
''' Stand-in for the suite's auto import program: records in launched.txt in its folder that it ran.
''' </summary>
Module AutoImport
    Sub Main()
        File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "launched.txt"), "AutoImport ran" + Environment.NewLine)
    End Sub
End Module
