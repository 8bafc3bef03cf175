' The test process is the server; the control-program stand-in runs as a child process.
Public Class RemotelbTests
    Implements IDisposable

    Private ReadOnly rl As New Remotelb
    Private ReadOnly lines As New List(Of String), events As New List(Of String), children As New List(Of Process)
    Private ReadOnly port As String, exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ControlProgram.exe")

    Public Sub New()
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        ' Port 0 makes the system pick a free loopback port; the listener is stopped again so the
        ' server under test can bind it.
        port = CType(listener.LocalEndpoint, Net.IPEndPoint).Port.ToString()
        listener.Stop()
        AddHandler rl.OnServerProcess, Sub(line) lines.Add(line)
        AddHandler rl.OnWriteLineToLogWindow, Sub(line) events.Add("log " & line)
        AddHandler rl.OnClientConnect, Sub() events.Add("connect")
        AddHandler rl.onClientDisconnect, Sub() events.Add("disconnect")
    End Sub

    Private Function StartStandIn(Optional options As String = "") As Process
        children.Add(Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" {1} {2}", exe, port, options)) With {.UseShellExecute = False}))
        Return children.Last()
    End Function

    ' A single-client server with the stand-in connected to it.
    Private Function Connect(Optional options As String = "", Optional device As Boolean = False) As Process
        rl.CreateServerAndMakeListenToClients(port)
        Connect = StartStandIn(options)
        ' The test fails if no client connects within the 15 s limit of Until.
        Assert.True(Until(AddressOf ServerHasConnectedClient))
        If device Then SEND_CMD_SelectDevice("Microchip", "24C02") : Expect("selectdeviceresult:good")
    End Function

    Private Shared Function Until(condition As Func(Of Boolean)) As Boolean
        Dim watch = Stopwatch.StartNew()
        ' Until only polls the condition every 10 ms and pumps nothing itself, so a condition that
        ' needs events pumps them itself, as Expect does.
        Do Until condition()
            If watch.ElapsedMilliseconds > 15000 Then Return False
            Thread.Sleep(10)
        Loop
        Return True
    End Function

    ' Pumps the events until a line with the keyword of expected comes, and checks it.
    Private Sub Expect(expected As String, Optional whole As Boolean = True)
        ' The key is the text up to and including the first colon, or all of expected:
        ' "opresult:oprGood" waits for any line starting "opresult:". The first matching line is
        ' taken out of lines, so lines with other keywords stay queued for later calls, and only
        ' the order within one keyword is checked. Remove of Nothing gives False, which keeps the
        ' wait going; after a timeout line stays Nothing and the assertion fails.
        Dim key = If(expected.Contains(":"), expected.Substring(0, expected.IndexOf(":"c) + 1), expected), line As String = Nothing
        Until(Function()
                  ClientServerProcessMessages()
                  line = lines.FirstOrDefault(Function(l) l.StartsWith(key))
                  Return lines.Remove(line)
              End Function)
        If whole Then Assert.Equal(expected, line) Else Assert.StartsWith(expected, line)
    End Sub

    Private Shared Function Poll(fifo As Func(Of String)) As String
        Dim line As String = Nothing
        ' Returns Nothing if the reader gives no line within 15 s; no messages are pumped here.
        Until(Function()
                  line = fifo()
                  Return line IsNot Nothing
              End Function)
        Return line
    End Function

    Private Sub Run(operation As Action, result As String)
        operation()
        Expect("opresult:" & result)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        MakeClientServertCloseConnectionAndFree()
        ' The key is reset so a key set by the multiprogramming test does not carry into the next
        ' test.
        SetMultiprogRCValidationKey("")
        For Each child In children
            If Not child.WaitForExit(3000) Then child.Kill()
        Next
    End Sub

    <Fact>
    Public Sub SingleClientServerWithEvents()
        ' With log events off, only the connect event is recorded; once they are turned on before
        ' the close, the disconnect adds a log note ahead of the disconnect event.
        EnableWriteEventsToLog(False)
        Connect()
        Assert.Equal({"connect"}, events)
        Assert.True(ClientServerObjectExists())
        Assert.False(ClientConnectionIsClosed())
        Assert.Equal(port, rl.GetCurrentPort())
        Assert.Equal(Net.IPAddress.Loopback.ToString(), rl.GetCurrentAddr())
        SEND_CMD_BringToFront()
        Expect("logline:main form brought to front")
        EnableWriteEventsToLog(True)
        SEND_CMD_CloseApp()
        Assert.True(Until(AddressOf ClientConnectionIsClosed))
        Assert.Equal({"connect", "log site 0 disconnected", "disconnect"}, events)
        MakeClientServertCloseConnectionAndFree()
        Assert.False(ClientServerObjectExists())
    End Sub

    <Fact>
    Public Sub WindowAndApplicationControl()
        Dim standIn = Connect()
        SEND_CMD_ShowMainForm()
        SEND_CMD_HideMainForm()
        SEND_CMD_RefreshTrayIcon_CINDEX(0)
        Expect("logline:main form shown")
        Expect("logline:main form hidden")
        Expect("logline:tray icon refreshed")
        SEND_CMD_CloseApp()
        Assert.True(standIn.WaitForExit(10000))
    End Sub

    <Fact>
    Public Sub DeviceOperations()
        Dim back(0) As Byte
        Connect(device:=True)
        ' The memory of a freshly selected device is all FF, so the blank check passes.
        Run(AddressOf SEND_CMD_BlankCheckDevice, "oprGood")
        ' Address 0 of the buffer becomes 00; programming copies the buffer to memory after four
        ' steps of 25, and the first step is reported as progress:25.
        SEND_CMD_WBUFFER(0, {CByte(0)}, 1, 5000)
        SEND_CMD_ProgramDevice()
        Expect("progress:25")
        Expect("opresult:oprGood")
        SEND_CMD_GetProgStatus()
        Expect("optype:programdevice opbusy:0 progress:100 opresult:oprGood")
        Run(AddressOf SEND_CMD_VerifyDevice, "oprGood")
        ' Memory now starts with 00, so the blank check fails; erasing restores FF, so verifying
        ' against the buffer's 00 fails; reading copies memory to the buffer, so address 0 reads
        ' back FF, and repeating runs the read again.
        Run(AddressOf SEND_CMD_BlankCheckDevice, "oprFail")
        Run(AddressOf SEND_CMD_EraseDevice, "oprGood")
        Run(AddressOf SEND_CMD_VerifyDevice, "oprFail")
        Run(AddressOf SEND_CMD_ReadDevice, "oprGood")
        Assert.Equal(0, SEND_CMD_RBUFFER(0, back, 1, 5000))
        Assert.Equal(&HFF, back(0))
        Run(AddressOf SEND_CMD_RepeatLastDevOperation, "oprGood")
        SEND_CMD_GetProgStatus()
        Expect("optype:readdevice", False)
    End Sub

    <Fact>
    Public Sub BusyOperationRefusesAnotherAndStops()
        Connect(device:=True)
        SEND_CMD_ProgramDevice()
        SEND_CMD_ReadDevice()
        SEND_CMD_Quest_is_Client_Ready()
        SEND_CMD_GetProgStatus()
        SEND_CMD_Stop()
        Expect("programisbusy")
        Expect("clienprogramisreadyanswer:isnotready")
        Expect("optype:programdevice opbusy:1", False)
        Expect("opresult:oprFail")
    End Sub

    <Fact>
    Public Sub OperationsFailWithoutDeviceOrProgrammer()
        Connect()
        ' No device is selected yet, so programming fails at once.
        Run(AddressOf SEND_CMD_ProgramDevice, "oprFail")
        SEND_CMD_CloseApp()
        Assert.True(Until(AddressOf ClientConnectionIsClosed))
        StartStandIn("noprogrammer")
        Assert.True(Until(AddressOf ServerHasConnectedClient))
        ' Pin count 8 selects the 24C02; with noprogrammer, any operation ends as oprHWError and
        ' the search answer names no programmer.
        SEND_CMD_EPROMFLASH_AutoSelect("8")
        Expect("autoseldeviceresult:good")
        Run(AddressOf SEND_CMD_ProgramDevice, "oprHWError")
        Assert.False(GetProgrammerConnectedStatus())
        SEND_CMD_REFIND_PGM()
        Expect("searchusb:")
        Expect("programmerreadystatus:notfound")
    End Sub

    <Fact>
    Public Sub DeviceSelection()
        Connect()
        SEND_CMD_SelectDevice("Atmel", "AT29C512")
        Expect("selectdeviceresult:good")
        Expect("curdevice:AT29C512####Atmel")
        ' Selection by pin count: 28 picks the 27C256, 8 picks the 24C02, and 99 matches no row,
        ' which gives error.
        SEND_CMD_EPROMFLASH_AutoSelect("28")
        Expect("autoseldeviceresult:good")
        Expect("curdevice:27C256####AMD")
        SEND_CMD_EPROMFLASH_AutoSelec("8")
        Expect("autoseldeviceresult:good")
        Expect("curdevice:24C02####Microchip")
        SEND_CMD_SelectDevice("Atmel", "NoSuchDevice")
        Expect("selectdeviceresult:error")
        SEND_CMD_EPROMFLASH_AutoSelect("99")
        Expect("autoseldeviceresult:error")
    End Sub

    <Fact>
    Public Sub Files()
        ' A 256-byte file holding 00 to FF, which fills the 24C02 buffer exactly.
        Dim name = Path.GetTempFileName(), data = Enumerable.Range(0, 256).Select(Function(i) CByte(i)).ToArray()
        File.WriteAllBytes(name, data)
        Connect(device:=True)
        SEND_CMD_LoadFile(name)
        Expect("loadresult:frgood")
        For Each format As Fileformat In [Enum].GetValues(GetType(Fileformat))
            Assert.Equal(0, rl.SaveFile(name & format.ToString(), format, 5000))
        Next
        Assert.Equal(data, File.ReadAllBytes(name & "binary"))
        ' The first record holds 16 bytes at address 0. Intel sums 16 + 0 + 0 + (0+1+...+15 = 120)
        ' = 136 = 88h and writes its two's complement 78h. Motorola counts 16 + 3 = 19 = 13h, sums
        ' 19 + 120 = 139 = 8Bh and writes its one's complement 74h.
        Assert.Equal(":10000000000102030405060708090A0B0C0D0E0F78", File.ReadLines(name & "intelHex").First())
        Assert.Equal("S1130000000102030405060708090A0B0C0D0E0F74", File.ReadLines(name & "motorola").First())
        Assert.StartsWith("00 01 02 ", File.ReadAllText(name & "asciiSpace"))
        ' A path under a file cannot be written, and the call is expected to return 1.
        Assert.Equal(1, rl.SaveFile(Path.Combine(name, "x.bin"), Fileformat.binary, 5000))
        SEND_CMD_LoadProject(name & ".missing")
        Expect("loadresult:frerror")
        For Each rewrite In {True, False}
            SEND_CMD_SAVE_LOGWIN_TO_FILE_CINDEX(0, name & ".log", rewrite)
            Expect("savelogtofileresult:ok")
        Next
        ' The first save rewrites the log and the second appends the same sent lines, so the
        ' single loadresult:frgood line appears twice.
        Assert.Equal(2, File.ReadLines(name & ".log").Count(Function(l) l = "loadresult:frgood"))
    End Sub

    <Fact>
    Public Sub Queries()
        Connect("credits=7")
        SEND_CMD_Quest_is_Client_Ready()
        Expect("clienprogramisreadyanswer:isready")
        Assert.True(GetProgrammerConnectedStatus())
        SEND_CMD_GetProgrammerSiteNameAndSN_CINDEX(0)
        ' Site 0 gives serial number 1000 + 0, written with six digits.
        Expect("prognameandsnres:Programmer site 0, SN 001000")
        Assert.Equal(Reflection.AssemblyName.GetAssemblyName(exe).Version.ToString(), rl.SEND_CMD_GET_PG4UW_VERSION(5000))
        Assert.Equal(7, SEND_CMD_CreditBox_GetTotalAvailableCredits())
        SEND_CMD_REFIND_PGM()
        Expect("searchusb:Programmer site 0, SN 001000")
        Expect("programmerreadystatus:ready")
    End Sub

    <Fact>
    Public Sub CommandLineParameters()
        Dim name = Path.GetTempFileName()
        Connect(device:=True)
        ' Each word starting with a slash is handled as a command of its own. The temporary file
        ' is empty, so loading it succeeds, and the program result comes after the command-line
        ' result because programming takes several steps.
        SEND_CMD_PROCESS_CMDLINE("/loadfile:" & name & " /programdevice")
        Expect("loadresult:frgood")
        Expect("cmdlineparamsresult:good")
        Expect("opresult:oprGood")
        SEND_CMD_PROCESS_CMDLINE("/showmainform /nosuchcommand")
        Expect("cmdlineparamsresult:error")
    End Sub

    <Fact>
    Public Sub BufferAccess()
        Dim data As Byte() = {&HDE, &HAD, &HBE, &HEF}, back(3) As Byte
        Connect(device:=True)
        ' Address 252 with 4 bytes ends exactly at the 256-byte limit, so the write is good (0).
        Assert.Equal(0, SEND_CMD_WBUFFER(252, data, 4, 5000))
        Assert.Equal(0, SEND_CMD_RBUFFER_CINDEX(0, 252, back, 4, 5000))
        Assert.Equal(data, back)
        Assert.Equal(0, SEND_CMD_WBUFFER_EX_CINDEX(0, 1, 0, data, 2, 5000))
        Assert.Equal(0, SEND_CMD_RBUFFER_EX(0, 0, back, 4, 5000))
        Assert.Equal({255, 255, 255, 255}, back.Select(Function(b) CInt(b)))
        Assert.Equal(0, SEND_CMD_RBUFFER_EX(1, 0, back, 4, 5000))
        Assert.Equal({&HDE, &HAD, 0, 0}, back.Select(Function(b) CInt(b)))
        ' Address 256 lies past the buffer, which gives 1; 254 plus 4 bytes runs past its end,
        ' which gives 2.
        Assert.Equal(1, SEND_CMD_RBUFFER(256, back, 1, 5000))
        Assert.Equal(2, SEND_CMD_WBUFFER_CINDEX(0, 254, data, 4, 5000))
    End Sub

    <Fact>
    Public Sub DeviceChecksum()
        Dim checksum As Integer
        Connect(device:=True)
        SEND_CMD_WBUFFER(0, {CByte(1), CByte(2)}, 2, 5000)
        Run(AddressOf SEND_CMD_ProgramDevice, "oprGood")
        ' 24C02: 256 bytes, 01 02 and then FF
        SEND_CMD_ChecksumMode(ChecksumMode.byte)
        ' Byte mode adds each byte. The result is both returned and stored in checksum.
        Assert.Equal(1 + 2 + 254 * &HFF, SEND_CMD_GetDev_Checksum(5000, checksum))
        Assert.Equal(1 + 2 + 254 * &HFF, checksum)
        SEND_CMD_ChecksumMode(ChecksumMode.LittleEndian)
        ' LittleEndian reads each pair with its first byte low: 01 + 02*256 = 201h, plus 127 pairs
        ' of FFFFh. BigEndian reads it high: 01*256 + 02 = 102h.
        Assert.Equal(&H201 + 127 * &HFFFF, SEND_CMD_GetDev_Checksum(5000, checksum))
        SEND_CMD_ChecksumMode(ChecksumMode.BigEndian)
        Assert.Equal(&H102 + 127 * &HFFFF, SEND_CMD_GetDev_Checksum(5000, checksum))
    End Sub

    <Fact>
    Public Sub SettingsAndSelfTests()
        Connect()
        SEND_CMD_AutoYES_Mode(1)
        SEND_CMD_SoundMode_CINDEX(0, SoundMode.PcSpeakerShort)
        Expect("logline:AutoYES mode 1")
        Expect("logline:sound mode PcSpeakerShort")
        ' Self tests need no selected device, so both finish as oprGood.
        Run(Sub() SEND_CMD_SelfTest_CINDEX(0), "oprGood")
        Run(Sub() SEND_CMD_SelfTestPlus_CINDEX(0), "oprGood")
    End Sub

    <Fact>
    Public Sub IspCablePrompt()
        Connect("isp", True)
        SEND_CMD_EraseDevice()
        Expect("msgboxconnectisp")
        Run(Sub() SEND_MSGBOX_CONNECT_ISP_ANSWER_TO_CLIENT(True), "oprGood")
        SEND_CMD_ProgramDevice()
        Expect("msgboxconnectisp")
        Run(Sub() SEND_MSGBOX_CONNECT_ISP_ANSWER_TO_CLIENT(False), "oprFail")
    End Sub

    <Fact>
    Public Sub MultiprogrammingServer()
        ' Sites 1 and 2 share the server's key k7 and are kept; site 3 has another key, so it is
        ' refused and its process exits.
        SetMultiprogRCValidationKey("k7")
        rl.CreateServerAndMakeListenToMultiClients(port)
        StartStandIn("site=1 key=k7")
        StartStandIn("site=2 key=k7")
        Dim intruder = StartStandIn("site=3 key=other")
        Assert.True(Until(Function() GetIfClientAppWithOrdNumExists(1) AndAlso GetIfClientAppWithOrdNumExists(2)))
        Assert.True(GetIfAnyClientAppIsConnectedToServer())
        Assert.True(intruder.WaitForExit(10000))
        Assert.False(GetIfClientAppWithOrdNumExists(3))
        SEND_CMD_GetProgrammerSiteNameAndSN_CINDEX(2)
        ' The answer for site 2 goes only into that site's FIFO, so site 1's FIFO is empty; site 3
        ' is not connected, so the credit query gives -1.
        Assert.Equal("prognameandsnres:Programmer site 2, SN 001002", Poll(Function() GetCommandStringFromFIFO_CINDEX(2)))
        Assert.Null(GetCommandStringFromFIFO_CINDEX(1))
        Assert.True(GetProgrammerConnectedStatus_CINDEX(1))
        Assert.Equal(-1, SEND_CMD_CreditBox_GetTotalAvailableCredits_CINDEX(3))
    End Sub

    <Fact>
    Public Sub PollingInsteadOfEvents()
        Connect()
        ' Without events, lines wait in the FIFO in the order sent, and Nothing means the FIFO is
        ' empty.
        Assert.Null(GetCommandStringFromFIFO())
        SEND_CMD_HideMainForm()
        SEND_CMD_ShowMainForm()
        Assert.Equal("logline:main form hidden", Poll(AddressOf GetCommandStringFromFIFO))
        Assert.Equal("logline:main form shown", Poll(AddressOf GetCommandStringFromFIFO))
        Assert.Null(GetCommandStringFromFIFO())
    End Sub

    <Fact>
    Public Sub ClientRole()
        ' The stand-in is a client: started before the server is there, it tries again until it connects.
        StartStandIn()
        Thread.Sleep(2000)
        rl.CreateServerAndMakeListenToClients(port)
        Assert.True(Until(AddressOf ServerHasConnectedClient))
        SEND_CMD_ShowMainForm()
        Expect("logline:main form shown")
        MakeClientServertCloseConnectionAndFree()
        events.Clear()
        ' This process as a client with no server: a failed try says why only when asked to.
        rl.CreateClientAndMakeConnectionToServer(port, "localhost")
        MakeClientConnectionToServer(False)
        Assert.False(ClientIsConnected())
        Assert.Empty(events)
        MakeClientConnectionToServer(True)
        Assert.StartsWith("log cannot connect to localhost:" & port, events.Single())
    End Sub

    <Fact>
    Public Sub CallsWithNoAnswerGiveMinusOneOrNothing()
        Dim buffer(0) As Byte, checksum As Integer
        rl.CreateServerAndMakeListenToClients(port)
        ' With no client, calls that wait for an answer give -1 or Nothing after the 100 ms
        ' timeout; with a client but a timeout of 0, they give the same.
        Assert.Equal(-1, SEND_CMD_RBUFFER(0, buffer, 1, 100))
        Assert.Equal(-1, SEND_CMD_GetDev_Checksum(100, checksum))
        Assert.Null(rl.SEND_CMD_GET_PG4UW_VERSION(100))
        StartStandIn()
        Assert.True(Until(AddressOf ServerHasConnectedClient))
        Assert.Equal(-1, SEND_CMD_RBUFFER(0, buffer, 1, 0))
        Assert.Null(rl.SEND_CMD_GET_PG4UW_VERSION(0))
    End Sub
End Class
