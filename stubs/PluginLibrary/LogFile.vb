' Replacement for the host program's plug-in library (LogFile), which can't be had here: writes
' the plug-ins' error and trace lines, dated, to one log file in the temp folder.
Public Class LogFile
    Private Shared ReadOnly FileName As String = Path.Combine(Path.GetTempPath(), "PluginLibrary.log")

    Public Shared Sub WriteLog(ByVal location As String, ByVal message As String, ByVal isError As Boolean, ByVal showMessage As Boolean)
        Append(If(isError, "ERROR ", "INFO ") & location & ": " & message)
        If showMessage Then
            MessageBox.Show(message, location, MessageBoxButtons.OK, If(isError, MessageBoxIcon.Error, MessageBoxIcon.Information))
        End If
    End Sub

    Public Shared Sub WriteDebugLog(ByVal message As String)
        Append("DEBUG " & message)
    End Sub

    Private Shared Sub Append(ByVal line As String)
        File.AppendAllText(FileName, DateTime.Now.ToString("s") & " " & line & Environment.NewLine)
    End Sub
End Class
