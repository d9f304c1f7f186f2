' clsSettings is shared state, so these tests stay in one class and run one after another.
Public Class ProfileSelectionTests

    <Fact>
    Public Sub SaveThenLoadBringsBackEverySetting()
        ' On Linux ApplicationData is XDG_CONFIG_HOME, and it must exist.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Directory.CreateTempSubdirectory().FullName)
        ' Each value differs from its default, so a setting that was not read back would fail the
        ' asserts.
        clsSettings.UseHttpJolie = True
        clsSettings.JolieServer = "127.0.0.1"
        clsSettings.JoliePort = 9123
        clsSettings.ProfilerPath = "/opt/profiler"
        clsSettings.Save()

        ' Resetting to the defaults before Load means the asserts can pass only through values
        ' read from the file.
        clsSettings.UseHttpJolie = False
        clsSettings.JolieServer = "localhost"
        clsSettings.JoliePort = 8080
        clsSettings.ProfilerPath = String.Empty
        clsSettings.Load()

        Assert.True(clsSettings.UseHttpJolie)
        Assert.Equal("127.0.0.1", clsSettings.JolieServer)
        Assert.Equal(9123, clsSettings.JoliePort)
        Assert.Equal("/opt/profiler", clsSettings.ProfilerPath)
    End Sub

    <Fact>
    Public Sub JolieRequestCarriesTheEscapedIdAndAnErrorStatusRaises()
        ' Port 0 lets the system pick a free port; the probe is stopped so that HttpListener can
        ' take that port.
        Dim Probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        clsSettings.JolieServer = "127.0.0.1"
        clsSettings.JoliePort = CType(Probe.LocalEndpoint, IPEndPoint).Port
        Probe.Stop()

        Using Listener As New HttpListener
            Listener.Prefixes.Add($"http://127.0.0.1:{clsSettings.JoliePort}/")
            Listener.Start()
            Dim Urls As New List(Of String)
            Dim Server = Task.Run(Sub()
                                      ' The server answers exactly two requests, first with 200
                                      ' and then with 404, in the order the test sends them.
                                      For Each Status In {200, 404}
                                          Dim Context = Listener.GetContext()
                                          Urls.Add(Context.Request.RawUrl)
                                          Context.Response.StatusCode = Status
                                          Context.Response.Close()
                                      Next
                                  End Sub)

            clsJolie.SelectProfile("12 3&4")
            ' The space becomes %20 and the ampersand %26, so the whole ID stays one query value.
            Assert.Equal("/selectprofile?id=12%203%264", Urls.Single)
            ' The 404 reply makes WebClient throw WebException, and SelectProfile lets it through.
            Assert.Throws(Of WebException)(Sub() clsJolie.SelectProfile("5"))
            Server.Wait(5000)
        End Using
    End Sub

    <Fact>
    Public Sub ProfilerStartsWithTheIdAndAnEmptyPathRaises()
        ' touch stands in for the Profiler: the ID, a path with a space, must arrive as one argument.
        Dim ID = Path.Combine(Directory.CreateTempSubdirectory().FullName, "12 34.5")
        clsSettings.ProfilerPath = "/usr/bin/touch"
        clsProfiler.SelectProfile(ID)
        ' Process.Start does not wait for the program, so the test polls up to ten seconds for the
        ' file to appear.
        Assert.True(SpinWait.SpinUntil(Function() File.Exists(ID), 10000))

        ' An empty path fails File.Exists, so SelectProfile throws before starting any process.
        clsSettings.ProfilerPath = String.Empty
        Dim ex = Assert.Throws(Of FileNotFoundException)(Sub() clsProfiler.SelectProfile("1"))
        Assert.Contains("not set in Jolie settings", ex.Message)
    End Sub

End Class
