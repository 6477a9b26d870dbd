' Stand-in for the application server, for this machine: it serves the files of a folder on a TCP
' port, both given on its command line, speaking the protocol of src/TransmissionTools.vb, and
' describes each file with the launcher's own AssemblyStateInfo (the source file is linked).
' Usage: mono ApplicationServer.exe <folder> <port>
Module Server

    Sub Main(ByVal args() As String)
        Dim folder = Path.GetFullPath(args(0))
        Dim listener As New TcpListener(IPAddress.Any, Integer.Parse(args(1)))
        listener.Start()
        Console.WriteLine("Serving {0} on port {1}", folder, args(1))
        Do
            Using client = listener.AcceptSocket()
                Try
                    Serve(client, folder)
                Catch ex As Exception
                    Console.Error.WriteLine(ex.Message)
                End Try
            End Using
        Loop
    End Sub

    Private Sub Serve(ByVal client As Socket, ByVal folder As String)
        Using stream As New NetworkStream(client)
            Dim reader As New BinaryReader(stream)
            Dim writer As New BinaryWriter(stream)
            Dim name = reader.ReadString()
            Dim filePath = Path.Combine(folder, name & ".exe")
            Dim found = File.Exists(filePath)
            writer.Write(found)
            If Not found Then
                Console.WriteLine("{0}: not found", name)
                Return
            End If

            Dim info As New AssemblyStateInfo(filePath)
            info.FullAssemblyName = AssemblyName.GetAssemblyName(filePath).FullName
            info.WriteTo(writer)
            If reader.ReadBoolean() Then
                Dim compressed As New MemoryStream()
                Using deflate As New DeflateStream(compressed, CompressionMode.Compress, True)
                    Dim bytes = File.ReadAllBytes(filePath)
                    deflate.Write(bytes, 0, bytes.Length)
                End Using
                writer.Write(CInt(compressed.Length))
                writer.Write(compressed.ToArray())
                Console.WriteLine("{0}: sent {1}", name, filePath)
            Else
                Console.WriteLine("{0}: already cached", name)
            End If
        End Using
    End Sub

End Module
