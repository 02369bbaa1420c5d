' Stand-in for the laptop's on-screen-display helper, the program at the other end of the pipe
' "NorvoTecPipe": it serves the pipe, waits for the service to connect, writes the byte given as its
' argument (8 when none), prints the byte that the service answers, and exits.
Module OsdHelper

    Sub Main(ByVal args() As String)
        Using pipe As New IO.Pipes.NamedPipeServerStream("NorvoTecPipe", IO.Pipes.PipeDirection.InOut)
            pipe.WaitForConnection()
            pipe.WriteByte(If(args.Length > 0, CByte(args(0)), CByte(8)))
            Console.WriteLine(pipe.ReadByte())
        End Using
    End Sub

End Module
