' Appends each message, prefixed with the current local time, to a log file in the working
' directory.
Imports System.IO

Public NotInheritable Class Logger
    Private Sub New()
    End Sub

    Public Shared Sub Log(message)
        Dim fileName As String = ".\MoreRealisticNitro.log"
        File.AppendAllText(fileName, DateTime.Now & ":" & message & Environment.NewLine)
    End Sub
End Class
