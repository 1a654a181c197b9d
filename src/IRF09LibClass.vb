' Drives a serial-attached host device with fixed binary command frames and turns its replies into
' text events. Every outgoing frame is header 170, a length byte equal to the frame size minus
' two, a command code, payload bytes and a trailing XOR checksum from cs. openPort must run first:
' it creates and opens MySP and queries the host, after which the set/get methods write frames and
' return at once. Replies arrive through MySP_DataReceived, which buffers bytes as hex text in
' TempData, cuts out complete frames and hands each to CmdResultFilter on the thread pool, which
' passes raw and reshaped frames through ReceiveWrite and sortFuctionResult to the dataIOReceived
' event. activate instead detaches that handler and exchanges frames synchronously, storing the
' X7/X8 bytes that encoding_algorithm uses.
Imports System.Threading
Imports System.IO.Ports

Public Class IRF09LibClass
    ''' <summary>
    ''' Declared WithEvents so the Handles clause on MySP_DataReceived attaches the handler whenever
    ''' init assigns a new port; activate removes it for its own exchange and re-adds it on each of
    ''' its exit paths.
    ''' </summary>
    Friend WithEvents MySP As SerialPort

    'declare event and sub routine for clinet             
    Public Delegate Sub ReceiveData(ByVal rData() As Byte)   'Cross Thread variable     
    ''' <summary>
    ''' Calls ReceiveWrite directly, not through a control's Invoke, so dataIOReceived is raised on
    ''' whatever thread makes the call, usually a thread-pool thread from CmdResultFilter.
    ''' </summary>
    Private ReceiveRefresh As ReceiveData = AddressOf ReceiveWrite

    ''' <summary>
    ''' Receive buffer holding two uppercase hex digits plus a comma per byte, e.g. bytes 170 and 2
    ''' become "AA,02,". MySP_DataReceived appends to it and trims parsed frames off the front at
    ''' three characters per byte; openPort clears it, and activate returns its content on success.
    ''' </summary>
    Private TempData As String
    ''' <summary>
    ''' Collects frames that begin with 102 and have command byte 51, written as decimal byte lists,
    ''' comma-separated inside a frame and space-separated between frames, instead of dispatching
    ''' them.
    ''' </summary>
    Private examString As String = ""
    ''' <summary>
    ''' Set True by each handset command except getHandsetExamData just before writing, and cleared
    ''' when a frame starting with byte 17 is parsed.
    ''' </summary>
    Private mSec As Boolean = False
    ''' <summary>
    ''' Time the last handset command was written.
    ''' </summary>
    Private myTime As DateTime

    ''' <summary>
    ''' Taken from bytes 9 and 10 of the 14-byte activation reply; encoding_algorithm XORs them
    ''' together, so activate sets them before it builds the upload frame.
    ''' </summary>
    Private X7 As Int16
    Private X8 As Int16

    Private iSensei(65535) As Int16

    ''' <summary>
    ''' Lets openPort create the port lazily through init on first use.
    ''' </summary>
    Private isInit As Boolean
    ''' <summary>
    ''' Changed by sortFuctionResult when a "2010" frame carries FF or 00, and by isActive when a
    ''' write fails; isActive reports it.
    ''' </summary>
    Private isHostActive As Boolean

    Public Sub test(ByVal title As String)
        MsgBox(title)
    End Sub
    ''' <summary>
    ''' Creates the port object without configuring or opening it and returns "0" on success or an
    ''' error text; openPort calls it while isInit is still False.
    ''' </summary>
    Public Function init() As String
        Dim sReturn As String
        Try
            MySP = New SerialPort

            isInit = True
            sReturn = "0"
        Catch ex As Exception
            sReturn = "Initial faled" & ex.Message
        End Try
        Return sReturn

    End Function
    ''' <summary>
    ''' Returns "0" once the port is open, or an error text naming the port. An already open port is
    ''' closed first so the settings can be changed, then the link is set to 115200 baud, 8 data
    ''' bits, no parity and one stop bit. After opening, the receive buffer is cleared and a host
    ''' query is written; its reply arrives later through the DataReceived handler, and the query's
    ''' own return value is not passed back.
    ''' </summary>
    Public Function openPort(ByVal portNm As String) As String

        Dim sReturn As String
        'open serial port
        If isInit = False Then
            sReturn = init()
            If sReturn <> "0" Then
                Return sReturn
            End If
        End If
        If MySP.IsOpen Then
            MySP.Close()
        End If
        With MySP

            .ReadBufferSize = 8192
            .PortName = portNm
            .BaudRate = 115200
            .DataBits = 8

            ' The selector is a fixed literal, so only the Parity.None branch runs; the stop-bit
            ' selector below likewise always picks StopBits.One.
            Select Case "n"
                Case "e"
                    .Parity = Parity.Even
                Case "m"
                    .Parity = Parity.Mark
                Case "n"
                    .Parity = Parity.None
                Case "o"
                    .Parity = Parity.Odd
                Case "s"
                    .Parity = Parity.Space
            End Select

            Select Case "1"
                Case "1"
                    .StopBits = StopBits.One
                Case "1.5"
                    .StopBits = StopBits.OnePointFive
                Case "2"
                    .StopBits = StopBits.Two
            End Select
        End With

        Try
            MySP.Open()
            sReturn = "0"
        Catch ex As Exception
            sReturn = MySP.PortName & " not available " & ex.Message
            Return sReturn
        End Try

        ' Discards partial data from before the reopen so the parser starts on the reply to the
        ' query written next.
        TempData = ""
        getHostInfo()
        Return sReturn

    End Function

    ''' <summary>
    ''' Runs a two-step exchange synchronously on the caller's thread. It sends command 176, waits
    ''' for a 14-byte reply and keeps bytes 9 and 10 as the X7/X8 key. It then answers with command
    ''' 178, carrying reply bytes 3 to 12 run through encoding_algorithm, and waits for a 4-byte
    ''' acknowledgement. Each reply is checksum-checked and also raised through ReceiveWrite. On
    ''' success it returns TempData; on timeout, checksum failure or exception it returns a fixed
    ''' marker string. The DataReceived handler stays detached meanwhile so the event does not
    ''' consume the replies read here, and every return path re-adds it.
    ''' </summary>
    Public Function activate() As String
        Dim cData As Byte()
        Dim rData As Byte()
        Dim i As Int16
        Dim tries As Int32
        Dim sReturn As String

        tries = 0
        ' Expected length of the first reply; the upload frame is built with the same length.
        Dim rL As Int32 = 14
        ReDim cData(3)
        cData(0) = 170
        cData(1) = 2
        cData(2) = 176
        cData(3) = cs(cData)
        ' Removed before the write so the reply bytes stay in the port's buffer for the polling
        ' reads below.
        RemoveHandler MySP.DataReceived, AddressOf MySP_DataReceived
        Try

            MySP.Write(cData, 0, cData.Length)

' Polls at most three times, 10 ms apart, about 30 ms in all: tries reaches 4 on the fourth pass
' and returns before sleeping again. The reply only counts when exactly 14 bytes are waiting; any
' other count, including more bytes, is treated as not ready.
recall1:
            tries = tries + 1
            If tries > 3 Then

                AddHandler MySP.DataReceived, AddressOf MySP_DataReceived
                sReturn = "AddHandler MySP.DataReceived, AddressOf MySP_DataReceived"
                Return sReturn
            End If
            Thread.Sleep(10)

            If Not MySP.BytesToRead = rL Then
                GoTo recall1
            End If
            ReDim rData(rL - 1)

            MySP.Read(rData, 0, rL)

            ' cs leaves out the last byte, so comparing its result with the last byte checks the
            ' whole frame.
            If Not rData(rL - 1) = cs(rData) Then

                AddHandler MySP.DataReceived, AddressOf MySP_DataReceived

                sReturn = "InD1 CS Error"
                Return sReturn
            End If
            X7 = rData(9)
            X8 = rData(10)
            ReceiveWrite(rData)
            sReturn = TempData

upload:
            ' The upload frame mirrors the reply's length: 14 bytes, with byte 1 = 12 and command
            ' 178.
            ReDim cData(rData.Length - 1)
            cData(0) = 170
            cData(1) = rL - 2
            cData(2) = 178
            ' i runs from 1 to 10 and encodes reply bytes 3 to 12 into the same positions, using i
            ' as the multiplier and leaving byte 13 for the checksum. For example, with X7 = 3, X8
            ' = 5 and reply byte 3 = 10, the first encoded byte is ((10 Xor 6) * 1 + 4) Mod 255 =
            ' 16.
            For i = 1 To rL - 4
                cData(i + 2) = encoding_algorithm(rData(i + 2), i)
            Next i
            cData(cData.Length - 1) = cs(cData)


            For i = 1 To cData.Length

                sReturn = String.Format("{0:X2} ", cData(i - 1))
            Next
            sReturn = vbCrLf

            MySP.Write(cData, 0, cData.Length)

            ' The second wait uses the same three-poll limit, now for a 4-byte acknowledgement
            ' frame.
            tries = 0
recallUpload:
            tries = tries + 1
            If tries > 3 Then
                AddHandler MySP.DataReceived, AddressOf MySP_DataReceived
                sReturn = "aa"

                Return sReturn
            End If
            Thread.Sleep(10)
            If Not MySP.BytesToRead = 4 Then
                GoTo recallUpload
            End If
            ReDim rData(3)
            MySP.Read(rData, 0, 4)
            If Not rData(3) = cs(rData) Then
                AddHandler MySP.DataReceived, AddressOf MySP_DataReceived

                sReturn = "bb"
                Return sReturn
            End If

            ' The acknowledgement is raised to subscribers like any other reply before returning.
            ReceiveWrite(rData)
            sReturn = TempData
        Catch ex As Exception
            AddHandler MySP.DataReceived, AddressOf MySP_DataReceived
            sReturn = "CC"
            Return sReturn

        End Try
        AddHandler MySP.DataReceived, AddressOf MySP_DataReceived
        Return sReturn
    End Function
    ''' <summary>
    ''' Runs on the port's event thread for each batch of received bytes. It appends the bytes to
    ''' TempData, then repeatedly cuts whole frames from the front. A frame starts with 170, 102 or
    ''' 17 and is (byte 1 + 2) bytes long. Each complete frame is either added to examString or
    ''' queued to CmdResultFilter. A frame not yet fully received stays buffered until the next
    ''' event, and a leading byte that starts no frame is dropped one at a time.
    ''' </summary>
    Private Sub MySP_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles MySP.DataReceived
        ' Sized from the bytes waiting at this moment; a read failure drops the batch but leaves
        ' TempData intact.
        Dim bData(MySP.BytesToRead - 1) As Byte
        Dim aCmdData As Byte()
        Dim i As Int32
        Dim cmdResult() As String
        Dim cmdData As Byte()

        Try
            MySP.Read(bData, 0, bData.Length)
        Catch ex As Exception

            Exit Sub
        End Try

        For Each bTemp As Byte In bData
            TempData = TempData & String.Format("{0:X2},", bTemp)
        Next

        Do
            If TempData = "" Then Exit Sub
            'change the data to Array which is , splited             
            cmdResult = Split(TempData, ",")
            ' The trailing comma makes Split return an empty last element, so cmdResult.Length - 2
            ' is the index of the last real byte; e.g. "AA,02,B0,18," gives five elements and four
            ' bytes.
            ReDim cmdData(cmdResult.Length - 2)
            For i = 0 To cmdResult.Length - 2
                cmdData(i) = CByte("&H" & cmdResult(i))
            Next
            Select Case cmdData(0)
                Case 170, 102, 17
                    ' A complete frame needs byte 1 + 2 bytes. For AA 02 B0 18, byte 1 is 2 and
                    ' the frame is 4 bytes, so 4 buffered bytes are enough; fewer leave the loop
                    ' to wait for more data.
                    If cmdData.Length > 1 AndAlso cmdData(1) + 2 <= cmdData.Length Then
                        If cmdData(0) = 17 And mSec = True Then
                            mSec = False
                        End If

                        ' aCmdData gets the frame length, byte 1 + 2. In the 102/51 branch it is
                        ' left zero-filled, and only its length is used below to trim the buffer.
                        ReDim aCmdData(cmdData(1) + 1)
                        ' Frames starting with 102 and carrying command 51 are recorded in
                        ' examString as decimal values instead of being copied for dispatch.
                        If cmdData.Length > 2 AndAlso cmdData(0) = 102 AndAlso cmdData(2) = 51 Then
                            If examString.Length > 0 Then
                                examString = examString & " "
                            End If

                            For i = 0 To aCmdData.Length - 1
                                examString = examString & cmdData(i).ToString & ","
                            Next
                            examString = Left(examString, examString.Length - 1)
                        Else

                            For i = 0 To aCmdData.Length - 1
                                aCmdData(i) = cmdData(i)
                            Next
                        End If
                        If cmdData.Length > 2 AndAlso cmdData(0) = 102 AndAlso cmdData(2) = 51 Then

                        Else

                            ' Each frame is handled on its own pool thread, so frames from one
                            ' batch may be processed concurrently and their events need not arrive
                            ' in buffer order.
                            Threading.ThreadPool.QueueUserWorkItem(AddressOf CmdResultFilter, aCmdData)
                        End If

                        ' When the frame used the whole buffer, the buffer is cleared. Otherwise
                        ' three characters per consumed byte are removed; a 4-byte frame drops the
                        ' first 12 characters, and parsing continues with the next frame.
                        If cmdResult.Length - 1 = aCmdData.Length Then
                            TempData = ""
                        Else
                            TempData = Mid(TempData, (aCmdData.Length * 3) + 1)
                        End If
                    Else
                        Exit Do
                    End If


                ' An unexpected first byte is skipped by removing its three characters and
                ' re-parsing; when it is the only byte left, the buffer is emptied.
                Case Else
                    ReDim aCmdData(0)
                    If cmdData.Length > 1 Then

                        TempData = Mid(TempData, (aCmdData.Length * 3) + 1)
                    Else
                        TempData = ""
                        Exit Sub
                    End If
            End Select


        Loop

    End Sub
    ''' <summary>
    ''' XORs every byte except the last, which is where frames keep their checksum. For 170, 2, 176
    ''' the result is 170 Xor 2 = 168, then 168 Xor 176 = 24. A one-byte array returns that byte
    ''' unchanged, and an empty one throws on data(0).
    ''' </summary>
    Private Function cs(ByVal data() As Byte) As Byte
        Dim r As Byte
        Dim i As Int32
        r = data(0)
        For i = 1 To data.Length - 2
            r = r Xor data(i)
        Next
        Return r
    End Function
    ''' <summary>
    ''' Formats the bytes as uppercase hex pairs, each followed by a space, lets sortFuctionResult
    ''' rewrite recognised frames, and raises dataIOReceived with the result on the calling thread.
    ''' </summary>
    Public Sub ReceiveWrite(ByVal str() As Byte)
        Dim tmp As String
        tmp = ""
        For Each bTemp As Byte In str
            tmp &= String.Format("{0:X2} ", bTemp)
        Next

        RaiseEvent dataIOReceived(sortFuctionResult(tmp))

    End Sub

    ''' <summary>
    ''' Combines the activation key with each reply byte as (data Xor (X7 Xor X8)) * pointer + 4,
    ''' reduced Mod 255, so results lie in 0 to 254. For example, data 200, a key XOR of 0 and
    ''' pointer 2 give 404 Mod 255 = 149.
    ''' </summary>
    Private Function encoding_algorithm(ByVal data As Int16, ByVal pointer As Int16) As Byte
        Dim result As Int32
        Dim r = X7 Xor X8
        result = data Xor r
        result = result * pointer
        result = result + 4
        r = result Mod 255
        Return r
    End Function
    ''' <summary>
    ''' Returns "0" whether or not the port was open, or the port name with the error text if
    ''' closing fails.
    ''' </summary>
    Public Function closePort() As String
        Dim sReturn As String
        Try
            If MySP.IsOpen Then
                MySP.Close()
                sReturn = "0"
            Else
                sReturn = "0"
            End If
        Catch ex As Exception
            sReturn = MySP.PortName & ex.Message
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Writes a 5-byte command 208 frame whose payload is the channel parsed as a hex string. It
    ''' returns the frame as spaced hex text, or the exception message if the write fails. The reply
    ''' is not awaited; it reaches subscribers through the receive path.
    ''' </summary>
    Public Function setHostChannel(ByVal channel As String) As String
        Dim cData As Byte()
        Dim i As Int16
        Dim sReturn As String
        ReDim cData(4)
        cData(0) = 170
        cData(1) = 3
        cData(2) = 208
        ' Implicitly converts "&H" plus the text to Byte. Text that is not hex, or that exceeds
        ' FF, throws here, outside the Try, so the exception reaches the caller.
        cData(3) = "&H" & channel

        cData(4) = cs(cData)
        Try
            sReturn = ""
            For i = 1 To cData.Length
                sReturn = sReturn & String.Format("{0:X2} ", cData(i - 1))
            Next
            MySP.Write(cData, 0, cData.Length)
        Catch ex As Exception
            sReturn = ex.Message
            Return sReturn
        End Try
        'Sync excution             
        Return sReturn

    End Function

    ''' <summary>
    ''' Follows the setHostChannel pattern with command 224 and two hex payload bytes, hi before lo,
    ''' making a 6-byte frame.
    ''' </summary>
    Public Function setHostBank(ByVal hi As String, ByVal lo As String) As String
        Dim cData As Byte()
        Dim i As Int16
        Dim sReturn As String
        ReDim cData(5)
        cData(0) = 170
        cData(1) = 4
        cData(2) = 224
        cData(3) = "&H" & hi
        cData(4) = "&H" & lo
        cData(5) = cs(cData)

        Try
            sReturn = ""
            For i = 1 To cData.Length
                sReturn = sReturn & String.Format("{0:X2} ", cData(i - 1))
            Next

            MySP.Write(cData, 0, cData.Length)
        Catch ex As Exception
            sReturn = ex.Message
            Return sReturn
        End Try
        'Sync excution         
        Return sReturn

    End Function

    ''' <summary>
    ''' Command 240 with a fixed two-byte payload; returns the 6-byte frame as hex text.
    ''' </summary>
    Public Function resetHost() As String
        Dim cData As Byte()
        Dim i As Int16
        Dim sReturn As String

        ReDim cData(5)
        cData(0) = 170
        cData(1) = 4
        cData(2) = 240
        cData(3) = &H12
        cData(4) = &H34
        cData(5) = cs(cData)
        Try
            sReturn = ""
            For i = 1 To cData.Length
                sReturn = sReturn & String.Format("{0:X2} ", cData(i - 1))
            Next

            MySP.Write(cData, 0, cData.Length)
        Catch ex As Exception
            sReturn = ex.Message
            Return sReturn
        End Try
        'Sync excution             
        Return sReturn

    End Function


    ''' <summary>
    ''' Builds a 9-byte command 80 frame: the five hex-string parameters, in the order bh, bl, ah,
    ''' al, ch, fill bytes 3 to 7. Like the other handset setters, it sets mSec and stamps myTime
    ''' around the write.
    ''' </summary>
    Public Function setHandsetChannel(ByVal bh As String, ByVal bl As String, ByVal ah As String, ByVal al As String, ByVal ch As String) As String
        Dim cData As Byte()
        Dim i As Int16
        Dim sReturn As String

        ReDim cData(8)
        cData(0) = 170
        cData(1) = 7
        cData(2) = 80
        cData(3) = "&H" & bh
        cData(4) = "&H" & bl
        cData(5) = "&H" & ah
        cData(6) = "&H" & al
        cData(7) = "&H" & ch
        cData(8) = cs(cData)

        Try
            sReturn = ""
            For i = 1 To cData.Length
                sReturn = sReturn & String.Format("{0:X2} ", cData(i - 1))
            Next
            ' mSec is raised before the write so that a fast reply starting with byte 17, parsed
            ' on another thread, cannot arrive before the flag is set.
            mSec = True
            MySP.Write(cData, 0, cData.Length)
            myTime = DateTime.Now
        Catch ex As Exception
            sReturn = ex.Message
            Return sReturn
        End Try

        Return sReturn

    End Function
    ''' <summary>
    ''' Command 96, 8 bytes, with the four hex parameters in bytes 3 to 6.
    ''' </summary>
    Public Function setHandsetBankNum(ByVal bh As String, ByVal bl As String, ByVal ah As String, ByVal al As String) As String
        Dim cData As Byte()
        Dim i As Int16
        Dim sReturn As String

        ReDim cData(7)
        cData(0) = 170
        cData(1) = 6
        cData(2) = 96
        cData(3) = "&H" & bh
        cData(4) = "&H" & bl
        cData(5) = "&H" & ah
        cData(6) = "&H" & al
        cData(7) = cs(cData)

        Try
            sReturn = ""
            For i = 1 To cData.Length
                sReturn = sReturn & String.Format("{0:X2} ", cData(i - 1))
            Next
            mSec = True
            MySP.Write(cData, 0, cData.Length)
            myTime = DateTime.Now
        Catch ex As Exception
            sReturn = ex.Message
            Return sReturn
        End Try

        Return sReturn

    End Function

    ''' <summary>
    ''' Command 16, 9 bytes: bh, bl, ah and al, then sdw, in bytes 3 to 7.
    ''' </summary>
    Public Function setHandsetSingleMode(ByVal bh As String, ByVal bl As String, ByVal ah As String, ByVal al As String, ByVal sdw As String) As String
        Dim cData As Byte()
        Dim i As Int16
        Dim sReturn As String

        ReDim cData(8)
        cData(0) = 170
        cData(1) = 7
        cData(2) = 16
        cData(3) = "&H" & bh
        cData(4) = "&H" & bl
        cData(5) = "&H" & ah
        cData(6) = "&H" & al
        cData(7) = "&H" & sdw
        cData(8) = cs(cData)

        Try
            sReturn = ""
            For i = 1 To cData.Length
                sReturn = sReturn & String.Format("{0:X2} ", cData(i - 1))
            Next
            mSec = True
            MySP.Write(cData, 0, cData.Length)
            myTime = DateTime.Now
        Catch ex As Exception
            sReturn = ex.Message
            Return sReturn
        End Try
        'Sync excution             
        Return sReturn

    End Function


    ''' <summary>
    ''' Same layout as setHandsetSingleMode, differing only in the command byte, 32.
    ''' </summary>
    Public Function setHandsetMultiMode(ByVal bh As String, ByVal bl As String, ByVal ah As String, ByVal al As String, ByVal sdw As String) As String
        Dim cData As Byte()
        Dim i As Int16
        Dim sReturn As String

        ReDim cData(8)
        cData(0) = 170
        cData(1) = 7
        cData(2) = 32
        cData(3) = "&H" & bh
        cData(4) = "&H" & bl
        cData(5) = "&H" & ah
        cData(6) = "&H" & al
        cData(7) = "&H" & sdw
        cData(8) = cs(cData)

        Try
            sReturn = ""
            For i = 1 To cData.Length
                sReturn = sReturn & String.Format("{0:X2} ", cData(i - 1))
            Next
            mSec = True
            MySP.Write(cData, 0, cData.Length)
            myTime = DateTime.Now
        Catch ex As Exception
            sReturn = ex.Message
            Return sReturn
        End Try
        'Sync excution             
        Return sReturn

    End Function

    ''' <summary>
    ''' Command 144, 10 bytes: the four hex parameters, then bth and btl as the fifth and sixth
    ''' payload bytes.
    ''' </summary>
    Public Function setHandsetBusyTime(ByVal bh As String, ByVal bl As String, ByVal ah As String, ByVal al As String, ByVal bth As String, ByVal btl As String) As String
        Dim cData As Byte()
        Dim i As Int16
        Dim sReturn As String

        ReDim cData(9)
        cData(0) = 170
        cData(1) = 8
        cData(2) = 144
        cData(3) = "&H" & bh
        cData(4) = "&H" & bl
        cData(5) = "&H" & ah
        cData(6) = "&H" & al
        cData(7) = "&H" & bth
        cData(8) = "&H" & btl
        cData(9) = cs(cData)

        Try
            sReturn = ""
            For i = 1 To cData.Length
                sReturn = sReturn & String.Format("{0:X2} ", cData(i - 1))
            Next
            mSec = True
            MySP.Write(cData, 0, cData.Length)
            myTime = DateTime.Now
        Catch ex As Exception
            sReturn = ex.Message
            Return sReturn
        End Try
        'Sync excution             
        Return sReturn

    End Function
    ''' <summary>
    ''' Command 0, 8 bytes, with the four hex parameters.
    ''' </summary>
    Public Function setHandsetSleep(ByVal bh As String, ByVal bl As String, ByVal ah As String, ByVal al As String) As String
        Dim cData As Byte()
        Dim i As Int16
        Dim sReturn As String

        ReDim cData(7)
        cData(0) = 170
        cData(1) = 6
        cData(2) = 0
        cData(3) = "&H" & bh
        cData(4) = "&H" & bl
        cData(5) = "&H" & ah
        cData(6) = "&H" & al
        cData(7) = cs(cData)

        Try
            sReturn = ""
            For i = 1 To cData.Length
                sReturn = sReturn & String.Format("{0:X2} ", cData(i - 1))
            Next
            mSec = True
            MySP.Write(cData, 0, cData.Length)
            myTime = DateTime.Now
        Catch ex As Exception
            sReturn = ex.Message

            Return sReturn
        End Try
        'Sync excution             
        Return sReturn

    End Function


    ''' <summary>
    ''' Command 64, 9 bytes: the four hex parameters plus ten4 in byte 7.
    ''' </summary>
    Public Function setHandsetExamMode(ByVal bh As String, ByVal bl As String, ByVal ah As String, ByVal al As String, ByVal ten4 As String) As String
        Dim cData As Byte()
        Dim i As Int16
        Dim sReturn As String

        ReDim cData(8)
        cData(0) = 170
        cData(1) = 7
        cData(2) = 64
        cData(3) = "&H" & bh
        cData(4) = "&H" & bl
        cData(5) = "&H" & ah
        cData(6) = "&H" & al
        cData(7) = "&H" & ten4
        cData(8) = cs(cData)

        Try
            sReturn = ""
            For i = 1 To cData.Length
                sReturn = sReturn & String.Format("{0:X2} ", cData(i - 1))
            Next
            mSec = True
            MySP.Write(cData, 0, cData.Length)
            myTime = DateTime.Now
        Catch ex As Exception
            sReturn = ex.Message

            Return sReturn
        End Try
        'Sync excution             
        Return sReturn

    End Function


    ''' <summary>
    ''' Command 68 with the four hex parameters; unlike the handset setters, it leaves mSec and
    ''' myTime untouched.
    ''' </summary>
    Public Function getHandsetExamData(ByVal bh As String, ByVal bl As String, ByVal ah As String, ByVal al As String) As String
        Dim cData As Byte()
        Dim i As Int16
        Dim sReturn As String

        ReDim cData(7)
        cData(0) = 170
        cData(1) = 6
        cData(2) = 68
        cData(3) = "&H" & bh
        cData(4) = "&H" & bl
        cData(5) = "&H" & ah
        cData(6) = "&H" & al
        cData(7) = cs(cData)


        Try
            sReturn = ""
            For i = 1 To cData.Length
                sReturn = sReturn & String.Format("{0:X2} ", cData(i - 1))
            Next
            MySP.Write(cData, 0, cData.Length)
        Catch ex As Exception
            sReturn = ex.Message

            Return sReturn
        End Try
        'Sync excution             
        Return sReturn

    End Function

    ''' <summary>
    ''' Writes command 192 with no payload and returns the four bytes as spaced hex plus a line
    ''' break; openPort calls it after opening.
    ''' </summary>
    Public Function getHostInfo() As String
        Dim cData As Byte()
        Dim sReturn As String

        ReDim cData(3)
        cData(0) = 170
        cData(1) = 2
        cData(2) = 192
        cData(3) = cs(cData)
        Try
            sReturn = ""
            MySP.Write(cData, 0, cData.Length)
            sReturn = sReturn & String.Format("{0:X2} ", cData(0)) & String.Format("{0:X2} ", cData(1)) & String.Format("{0:X2} ", cData(2)) & String.Format("{0:X2} ", cData(3)) & vbCrLf
        Catch ex As Exception
            sReturn = ex.Message
            Return sReturn
        End Try

        Return sReturn


    End Function
    ''' <summary>
    ''' Writes the same command 192 frame but does not wait. The "Y" or "N" returned reflects
    ''' isHostActive as last set by a parsed "2010" frame, not the reply to this write. A failed
    ''' write clears the flag and returns "N".
    ''' </summary>
    Public Function isActive() As String
        Dim cData As Byte()
        Dim sReturn As String
        ReDim cData(3)
        cData(0) = 170
        cData(1) = 2
        cData(2) = 192
        cData(3) = cs(cData)
        Try
            MySP.Write(cData, 0, cData.Length)
        Catch ex As Exception
            isHostActive = False
            Return "N"
        End Try
        If isHostActive = True Then
            sReturn = "Y"
        Else
            sReturn = "N"
        End If


        Return sReturn
    End Function
    ''' <summary>
    ''' Raised from ReceiveWrite with hex text or a reformatted result; handlers may run on pool
    ''' threads or on the thread calling activate.
    ''' </summary>
    Public Event dataIOReceived(ByVal iodata As String)

    Private Sub CmdFilter(ByVal data As Object)
        Dim cData As Byte()
        cData = CType(data, Byte())

        If cData.Length > 2 AndAlso cData(0) = 102 AndAlso cData(2) = 53 Then
        Else
            ReceiveRefresh(cData)
        End If
    End Sub

    ''' <summary>
    ''' Runs on a pool thread for each frame. The frame itself is forwarded first, unless it starts
    ''' with 102 and carries command 53. Recognised replies are then also reshaped into short frames
    ''' whose first two bytes are a category pair such as 20 10 or 30 40, carrying selected payload
    ''' bytes or FF, and those are forwarded as well. Each reshaped array is one byte longer than
    ''' the values set, so it ends in a zero byte.
    ''' </summary>
    Private Sub CmdResultFilter(ByVal data As Object)
        Dim cData As Byte()
        cData = CType(data, Byte())


        If cData.Length > 2 AndAlso cData(0) = 102 AndAlso cData(2) = 53 Then
        Else
            ReceiveRefresh(cData)
        End If
        ' Frames shorter than 3 bytes have no command byte, so only the raw forward above applies
        ' to them.
        If cData.Length < 3 Then
            Exit Sub
        End If
        Dim aa() As Byte
        Dim bb() As Byte
        Dim cc() As Byte
        Dim dd() As Byte
        Dim ee() As Byte
        Dim ff() As Byte
        Dim gg() As Byte
        Dim hh() As Byte
        Dim ii() As Byte
        Dim jj() As Byte
        Dim kk() As Byte
        Dim ll() As Byte
        Dim mm() As Byte
        Dim nn() As Byte
        Dim oo() As Byte
        Dim pp() As Byte
        Dim qq() As Byte

        ' A length check precedes each copy from cData and guards the highest index read; 0xC1,
        ' for example, needs more than 20 bytes because it copies bytes 15 to 20.
        Select Case cData(0)
            Case &H66 'cmd begin with 66             
                Select Case cData(2)
                    ' Bytes 15 to 20 become the payload of a 20 10 frame; sortFuctionResult reads
                    ' cData(19) from it as the FF/00 active flag.
                    Case &HC1
                        If cData.Length > 20 Then
                            ReDim aa(8)
                            aa(0) = &H20 : aa(1) = &H10 : aa(2) = cData(15) : aa(3) = cData(16) : aa(4) = cData(17) : aa(5) = cData(18) : aa(6) = cData(19) : aa(7) = cData(20)

                            ReceiveRefresh(aa)
                        End If
                    Case &HD1
                        If cData.Length > 3 Then
                            ReDim bb(3)
                            bb(0) = &H20 : bb(1) = &H20 : bb(2) = cData(3)

                            ReceiveRefresh(bb)
                        End If
                    Case &HE1
                        If cData.Length > 4 Then
                            ReDim cc(4)
                            cc(0) = &H20 : cc(1) = &H30 : cc(2) = cData(3) : cc(3) = cData(4)

                            ReceiveRefresh(cc)
                        End If
                    ' These fixed answers carry FF instead of data; for 20 40, sortFuctionResult
                    ' turns "2040FF00" into "20400".
                    Case &HF1
                        ReDim dd(3)
                        dd(0) = &H20 : dd(1) = &H40 : dd(2) = &HFF

                        ReceiveRefresh(dd)
                    Case &H51
                        ReDim ee(3)
                        ee(0) = &H30 : ee(1) = &H10 : ee(2) = &HFF

                        ReceiveRefresh(ee)
                    Case &H61
                        ReDim ff(3)
                        ff(0) = &H30 : ff(1) = &H20 : ff(2) = &HFF

                        ReceiveRefresh(ff)
                    Case &H11
                        ReDim gg(3)
                        gg(0) = &H30 : gg(1) = &H30 : gg(2) = &HFF

                        ReceiveRefresh(gg)
                    Case &H21
                        ReDim hh(3)
                        hh(0) = &H30 : hh(1) = &H40 : hh(2) = &HFF

                        ReceiveRefresh(hh)
                    Case &H21
                        ReDim ii(3)
                        ii(0) = &H30 : ii(1) = &H40 : ii(2) = &HFF

                        ReceiveRefresh(ii)
                    Case &H21
                        ReDim jj(3)
                        jj(0) = &H30 : jj(1) = &H40 : jj(2) = &HFF

                        ReceiveRefresh(jj)
                    Case &H91
                        ReDim kk(3)
                        kk(0) = &H30 : kk(1) = &H50 : kk(2) = &HFF

                        ReceiveRefresh(kk)
                    Case &H1
                        ReDim ll(3)
                        ll(0) = &H30 : ll(1) = &H60 : ll(2) = &HFF

                        ReceiveRefresh(ll)
                    ' Builds 40 10 from bytes 3 to 6, then bytes 8, 9 and 10, skipping byte 7.
                    ' sortFuctionResult reads bytes 8 and 9 as a 16-bit value and byte 10 as one
                    ' input digit.
                    Case &H32
                        If cData.Length > 10 Then
                            ReDim mm(9)
                            mm(0) = &H40 : mm(1) = &H10 : mm(2) = cData(3) : mm(3) = cData(4) : mm(4) = cData(5) : mm(5) = cData(6) : mm(6) = cData(8) : mm(7) = cData(9) : mm(8) = cData(10)

                            ReceiveRefresh(mm)
                        End If
                    Case &H36
                        If cData.Length > 6 Then
                            ReDim nn(6)
                            nn(0) = &H40 : nn(1) = &H20 : nn(2) = cData(3) : nn(3) = cData(4) : nn(4) = cData(5) : nn(5) = cData(6)

                            ReceiveRefresh(nn)
                        End If
                    ' Builds 40 30 from bytes 3 to 6, bytes 8 and 9, then bytes 11 to 18, skipping
                    ' bytes 7 and 10; the last eight are read as a digit string that ends at FA.
                    Case &H31
                        If cData.Length > 18 Then
                            ReDim oo(16)
                            oo(0) = &H40 : oo(1) = &H30 : oo(2) = cData(3) : oo(3) = cData(4) : oo(4) = cData(5) : oo(5) = cData(6) : oo(6) = cData(8) : oo(7) = cData(9) : oo(8) = cData(11) : oo(9) = cData(12) : oo(10) = cData(13) : oo(11) = cData(14) : oo(12) = cData(15) : oo(13) = cData(16) : oo(14) = cData(17) : oo(15) = cData(18)

                            ReceiveRefresh(oo)
                        End If
                End Select
            ' Frames starting with 17 map commands 52, 62, 12, 22, 92 and 02 to the same 30 xx
            ' categories that the 102 branch fills with FF. Here they carry payload bytes 3 to 6
            ' instead.
            Case &H11
                If cData.Length > 6 Then
                Select Case cData(2)
                    Case &H52
                        ReDim pp(6)
                        pp(0) = &H30 : pp(1) = &H10 : pp(2) = cData(3) : pp(3) = cData(4) : pp(4) = cData(5) : pp(5) = cData(6)

                        ReceiveRefresh(pp)
                    Case &H62
                        ReDim qq(6)
                        qq(0) = &H30 : qq(1) = &H20 : qq(2) = cData(3) : qq(3) = cData(4) : qq(4) = cData(5) : qq(5) = cData(6)

                        ReceiveRefresh(qq)
                    Case &H12
                        ReDim aa(6)
                        aa(0) = &H30 : aa(1) = &H30 : aa(2) = cData(3) : aa(3) = cData(4) : aa(4) = cData(5) : aa(5) = cData(6)

                        ReceiveRefresh(aa)
                    Case &H22
                        ReDim bb(6)
                        bb(0) = &H30 : bb(1) = &H40 : bb(2) = cData(3) : bb(3) = cData(4) : bb(4) = cData(5) : bb(5) = cData(6)

                        ReceiveRefresh(bb)
                    Case &H92
                        ReDim cc(6)
                        cc(0) = &H30 : cc(1) = &H50 : cc(2) = cData(3) : cc(3) = cData(4) : cc(4) = cData(5) : cc(5) = cData(6)

                        ReceiveRefresh(cc)
                    Case &H2
                        ReDim dd(6)
                        dd(0) = &H30 : dd(1) = &H60 : dd(2) = cData(3) : dd(3) = cData(4) : dd(4) = cData(5) : dd(5) = cData(6)

                        ReceiveRefresh(dd)
                End Select
                End If
        End Select

    End Sub
    ''' <summary>
    ''' Removes the spaces and chooses a rewrite by the first four hex digits, which are the two
    ''' category bytes; text with any other prefix is returned without spaces. The input must hold
    ''' at least two bytes, and the 4010 and 4030 cases need the full lengths that CmdResultFilter
    ''' builds.
    ''' </summary>
    Private Function sortFuctionResult(ByVal text As String) As String
        Dim result As String
        text = text.Replace(" ", "")
        result = text

        Select Case text.Substring(0, 4)
            Case "4010"
                'retrieve input and use Trasnslate
                Dim presuffix As String
                Dim hi As Byte
                Dim lo As Byte
                Dim AD As Int32
                Dim Volt As String
                Dim Inputs As String
                Dim curInput As Byte
                Dim strInput As String

                ' The first twelve characters are the category pair plus the four bytes taken from
                ' frame bytes 3 to 6.
                presuffix = text.Substring(0, 12)
                hi = CByte("&H" & text.Substring(12, 2))
                lo = CByte("&H" & text.Substring(14, 2))
                ' Reads a big-endian 16-bit value, scales it by 0.0029296 and shows it with two
                ' decimals; hi 03 and lo E8 give 1000, shown as "2.93". The result is the prefix,
                ' the translated input digit, "V" and that number.
                AD = hi * 256 + lo
                Volt = String.Format("{0:f2}", AD * 0.0029296)
                strInput = text.Substring(16, 2)
                curInput = CByte("&H" & strInput)
                Inputs = translateInput(curInput)

                result = presuffix & Inputs & "V" & Volt

            Case "4030"
                '40304242424242424245345534653401
                Dim strInputs As String
                Dim presuffix As String
                Dim hi As Byte
                Dim lo As Byte
                Dim AD As Int32
                Dim Volt As String
                Dim arry() As Byte

                strInputs = ""
                presuffix = text.Substring(0, 12)
                hi = CByte("&H" & text.Substring(12, 2))
                lo = CByte("&H" & text.Substring(14, 2))
                AD = hi * 256 + lo
                Volt = String.Format("{0:f2}", AD * 0.0029296)

                ' Frame bytes 11 to 18 sit at text positions 16 to 31 and are translated into
                ' characters.
                ReDim arry(7)
                arry(0) = CByte("&H" & text.Substring(16, 2))
                arry(1) = CByte("&H" & text.Substring(18, 2))
                arry(2) = CByte("&H" & text.Substring(20, 2))
                arry(3) = CByte("&H" & text.Substring(22, 2))
                arry(4) = CByte("&H" & text.Substring(24, 2))
                arry(5) = CByte("&H" & text.Substring(26, 2))
                arry(6) = CByte("&H" & text.Substring(28, 2))
                arry(7) = CByte("&H" & text.Substring(30, 2))

                strInputs = translateInputArray(arry)

                result = presuffix & strInputs & "V" & Volt

            ' Appends Y for FF or N for 00 to the twelve-character prefix and stores the flag that
            ' isActive reports. Any other value leaves the flag unchanged and returns the prefix
            ' alone.
            Case "2010"
                'return active or not
                Dim tmpStr As String
                tmpStr = text.Substring(0, 12)
                If text.Substring(12, 2) = "FF" Then
                    tmpStr &= "Y"
                    isHostActive = True
                ElseIf text.Substring(12, 2) = "00" Then
                    tmpStr &= "N"
                    isHostActive = False
                End If
                result = tmpStr
            ' Text positions 4 and 5 hold the first byte after the category; FF adds "0", and any
            ' other value returns only "2040".
            Case "2040"
                'return active or not
                Dim tmpStr As String
                tmpStr = text.Substring(0, 4)
                If text.Substring(4, 2) = "FF" Then
                    tmpStr &= "0"
                End If
                result = tmpStr
        End Select

        Return result
    End Function
    ''' <summary>
    ''' Maps 0 to 9 to their digits, 0A to a dot and 0B to a minus sign; any other value gives an
    ''' empty string.
    ''' </summary>
    Private Function translateInput(ByVal inValue As Byte) As String
        Dim outValue As String
        outValue = ""
        Select Case inValue
            Case &H0
                outValue = "0"
            Case &H1
                outValue = "1"
            Case &H2
                outValue = "2"
            Case &H3
                outValue = "3"
            Case &H4
                outValue = "4"
            Case &H5
                outValue = "5"
            Case &H6
                outValue = "6"
            Case &H7
                outValue = "7"
            Case &H8
                outValue = "8"
            Case &H9
                outValue = "9"
            Case &HA
                outValue = "."
            Case &HB
                outValue = "-"
        End Select
        Return outValue
    End Function
    ''' <summary>
    ''' Applies the same mapping byte by byte and stops at the first FA, returning what was built so
    ''' far. For example, 01 02 0A 05 FA gives "12.5", and the remaining bytes are ignored. Unmapped
    ''' values add nothing.
    ''' </summary>
    Private Function translateInputArray(ByVal inData() As Byte) As String
        Dim outValue As String
        Dim tmp As String
        Dim data As Byte
        tmp = ""
        For Each data In inData
            outValue = ""
            Select Case data
                Case &H0
                    outValue = "0"
                Case &H1
                    outValue = "1"
                Case &H2
                    outValue = "2"
                Case &H3
                    outValue = "3"
                Case &H4
                    outValue = "4"
                Case &H5
                    outValue = "5"
                Case &H6
                    outValue = "6"
                Case &H7
                    outValue = "7"
                Case &H8
                    outValue = "8"
                Case &H9
                    outValue = "9"
                Case &HA
                    outValue = "."
                Case &HB
                    outValue = "-"
                Case &HFA
                    Return tmp
            End Select
            tmp &= outValue

        Next
        Return tmp
    End Function

End Class
