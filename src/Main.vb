Imports System.IO
Imports System.Reflection

Friend Class Main

    ''' <summary>
    ''' Windows Forms requires the entry thread to be single-threaded apartment (STA) for its UI and
    ''' COM components.
    ''' </summary>
    <STAThread()> _
    Shared Sub Main(ByVal args() As String)

        ' This AppDomain slot holds the path of the configuration file that ConfigurationManager
        ' reads.
        Dim appCfg As String = AppDomain.CurrentDomain.GetData("APP_CONFIG_FILE").ToString

        '2012-08-07
        'Use the App.config file of this EXE if the given argument (if present) starts with "."
        If (args IsNot Nothing AndAlso args.Length <> 0 _
                    AndAlso args(0).StartsWith(".")) Then
            ' Example: with "C:\App\Client.exe.config" and argument ".\test.config", the result is
            ' "C:\App\.\test.config". Arguments not starting with "." keep the default file.
            appCfg = IO.Path.Combine(IO.Path.GetDirectoryName(appCfg), args(0))
        End If


        'Important: The VALDEZO.CYTEBEX.Application.exe file may not contain any other references than to the .Net framework: It should just look for the latest assembly and call that one. 
        AppDomain.CurrentDomain.SetData("APP_CONFIG_FILE", appCfg)

        Call ClientApplication.Execute(args, Nothing)
    End Sub

End Class
'Important: The VALDEZO.CYTEBEX.Application.exe file may not contain any other
'references than to the .Net framework: It should just look for the latest 
'assembly and call that one.

Friend Class ART

#Region " Delegate Tools "
    ''' <summary>
    ''' Each member here forwards unchanged to AssemblyResolutionTools.
    ''' </summary>
    Public Shared Function GetAssemblyPaths() As String()
        Return AssemblyResolutionTools.GetAssemblyPaths()
    End Function

    Public Shared Function GetAssemblyName(ByVal fullAssemblyName As String) As String
        Return AssemblyResolutionTools.GetAssemblyName(fullAssemblyName)
    End Function

    Public Shared Function GetPath(ByVal value As String) As String
        Return AssemblyResolutionTools.GetPath(value)
    End Function

    Public Shared ReadOnly Property BasePath() As String
        Get
            Return AssemblyResolutionTools.BasePath
        End Get
    End Property

    Public Shared Function FindAssemblyFilePath(ByVal assemblyFile As String) As String
        Return AssemblyResolutionTools.FindAssemblyFilePath(assemblyFile)
    End Function

    Public Shared Function FindAssemblyFilePath(ByVal assemblyFile As String, ByVal appendExtension As Boolean) As String
        Return AssemblyResolutionTools.FindAssemblyFilePath(assemblyFile, appendExtension)
    End Function

    Public Shared Function GetTypeFromName(ByVal typeName As String) As Type
        Return AssemblyResolutionTools.GetTypeFromName(typeName)
    End Function

    Public Shared Function GetAssemblyNameFromTypeName(ByVal fullTypeName As String) As String
        Return AssemblyResolutionTools.GetAssemblyNameFromTypeName(fullTypeName)
    End Function

    Friend Shared Function IsDebug() As Boolean
        Return AssemblyResolutionTools.IsDebug()
    End Function
#End Region

    ''' <summary>
    ''' Private constructor: only the shared members are usable.
    ''' </summary>
    Private Sub New()

    End Sub

End Class
'Important: The VALDEZO.CYTEBEX.Application.exe file may not contain any other
'references than to the .Net framework: It should just look for the latest 
'assembly and call that one.

Friend Class AssemblyResolutionTools

#Region " Consts "
    ''' <summary>
    ''' Every appSettings key starting with this prefix plus "." names one extra search folder, e.g.
    ''' "Application.BinaryFolder.1".
    ''' </summary>
    Public Const Configuration_PrivateApplicationPath As String = "Application.BinaryFolder"
#End Region

#Region " Run-time caching variables "
    ''' <summary>
    ''' AppDomain slot that caches the folder list for all code in this AppDomain.
    ''' </summary>
    Public Const AppDomainDataName_AssemblyPaths As String = "_asmpaths_"
    Private Const ApplicationDebug_ConfigKey As String = "Application.Debug"


    ''' <summary>
    ''' Computed once on first use of BasePath and never refreshed.
    ''' </summary>
    Private Shared _basePath As String
