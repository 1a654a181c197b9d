''' <summary>
''' Does the library's caller's part: each line of standard input names a public method of
''' IRF09LibClass and its arguments, such as "openPort /tmp/ttyIRF" or "setHostChannel 0A".
''' </summary>
Module Example
    Private WithEvents device As New IRF09Lib.IRF09LibClass

    Sub Main()
        Dim words As String()
        Dim line As String = Console.ReadLine()
        Do Until line Is Nothing
            words = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If words.Length > 0 Then
                Try
                    Console.WriteLine(words(0) & ": " & CallByName(device, words(0), CallType.Method, words.Skip(1).ToArray()))
                Catch ex As Exception
                    Console.WriteLine(words(0) & ": " & ex.Message)
                End Try
                ' Lets the station's replies print before the next line.
                Thread.Sleep(300)
            End If
            line = Console.ReadLine()
        Loop
    End Sub

    Private Sub device_dataIOReceived(ByVal iodata As String) Handles device.dataIOReceived
        Console.WriteLine("dataIOReceived: " & iodata)
    End Sub
End Module
