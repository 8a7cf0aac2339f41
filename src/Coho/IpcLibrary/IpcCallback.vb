' Callbacks for pipe connect, disconnect and received bytes; connect gets its state ByRef so it
' can replace it.
Imports System.IO.Pipes

Namespace Coho.IpcLibrary
Public Interface IpcCallback
    Sub OnAsyncConnect(ByVal pipe As PipeStream, ByRef state As Object)
    Sub OnAsyncDisconnect(ByVal pipe As PipeStream, ByVal state As Object)
    Sub OnAsyncMessage(ByVal pipe As PipeStream, ByVal data() As Byte, ByVal bytes As Integer, ByVal state As Object)
End Interface
End Namespace
