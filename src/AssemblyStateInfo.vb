' Captures an assembly's identity and file details (names, versions, size and write time) and
' converts them to and from a binary layout. The details can come from a loaded Assembly, a file
' on disk or a provider. Constructors that take a path or provider first look for a loaded
' assembly with the same simple name. When one is found, they fill the fields through the Assembly
' property setter; otherwise they read the file's version resource and FileInfo. The BinaryReader
' constructor and WriteTo must use the same field order, and format version 2 appends LoadOnDemand
' and the download URL after the version-1 fields.
Imports System.Reflection
Imports System.IO
Imports System.Threading


Friend Class AssemblyStateInfo

#Region " Declarations "

    ''' <summary>
    ''' Supplies file details when an assembly has no disk Location, or when the name and write time
    ''' should come from somewhere other than the file itself.
    ''' </summary>
    Public Interface IAssemblyStateInfoProvider
        ReadOnly Property FileName() As String
        ReadOnly Property FileSize() As Integer
        ReadOnly Property LastWriteTimeUtc() As DateTime
        ReadOnly Property IsTemporary() As Boolean

        Function GetAssemblyFilePath() As String
    End Interface

    ''' <summary>
    ''' Backing field for Assembly; it is assigned only through the property so that the derived
    ''' fields are refreshed at the same time.
    ''' </summary>
    Private _assembly As Assembly

    Public FullAssemblyName As String
    Public SimpleName As String
    Public FileName As String
    Public FileSize As Integer

    Public AssemblyVersion As Version
    Public FileVersion As Version

    Public LastWriteTimeUtc As DateTime

    ''' <summary>
    ''' No constructor or InitClass overload sets this from a file or assembly; it only travels
    ''' through the binary form.
    ''' </summary>
    Public IsTemporary As Boolean '_reserved_

    Public Provider As IAssemblyStateInfoProvider

    ''' <summary>
    ''' File system location of the assembly.
    ''' </summary>
    Public AssemblyLocation As String

    ''' <summary>
    ''' Only loaded on server based AppDomain.
    ''' </summary>
    Public ServerOnly As Boolean

    ''' <summary>
    ''' Read and written only in format version 2 or later, so it stays False when version-1 data is
    ''' read.
    ''' </summary>
    Public LoadOnDemand As Boolean

    Private _altDownloadUrl As String

#End Region ' Fields 

