Imports System.IO

''' <summary>
''' Appends errors caught by the data-entry screens to ErrorLog.txt beside the program. It never
''' shows a dialog, since it runs inside the screens' Catch blocks.
''' </summary>
Public Class clsErrorLog

    Private Shared ReadOnly LogFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ErrorLog.txt")

    Public Sub errLog(ByVal ex As Exception, Optional ByVal psMessage As String = "")
        Try
            File.AppendAllText(LogFile, Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & psMessage & " " & ex.ToString & Environment.NewLine)
        Catch
            ' A log that cannot be written must not break the screen that called it.
        End Try
    End Sub

End Class
