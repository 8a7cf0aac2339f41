Imports DalnoRix.Coho.IpcLibrary
Imports System.IO.Pipes

Module Mod_NamedPipes

    Public SendData() As Byte
    Public ReceiveData() As Byte

    Dim KeepPipe As PipeStream
    Dim cli As IpcClientPipe
    Dim TimerReference As Threading.Timer
    Dim TimerCanceled As Boolean


    ''' <summary>
    ''' Two zero bytes, so the request written is three zero bytes.
    ''' </summary>
    Public Sub MainStart()
        ReDim SendData(1)
        Dim th As Threading.Thread = New Threading.Thread(AddressOf ThreadProc)
        th.Start(0)
    End Sub

    ''' <summary>
    ''' SendData gets one extra zero byte; the request runs on its own thread, so this returns
    ''' before any reply.
    ''' </summary>
    Public Sub Main(Data() As Byte)
        ReDim SendData(UBound(Data) + 1)
        Array.Copy(Data, SendData, Data.Length)
        Dim th As Threading.Thread = New Threading.Thread(AddressOf ThreadProc)
        th.Start(0)
    End Sub

    Sub ThreadProc(ByVal n As Object)
        Dim myId As Int32 = DirectCast(n, Int32)
        ' These locals hide the module-level cli and KeepPipe.
        Dim cli As IpcClientPipe = New IpcClientPipe(".", "ExamplePipeName")
        Dim KeepPipe As PipeStream
        Try
            ' Waits at most 10 ms; if no server answers, nothing is sent and ReceiveData keeps its
            ' last contents.
            KeepPipe = cli.Connect(10)
        Catch ex As Exception
            Exit Sub
        End Try
        Dim str As String = "Request " & myId
        Dim pipeData() As Byte = System.Text.Encoding.UTF8.GetBytes(str)
        ' When SendData is set, it replaces the request text and gains one trailing zero byte. It is
        ' read once, as other threads replace it.
        Dim Request() As Byte = SendData
        If IsNothing(Request) = False Then
            ReDim pipeData(UBound(Request) + 1)
            Array.Copy(Request, pipeData, Request.Length)
        End If

        Try
            KeepPipe.Write(pipeData, 0, pipeData.Length)

            ' === Timer
            Dim stateObj As New StateObjClass()
            stateObj.TimerCanceled = False
            stateObj.TickCount = 1
            Dim TimerDelegate As New Threading.TimerCallback(AddressOf TimerTask)
            Dim timerItem As New Threading.Timer(TimerDelegate, stateObj, 500, 500)
            stateObj.TimerReference = timerItem
            While KeepPipe.InBufferSize = 0 And stateObj.TickCount < 1
            End While
            stateObj.TimerCanceled = True
            ' === Timer

            ' A single Read into this thread's own buffer, as another request may replace
            ' ReceiveData; bytes after the reply stay zero, and ProcessData gets all 4096 bytes.
            Dim Reply(4095) As Byte
            ReceiveData = Reply
            KeepPipe.Read(Reply, 0, Reply.Length)
            Mod_ProcessData.ProcessData(Reply)
        Catch ex As Exception
            ' The server went away during the request: nothing is decoded.
        Finally
            KeepPipe.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Ticks every 500 ms; the timer is disposed only on a tick after TimerCanceled is set.
    ''' </summary>
    Private Sub TimerTask(ByVal StateObj As Object)
        ' Used for a timer
        Dim localState As StateObjClass = CType(StateObj, StateObjClass)
        ' An Interlocked operator is *really* fast.
        Threading.Interlocked.Increment(localState.TickCount)
        If localState.TimerCanceled = True Then
            localState.TimerReference.Dispose()
        End If
    End Sub
    Private Class StateObjClass
        ' Used to hold parameters for calls to TimerTask.
        Public TickCount As Integer
        Public TimerReference As Threading.Timer
        Public TimerCanceled As Boolean
    End Class

End Module
