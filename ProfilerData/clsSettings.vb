''' <summary>
''' How a double-click in the check window reaches the Profiler, kept in Settings.xml beside the
''' program's data.
''' </summary>
Public Class clsSettings

    ''' <summary>
    ''' These defaults stay in effect until Load finds a settings file, and they are what Save
    ''' writes if nothing changed them.
    ''' </summary>
    Public Shared Property UseHttpJolie As Boolean = False
    Public Shared Property JolieServer As String = "localhost"
    Public Shared Property JoliePort As Integer = 8080
    Public Shared Property ProfilerPath As String = String.Empty

    Private Shared ReadOnly Property SettingsPath As String
        Get
            ' Load and Save both build the file path from this folder under the user's application
            ' data, so the file Save writes is the one Load reads.
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Solnovia Ixvaza", "CommonNameTool")
        End Get
    End Property

    ''' <summary>
    ''' A missing file leaves the settings as they are.
    ''' </summary>
    Public Shared Sub Load()
        Dim FileName = Path.Combine(SettingsPath, "Settings.xml")
        If Not File.Exists(FileName) Then Return

        Dim Root As XElement = XDocument.Load(FileName).Root
        ' Each element must exist, or .Value fails on Nothing; CBool and CInt throw on text they
        ' can't convert, and fields assigned before the failure keep their new values.
        UseHttpJolie = CBool(Root.Element("UseHttpJolie").Value)
        JolieServer = Root.Element("JolieServer").Value
        JoliePort = CInt(Root.Element("JoliePort").Value)
        ProfilerPath = Root.Element("ProfilerPath").Value
    End Sub

    Public Shared Sub Save()
        ' Creates the folder on the first save; an existing folder is left alone.
        Directory.CreateDirectory(SettingsPath)
        Dim Root As New XElement("Settings",
                                 New XElement("UseHttpJolie", UseHttpJolie),
                                 New XElement("JolieServer", JolieServer),
                                 New XElement("JoliePort", JoliePort),
                                 New XElement("ProfilerPath", ProfilerPath))
        Root.Save(Path.Combine(SettingsPath, "Settings.xml"))
    End Sub

End Class
