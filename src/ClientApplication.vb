Imports System.IO
Imports System.Collections.Specialized
Imports System
Imports System.Net.Sockets
Imports System.Configuration
Imports System.Threading
Imports System.Reflection
Imports System.Security
Imports System.Security.Permissions
Imports System.Security.Policy
Imports System.Deployment.Application
Imports System.Diagnostics
''' <summary>
''' Prepares and launches the main executable. It merges settings, optionally connects to an
''' application server, creates a new AppDomain with its own config and runs the executable there,
''' then cleans up.
''' </summary>
Friend Class ClientApplication
    ''' <summary>
    ''' Used both as the config key and, through DomainData.ApplicationUrl, as the AppDomain data
    ''' slot name for the server URL.
    ''' </summary>
    Private Const ApplicationServer_ConfigKey As String = "Application.Server.Url"
    ''' <summary>
    ''' Read as whole seconds by ApplicationServerConnectTimeoutSeconds.
    ''' </summary>
    Private Const ServerConnectTimeout_ConfigKey As String = "Application.Server.ConnectTimeout"
    Private Const MainAssemblyName As String = "VALDEZO.CYTEBEX"
    ''' <summary>
    ''' HasArgument matches this as a whole argument, ignoring case.
    ''' </summary>
    Private Const DBSyncArgument As String = "/dbsync"
    ''' <summary>
    ''' Assembly-qualified type name passed to the main executable as its only argument when a DB
    ''' sync run has no server.
    ''' </summary>
    Private Const DBSyncStartupTypeName As String = "VALDEZO.CYTEBEX.Tools.DBSync.Main+Initializer, VALDEZO.CYTEBEX.Tools.DBSync"
    Private Const LaunchDBSync_ConfigKeyName As String = "Application.LaunchDBSync"

    ''' <summary>
    ''' Opened by InitAssemblyLoader and used once by GetMainAssemblyFileName to download the main
    ''' assembly. It is closed and cleared by whichever of that method or UnloadAssemblyLoader runs
    ''' first.
    ''' </summary>
    Private Shared _client As Socket

    ''' <summary>
    ''' Publishes the current ApplicationServerUrl under "ApplicationServerUrl". Execute calls this
    ''' for the current domain before settings are merged and again for the new domain afterwards,
    ''' so only the new domain sees a server given on the command line.
    ''' </summary>
    Private Shared Sub InitDomain(domain As AppDomain)
        domain.SetData("ApplicationServerUrl", ApplicationServerUrl)
    End Sub

    ''' <summary>
    ''' With a server connection, the main assembly comes from the server, and the socket is closed
    ''' whether or not the download succeeds. Without one, the local copies found by
    ''' AssemblyResolutionTools are ranked.
    ''' </summary>
    Private Shared Function GetMainAssemblyFileName() As String
        If _client IsNot Nothing Then
            Try
                Return TransmissionTools.DownloadAssembly(_client, MainAssemblyName)
            Finally
                _client.Close()
                _client = Nothing
            End Try
        Else
            Dim files = AssemblyResolutionTools.FindAssemblyFilePaths(MainAssemblyName & ".exe", False)
            ' No candidate returns Nothing, which Execute turns into "Main executable not found."
            If files Is Nothing OrElse files.Length = 0 Then
                Return Nothing
            ElseIf files.Length = 1 Then
                Return files(0)
            End If

            Dim selectedFile As FileInfo = Nothing
            Dim selectedVersion As Version = Nothing
            For Each filePath In files
                Dim candidateFile = New FileInfo(filePath)
                Dim versionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(filePath)
                ' Stays Nothing when FileVersion is empty or not a valid Version string, so the
                ' file ranks as unversioned.
                Dim candidateVersion As Version = Nothing
                If Not String.IsNullOrEmpty(versionInfo.FileVersion) Then
                    Try
                        candidateVersion = New Version(versionInfo.FileVersion)
                    Catch ex As Exception
                    End Try
                End If

                Dim selectCandidate = False

                If selectedFile Is Nothing Then
                    selectCandidate = True
                ElseIf selectedVersion Is Nothing AndAlso candidateVersion IsNot Nothing Then
                    selectCandidate = True
                ElseIf selectedVersion IsNot Nothing AndAlso candidateVersion IsNot Nothing Then
                    If candidateVersion > selectedVersion Then
                        selectCandidate = True
                    ElseIf candidateVersion = selectedVersion AndAlso candidateFile.LastWriteTimeUtc > selectedFile.LastWriteTimeUtc Then
                        selectCandidate = True
                    End If
                End If

                If selectCandidate Then
                    selectedFile = candidateFile
                    selectedVersion = candidateVersion
                End If
            Next
            ' selectedFile is set on the first pass, so it is never Nothing here once two or more
            ' files exist.
            Return selectedFile.FullName
        End If
    End Function

    Private Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Blocks while the main executable runs in its own AppDomain. Errors are not thrown; they are
    ''' reported through info and returned as text in exceptionText, which stays Nothing on success.
    ''' </summary>
    Friend Shared Sub Execute(args() As String, ByRef exceptionText As String)
        Dim info As ExecutableInfo = Nothing
        Dim newDomain As AppDomain = Nothing
        Try
            exceptionText = Nothing

            InitDomain(AppDomain.CurrentDomain)

            Dim isDBSyncCommand = HasArgument(args, DBSyncArgument)
            ' The config flag is read with Boolean.Parse, so any text other than true or false (in
            ' any case) throws and ends the run through the Catch below.
            If Not isDBSyncCommand AndAlso Not String.IsNullOrEmpty(ConfigurationManager.AppSettings(LaunchDBSync_ConfigKeyName)) AndAlso Boolean.Parse(ConfigurationManager.AppSettings(LaunchDBSync_ConfigKeyName)) Then
                isDBSyncCommand = True
            End If


            info = New ExecutableInfo()
            If ClientApplicationMainSettings.AllowUIInteraction AndAlso Not isDBSyncCommand Then ' If LaunchDBSync=True then no UI interaction must be allowed
                info.InitializeUI()
            End If

            ' Must run before InitAssemblyLoader and before ApplicationServerUrl is read, because
            ' merging settings may set DomainData.ApplicationUrl from server and port arguments.
            Dim configFile = GetConfigFile(args, AppDomain.CurrentDomain.SetupInformation.ConfigurationFile)

            InitAssemblyLoader(ApplicationServerUrl, TimeSpan.FromSeconds(ApplicationServerConnectTimeoutSeconds))


            Dim setup As New AppDomainSetup()
            setup.ApplicationName = info.ApplicationName
            setup.ConfigurationFile = configFile
            ' With no config file, the new domain uses this domain's base directory; otherwise it
            ' uses AssemblyResolutionTools.BasePath.
            If String.IsNullOrEmpty(setup.ConfigurationFile) Then
                setup.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory
            Else
                setup.ApplicationBase = AssemblyResolutionTools.BasePath
            End If
            ' The property takes a string, and "False" turns shadow copying off, so assemblies
            ' load from their own files.
            setup.ShadowCopyFiles = Boolean.FalseString


            ' The new domain gets the grant set of this application's trust when one exists;
            ' otherwise the code below grants full trust.
            Dim permissions As PermissionSet = Nothing
            Try
                If AppDomain.CurrentDomain.ApplicationTrust IsNot Nothing AndAlso AppDomain.CurrentDomain.ApplicationTrust.DefaultGrantSet IsNot Nothing Then
                    permissions = AppDomain.CurrentDomain.ApplicationTrust.DefaultGrantSet.PermissionSet
                End If
            Catch ex As NotImplementedException ' Mono has no ApplicationTrust
            End Try
            If permissions Is Nothing Then
                permissions = New PermissionSet(PermissionState.Unrestricted)
            End If

            newDomain = AppDomain.CreateDomain(info.ApplicationName, AppDomain.CurrentDomain.Evidence, setup, permissions, Nothing)
            newDomain.SetData("CYTEBEXApplication", info)
            ' Lets code in the new domain see the ClickOnce deployment state. ActivationUri is
            ' passed only for network-deployed runs that have one.
            newDomain.SetData("IsNetworkDeployed", ApplicationDeployment.IsNetworkDeployed)
            If ApplicationDeployment.IsNetworkDeployed AndAlso ApplicationDeployment.CurrentDeployment.ActivationUri IsNot Nothing Then newDomain.SetData("ActivationUri", ApplicationDeployment.CurrentDeployment.ActivationUri.ToString())
            InitDomain(newDomain)

            ' Must come after InitAssemblyLoader, because this call consumes the socket it opened.
            Dim mainAssemblyFileName = GetMainAssemblyFileName()
            If mainAssemblyFileName Is Nothing Then
                Throw New ApplicationException("Main executable not found.")
            End If

            ' Unload assembly requested from server
            UnloadAssemblyLoader()


            Dim startupTypeName As String
            ' The DB sync entry type is used only when there is no server. With a server, the
            ' configured startup type applies even for DB sync runs.
            If ApplicationServerUrl Is Nothing AndAlso isDBSyncCommand Then
                startupTypeName = DBSyncStartupTypeName
            Else
                startupTypeName = ClientApplicationMainSettings.StartupTypeName
            End If
            ' With no type name, the entry point runs with no arguments; otherwise the type name
            ' is its only argument.
            If startupTypeName Is Nothing Then
                ' The DirectCast selects the overload taking Evidence, since a bare Nothing would
                ' be ambiguous between overloads.
                newDomain.ExecuteAssembly(mainAssemblyFileName, DirectCast(Nothing, Evidence))
            Else
                newDomain.ExecuteAssembly(mainAssemblyFileName, Nothing, New String() {startupTypeName})
            End If
        Catch ex As Exception
            If info IsNot Nothing Then
                info.ReportException(ex)
            End If
            exceptionText = ex.ToString()
        Finally
            ' Cleanup runs whatever happened: info is disposed, the domain is unloaded and the
            ' socket is closed. Errors from the unload and the file deletions are ignored.
            If info IsNot Nothing Then
                info.Dispose()
            End If
            Try
                If newDomain IsNot Nothing Then
                    AppDomain.Unload(newDomain)
                End If
            Catch ex As Exception
            End Try
            UnloadAssemblyLoader()

            Try
                ' Set only when GetConfigFile wrote a merged config file.
                If DomainData.TempConfigFile IsNot Nothing Then
                    File.Delete(DomainData.TempConfigFile)
                    ' The empty file whose name GetTempFileName reserved for it.
                    File.Delete(Path.ChangeExtension(DomainData.TempConfigFile, Nothing))
                End If
            Catch ex As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Compares whole arguments, ignoring case. "/DBSYNC" matches "/dbsync", but "/dbsync:1" does
    ''' not. Nothing args gives False.
    ''' </summary>
    Private Shared Function HasArgument(args() As String, argName As String) As Boolean
        If args IsNot Nothing Then
            For Each arg In args
                If String.Equals(arg, argName, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next arg
        End If
        Return False
    End Function
    ''' <summary>
    ''' The debugger does not step into this method.
    ''' </summary>
    <System.Diagnostics.DebuggerHidden()>
    Private Shared Sub InitAssemblyLoader(applicationUrl As String, connectTimeout As TimeSpan)
        ' No server URL means local mode: _client stays Nothing, and the main assembly is searched
        ' for on disk.
        If applicationUrl Is Nothing Then Return
        Try
            ' UNC paths are not accepted as server URLs.
            If applicationUrl.StartsWith("\\") Then
                Throw New NotSupportedException()
            End If
            Dim serverUri = New Uri(applicationUrl)
            ' When ART.IsDebug() is True, connecting is retried. Each failure sleeps 3 seconds,
            ' and the 10th failure is rethrown, so giving up takes about 30 seconds of sleeping
            ' plus ten connect attempts.
            If ART.IsDebug() Then
                Dim finished As Boolean
                Dim numWaited = 0
                Do

                    Try
                        _client = TransmissionTools.CreateSocket(serverUri.Host, serverUri.Port, connectTimeout)
                        finished = True
                    Catch ex As Exception
                        Thread.Sleep(3000)
                        finished = False
                        numWaited += 1
                        If numWaited >= 10 Then
                            Throw ex
                        End If
                    End Try
                Loop While (Not finished)
            Else
                _client = TransmissionTools.CreateSocket(serverUri.Host, serverUri.Port, connectTimeout)
            End If
        Catch ex As Exception
            ' Closes any socket that was set before passing the error on to Execute.
            If _client IsNot Nothing Then
                _client.Close()
            End If
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Can be called repeatedly. Close errors are ignored, and the field is cleared, so a second
    ''' call does nothing.
    ''' </summary>
    Private Shared Sub UnloadAssemblyLoader()
        Try
            If _client IsNot Nothing Then
                _client.Close()
                _client = Nothing
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Shared ReadOnly Property [Namespace]() As String
        Get
            Return GetType(ClientApplicationMainSettings).Namespace
        End Get
    End Property

    ''' <summary>
    ''' Merges appSettings with key=value arguments, and arguments win. Each argument is split at
    ''' its first '=' and both sides are trimmed, so "a = b=c" gives key "a" and value "b=c".
    ''' Arguments without '=', such as "/dbsync", are ignored.
    ''' </summary>
    Private Shared Function GetAppSettings(mainArgs() As String, ByRef configFile As String) As NameValueCollection
        Dim hasParameters As Boolean

        Dim settings As New NameValueCollection()
        For Each name As String In ConfigurationManager.AppSettings.Keys
            settings.[Set](name, ConfigurationManager.AppSettings.[Get](name))
        Next name

        If mainArgs IsNot Nothing Then
            For Each param In mainArgs
                Dim i As Integer = param.IndexOf("="c)
                If i <> -1 Then
                    Dim key = param.Substring(0, i).Trim()
                    settings.[Set](key, param.Substring(i + 1).Trim())
                    hasParameters = True
                End If
            Next param
        End If

        Dim server_value As String = Nothing
        Dim port_value As String = Nothing
        Dim serverUrl_value As String = Nothing
        ' Keys are compared lower-cased, so "Server" or "PORT" are also recognised.
        For Each key As String In settings.Keys
            Select Case key.ToLower()
                Case "server"
                    server_value = settings(key)
                Case "port"
                    port_value = settings(key)
                Case ApplicationServer_ConfigKey.ToLower()
                    serverUrl_value = settings(key)
            End Select
        Next key

        If server_value IsNot Nothing AndAlso port_value IsNot Nothing Then
            settings.[Set](ApplicationServer_ConfigKey, String.Format("tcp://{0}:{1}", server_value, port_value))
            DomainData.ApplicationUrl = settings(ApplicationServer_ConfigKey)
        ElseIf serverUrl_value IsNot Nothing Then
            settings.[Set](ApplicationServer_ConfigKey, serverUrl_value)
            DomainData.ApplicationUrl = settings(ApplicationServer_ConfigKey)
        End If

        ' Returning Nothing tells GetConfigFile to keep the current config.
        ' DomainData.ApplicationUrl may still have been set above from config values.
        If Not hasParameters Then
            Return Nothing
        End If
        Return settings
    End Function
    ''' <summary>
    ''' Writes the merged settings to a new config file containing only an appSettings section and
    ''' returns its path. Without key=value arguments, the current config path is returned
    ''' unchanged.
    ''' </summary>
    Private Shared Function GetConfigFile(args() As String, currentConfigFile As String) As String
        Dim settings As NameValueCollection = GetAppSettings(args, currentConfigFile)
        If settings Is Nothing Then
            Return currentConfigFile
        End If
        ' GetTempFileName creates an empty .tmp file and returns its full path, so Combine yields
        ' that same path. Appending ".config" names a second file.
        Dim configFile As String = Path.Combine(Path.GetTempPath(), Path.GetTempFileName()) & ".config"
        Dim writer As StreamWriter = File.CreateText(configFile)
        Try
            writer.WriteLine("<?xml version='1.0' encoding='utf-8' ?>")
            writer.WriteLine("<configuration>")
            writer.WriteLine("    <appSettings>")
            For Each settingName As String In settings.Keys
                ' SecurityElement.Escape turns quotes, ampersands and angle brackets into
                ' entities, so values stay valid inside the single-quoted attributes.
                writer.WriteLine(String.Format("        <add key='{0}' value='{1}' />", SecurityElement.Escape(settingName), SecurityElement.Escape(settings(settingName))))
            Next settingName
            writer.WriteLine("    </appSettings>")
            writer.WriteLine("</configuration>")
        Finally
            writer.Close()
        End Try
        ' Recorded so the Finally block in Execute can delete both temp files.
        DomainData.TempConfigFile = configFile

        Return configFile
    End Function

    ''' <summary>
    ''' A URL from the arguments, held in DomainData, wins over the config file value. The result is
    ''' Nothing when neither is set.
    ''' </summary>
    Private Shared ReadOnly Property ApplicationServerUrl() As String
        Get
            If DomainData.ApplicationUrl IsNot Nothing Then
                Return DomainData.ApplicationUrl
            End If
            Return ConfigurationManager.AppSettings.[Get](ApplicationServer_ConfigKey)
        End Get
    End Property

    ''' <summary>
    ''' Missing or non-integer values give 0. For example, "abc" gives 0 and "15" gives 15.
    ''' </summary>
    Private Shared ReadOnly Property ApplicationServerConnectTimeoutSeconds() As Integer
        Get
            Dim connectTimeoutStr = ConfigurationManager.AppSettings.[Get](ServerConnectTimeout_ConfigKey)
            Dim seconds As Integer = 0
            If Not String.IsNullOrEmpty(connectTimeoutStr) AndAlso Integer.TryParse(connectTimeoutStr, seconds) Then
                Return seconds
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' True for a code base starting with "http" or "https", compared lower-cased.
    ''' </summary>
    Private Shared Function IsWebDownload() As Boolean
        Return Assembly.GetExecutingAssembly().CodeBase.ToLower().StartsWith("http")
    End Function

    ''' <summary>
    ''' Typed accessors over named slots in the current AppDomain's data. The values belong to each
    ''' domain, so another domain sees them only if they are set there.
    ''' </summary>
    Friend Class DomainData
        Public Shared Property ConfigFile() As String
            Get
                ' "APP_CONFIG_FILE" is the slot the .NET Framework reads for a domain's
                ' configuration file path.
                Return CStr(AppDomain.CurrentDomain.GetData("APP_CONFIG_FILE"))
            End Get
            Set(value As String)
                AppDomain.CurrentDomain.SetData("APP_CONFIG_FILE", value)
            End Set
        End Property

        Public Shared Property ApplicationUrl() As String
            Get
                Return CStr(AppDomain.CurrentDomain.GetData(ClientApplication.ApplicationServer_ConfigKey))
            End Get
            Set(value As String)
                AppDomain.CurrentDomain.SetData(ClientApplication.ApplicationServer_ConfigKey, value)
            End Set
        End Property

        Public Shared Property TempConfigFile() As String
            Get
                Return CStr(AppDomain.CurrentDomain.GetData("TempConfigFile"))
            End Get
            Set(value As String)
                AppDomain.CurrentDomain.SetData("TempConfigFile", value)
            End Set
        End Property

        ''' <summary>
        ''' Prevents instances, since all members are Shared.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class
End Class
