' Stand-in for the main program VALDEZO.CYTEBEX.exe, which the launcher runs in a new AppDomain.
' It is not the main program: it prints what the launcher handed it, reports progress on the
' splash and calls LoginReady on the ExecutableInfo in the domain data "CYTEBEXApplication".
Module Program

    Sub Main(ByVal args() As String)
        Dim location = Reflection.Assembly.GetExecutingAssembly().Location
        Console.WriteLine("VALDEZO.CYTEBEX {0} from {1}", FileVersionInfo.GetVersionInfo(location).FileVersion, location)
        Console.WriteLine("Arguments: {0}", String.Join(" ", args))
        Console.WriteLine("Config file: {0}", AppDomain.CurrentDomain.SetupInformation.ConfigurationFile)
        For Each key In Configuration.ConfigurationManager.AppSettings.AllKeys
            Console.WriteLine("Setting {0}={1}", key, Configuration.ConfigurationManager.AppSettings(key))
        Next
        Console.WriteLine("ApplicationServerUrl: {0}", AppDomain.CurrentDomain.GetData("ApplicationServerUrl"))
        Console.WriteLine("IsNetworkDeployed: {0}", AppDomain.CurrentDomain.GetData("IsNetworkDeployed"))
        Console.WriteLine("AppDomain: {0}", AppDomain.CurrentDomain.FriendlyName)

        Dim info As Object = AppDomain.CurrentDomain.GetData("CYTEBEXApplication")
        If info IsNot Nothing Then
            Console.WriteLine("ApplicationName: {0}", info.ApplicationName)
            For i = 1 To 3
                info.SetProgress("Loading", i, 3)
                Threading.Thread.Sleep(200)
            Next
            info.LoginReady()
        End If
    End Sub

End Module
