' A caller of R160Dll: dotnet run --project example -- [distance [m|ft]]

Module Example

    ''' <summary>
    ''' The first argument is parsed with the invariant culture, so "3.25" reads the same under any
    ''' locale. A second argument of exactly "ft" selects the imperial setter, and anything else
    ''' selects metric. Without arguments no distance is set.
    ''' </summary>
    Sub Main(args() As String)
        If args.Length > 0 Then
            Dim distance As Single = Single.Parse(args(0), Globalization.CultureInfo.InvariantCulture)
            If args.Length > 1 AndAlso args(1) = "ft" Then
                Console.WriteLine("SetDistanceImperial: " & R160Dll.SetDistanceImperial(distance))
            Else
                Console.WriteLine("SetDistanceMetric: " & R160Dll.SetDistanceMetric(distance))
            End If
        End If

        Console.WriteLine("RequestData: " & R160Dll.RequestData())
        ' A fixed one-second pause gives the reply time to come back and be decoded before
        ' ReadData. The tests poll instead of pausing.
        Threading.Thread.Sleep(1000)

        Dim head, pitch, roll, metres, feet, bar, psi As Single
        Dim led As Byte
        ' ReadData fills this array with the message bytes of the latest reply.
        Dim messages() As Byte = Nothing
        Console.WriteLine("ReadData: " & R160Dll.ReadData(head, pitch, roll, metres, feet, bar, psi, led, messages))
        Console.WriteLine("  head " & head & ", pitch " & pitch & ", roll " & roll)
        Console.WriteLine("  cable " & metres & " m, " & feet & " ft")
        Console.WriteLine("  pressure " & bar & " bar, " & psi & " psi")
        Console.WriteLine("  LED " & led & ", messages " & String.Join(" ", messages))

        ' One byte is reused for each raw reader, and each call prints its status before the
        ' value.
        Dim raw As Byte
        Console.WriteLine("ReadPositionHeadRaw: " & R160Dll.ReadPositionHeadRaw(raw) & ", " & raw)
        Console.WriteLine("ReadPitchRaw: " & R160Dll.ReadPitchRaw(raw) & ", " & raw)
        Console.WriteLine("ReadRollRaw: " & R160Dll.ReadRollRaw(raw) & ", " & raw)
        Console.WriteLine("ReadPressureRaw: " & R160Dll.ReadPressureRaw(raw) & ", " & raw)
        Console.WriteLine("ReadMessages: " & R160Dll.ReadMessages(messages) & ", " & String.Join(" ", messages))
    End Sub

End Module
