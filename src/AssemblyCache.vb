Imports System
Imports System.IO
Imports System.Text
Imports System.Reflection
Imports System.Security
Imports System.Security.Cryptography
Imports System.Configuration
Imports System.IO.Compression
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Friend Class AssemblyCache

    ''' <summary>
    ''' App setting key that, when present, replaces the default cache directory. InitCachePath
    ''' reads it.
    ''' </summary>
    Public Const ConfigKeyName_FrameworkBinCacheDirectory As String = "Framework.BinCacheDirectory"

    ''' <summary>
    ''' Filled lazily by InitCachePath. It stays Nothing until BaseCachePath is first read, then is
    ''' reused for the life of the AppDomain.
    ''' </summary>
    Private Shared _baseCachePath As String
    ''' <summary>
    ''' Every read runs InitCachePath first, so the path is resolved from configuration on first
    ''' use.
    ''' </summary>
    Public Shared ReadOnly Property BaseCachePath() As String
        Get
            InitCachePath()
            Return _baseCachePath
        End Get
    End Property

    ''' <summary>
    ''' Like the other instance properties, this keeps its value in a named slot of the current
    ''' AppDomain's data instead of a field. An unset or non-Boolean slot reads as False.
    ''' </summary>
    Public Shared Property IsApplicationCachingEnabled() As Boolean
        Get
            Return GetAppDomainBooleanValue("_ApplicationCachingEnabled")
        End Get
        Set(value As Boolean)
            AppDomain.CurrentDomain.SetData("_ApplicationCachingEnabled", value)
        End Set
    End Property

    Public Shared Property ApplicationInstanceID() As String
        Get
            Return TryCast(AppDomain.CurrentDomain.GetData("_ApplicationInstanceID"), String)
        End Get
        Set(value As String)
            AppDomain.CurrentDomain.SetData("_ApplicationInstanceID", value)
        End Set
    End Property
    ''' <summary>
    ''' Prefix for every cache file name: OpenCacheFile builds names as token + "." + name inside
    ''' BaseCachePath, so different tokens keep separate files in the same directory.
    ''' </summary>
    Public Shared Property ApplicationInstanceFileToken() As String
        Get
            Return TryCast(AppDomain.CurrentDomain.GetData("_ApplicationInstanceFileToken"), String)
        End Get
        Set(value As String)
            AppDomain.CurrentDomain.SetData("_ApplicationInstanceFileToken", value)
        End Set
    End Property
    ''' <summary>
    ''' Set only after instance.dat was actually found and read. A missing file is therefore looked
    ''' for again on every read of IsApplicationInstanceCached.
    ''' </summary>
    Private Shared Property IsApplicationInstanceCached_Checked() As Boolean
        Get
            Return GetAppDomainBooleanValue("_IsApplicationInstanceCached_Checked")
        End Get
        Set(value As Boolean)
            AppDomain.CurrentDomain.SetData("_IsApplicationInstanceCached_Checked", value)
        End Set
    End Property
    ''' <summary>
    ''' True when instance.dat holds exactly ApplicationInstanceID as UTF-8 text. The answer is
    ''' remembered in AppDomain data only when the file exists; otherwise False is returned without
    ''' being remembered.
    ''' </summary>
    Public Shared ReadOnly Property IsApplicationInstanceCached() As Boolean
        Get
            If IsApplicationInstanceCached_Checked Then
                Return GetAppDomainBooleanValue("_IsApplicationInstanceCached")
            End If

            ' This should trigger a file check
            Using instanceFile As CacheFile = OpenCacheFile("instance.dat", True)
                ' A read-only open yields Nothing when the file is absent or cannot be opened,
                ' which falls through to False.
                If instanceFile IsNot Nothing Then
                    ' The stream is freshly opened at position 0, so the whole file is compared.
                    ' For example, content "abc" against ID "abc" gives True, and against "abcd"
                    ' gives False.
                    Dim isCached = instanceFile.ReadString() = ApplicationInstanceID
                    AppDomain.CurrentDomain.SetData("_IsApplicationInstanceCached", isCached)
                    IsApplicationInstanceCached_Checked = True
                    Return isCached
                End If
            End Using
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Defaults to True when never set. After a failed writable open, OpenCacheFile sets it to
    ''' False, and from then on SetApplicationInstanceCached silently does nothing in this
    ''' AppDomain.
    ''' </summary>
    Private Shared Property AllowSetApplicationInstanceCached() As Boolean
        Get
            Return GetAppDomainBooleanValue("_AllowSetApplicationInstanceCached", True)
        End Get
        Set(value As Boolean)
            AppDomain.CurrentDomain.SetData("_AllowSetApplicationInstanceCached", value)
        End Set
    End Property
    ''' <summary>
    ''' Overwrites instance.dat from its start with the current ID. CacheFile's Dispose then cuts
    ''' the file at the write position, so no part of a longer earlier ID remains.
    ''' </summary>
    Public Shared Sub SetApplicationInstanceCached()
        If AllowSetApplicationInstanceCached Then
            ' Write current instance ID to a known file
            Using instanceFile As CacheFile = OpenCacheFile("instance.dat", False)
                If instanceFile IsNot Nothing Then
                    instanceFile.WriteString(ApplicationInstanceID)
                End If
            End Using
        End If
    End Sub

    Private Shared Function GetAppDomainBooleanValue(dataName As String) As Boolean
        Return GetAppDomainBooleanValue(dataName, False)
    End Function
    ''' <summary>
    ''' Returns defaultValue both for an empty slot and for a slot holding another type, so a stored
    ''' string "True" still reads as the default.
    ''' </summary>
    Private Shared Function GetAppDomainBooleanValue(dataName As String, defaultValue As Boolean) As Boolean
        Dim value = AppDomain.CurrentDomain.GetData(dataName)
        If value Is Nothing Then
            Return defaultValue
        End If
        If TypeOf value Is Boolean Then
            Return CBool(value)
        End If
        Return defaultValue
    End Function

    ''' <summary>
    ''' Does its work only while the field is Nothing. A configured directory goes through
    ''' ART.GetPath; otherwise the default below is used.
    ''' </summary>
    Private Shared Sub InitCachePath()
        If _baseCachePath Is Nothing Then
            If ConfigurationManager.AppSettings(ConfigKeyName_FrameworkBinCacheDirectory) Is Nothing Then
                ' CommonAppDataPath ends in the product-version folder, so "..\Assemblies" lands
                ' beside it and is shared by all versions. GetFullPath folds the ".." away.
                _baseCachePath = Path.GetFullPath(Path.Combine(System.Windows.Forms.Application.CommonAppDataPath, "..\Assemblies"))
            Else
                _baseCachePath = ART.GetPath(ConfigurationManager.AppSettings(ConfigKeyName_FrameworkBinCacheDirectory))
            End If
        End If
    End Sub

    Public Shared Function GetAssemblyCacheDirectory(info As AssemblyStateInfo) As String
        Return Path.Combine(BaseCachePath, GetAssemblyCacheName(info))
    End Function
    Public Shared Function GetAssemblyCacheName(info As AssemblyStateInfo) As String
        Dim name = info.SimpleName
        Dim s = info.AssemblyVersion.ToString() + "." + info.FileVersion.ToString()

        ' Date.MinValue marks an unknown write time, and then the timestamp is left out. Otherwise
        ' a 14-digit yyyyMMddHHmmss suffix from the UTC time separates builds that share both
        ' versions.
        If info.LastWriteTimeUtc <> Date.MinValue Then
            s += "." + info.LastWriteTimeUtc.ToString("yyyyMMddHHmmss")
        End If

        Return Path.Combine(name, s)
    End Function

    Public Shared Function OpenCacheFile(name As String) As CacheFile
        Return OpenCacheFile(name, False)
    End Function
    ''' <summary>
    ''' Read-only mode returns Nothing for an absent file and shares the file for both reading and
    ''' writing. Writable mode creates the file if needed and opens it with FileShare.None, so a
    ''' second open of the same file fails until this one is disposed.
    ''' </summary>
    Public Shared Function OpenCacheFile(name As String, [readonly] As Boolean) As CacheFile
        ' This call sits outside the Try, so a failure to create the cache directory reaches the
        ' caller instead of returning Nothing.
        Directory.CreateDirectory(BaseCachePath)
        Dim fileName As String = Path.Combine(BaseCachePath, ApplicationInstanceFileToken + "." + name)
        Try
            If [readonly] Then
                If File.Exists(fileName) Then
                    Return New CacheFile(File.Open(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), [readonly])
                End If
                Return Nothing
            Else
                Return New CacheFile(File.Open(fileName, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None), [readonly])
            End If
        Catch ex As Exception
            ' Any failure to get a writable file, such as another process holding it, turns off
            ' SetApplicationInstanceCached for this domain. Read failures only yield Nothing.
            If Not [readonly] Then
                AllowSetApplicationInstanceCached = False
            End If
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Drops, rather than replaces, each character listed by Path.GetInvalidFileNameChars. For
    ''' example, "a:b?.dll" becomes "ab.dll". The name must not be Nothing, because its Length is
    ''' read first.
    ''' </summary>
    Public Shared Function CreateSafeFileName(name As String) As String
        Dim sb As New StringBuilder(name.Length)
        For Each c In name
            Dim invalid As Boolean = False
            For Each invalidChar In Path.GetInvalidFileNameChars()
                If c = invalidChar Then
                    invalid = True
                    Exit For
                End If
            Next

            If Not invalid Then
                sb.Append(c)
            End If
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Owns one FileStream opened by OpenCacheFile. Dispose truncates a writable file at the
    ''' current position and then closes the stream.
    ''' </summary>
    Public Class CacheFile
        Implements IDisposable
        Friend Sub New(stream As FileStream, [readonly] As Boolean)
            _stream = stream
            _isReadOnly = [readonly]
        End Sub

        ''' <summary>
        ''' Reads from the current position to the end, in chunks the size of the whole file, and
        ''' decodes the bytes as UTF-8. An empty file yields an empty string.
        ''' </summary>
        Public Function ReadString() As String
            Dim ms As New MemoryStream()
            Dim buffer(CInt(_stream.Length) - 1) As Byte
            Dim read As Integer = _stream.Read(buffer, 0, buffer.Length)
            While read > 0
                ms.Write(buffer, 0, read)
                read = _stream.Read(buffer, 0, buffer.Length)
            End While
            Return Encoding.UTF8.GetString(ms.ToArray())
        End Function
        ''' <summary>
        ''' Writes the text at the current position with no length prefix, so the file holds only
        ''' the text. The guard throws for files opened read-only.
        ''' </summary>
        Public Sub WriteString(value As String)
            If _isReadOnly Then
                Throw New InvalidOperationException("File is read-only.")
            End If
            Dim buffer() As Byte = Encoding.UTF8.GetBytes(value)
            _stream.Write(buffer, 0, buffer.Length)
        End Sub

        ''' <summary>
        ''' Inflates raw Deflate data, which has no GZip header, and writes the result at the
        ''' current position. The chunk size equals the compressed length.
        ''' </summary>
        Public Sub DecompressAndWrite(data() As Byte)
            Dim ms As New MemoryStream(data)
            Dim deflate As New DeflateStream(ms, CompressionMode.Decompress)
            Dim buffer(data.Length - 1) As Byte
            Dim read As Integer = deflate.Read(buffer, 0, buffer.Length)
            While read > 0
                Stream.Write(buffer, 0, read)
                read = deflate.Read(buffer, 0, buffer.Length)
            End While
        End Sub

        Private _stream As FileStream
        Public ReadOnly Property Stream() As FileStream
            Get
                Return _stream
            End Get
        End Property

        Public Property Position() As Long
            Get
                Return _stream.Position
            End Get
            Set(value As Long)
                _stream.Position = value
            End Set
        End Property
        ''' <summary>
        ''' The setter rejects read-only files and skips SetLength when the length is unchanged.
        ''' </summary>
        Public Property Length() As Long
            Get
                Return _stream.Length
            End Get
            Set(value As Long)
                If _isReadOnly Then
                    Throw New InvalidOperationException("File is read-only.")
                End If
                If value <> _stream.Length Then
                    _stream.SetLength(value)
                End If
            End Set
        End Property

        Private _isReadOnly As Boolean
        Public ReadOnly Property IsReadOnly() As Boolean
            Get
                Return _isReadOnly
            End Get
        End Property

#Region "IDisposable Support"

        Private disposedValue As Boolean = False        ' To detect redundant calls

        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    If _stream IsNot Nothing Then
                        ' Truncate file
                        If Not _isReadOnly Then
                            ' Removes bytes past the last write, so shorter content does not leave
                            ' a stale tail. For example, 10 old bytes overwritten with 6 leave a
                            ' 6-byte file.
                            If (_stream.Length <> _stream.Position) Then
                                _stream.SetLength(_stream.Position) ' Truncate
                            End If
                        End If
                        ' Close file
                        _stream.Dispose()
                        _stream = Nothing
                    End If
                End If
            End If
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#End Region
    End Class
End Class
