' Example host: does the scoreboard feed program's part. It reads the console on a serial port,
' passes every byte to clsConsole and prints what its events deliver.
Module Program
    Function Main(args As String()) As Integer
        If args.Length < 1 Then
            Console.WriteLine("usage: dotnet run --project example -- PORT")
            Return 1
        End If
        Dim scoreboard As New clsConsole
        AddHandler scoreboard.DataReady, Sub(fields)
                                              For i As Integer = 0 To fields.Length - 1
                                                  Console.WriteLine(scoreboard.AvailableDataFields(i) & " = " & fields(i))
                                              Next
                                          End Sub
        AddHandler scoreboard.DataEvent, Sub(name) Console.WriteLine("Event: " & name)
        Console.WriteLine(scoreboard.ConsoleDescription)
        Console.WriteLine(String.Join(" ", scoreboard.AvailableDataEvents))

        Using port As New SerialPort(args(0), scoreboard.SerialBaudRate, clsConsole.SerialPortInfo._Parity, clsConsole.SerialPortInfo._DataBits, clsConsole.SerialPortInfo._StopBit)
            port.Handshake = clsConsole.SerialPortInfo._FlowCntrl
            port.Open()
            scoreboard.Initialized = True
            Try
                Do
                    scoreboard.PassByte(CByte(port.ReadByte()))
                Loop
            Catch ex As InvalidOperationException   'the port closed
            End Try
        End Using
        Return 0
    End Function
End Module
