''' <summary>
''' Selects a profile through Jolie, the Profiler's plug-in that takes commands over HTTP.
''' </summary>
Public Class clsJolie

    ''' <summary>
    ''' An error status from Jolie raises a WebException.
    ''' </summary>
    Public Shared Sub SelectProfile(ID As String)
        Using wc As New WebClient
            wc.DownloadString($"http://{clsSettings.JolieServer}:{clsSettings.JoliePort}/selectprofile?id={Uri.EscapeDataString(ID)}")
        End Using
    End Sub

End Class
