' Exposes shared functions that hand out sensor readings and queue a cable distance for the
' device, each returning 0 on success and 1 when an exception is caught. Raw readers copy single
' bytes from fixed positions in SendData, while the others copy already scaled values from shared
' fields. SetDistanceMetric and SetDistanceImperial only store the distance in metres and raise
' SetDistance. The next RequestData call encodes that distance into a frame and passes it to Main,
' and every other RequestData call runs MainStart instead. Instance members hold a process name
' and locate a matching running process and its main window for Win32 messaging.
Imports System.Runtime.InteropServices
Imports System
Imports System.IO.Pipes
Imports DalnoRix.Coho.IpcLibrary
Imports System.Diagnostics

Public Class R160Dll

    ''' <summary>
    ''' Win32 message ids: WM_COMMAND carries menu or control commands, and WM_COPYDATA passes a
    ''' CopyData block to another process's window.
    ''' </summary>
    Private Const WM_COMMAND As Integer = &H111
    Private Const WM_COPYDATA As Integer = &H4A
    ''' <summary>
    ''' Substring that GetInstance looks for in running process names; ChangeProcessName replaces
    ''' it.
    ''' </summary>
    Private ProcessName As String = "appcontrol"
    ''' <summary>
    ''' Process id of the last match GetInstance found.
    ''' </summary>
    Private InstanceID As Integer
    ''' <summary>
    ''' Sequential layout keeps the fields in the order of the Win32 COPYDATASTRUCT, so SendMessage
    ''' can pass it by reference as lParam for WM_COPYDATA.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure CopyData
        Public dwData As IntPtr
        Public cbData As Integer
        Public lpData As IntPtr
    End Structure

    Private Declare Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassName As String, _
    ByVal lpWindowName As String) As Long

    Private Declare Auto Function SendMessage Lib "user32" (ByVal hWnd As IntPtr, ByVal Msg As Int32, _
    ByVal wParam As IntPtr, ByRef lParam As CopyData) _
    As Boolean
    Declare Auto Function GetModuleHandle Lib "kernel32.dll" (ByVal lpModuleName As String) As IntPtr

    ''' <summary>
    ''' The string assignment cannot throw, so the result is 0; the new name takes effect on the
    ''' next GetInstance call.
    ''' </summary>
    Private Function ChangeProcessName(ByRef Name As String) As Integer
        Try
            ProcessName = Name

            Return 0
        Catch ex As System.Exception
            Return 1
        End Try
    End Function

    '====================================================
    'Function: UnicodeBytesToString
    'Purpose: The name says it all
    'DO NOT MODIFY
    Private Function UnicodeBytesToString(ByVal bytes() As Byte) As String
        Return System.Text.Encoding.Unicode.GetString(bytes)
    End Function

    '====================================================
    'Function: RequestData
    'Purpose: Run sub that reads data using the named pipe interface
    ' Note: Make sure this sub is called when the PN changes to ZERO!!
    Public Shared Function RequestData() As Integer
        ' Each call does exactly one of two things: with no pending distance it calls MainStart,
        ' and with one pending it sends the distance frame through Main.
        Try
            'Set Distance: Max Val = 10.000m/32.800f
            If Not SetDistance Then
                'Request GuaranteeData
                MainStart()
            Else
                'Write GuaranteeData
                Dim SendBytes() As Byte = New Byte(4) {}
                ' Example: 3.25 m gives 25 here (the centimetre part) and 3 below (whole metres).
                ' Rounding down keeps 3.7 m and 3.99 m at 3 rather than 4.
                Dim Centimetres As Single = (SetDistanceMeter * 100) Mod 100
                Dim WholeMetres As Single = Math.Floor(SetDistanceMeter)

                ' Clamping keeps both parts within Byte range so the assignments below do not
                ' overflow; for example, 300.5 m is sent as 255 whole metres.
                If WholeMetres > 255 Then
                    WholeMetres = 255
                End If

                If Centimetres > 255 Then
                    Centimetres = 255
                End If

                Try
                    ' Frame layout is 251 and 1, then whole metres and centimetres, and the fifth
                    ' byte stays 0. Single-to-Byte assignment rounds, so 25.9 cm becomes 26, and a
                    ' negative distance throws and returns 1.
                    SendBytes(0) = 251
                    SendBytes(1) = 1
                    SendBytes(2) = WholeMetres
                    SendBytes(3) = Centimetres

                    Main(SendBytes)
                    ' The flag is cleared only after Main returns, so a send that throws leaves
                    ' the distance pending for the next call.
                    SetDistance = False
                    Return 0
                Catch ex As Exception
                    Return 1
                End Try
            End If

            Return 0
        Catch ex As System.Exception
            Return 1
        End Try
    End Function

    'ReadDataRaw: Raw bytestream from named pipes
    Public Shared Function ReadDataRaw(ByRef Output() As Byte) As Integer
        Try
            ' ReDim with upper bound SendData.Length makes Output one element longer than
            ' SendData, so its last byte stays zero after the copy.
            ReDim Output(SendData.Length)
            System.Array.Copy(SendData, Output, SendData.Length)

            Return 0
        Catch ex As Exception
            Return 1
        End Try
    End Function


    '====================================================
    'Function: ReadData
    'Purpose: Read module data
    Public Shared Function ReadData(ByRef PositionHead As Single, ByRef AnglePitch As Single, _
        ByRef AngleRoll As Single, ByRef CableLengthMetric As Single, _
        ByRef CableLengthImperial As Single, _
        ByRef PressureBar As Single, ByRef PressurePsi As Single, _
        ByRef LEDPercentage As Byte, ByRef MessageBuffer() As Byte) As Integer
        ' Sized to four elements before the Try, so MessageBuffer is replaced even if a copy below
        ' throws.
        ReDim MessageBuffer(3)

        Try
            ' Copies the shared values as they stand; nothing here requests new data from the
            ' device.
            PositionHead = Kopstand
            AnglePitch = Helling
            AngleRoll = Hellend
            CableLengthMetric = Kabellengte
            CableLengthImperial = KabellengteFeet
            PressureBar = StikstofDruk
            PressurePsi = StikstofDrukPsi
            LEDPercentage = LED
            MessageBuffer(0) = Meldingen1
            MessageBuffer(1) = Meldingen2
            MessageBuffer(2) = Meldingen3
            MessageBuffer(3) = Meldingen4

            Return 0
        Catch ex As Exception
            Return 1
        End Try

    End Function


    '====================================================
    'Function ReadPositionHeadRaw
    'Purpose: Read Position Head AD Value
    Public Shared Function ReadPositionHeadRaw(ByRef PositionHeadRaw As Byte) As Integer
        Try
            ' Raw positions used by these readers are 0 head, 1 pitch, 2 roll, 5 pressure and 7 to
            ' 10 messages; if SendData is too short, the index throws and the function returns 1.
            PositionHeadRaw = SendData(0)

            Return 0
        Catch ex As Exception
            Return 1
        End Try
    End Function

    '====================================================
    'Function ReadPositionHead
    'Purpose: Read Position Head
    Public Shared Function ReadPositionHead(ByRef PositionHead As Single) As Integer
        Try
            PositionHead = Kopstand

            Return 0
        Catch ex As Exception
            Return 1
        End Try
    End Function

    '====================================================
    'Function ReadPitchRaw
    'Purpose: Read Position Pitch AD Value
    Public Shared Function ReadPitchRaw(ByRef AnglePitchRaw As Byte) As Integer
        Try
            AnglePitchRaw = SendData(1)

            Return 0
        Catch ex As Exception
            Return 1
        End Try
    End Function

    '====================================================
    'Function ReadPitch
    'Purpose: Read Position Pitch 
    Public Shared Function ReadPitch(ByRef AnglePitch As Single) As Integer
        Try
            AnglePitch = Helling

            Return 0
        Catch ex As Exception
            Return 1
        End Try
    End Function

    '====================================================
    'Function ReadRollRaw
    'Purpose: Read Position Roll AD Value
    Public Shared Function ReadRollRaw(ByRef AngleRollRaw As Byte) As Integer
        Try
            AngleRollRaw = SendData(2)

            Return 0
        Catch ex As Exception
            Return 1
        End Try
    End Function

    '====================================================
    'Function ReadRoll
    'Purpose: Read Position Roll 
    Public Shared Function ReadRoll(ByRef AngleRoll As Single) As Integer
        Try
            AngleRoll = Hellend

            Return 0
        Catch ex As Exception
            Return 1
        End Try
    End Function

    '====================================================
    'Function ReadCableDistanceMetric
    'Purpose: Read Cable Distance in Meters
    Public Shared Function ReadCableDistanceMetric(ByRef DistanceMetric As Single) As Integer
        Try
            DistanceMetric = Kabellengte

            Return 0
        Catch ex As Exception
            Return 1
        End Try
    End Function

    '====================================================
    'Function ReadCableDistanceImperial
    'Purpose: Read Cable Distance in Imperial
    Public Shared Function ReadCableDistanceImperial(ByRef DistanceImperial As Single) As Integer
        Try
            DistanceImperial = KabellengteFeet

            Return 0
        Catch ex As Exception
            Return 1
        End Try
    End Function


    '====================================================
    'Function ReadPressureRaw
    'Purpose: Read Nitrogen Tank Pressure
    Public Shared Function ReadPressureRaw(ByRef PressureRaw As Byte) As Integer
        Try
            PressureRaw = SendData(5)

            Return 0
        Catch ex As Exception
            Return 1
        End Try
    End Function


    '====================================================
    'Function ReadPressureMetric
    'Purpose: Read Nitrogen Tank Pressure in bar
    Public Shared Function ReadPressureMetric(ByRef PressureBar As Single) As Integer
        Try
            PressureBar = StikstofDruk

            Return 0
        Catch ex As Exception
            Return 1
        End Try
    End Function

    '====================================================
    'Function ReadPressureImperial
    'Purpose: Read Nitrogen Tank Pressure in psi
    Public Shared Function ReadPressureImperial(ByRef PressurePsi As Single) As Integer
        Try
            PressurePsi = StikstofDrukPsi

            Return 0
        Catch ex As Exception
            Return 1
        End Try
    End Function

    '====================================================
    'Function ReadLED
    'Purpose: Read Led percentage
    Public Shared Function ReadLED(ByRef LEDPercentage As Byte) As Integer
        Try
            LEDPercentage = LED

            Return 0
        Catch ex As Exception
            Return 1
        End Try
    End Function

    '====================================================
    'Function ReadMessages
    'Purpose: Read all messages

    Public Shared Function ReadMessages(ByRef Messages() As Byte) As Integer
        ' Resized to four elements before the Try; if SendData is too short, the slots not yet
        ' filled stay 0 and 1 is returned.
        ReDim Messages(3)

        Try
            Messages(0) = SendData(7)
            Messages(1) = SendData(8)
            Messages(2) = SendData(9)
            Messages(3) = SendData(10)

            Return 0
        Catch ex As Exception
            Return 1
        End Try
    End Function

    '====================================================
    'Function SetDistanceMetric
    'Purpose: Set Cable Length Metric to value below 1 meter
    Public Shared Function SetDistanceMetric(ByVal DistanceMetric As Single) As Integer
        ' Sending happens in RequestData, which rebuilds the same frame from SetDistanceMeter.
        ' Here the byte conversion acts as a range check: a negative distance throws before
        ' SetDistance is raised, and 1 is returned.
        Dim SendBytes() As Byte = New Byte(4) {}
        Dim Centimetres As Single = (DistanceMetric * 100) Mod 100
        Dim WholeMetres As Single = Math.Floor(DistanceMetric)

        If WholeMetres > 255 Then
            WholeMetres = 255
        End If

        If Centimetres > 255 Then
            Centimetres = 255
        End If

        Try
            SendBytes(0) = 251
            SendBytes(1) = 1
            SendBytes(2) = WholeMetres
            SendBytes(3) = Centimetres

            SetDistance = True
            SetDistanceMeter = DistanceMetric
            Return 0
        Catch ex As Exception
            Return 1
        End Try
    End Function

    '====================================================
    'Function SetDistanceImperial
    'Purpose: Set Distance in ImperialUnits
    Public Shared Function SetDistanceImperial(ByVal DistanceImperial As Single) As Integer
        Dim SendBytes() As Byte = New Byte(4) {}
        ' Feet to metres: 10 ft / 3.2808399 = 3.048 m, giving 3 whole metres and 4.8 cm, which
        ' rounds to 5 in the byte.
        Dim DistanceMetric As Double = DistanceImperial / 3.2808399
        Dim Centimetres As Single = (DistanceMetric * 100) Mod 100
        Dim WholeMetres As Single = Math.Floor(DistanceMetric)

        If WholeMetres > 255 Then
            WholeMetres = 255
        End If

        If Centimetres > 255 Then
            Centimetres = 255
        End If

        Try
            SendBytes(0) = 251
            SendBytes(1) = 1
            SendBytes(2) = WholeMetres
            SendBytes(3) = Centimetres

            SetDistance = True
            ' The metre value is stored rather than the feet, so RequestData encodes it like a
            ' metric setting; the Double narrows to Single here.
            SetDistanceMeter = DistanceMetric
            Return 0
        Catch ex As Exception
            Return 1
        End Try
    End Function

    'Get Instance
    Private Function GetInstance(ByRef InstanceHwnd As IntPtr) As Integer
        ' Scans all running processes and keeps the last one whose lower-cased name contains
        ' ProcessName, so ProcessName must be lower case to match. If nothing matches,
        ' InstanceHwnd keeps the value passed in.
        Dim objProcess As Process
        Dim LoopCounter As Integer

        ' Get the current processes.
        Dim prs() As System.Diagnostics.Process = _
                System.Diagnostics.Process.GetProcesses()

        ' Look for the process by name.
        For LoopCounter = 0 To prs.Length - 1
            objProcess = prs(LoopCounter)
            If LCase(objProcess.ProcessName).Contains(ProcessName) Then
                InstanceID = objProcess.Id
                InstanceHwnd = objProcess.MainWindowHandle
            End If
        Next LoopCounter

        ' A matching process without a main window reports a zero handle, so a name match can
        ' still return 1.
        If InstanceHwnd <> 0 Then
            Return 0
        Else
            Return 1
        End If
    End Function

    Private Shared Function StopServer() As Integer
        Try

            Return 0
        Catch ex As Exception
            Return 1
        End Try
    End Function
    Private Shared Function RestartServer() As Integer
        Try


            Return 0
        Catch ex As Exception
            Return 1
        End Try
    End Function

    '====================================================
    'Function: UnicodeStringToBytes
    'Purpose: Conversion function from string to bytesarray
    'DO NOT MODIFY
    Private Function UnicodeStringToBytes(ByVal str As String) As Byte()
        ' Encodes as UTF-16 little-endian, two bytes per character, the counterpart of
        ' UnicodeBytesToString.
        Return System.Text.Encoding.Unicode.GetBytes(str)
    End Function
End Class
