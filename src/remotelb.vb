' Wraps a native library's exports so .NET code can drive a programming application over a network
' link, acting either as a server or as one or more indexed clients. It also declares the text
' commands, keywords and delimiters of that link. Most members are bare Declare statements. Those
' that take callbacks store delegates in instance fields, hand them to the library, and turn its
' calls back into .NET events. Functions that return text get an IntPtr from the library and
' convert it with Marshal.PtrToStringAnsi, so the memory behind it stays with the library. The
' server or client must be created through this class before callbacks can arrive.
Imports System.Runtime.InteropServices

Public Class Remotelb
    ''' <summary>
    ''' Callback shape for the library handing over one null-terminated ANSI string;
    ''' ServerProcessProc and writeLineToLogWindow convert the pointer to a String before anything
    ''' else sees it.
    ''' </summary>
    Private Delegate Sub TProcWithPChar(ByVal strPtr As IntPtr)
    ''' <summary>
    ''' Callback shape with no data, used only to signal connect and disconnect on the server side.
    ''' </summary>
    Private Delegate Sub TProc()

    ''' <summary>
    ''' Values are the FILEFORMAT_ constants, because SaveFile passes the number through
    ''' unchanged.
    ''' </summary>
    Public Enum Fileformat
        ''' <summary>
        ''' Numbering starts at 1, so Fileformat 0 matches no named member.
        ''' </summary>
        binary = FILEFORMAT_BINARY
        intelHex = FILEFORMAT_INTELHEX
        motorola = FILEFORMAT_MOTOROLA
        asciiSpace = FILEFORMAT_ASCIISPACE
    End Enum

    ''' <summary>
    ''' Members take the implicit values 0, 1 and 2. SEND_CMD_ChecksumMode and its indexed form pass
    ''' the enum straight to the library, so reordering members changes the number sent.
    ''' </summary>
    Public Enum ChecksumMode
        [byte]
        LittleEndian
        BigEndian
    End Enum

    ''' <summary>
    ''' Implicit values 0 to 3 go to the library unchanged through SEND_CMD_SoundMode_CINDEX; for
    ''' example, NoSound is sent as 3.
    ''' </summary>
    Public Enum SoundMode
        Windows
        PcSpeakerLong
        PcSpeakerShort
        NoSound
    End Enum

    ''' <summary>
    ''' Byte-sized to match the Byte parameter of SendOperationResultToServer. The member names are
    ''' spelled the same as the TCP_KEYWORD_OPRESULT_* strings below.
    ''' </summary>
    Enum TOpResultForRemote As Byte
        oprGood = 0
        oprFail = 1
        oprHWError = 2
        oprNone = 3
    End Enum

    'tcp message should contain something different then possibly file name
    Public Const RemoteServerSemaphoreName As String = "~this_name_is_unique_for_remote_server_app_semaphore^"
    Public Const Pg4uwSemaphoreName As String = "Pg4uwControlProgramForProgrammers"

    Public Const Pg4uwUniqueMessageIDStr As String = "Pg4uwUniqueMessageIDstring_2002"

    ''' <summary>
    ''' A numeric message code, kept apart from the string commands that follow.
    ''' </summary>
    Public Const WIN_MSG_CMD_TRY_CONNECT As Short = 17


    ''' <summary>
    ''' Bare command words carry no argument. The constants further down that end in a colon are
    ''' prefixes, and the text after the colon is the argument or result.
    ''' </summary>
    Public Const TCP_CMD_BRING_TO_FRONT As String = "bringtofront"
    Public Const TCP_CMD_SHOWMAINFORM As String = "showmainform"
    Public Const TCP_CMD_HIDEMAINFORM As String = "hidemainform"
    Public Const TCP_CMD_BLANK_DEVICE As String = "blankcheck"
    Public Const TCP_CMD_READ_DEVICE As String = "readdevice"
    Public Const TCP_CMD_VERIFY_DEVICE As String = "verifydevice"
    Public Const TCP_CMD_PROGRAM_DEVICE As String = "programdevice"
    Public Const TCP_CMD_ERASE_DEVICE As String = "erasedevice"
    Public Const TCP_CMD_STOP_OPERATION As String = "stopoperation"
    Public Const TCP_CMD_CLOSE_APP As String = "closeapp"
    Public Const TCP_CMD_GET_PRG_STATUS As String = "getprogstatus"

    ''' <summary>
    ''' Device selection and EPROM/FLASH autoselect requests; their replies use the matching
    ''' ...RESULT prefixes further down.
    ''' </summary>
    Public Const TCP_CMD_SELECT_DEVICE As String = "selectdevice:"
    Public Const TCP_CMD_AUTSEL_EPRFLSH As String = "autoseldevice:"

    Public Const TCP_CMD_PROCESS_CMDL As String = "cmdlineparams:"

    Public Const TCP_CMD_REFIND_PGM As String = "refindpgm"
    Public Const TCP_CMD_SELFTEST As String = "selftest"
    Public Const TCP_CMD_SELFTESTPLUS As String = "selftestplus" 'ver. 1.7

    Public Const TCP_CMD_PROG_IS_BUSY As String = "programisbusy"

    Public Const TCP_CMD_CLIENT_READY_QUEST As String = "clienprogramisready"

    Public Const TCP_CMD_LOAD_FILE As String = "loadfile:"

    Public Const TCP_CMD_SAVE_FILE As String = "savefile:"
    Public Const TCP_CMD_LOAD_PROJECT As String = "loadproject:"


    Public Const TCP_CMD_GETDEVCHECKSUM As String = "getdevchecksum"

    Public Const TCP_CMD_SAVELOGTOFILE As String = "savelogtofile:"

    ''' <summary>
    ''' The plain and EX buffer commands differ by a buffer index, matching the buffindex parameter
    ''' of the _EX functions below.
    ''' </summary>
    Public Const TCP_CMD_RBUFFER As String = "readbuffer:"
    Public Const TCP_CMD_WBUFFER As String = "writebuffer:"
    Public Const TCP_CMD_RBUFFER_EX As String = "readbufferex:"
    Public Const TCP_CMD_WBUFFER_EX As String = "writebufferex:"

    ''' <summary>
    ''' Result prefixes for buffer reads and writes; the text after the colon is one of the
    ''' TCP_KEY_RWBUFFER_RES_* keys.
    ''' </summary>
    Public Const TCP_CMD_RBUFFER_RESULT As String = "readbufferresult:"
    Public Const TCP_CMD_WBUFFER_RESULT As String = "writebufferresult:"

    Public Const TCP_KEY_RWBUFFER_RES_GOOD As String = "good"
    Public Const TCP_KEY_RWBUFFER_RES_OUT_OF_RANGE As String = "outofrange"
    Public Const TCP_KEY_RWBUFFER_RES_SIZE_OUT_OF_RANGE As String = "sizeoutofrange"
    Public Const TCP_KEY_RWBUFFER_RES_ERR_PROTECTED As String = "protectedmodeact"

    Public Const TCP_CMD_SAVELOGTOFILE_RESULT As String = "savelogtofileresult:"

    ''' <summary>
    ''' Keywords for status replies, naming the operation type, busy state, progress and result.
    ''' </summary>
    Public Const TCP_KEYWORD_OPTYPE As String = "optype"

    Public Const TCP_KEYWORD_OPBUSY As String = "opbusy" 'e.g. one device operation is in progress
    Public Const TCP_KEYWORD_PROGRESS As String = "progress" 'progress name case sensitive !
    Public Const TCP_KEYWORD_OPRESULT As String = "opresult"


    Public Const TCP_CMD_LOG_LINE As String = "logline:"
    Public Const TCP_CMD_INFO_LINE As String = "infoline:"
    Public Const TCP_CMD_INFO_LINE_2nd As String = "infoline2nd:"

    Public Const TCP_CMD_CUR_DEVICE As String = "curdevice:"
    Public Const TCP_CMD_DEV_SERIAL_NUMBER As String = "devserialnumber:"
    Public Const TCP_CMD_DEV_MASTER_SMEM_SERIAL_NUMBER As String = "devmastersnum:"

    ''' <summary>
    ''' A save reply is this prefix followed by TCP_KEYWORD_SAVEFILE_OK or TCP_KEYWORD_SAVEFILE_ERR.
    ''' </summary>
    Public Const TCP_CMD_SAVEFILE_RESULT As String = "savefileresult:"
    Public Const TCP_KEYWORD_SAVEFILE_OK As String = "ok"
    Public Const TCP_KEYWORD_SAVEFILE_ERR As String = "err"

    ''' <summary>
    ''' Private so callers go through the Fileformat enum; these numbers are what SaveFile finally
    ''' hands to the library.
    ''' </summary>
    Private Const FILEFORMAT_BINARY As Short = 1
    Private Const FILEFORMAT_INTELHEX As Short = 2
    Private Const FILEFORMAT_MOTOROLA As Short = 3
    Private Const FILEFORMAT_ASCIISPACE As Short = 4

    ''' <summary>
    ''' The text after "opresult:" is one of the four names below, which mirror TOpResultForRemote.
    ''' </summary>
    Public Const TCP_CMD_OPRESULT As String = "opresult:"
    Public Const TCP_KEYWORD_OPRESULT_GOOD As String = "oprGood"
    Public Const TCP_KEYWORD_OPRESULT_FAIL As String = "oprFail"
    Public Const TCP_KEYWORD_OPRESULT_HWERR As String = "oprHWError"
    Public Const TCP_KEYWORD_OPRESULT_NONE As String = "oprNone"
    ''' <summary>
    ''' Separates the device name from the manufacturer in a current-device reply; it is the same
    ''' text as SEARCH_USB_DELIMSTR.
    ''' </summary>
    Public Const CUR_DEVICE_NAMEMANUFDELIM As String = "####" 'ver 1.7

    ''' <summary>
    ''' File and project loads share one result prefix, and the three fr... keywords give the
    ''' outcome.
    ''' </summary>
    Public Const TCP_CMD_LOAD_FILE_PRJ_RESULT As String = "loadresult:"

    Public Const TCP_FILE_LOAD_GOOD As String = "frgood" 'file result good
    Public Const TCP_FILE_LOAD_ERROR As String = "frerror" 'file result error
    Public Const TCP_FILE_LOAD_CANCELLED As String = "frcancelled" ': of file

    Public Const TCP_CMD_SELECT_DEVICE_RESULT As String = "selectdeviceresult:"
    ''' <summary>
    ''' "good" and "error" also appear under other prefixes, so a reply is identified by its prefix,
    ''' not by the keyword alone.
    ''' </summary>
    Public Const TCP_SELECT_DEVICE_GOOD As String = "good" 'result ok
    Public Const TCP_SELECT_DEVICE_ERROR As String = "error"

    Public Const TCP_CMD_AUTSEL_EPRFLSH_RESULT As String = "autoseldeviceresult:"

    ''' <summary>
    ''' Reply to TCP_CMD_CLIENT_READY_QUEST, carrying isready or isnotready.
    ''' </summary>
    Public Const TCP_CMD_CLIENT_READY_ANSWER As String = "clienprogramisreadyanswer"
    Public Const TCP_KEY_CLIENT_READY_YES As String = "isready"
    Public Const TCP_KEY_CLIENT_READY_NO As String = "isnotready"

    ''' <summary>
    ''' A request without a colon; its reply uses the colon-terminated programmerreadystatus prefix
    ''' with notfound or ready.
    ''' </summary>
    Public Const TCP_CMD_GET_PROGRAMMER_READY_STATUS As String = "getprogreadystatus"
    Public Const TCP_CMD_PROGRAMMER_READY_STATUS As String = "programmerreadystatus:"
    Public Const TCP_KEY_PROGRAMMER_NOTFOUND As String = "notfound"
    Public Const TCP_KEY_PROGRAMMER_READY As String = "ready"

    Public Const TCP_CMD_GET_PROGRAMMER_NAME_AND_SN As String = "getprognameandsn"
    Public Const TCP_CMD_GET_PROGRAMMER_NAME_AND_SN_RES As String = "prognameandsnres:"


    ''' <summary>
    ''' Outcome of a cmdlineparams request, reported as good or error.
    ''' </summary>
    Public Const TCP_CMD_PROCESS_CMDL_RESULT As String = "cmdlineparamsresult:"
    Public Const TCP_CMD_PROCESS_CMDL_GOOD As String = "good"
    Public Const TCP_CMD_PROCESS_CMDL_ERROR As String = "error"

    ''' <summary>
    ''' Three checksum reply prefixes: a plain result, a result of an explicit request, and a
    ''' special checksum.
    ''' </summary>
    Public Const TCP_CMD_GETDEVCHECKSUM_RESULT As String = "getdevchecksumresult:"
    Public Const TCP_CMD_GETDEVCHECKSUM_REQ_RESULT As String = "getdevchecksumreqresult:"
    Public Const TCP_CMD_GETDEVSPECIALCHECKSUM_RESULT As String = "getspecdevchecksumres:"

    Public Const TCP_SEARCH_USB_RESULT As String = "searchusb:"
    Public Const SEARCH_USB_DELIMSTR As String = "####"

    Public Const TCP_MSGBOX_CONNECT_ISP As String = "msgboxconnectisp" 'NO LATER THEN PG4UW Ver.1.23.4 REQUEST FROM SERVER FOR CONNECTING ISP CABEL
    Public Const TCP_ISP_MSGBOX_CLOSED As String = "msgispcntclosed:" 'NO LATER THEN PG4UW Ver.1.23.4 REPLY FROM CLIENT FOR MESSAGE_BOX CLOSING

    ''' <summary>
    ''' Prefix used when several clients are addressed by index, matching the index parameter of the
    ''' _CINDEX functions.
    ''' </summary>
    Public Const TCP_KEYWORD_CINDEX As String = "cindex:" 'new ver. 8 for multiprogramming remote control

    ''' <summary>
    ''' Marks line breaks inside one message so several log lines can travel as a single string.
    ''' </summary>
    Public Const LOG_LINES_DELIMITER As String = "\*/n\*/" 'for PG4UW Ver. 1.23.4 and newer


    'events
    Private ServerProcessProcDelegate As TProcWithPChar
    ''' <summary>
    ''' Raised from ServerProcessProc with text from the library. Nothing here moves the call to
    ''' another thread, so handlers run on the thread the library calls back on.
    ''' </summary>
    Public Event OnServerProcess(ByVal cmdLine As String)

    ''' <summary>
    ''' Holding the delegate in a field keeps it alive as long as this object. The library keeps
    ''' only a function pointer, so a collected delegate would leave that pointer dangling.
    ''' </summary>
    Private writeLineToLogWindowDelegate As TProcWithPChar
    Public Event OnWriteLineToLogWindow(ByVal line As String)

    ''' <summary>
    ''' Set only by CreateServerAndMakeListenToClients; the client paths leave it untouched.
    ''' </summary>
    Private onClientConnectProcDelegate As TProc
    Public Event OnClientConnect()

    Private onClientDisconnectProcDelegate As TProc
    ''' <summary>
    ''' Lower-case name, unlike the other events; handlers must use this exact spelling.
    ''' </summary>
    Public Event onClientDisconnect()



    'simple functions
    Declare Function GetProgrammerConnectedStatus Lib "remotelb.dll" Alias "SEND_CMD_GetProgrammerConnectedStatus" () As Boolean

    ''' <summary>
    ''' The Integer overload is the real export. The public overload below accepts the enum and
    ''' converts it.
    ''' </summary>
    Private Declare Function SaveFile Lib "remotelb.dll" Alias "SEND_CMD_SaveFile" (ByVal filename As String, _
                             ByVal fileformat As Integer, _
                             ByVal timeout As Integer) As Integer
    Public Function SaveFile(ByVal filename As String, _
                             ByVal fileformat As Fileformat, _
                             ByVal timeout As Integer) As Integer

        ' CInt makes overload resolution pick the Declare version rather than this function again.
        ' For example, Fileformat.intelHex goes out as 2.
        SaveFile = SaveFile(filename, CInt(fileformat), timeout)
    End Function

    ''' <summary>
    ''' Native entry taking four callbacks and a port string; the public wrapper below builds the
    ''' delegates.
    ''' </summary>
    Private Declare Sub CreateServerAndMakeListenToClients Lib "remotelb.dll" (ByVal vProcessProc As TProcWithPChar, _
                                                                               ByVal vWriteToLogProc As TProcWithPChar, _
                                                                               ByVal onClientConnectProc As TProc, _
                                                                               ByVal onClientdisconnectProc As TProc, _
                                                                               ByVal vPort As String)
    ''' <summary>
    ''' Creates all four delegates and stores each in its field before the native call, so none can
    ''' be collected while the library holds its pointer.
    ''' </summary>
    Public Sub CreateServerAndMakeListenToClients(ByVal vPort As String)
        ServerProcessProcDelegate = New TProcWithPChar(AddressOf ServerProcessProc)
        writeLineToLogWindowDelegate = New TProcWithPChar(AddressOf writeLineToLogWindow)
        onClientConnectProcDelegate = New TProc(AddressOf onClientConnectProc)
        onClientDisconnectProcDelegate = New TProc(AddressOf onClientDisconnectProc)

        CreateServerAndMakeListenToClients(ServerProcessProcDelegate, writeLineToLogWindowDelegate, _
                                           onClientConnectProcDelegate, onClientDisconnectProcDelegate, vPort)
    End Sub

    ''' <summary>
    ''' Client entry taking only the command and log callbacks; it has no connect or disconnect
    ''' callbacks.
    ''' </summary>
    Private Declare Sub CreateClientAndMakeConnectionToServer Lib "remotelb.dll" (ByVal vProcessProc As TProcWithPChar, _
                                                                              ByVal vWriteToLogProc As TProcWithPChar, _
                                                                              ByVal vPort As String, _
                                                                              ByVal vAddr As String)
    ''' <summary>
    ''' Only OnServerProcess and OnWriteLineToLogWindow can be raised through this path;
    ''' OnClientConnect and onClientDisconnect stay silent.
    ''' </summary>
    Public Sub CreateClientAndMakeConnectionToServer(ByVal vPort As String, ByVal vAddr As String)
        ServerProcessProcDelegate = New TProcWithPChar(AddressOf ServerProcessProc)
        writeLineToLogWindowDelegate = New TProcWithPChar(AddressOf writeLineToLogWindow)
        CreateClientAndMakeConnectionToServer(ServerProcessProcDelegate, writeLineToLogWindowDelegate, vPort, vAddr)
    End Sub

    Declare Sub MakeClientServertCloseConnectionAndFree Lib "remotelb.dll" ()
    Declare Sub MakeClientConnectionToServer Lib "remotelb.dll" (ByVal FailedErrDisplay As Boolean)
    Declare Sub MakeClientDisconnectionFromServer Lib "remotelb.dll" ()

    ''' <summary>
    ''' Pass a TOpResultForRemote value cast to Byte, for example 2 for oprHWError.
    ''' </summary>
    Declare Sub SendOperationResultToServer Lib "remotelb.dll" (ByVal op_result As Byte)
    Declare Sub SendLineToServer Lib "remotelb.dll" (ByVal line As String)

    Declare Function ClientServerObjectExists Lib "remotelb.dll" () As Boolean
    Declare Function ClientConnectionIsClosed Lib "remotelb.dll" () As Boolean
    Declare Function ServerHasConnectedClient Lib "remotelb.dll" () As Boolean





    Declare Sub EnableWriteEventsToLog Lib "remotelb.dll" (ByVal value As Boolean)

    ''' <summary>
    ''' Returns a pointer to an ANSI string owned by the library; it is read here and never freed.
    ''' </summary>
    Private Declare Function GetCurrentPortAsPtr Lib "remotelb.dll" Alias "GetCurrentPort" () As IntPtr
    Public Function GetCurrentPort() As String
        ' Marshal.PtrToStringAnsi returns Nothing for a zero pointer, so callers may get Nothing
        ' instead of an empty string.
        GetCurrentPort = Marshal.PtrToStringAnsi(GetCurrentPortAsPtr())
    End Function

    Private Declare Function GetCurrentAddrAsPtr Lib "remotelb.dll" Alias "GetCurrentAddr" () As IntPtr
    Public Function GetCurrentAddr() As String
        GetCurrentAddr = Marshal.PtrToStringAnsi(GetCurrentAddrAsPtr())
    End Function

    Declare Sub ClientServerProcessMessages Lib "remotelb.dll" ()

    'client commands
    Declare Sub SEND_CMD_BringToFront Lib "remotelb.dll" ()
    Declare Sub SEND_CMD_ShowMainForm Lib "remotelb.dll" ()
    Declare Sub SEND_CMD_HideMainForm Lib "remotelb.dll" ()
    Declare Sub SEND_CMD_CloseApp Lib "remotelb.dll" ()

    Declare Sub SEND_CMD_BlankCheckDevice Lib "remotelb.dll" ()
    Declare Sub SEND_CMD_ReadDevice Lib "remotelb.dll" ()
    Declare Sub SEND_CMD_VerifyDevice Lib "remotelb.dll" ()
    Declare Sub SEND_CMD_ProgramDevice Lib "remotelb.dll" ()
    Declare Sub SEND_CMD_EraseDevice Lib "remotelb.dll" ()

    ''' <summary>
    ''' Commands with no arguments; each Declare without an Alias binds to the export of the same
    ''' name.
    ''' </summary>
    Declare Sub SEND_CMD_RepeatLastDevOperation Lib "remotelb.dll" ()

    Declare Sub SEND_CMD_Stop Lib "remotelb.dll" ()

    Declare Sub SEND_CMD_SelectDevice Lib "remotelb.dll" (ByVal devmanuf As String, ByVal devname As String)
    Declare Sub SEND_CMD_EPROMFLASH_AutoSelec Lib "remotelb.dll" (ByVal pinsnumber As String)

    Declare Sub SEND_CMD_LoadProject Lib "remotelb.dll" (ByVal prjname As String)
    Declare Sub SEND_CMD_LoadFile Lib "remotelb.dll" (ByVal fname As String)


    'progress Status,buffer operation,..
    Declare Sub SEND_CMD_GetProgStatus Lib "remotelb.dll" ()
    Declare Sub SEND_CMD_Quest_is_Client_Ready Lib "remotelb.dll" ()
    Declare Sub SEND_CMD_PROCESS_CMDLINE Lib "remotelb.dll" (ByVal cmdparams As String)


    'ver. >=7.8.4 for buffer operation
    '(results will return through Messages)
    Declare Function SEND_CMD_WBUFFER Lib "remotelb.dll" (ByVal bufaddr As Integer, _
                    ByVal buffer() As Byte, ByVal bufsize As Integer, _
                    ByVal timeout As Integer) As Integer
    Declare Function SEND_CMD_WBUFFER_EX Lib "remotelb.dll" (ByVal buffindex As Integer, ByVal bufaddr As Integer, _
                ByVal buffer() As Byte, ByVal bufsize As Integer, ByVal timeout As Integer) As Integer
    Declare Function SEND_CMD_RBUFFER Lib "remotelb.dll" (ByVal bufaddr As Integer, _
            ByVal buffer() As Byte, ByVal bufsize As Integer, _
            ByVal timeout As Integer) As Integer
    Declare Function SEND_CMD_RBUFFER_EX Lib "remotelb.dll" (ByVal buffindex As Integer, ByVal bufaddr As Integer, _
            ByVal buffer() As Byte, ByVal bufsize As Integer, ByVal timeout As Integer) As Integer

    'ver 7.8.4
    'if result i not -1, function return is result device Checksum
    Declare Function SEND_CMD_GetDev_Checksum Lib "remotelb.dll" (ByVal timeout As Integer, ByRef pchecksum As Integer) As Integer

    Declare Function ClientIsConnected Lib "remotelb.dll" () As Boolean

    Declare Function GetCommandStringFromFIFO_AsPtr Lib "remotelb.dll" Alias "GetCommandStringFromFIFO" () As IntPtr

    ''' <summary>
    ''' Shared, unlike most wrappers here, so it can be called without an instance; each call
    ''' converts whatever string pointer the library returns next.
    ''' </summary>
    Public Shared Function GetCommandStringFromFIFO() As String
        GetCommandStringFromFIFO = Marshal.PtrToStringAnsi(GetCommandStringFromFIFO_AsPtr())
    End Function

    'new ver. 8
    Declare Sub SEND_CMD_AutoYES_Mode Lib "remotelb.dll" (ByVal autoyesmode As Integer)
    ''' <summary>
    ''' The enum is passed as its underlying Integer, for example BigEndian as 2.
    ''' </summary>
    Public Declare Sub SEND_CMD_ChecksumMode Lib "remotelb.dll" (ByVal checksummode As ChecksumMode)
    ''' <summary>
    ''' The spelling differs from SEND_CMD_EPROMFLASH_AutoSelec above, and since neither has an
    ''' Alias, each binds to an export with its own exact name.
    ''' </summary>
    Declare Sub SEND_CMD_EPROMFLASH_AutoSelect Lib "remotelb.dll" (ByVal pinsnumber As String)
    Declare Sub SEND_CMD_REFIND_PGM Lib "remotelb.dll" ()


    Declare Sub SEND_MSGBOX_CONNECT_ISP_ANSWER_TO_CLIENT Lib "remotelb.dll" (ByVal answer_OK As Boolean)


    ''' <summary>
    ''' Takes a timeout and returns a pointer to ANSI text; the public function below converts it.
    ''' </summary>
    Private Declare Function SEND_CMD_GET_PG4UW_VERSION_AsPtr Lib "remotelb.dll" Alias "SEND_CMD_GET_PG4UW_VERSION" (ByVal timeout As Integer) As IntPtr


    Declare Function SEND_CMD_CreditBox_GetTotalAvailableCredits Lib "remotelb.dll" () As Integer

    Public Function SEND_CMD_GET_PG4UW_VERSION(ByVal timeout As Integer) As String
        SEND_CMD_GET_PG4UW_VERSION = Marshal.PtrToStringAnsi(SEND_CMD_GET_PG4UW_VERSION_AsPtr(timeout))
    End Function

    'new ver >=8 for multiprogramming remote control
    '################## C-INDEX Version #################################

    Declare Function GetIfClientAppWithOrdNumExists Lib "remotelb.dll" (ByVal index As Integer) As Boolean
    Declare Function GetIfAnyClientAppIsConnectedToServer Lib "remotelb.dll" () As Boolean

    ''' <summary>
    ''' The first argument switches the library into multi-client mode; the rest match the
    ''' single-server entry.
    ''' </summary>
    Private Declare Sub CreateServerAndMakeListenToMultiClients Lib "remotelb.dll" (ByVal MultiClientMode As Boolean, _
                            ByVal vProcessProc As TProcWithPChar, _
                            ByVal vWriteToLogProc As TProcWithPChar, _
                            ByVal onClientConnectProc As TProc, _
                            ByVal onClientdisconnectProc As TProc, _
                            ByVal vPort As String)
    Private Declare Sub CreateClientAndMakeConnectionToServer_CINDEX Lib "remotelb.dll" (ByVal index As Integer, _
                                                        ByVal vProcessProc As TProcWithPChar, _
                            ByVal vWriteToLogProc As TProcWithPChar, _
                                                        ByVal vPort As String, _
                            ByVal vAddr As String)
    ''' <summary>
    ''' Uses the same two fields as the single-client path, so each call replaces the delegates
    ''' those fields held before.
    ''' </summary>
    Public Sub CreateClientAndMakeConnectionToServer_CINDEX(ByVal index As Integer, ByVal vPort As String, ByVal vAddr As String)
        ServerProcessProcDelegate = New TProcWithPChar(AddressOf ServerProcessProc)
        writeLineToLogWindowDelegate = New TProcWithPChar(AddressOf writeLineToLogWindow)
        CreateClientAndMakeConnectionToServer_CINDEX(index, ServerProcessProcDelegate, writeLineToLogWindowDelegate, vPort, vAddr)
    End Sub

    ''' <summary>
    ''' Passes Nothing for all four callbacks, which marshals as null function pointers. No events
    ''' of this class are raised for this server.
    ''' </summary>
    Public Sub CreateServerAndMakeListenToMultiClients(ByVal vPort As String)
        Call CreateServerAndMakeListenToMultiClients(True, Nothing, Nothing, Nothing, Nothing, vPort)
    End Sub

    Public Declare Sub SEND_CMD_BringToFront_CINDEX Lib "remotelb.dll" (ByVal index As Integer)
    Public Declare Sub SEND_CMD_ShowMainForm_CINDEX Lib "remotelb.dll" (ByVal index As Integer)
    Public Declare Sub SEND_CMD_HideMainForm_CINDEX Lib "remotelb.dll" (ByVal index As Integer)
    Public Declare Sub SEND_CMD_CloseApp_CINDEX Lib "remotelb.dll" (ByVal index As Integer)

    Public Declare Sub SEND_CMD_BlankCheckDevice_CINDEX Lib "remotelb.dll" (ByVal index As Integer)
    Public Declare Sub SEND_CMD_ReadDevice_CINDEX Lib "remotelb.dll" (ByVal index As Integer)
    Public Declare Sub SEND_CMD_VerifyDevice_CINDEX Lib "remotelb.dll" (ByVal index As Integer)
    Public Declare Sub SEND_CMD_ProgramDevice_CINDEX Lib "remotelb.dll" (ByVal index As Integer)
    Public Declare Sub SEND_CMD_EraseDevice_CINDEX Lib "remotelb.dll" (ByVal index As Integer)

    Public Declare Sub SEND_CMD_RepeatLastDevOperation_CINDEX Lib "remotelb.dll" (ByVal index As Integer)

    Public Declare Sub SEND_CMD_Stop_CINDEX Lib "remotelb.dll" (ByVal index As Integer)

    Public Declare Sub SEND_CMD_SelectDevice_CINDEX Lib "remotelb.dll" (ByVal index As Integer, ByVal devmanuf As String, ByVal devname As String)
    Public Declare Sub SEND_CMD_EPROMFLASH_AutoSelect_CINDEX Lib "remotelb.dll" (ByVal index As Integer, ByVal pinsnumber As String)

    Public Declare Sub SEND_CMD_LoadProject_CINDEX Lib "remotelb.dll" (ByVal index As Integer, ByVal prjname As String)
    Public Declare Sub SEND_CMD_LoadFile_CINDEX Lib "remotelb.dll" (ByVal index As Integer, ByVal fname As String)


    Public Declare Sub SEND_CMD_GetProgStatus_CINDEX Lib "remotelb.dll" (ByVal index As Integer)
    Public Declare Sub SEND_CMD_Quest_is_Client_Ready_CINDEX Lib "remotelb.dll" (ByVal index As Integer)

    ''' <summary>
    ''' rewrite_file chooses between replacing the log file and writing to it without replacing it.
    ''' </summary>
    Public Declare Sub SEND_CMD_SAVE_LOGWIN_TO_FILE_CINDEX Lib "remotelb.dll" (ByVal index As Integer, ByVal fname As String, ByVal rewrite_file As Boolean)
    Public Declare Sub SEND_CMD_GetProgrammerSiteNameAndSN_CINDEX Lib "remotelb.dll" (ByVal index As Integer)


    Public Declare Sub SEND_CMD_RefreshTrayIcon_CINDEX Lib "remotelb.dll" (ByVal index As Integer)

    Public Declare Sub SEND_CMD_AutoYES_Mode_CINDEX Lib "remotelb.dll" (ByVal index As Integer, ByVal autoyesmode As Integer)
    Public Declare Sub SEND_CMD_SoundMode_CINDEX Lib "remotelb.dll" (ByVal index As Integer, ByVal soundmode As SoundMode)
    ''' <summary>
    ''' The Alias maps the friendlier .NET name onto the exported SEND_CMD_... name.
    ''' </summary>
    Public Declare Function GetProgrammerConnectedStatus_CINDEX Lib "remotelb.dll" Alias "SEND_CMD_GetProgrammerConnectedStatus_CINDEX" (ByVal index As Integer) As Boolean

    Declare Function GetCommandStringFromFIFO_CINDEX_AsPtr Lib "remotelb.dll" Alias "GetCommandStringFromFIFO_CINDEX" (ByVal index As Integer) As IntPtr
    ''' <summary>
    ''' Shared per-index counterpart of GetCommandStringFromFIFO; a zero pointer from the library
    ''' becomes Nothing.
    ''' </summary>
    Public Shared Function GetCommandStringFromFIFO_CINDEX(ByVal index As Integer) As String

        GetCommandStringFromFIFO_CINDEX = Marshal.PtrToStringAnsi(GetCommandStringFromFIFO_CINDEX_AsPtr(index))
    End Function

    Public Declare Sub SEND_MSGBOX_CONNECT_ISP_ANSWER_TO_CLIENT_CINDEX Lib "remotelb.dll" (ByVal index As Integer, ByVal answer_OK As Boolean)
    Public Declare Sub SEND_CMD_PROCESS_CMDLINE_CINDEX Lib "remotelb.dll" (ByVal index As Integer, ByVal cmdparams As String)
    Public Declare Sub SEND_CMD_REFIND_PGM_CINDEX Lib "remotelb.dll" (ByVal index As Integer)

    Public Declare Sub SEND_CMD_SelfTest_CINDEX Lib "remotelb.dll" (ByVal index As Integer) 'ver.6
    Public Declare Sub SEND_CMD_SelfTestPlus_CINDEX Lib "remotelb.dll" (ByVal index As Integer) 'ver.7.8.5

    Public Declare Sub SEND_CMD_ChecksumMode_CINDEX Lib "remotelb.dll" (ByVal index As Integer, ByVal checksummode As ChecksumMode)

    ''' <summary>
    ''' Indexed forms of the buffer functions; the same bufsize and buffer.Length rule applies.
    ''' </summary>
    Public Declare Function SEND_CMD_RBUFFER_CINDEX Lib "remotelb.dll" (ByVal index As Integer, ByVal bufaddr As Integer, _
                                    ByVal buffer() As Byte, ByVal bufsize As Integer, ByVal timeout As Integer) As Integer
    Public Declare Function SEND_CMD_RBUFFER_EX_CINDEX Lib "remotelb.dll" (ByVal index As Integer, ByVal buffindex As Integer, ByVal bufaddr As Integer, _
                                    ByVal buffer() As Byte, ByVal bufsize As Integer, ByVal timeout As Integer) As Integer
    Public Declare Function SEND_CMD_WBUFFER_CINDEX Lib "remotelb.dll" (ByVal index As Integer, ByVal bufaddr As Integer, _
                                    ByVal buffer() As Byte, ByVal bufsize As Integer, ByVal timeout As Integer) As Integer
    Public Declare Function SEND_CMD_WBUFFER_EX_CINDEX Lib "remotelb.dll" (ByVal index As Integer, ByVal buffindex As Integer, ByVal bufaddr As Integer, _
                                    ByVal buffer() As Byte, ByVal bufsize As Integer, ByVal timeout As Integer) As Integer


    'ver 2.02.d- for self start with Multiprogramming = selected, mode when should be verificated by server application
    'remotelb.dll global matching key: after start of pg4uw.exe pg4uw.exe send to server this key (started by server) dll send IPC message
    'to server app and server app can match if pg4uw.exe you start is pg4uw.exe self started from server app
    Public Declare Sub SetMultiprogRCValidationKey Lib "remotelb.dll" (ByVal valkey As String)

    Private Declare Function SEND_CMD_GET_PG4UW_VERSION_CINDEX_AsPtr Lib "remotelb.dll" Alias "SEND_CMD_GET_PG4UW_VERSION_CINDEX" (ByVal index As Integer, ByVal timeout As Integer) As IntPtr
    ''' <summary>
    ''' Converts the returned pointer with PtrToStringAnsi; a zero pointer gives Nothing.
    ''' </summary>
    Public Function SEND_CMD_GET_PG4UW_VERSION_CINDEX(ByVal index As Integer, ByVal timeout As Integer) As String
        SEND_CMD_GET_PG4UW_VERSION_CINDEX = Marshal.PtrToStringAnsi(SEND_CMD_GET_PG4UW_VERSION_CINDEX_AsPtr(index, timeout))
    End Function

    Public Declare Function SEND_CMD_CreditBox_GetTotalAvailableCredits_CINDEX Lib "remotelb.dll" (ByVal index As Integer) As Integer

    ''' <summary>
    ''' Library callback for each received command line; the pointer is read once here and then only
    ''' the String is passed on.
    ''' </summary>
    Private Sub ServerProcessProc(ByVal cmdLinePtr As IntPtr)
        RaiseEvent OnServerProcess(Marshal.PtrToStringAnsi(cmdLinePtr))
    End Sub

    Private Sub onClientConnectProc()
        RaiseEvent OnClientConnect()
    End Sub

    Private Sub onClientDisconnectProc()
        RaiseEvent onClientDisconnect()
    End Sub

    ''' <summary>
    ''' String.Copy gives handlers their own String instance. The catch stops any exception from the
    ''' conversion or from a handler here, so it never reaches the native caller.
    ''' </summary>
    Private Sub writeLineToLogWindow(ByVal linePtr As IntPtr)
        Dim line As String
        Try
            line = String.Copy(Marshal.PtrToStringAnsi(linePtr))

            RaiseEvent OnWriteLineToLogWindow(line)
        Catch e As Exception
            'don't do anything
        End Try
    End Sub

End Class
