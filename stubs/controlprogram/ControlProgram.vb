' Stand-in for the device programmer's control program (not the real one), with its programmer and
' device: a console client that connects through the library's own Remotelb client calls and answers
' each command from a small device table, a buffer and a device memory of its own.
' Usage: ControlProgram port [addr=HOST] [site=N] [key=KEY] [credits=N] [noprogrammer] [isp]
Module ControlProgram
    ' name, manufacturer, size in bytes, pins
    ReadOnly Devices As String(,) = {{"24C02", "Microchip", "256", "8"}, {"27C256", "AMD", "32768", "28"},
                                     {"AT29C512", "Atmel", "65536", "32"}}
    WithEvents rl As New Remotelb
    Dim site, credits, autoYes As Integer, programmer As Boolean = True, askIsp As Boolean
    Dim sound As SoundMode, checksumMode As ChecksumMode
    Dim device As String, buffer As Byte() = {}, memory As Byte() = {}, buffer2(255) As Byte
    Dim opType As String = "none", lastOp As String, opBusy, waitIsp As Boolean, progress As Integer
    Dim opResult As TOpResultForRemote = TOpResultForRemote.oprNone
    ReadOnly sent As New List(Of String)
    Dim wasConnected As Boolean

    Sub Main(args As String())
        Dim addr = "localhost", key = ""
        For Each a In args.Skip(1)
            Dim kv = a.Split("="c)
            Select Case kv(0)
                Case "addr" : addr = kv(1)
                Case "site" : site = CInt(kv(1))
                Case "key" : key = kv(1)
                Case "credits" : credits = CInt(kv(1))
                Case "noprogrammer" : programmer = False
                Case "isp" : askIsp = True
            End Select
        Next
        If key <> "" Then SetMultiprogRCValidationKey(key)
        EnableWriteEventsToLog(True)
        rl.CreateClientAndMakeConnectionToServer_CINDEX(site, args(0), addr)
        Do
            If Not ClientIsConnected() Then
                If wasConnected Then Exit Do ' closeapp, the server went away or refused this client
                MakeClientConnectionToServer(False)
            End If
            ClientServerProcessMessages()
            If opBusy AndAlso Not waitIsp Then Advance()
            Threading.Thread.Sleep(50)
        Loop
    End Sub

    ' The library notes each connection made; a refused one can be closed before the loop would see it.
    Sub OnLibraryNote(note As String) Handles rl.OnWriteLineToLogWindow
        If note.StartsWith("connected to") Then wasConnected = True
    End Sub

    Sub OnCommand(cmdLine As String) Handles rl.OnServerProcess
        If Not Handle(cmdLine) Then Log("unknown command " & cmdLine)
    End Sub

    Sub Send(line As String)
        sent.Add(line)
        SendLineToServer(line)
    End Sub

    Sub Log(text As String)
        Send(TCP_CMD_LOG_LINE & text)
    End Sub

    Function HexOf(bytes As IEnumerable(Of Byte)) As String
        Return String.Concat(bytes.Select(Function(b) b.ToString("X2")))
    End Function

    Function Attempt(action As Action) As Boolean
        Try
            action()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Handles one command line; False when the command is unknown.</summary>
    Function Handle(line As String) As Boolean
        Dim p = line.IndexOf(":"c)
        Dim cmd = If(p < 0, line, line.Substring(0, p + 1)), arg = line.Substring(p + 1)
        Dim parts = arg.Split({","c}, 2)
        Select Case cmd
            Case TCP_CMD_BRING_TO_FRONT : Log("main form brought to front")
            Case TCP_CMD_SHOWMAINFORM : Log("main form shown")
            Case TCP_CMD_HIDEMAINFORM : Log("main form hidden")
            Case "refreshtrayicon" : Log("tray icon refreshed")
            Case TCP_CMD_CLOSE_APP : MakeClientDisconnectionFromServer()
            Case TCP_CMD_BLANK_DEVICE, TCP_CMD_READ_DEVICE, TCP_CMD_VERIFY_DEVICE,
                 TCP_CMD_PROGRAM_DEVICE, TCP_CMD_ERASE_DEVICE, TCP_CMD_SELFTEST,
                 TCP_CMD_SELFTESTPLUS
                StartOp(cmd)
            Case "repeatlastoperation"
                If lastOp Is Nothing Then Finish(TOpResultForRemote.oprNone) Else StartOp(lastOp)
            Case TCP_CMD_STOP_OPERATION : If opBusy Then Finish(TOpResultForRemote.oprFail)
            Case TCP_CMD_GET_PRG_STATUS
                Send(String.Format("{0}:{1} {2}:{3} {4}:{5} {6}:{7}", TCP_KEYWORD_OPTYPE, opType,
                                   TCP_KEYWORD_OPBUSY, If(opBusy, 1, 0), TCP_KEYWORD_PROGRESS, progress,
                                   TCP_KEYWORD_OPRESULT, opResult))
            Case TCP_ISP_MSGBOX_CLOSED
                If waitIsp Then waitIsp = False : If arg <> "1" Then Finish(TOpResultForRemote.oprFail)
            Case TCP_CMD_SELECT_DEVICE
                SelectDevice(TCP_CMD_SELECT_DEVICE_RESULT, Function(i) arg = Devices(i, 0) & CUR_DEVICE_NAMEMANUFDELIM & Devices(i, 1))
            Case TCP_CMD_AUTSEL_EPRFLSH
                SelectDevice(TCP_CMD_AUTSEL_EPRFLSH_RESULT, Function(i) arg = Devices(i, 3))
            Case TCP_CMD_LOAD_FILE, TCP_CMD_LOAD_PROJECT
                Dim loaded = Attempt(Sub()
                                         Dim data = File.ReadAllBytes(arg)
                                         Array.Copy(data, buffer, Math.Min(data.Length, buffer.Length))
                                     End Sub)
                Send(TCP_CMD_LOAD_FILE_PRJ_RESULT & If(loaded, TCP_FILE_LOAD_GOOD, TCP_FILE_LOAD_ERROR))
            Case TCP_CMD_SAVE_FILE
                Dim saved = Attempt(Sub() SaveFile(parts(1), CType(CInt(parts(0)), Fileformat)))
                Send(TCP_CMD_SAVEFILE_RESULT & If(saved, TCP_KEYWORD_SAVEFILE_OK, TCP_KEYWORD_SAVEFILE_ERR))
            Case TCP_CMD_SAVELOGTOFILE
                Dim saved = Attempt(Sub()
                                        If parts(0) = "1" Then File.WriteAllLines(parts(1), sent) Else File.AppendAllLines(parts(1), sent)
                                    End Sub)
                Send(TCP_CMD_SAVELOGTOFILE_RESULT & If(saved, TCP_KEYWORD_SAVEFILE_OK, TCP_KEYWORD_SAVEFILE_ERR))
            Case TCP_CMD_RBUFFER, TCP_CMD_WBUFFER, TCP_CMD_RBUFFER_EX, TCP_CMD_WBUFFER_EX
                BufferAccess(cmd.StartsWith("w"), cmd.EndsWith("ex:"), arg.Split(","c))
            Case TCP_CMD_GETDEVCHECKSUM
                Dim sum As Long = 0
                For j = 0 To memory.Length - 1
                    ' words of two bytes: the low byte first (LittleEndian) or second (BigEndian)
                    Dim low = checksumMode = ChecksumMode.byte OrElse (j Mod 2 = 0) = (checksumMode = ChecksumMode.LittleEndian)
                    sum += If(low, memory(j), memory(j) * 256)
                Next
                Send(TCP_CMD_GETDEVCHECKSUM_RESULT & sum)
            Case "checksummode:"
                checksumMode = CType(CInt(arg), ChecksumMode)
                Log("checksum mode " & checksumMode.ToString())
            Case "autoyes:"
                autoYes = CInt(arg)
                Log("AutoYES mode " & autoYes)
            Case "soundmode:"
                sound = CType(CInt(arg), SoundMode)
                Log("sound mode " & sound.ToString())
            Case TCP_CMD_CLIENT_READY_QUEST
                Send(TCP_CMD_CLIENT_READY_ANSWER & ":" & If(opBusy, TCP_KEY_CLIENT_READY_NO, TCP_KEY_CLIENT_READY_YES))
            Case TCP_CMD_GET_PROGRAMMER_READY_STATUS : SendProgrammerStatus()
            Case TCP_CMD_REFIND_PGM
                Send(TCP_SEARCH_USB_RESULT & String.Join(SEARCH_USB_DELIMSTR, If(programmer, {ProgrammerName()}, {})))
                SendProgrammerStatus()
            Case TCP_CMD_GET_PROGRAMMER_NAME_AND_SN
                Send(TCP_CMD_GET_PROGRAMMER_NAME_AND_SN_RES & If(programmer, ProgrammerName(), ""))
            Case "getversion" : Send("version:" & Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString())
            Case "getcredits" : Send("credits:" & credits)
            Case TCP_CMD_PROCESS_CMDL
                Dim good = arg.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).All(Function(c) c.StartsWith("/") AndAlso Handle(c.Substring(1)))
                Send(TCP_CMD_PROCESS_CMDL_RESULT & If(good, TCP_CMD_PROCESS_CMDL_GOOD, TCP_CMD_PROCESS_CMDL_ERROR))
            Case Else : Return False
        End Select
        Return True
    End Function

    Function ProgrammerName() As String
        Return String.Format("Programmer site {0}, SN {1:D6}", site, 1000 + site)
    End Function

    Sub SendProgrammerStatus()
        Send(TCP_CMD_PROGRAMMER_READY_STATUS & If(programmer, TCP_KEY_PROGRAMMER_READY, TCP_KEY_PROGRAMMER_NOTFOUND))
    End Sub

    Function Erased(size As Integer) As Byte()
        Return Enumerable.Repeat(CByte(&HFF), size).ToArray()
    End Function

    Sub SelectDevice(result As String, match As Func(Of Integer, Boolean))
        For i = 0 To Devices.GetUpperBound(0)
            If match(i) Then
                device = Devices(i, 0) & CUR_DEVICE_NAMEMANUFDELIM & Devices(i, 1)
                buffer = Erased(CInt(Devices(i, 2)))
                memory = Erased(buffer.Length)
                Send(result & TCP_SELECT_DEVICE_GOOD)
                Send(TCP_CMD_CUR_DEVICE & device)
                Return
            End If
        Next
        Send(result & TCP_SELECT_DEVICE_ERROR)
    End Sub

    ' f: [buffer index,] address, size [, hex bytes]; buffer index 1 is the second, small buffer
    Sub BufferAccess(write As Boolean, ex As Boolean, f As String())
        Dim buf = If(ex AndAlso f(0) = "1", buffer2, buffer), i = If(ex, 1, 0)
        Dim addr = CInt(f(i)), size = CInt(f(i + 1)), data = ""
        Dim key = If(addr < 0 OrElse addr >= buf.Length, TCP_KEY_RWBUFFER_RES_OUT_OF_RANGE,
                     If(size < 0 OrElse addr + size > buf.Length, TCP_KEY_RWBUFFER_RES_SIZE_OUT_OF_RANGE, TCP_KEY_RWBUFFER_RES_GOOD))
        If key = TCP_KEY_RWBUFFER_RES_GOOD AndAlso write Then
            For j = 0 To size - 1
                buf(addr + j) = Convert.ToByte(f(i + 2).Substring(2 * j, 2), 16)
            Next
        ElseIf key = TCP_KEY_RWBUFFER_RES_GOOD Then
            data = "," & HexOf(buf.Skip(addr).Take(size))
        End If
        Send(If(write, TCP_CMD_WBUFFER_RESULT, TCP_CMD_RBUFFER_RESULT) & key & data)
    End Sub

    Sub SaveFile(name As String, format As Fileformat)
        Select Case format
            Case Fileformat.binary : File.WriteAllBytes(name, buffer)
            Case Fileformat.asciiSpace : File.WriteAllText(name, String.Join(" ", buffer.Select(Function(b) b.ToString("X2"))))
            Case Fileformat.intelHex, Fileformat.motorola
                Dim motorola = format = Fileformat.motorola, lines As New List(Of String)
                For a = 0 To buffer.Length - 1 Step 16
                    Dim data = buffer.Skip(a).Take(16).ToArray()
                    ' a Motorola S1 count also counts the address and the checksum
                    Dim count = data.Length + If(motorola, 3, 0)
                    Dim sum = count + (a >> 8) + (a And &HFF) + data.Sum(Function(b) CInt(b))
                    lines.Add(If(motorola, String.Format("S1{0:X2}{1:X4}{2}{3:X2}", count, a, HexOf(data), Not sum And &HFF),
                                           String.Format(":{0:X2}{1:X4}00{2}{3:X2}", count, a, HexOf(data), -sum And &HFF)))
                Next
                lines.Add(If(motorola, "S9030000FC", ":00000001FF"))
                File.WriteAllLines(name, lines)
            Case Else : Throw New ArgumentException("file format " & format)
        End Select
    End Sub

    Sub StartOp(op As String)
        If opBusy Then Send(TCP_CMD_PROG_IS_BUSY) : Return
        opType = op : lastOp = op : progress = 0
        If Not programmer Then
            Finish(TOpResultForRemote.oprHWError)
        ElseIf device Is Nothing AndAlso Not op.StartsWith(TCP_CMD_SELFTEST) Then
            Finish(TOpResultForRemote.oprFail)
        Else
            opBusy = True
            waitIsp = askIsp
            If askIsp Then Send(TCP_MSGBOX_CONNECT_ISP)
        End If
    End Sub

    ' One step of the running operation; the last one does its work on the device.
    Sub Advance()
        progress += 25
        Send(TCP_KEYWORD_PROGRESS & ":" & progress)
        If progress < 100 Then Return
        Dim good = True
        Select Case opType
            Case TCP_CMD_PROGRAM_DEVICE : memory = CType(buffer.Clone(), Byte())
            Case TCP_CMD_READ_DEVICE : buffer = CType(memory.Clone(), Byte())
            Case TCP_CMD_VERIFY_DEVICE : good = buffer.SequenceEqual(memory)
            Case TCP_CMD_ERASE_DEVICE : memory = Erased(memory.Length)
            Case TCP_CMD_BLANK_DEVICE : good = memory.All(Function(b) b = &HFF)
        End Select
        Finish(If(good, TOpResultForRemote.oprGood, TOpResultForRemote.oprFail))
    End Sub

    Sub Finish(result As TOpResultForRemote)
        opBusy = False
        waitIsp = False
        opResult = result
        sent.Add(TCP_CMD_OPRESULT & result.ToString())
        SendOperationResultToServer(result)
    End Sub
End Module
