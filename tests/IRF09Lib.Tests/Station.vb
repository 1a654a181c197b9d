''' <summary>
''' One socat pty pair per test: the library opens one end, and the test plays the base station on
''' the other end with a plain SerialPort. dataIOReceived texts are queued for NextEvent.
''' </summary>
Public Class Station
    Implements IDisposable

    Public ReadOnly Device As New IRF09LibClass
    Private ReadOnly Events As New BlockingCollection(Of String)
    Private ReadOnly Port As SerialPort
    Public ReadOnly OpenResult As String
    Public ReadOnly HostInfoQuery As String
    Public ReadOnly LibraryEnd As String
    Private ReadOnly socat As Process

    Public Sub New()
        Dim folder = Directory.CreateTempSubdirectory().FullName
        LibraryEnd = Path.Combine(folder, "irf")
        Dim stationEnd = Path.Combine(folder, "station")
        socat = Process.Start("socat", $"pty,raw,echo=0,link={LibraryEnd} pty,raw,echo=0,link={stationEnd}")
        Dim waited = Stopwatch.StartNew()
        Do Until File.Exists(LibraryEnd) AndAlso File.Exists(stationEnd)
            If waited.Elapsed.TotalSeconds > 10 Then Throw New TimeoutException("socat made no pty pair")
            Thread.Sleep(10)
        Loop
        Port = New SerialPort(stationEnd, 115200) With {.ReadTimeout = 3000}
        Port.Open()
        AddHandler Device.dataIOReceived, Sub(text) Events.Add(text)
        OpenResult = Device.openPort(LibraryEnd)
        ' openPort asks for host info at once; taking it here leaves the port clear for each test.
        HostInfoQuery = Receive(4)
    End Sub

    ''' <summary>Reads count bytes from the station's end, as the library formats them.</summary>
    Public Function Receive(count As Integer) As String
        Dim text = ""
        For i = 1 To count
            text &= String.Format("{0:X2} ", Port.ReadByte())
        Next
        Return text
    End Function

    ''' <summary>Sends hex bytes, followed by their XOR checksum when withChecksum is set.</summary>
    Public Sub Send(hex As String, Optional withChecksum As Boolean = True)
        Dim data = hex.Split(" "c).Select(Function(b) Convert.ToByte(b, 16)).ToList()
        If withChecksum Then data.Add(data.Aggregate(Function(a, b) a Xor b))
        Port.Write(data.ToArray(), 0, data.Count)
    End Sub

    Public Function NextEvent() As String
        Dim text As String = Nothing
        Assert.True(Events.TryTake(text, 3000), "no dataIOReceived")
        Return text
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Device.closePort()
        Port.Close()
        socat.Kill()
    End Sub
End Class
