''' <summary>
''' A plain stand-in for the base station, a device these machines lack. It opens the station's end
''' of a pty pair at 115200 8N1, answers each frame that IRF09LibClass writes, and sends each line of
''' hex bytes typed on standard input with its checksum, as a handset's key presses or exam data.
''' </summary>
Module BaseStation
    Private MySP As SerialPort
    Private isActive As Boolean
    Private channel As Byte
    Private bankHi As Byte
    Private bankLo As Byte
    Private challenge(13) As Byte

    Sub Main(ByVal args() As String)
        Dim length As Int32
        Dim frame As Byte()

        MySP = New SerialPort(args(0), 115200, Parity.None, 8, StopBits.One)
        MySP.Open()
        Console.WriteLine("base station on " & args(0))
        Dim typed As New Thread(AddressOf sendTyped)
        typed.IsBackground = True
        typed.Start()

        ' A frame is AA, a length byte counting the bytes after it, a command, the payload and the
        ' XOR checksum. Bytes before an AA are skipped.
        Do
            If MySP.ReadByte() <> 170 Then Continue Do
            length = MySP.ReadByte()
            ReDim frame(length + 1)
            frame(0) = 170
            frame(1) = length
            For i = 2 To length + 1
                frame(i) = MySP.ReadByte()
            Next
            If frame(length + 1) = cs(frame) Then
                show("received", frame)
                answer(frame)
            Else
                show("received, wrong checksum, no answer:", frame)
            End If
        Loop
    End Sub

    Private Sub answer(ByVal frame() As Byte)
        Dim reply As Byte()
        Select Case frame(2)
            Case &HC0
                ReDim reply(21)
                reply(0) = &H66 : reply(1) = 20 : reply(2) = &HC1
                reply(15) = channel : reply(16) = bankHi : reply(17) = bankLo
                reply(19) = If(isActive, &HFF, 0)
                send(reply)
            Case &HB0
                challenge(0) = 170 : challenge(1) = 12 : challenge(2) = &HB1
                Random.Shared.NextBytes(challenge.AsSpan(3, 10))
                send(challenge)
            Case &HB2
                ' Bytes 3 to 12 must be challenge bytes 3 to 12 encoded with positions 1 to 10, keyed
                ' by challenge bytes 9 and 10. A wrong response gets no answer.
                For i = 1 To 10
                    If frame(i + 2) <> ((challenge(i + 2) Xor challenge(9) Xor challenge(10)) * i + 4) Mod 255 Then Exit Sub
                Next
                isActive = True
                send(New Byte() {170, 2, &HB3, 0})
            Case &HD0
                channel = frame(3)
                send(New Byte() {&H66, 3, &HD1, channel, 0})
            Case &HE0
                bankHi = frame(3)
                bankLo = frame(4)
                send(New Byte() {&H66, 4, &HE1, bankHi, bankLo, 0})
            Case &HF0
                isActive = False
                channel = 0 : bankHi = 0 : bankLo = 0
                send(New Byte() {&H66, 2, &HF1, 0})
            Case &H50, &H60, &H10, &H20, &H90, &H0, &H40, &H44
                ' The station acknowledges, then the handset addressed by bytes 3 to 6 answers.
                send(New Byte() {&H66, 3, frame(2) + 1, &HFF, 0})
                send(New Byte() {&H11, 6, frame(2) + 2, frame(3), frame(4), frame(5), frame(6), 0})
        End Select
    End Sub

    ''' <summary>
    ''' Each line is hex bytes without the checksum, such as 66 0A 32 01 02 03 04 00 04 00 05. The
    ''' end of standard input ends only this thread.
    ''' </summary>
    Private Sub sendTyped()
        Dim line As String = Console.ReadLine()
        Do Until line Is Nothing
            Try
                Dim bytes = line.Split(" "c, StringSplitOptions.RemoveEmptyEntries).Select(Function(b) Convert.ToByte(b, 16)).ToList()
                If bytes.Count > 0 Then
                    bytes.Add(0)
                    send(bytes.ToArray())
                End If
            Catch ex As FormatException
                Console.WriteLine("not hex bytes: " & line)
            End Try
            line = Console.ReadLine()
        Loop
    End Sub

    ''' <summary>Fills the last byte with the checksum and writes the frame.</summary>
    Private Sub send(ByVal frame() As Byte)
        frame(frame.Length - 1) = cs(frame)
        SyncLock MySP
            MySP.Write(frame, 0, frame.Length)
            show("sent", frame)
        End SyncLock
    End Sub

    ''' <summary>The XOR of every byte but the last.</summary>
    Private Function cs(ByVal data() As Byte) As Byte
        Dim r As Byte = data(0)
        For i = 1 To data.Length - 2
            r = r Xor data(i)
        Next
        Return r
    End Function

    Private Sub show(ByVal what As String, ByVal frame() As Byte)
        Console.WriteLine(what & " " & BitConverter.ToString(frame).Replace("-", " "))
    End Sub
End Module
