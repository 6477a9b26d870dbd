''' <summary>
''' Checks that AssemblyResolutionTools.GetTypeFromName resolves type names with and without an
''' assembly part, and that AssemblyStateInfo reads a file's simple name even after that file's
''' assembly was loaded from bytes.
''' </summary>
Public Class AssemblyResolutionTests

    <Fact>
    Public Sub TypeNamesResolveWithAndWithoutAnAssemblyName()
        Assert.Equal(GetType(String), AssemblyResolutionTools.GetTypeFromName("System.String"))
        Assert.Equal(GetType(Uri), AssemblyResolutionTools.GetTypeFromName("System.Uri, System"))
    End Sub

    <Fact>
    Public Sub StateInfoOfAFileWhoseAssemblyIsLoadedFromBytes()
        Dim mainProgram = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "main1", "VALDEZO.CYTEBEX.exe")
        Reflection.Assembly.Load(File.ReadAllBytes(mainProgram))

        Dim info As New AssemblyStateInfo(mainProgram)

        Assert.Equal("VALDEZO.CYTEBEX", info.SimpleName)
    End Sub

End Class