#End Region

#Region " Assembly Paths "

    ''' <summary>
    ''' Sort-of private method (therefore friend class visibility) to avoid 
    ''' loading loops. For some reason IIS/Web Service does not set private 
    ''' assembly path and therefore fails to find ValueObjects in a 
    ''' distributed environment. 
    ''' Therefore it is the responsability of ApplicationContext to determine
    ''' the paths and set them here.
    ''' </summary>
    ''' <param name="paths">Paths to setting assemblies</param>
    ''' <remarks></remarks>
    Friend Shared Sub SetAssemblyPaths(ByVal paths() As String)
        ' Replaces the cache. Later GetAssemblyPaths calls return these paths without reading the
        ' configuration.
        AppDomain.CurrentDomain.SetData(AppDomainDataName_AssemblyPaths, paths)
    End Sub

    Public Shared Function GetAssemblyPaths() As String()
        ' TryCast yields Nothing when the slot is empty or holds something other than String(),
        ' which triggers a reread.
        Dim paths() As String = TryCast(AppDomain.CurrentDomain.GetData(AppDomainDataName_AssemblyPaths), String())
        If paths Is Nothing Then
            Dim allPaths As New List(Of String)
            ' Folders keep the order of AllKeys. A key with an empty value adds String.Empty.
            For Each key As String In System.Configuration.ConfigurationManager.AppSettings.AllKeys
                If key.StartsWith(AssemblyResolutionTools.Configuration_PrivateApplicationPath & ".") Then
                    allPaths.Add(GetPath(System.Configuration.ConfigurationManager.AppSettings.Get(key)))
                End If
            Next
            paths = allPaths.ToArray
            ' An empty list is cached as well, so the configuration is read only once.
            SetAssemblyPaths(paths)
        End If
        Return paths
    End Function
