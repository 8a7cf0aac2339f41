''' <summary>
''' Each test starts the stand-in for the unit's control program with its own frame; the tests
''' share the one pipe and the library's shared state, so they run one after another in this class.
''' Frames that differ also differ in their message bytes, so a reading is known to be fresh.
''' </summary>
Public Class R160DllTests

    ''' <summary>
    ''' Starts the stand-in with this frame, requests a reading of it, runs the check and returns what
    ''' the stand-in printed.
    ''' </summary>
    Private Shared Function WithStandIn(frame() As Byte, check As Action) As String
        Dim info As New ProcessStartInfo("dotnet") With {.RedirectStandardOutput = True}
        info.ArgumentList.Add(IO.Path.Combine(AppContext.BaseDirectory, "appcontrol.dll"))
        For Each b As Byte In frame
            info.ArgumentList.Add(b.ToString())
        Next
        Dim standIn As Process = Process.Start(info)
        Try
            ' The reading is requested before the check runs, so the check sees this frame's
            ' decoded values rather than a previous test's.
            Assert.True(RequestReading(frame))
            check()
        Finally
            standIn.Kill(True)
            standIn.WaitForExit()
        End Try
        Return standIn.StandardOutput.ReadToEnd()
    End Function

    ''' <summary>
    ''' The condition is evaluated at least once. It is then polled every 20 ms and gives False only
    ''' after the deadline has passed.
    ''' </summary>
    Private Shared Function WaitFor(condition As Func(Of Boolean), seconds As Integer) As Boolean
        Dim deadline As Date = Date.Now.AddSeconds(seconds)
        Do Until condition()
            If Date.Now > deadline Then Return False
            Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function

    ''' <summary>Calls RequestData until this frame's reply has come back and been decoded.</summary>
    Private Shared Function RequestReading(frame() As Byte) As Boolean
        Dim deadline As Date = Date.Now.AddSeconds(60)
        Do While Date.Now < deadline
            Assert.Equal(0, R160Dll.RequestData())
            If WaitFor(Function() Decoded(frame), 1) Then Return True
        Loop
        Return False
    End Function

    ''' <summary>
    ''' A reading counts as decoded when the first 11 raw bytes equal the frame and ReadData's
    ''' messages equal frame bytes 7 to 10. The literal zeros are passed only to satisfy ReadData,
    ''' and only messages is examined.
    ''' </summary>
    Private Shared Function Decoded(frame() As Byte) As Boolean
        Dim raw() As Byte = Nothing
        Dim messages() As Byte = Nothing
        Return R160Dll.ReadDataRaw(raw) = 0 AndAlso raw.Take(11).SequenceEqual(frame) AndAlso
            R160Dll.ReadData(0, 0, 0, 0, 0, 0, 0, 0, messages) = 0 AndAlso
            messages.SequenceEqual(frame.Skip(7))
    End Function

    ''' <summary>
    ''' The status is ignored; callers wrap this in WaitFor, which keeps retrying until the value
    ''' matches.
    ''' </summary>
    Private Shared Function CableMetres() As Single
        Dim metres As Single
        R160Dll.ReadCableDistanceMetric(metres)
        Return metres
    End Function

    <Fact>
    Public Sub RequestDataThenReadDataDecodesTheFrame()
        ' The converted units in this frame are consistent: 12.34 m divided by 0.3048 gives 40.49
        ' ft, and 1.6 bar times about 14.5 gives 23.2 psi.
        WithStandIn({95, 164, 146, 12, 34, 250, 80, 1, 2, 3, 4},
            Sub()
                Dim head, pitch, roll, metres, feet, bar, psi As Single
                Dim led As Byte
                Dim messages() As Byte = Nothing
                Assert.Equal(0, R160Dll.ReadData(head, pitch, roll, metres, feet, bar, psi, led, messages))
                Assert.Equal(0.7, head, 3)
                Assert.Equal(45.0, pitch, 3)
                Assert.Equal(3.5, roll, 3)
                Assert.Equal(12.34, metres, 3)
                Assert.Equal(40.49, feet, 2)
                Assert.Equal(1.6, bar, 3)
                Assert.Equal(23.2, psi, 1)
                Assert.Equal(80, led)
                Assert.Equal({1, 2, 3, 4}, messages)
            End Sub)
    End Sub

    <Fact>
    Public Sub RawReadersGiveTheFrameBack()
        Dim frame() As Byte = {95, 164, 146, 12, 34, 250, 80, 5, 6, 7, 8}
        WithStandIn(frame,
            Sub()
                Dim raw() As Byte = Nothing
                Dim head, pitch, roll, pressure As Byte
                Dim messages() As Byte = Nothing
                Assert.Equal(0, R160Dll.ReadDataRaw(raw))
                ' Only the first 11 raw bytes are compared, so any further bytes are not part of
                ' the check.
                Assert.Equal(frame, raw.Take(11))
                Assert.Equal(0, R160Dll.ReadPositionHeadRaw(head))
                Assert.Equal(0, R160Dll.ReadPitchRaw(pitch))
                Assert.Equal(0, R160Dll.ReadRollRaw(roll))
                Assert.Equal(0, R160Dll.ReadPressureRaw(pressure))
                Assert.Equal(0, R160Dll.ReadMessages(messages))
                Assert.Equal({95, 164, 146, 250}, {head, pitch, roll, pressure})
                Assert.Equal({5, 6, 7, 8}, messages)
            End Sub)
    End Sub

    <Fact>
    Public Sub SetDistanceIsSentByTheNextRequest()
        Dim printed As String = WithStandIn({95, 164, 146, 12, 34, 250, 80, 9, 9, 9, 9},
            Sub()
                Assert.Equal(0, R160Dll.SetDistanceMetric(3.25))
                Assert.Equal(0, R160Dll.RequestData())
                Assert.True(WaitFor(Function() Math.Abs(CableMetres() - 3.25) < 0.001, 30))
                Assert.Equal(0, R160Dll.SetDistanceImperial(10))
                Assert.Equal(0, R160Dll.RequestData())
                Assert.True(WaitFor(Function() Math.Abs(CableMetres() - 3.05) < 0.001, 30))
                Assert.Equal(0, R160Dll.SetDistanceMetric(3.99))
                Assert.Equal(0, R160Dll.RequestData())
                Assert.True(WaitFor(Function() Math.Abs(CableMetres() - 3.99) < 0.001, 30))
            End Sub)
        ' The trailing space keeps the centimetre byte 25 from matching a longer number such as
        ' 250.
        Assert.Contains("Request: 251 1 3 25 ", printed)
        Assert.Equal(1, R160Dll.SetDistanceMetric(-1))
        Assert.Equal(1, R160Dll.SetDistanceMetric(-0.004))
    End Sub

    <Fact>
    Public Sub HeadByteAboveLevelAndZeroHead()
        For Each frameAndHead In {(New Byte() {115, 164, 146, 12, 34, 250, 80, 11, 11, 11, 11}, 11.3),
                                  (New Byte() {0, 164, 146, 12, 34, 250, 80, 12, 12, 12, 12}, 0.0)}
            WithStandIn(frameAndHead.Item1,
                Sub()
                    Dim head As Single
                    Assert.Equal(0, R160Dll.ReadPositionHead(head))
                    Assert.Equal(frameAndHead.Item2, head, 3)
                End Sub)
        Next
    End Sub

End Class
