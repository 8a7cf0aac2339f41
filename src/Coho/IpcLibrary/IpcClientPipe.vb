Imports System.IO.Pipes

Namespace Coho.IpcLibrary

Public Class IpcClientPipe

    ''' <summary>
    ''' One stream per instance, created unconnected by the constructor and opened by Connect.
    ''' </summary>
    Private ReadOnly m_pipe As NamedPipeClientStream

    Public Sub New(ByVal serverName As String, ByVal pipename As String)
        ' "." means the local machine.
        m_pipe = New NamedPipeClientStream(serverName, pipename, PipeDirection.InOut, PipeOptions.WriteThrough Or PipeOptions.Asynchronous)
    End Sub

    Public Function Connect(ByVal timeout As Integer) As PipeStream
        ' Timeout is in milliseconds; returns m_pipe itself.
        m_pipe.Connect(timeout)
        ' ReadMode can only be set once connected; byte mode reads the data as one continuous
        ' stream rather than as separate messages.
        m_pipe.ReadMode = PipeTransmissionMode.Byte
        Return m_pipe
    End Function

End Class
End Namespace
