''' <summary>
''' Drives IRF09LibClass against a Station that plays the base station over a pty pair, checking the
''' exact bytes each method writes and the texts raised through dataIOReceived. Each test builds its
''' own Station in a Using block, so the port is opened, the first host info query is already taken
''' and all is closed at the end. Written frames are compared as two hex digits and a space per
''' byte. Events arrive as unspaced hex, the raw frame first and then its translation, which is why
''' some tests discard one NextEvent.
''' </summary>
Public Class IRF09LibClassTests

    <Fact>
    Public Sub OpenPortAsksForHostInfoAndClosePortCloses()
        Using station As New Station
            Assert.Equal("0", station.OpenResult)
            ' The checksum is the XOR of the other bytes: AA Xor 02 = A8, A8 Xor C0 = 68.
            Assert.Equal("AA 02 C0 68 ", station.HostInfoQuery)
            ' Opening again still returns 0 and sends another query, read here so the port stays
            ' clear.
            Assert.Equal("0", station.Device.openPort(station.LibraryEnd))
            Assert.Equal("AA 02 C0 68 ", station.Receive(4))
            Assert.Equal("0", station.Device.closePort())
        End Using
        ' A path that does not exist gives a message rather than an exception.
        Assert.StartsWith("/nonexistent/tty not available ", New IRF09LibClass().openPort("/nonexistent/tty"))
    End Sub

    <Fact>
    Public Sub ActivateAnswersTheChallenge()
        ' With key 70 Xor 80 = F0, byte 3 is (10 Xor F0) * 1 + 4 = 228 = E4, and byte 4 is (20 Xor
        ' F0) * 2 + 4 = 420 Mod 255 = 165 = A5.
        Dim challenge = "AA 0C B1 10 20 30 40 50 60 70 80 90 A0"
        ' Byte n of the response is ((challenge byte n Xor 70 Xor 80) * (n - 2) + 4) Mod 255 for n
        ' from 3 to 12, keyed by challenge bytes 9 and 10, then the checksum.
        Dim expected = "AA 0C B2 E4 A5 46 C6 27 67 87 87 67 27 D5 "

        Using station As New Station
            ' The library polls three times 10 ms, so the station answers from a thread of its own
            ' that is already waiting.
            Dim played = Task.Factory.StartNew(Function()
                                                   Dim request = station.Receive(4)
                                                   station.Send(challenge)
                                                   Dim response = station.Receive(14)
                                                   station.Send("AA 02 B3")
                                                   Return request & response
                                               End Function, TaskCreationOptions.LongRunning)
            Thread.Sleep(100)
            station.Device.activate()
            ' The request's checksum is AA Xor 02 Xor B0 = 18.
            Assert.Equal("AA 02 B0 18 " & expected, played.Result)
            ' The challenge is raised raw, with the checksum A7 that Send appended.
            Assert.Equal("AA0CB1102030405060708090A0A7", station.NextEvent())
            Assert.Equal("AA02B31B", station.NextEvent())

            Task.Factory.StartNew(Sub()
                                      station.Receive(4)
                                      ' Without its checksum the challenge ends in 00 instead of
                                      ' A7, so activate reports a checksum error.
                                      station.Send(challenge & " 00", False)
                                  End Sub, TaskCreationOptions.LongRunning)
            Thread.Sleep(100)
            Assert.Equal("InD1 CS Error", station.Device.activate())
        End Using
    End Sub

    <Fact>
    Public Sub HostCommandsWriteTheirFrames()
        Using station As New Station
            ' Each host command returns the frame it wrote; here AA Xor 03 Xor D0 Xor 0A = 73.
            Assert.Equal("AA 03 D0 0A 73 ", station.Device.setHostChannel("0A"))
            Assert.Equal("AA 03 D0 0A 73 ", station.Receive(5))
            Assert.Equal("AA 04 E0 01 02 4D ", station.Device.setHostBank("01", "02"))
            Assert.Equal("AA 04 E0 01 02 4D ", station.Receive(6))
            ' resetHost writes 12 34 without being given them.
            Assert.Equal("AA 04 F0 12 34 78 ", station.Device.resetHost())
            Assert.Equal("AA 04 F0 12 34 78 ", station.Receive(6))
            ' Text that is not hex throws instead of writing a frame.
            Assert.Throws(Of InvalidCastException)(Function() station.Device.setHostChannel("zz"))
        End Using
    End Sub

    <Fact>
    Public Sub HandsetCommandsWriteTheirFrames()
        Using station As New Station
            Dim d = station.Device
            Dim sent = {d.setHandsetChannel("00", "01", "00", "02", "05"), d.setHandsetBankNum("00", "01", "00", "02"),
                        d.setHandsetSingleMode("00", "01", "00", "02", "03"), d.setHandsetMultiMode("00", "01", "00", "02", "03"),
                        d.setHandsetBusyTime("00", "01", "00", "02", "01", "F4"), d.setHandsetSleep("00", "01", "00", "02"),
                        d.setHandsetExamMode("00", "01", "00", "02", "01"), d.getHandsetExamData("00", "01", "00", "02")}
            ' At three characters per byte, characters 6 and 7 hold the command byte, a different
            ' one for each method.
            Assert.Equal({"50", "60", "10", "20", "90", "00", "40", "44"}, sent.Select(Function(frame) frame.Substring(6, 2)))
            Assert.Equal("AA 07 50 00 01 00 02 05 FB ", sent(0))
            ' Length \ 3 counts each frame's bytes, so all eight frames are read back in order
            ' with one Receive.
            Assert.Equal(String.Concat(sent), station.Receive(sent.Sum(Function(frame) frame.Length \ 3)))
        End Using
    End Sub

    <Fact>
    Public Sub HostInfoSetsIsActive()
        Using station As New Station
            station.Send("66 14 C1 00 00 00 00 00 00 00 00 00 00 00 00 0A 01 02 00 FF 00")
            station.NextEvent()
            ' Byte 19 of the host info, FF here, becomes the trailing Y; 00 gives N below.
            Assert.Equal("20100A010200Y", station.NextEvent())
            Assert.Equal("Y", station.Device.isActive())
            ' isActive leaves a fresh host info query on the port.
            Assert.Equal("AA 02 C0 68 ", station.Receive(4))
            station.Send("66 14 C1 00 00 00 00 00 00 00 00 00 00 00 00 0A 01 02 00 00 00")
            station.NextEvent()
            Assert.Equal("20100A010200N", station.NextEvent())
            Assert.Equal("N", station.Device.isActive())
        End Using
    End Sub

    <Fact>
    Public Sub RepliesAreRaisedRawAndTranslated()
        Using station As New Station
            ' Despite the stray 05 before the header and a frame split over two writes, one frame
            ' is raised.
            station.Send("05 66 03", False)
            Thread.Sleep(100)
            station.Send("D1 0A BE", False)
            Assert.Equal("6603D10ABE", station.NextEvent())
            Assert.Equal("20200A00", station.NextEvent())
            station.Send("11 06 52 00 01 00 02")
            Assert.Equal("1106520001000246", station.NextEvent())
            Assert.Equal("30100001000200", station.NextEvent())
            ' The frame with command 33 raises no event, since the next one queued is the F1
            ' reply.
            station.Send("66 05 33 01 02 03")
            station.Send("66 02 F1")
            Assert.Equal("6602F195", station.NextEvent())
            Assert.Equal("20400", station.NextEvent())
        End Using
    End Sub

    <Fact>
    Public Sub HandsetInputsAreTranslated()
        Using station As New Station
            station.Send("66 0A 32 01 02 03 04 00 04 00 05")
            ' The raw frame is dropped; only its translation is checked.
            station.NextEvent()
            Assert.Equal("4010010203045V3.00", station.NextEvent())
            station.Send("66 12 31 01 02 03 04 00 04 00 00 01 0C 02 0A 05 FA 00 00")
            station.NextEvent()
            Assert.Equal("40300102030412.5V3.00", station.NextEvent())
        End Using
    End Sub
End Class
