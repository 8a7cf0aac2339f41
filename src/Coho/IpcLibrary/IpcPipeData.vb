' Groups a pipe, its caller state and a byte buffer together.
Imports System.IO.Pipes

Namespace Coho.IpcLibrary
Structure IpcPipeData
    Dim pipe As PipeStream
    Dim state As Object
    Dim data() As Byte
End Structure
End Namespace
