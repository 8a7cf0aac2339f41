''' <summary>
''' Decodes a reply into the module's public readings. ProcessData stores a copy as the next request
''' payload and starts a thread that decodes bytes 0 to 10, each in its own step, so a reply that is
''' too short resets only the affected readings to zero.
''' </summary>
Module Mod_ProcessData

    Public Kopstand, Helling, Hellend, Kabellengte, KabellengteFeet As Single
    Public StikstofDruk, StikstofDrukPsi As Single
    Public LED As Byte
    Public Meldingen1 As Byte
    Public Meldingen2 As Byte
    Public Meldingen3 As Byte
    Public Meldingen4 As Byte

    Public SetDistance As Boolean
    Public SetDistanceMeter As Single

    Public Sub ProcessData(ByVal Data() As Byte)
        ' Filled before it replaces SendData, which a new request may resize meanwhile.
        Dim Reply(Data.Length) As Byte
        Array.Copy(Data, Reply, Data.Length)
        ' The copy is one byte longer than Data, so the next request ends with a zero byte.
        Mod_NamedPipes.SendData = Reply
        Dim th As Threading.Thread = New Threading.Thread(AddressOf ThreadProc)
        th.Start(Data)
    End Sub

    Private Sub ThreadProc(ByVal Data() As Byte)
        Dim AngleSingle As Single

        If IsNothing(Data) = True Then
            Exit Sub
        End If

        Try
            If Data(0) > 0 Then
                ' Example: Data(0)=115 gives -10*2.13=-21.3, so AngleSingle becomes 338.7 and
                ' Kopstand is 338.7/360*12, about 11.3. When Data(0)=105, tmp is 0 and AngleSingle
                ' stays 0.
                Dim tmp As Single = Math.Round((0 - (Data(0) - 105)) * 2.13, 1)
                If tmp > 0 Then
                    AngleSingle = tmp
                ElseIf tmp < 0 Then
                    AngleSingle = 360 + tmp
                End If
                Kopstand = Math.Round((AngleSingle / 360) * 12, 1) 'kopstand in graden omrekenen naar m
            Else
                Kopstand = 0
            End If
        Catch ex As Exception
            Kopstand = 0
        End Try

        Try
            Dim VlagHoek As Integer
            Try
                If Data(1) > 0 Then
                    ' Byte 128 means zero. Data(1)=200 gives 72 and Helling 90.
                    VlagHoek = Data(1) - 128
                    Helling = Math.Round((VlagHoek / 72) * 90, 1)
                Else
                    VlagHoek = 0
                    Helling = 0
                End If
            Catch ex As Exception
                VlagHoek = 0
                Helling = 0
            End Try

        Catch ex As Exception
            Helling = 0
        End Try

        Try
            Dim VlagHoekDiff As Integer
            Try
                If Data(2) > 0 Then
                    VlagHoekDiff = Data(2) - 128
                    ' Data(2)=164 gives 36, so Hellend is 7.
                    Hellend = (VlagHoekDiff / 36) * 7
                Else
                    VlagHoekDiff = 0
                    Hellend = 0
                End If
            Catch ex As Exception
                VlagHoekDiff = 0
                Hellend = 0
            End Try
        Catch ex As Exception
            Hellend = 0
        End Try

        'kabellengte
        Try
            Dim KabelLengteCm As Single
            Try
                ' Byte 3 counts hundreds and byte 4 adds units. For example, 12 and 34 give 1234,
                ' which becomes 12.34.
                KabelLengteCm = Data(3) * 100
                KabelLengteCm += Data(4)
                Kabellengte = KabelLengteCm / 100
                KabellengteFeet = Kabellengte * 3.2808399
            Catch ex As Exception
                KabelLengteCm = 0
                Kabellengte = 0
                KabellengteFeet = 0
            End Try
        Catch ex As Exception
            Kabellengte = 0
            KabellengteFeet = 0
        End Try

        'stikstof
        Try
            Try
                ' Data(5)=200 gives 2 minus 0.9, so StikstofDruk is 1.1. StikstofDrukPsi keeps its
                ' previous value when byte 5 is missing.
                StikstofDruk = (Data(5) / 100) - 0.9
                StikstofDrukPsi = StikstofDruk * 14.5037738
            Catch ex As Exception
                StikstofDruk = 0
            End Try
        Catch ex As Exception
            StikstofDruk = 0
        End Try

        'LED's
        LED = Data(6)

        'Meldingen
        Meldingen1 = Data(7)
        Meldingen2 = Data(8)
        Meldingen3 = Data(9)
        Meldingen4 = Data(10)
    End Sub

End Module
