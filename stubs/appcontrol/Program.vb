' Stand-in for the unit's control program (appcontrol) and its device: it serves the named pipe
' ExamplePipeName and answers each request with the 11-byte frame it was started with.

Module Program

    Sub Main(args() As String)
        ' 0 head, 1 pitch, 2 roll, 3 cable metres, 4 cable centimetres, 5 pressure, 6 LED, 7 to 10 messages
        Dim Frame() As Byte = Array.ConvertAll(args, Function(a) CByte(a))
        If Frame.Length <> 11 Then
            Console.Error.WriteLine("usage: appcontrol B0 B1 ... B10")
            Environment.Exit(2)
        End If

        Dim server As NamedPipeServerStream = NewServer()
        Do
            server.WaitForConnection()
            ' The next instance listens before this one closes, so no client finds the pipe gone.
            Dim nextServer As NamedPipeServerStream = NewServer()
            Dim request(4095) As Byte
            Dim cnt As Integer = server.Read(request, 0, request.Length)
            Console.WriteLine("Request: " & String.Join(" ", request.Take(cnt)))
            ' 251, 1 sets the cable counter to metres and centimetres in bytes 2 and 3.
            If cnt >= 4 AndAlso request(0) = 251 AndAlso request(1) = 1 Then
                Frame(3) = request(2)
                Frame(4) = request(3)
            End If
            server.Write(Frame, 0, Frame.Length)
            server.Flush()
            server.Dispose()
            server = nextServer
        Loop
    End Sub

    Private Function NewServer() As NamedPipeServerStream
        Return New NamedPipeServerStream("ExamplePipeName", PipeDirection.InOut, NamedPipeServerStream.MaxAllowedServerInstances)
    End Function

End Module
