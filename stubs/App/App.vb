' Stand-in for AppUp.exe and WXBRL.exe, the other programs of the installation, which are not part of XLU:
' copied under both names, it only leaves a trace that it ran, "<name>.log" in its own folder.
Imports System.IO

Module App

    Sub Main()
        Dim name As String = AppDomain.CurrentDomain.FriendlyName
        File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name & ".log"), name & " ran at " & DateTime.Now & Environment.NewLine)
    End Sub

End Module
