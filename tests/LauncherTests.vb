''' <summary>
''' Runs VALDEZO.CYTEBEX.Application.exe under Mono, as a user starts it, in a new folder with its
''' own config file and copies of the stand-in main program of file version 1 or 2.
''' </summary>
Public Class LauncherTests

    Private Shared ReadOnly BinFolder As String = AppDomain.CurrentDomain.BaseDirectory
    Private Const DBSyncStartupType As String = "VALDEZO.CYTEBEX.Tools.DBSync.Main+Initializer, VALDEZO.CYTEBEX.Tools.DBSync"

    <Fact>
    Public Sub RunsTheNewestCopyWithSplashInNamedDomain()
        ' The folder is relative to the launcher's folder and written with a backslash;
        ' MONO_IOMAP=all, set in MonoStart, lets Mono resolve it.
        Dim launcher = NewLauncher("<add key='Application.BinaryFolder.1' value='.\bin2' />")
        CopyMain(1, launcher)
        CopyMain(2, Path.Combine(launcher, "bin2"))

        Dim result = Run(launcher, True)

        Assert.Contains("VALDEZO.CYTEBEX 2.0.0.0 from " & Path.Combine(launcher, "bin2", "VALDEZO.CYTEBEX.exe"), result.Out)
        ' "Arguments: " followed directly by a line feed means the main program got no arguments.
        Assert.Contains("Arguments: " & vbLf, result.Out)
        Assert.Contains("AppDomain: IxreLia PM", result.Out)
        Assert.Contains("ApplicationName: IxreLia PM", result.Out)
        Assert.Contains("IsNetworkDeployed: False", result.Out)
    End Sub

    ''' <summary>
    ''' The higher file version wins wherever it lies; of equal versions the newer write time wins,
    ''' and of equal times the launcher's own folder, searched first, wins over the folders named
    ''' in the config (absolute or relative to it).
    ''' </summary>
    <Theory>
    <InlineData(2, 1, 0, "")>
    <InlineData(1, 1, -1, "bin2")>
    <InlineData(1, 1, 0, "")>
    Public Sub ChoosesByVersionThenWriteTimeThenSearchOrder(ownVersion As Integer, otherVersion As Integer, ownAgeDays As Integer, expectedFolder As String)
        ' Folder 1 is an absolute path that the test never creates, so the search must pass over
        ' it; folder 2 is relative.
        Dim launcher = NewLauncher(String.Format("<add key='Application.BinaryFolder.1' value='{0}' /><add key='Application.BinaryFolder.2' value='.\bin2' />", Path.Combine(Path.GetTempPath(), "none")))
        ' The times lie an hour back, so ownAgeDays -1 makes the launcher's copy a day older than
        ' bin2's. Case (1,1,-1) gives equal versions and an older own copy, so bin2 wins; case
        ' (1,1,0) gives equal times, so the launcher's folder wins.
        Dim writeTime = Date.Now.AddHours(-1)
        File.SetLastWriteTime(CopyMain(ownVersion, launcher), writeTime.AddDays(ownAgeDays))
        File.SetLastWriteTime(CopyMain(otherVersion, Path.Combine(launcher, "bin2")), writeTime)

        ' /dbsync runs without a splash, which this run needs because it has no display.
        Dim result = Run(launcher, False, "/dbsync")

        Assert.Contains(" from " & Path.Combine(launcher, expectedFolder, "VALDEZO.CYTEBEX.exe"), result.Out)
    End Sub

    <Fact>
    Public Sub ArgumentsOverrideSettingsInATemporaryConfig()
        Dim launcher = NewLauncher("<add key='Foo' value='old' /><add key='Kept' value='1' />")
        CopyMain(1, launcher)

        ' "Foo=bar" replaces the Foo setting while Kept stays untouched.
        Dim result = Run(launcher, False, "/dbsync", "Foo=bar")

        Assert.Contains("Setting Foo=bar" & vbLf, result.Out)
        Assert.Contains("Setting Kept=1" & vbLf, result.Out)
        Assert.Contains("ApplicationName: IxreLia PM", result.Out)
        Dim configFile = Line(result.Out, "Config file: ")
        ' The main program reads a config other than the launcher's, and that file no longer
        ' exists once the run is over.
        Assert.NotEqual(Path.Combine(launcher, "VALDEZO.CYTEBEX.Application.exe.config"), configFile)
        Assert.False(File.Exists(configFile))
    End Sub

    ''' <summary>
    ''' Run without a display: a splash would fail to open.
    ''' </summary>
    <Theory>
    <InlineData("", "/dbsync")>
    <InlineData("<add key='Application.LaunchDBSync' value='true' />", "")>
    Public Sub DBSyncRunsWithoutSplashAndHandsOverItsStartupType(settings As String, argument As String)
        Dim launcher = NewLauncher(settings)
        CopyMain(1, launcher)

        ' An empty argument is dropped by Run, so the second case relies on the setting alone.
        Dim result = Run(launcher, False, argument)

        ' Empty standard error shows that no splash was attempted.
        Assert.Equal("", result.Err)
        Assert.Contains("Arguments: " & DBSyncStartupType & vbLf, result.Out)
    End Sub

    <Theory>
    <InlineData("", "Main executable not found.")>
    <InlineData("<add key='Application.Server.Url' value='tcp://localhost:{0}' />", "Connection refused")>
    <InlineData("<add key='Application.Server.Url' value='\\host\share' />", "not supported")>
    Public Sub LaunchErrorsGoToStandardErrorWithoutSplash(settings As String, message As String)
        ' FreePort yields a port with no listener, so the connect is refused; the first case has
        ' no server and no local copy.
        Dim launcher = NewLauncher(String.Format(settings, FreePort()))

        Dim result = Run(launcher, False, "/dbsync")

        Assert.Contains(message, result.Err)
        ' Empty output shows that the main program never started.
        Assert.Equal("", result.Out)
    End Sub

    <Fact>
    Public Sub FetchesFromServerIntoCacheAndReusesIt()
        Dim served = NewFolder()
        CopyMain(1, served)
        Dim cache = NewFolder()
        Dim port = FreePort()
        Dim server = Process.Start(MonoStart(Path.Combine(BinFolder, "ApplicationServer.exe"), served, port.ToString()))
        Try
            ' Waits for the server's "Serving" line so it is listening before the launcher
            ' connects.
            server.StandardOutput.ReadLine()
            Dim launcher = NewLauncher(String.Format("<add key='Framework.BinCacheDirectory' value='{0}' />", cache))

            ' The server is given by arguments here and by the config's URL in the later runs.
            Dim result = Run(launcher, False, "/dbsync", "server=localhost", "port=" & port)
            Dim cachedFile = Line(result.Out, "VALDEZO.CYTEBEX 1.0.0.0 from ")
            Assert.StartsWith(Path.Combine(cache, "VALDEZO.CYTEBEX"), cachedFile)
            Assert.Contains("Arguments: " & vbLf, result.Out)
            Dim marker = New Date(2001, 1, 1)
            ' The second run must reuse this file: the client skips the download when the cached
            ' file's length equals the served size, so the marker write time survives.
            File.SetLastWriteTime(cachedFile, marker)

            launcher = NewLauncher(String.Format("<add key='Framework.BinCacheDirectory' value='{0}' /><add key='Application.Server.Url' value='tcp://localhost:{1}' />", cache, port))
            result = Run(launcher, False, "/dbsync")
            Assert.Equal(cachedFile, Line(result.Out, "VALDEZO.CYTEBEX 1.0.0.0 from "))
            Assert.Equal(marker, File.GetLastWriteTime(cachedFile))

            ' The served file is now version 2, so the cached file no longer serves and the new
            ' bytes are fetched into the cache.
            CopyMain(2, served)
            result = Run(launcher, False, "/dbsync")
            Assert.StartsWith(Path.Combine(cache, "VALDEZO.CYTEBEX"), Line(result.Out, "VALDEZO.CYTEBEX 2.0.0.0 from "))

            File.Delete(Path.Combine(served, "VALDEZO.CYTEBEX.exe"))
            result = Run(launcher, False, "/dbsync")
            ' The server now answers that it has no such assembly, and the launcher reports it
            ' even though the cache still holds a copy.
            Assert.Contains("Main executable not found.", result.Err)
        Finally
            ' The server loops forever, so it must be killed.
            server.Kill()
        End Try
    End Sub

    Private Shared Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    End Function

    ''' <summary>
    ''' Each launcher gets a fresh folder with its own copy of the executable and a config whose
    ''' appSettings hold the given fragment.
    ''' </summary>
    Private Shared Function NewLauncher(settings As String) As String
        Dim folder = NewFolder()
        File.Copy(Path.Combine(BinFolder, "VALDEZO.CYTEBEX.Application.exe"), Path.Combine(folder, "VALDEZO.CYTEBEX.Application.exe"))
        File.WriteAllText(Path.Combine(folder, "VALDEZO.CYTEBEX.Application.exe.config"), "<configuration><appSettings>" & settings & "</appSettings></configuration>")
        Return folder
    End Function

    Private Shared Function CopyMain(version As Integer, folder As String) As String
        Dim target = Path.Combine(Directory.CreateDirectory(folder).FullName, "VALDEZO.CYTEBEX.exe")
        ' Overwrite is on so a second copy replaces an existing one; the returned path lets
        ' callers set its write time.
        File.Copy(Path.Combine(BinFolder, "main" & version, "VALDEZO.CYTEBEX.exe"), target, True)
        Return target
    End Function

    Private Shared Function FreePort() As Integer
        ' Port 0 lets the system pick a free port; the listener is stopped at once, so the port is
        ' free only until something else takes it.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    Private Shared Function Line(output As String, prefix As String) As String
        ' Returns the text after the prefix up to the next line feed; output uses LF line ends
        ' under Mono.
        Dim start = output.IndexOf(prefix)
        Assert.True(start >= 0, prefix & " not in: " & output)
        start += prefix.Length
        Return output.Substring(start, output.IndexOf(vbLf, start) - start)
    End Function

    Private Shared Function MonoStart(exe As String, ParamArray args() As String) As ProcessStartInfo
        ' Each argument is quoted so that temp paths containing spaces stay whole.
        Dim info As New ProcessStartInfo("mono", String.Join(" ", (New String() {exe}).Concat(args).Select(Function(arg) """" & arg & """")))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Return info
    End Function

    Private Shared Function Run(launcher As String, withDisplay As Boolean, ParamArray args() As String) As (Out As String, Err As String)
        ' Empty arguments are dropped so that an InlineData of "" means no argument at all.
        Dim info = MonoStart(Path.Combine(launcher, "VALDEZO.CYTEBEX.Application.exe"), args.Where(Function(arg) arg <> "").ToArray())
        ' Without a display, DISPLAY names one that the test expects no X server to answer, so a
        ' splash cannot open.
        If Not withDisplay Then info.EnvironmentVariables("DISPLAY") = ":99999"
        Using launcherProcess = Process.Start(info)
            ' Both streams are read asynchronously before waiting so that a full pipe cannot block
            ' the child; the run gets sixty seconds.
            Dim out = launcherProcess.StandardOutput.ReadToEndAsync()
            Dim err = launcherProcess.StandardError.ReadToEndAsync()
            If Not launcherProcess.WaitForExit(60000) Then
                launcherProcess.Kill()
                Assert.Fail("The launcher did not end.")
            End If
            Return (out.Result, err.Result)
        End Using
    End Function

End Class