#End Region 'Assembly Paths

    Public Shared Function GetAssemblyName(ByVal fullAssemblyName As String) As String
        fullAssemblyName = fullAssemblyName.Trim
        Dim pos As Integer = fullAssemblyName.IndexOf(","c)
        If pos = -1 Then
            Return fullAssemblyName
        Else
            Return fullAssemblyName.Substring(0, pos).Trim
        End If
    End Function

    Public Shared Function GetAssemblyNameFromTypeName(ByVal fullTypeName As String) As String
        fullTypeName = fullTypeName.Trim
        Dim pos As Integer = fullTypeName.IndexOf(","c)
        If pos = -1 Then
            Return String.Empty
        Else
            Return AssemblyResolutionTools.GetTypeName(fullTypeName.Substring(pos + 1).Trim)
        End If
    End Function

    Public Shared Function GetTypeFromName(ByVal typeName As String) As Type
        Dim assemblyName As String = GetAssemblyNameFromTypeName(typeName)

        ' Any assembly name starting with "system", in any case, is looked up among loaded
        ' assemblies and then in the runtime directory.
        If assemblyName.ToLower.StartsWith("system") Then
            'Find a system assembly (which might not be loaded already)
            Dim typeAssembly As Assembly = Nothing

            'Maybe it is loaded?
            For Each asm As Assembly In AppDomain.CurrentDomain.GetAssemblies
                ' Matches on simple name only, ignoring case.
                If String.Compare(AssemblyResolutionTools.GetTypeName(asm.FullName), assemblyName, True) = 0 Then
                    'The loaded assembly has the name we are looking for.
                    typeAssembly = asm
                    Exit For
                End If
            Next

            'If not available: Load it
            If typeAssembly Is Nothing Then
                Dim asmPath As String
                ' GetFiles returns rooted paths, so the Path.Combine below returns asmPath as is.
                ' The loop has no Exit For, so the last matching file wins.
                For Each asmPath In IO.Directory.GetFiles(Runtime.InteropServices.RuntimeEnvironment.GetRuntimeDirectory, "*.dll")
                    If StringComparer.OrdinalIgnoreCase.Equals(Path.GetFileNameWithoutExtension(asmPath), assemblyName) Then
                        typeAssembly = Reflection.Assembly.LoadFrom(Path.Combine(Runtime.InteropServices.RuntimeEnvironment.GetRuntimeDirectory, asmPath))
                    End If
                Next
                If typeAssembly Is Nothing Then
                    Throw New ApplicationException("Unknown assembly " & GetAssemblyNameFromTypeName(typeName))
                End If
            End If

            ' Both branches pass throwOnError and ignoreCase as True: an unknown type throws
            ' instead of returning Nothing.
            Return typeAssembly.GetType(AssemblyResolutionTools.GetTypeName(typeName), True, True)
        Else
            'simply call higher framework to attempt to find the type.
            Return Type.GetType(typeName, True, True)
        End If
    End Function

    ''' <summary>
    ''' Example: "Ns.MyType, Foo.Bar" gives "Ns.MyType".
    ''' </summary>
    Public Shared Function GetTypeName(ByVal typeName As String) As String
        typeName = typeName.Trim
        Dim pos As Integer = typeName.IndexOf(","c)
        If pos = -1 Then
            Return typeName
        Else
            Return typeName.Substring(0, pos).Trim
        End If
    End Function

    ''' <summary>
    ''' Only values starting with "." are resolved against BasePath. Example: ".\..\bin" with
    ''' BasePath "C:\App\cfg" gives "C:\App\bin". Other values, relative or absolute, come back
    ''' unchanged.
    ''' </summary>
    Public Shared Function GetPath(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return String.Empty
        Else
            If value.StartsWith(".") Then
                Dim di As New DirectoryInfo(IO.Path.Combine(BasePath, value))
                value = di.FullName
            End If
            Return value
        End If
    End Function

    Public Shared ReadOnly Property BasePath() As String
        Get
            ' Fixed after the first read: later changes to APP_CONFIG_FILE do not move it.
            If _basePath Is Nothing Then
                Dim appCfg As String = Nothing
                If Not AppDomain.CurrentDomain.GetData("APP_CONFIG_FILE") Is Nothing Then
                    appCfg = AppDomain.CurrentDomain.GetData("APP_CONFIG_FILE").ToString
                End If
                If appCfg Is Nothing OrElse appCfg.Length = 0 Then
                    _basePath = AppDomain.CurrentDomain.BaseDirectory
                Else
                    ' Example: "C:\App\Client.exe.config" gives "C:\App".
                    _basePath = Path.GetDirectoryName(appCfg)
                End If
            End If
            Return _basePath
        End Get
    End Property

#Region " FindAssembly *.dll "
    ''' <summary>
    ''' Finds the assembly file.
    ''' </summary>
    ''' <param name="assemblyFile">File name of the assembly.</param>
    ''' <returns>An absolute path to the given assembly file. Null if not found.</returns>
    ''' <remarks>If the file name (even partially) ends with ".dll" the path is 
    ''' searched as is and no extension is added. If not, it is assumed ".dll" must be added.</remarks>
    Public Shared Function FindAssemblyFilePath(ByVal assemblyFile As String) As String
        ' The extension check ignores case. "Foo.DLL" is searched as is, while "Foo" tries
        ' "Foo.dll" and then "Foo.exe".
        Return FindAssemblyFilePath(assemblyFile, Not (assemblyFile.ToLower.EndsWith(".dll") OrElse assemblyFile.ToLower().EndsWith(".exe")))
    End Function
    ''' <summary>
    ''' Finds the assembly file.
    ''' </summary>
    ''' <param name="assemblyFile">File name of the assembly.</param>
    ''' <param name="appendExtension">True to append the dll extension to the given file name. False to use the file name as is.</param>
    ''' <returns>An absolute path to the given assembly file. Null if not found.</returns>
    ''' <remarks></remarks>
    Public Shared Function FindAssemblyFilePath(ByVal assemblyFile As String, ByVal appendExtension As Boolean) As String

        'Check the Application.BinaryFolder in the App.config:
        If appendExtension Then
            ' Search order: BasePath first, then the configured folders in their order. Within
            ' each folder ".dll" comes before ".exe", and the first hit wins.
            If File.Exists(Path.Combine(BasePath, assemblyFile & ".dll")) Then
                Return Path.Combine(BasePath, assemblyFile & ".dll")
            ElseIf File.Exists(Path.Combine(BasePath, assemblyFile & ".exe")) Then
                Return Path.Combine(BasePath, assemblyFile & ".exe")
            End If

            Dim fullPath As String
            For Each fullPath In GetAssemblyPaths()
                If File.Exists(Path.Combine(fullPath, assemblyFile & ".dll")) Then
                    Return Path.Combine(fullPath, assemblyFile & ".dll")
                ElseIf File.Exists(Path.Combine(fullPath, assemblyFile & ".exe")) Then
                    Return Path.Combine(fullPath, assemblyFile & ".exe")
                End If
            Next
        Else
            If File.Exists(Path.Combine(BasePath, assemblyFile)) Then
                Return Path.Combine(BasePath, assemblyFile)
            End If

            Dim fullPath As String
            For Each fullPath In GetAssemblyPaths()
                If File.Exists(Path.Combine(fullPath, assemblyFile)) Then
                    Return Path.Combine(fullPath, assemblyFile)
                End If
            Next
        End If


        'file not found.
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the given assembly file in all the distinct paths and returns a fully qualified path for each file found.
    ''' </summary>
    ''' <param name="assemblyFile">File name of the assembly</param>
    ''' <returns>An array of absolute paths to the given assembly file. Never returns null: Empty array of no files were found.</returns>
    ''' <remarks>If the file name (even partially) ends with ".dll" the path is searched as is and no extension is added.
    ''' If not, it is assumed ".dll" must be added.</remarks>
    Public Shared Function FindAssemblyFilePaths(ByVal assemblyFile As String) As String()
        Return FindAssemblyFilePaths(assemblyFile, Not (assemblyFile.ToLower.EndsWith(".dll") OrElse assemblyFile.ToLower().EndsWith(".exe")))
    End Function
    ''' <summary>
    ''' Finds the given assembly file in all the distinct paths and returns a fully qualified path for each file found.
    ''' </summary>
    ''' <param name="assemblyFile">File name of the assembly</param>
    ''' <param name="appendExtension">True to append the dll extension to the given file name. False to use the file name as is.</param>
    ''' <returns>An array of absolute paths to the given assembly file. Never returns null: Empty array of no files were found.</returns>
    ''' <remarks></remarks>
    Public Shared Function FindAssemblyFilePaths(ByVal assemblyFile As String, ByVal appendExtension As Boolean) As String()
        ' Same order as FindAssemblyFilePath, but every hit is kept. A configured folder equal to
        ' BasePath lists the same file twice.
        Dim allPaths As New List(Of String)

        'Check the Application.BinaryFolder in the App.config:
        If appendExtension Then
            If File.Exists(Path.Combine(BasePath, assemblyFile & ".dll")) Then
                allPaths.Add(Path.Combine(BasePath, assemblyFile & ".dll"))
            End If
            If File.Exists(Path.Combine(BasePath, assemblyFile & ".exe")) Then
                allPaths.Add(Path.Combine(BasePath, assemblyFile & ".exe"))
            End If

            Dim fullPath As String
            For Each fullPath In GetAssemblyPaths()
                If File.Exists(Path.Combine(fullPath, assemblyFile & ".dll")) Then
                    allPaths.Add(Path.Combine(fullPath, assemblyFile & ".dll"))
                End If
                If File.Exists(Path.Combine(fullPath, assemblyFile & ".exe")) Then
                    allPaths.Add(Path.Combine(fullPath, assemblyFile & ".exe"))
                End If
            Next
        Else
            If File.Exists(Path.Combine(BasePath, assemblyFile)) Then
                allPaths.Add(Path.Combine(BasePath, assemblyFile))
            End If

            Dim fullPath As String
            For Each fullPath In GetAssemblyPaths()
                If File.Exists(Path.Combine(fullPath, assemblyFile)) Then
                    allPaths.Add(Path.Combine(fullPath, assemblyFile))
                End If
            Next
        End If

        ' Empty array, never Nothing, when nothing is found.
        Return allPaths.ToArray()
    End Function
#End Region 'FindAssembly

    Friend Shared Function IsDebug() As Boolean
        Dim debug As Boolean = False
        ' A missing key or a value other than "true"/"false" (any case) leaves the result False.
        If Not debug AndAlso System.Configuration.ConfigurationManager.AppSettings.Item(AssemblyResolutionTools.ApplicationDebug_ConfigKey) IsNot Nothing Then
            Boolean.TryParse(System.Configuration.ConfigurationManager.AppSettings.Item(AssemblyResolutionTools.ApplicationDebug_ConfigKey), debug)
        End If
        Return debug
    End Function

    Private Sub New()

    End Sub


End Class
