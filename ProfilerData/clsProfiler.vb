''' <summary>
''' Selects a profile by starting the Profiler program with the profile ID.
''' </summary>
Public Class clsProfiler

    Public Shared Sub SelectProfile(ID As String)
        If Not File.Exists(clsSettings.ProfilerPath) Then
            Throw New FileNotFoundException("The Profiler program is not set in Jolie settings.")
        End If
        Process.Start(clsSettings.ProfilerPath, $"""{ID}""")
    End Sub

End Class
