' Example: a remote-control application that drives one programming site (the control-program
' stand-in) through Remotelb and prints what comes back. Usage: Example [port]
Module Example
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below receive its events; lastLine keeps the
    ''' latest command line from OnLine, and the Pump conditions test it.
    ''' </summary>
    WithEvents rl As New Remotelb
    Dim lastLine As String = ""

    Sub Main(args As String())
        ' The first argument is the port when it is given, otherwise FreePort picks one; the child
        ' gets the same value as its own first argument.
        Dim port = If(args.Length > 0, args(0), FreePort())
        EnableWriteEventsToLog(True)
        rl.CreateServerAndMakeListenToClients(port)
        Console.WriteLine("server on port " & rl.GetCurrentPort())
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ControlProgram.exe")
        Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" {1}", exe, port)) With {.UseShellExecute = False})
        Pump(AddressOf ServerHasConnectedClient)

        SEND_CMD_SelectDevice("Microchip", "24C02")
        Pump(Function() lastLine.StartsWith(TCP_CMD_CUR_DEVICE))
        Console.WriteLine("write buffer: " & SEND_CMD_WBUFFER(0, New Byte() {&H12, &H34, &H56, &H78}, 4, 5000))
        For Each operation In New Action() {AddressOf SEND_CMD_ProgramDevice, AddressOf SEND_CMD_VerifyDevice}
            ' Cleared before each operation so the opresult line of the previous one cannot end
            ' the next wait at once.
            lastLine = ""
            operation()
            Pump(Function() lastLine.StartsWith(TCP_CMD_OPRESULT))
        Next
        Dim checksum As Integer
        SEND_CMD_GetDev_Checksum(5000, checksum)
        Console.WriteLine("device checksum: " & checksum)
        Console.WriteLine("version: " & rl.SEND_CMD_GET_PG4UW_VERSION(5000))
        SEND_CMD_CloseApp()
        Pump(AddressOf ClientConnectionIsClosed)
        MakeClientServertCloseConnectionAndFree()
    End Sub

    Function FreePort() As String
        ' Port 0 lets the system pick a free port, which is read back from the bound endpoint; the
        ' listener is then stopped so the server can bind that port.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port.ToString()
        listener.Stop()
    End Function

    ' Hands the library's events on until done says so.
    Sub Pump(done As Func(Of Boolean))
        Do
            ClientServerProcessMessages()
            ' The condition is checked right after each pass, so a line handled in that pass ends
            ' the wait; there is no timeout, so a condition that never holds loops forever.
            If done() Then Return
            Thread.Sleep(10)
        Loop
    End Sub

    Sub OnLine(cmdLine As String) Handles rl.OnServerProcess
        lastLine = cmdLine
        Console.WriteLine("line: " & cmdLine)
    End Sub

    Sub OnLog(line As String) Handles rl.OnWriteLineToLogWindow
        Console.WriteLine("log: " & line)
    End Sub

    Sub OnConnect() Handles rl.OnClientConnect
        Console.WriteLine("event: client connected")
    End Sub

    Sub OnDisconnect() Handles rl.onClientDisconnect
        Console.WriteLine("event: client disconnected")
    End Sub
End Module
