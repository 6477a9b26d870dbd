''' <summary>
''' Client side of the application server's protocol. One request a connection: the client sends
''' the assembly's simple name; the server answers False when it has no such assembly, else True
''' and the assembly's AssemblyStateInfo. The client answers True to have the file sent, False when
''' its cache already holds it; the server then sends the deflate-compressed bytes after their
''' length (Int32).
''' </summary>
Friend NotInheritable Class TransmissionTools

    ''' <summary>
    ''' A connected TCP socket. TimeSpan.Zero sets no connect timeout of its own.
    ''' </summary>
    Public Shared Function CreateSocket(ByVal host As String, ByVal port As Integer, ByVal connectTimeout As TimeSpan) As Socket
        Dim client As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Try
            If connectTimeout = TimeSpan.Zero Then
                client.Connect(host, port)
            Else
                Dim result = client.BeginConnect(host, port, Nothing, Nothing)
                If Not result.AsyncWaitHandle.WaitOne(connectTimeout) Then
                    Throw New TimeoutException(String.Format("No connection to {0}:{1} within {2}.", host, port, connectTimeout))
                End If
                client.EndConnect(result)
            End If
        Catch
            client.Close()
            Throw
        End Try
        Return client
    End Function

    ''' <summary>
    ''' Fetches the assembly into the assembly cache unless the cache already holds that very file.
    ''' Returns the path of the cached file, or Nothing when the server has no such assembly.
    ''' </summary>
    Public Shared Function DownloadAssembly(ByVal client As Socket, ByVal assemblyName As String) As String
        Using stream As New NetworkStream(client)
            Dim reader As New BinaryReader(stream)
            Dim writer As New BinaryWriter(stream)
            writer.Write(assemblyName)
            If Not reader.ReadBoolean() Then
                Return Nothing
            End If

            Dim info As New AssemblyStateInfo(reader)
            Dim fileName = Path.Combine(AssemblyCache.GetAssemblyCacheDirectory(info), info.FileName)
            Dim isCached = File.Exists(fileName) AndAlso New FileInfo(fileName).Length = info.FileSize
            writer.Write(Not isCached)
            If Not isCached Then
                Dim data = reader.ReadBytes(reader.ReadInt32())
                Directory.CreateDirectory(Path.GetDirectoryName(fileName))
                Using cacheFile As New AssemblyCache.CacheFile(File.Open(fileName, FileMode.Create, FileAccess.ReadWrite, FileShare.None), False)
                    cacheFile.DecompressAndWrite(data)
                End Using
            End If
            Return fileName
        End Using
    End Function

    Private Sub New()
    End Sub

End Class
