Public Class ScriptUpdate
    ' Shared, since the worker makes a new ScriptUpdate after every pass.
    Private Shared lastPass As DateTime
    ' Completed passes per minute, read by the main window's status line.
    Public Shared ExtractRate As Double

    Public Sub extract_rate()
        Dim passEnd As DateTime = DateTime.Now
        If lastPass <> DateTime.MinValue Then ExtractRate = 60000 / (passEnd - lastPass).TotalMilliseconds
        lastPass = passEnd
    End Sub
End Class