#Region " Constructors "
    Public Sub New(ByVal filePath As String)

        ' Matching uses the file name without its extension, so C:\bin\Foo.Bar.dll looks for a
        ' loaded assembly named Foo.Bar, compared case-insensitively.
        Dim shortName As String = Path.GetFileNameWithoutExtension(filePath)

        'When the assembly is already loaded, we don't need to check the disk file's version
        Dim loadedAsm As Assembly = FindLoadedAssembly(shortName, False)

        If loadedAsm IsNot Nothing Then
            InitClass(loadedAsm, Nothing)
        Else
            ' With no loaded match, the details come from the file on disk; AssemblyLocation is
            ' set only on the disk-based paths.
            InitClass(filePath)
        End If
    End Sub

    Public Sub New(ByVal assembly As Assembly)
        InitClass(assembly, Nothing)
    End Sub

    Public Sub New(ByVal assembly As Assembly, ByVal provider As IAssemblyStateInfoProvider)
        InitClass(assembly, provider)
    End Sub

    Public Sub New(ByVal provider As IAssemblyStateInfoProvider)
        Dim shortName As String = Path.GetFileNameWithoutExtension(provider.FileName)

        'When the assembly is already loaded, we don't need to check the disk file's version
        Dim loadedAsm As Assembly = FindLoadedAssembly(shortName, False)

        If loadedAsm IsNot Nothing Then
            InitClass(loadedAsm, provider)
        Else
            InitClass(provider.GetAssemblyFilePath, provider)
        End If
    End Sub

    ''' <summary>
    ''' The returned AssemblyStateInfo is only partially initialized (only FileName, FileSize and LastWriteTimeUtc)
    ''' </summary>
    ''' <param name="infoProvider"></param>
    ''' <remarks>This InitClass method is intended to cache the received assembly, and will likely not work for LoadOnDemand assemblies since only the file size and date are checked.</remarks>
    Private Sub InitClass(ByVal asm As Assembly, ByVal infoProvider As IAssemblyStateInfoProvider)
        ' Setting the property fills the names and versions and, when the assembly has a Location,
        ' the file name, size and write time.
        Me.Assembly = asm

        ' Assemblies without a Location (loaded from bytes) take file details from the provider,
        ' when there is one. Provider is stored only in this branch.
        If String.IsNullOrEmpty(asm.Location) AndAlso infoProvider IsNot Nothing Then
            ' The Assembly setter already set AssemblyVersion, so the file version mirrors the
            ' assembly version for byte-loaded assemblies.
            FileVersion = AssemblyVersion
            FileName = infoProvider.FileName
            FileSize = infoProvider.FileSize
            LastWriteTimeUtc = infoProvider.LastWriteTimeUtc
            Me.Provider = infoProvider
        End If
    End Sub

    Private Sub InitClass(ByVal assemblyFilePath As String)
        SimpleName = Path.GetFileNameWithoutExtension(assemblyFilePath)
        AssemblyLocation = assemblyFilePath

        ' FileVersionInfo reads the Win32 version resource of the file, not the assembly manifest.
        Dim verInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(assemblyFilePath)
        FileVersion = New Version(verInfo.FileMajorPart, verInfo.FileMinorPart, verInfo.FileBuildPart, verInfo.FilePrivatePart)
        AssemblyVersion = FileVersion
        verInfo = Nothing

        Dim file As New FileInfo(assemblyFilePath)
        FileName = file.Name
        ' CInt throws OverflowException for files larger than Int32.MaxValue bytes.
        FileSize = CInt(file.Length)
        LastWriteTimeUtc = file.LastWriteTimeUtc
        file = Nothing
    End Sub

    Private Sub InitClass(ByVal assemblyFilePath As String, ByVal infoProvider As IAssemblyStateInfoProvider)
        ' The simple name comes from the provider's file name rather than from the path that is
        ' actually read.
        SimpleName = Path.GetFileNameWithoutExtension(infoProvider.FileName)
        AssemblyLocation = assemblyFilePath

        Dim verInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(assemblyFilePath)
        FileVersion = New Version(verInfo.FileMajorPart, verInfo.FileMinorPart, verInfo.FileBuildPart, verInfo.FilePrivatePart)
        AssemblyVersion = FileVersion
        verInfo = Nothing

        FileName = infoProvider.FileName
        ' The write time comes from the provider, while the size is measured from the file at
        ' assemblyFilePath.
        LastWriteTimeUtc = infoProvider.LastWriteTimeUtc
        FileSize = CInt(New FileInfo(assemblyFilePath).Length)

        Me.Provider = infoProvider
    End Sub

    Public Sub New(ByVal stream As Stream)
        ' Format version 1 stops after IsTemporary.
        Me.New(stream, 1)
    End Sub

    Public Sub New(ByVal stream As Stream, ByVal version As Integer)
        ' The reader is not disposed here, so the caller keeps ownership of the stream.
        Me.New(New BinaryReader(stream), version)
    End Sub

    Public Sub New(ByVal reader As BinaryReader)
        Me.New(reader, 1)
    End Sub

    ''' <summary>
    ''' Reads the fields in exactly the order WriteTo writes them, and version must match the one
    ''' passed to WriteTo or later fields are misread.
    ''' </summary>
    Public Sub New(ByVal reader As BinaryReader, ByVal version As Integer)
        FullAssemblyName = reader.ReadString
        SimpleName = reader.ReadString
        FileName = reader.ReadString
        FileSize = reader.ReadInt32
        AssemblyVersion = ReadVersion(reader)
        FileVersion = ReadVersion(reader)
        ' ToBinary and FromBinary round-trip both the ticks and the DateTimeKind.
        LastWriteTimeUtc = DateTime.FromBinary(reader.ReadInt64)
        IsTemporary = reader.ReadBoolean
        If version >= 2 Then
            LoadOnDemand = reader.ReadBoolean
            _altDownloadUrl = reader.ReadString
        End If
    End Sub

    ''' <summary>
    ''' Kept for backward compatibility. This value is no longer used in the ApplicationContext.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property AltDownloadUrl() As String
        Get
            Return _altDownloadUrl
        End Get
        Set(ByVal value As String)
            ' The swap is atomic; the getter reads the field without synchronization.
            Interlocked.Exchange(_altDownloadUrl, value)
        End Set
    End Property

    ''' <summary>
    ''' Returns the first match in GetAssemblies order; the callers in this class pass False, so
    ''' reflection-only assemblies are not searched from them.
    ''' </summary>
    Private Shared Function FindLoadedAssembly(ByVal assemblySimpleName As String, ByVal includeReflectionOnly As Boolean) As Assembly
        For Each assem As Assembly In AppDomain.CurrentDomain.GetAssemblies
            If StringComparer.OrdinalIgnoreCase.Equals(assemblySimpleName, assem.GetName.Name) Then
                Return assem
            End If
        Next
        If includeReflectionOnly Then
            For Each assem As Assembly In AppDomain.CurrentDomain.ReflectionOnlyGetAssemblies
                If StringComparer.OrdinalIgnoreCase.Equals(assemblySimpleName, assem.GetName.Name) Then
                    Return assem
                End If
            Next
        End If

        Return Nothing
    End Function
#End Region ' Constructors 

    Public Property Assembly() As Assembly
        Get
            Return _assembly
        End Get
        Set(ByVal value As Assembly)
            _assembly = value

            If Assembly IsNot Nothing Then
                FullAssemblyName = Assembly.FullName
                Dim asb As AssemblyName = Assembly.GetName
                SimpleName = asb.Name
                AssemblyVersion = asb.Version
                asb = Nothing

                ' Assemblies loaded from bytes have an empty Location, which leaves the file name,
                ' size and time untouched for InitClass to take from a provider.
                If Not String.IsNullOrEmpty(Assembly.Location) Then
                    Dim verInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(Assembly.Location)
                    FileVersion = New Version(verInfo.FileMajorPart, verInfo.FileMinorPart, verInfo.FileBuildPart, verInfo.FilePrivatePart)
                    verInfo = Nothing

                    Dim file As New FileInfo(Assembly.Location)
                    FileName = file.Name
                    FileSize = CInt(file.Length)
                    LastWriteTimeUtc = file.LastWriteTimeUtc
                    file = Nothing
                Else
                    FileVersion = AssemblyVersion
                End If
            End If
        End Set
    End Property

#Region " Methods "
    Public Sub WriteTo(ByVal stream As Stream)
        WriteTo(New BinaryWriter(stream))
    End Sub

    ''' <summary>
    ''' Writes the version-1 layout; every String field must be non-null, because
    ''' BinaryWriter.Write(String) rejects Nothing.
    ''' </summary>
    Public Sub WriteTo(ByVal writer As BinaryWriter)
        writer.Write(FullAssemblyName)
        writer.Write(SimpleName)
        writer.Write(FileName)
        writer.Write(FileSize)
        WriteVersion(writer, AssemblyVersion)
        WriteVersion(writer, FileVersion)
        writer.Write(LastWriteTimeUtc.ToBinary)
        writer.Write(IsTemporary)
    End Sub

    Public Sub WriteTo(ByVal stream As Stream, ByVal version As Integer)
        WriteTo(New BinaryWriter(stream), version)
    End Sub

    Public Sub WriteTo(ByVal writer As BinaryWriter, ByVal version As Integer)
        ' Version-2 data is the version-1 layout followed by two fields, so a version-1 reader can
        ' still read the prefix.
        WriteTo(writer)
        If version >= 2 Then
            writer.Write(LoadOnDemand)
            ' Nothing is written as an empty string, so reading the data back yields "" rather
            ' than Nothing.
            If _altDownloadUrl Is Nothing Then
                writer.Write("")
            Else
                writer.Write(_altDownloadUrl)
            End If
        End If
    End Sub

    Private Sub WriteVersion(ByVal writer As BinaryWriter, ByVal version As Version)
        With version
            writer.Write(.Major)
            writer.Write(.Minor)
            writer.Write(.Build)
            writer.Write(.Revision)
        End With
    End Sub

    Private Function ReadVersion(ByVal reader As BinaryReader) As Version
        With reader
            ' VB evaluates the arguments left to right, which matches the Major, Minor, Build,
            ' Revision order written by WriteVersion.
            Return New Version(.ReadInt32, .ReadInt32, .ReadInt32, .ReadInt32)
        End With
    End Function
#End Region

    ''' <summary>
    ''' Produces only the version-1 layout, so LoadOnDemand and the download URL are not included;
    ''' FromByteArray reads the same layout.
    ''' </summary>
    Public Function ToByteArray() As Byte()
        Dim mem As New MemoryStream
        WriteTo(mem)
        Return mem.ToArray
    End Function

    Public Shared Function FromByteArray(ByVal data() As Byte) As AssemblyStateInfo
        ' Empty or missing data yields Nothing instead of an exception from the reader.
        If data Is Nothing OrElse data.Length = 0 Then Return Nothing

        Dim mem As New MemoryStream(data)
        mem.Position = 0
        Return New AssemblyStateInfo(mem)
    End Function

End Class
