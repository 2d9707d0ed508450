' Holds the Win32 and TAPI constants, structure layouts and native imports, plus module-wide
' state, for a file transfer over a modem line. The path runs from the TAPI callback to the port:
' when a call reaches the connected state, LineCallbackProc stores the call handle and calls
' GetPortHandle, which asks TAPI for the call's comm handle, stores it in _portHandle and turns on
' overlapped I/O. TxData, ReadData and ReadDataVar then move bytes through that handle.
' GoodReadFile and GoodWriteFile move file bytes between _fileHandle and the two 4097-byte buffers
' _readBuffer and _writeBuffer, which CRC16, KCRC16 and TxData also read, so those buffers are the
' shared staging area between file, checksum and port. _fileHandle must be open, and _portHandle
' set, before the routines that use them are called.
Option Explicit On

Imports System.Runtime.InteropServices

Namespace App.SerialTransfer
''' <summary>
''' Members of a Module are shared, so each field here exists once per process. The callback, port
''' I/O, file I/O and checksum routines all read and write these same fields, which means one line,
''' one port handle and one open file handle at a time.
''' </summary>
Module TapiCommNative

    ''' <summary>
    ''' ReadDataVar passes this one structure to every overlapped read and waits on its hEvent.
    ''' Because there is a single structure, one overlapped read must complete or be cancelled
    ''' before the next one starts.
    ''' </summary>
    Friend _readOverlapped As Overlapped

    ''' <summary>
    ''' Bearer mode bits. GetPortHandle writes 64, the PASSTHROUGH value, as a plain literal rather
    ''' than through this name.
    ''' </summary>
    Friend Const LINEBEARERMODE_ALTSPEECHDATA As Long = 16
    Friend Const LINEBEARERMODE_NONCALLSIGNALING As Long = 32
    Friend Const LINEBEARERMODE_PASSTHROUGH As Long = 64
    Friend Const LINEBEARERMODE_RESTRICTEDDATA As Long = 128

    ''' <summary>
    ''' Each event is one bit, so masks combine with Or. EV_ALL is the sum of all ten bits, 1 + 2 +
    ''' 4 + ... + 512 = 1023. GetPortHandle passes it to SetCommMask so that every listed event is
    ''' watched on the port.
    ''' </summary>
    Friend Const EV_RXCHAR As Integer = 1
    Friend Const EV_RXFLAG As Integer = 2
    Friend Const EV_TXEMPTY As Integer = 4
    Friend Const EV_CTS As Integer = 8
    Friend Const EV_DSR As Integer = 16
    Friend Const EV_RLSD As Integer = 32
    Friend Const EV_BREAK As Integer = 64
    Friend Const EV_ERR As Integer = 128
    Friend Const EV_RING As Integer = 256
    Friend Const EV_PERR As Integer = 512
    Friend Const EV_ALL As Integer = 1023

    ''' <summary>
    ''' lineGetID in GetPortHandle receives both _lineHandle and _callHandle. LineCallbackProc
    ''' stores the hDevice of an offered or connected call in _callHandle before GetPortHandle runs,
    ''' so the ID query names that call.
    ''' </summary>
    Friend _lineHandle As Integer
    Friend _callHandle As Integer
    Friend _lineDeviceId As Integer
    ''' <summary>
    ''' Scratch array that GoodReadFile and GoodWriteFile reallocate on every call: 1200 bytes for
    ''' full chunks, then the size of the last part. Its contents do not carry over from one call to
    ''' the next.
    ''' </summary>
    Friend _chunkBuffer() As Byte
    Friend _deviceId As Integer
    Friend _apiVersion As Integer
    Friend _deviceName As String
    Friend _deviceCount As Integer
    Friend _tapiReady As Boolean

    ''' <summary>
    ''' GoodReadFile and GoodWriteFile write 1200 as a literal instead of using these names, so a
    ''' change of chunk size has to be made in both of those functions as well.
    ''' </summary>
    Friend Const READ_CHUNK_SIZE As Integer = 1200
    Friend Const WRITE_CHUNK_SIZE As Integer = 1200

    Friend _dialStatus As Integer

    ''' <summary>
    ''' Call-info state values are single bits and can be combined with Or, for example OTHER Or
    ''' RATE = 1 + 8 = 9.
    ''' </summary>
    Friend Const LINECALLINFOSTATE_OTHER As Integer = 1
    Friend Const LINECALLINFOSTATE_DEVSPECIFIC As Integer = 2
    Friend Const LINECALLINFOSTATE_BEARERMODE As Integer = 4
    Friend Const LINECALLINFOSTATE_RATE As Integer = 8
    Friend Const LINECALLINFOSTATE_MEDIAMODE As Integer = 16
    Friend Const LINECALLINFOSTATE_APPSPECIFIC As Integer = 32
    Friend Const LINECALLINFOSTATE_CALLID As Integer = 64
    Friend Const LINECALLINFOSTATE_RELATEDCALLID As Integer = 128
    Friend Const LINECALLINFOSTATE_ORIGIN As Integer = 256
    Friend Const LINECALLINFOSTATE_REASON As Integer = 512
    Friend Const LINECALLINFOSTATE_COMPLETIONID As Integer = 1024
    Friend Const LINECALLINFOSTATE_NUMOWNERINCR As Integer = 2048
    Friend Const LINECALLINFOSTATE_NUMOWNERDECR As Integer = 4096
    Friend Const LINECALLINFOSTATE_NUMMONITORS As Integer = 8192
    Friend Const LINECALLINFOSTATE_TERMINAL As Integer = 16384

    ''' <summary>
    ''' Message box style values combine with Or. For example, MB_ICONSTOP Or MB_TASKMODAL gives 16
    ''' + 8192 = 8208.
    ''' </summary>
    Friend Const MB_ICONSTOP As Integer = 16
    Friend Const MB_ICONQUESTION As Integer = 32
    Friend Const MB_ICONEXCLAMATION As Integer = 48
    Friend Const MB_SYSTEMMODAL As Integer = 4096
    Friend Const MB_TASKMODAL As Integer = 8192

    Friend _sendObject As Object
    Friend _receiveObject As Object
    Friend _fileName As String
    Friend _sourceObject As Object
    Friend _targetObject As Object
    Friend _fileLength As Integer
    Friend _filePath As String
    Friend _fileOpen As Boolean
    ''' <summary>
    ''' GoodReadFile reads from this handle and GoodWriteFile writes to it, both at its current file
    ''' position. It must therefore be open and positioned before either call, and each call
    ''' advances the position by the bytes it moved.
    ''' </summary>
    Friend _fileHandle As Integer
    Friend _folderPath As String
    Friend _commandByte As Byte
    Friend _bytesSent As Integer
    Friend _bytesReceived As Integer

    ''' <summary>
    ''' In VB, hex literals with the top bit set, such as &amp;H80000000, are negative Integers.
    ''' They compare correctly only with values that are also held as Integer.
    ''' </summary>
    Friend Const HKEY_CLASSES_ROOT As Integer = &H80000000
    Friend Const REG_OPTION_NON_VOLATILE As Integer = 0
    Friend Const REG_OPTION_VOLATILE As Integer = 1
    Friend Const READ_CONTROL As Integer = &H20000
    Friend Const KEY_QUERY_VALUE As Integer = 1
    Friend Const KEY_SET_VALUE As Integer = 2
    Friend Const KEY_CREATE_SUB_KEY As Integer = 4
    Friend Const KEY_ENUMERATE_SUB_KEYS As Integer = 8
    Friend Const KEY_NOTIFY As Integer = 16
    Friend Const KEY_CREATE_LINK As Integer = 32
    Friend Const KEY_ALL_ACCESS As Integer = &H2003F
    Friend Const ERROR_BADDB As Integer = 1
    Friend Const ERROR_BADKEY As Integer = 2
    Friend Const ERROR_OUTOFMEMORY As Integer = 6
    Friend Const REG_SZ As Integer = 1
    Friend Const REG_EXPAND_SZ As Integer = 2
    Friend Const REG_DWORD As Integer = 4
    Friend Const REG_LINK As Integer = 6

    Friend Const CMD_HEADER_SIZE As Integer = 21
    Friend Const ACK_FRAME_SIZE As Integer = 24
    Friend Const REPLY_HEADER_SIZE As Integer = 42
    Friend Const BLOCK_HEADER_SIZE As Integer = 24
    Friend Const FILE_HEADER_SIZE As Integer = 84

    ''' <summary>
    ''' 65 to 68 are the ASCII codes of the capital letters A to D, so each command fits in a single
    ''' byte such as _commandByte.
    ''' </summary>
    Friend Const CMD_ACK As Integer = 65
    Friend Const CMD_BEGIN As Integer = 66
    Friend Const CMD_CANCEL As Integer = 67
    Friend Const CMD_DATA As Integer = 68

    ''' <summary>
    ''' Transfer states run consecutively from 0 to 19. They are distinct values, not bit flags, so
    ''' they must be compared with = and not tested with And.
    ''' </summary>
    Friend Const STATE_IDLE As Integer = 0
    Friend Const STATE_INIT As Integer = 1
    Friend Const STATE_DIALING As Integer = 2
    Friend Const STATE_CONNECTING As Integer = 3
    Friend Const STATE_CONNECTED As Integer = 4
    Friend Const STATE_HANDSHAKE As Integer = 5
    Friend Const STATE_SEND_HEADER As Integer = 6
    Friend Const STATE_WAIT_HEADER_ACK As Integer = 7
    Friend Const STATE_SEND_DATA As Integer = 8
    Friend Const STATE_WAIT_DATA_ACK As Integer = 9
    Friend Const STATE_RECEIVE_HEADER As Integer = 10
    Friend Const STATE_RECEIVE_DATA As Integer = 11
    Friend Const STATE_SEND_ACK As Integer = 12
    Friend Const STATE_RESEND As Integer = 13
    Friend Const STATE_FILE_DONE As Integer = 14
    Friend Const STATE_ALL_DONE As Integer = 15
    Friend Const STATE_CANCELLING As Integer = 16
    Friend Const STATE_HANGING_UP As Integer = 17
    Friend Const STATE_ERROR As Integer = 18
    Friend Const STATE_CLOSED As Integer = 19

    Friend Const ERR_NO_PORT As Integer = 104
    Friend Const ERR_PORT_BUSY As Integer = 105
    Friend Const ERR_NO_CARRIER As Integer = 106
    Friend Const ERR_TIMEOUT As Integer = 107
    Friend Const ERR_CRC As Integer = 108
    Friend Const ERR_ABORTED As Integer = 109
    Friend Const WM_KEYDOWN As Integer = 256
    Friend Const TIMER_ID_DIAL As Integer = 360
    Friend Const TIMER_ID_SEND As Integer = 361
    Friend Const TIMER_ID_RECEIVE As Integer = 362
    Friend Const TIMER_ID_STATUS As Integer = 363
    Friend Const WM_INITDIALOG As Integer = 272

    ''' <summary>
    ''' Zero means success and each negative value names a different kind of failure, so a test of
    ''' result &lt; 0 catches every failure kind.
    ''' </summary>
    Friend Const RESULT_OK As Integer = 0
    Friend Const RESULT_FAILED As Integer = -1
    Friend Const RESULT_TIMEOUT As Integer = -2
    Friend Const RESULT_CANCELLED As Integer = -3

    ''' <summary>
    ''' Trace levels are ordered by amount of detail, from 0 for none up to 3 for verbose.
    ''' </summary>
    Friend Const TRACE_VERBOSE As Integer = 3
    Friend Const TRACE_INFO As Integer = 2
    Friend Const TRACE_ERROR As Integer = 1
    Friend Const TRACE_NONE As Integer = 0

    ''' <summary>
    ''' Function codes for EscapeCommFunction, declared below. SETBREAK and CLRBREAK come as a pair:
    ''' the line stays in the break state from the first call until the second.
    ''' </summary>
    Friend Const ESC_NONE As Integer = 0
    Friend Const SETXOFF As Integer = 1
    Friend Const SETXON As Integer = 2
    Friend Const SETRTS As Integer = 3
    Friend Const SETBREAK As Integer = 8
    Friend Const CLRBREAK As Integer = 9

    ''' <summary>
    ''' Error bits that ClearCommError reports through its errors argument. GetAvailDataCount
    ''' receives these bits but does not look at them.
    ''' </summary>
    Friend Const CE_RXOVER As Integer = 1
    Friend Const CE_OVERRUN As Integer = 2
    Friend Const CE_RXPARITY As Integer = 4
    Friend Const CE_FRAME As Integer = 8
    Friend Const CE_BREAK As Integer = 16
    Friend Const CE_CTSTO As Integer = 32
    Friend Const CE_DSRTO As Integer = 64
    Friend Const CE_RLSDTO As Integer = 128

    Friend _isConnected As Boolean
    Friend _isSending As Boolean
    Friend _isReceiving As Boolean
    Friend _headerBuffer As Byte()
    Friend _blockNumber As Integer
    Friend _blockCount As Integer
    Friend _retryCount As Integer
    Friend _timeoutCount As Integer
    Friend _bytesRemaining As Integer
    Friend _waitingAck As Boolean
    Friend _fileCount As Integer
    Friend _fileIndex As Integer
    Friend _totalBytes As Integer
    Friend _doneBytes As Integer
    Friend _currentFile As String
    Friend _lastError As Integer
    Friend _transferState As Integer
    Friend _replyCode As Byte
    Friend _expectedLength As Integer
    Friend _receivedLength As Integer
    Friend _headerLength As Integer
    Friend _dataLength As Integer
    Friend _frameStart As Integer
    Friend _frameEnd As Integer
    Friend _crcErrors As Integer
    Friend Const MAX_RETRIES As Integer = 100
    Friend _startTick As Integer
    Friend _lastTick As Integer
    Friend _elapsedTime As Integer
    Friend _transferRate As Integer
    Friend _progressPercent As Integer
    Friend _packetSize As Integer
    Friend _packetCount As Integer
    Friend _ackCount As Integer
    Friend _nakCount As Integer
    Friend _resendCount As Integer
    Friend _queueIndex As Integer
    Friend _queueCount As Integer
    Friend _fileTime As Integer
    Friend _sequenceByte As Byte
    Friend _sendIndex As Integer
    Friend _receiveIndex As Integer

    ''' <summary>
    ''' SHIFT_BYTE1 to SHIFT_BYTE3 are the bit offsets of bytes 1 to 3 inside a 32-bit Integer. For
    ''' example, LeftShift(&amp;H12, SHIFT_BYTE2) gives &amp;H120000. The mode values 64 and 128 are
    ''' single bits, apart from 1 and 2.
    ''' </summary>
    Friend Const MODE_ASCII As Integer = 1
    Friend Const SHIFT_BYTE1 As Integer = 8
    Friend Const SHIFT_BYTE2 As Integer = 16
    Friend Const SHIFT_BYTE3 As Integer = 24
    Friend Const BITS_PER_INT As Integer = 32
    Friend Const MODE_BINARY As Integer = 2
    Friend Const MODE_APPEND As Integer = 64
    Friend Const MODE_OVERWRITE As Integer = 128

    ''' <summary>
    ''' DIRECTION_BOTH is DIRECTION_SEND Or DIRECTION_RECEIVE, 1 Or 2 = 3, so a test with And on
    ''' either bit also matches BOTH.
    ''' </summary>
    Friend Const DIRECTION_SEND As Integer = 1
    Friend Const DIRECTION_RECEIVE As Integer = 2
    Friend Const DIRECTION_BOTH As Integer = 3

    ''' <summary>
    ''' Frame kinds run consecutively from 1 to 7. They are distinct values, not flags.
    ''' </summary>
    Friend Const FRAME_REQUEST As Integer = 1
    Friend Const FRAME_ACCEPT As Integer = 2
    Friend Const FRAME_REJECT As Integer = 3
    Friend Const FRAME_DATA As Integer = 4
    Friend Const FRAME_ACK As Integer = 5
    Friend Const FRAME_NAK As Integer = 6
    Friend Const FRAME_END As Integer = 7

    ''' <summary>
    ''' ASCII character codes: 94 is the caret, 13 carriage return, 32 space, 127 DEL, 17 XON, 10
    ''' line feed and 35 the hash sign.
    ''' </summary>
    Friend Const CHAR_CARET As Integer = 94
    Friend Const CHAR_CR As Integer = 13
    Friend Const CHAR_SPACE As Integer = 32
    Friend Const CHAR_DEL As Integer = 127
    Friend Const CHAR_XON As Integer = 17
    Friend Const CHAR_LF As Integer = 10
    Friend Const CHAR_HASH As Integer = 35

    ''' <summary>
    ''' INVALID_HANDLE_VALUE, -1, is what CreateFile returns on failure, so a returned handle must
    ''' be checked against -1 rather than against 0. MASK_16BIT (&amp;HFFFF) keeps the low 16 bits
    ''' in CRC16. PURGE_TXCLEAR Or PURGE_RXCLEAR gives 12, which empties both queues.
    ''' </summary>
    Friend Const NULL_HANDLE As Integer = 0
    Friend Const FILE_SHARE_NONE As Integer = 0
    Friend Const FILE_SHARE_READ As Integer = 1
    Friend Const FILE_SHARE_WRITE As Integer = 2
    Friend Const OPEN_EXISTING As Integer = 3
    Friend Const GENERIC_READ As Integer = &H80000000
    Friend Const GENERIC_WRITE As Integer = &H40000000
    Friend Const INVALID_HANDLE_VALUE As Integer = -1
    Friend Const MASK_16BIT As Integer = 65535
    Friend Const PURGE_TXCLEAR As Integer = 4
    Friend Const PURGE_RXCLEAR As Integer = 8
    Friend Const DCB_BINARY As Integer = 1
    Friend Const DCB_PARITY As Integer = 2
    Friend Const DCB_OUTXCTSFLOW As Integer = 4
    Friend Const DCB_OUTXDSRFLOW As Integer = 8
    Friend Const DCB_DTRCONTROL As Integer = 16
    Friend Const DCB_OUTX As Integer = 256
    Friend Const OPEN_RETRIES As Integer = 3
    Friend Const SEND_RETRIES As Integer = 5
    Friend Const DTR_CONTROL_DISABLE As Integer = 0
    Friend Const DTR_CONTROL_ENABLE As Integer = 1
    Friend Const RTS_CONTROL_DISABLE As Integer = 0
    Friend Const RTS_CONTROL_HANDSHAKE As Integer = 2
    Friend Const FILE_ATTRIBUTE_NORMAL As Integer = 128
    ''' <summary>
    ''' Only a handle opened with FILE_FLAG_OVERLAPPED lets ReadFileOverlapped and
    ''' WriteFileOverlapped return before the transfer is done. On a handle opened without it, they
    ''' complete synchronously.
    ''' </summary>
    Friend Const FILE_FLAG_OVERLAPPED As Integer = &H40000000
    Friend Const FILE_FLAG_NONE As Integer = 0
    ''' <summary>
    ''' SECONDS_PER_DAY is 24 × 60 × 60 = 86400.
    ''' </summary>
    Friend Const DAYS_TO_1970 As Integer = 719163
    Friend Const SECONDS_PER_DAY As Integer = 86400

    ''' <summary>
    ''' GetPortHandle is the only code here that assigns _portHandle, taking it from the connected
    ''' call. TxData treats a value of 0 or less as no port and sends nothing.
    ''' </summary>
    Friend _portHandle As Integer
    Friend _portOpen As Boolean
    ''' <summary>
    ''' This is a Long, separate from the Integer FileSize declared further down, so both can hold a
    ''' size and must be kept in step by whatever code sets them.
    ''' </summary>
    Friend _fileSize As Long
    Friend _filePosition As Long
    Friend _stopRequested As Boolean
    Friend _dialPending As Boolean
    Friend _hangupPending As Boolean
    Friend _answerPending As Boolean
    Friend _carrierDetected As Boolean
    Friend _ringDetected As Boolean
    Friend _timedOut As Boolean
    ''' <summary>
    ''' LineCallbackProc sets isCancelled to True when a LINE_REPLY or an idle call state arrives
    ''' while isBusy is True. Nothing here sets it back to False, so code that waits with isBusy set
    ''' must clear isCancelled before it starts waiting.
    ''' </summary>
    Friend isBusy As Boolean
    Friend isCancelled As Boolean

    ''' <summary>
    ''' Line device state bits. LineCallbackProc tests three of them, REINIT, OUTOFSERVICE and
    ''' MAINTENANCE, in a single And against dwParam1.
    ''' </summary>
    Friend Const LINEDEVSTATE_OTHER As Integer = 1
    Friend Const LINEDEVSTATE_RINGING As Integer = 2
    Friend Const LINEDEVSTATE_CONNECTED As Integer = 4
    Friend Const LINEDEVSTATE_DISCONNECTED As Integer = 8
    Friend Const LINEDEVSTATE_MSGWAITON As Integer = 16
    Friend Const LINEDEVSTATE_MSGWAITOFF As Integer = 32
    Friend Const LINEDEVSTATE_INSERVICE As Integer = 64
    Friend Const LINEDEVSTATE_OUTOFSERVICE As Integer = 128
    Friend Const LINEDEVSTATE_MAINTENANCE As Integer = 256
    Friend Const LINEDEVSTATE_OPEN As Integer = 512
    Friend Const LINEDEVSTATE_CLOSE As Integer = 1024
    Friend Const LINEDEVSTATE_NUMCALLS As Integer = 2048
    Friend Const LINEDEVSTATE_NUMCOMPLETIONS As Integer = 4096
    Friend Const LINEDEVSTATE_TERMINALS As Integer = 8192
    Friend Const LINEDEVSTATE_ROAMMODE As Integer = 16384
    Friend Const LINEDEVSTATE_BATTERY As Integer = 32768
    Friend Const LINEDEVSTATE_SIGNAL As Integer = 65536
    Friend Const LINEDEVSTATE_DEVSPECIFIC As Integer = 131072
    Friend Const LINEDEVSTATE_REINIT As Integer = 262144
    Friend Const LINEDEVSTATE_LOCK As Integer = 524288

    Friend Const LINECALLPRIVILEGE_OWNER As Integer = 4
    Friend Const TAPI_BUFFER_SIZE As Integer = 2048
    ''' <summary>
    ''' 24 is the size of VarString's six Integer header fields. GetPortHandle subtracts it from
    ''' dwStringOffset to find the string inside StringBuffer.
    ''' </summary>
    Friend Const VARSTRING_FIXED_SIZE As Integer = 24
    Friend Const ERROR_IO_PENDING As Integer = 997
    Friend Const LINEERR_NONE As Integer = 0

    ''' <summary>
    ''' TAPI reports failures as these negative codes, and GetLineErrString matches them exactly. A
    ''' LINE_REPLY carries one of them, or 0, in dwParam2.
    ''' </summary>
    Friend Const LINEERR_ALLOCATED As Integer = &H80000001
    Friend Const LINEERR_BADDEVICEID As Integer = &H80000002
    Friend Const LINEERR_BEARERMODEUNAVAIL As Integer = &H80000003
    Friend Const LINEERR_CALLUNAVAIL As Integer = &H80000005
    Friend Const LINEERR_COMPLETIONOVERRUN As Integer = &H80000006
    Friend Const LINEERR_CONFERENCEFULL As Integer = &H80000007
    Friend Const LINEERR_DIALBILLING As Integer = &H80000008
    Friend Const LINEERR_DIALDIALTONE As Integer = &H80000009
    Friend Const LINEERR_DIALPROMPT As Integer = &H8000000A
    Friend Const LINEERR_DIALQUIET As Integer = &H8000000B
    Friend Const LINEERR_INCOMPATIBLEAPIVERSION As Integer = &H8000000C
    Friend Const LINEERR_INCOMPATIBLEEXTVERSION As Integer = &H8000000D
    Friend Const LINEERR_INIFILECORRUPT As Integer = &H8000000E
    Friend Const LINEERR_INUSE As Integer = &H8000000F
    Friend Const LINEERR_INVALADDRESS As Integer = &H80000010
    Friend Const LINEERR_INVALADDRESSID As Integer = &H80000011
    Friend Const LINEERR_INVALADDRESSMODE As Integer = &H80000012
    Friend Const LINEERR_INVALADDRESSSTATE As Integer = &H80000013
    Friend Const LINEERR_INVALAPPHANDLE As Integer = &H80000014
    Friend Const LINEERR_INVALAPPNAME As Integer = &H80000015
    Friend Const LINEERR_INVALBEARERMODE As Integer = &H80000016
    Friend Const LINEERR_INVALCALLCOMPLMODE As Integer = &H80000017
    Friend Const LINEERR_INVALCALLHANDLE As Integer = &H80000018
    Friend Const LINEERR_INVALCALLPARAMS As Integer = &H80000019
    Friend Const LINEERR_INVALCALLPRIVILEGE As Integer = &H8000001A
    Friend Const LINEERR_INVALCALLSELECT As Integer = &H8000001B
    Friend Const LINEERR_INVALCALLSTATE As Integer = &H8000001C
    Friend Const LINEERR_INVALCALLSTATELIST As Integer = &H8000001D
    Friend Const LINEERR_INVALCARD As Integer = &H8000001E
    Friend Const LINEERR_INVALCOMPLETIONID As Integer = &H8000001F
    Friend Const LINEERR_INVALCONFCALLHANDLE As Integer = &H80000020
    Friend Const LINEERR_INVALCONSULTCALLHANDLE As Integer = &H80000021
    Friend Const LINEERR_INVALCOUNTRYCODE As Integer = &H80000022
    Friend Const LINEERR_INVALDEVICECLASS As Integer = &H80000023
    Friend Const LINEERR_INVALDEVICEHANDLE As Integer = &H80000024
    Friend Const LINEERR_INVALDIGITLIST As Integer = &H80000026
    Friend Const LINEERR_INVALDIGITMODE As Integer = &H80000027
    Friend Const LINEERR_INVALDIGITS As Integer = &H80000028
    Friend Const LINEERR_INVALEXTVERSION As Integer = &H80000029
    Friend Const LINEERR_INVALGROUPID As Integer = &H8000002A
    Friend Const LINEERR_INVALLINEHANDLE As Integer = &H8000002B
    Friend Const LINEERR_INVALLINESTATE As Integer = &H8000002C
    Friend Const LINEERR_INVALLOCATION As Integer = &H8000002D
    Friend Const LINEERR_INVALMEDIALIST As Integer = &H8000002E
    Friend Const LINEERR_INVALMEDIAMODE As Integer = &H8000002F
    Friend Const LINEERR_INVALMESSAGEID As Integer = &H80000030
    Friend Const LINEERR_INVALPARAM As Integer = &H80000032
    Friend Const LINEERR_INVALPARKID As Integer = &H80000033
    Friend Const LINEERR_INVALPARKMODE As Integer = &H80000034
    Friend Const LINEERR_INVALPOINTER As Integer = &H80000035
    Friend Const LINEERR_INVALPRIVSELECT As Integer = &H80000036
    Friend Const LINEERR_INVALRATE As Integer = &H80000037
    Friend Const LINEERR_INVALREQUESTMODE As Integer = &H80000038
    Friend Const LINEERR_INVALTERMINALID As Integer = &H80000039
    Friend Const LINEERR_INVALTERMINALMODE As Integer = &H8000003A
    Friend Const LINEERR_INVALTIMEOUT As Integer = &H8000003B
    Friend Const LINEERR_INVALTONE As Integer = &H8000003C
    Friend Const LINEERR_INVALTONELIST As Integer = &H8000003D
    Friend Const LINEERR_INVALTONEMODE As Integer = &H8000003E
    Friend Const LINEERR_INVALTRANSFERMODE As Integer = &H8000003F
    Friend Const LINEERR_LINEMAPPERFAILED As Integer = &H80000040
    Friend Const LINEERR_NOCONFERENCE As Integer = &H80000041
    Friend Const LINEERR_NODEVICE As Integer = &H80000042
    Friend Const LINEERR_NODRIVER As Integer = &H80000043
    Friend Const LINEERR_NOMEM As Integer = &H80000044
    Friend Const LINEERR_NOREQUEST As Integer = &H80000045
    Friend Const LINEERR_NOTOWNER As Integer = &H80000046
    Friend Const LINEERR_NOTREGISTERED As Integer = &H80000047
    Friend Const LINEERR_OPERATIONFAILED As Integer = &H80000048
    Friend Const LINEERR_OPERATIONUNAVAIL As Integer = &H80000049
    Friend Const LINEERR_RATEUNAVAIL As Integer = &H8000004A
    Friend Const LINEERR_RESOURCEUNAVAIL As Integer = &H8000004B
    Friend Const LINEERR_REQUESTOVERRUN As Integer = &H8000004C
    Friend Const LINEERR_STRUCTURETOOSMALL As Integer = &H8000004D
    Friend Const LINEERR_TARGETNOTFOUND As Integer = &H8000004E
    Friend Const LINEERR_TARGETSELF As Integer = &H8000004F
    Friend Const LINEERR_UNINITIALIZED As Integer = &H80000050
    Friend Const LINEERR_USERUSERINFOTOOBIG As Integer = &H80000051
    Friend Const LINEERR_REINIT As Integer = &H80000052
    Friend Const LINEERR_ADDRESSBLOCKED As Integer = &H80000053
    Friend Const LINEERR_BILLINGREJECTED As Integer = &H80000054
    Friend Const LINEERR_INVALFEATURE As Integer = &H80000055
    Friend Const LINEERR_NOMULTIPLEINSTANCE As Integer = &H80000056

    ''' <summary>
    ''' When a call state reaches DISCONNECTED, LineCallbackProc stores dwParam2 in DisconnectMode.
    ''' That value is compared against these bits.
    ''' </summary>
    Friend Const LINEDISCONNECTMODE_NORMAL As Integer = 1
    Friend Const LINEDISCONNECTMODE_UNKNOWN As Integer = 2
    Friend Const LINEDISCONNECTMODE_REJECT As Integer = 4
    Friend Const LINEDISCONNECTMODE_PICKUP As Integer = 8
    Friend Const LINEDISCONNECTMODE_FORWARDED As Integer = 16
    Friend Const LINEDISCONNECTMODE_BUSY As Integer = 32

    ''' <summary>
    ''' Call feature values are single bits, from 1 up to 134217728 (2^27), and combine with Or.
    ''' </summary>
    Friend Const LINECALLFEATURE_ACCEPT As Integer = 1
    Friend Const LINECALLFEATURE_ADDTOCONF As Integer = 2
    Friend Const LINECALLFEATURE_ANSWER As Integer = 4
    Friend Const LINECALLFEATURE_BLINDTRANSFER As Integer = 8
    Friend Const LINECALLFEATURE_COMPLETECALL As Integer = 16
    Friend Const LINECALLFEATURE_COMPLETETRANSF As Integer = 32
    Friend Const LINECALLFEATURE_DIAL As Integer = 64
    Friend Const LINECALLFEATURE_DROP As Integer = 128
    Friend Const LINECALLFEATURE_GATHERDIGITS As Integer = 256
    Friend Const LINECALLFEATURE_GENERATEDIGITS As Integer = 512
    Friend Const LINECALLFEATURE_GENERATETONE As Integer = 1024
    Friend Const LINECALLFEATURE_HOLD As Integer = 2048
    Friend Const LINECALLFEATURE_MONITORDIGITS As Integer = 4096
    Friend Const LINECALLFEATURE_MONITORMEDIA As Integer = 8192
    Friend Const LINECALLFEATURE_MONITORTONES As Integer = 16384
    Friend Const LINECALLFEATURE_PARK As Integer = 32768
    Friend Const LINECALLFEATURE_PREPAREADDCONF As Integer = 65536
    Friend Const LINECALLFEATURE_REDIRECT As Integer = 131072
    Friend Const LINECALLFEATURE_REMOVEFROMCONF As Integer = 262144
    Friend Const LINECALLFEATURE_SECURECALL As Integer = 524288
    Friend Const LINECALLFEATURE_SENDUSERUSER As Integer = 1048576
    Friend Const LINECALLFEATURE_SETCALLPARAMS As Integer = 2097152
    Friend Const LINECALLFEATURE_SETMEDIACONTROL As Integer = 4194304
    Friend Const LINECALLFEATURE_SETTERMINAL As Integer = 8388608
    Friend Const LINECALLFEATURE_SETUPCONF As Integer = 16777216
    Friend Const LINECALLFEATURE_SETUPTRANSFER As Integer = 33554432
    Friend Const LINECALLFEATURE_SWAPHOLD As Integer = 67108864
    Friend Const LINECALLFEATURE_UNHOLD As Integer = 134217728

    Friend Const LINECALLPARAMFLAGS_SECURE As Integer = 1
    Friend Const LINECALLPARAMFLAGS_IDLE As Integer = 2
    Friend Const LINECALLPARAMFLAGS_BLOCKID As Integer = 4
    ''' <summary>
    ''' DEFAULT_CALLPARAMFLAGS equals LINECALLPARAMFLAGS_IDLE (2), and DEFAULT_BEARERMODE equals
    ''' LINEBEARERMODE_PASSTHROUGH (64). GetPortHandle writes the same two numbers as literals.
    ''' </summary>
    Friend Const DEFAULT_CALLPARAMFLAGS As Integer = 2
    Friend Const DEFAULT_BEARERMODE As Integer = 64
    Friend Const LINEADDRESSMODE_ADDRESSID As Integer = 1

    ''' <summary>
    ''' Each call state is one bit. GetLineStateString and LineCallbackProc match exact values, so a
    ''' value with two bits set matches no named state.
    ''' </summary>
    Friend Const LINECALLSTATE_IDLE As Integer = 1
    Friend Const LINECALLSTATE_OFFERING As Integer = 2
    Friend Const LINECALLSTATE_ACCEPTED As Integer = 4
    Friend Const LINECALLSTATE_DIALTONE As Integer = 8
    Friend Const LINECALLSTATE_DIALING As Integer = 16
    Friend Const LINECALLSTATE_RINGBACK As Integer = 32
    Friend Const LINECALLSTATE_BUSY As Integer = 64
    Friend Const LINECALLSTATE_SPECIALINFO As Integer = 128
    Friend Const LINECALLSTATE_CONNECTED As Integer = 256
    Friend Const LINECALLSTATE_PROCEEDING As Integer = 512
    Friend Const LINECALLSTATE_ONHOLD As Integer = 1024
    Friend Const LINECALLSTATE_CONFERENCED As Integer = 2048
    Friend Const LINECALLSTATE_ONHOLDPENDCONF As Integer = 4096
    Friend Const LINECALLSTATE_ONHOLDPENDTRANSFER As Integer = 8192
    Friend Const LINECALLSTATE_DISCONNECTED As Integer = 16384
    Friend Const LINECALLSTATE_UNKNOWN As Integer = 32768

    Friend Const DIAL_STEP_INIT As Integer = 1
    Friend Const DIAL_STEP_DIALING As Integer = 2
    Friend Const DIAL_STEP_CONNECTED As Integer = 3
    Friend Const DIAL_STEP_HANGUP As Integer = 4

    Friend Const LINEREMOVEFROMCONF_NONE As Integer = 1
    Friend Const LINEREMOVEFROMCONF_LAST As Integer = 2
    Friend Const LINEREMOVEFROMCONF_ANY As Integer = 3

    ''' <summary>
    ''' Message numbers for the TAPI callback, running consecutively from 0 to 26 rather than as
    ''' bits. LineCallbackProc handles only LINE_REPLY (12), LINE_CALLSTATE (2), LINE_CLOSE (3) and
    ''' LINE_LINEDEVSTATE (8), and ignores every other message.
    ''' </summary>
    Friend Const LINE_ADDRESSSTATE As Integer = 0
    Friend Const LINE_CALLINFO As Integer = 1
    Friend Const LINE_CALLSTATE As Integer = 2
    Friend Const LINE_CLOSE As Integer = 3
    Friend Const LINE_DEVSPECIFIC As Integer = 4
    Friend Const LINE_DEVSPECIFICFEATURE As Integer = 5
    Friend Const LINE_GATHERDIGITS As Integer = 6
    Friend Const LINE_GENERATE As Integer = 7
    Friend Const LINE_LINEDEVSTATE As Integer = 8
    Friend Const LINE_MONITORDIGITS As Integer = 9
    Friend Const LINE_MONITORMEDIA As Integer = 10
    Friend Const LINE_MONITORTONE As Integer = 11
    Friend Const LINE_REPLY As Integer = 12
    Friend Const LINE_REQUEST As Integer = 13
    Friend Const PHONE_BUTTON As Integer = 14
    Friend Const PHONE_CLOSE As Integer = 15
    Friend Const PHONE_DEVSPECIFIC As Integer = 16
    Friend Const PHONE_REPLY As Integer = 17
    Friend Const PHONE_STATE As Integer = 18
    Friend Const LINE_CREATE As Integer = 19
    Friend Const PHONE_CREATE As Integer = 20
    Friend Const LINE_AGENTSPECIFIC As Integer = 21
    Friend Const LINE_AGENTSTATUS As Integer = 22
    Friend Const LINE_APPNEWCALL As Integer = 23
    Friend Const LINE_PROXYREQUEST As Integer = 24
    Friend Const LINE_REMOVE As Integer = 25
    Friend Const PHONE_REMOVE As Integer = 26

    Friend Const PORT_TYPE_COM As Long = 1
    Friend Const PORT_TYPE_MODEM As Long = 2
    Friend Const PORT_TYPE_TAPI As Long = 3
    Friend Const PORT_TYPE_PDA As Long = 4

    Friend Const LINETRANSFERMODE_TRANSFER As Long = 1
    Friend Const LINETRANSFERMODE_CONFERENCE As Long = 2

    Friend Const LINEDIALTONEMODE_NORMAL As Long = 1
    Friend Const LINEDIALTONEMODE_SPECIAL As Long = 2
    Friend Const LINEDIALTONEMODE_INTERNAL As Long = 4
    Friend Const LINEDIALTONEMODE_EXTERNAL As Long = 8
    Friend Const LINEDIALTONEMODE_UNKNOWN As Long = 16
    Friend Const LINEDIALTONEMODE_UNAVAIL As Long = 32

    Friend Const LINEMEDIAMODE_UNKNOWN As Long = 2
    Friend Const LINEMEDIAMODE_INTERACTIVEVOICE As Long = 4
    Friend Const LINEMEDIAMODE_AUTOMATEDVOICE As Long = 8
    Friend Const LINEMEDIAMODE_DATAMODEM As Long = 16
    Friend Const LINEMEDIAMODE_G3FAX As Long = 32
    Friend Const LINEMEDIAMODE_TDD As Long = 64
    Friend Const LINEMEDIAMODE_G4FAX As Long = 128
    Friend Const LINEMEDIAMODE_DIGITALDATA As Long = 256
    Friend Const LINEMEDIAMODE_TELETEX As Long = 512
    Friend Const LINEMEDIAMODE_VIDEOTEX As Long = 1024
    Friend Const LINEMEDIAMODE_TELEX As Long = 2048
    Friend Const LINEMEDIAMODE_MIXED As Long = 4096
    Friend Const LINEMEDIAMODE_ADSI As Long = 8192

    Friend Const LINETONEMODE_CUSTOM As Long = 1
    Friend Const LINETONEMODE_RINGBACK As Long = 2
    Friend Const LINETONEMODE_BUSY As Long = 4
    Friend Const LINETONEMODE_BEEP As Long = 8
    Friend Const LINETONEMODE_BILLING As Long = 16

    ''' <summary>
    ''' Integer forms of the Win32 BOOL values, for parameters such as CreateEvent's manualReset
    ''' that take 0 or 1.
    ''' </summary>
    Private Const FALSE_VALUE As Integer = 0
    Private Const TRUE_VALUE As Integer = 1

    ''' <summary>
    ''' LineCallbackProc sets these call flags. When SetCommMask succeeds, GetPortHandle clears
    ''' callConnected, callDialing, callRinging and callDisconnected together; callBusy and
    ''' callProceeding are not among the flags it clears.
    ''' </summary>
    Public callConnected As Boolean
    Public callDialing As Boolean
    Public callRinging As Boolean
    Public callDisconnected As Boolean
    Public linesOpened As Boolean
    Public useOverlapped As Boolean
    ''' <summary>
    ''' CRC16 and KCRC16 both write their result here and overwrite all three fields on each call.
    ''' The high and low bytes must therefore be read before another checksum is computed.
    ''' </summary>
    Public _crcValue As Integer
    Public _crcLow, _crcHigh As Byte

    ''' <summary>
    ''' These are bits of the status word that GetCommModemStatus returns, and they are tested with
    ''' And. For example, a status of &amp;H30 has both CTS and DSR on.
    ''' </summary>
    Friend Const MS_CTS_ON As Integer = &H10
    Friend Const MS_DSR_ON As Integer = &H20

    ''' <summary>
    ''' State shared by the component and its transfer engines, one member for each value.
    ''' </summary>
    Public IConnected, XferAborted, FileTXinProgress, TAPI_ConnectionOpen As Boolean
    Public TimeOutCount, SendFileCount, FileSize, XferFileBytes As Integer
    Public DstFile, XferFileName, FileName As String
    Public SZBuffer As String = ""
    ''' <summary>
    ''' ReadData replaces this array with a new one on every call, so a reference kept from an
    ''' earlier read still points to the old bytes.
    ''' </summary>
    Public ComRxBuffer() As Byte
    Friend _rxByte(0) As Byte
    Friend _packetType As Byte
    Friend _rxSequence, SequenceNumber, _txLength, _byteCount, _endOfFile, _bufferIndex, _bufferFill As Integer
    Friend _decodedLength, _totalRead As Integer
    ''' <summary>
    ''' VB array bounds are upper bounds, so _commandData has 5001 elements, indexes 0 to 5000. Rxb
    ''' and SendBuffer on the next line hold four bytes each.
    ''' </summary>
    Friend _commandData(5000) As Byte
    Friend Rxb(3), SendBuffer(3) As Byte
    Friend ResponseCode, DownState, CommandCode, WriteState, ByteIn, BytesRead, RxSubpacketLength, WriteOffset As Integer
    Friend FileIndex, SendFileIndex, LastPack, BlockLength, State, BACKUP, Mode As Integer
    Friend CanFC32, EscCtl, Esc8 As Boolean
    Public OKtoConnect, AutoAnswer, callReplyReceived, callProceeding, callBusy, replyError, lineWarning, NoDCD, NoCarrier As Boolean
    Public CloseFlag, DcdFlag, CtsFlag, m_NowDSR, RingFlag As Boolean
    ''' <summary>
    ''' Holds -1 until a DISCONNECTED call state arrives. From then on it holds that state's
    ''' dwParam2, the disconnect mode.
    ''' </summary>
    Public DisconnectMode As Integer = -1
    Friend Established, RemoteAbort, TransferDone, EnableHardwareFlow, EnableSoftwareFlow, ExtraDelay, IsRecursive As Boolean
    Friend ComL, LineString, XferErrMsg, StatusText, StatusMessage As String
    Friend SendSize, ReceiveSize, ErrorNum, ErrorCount, NonCANCount, PacketCount, EncodedLength, CurFileLen As Integer
    Friend FileOffset, BlockSize, SavedSendLength, TotalBytesSent, FileBytesSent, BytesWritten As Integer

    ''' <summary>
    ''' With sequential layout and Pack:=1 the fields sit back to back. DialParams is embedded by
    ''' value, so its 16 bytes lie between dwAddressID and dwOrigAddressSize.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1, CharSet:=CharSet.Ansi)> _
    Friend Structure LineCallParams

        Dim dwTotalSize As Integer
        Dim dwBearerMode As Integer
        Dim dwMinRate As Integer
        Dim dwMaxRate As Integer
        Dim dwMediaMode As Integer
        Dim dwCallParamFlags As Integer
        Dim dwAddressMode As Integer
        Dim dwAddressID As Integer
        Dim DialParams As DialParams2
        Dim dwOrigAddressSize As Integer
        Dim dwOrigAddressOffset As Integer
        Dim dwDisplayableAddressSize As Integer
        Dim dwDisplayableAddressOffset As Integer
        Dim dwCalledPartySize As Integer
        Dim dwCalledPartyOffset As Integer
        Dim dwCommentSize As Integer
        Dim dwCommentOffset As Integer
        Dim dwUserUserInfoSize As Integer
        Dim dwUserUserInfoOffset As Integer
        Dim dwHighLevelCompSize As Integer
        Dim dwHighLevelCompOffset As Integer
        Dim dwLowLevelCompSize As Integer
        Dim dwLowLevelCompOffset As Integer
        Dim dwDevSpecificSize As Integer
        Dim dwDevSpecificOffset As Integer
        Dim dwPredictiveAutoTransferStates As Integer
        Dim dwTargetAddressSize As Integer
        Dim dwTargetAddressOffset As Integer
        Dim dwSendingFlowspecSize As Integer
        Dim dwSendingFlowspecOffset As Integer
        Dim dwReceivingFlowspecSize As Integer
        Dim dwReceivingFlowspecOffset As Integer
        Dim dwDeviceClassSize As Integer
        Dim dwDeviceClassOffset As Integer
        Dim dwDeviceConfigSize As Integer
        Dim dwDeviceConfigOffset As Integer
        Dim dwCallDataSize As Integer
        Dim dwCallDataOffset As Integer
        Dim dwNoAnswerTimeout As Integer
        Dim dwCallingPartyIDSize As Integer
        Dim dwCallingPartyIDOffset As Integer

    End Structure

    ''' <summary>
    ''' Four Integers, 16 bytes. This structure is embedded by value once in LineCallParams and
    ''' three times in LineDevCaps.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1, CharSet:=CharSet.Ansi)> _
    Friend Structure DialParams2

        Dim dwDialPause As Integer
        Dim dwDialSpeed As Integer
        Dim dwDigitDuration As Integer
        Dim dwWaitForDialtone As Integer

    End Structure

    ''' <summary>
    ''' The fixed fields are followed by a 1024-byte inline area where TAPI places the
    ''' variable-length parts. Each *Offset field counts from the start of the whole structure, not
    ''' from the start of vbByteBuffer.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Friend Structure LineDevCaps
        Public dwTotalSize As Integer
        Public dwNeededSize As Integer
        Public dwUsedSize As Integer
        Public dwProviderInfoSize As Integer
        Public dwProviderInfoOffset As Integer
        Public dwSwitchInfoSize As Integer
        Public dwSwitchInfoOffset As Integer
        Public dwPermanentLineID As Integer
        Public dwLineNameSize As Integer
        Public dwLineNameOffset As Integer
        Public dwStringFormat As Integer
        Public dwAddressModes As Integer
        Public dwNumAddresses As Integer
        Public dwBearerModes As Integer
        Public dwMaxRate As Integer
        Public dwMediaModes As Integer
        Public dwGenerateToneModes As Integer
        Public dwGenerateToneMaxNumFreq As Integer
        Public dwGenerateDigitModes As Integer
        Public dwMonitorToneMaxNumFreq As Integer
        Public dwMonitorToneMaxNumEntries As Integer
        Public dwMonitorDigitModes As Integer
        Public dwGatherDigitsMinTimeout As Integer
        Public dwGatherDigitsMaxTimeout As Integer
        Public dwMedCtlDigitMaxListSize As Integer
        Public dwMedCtlMediaMaxListSize As Integer
        Public dwMedCtlToneMaxListSize As Integer
        Public dwMedCtlCallStateMaxListSize As Integer
        Public dwDevCapFlags As Integer
        Public dwMaxNumActiveCalls As Integer
        Public dwAnswerMode As Integer
        Public dwRingModes As Integer
        Public dwLineStates As Integer
        Public dwUUIAcceptSize As Integer
        Public dwUUIAnswerSize As Integer
        Public dwUUIMakeCallSize As Integer
        Public dwUUIDropSize As Integer
        Public dwUUISendUserUserInfoSize As Integer
        Public dwUUICallInfoSize As Integer
        Public MinDialParams As DialParams2
        Public MaxDialParams As DialParams2
        Public DefaultDialParams As DialParams2
        Public dwNumTerminals As Integer
        Public dwTerminalCapsSize As Integer
        Public dwTerminalCapsOffset As Integer
        Public dwTerminalTextEntrySize As Integer
        Public dwTerminalTextSize As Integer
        Public dwTerminalTextOffset As Integer
        Public dwDevSpecificSize As Integer
        Public dwDevSpecificOffset As Integer
        Public dwLineFeatures As Integer
        Public dwSettableDevStatus As Integer
        Public dwDeviceClassesSize As Integer
        Public dwDeviceClassesOffset As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=1024)> _
        Public vbByteBuffer() As Byte

        ''' <summary>
        ''' An array field in a structure starts as Nothing, so this must run before the structure
        ''' is passed. New Byte(1024) creates 1025 elements, indexes 0 to 1024.
        ''' </summary>
        Public Sub Initialize()
            vbByteBuffer = New Byte(1024) {}
        End Sub
    End Structure

    ''' <summary>
    ''' The six header Integers take 24 bytes, which is VARSTRING_FIXED_SIZE. A returned string that
    ''' starts dwStringOffset bytes into the structure therefore begins at
    ''' StringBuffer(dwStringOffset - 24).
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Friend Structure VarString
        Friend dwTotalSize As Integer
        Friend dwNeededSize As Integer
        Friend dwUsedSize As Integer
        Friend dwStringFormat As Integer
        Friend dwStringSize As Integer
        Friend dwStringOffset As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=1024)> _
        Public StringBuffer() As Byte

        Public Sub Initialize()
            StringBuffer = New Byte(1024) {}
        End Sub
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Friend Structure TerminalDevice
        Public dwTermDev As Integer
        Friend dwTermModes As Integer
        Friend dwTermSharing As Integer
    End Structure

    ''' <summary>
    ''' The field order follows the Win32 COMSTAT: one Integer of status bits, then the byte counts
    ''' of the input and output queues. GetAvailDataCount reads cbInQue from it.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Friend Structure ComStat
        Public fBitFields As Integer
        Public cbInQue As Integer
        Public cbOutQue As Integer
    End Structure

    ''' <summary>
    ''' Five 4-byte fields, 20 bytes in all. hEvent is the event that is signalled when the
    ''' operation completes. Because handles are held as Integer, this layout, like the others here,
    ''' matches a 32-bit process.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Friend Structure Overlapped
        Friend Internal As Integer
        Friend InternalHigh As Integer
        Friend Offset As Integer
        Friend OffsetHigh As Integer
        Friend hEvent As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Friend Structure LineInitializeExParams
        Public dwTotalSize As Integer
        Public dwNeededSize As Integer
        Public dwUsedSize As Integer
        Public dwOptions As Integer
        Public hEvent As Integer
        Public dwCompletionKey As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Private Structure LineExtensionId
        Friend dwExtensionID0 As Integer
        Friend dwExtensionID1 As Integer
        Friend dwExtensionID2 As Integer
        Friend dwExtensionID3 As Integer
    End Structure

    ''' <summary>
    ''' Unlike the Pack:=1 structures around it, Pack:=8 lets the fields keep their natural
    ''' alignment, so the marshaler can add padding, for example after the final Short.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=8)> _
    Friend Structure CommPacket
        Friend dwSize As Integer
        Friend wVersion As Short
        Friend wReserved As Short
        Friend dcb As DeviceControlBlock
        Friend dwProviderSubType As Integer
        Friend dwProviderOffset As Integer
        Friend dwProviderSize As Integer
        Friend wcProviderData As Short
    End Structure

    ''' <summary>
    ''' Under the default Ansi character set each Char field marshals as one byte. That gives 4 + 4
    ''' + 4 + 2 + 2 + 2 + 1 + 1 + 1 + 5 + 2 = 28 bytes, the size that Win32 expects to find in
    ''' DCBlength.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Friend Structure DeviceControlBlock
        Friend DCBlength As Integer
        Friend BaudRate As Integer
        Friend fBitFields As Integer
        Friend wReserved As Short
        Friend XonLim As Short
        Friend XoffLim As Short
        Friend ByteSize As Byte
        Friend Parity As Byte
        Friend StopBits As Byte
        Friend XonChar As Char
        Friend XoffChar As Char
        Friend ErrorChar As Char
        Friend EofChar As Char
        Friend EvtChar As Char
        Friend wReserved1 As Short
    End Structure

    ''' <summary>
    ''' Five millisecond values in COMMTIMEOUTS order. They decide how long the non-overlapped
    ''' ReadFile in ReadDataVar waits before it returns with fewer bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Friend Structure CommTimeouts
        Friend ReadIntervalTimeout As Integer
        Friend ReadTotalTimeoutMultiplier As Integer
        Friend ReadTotalTimeoutConstant As Integer
        Friend WriteTotalTimeoutMultiplier As Integer
        Friend WriteTotalTimeoutConstant As Integer
    End Structure

    ''' <summary>
    ''' The TAPI line functions return 0 on success or a negative LINEERR code on immediate failure.
    ''' Asynchronous ones such as lineMakeCall, lineAnswer and lineDrop instead return a positive
    ''' request ID, and a LINE_REPLY reaches LineCallbackProc when the request completes.
    ''' </summary>
    <DllImportAttribute("tapi32.dll", EntryPoint:="lineOpen", SetLastError:=True)> _
    Private Function lineOpen(ByVal hLineApp As Integer, ByVal deviceId As Integer, ByRef hLine As Integer, ByVal apiVersion As Integer, ByVal extVersion As Integer, ByVal callbackInstance As Integer, ByVal privileges As Integer, ByVal mediaModes As Integer, ByRef callParams As LineCallParams) As Integer
    End Function

    <DllImportAttribute("tapi32.dll", EntryPoint:="lineTranslateDialog", SetLastError:=True)> _
    Private Function lineTranslateDialog(ByVal hLineApp As Integer, ByVal deviceId As Integer, ByVal apiVersion As Integer, ByVal hwndOwner As Integer, ByVal addressIn As String) As Integer
    End Function
    <DllImportAttribute("tapi32.dll", EntryPoint:="lineShutdown", SetLastError:=True)> _
    Private Function lineShutdown(ByVal hLineApp As Integer) As Integer
    End Function
    <DllImportAttribute("tapi32.dll", EntryPoint:="lineMakeCall", SetLastError:=True)> _
    Private Function lineMakeCall(ByVal hLine As Integer, ByRef hCall As Integer, ByVal destAddress As String, ByVal countryCode As Integer, ByRef callParams As LineCallParams) As Integer
    End Function
    <DllImportAttribute("tapi32.dll", EntryPoint:="lineAnswer", SetLastError:=True)> _
    Private Function lineAnswer(ByVal hCall As Integer, ByVal userUserInfo As String, ByVal size As Integer) As Integer
    End Function
    <DllImportAttribute("tapi32.dll", EntryPoint:="lineDeallocateCall", SetLastError:=True)> _
    Private Function lineDeallocateCall(ByVal hCall As Integer) As Integer
    End Function
    <DllImportAttribute("tapi32.dll", EntryPoint:="lineDrop", SetLastError:=True)> _
    Private Function lineDrop(ByVal hCall As Integer, ByVal userUserInfo As String, ByVal size As Integer) As Integer
    End Function
    <DllImportAttribute("tapi32.dll", EntryPoint:="lineGetIcon", SetLastError:=True)> _
    Private Function lineGetIcon(ByVal deviceId As Integer, ByVal deviceClass As Integer, ByRef hIcon As Integer) As Integer
    End Function
    <DllImportAttribute("tapi32.dll", EntryPoint:="lineNegotiateAPIVersion", SetLastError:=True)> _
    Private Function lineNegotiateAPIVersion(ByVal hLineApp As Integer, ByVal deviceId As Integer, ByVal apiLowVersion As Integer, ByVal apiHighVersion As Integer, ByRef apiVersion As Integer, ByRef extensionId As LineExtensionId) As Integer
    End Function
    <DllImportAttribute("tapi32.dll", EntryPoint:="lineGetID", SetLastError:=True)> _
    Private Function lineGetID(ByVal hLine As Integer, ByVal addressId As Integer, ByVal hCall As Integer, ByVal selectMode As Integer, ByRef deviceId As VarString, ByVal deviceClass As String) As Integer
    End Function

    ''' <summary>
    ''' Asks TAPI for the comm handle of the call in _callHandle, using the device class text from
    ''' Messages. On success it decodes the handle from the returned VarString into _portHandle and
    ''' turns on every comm event. When lineGetID fails it does nothing, so _portHandle keeps
    ''' whatever value it had before.
    ''' </summary>
    Private Sub GetPortHandle()
        Dim callParams As LineCallParams
        Dim varStr As VarString
        Dim result As Integer
        Dim offset, index As Integer
        callParams.dwTotalSize = Len(callParams)
        callParams.dwBearerMode = 64
        callParams.dwCallParamFlags = 2  'LINECALLPARAMFLAGS_IDLE
        callParams.dwAddressMode = 1  'LINEADDRESSMODE_ADDRESSID
        callParams.dwAddressID = 0
        callParams.dwOrigAddressSize = 0
        callParams.dwOrigAddressOffset = 0
        callParams.DialParams.dwDialSpeed = 0
        callParams.DialParams.dwDigitDuration = 0
        callParams.DialParams.dwDialPause = 0
        callParams.DialParams.dwWaitForDialtone = 0
        ' Initialize gives StringBuffer an array for the marshaler to fill. dwTotalSize of 1048 is
        ' the 24-byte header plus the 1024-byte inline buffer, which tells TAPI how much room it
        ' has to write into.
        varStr.Initialize()
        varStr.dwTotalSize = 1048
        varStr.dwStringFormat = 4

        ' Select mode 4 is the call-level selection, so TAPI looks up the device through the call
        ' handle and ignores the address ID. _callHandle must already name the connected call when
        ' this runs.
        result = lineGetID(_lineHandle, 0, _
                           _callHandle, _
                           4, varStr, Messages.GetText(3394))
        If result = 0 Then
            ' dwStringOffset counts from the start of the structure, while StringBuffer begins
            ' after the 24-byte header, so subtracting 24 gives the index of the string's first
            ' byte.
            offset = varStr.dwStringOffset - 24
            result = 0
            ' Builds a little-endian 32-bit value by working from the highest byte down. For
            ' example, bytes 52, 1, 0, 0 at offset to offset + 3 give 0, then 0, then 1, then 256
            ' × 1 + 52 = 308.
            For index = 1 To 4
                result = 256 * result + varStr.StringBuffer(offset + 4 - index)
            Next index

            _portHandle = result

            ' SetCommMask returns nonzero on success. Only in that case are the four call flags
            ' cleared.
            Dim maskResult As Integer = SetCommMask(_portHandle, EV_ALL)

            If maskResult <> 0 Then
                callConnected = False
                callDialing = False
                callRinging = False
                callDisconnected = False
            End If
        End If
    End Sub


    ''' <summary>
    ''' TAPI holds on to the callback delegate passed here. The delegate must stay referenced from
    ''' managed code for as long as the line application is open, otherwise the garbage collector
    ''' may free it while TAPI still calls it.
    ''' </summary>
    <DllImportAttribute("tapi32.dll", EntryPoint:="lineInitialize", SetLastError:=True)> _
    Private Function lineInitialize(ByRef hLineApp As Integer, ByVal hInstance As Integer, ByVal lineCallback As LorroRel.DG_LineCallbackProc, ByVal friendlyAppName As String, ByRef numDevs As Integer) As Integer
    End Function
    <DllImportAttribute("tapi32.dll", EntryPoint:="lineInitializeEx", SetLastError:=True)> _
    Private Function lineInitializeEx(ByRef hLineApp As Integer, ByVal hInstance As Integer, ByVal lineCallback As LorroRel.DG_LineCallbackProc, ByVal friendlyAppName As String, ByRef numDevs As Integer, ByVal apiVersion As Integer, ByRef initParams As LineInitializeExParams) As Integer
    End Function
    <DllImportAttribute("tapi32.dll", EntryPoint:="lineGetDevCaps", SetLastError:=True)> _
    Private Function lineGetDevCaps(ByVal hLineApp As Integer, ByVal deviceId As Integer, ByVal apiVersion As Integer, ByVal extVersion As Integer, ByRef devCaps As LineDevCaps) As Integer
    End Function
    <DllImportAttribute("tapi32.dll", EntryPoint:="lineConfigDialog", SetLastError:=True)> _
    Private Function lineConfigDialog(ByVal deviceId As Integer, ByVal hwndOwner As Integer, ByVal deviceClass As String) As Integer
    End Function
    <DllImportAttribute("tapi32.dll", EntryPoint:="lineClose", SetLastError:=True)> _
    Private Function lineClose(ByVal hLine As Integer) As Integer
    End Function
    '--------------------------------------------------------------------------
    Public Function GetLineErrString(ByVal lparam As Integer) As String
        'this value should be occurring within the LINEERR space
        Select Case lparam
            ' Each LINEERR code is matched to its own message text. Any other value, including 0
            ' and positive request IDs, falls through the Case Else to the Return after End
            ' Select.
            Case LINEERR_ALLOCATED : Return Messages.GetText(1)
            Case LINEERR_BADDEVICEID : Return Messages.GetText(PHONE_CREATE)
            Case LINEERR_BEARERMODEUNAVAIL : Return Messages.GetText(47)
            Case LINEERR_CALLUNAVAIL : Return Messages.GetText(86)
            Case LINEERR_COMPLETIONOVERRUN : Return Messages.GetText(111)
            Case LINEERR_CONFERENCEFULL : Return Messages.GetText(148)
            Case LINEERR_DIALBILLING : Return Messages.GetText(179)
            Case LINEERR_DIALDIALTONE : Return Messages.GetText(204)
            Case LINEERR_DIALPROMPT : Return Messages.GetText(231)
            Case LINEERR_DIALQUIET : Return Messages.GetText(254)
            Case LINEERR_INCOMPATIBLEAPIVERSION : Return Messages.GetText(275)
            Case LINEERR_INCOMPATIBLEEXTVERSION : Return Messages.GetText(324)
            Case LINEERR_INIFILECORRUPT : Return Messages.GetText(373)
            Case LINEERR_INUSE : Return Messages.GetText(406)
            Case LINEERR_INVALADDRESS : Return Messages.GetText(419)
            Case LINEERR_INVALADDRESSID : Return Messages.GetText(450)
            Case LINEERR_INVALADDRESSMODE : Return Messages.GetText(487)
            Case LINEERR_INVALADDRESSSTATE : Return Messages.GetText(528)
            Case LINEERR_INVALAPPHANDLE : Return Messages.GetText(571)
            Case LINEERR_INVALAPPNAME : Return Messages.GetText(608)
            Case LINEERR_INVALBEARERMODE : Return Messages.GetText(641)
            Case LINEERR_INVALCALLCOMPLMODE : Return Messages.GetText(680)
            Case LINEERR_INVALCALLHANDLE : Return Messages.GetText(737)
            Case LINEERR_INVALCALLPARAMS : Return Messages.GetText(776)
            Case LINEERR_INVALCALLPRIVILEGE : Return Messages.GetText(815)
            Case LINEERR_INVALCALLSELECT : Return Messages.GetText(860)
            Case LINEERR_INVALCALLSTATE : Return Messages.GetText(899)
            Case LINEERR_INVALCALLSTATELIST : Return Messages.GetText(936)
            Case LINEERR_INVALCARD : Return Messages.GetText(983)
            Case LINEERR_INVALCOMPLETIONID : Return Messages.GetText(1008)
            Case LINEERR_INVALCONFCALLHANDLE : Return Messages.GetText(1051)
            Case LINEERR_INVALCONSULTCALLHANDLE : Return Messages.GetText(1100)
            Case LINEERR_INVALCOUNTRYCODE : Return Messages.GetText(1155)
            Case LINEERR_INVALDEVICECLASS : Return Messages.GetText(1196)
            Case LINEERR_INVALDEVICEHANDLE : Return Messages.GetText(1237)
            Case LINEERR_INVALDIGITLIST : Return Messages.GetText(1280)
            Case LINEERR_INVALDIGITMODE : Return Messages.GetText(1317)
            Case LINEERR_INVALDIGITS : Return Messages.GetText(1354)
            Case LINEERR_INVALEXTVERSION : Return Messages.GetText(1383)
            Case LINEERR_INVALGROUPID : Return Messages.GetText(1422)
            Case LINEERR_INVALLINEHANDLE : Return Messages.GetText(1455)
            Case LINEERR_INVALLINESTATE : Return Messages.GetText(1494)
            Case LINEERR_INVALLOCATION : Return Messages.GetText(1531)
            Case LINEERR_INVALMEDIALIST : Return Messages.GetText(1564)
            Case LINEERR_INVALMEDIAMODE : Return Messages.GetText(1601)
            Case LINEERR_INVALMESSAGEID : Return Messages.GetText(1638)
            Case LINEERR_INVALPARAM : Return Messages.GetText(1675)
            Case LINEERR_INVALPARKID : Return Messages.GetText(1702)
            Case LINEERR_INVALPARKMODE : Return Messages.GetText(1733)
            Case LINEERR_INVALPOINTER : Return Messages.GetText(1768)
            Case LINEERR_INVALPRIVSELECT : Return Messages.GetText(1799)
            Case LINEERR_INVALRATE : Return Messages.GetText(1838)
            Case LINEERR_INVALREQUESTMODE : Return Messages.GetText(1863)
            Case LINEERR_INVALTERMINALID : Return Messages.GetText(1904)
            Case LINEERR_INVALTERMINALMODE : Return Messages.GetText(1943)
            Case LINEERR_INVALTIMEOUT : Return Messages.GetText(1986)
            Case LINEERR_INVALTONE : Return Messages.GetText(2019)
            Case LINEERR_INVALTONELIST : Return Messages.GetText(2044)
            Case LINEERR_INVALTONEMODE : Return Messages.GetText(2079)
            Case LINEERR_INVALTRANSFERMODE : Return Messages.GetText(2114)
            Case LINEERR_LINEMAPPERFAILED : Return Messages.GetText(2157)
            Case LINEERR_NOCONFERENCE : Return Messages.GetText(2194)
            Case LINEERR_NODEVICE : Return Messages.GetText(2221)
            Case LINEERR_NODRIVER : Return Messages.GetText(2240)
            Case LINEERR_NOMEM : Return Messages.GetText(2259)
            Case LINEERR_NOREQUEST : Return Messages.GetText(2278)
            Case LINEERR_NOTOWNER : Return Messages.GetText(2299)
            Case LINEERR_NOTREGISTERED : Return Messages.GetText(2318)
            Case LINEERR_OPERATIONFAILED : Return Messages.GetText(2347)
            Case LINEERR_OPERATIONUNAVAIL : Return Messages.GetText(2380)
            Case LINEERR_RATEUNAVAIL : Return Messages.GetText(2423)
            Case LINEERR_RESOURCEUNAVAIL : Return Messages.GetText(2456)
            Case LINEERR_REQUESTOVERRUN : Return Messages.GetText(2497)
            Case LINEERR_STRUCTURETOOSMALL : Return Messages.GetText(2528)
            Case LINEERR_TARGETNOTFOUND : Return Messages.GetText(2567)
            Case LINEERR_TARGETSELF : Return Messages.GetText(2600)
            Case LINEERR_UNINITIALIZED : Return Messages.GetText(2623)
            Case LINEERR_USERUSERINFOTOOBIG : Return Messages.GetText(2650)
            Case LINEERR_REINIT : Return Messages.GetText(2693)
            Case LINEERR_ADDRESSBLOCKED : Return Messages.GetText(2708)
            Case LINEERR_BILLINGREJECTED : Return Messages.GetText(2739)
            Case LINEERR_INVALFEATURE : Return Messages.GetText(2772)
            Case LINEERR_NOMULTIPLEINSTANCE : Return Messages.GetText(2803)

            Case Else
                'beyond valid LINEERR space
        End Select
        Return Messages.GetText(2844)
    End Function

    ''' <summary>
    ''' Matches one exact call state and returns its message text. A combined or unknown value
    ''' returns the Case Else text instead.
    ''' </summary>
    Public Function GetLineStateString(ByVal state As Integer) As String
        Select Case state

            Case LINECALLSTATE_IDLE : Return Messages.GetText(2871)
            Case LINECALLSTATE_OFFERING : Return Messages.GetText(2880)
            Case LINECALLSTATE_ACCEPTED : Return Messages.GetText(2907)
            Case LINECALLSTATE_DIALTONE : Return Messages.GetText(2924)
            Case LINECALLSTATE_DIALING : Return Messages.GetText(2961)
            Case LINECALLSTATE_RINGBACK : Return Messages.GetText(2976)
            Case LINECALLSTATE_BUSY : Return Messages.GetText(3013)
            Case LINECALLSTATE_SPECIALINFO : Return Messages.GetText(3040)
            Case LINECALLSTATE_CONNECTED : Return Messages.GetText(3067)
            Case LINECALLSTATE_PROCEEDING : Return Messages.GetText(3086)
            Case LINECALLSTATE_ONHOLD : Return Messages.GetText(3107)
            Case LINECALLSTATE_CONFERENCED : Return Messages.GetText(3122)
            Case LINECALLSTATE_ONHOLDPENDCONF : Return Messages.GetText(3169)
            Case LINECALLSTATE_ONHOLDPENDTRANSFER : Return Messages.GetText(3218)
            Case LINECALLSTATE_DISCONNECTED : Return Messages.GetText(3243)
            Case LINECALLSTATE_UNKNOWN : Return Messages.GetText(3268)
            Case Else : Return Messages.GetText(3305)

        End Select


    End Function

    ''' <summary>
    ''' 8 is PURGE_RXCLEAR, which discards the bytes waiting in the input queue and leaves the
    ''' output queue alone. The bytes DataPort holds are dropped too. The return value is ignored.
    ''' </summary>
    Public Sub ClearInput()
        PurgeComm(_portHandle, 8)
        DataPort.BufferCount = 0
        DataPort.BufferPosition = 0
    End Sub

    ''' <summary>
    ''' ClearCommError both reports the input queue length and clears any error state on the port,
    ''' and Win32 keeps port I/O stopped until that error state is cleared. Its return value is
    ''' ignored. If the call fails, stat keeps its zeroed default and the count comes out as 0.
    ''' </summary>
    Public Function GetAvailDataCount() As Integer
        Dim stat As ComStat
        Dim errors As Integer
        Dim result As Integer = ClearCommError(_portHandle, errors, stat)
        Dim count As Integer = 0
        If stat.cbInQue <> 0 Then
            count = stat.cbInQue
        End If
        Return count
    End Function

    ''' <summary>
    ''' Returns an array of length + 1 elements. Only the first bytesRead of them are filled and the
    ''' rest stay 0, and the count actually read is not returned. Asking for no more than
    ''' GetAvailDataCount reported keeps every byte that was asked for already waiting in the queue.
    ''' </summary>
    Public Function ReadDataVar(ByVal length As Integer) As Byte()
        Dim bytesRead As Integer
        Dim buffer(length) As Byte
        Dim waitResult, result As Integer
        ' The buffer stays pinned while an overlapped read may still write into it.
        Dim pinned As GCHandle = GCHandle.Alloc(buffer, GCHandleType.Pinned)
        If useOverlapped Then
            result = ReadFileOverlapped(_portHandle, buffer, length, bytesRead, _readOverlapped)
        Else
            ' With a null overlapped pointer, ReadFile blocks until length bytes arrive or the
            ' CommTimeouts limits expire.
            result = ReadFile(_portHandle, buffer, length, bytesRead, 0)
        End If
        ' A failed read that is not pending, and any failed read without overlapped I/O, skips the
        ' wait and returns the buffer as it stands.
        If result = 0 And useOverlapped Then
            If Marshal.GetLastWin32Error() = ERROR_IO_PENDING Then
                ' Waits at most 500 ms. A return of 0, meaning the event was signalled, leads to
                ' GetOverlappedResult, and its last argument of 0 means it does not wait again.
                ' Otherwise the read is cancelled and waited for, so it writes nothing later and
                ' the next read finds _readOverlapped free.
                waitResult = WaitForSingleObject(_readOverlapped.hEvent, 500)
                If waitResult = 0 Then
                    GetOverlappedResult(_portHandle, _readOverlapped, bytesRead, 0)
                Else
                    CancelIo(_portHandle)
                    GetOverlappedResult(_portHandle, _readOverlapped, bytesRead, 1)
                End If
            End If
        End If
        pinned.Free()
        Return buffer
    End Function

    <DllImportAttribute("kernel32.dll", EntryPoint:="CopyMemory", SetLastError:=True)> _
    Private Sub CopyMemory(ByVal destination As Integer, ByVal source As Integer, ByVal length As Integer)
    End Sub
    <DllImportAttribute("KERNEL32.dll", EntryPoint:="LocalAlloc", SetLastError:=True)> _
    Private Function LocalAlloc(ByVal flags As Integer, ByVal bytes As Integer) As Integer
    End Function
    <DllImportAttribute("KERNEL32.dll", EntryPoint:="LocalFree", SetLastError:=True)> _
    Private Function LocalFree(ByVal hMem As Integer) As Integer
    End Function
    <DllImportAttribute("kernel32.dll", EntryPoint:="SetCommState", SetLastError:=True)> _
    Private Function SetCommState(ByVal hCommDev As Integer, ByRef dcb As DeviceControlBlock) As Integer
    End Function
    <DllImportAttribute("kernel32.dll", EntryPoint:="GetCommState", SetLastError:=True)> _
    Private Function GetCommState(ByVal hCommDev As Integer, ByRef dcb As DeviceControlBlock) As Integer
    End Function
    <DllImportAttribute("kernel32.dll", EntryPoint:="BuildCommDCB", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Function BuildCommDCB(ByVal definition As String, ByRef dcb As DeviceControlBlock) As Integer
    End Function
    <DllImportAttribute("kernel32.dll", EntryPoint:="SetupComm", SetLastError:=True)> _
    Private Function SetupComm(ByVal hFile As Integer, ByVal inQueue As Integer, ByVal outQueue As Integer) As Integer
    End Function
    <DllImportAttribute("kernel32.dll", EntryPoint:="SetCommTimeouts", SetLastError:=True)> _
    Private Function SetCommTimeouts(ByVal hFile As Integer, ByRef timeouts As CommTimeouts) As Integer
    End Function
    <DllImportAttribute("kernel32.dll", EntryPoint:="GetCommTimeouts", SetLastError:=True)> _
    Private Function GetCommTimeouts(ByVal hFile As Integer, ByRef timeouts As CommTimeouts) As Integer
    End Function

    <DllImportAttribute("kernel32.dll", EntryPoint:="ClearCommError", SetLastError:=True)> _
    Private Function ClearCommError(ByVal hFile As Integer, ByRef errors As Integer, ByRef stat As ComStat) As Integer
    End Function
    <DllImportAttribute("kernel32.dll", EntryPoint:="GetCommError", SetLastError:=True)> _
    Private Function GetCommError(ByVal hFile As Integer, ByRef stat As ComStat) As Integer
    End Function

    <DllImportAttribute("KERNEL32.dll", EntryPoint:="GetLastError", SetLastError:=True)> _
    Private Function GetLastError() As Integer
    End Function
    <DllImportAttribute("kernel32.dll", EntryPoint:="PurgeComm", SetLastError:=True)> _
    Private Function PurgeComm(ByVal hFile As Integer, ByVal flags As Integer) As Integer
    End Function
    <DllImportAttribute("kernel32.dll", EntryPoint:="EscapeCommFunction", SetLastError:=True)> _
    Private Function EscapeCommFunction(ByVal hFile As Integer, ByVal func As Integer) As Boolean
    End Function
    ''' <summary>
    ''' WriteFile and WriteFileOverlapped bind the same Win32 entry point. The first passes 0 as the
    ''' OVERLAPPED pointer for a blocking write; the second passes a reference to an Overlapped
    ''' structure.
    ''' </summary>
    <DllImportAttribute("kernel32.dll", EntryPoint:="WriteFile", SetLastError:=True)> _
    Private Function WriteFile(ByVal hFile As Integer, ByVal buffer As Byte(), ByVal bytesToWrite As Integer, ByRef bytesWritten As Integer, ByVal overlappedPtr As Integer) As Integer
    End Function
    <DllImportAttribute("kernel32.dll", EntryPoint:="WriteFile", SetLastError:=True)> _
    Private Function WriteFileOverlapped(ByVal hFile As Integer, ByVal buffer As Byte(), ByVal bytesToWrite As Integer, ByRef bytesWritten As Integer, ByRef overlappedInfo As Overlapped) As Integer
    End Function
    ''' <summary>
    ''' These two ReadFile bindings split the same way as WriteFile above. &lt;Out()&gt; copies the
    ''' bytes written by the native call back into the managed array.
    ''' </summary>
    <DllImportAttribute("kernel32.dll", EntryPoint:="ReadFile", SetLastError:=True)> _
    Private Function ReadFile(ByVal hFile As Integer, <Out()> ByVal buffer As Byte(), ByVal bytesToRead As Integer, ByRef bytesRead As Integer, ByVal overlappedPtr As Integer) As Integer
    End Function
    <DllImportAttribute("kernel32.dll", EntryPoint:="ReadFile", SetLastError:=True)> _
    Private Function ReadFileOverlapped(ByVal hFile As Integer, <Out()> ByVal buffer As Byte(), ByVal bytesToRead As Integer, ByRef bytesRead As Integer, ByRef overlappedInfo As Overlapped) As Integer
    End Function
    <DllImportAttribute("kernel32.dll", EntryPoint:="CreateFile", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Function CreateFile(ByVal fileName As String, ByVal desiredAccess As Integer, ByVal shareMode As Integer, ByVal securityAttributes As Integer, ByVal creationDisposition As Integer, ByVal flagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer
    End Function
    <DllImportAttribute("kernel32.dll", EntryPoint:="GetCommModemStatus", SetLastError:=True)> _
    Friend Function GetCommModemStatus(ByVal hFile As Integer, ByRef modemStatus As Integer) As Boolean
    End Function
    <DllImportAttribute("kernel32.dll", EntryPoint:="SetEvent", SetLastError:=True)> _
    Private Function SetEvent(ByVal hEvent As Integer) As Boolean
    End Function
    <DllImportAttribute("kernel32.dll", EntryPoint:="WaitForSingleObject", SetLastError:=True)> _
    Private Function WaitForSingleObject(ByVal hHandle As Integer, ByVal milliseconds As Integer) As Integer
    End Function
    <DllImportAttribute("kernel32.dll", EntryPoint:="GetOverlappedResult", SetLastError:=True)> _
    Private Function GetOverlappedResult(ByVal hFile As Integer, ByRef overlappedInfo As Overlapped, ByRef bytesTransferred As Integer, ByVal wait As Integer) As Integer
    End Function
    <DllImportAttribute("kernel32.dll", EntryPoint:="CancelIo", SetLastError:=True)> _
    Private Function CancelIo(ByVal hFile As Integer) As Integer
    End Function
    <DllImportAttribute("kernel32.dll", EntryPoint:="SetCommMask", SetLastError:=True)> _
    Private Function SetCommMask(ByVal hFile As Integer, ByVal eventMask As Integer) As Integer
    End Function
    <DllImportAttribute("kernel32.dll", EntryPoint:="SetCommBreak", SetLastError:=True)> _
    Private Function SetCommBreak(ByVal hFile As Integer) As Boolean
    End Function
    <DllImportAttribute("kernel32.dll", EntryPoint:="ClearCommBreak", SetLastError:=True)> _
    Private Function ClearCommBreak(ByVal hFile As Integer) As Boolean
    End Function
    ''' <summary>
    ''' TxData creates a manual-reset event (manualReset 1) that starts unsignalled. ReadFile and
    ''' WriteFile reset such an event when they start an operation, so each operation waits only on
    ''' its own completion.
    ''' </summary>
    <DllImportAttribute("kernel32.dll", EntryPoint:="CreateEvent", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Function CreateEvent(ByVal eventAttributes As Integer, ByVal manualReset As Integer, ByVal initialState As Integer, ByVal name As String) As Integer
    End Function
    <DllImportAttribute("kernel32.dll", EntryPoint:="GetFileSize", SetLastError:=True)> _
    Private Function GetFileSize(ByVal hFile As Integer, ByRef fileSizeHigh As Integer) As Integer
    End Function
    <DllImportAttribute("kernel32.dll", EntryPoint:="Sleep", SetLastError:=True)> _
    Private Sub Sleep(ByVal milliseconds As Integer)
    End Sub
    <DllImportAttribute("kernel32.dll", EntryPoint:="SetFilePointer", SetLastError:=True)> _
    Private Function SetFilePointer(ByVal hFile As Integer, ByVal distanceToMove As Integer, ByVal distanceToMoveHigh As Integer, ByVal moveMethod As Integer) As Integer
    End Function
    <DllImportAttribute("kernel32.dll", EntryPoint:="FlushFileBuffer", SetLastError:=True)> _
    Private Function FlushFileBuffer(ByVal hFile As Integer) As Integer
    End Function

    ''' <summary>
    ''' VB array bounds are upper bounds, so _readBuffer and _writeBuffer hold 4097 bytes each.
    ''' GoodReadFile fills one or the other depending on its flag, CRC16 and KCRC16 read whichever
    ''' one InCRC selects, TxData sends from _readBuffer and GoodWriteFile writes out _writeBuffer.
    ''' </summary>
    Friend _frameBuffer(5000) As Byte
    Friend _packetBuffer(4096) As Byte
    Friend _readBuffer(4096) As Byte
    Friend _writeBuffer(4096) As Byte
    Friend _fileNames(1000) As String
    Friend _crcTable(255) As Integer
    Friend _lengthBytes(4) As Byte

    ''' <summary>
    ''' Reads count bytes from the current position of _fileHandle into _readBuffer when flag is
    ''' False, or into _writeBuffer when it is True, starting at StartPos and working in chunks of
    ''' 1200 bytes. StartPos + count must fit within the 4097-byte target. Returns the sum of the
    ''' byte counts ReadFile reported, so a read that hits end of file returns less than count, and
    ''' a count of 0 returns 0.
    ''' </summary>
    Function GoodReadFile(ByVal StartPos As Integer, ByVal count As Integer, flag As Boolean) As Integer
        Dim chunkIndex As Integer
        Dim readResult As Integer
        Dim chunkSize As Integer
        Dim totalRead As Integer
        Dim Looptimes, bytesRead, remainder, remaining As Integer
        chunkSize = 1200
        remaining = count
        If remaining = 0 Then
            GoodReadFile = 0
            Return GoodReadFile
        Else
            ' Looptimes is count divided by 1200, rounded up. For example, 2500 gives 2 with a
            ' remainder of 100, and the remainder raises it to 3.
            Looptimes = remaining \ chunkSize
            remainder = remaining Mod chunkSize
            If remainder <> 0 Then
                Looptimes = Looptimes + 1
            End If
            totalRead = 0
            ReDim _chunkBuffer(chunkSize - 1)
            ' The loop handles all chunks but the last, which is read after the loop even when it
            ' is a full 1200 bytes. For a count of 2400 the loop runs once, and the second 1200
            ' bytes come from the block after it.
            For chunkIndex = 1 To Looptimes - 1
                readResult = ReadFile(_fileHandle, _chunkBuffer, chunkSize, bytesRead, 0)
                If flag = False Then
                    ' The destination offset comes from the chunk index, not from the bytes
                    ' actually read, so chunk n always lands at StartPos + (n - 1) × 1200.
                    Array.Copy(_chunkBuffer, 0, _readBuffer, StartPos + ((chunkIndex - 1) * chunkSize), bytesRead)
                Else
                    Array.Copy(_chunkBuffer, 0, _writeBuffer, StartPos + ((chunkIndex - 1) * chunkSize), bytesRead)
                End If
                Sleep(1)
                totalRead = totalRead + bytesRead
            Next chunkIndex
            ' Since Looptimes is count divided by 1200 rounded up, (Looptimes - 1) × 1200 is
            ' always less than a nonzero count, so the block below always runs. For 2500 the
            ' values are 2400 < 2500, so the last read is 100 bytes into StartPos + 2400.
            remaining = (Looptimes - 1) * chunkSize
            If remaining < count Then
                remainder = count - (Looptimes - 1) * chunkSize
                ReDim _chunkBuffer(remainder - 1)
                readResult = ReadFile(_fileHandle, _chunkBuffer, remainder, bytesRead, 0)
                If flag = False Then
                    Array.Copy(_chunkBuffer, 0, _readBuffer, StartPos + (Looptimes - 1) * chunkSize, bytesRead)
                Else
                    Array.Copy(_chunkBuffer, 0, _writeBuffer, StartPos + (Looptimes - 1) * chunkSize, bytesRead)
                End If
                Sleep(1)
                totalRead = totalRead + bytesRead
            End If
            GoodReadFile = totalRead
            Return GoodReadFile
        End If

    End Function

    ''' <summary>
    ''' Writes _writeBuffer(StartPos) through _writeBuffer(StartPos + count - 1) to the current
    ''' position of _fileHandle, in chunks of at most 1200 bytes. StartPos + count must stay within
    ''' the 4097-byte buffer. A count of 0 writes nothing. For example, a count of 2500 gives writes
    ''' of 1200, 1200 and 100 bytes. False when a write fails or falls short, and nothing more is
    ''' written then.
    ''' </summary>
    Function GoodWriteFile(ByVal StartPos As Integer, ByVal count As Integer) As Boolean
        ' bytesWritten does double duty further down, first as WriteFile's output count and later
        ' as an offset.
        Dim chunkIndex, writeResult, bytesWritten, remainder, Looptimes As Integer
        Dim chunkSize, remaining As Integer
        GoodWriteFile = True

        chunkSize = 1200
        remaining = count
        If remaining = 0 Then
            Exit Function
        End If
        ' The chunk count rounds up as in GoodReadFile. For an exact multiple such as 2400 the
        ' loop writes one 1200-byte chunk and the block after it writes the second.
        Looptimes = remaining \ chunkSize
        If remaining Mod chunkSize <> 0 Then
            Looptimes = Looptimes + 1
        End If
        ReDim _chunkBuffer(chunkSize - 1)
        For chunkIndex = 1 To Looptimes - 1
            Sleep(1)
            Array.Copy(_writeBuffer, StartPos + ((chunkIndex - 1) * chunkSize), _chunkBuffer, 0, chunkSize)
            writeResult = WriteFile(_fileHandle, _chunkBuffer, chunkSize, bytesWritten, 0)
            ' The first failed or short write returns False at once. Chunks written before it stay
            ' in the file, and the file position has already moved past them.
            If writeResult = 0 Or bytesWritten <> chunkSize Then Return False
        Next chunkIndex
        ' bytesWritten is reused here as the offset of the last chunk, once the count WriteFile
        ' reported has been checked.
        bytesWritten = (Looptimes - 1) * chunkSize
        ' This test is always true for a nonzero count, because (Looptimes - 1) × 1200 is less
        ' than count, so the last chunk is always written here.
        If bytesWritten < remaining Then
            remainder = remaining - (Looptimes - 1) * chunkSize
            ReDim _chunkBuffer(remainder - 1)
            Array.Copy(_writeBuffer, StartPos + ((Looptimes - 1) * chunkSize), _chunkBuffer, 0, remainder)
            writeResult = WriteFile(_fileHandle, _chunkBuffer, remainder, bytesWritten, 0)
            Sleep(1)
            If writeResult = 0 Or bytesWritten <> remainder Then Return False
        End If

    End Function

    ''' <summary>
    ''' Computes a 16-bit checksum, starting from 0, over length bytes of _readBuffer (when InCRC is
    ''' False) or _writeBuffer (when True), beginning at start_index. Each byte swaps the two halves
    ''' of the running value, XORs in the byte and then folds it with three shift-and-XOR steps. For
    ''' the single byte 1: the swap gives 0, the XOR gives 1, the folds add 0, then &amp;H1000, then
    ''' &amp;H20, so the result is &amp;H1021, with _crcHigh &amp;H10 and _crcLow &amp;H21.
    ''' </summary>
    Sub CRC16(ByVal start_index As Integer, ByVal length As Integer, ByVal InCRC As Boolean)
        Dim i As Integer
        _crcValue = 0
        For i = 0 To length - 1
            ' And binds tighter than Or here, so only the shifted low byte passes through the
            ' mask. That byte is already below &H10000, so the result still swaps the two bytes of
            ' a 16-bit value.
            _crcValue = RightShift(_crcValue And &HFF00, 8) Or LeftShift(_crcValue And &HFF, 8) And MASK_16BIT
            If InCRC = False Then
                _crcValue = _crcValue Xor _readBuffer(start_index + i)
            Else
                _crcValue = _crcValue Xor _writeBuffer(start_index + i)
            End If
            ' Three folds follow. The high nibble of the low byte is XORed back into the low
            ' nibble, the low nibble is moved up to bits 12 to 15, and the low byte is moved up 5
            ' bits. Each result is masked to 16 bits.
            _crcValue = _crcValue Xor RightShift(_crcValue And &HF0, 4)
            _crcValue = _crcValue Xor (LeftShift(_crcValue And &HF, 12) And MASK_16BIT)
            _crcValue = _crcValue Xor (LeftShift(_crcValue And &HFF, 5) And MASK_16BIT)

        Next i
        ' The high and low bytes are stored separately so that a caller can place them into a
        ' frame one after the other.
        _crcHigh = CByte((RightShift(_crcValue, 8)) And &HFF)
        _crcLow = CByte(_crcValue And &HFF)
    End Sub

    ''' <summary>
    ''' Computes a different 16-bit checksum over the same buffer choice as CRC16, also starting
    ''' from 0. Each byte is processed as two 4-bit halves, low half first, shifting the running
    ''' value right. For the single byte 1: the first half gives 0 XOR 1 × 4225 = &amp;H1081, the
    ''' second gives &amp;H108 XOR &amp;H1081 = &amp;H1189, so _crcHigh is &amp;H11 and _crcLow is
    ''' &amp;H89.
    ''' </summary>
    Sub KCRC16(ByVal start_index As Integer, ByVal length As Integer, ByVal InCRC As Boolean)

        Dim i As Integer
        Dim tmp As Long
        Dim odata As Integer
        _crcValue = 0
        For i = 0 To length - 1
            If InCRC = False Then
                odata = _readBuffer(start_index + i)
            Else
                odata = _writeBuffer(start_index + i)
            End If
            ' tmp is at most 15, and 15 × 4225 = 63375, so every step stays within 16 bits and
            ' fits in the Integer _crcValue.
            tmp = (_crcValue Xor odata) And &HF
            _crcValue = RightShift(_crcValue, 4) Xor tmp * 4225
            ' The second half takes the byte's high nibble, so both nibbles of every byte count
            ' toward the result.
            tmp = (_crcValue Xor RightShift(odata, 4)) And &HF
            _crcValue = RightShift(_crcValue, 4) Xor tmp * 4225
        Next i
        _crcHigh = CByte((RightShift(_crcValue, 8)) And &HFF)
        _crcLow = CByte(_crcValue And &HFF)
    End Sub

    ''' <summary>
    ''' The overlapped writes of TxData wait on this one, apart from _readOverlapped.
    ''' </summary>
    Private _writeOverlapped As Overlapped

    ''' <summary>
    ''' Writes _readBuffer(start) through _readBuffer(start + count - 1) to the port and returns
    ''' once all of them are written, so callers may rebuild _readBuffer at once. Nothing is sent
    ''' for a count of 0 or less, or with no port open.
    ''' </summary>
    Friend Sub TxData(ByVal start As Integer, ByVal count As Integer)
        Dim written, sent As Integer
        ' If count is 0 or less, or there is no port, the Sub returns before it allocates or
        ' creates anything.
        If count <= 0 Or _portHandle <= 0 Then Exit Sub
        Dim data(count - 1) As Byte
        ' The event is created once, on first use, and kept in _writeOverlapped for every later
        ' overlapped write.
        If useOverlapped And _writeOverlapped.hEvent = 0 Then _writeOverlapped.hEvent = CreateEvent(0, 1, 0, vbNullString)
        Do While sent < count
            ' Each pass copies only the unsent tail to the front of data. For example, if 3000
            ' bytes are asked for and the first write reports 2000, the second pass copies
            ' _readBuffer(start + 2000) onward, 1000 bytes, and writes those.
            Array.Copy(_readBuffer, start + sent, data, 0, count - sent)
            written = 0
            If useOverlapped Then
                If WriteFileOverlapped(_portHandle, data, count - sent, written, _writeOverlapped) = 0 Then
                    ' Any error other than a pending write ends the Sub quietly and leaves the
                    ' rest unsent. A pending write instead waits below for its final count.
                    If Marshal.GetLastWin32Error() <> ERROR_IO_PENDING Then Exit Sub
                    ' The last argument of 1 makes GetOverlappedResult block until the write
                    ' completes, which is why the returned bytes can be reused as soon as the Sub
                    ' returns.
                    GetOverlappedResult(_portHandle, _writeOverlapped, written, 1)
                End If
            ElseIf WriteFile(_portHandle, data, count - sent, written, 0) = 0 Then
                Exit Sub
            End If
            sent = sent + written
        Loop
    End Sub

    ''' <summary>
    ''' Reads the next count received bytes into ComRxBuffer(0) through ComRxBuffer(count - 1).
    ''' </summary>
    Friend Sub ReadData(ByVal count As Integer)
        ' ReadDataVar returns count + 1 elements, so ComRxBuffer has one more slot than the count
        ' asked for, and slots beyond the bytes actually read stay 0.
        ComRxBuffer = ReadDataVar(count)
    End Sub

    ''' <summary>
    ''' The TAPI line callback. It only sets flags; MiscTimer raises the component's events.
    ''' </summary>
    Friend Sub LineCallbackProc(ByVal hDevice As Integer, ByVal dwMsg As Integer, ByVal dwCallbackInstance As Integer, ByVal dwParam1 As Integer, ByVal dwParam2 As Integer, ByVal dwParam3 As Integer)
        Select Case dwMsg
            ' For LINE_REPLY, dwParam2 is the result of the asynchronous request that completed: 0
            ' for success, otherwise a LINEERR code that GetLineErrString can turn into text.
            Case LINE_REPLY
                callReplyReceived = True
                If dwParam2 <> 0 Then replyError = True
                If isBusy Then isCancelled = True
            ' For LINE_CALLSTATE, hDevice is the call handle, dwParam1 the new state and dwParam2
            ' the detail of that state. Only the states listed below are acted on.
            Case LINE_CALLSTATE
                Select Case dwParam1
                    Case LINECALLSTATE_OFFERING
                        callRinging = True
                        ' The call is answered automatically only when both AutoAnswer and
                        ' OKtoConnect are set. The return value of lineAnswer is ignored, and its
                        ' completion later arrives as a LINE_REPLY.
                        If AutoAnswer And OKtoConnect Then
                            _callHandle = hDevice
                            lineAnswer(hDevice, vbNullString, 0)
                        End If
                    Case LINECALLSTATE_DIALING : callDialing = True
                    Case LINECALLSTATE_RINGBACK : callRinging = True
                    Case LINECALLSTATE_PROCEEDING : callProceeding = True
                    Case LINECALLSTATE_BUSY : callBusy = True
                    Case LINECALLSTATE_CONNECTED
                        ' _callHandle is set before GetPortHandle runs because GetPortHandle looks
                        ' the port up through it. Overlapped I/O is turned on only after a port
                        ' handle has been obtained, so ReadDataVar and TxData take their
                        ' overlapped paths from this point on.
                        If OKtoConnect Then
                            _callHandle = hDevice
                            GetPortHandle()
                            If _portHandle > 0 Then
                                IConnected = True
                                useOverlapped = True
                            End If
                        End If
                    Case LINECALLSTATE_DISCONNECTED
                        callDisconnected = True
                        ' DisconnectMode keeps the most recent disconnect mode until the next
                        ' DISCONNECTED state replaces it.
                        DisconnectMode = dwParam2
                    Case LINECALLSTATE_IDLE
                        If isBusy Then isCancelled = True
                        IConnected = False
                End Select
            Case LINE_CLOSE
                CloseFlag = True
            Case LINE_LINEDEVSTATE
                ' Any one of the three bits sets the warning. For example, dwParam1 = 128
                ' (OUTOFSERVICE) sets it, while 2 (RINGING) does not.
                If (dwParam1 And (LINEDEVSTATE_REINIT Or LINEDEVSTATE_OUTOFSERVICE Or LINEDEVSTATE_MAINTENANCE)) <> 0 Then lineWarning = True
        End Select
    End Sub

    ''' <summary>
    ''' Shifts right by halving offset times with integer division. For non-negative v this equals v
    ''' &gt;&gt; offset, so 0x1234 shifted by 8 gives 0x12. Integer division rounds toward zero, so
    ''' a negative v differs from an arithmetic shift: -3 shifted by 1 gives -1, not -2.
    ''' </summary>
    Public Function RightShift(ByVal v As Integer, ByVal offset As Integer) As Integer
        Dim i As Integer
        Dim tmp As Integer
        tmp = v
        For i = 1 To offset
            tmp = tmp \ 2
        Next i
        RightShift = tmp
    End Function
    ''' <summary>
    ''' Multiplies by 2 offset times, which equals v × 2^offset. Under VB's default checked
    ''' arithmetic, a result beyond the Integer range raises OverflowException instead of wrapping,
    ''' which is why CRC16 masks values down to a byte or a nibble before shifting them.
    ''' </summary>
    Public Function LeftShift(ByVal v As Integer, ByVal offset As Integer) As Integer
        Dim i As Integer
        Dim tmp As Integer
        tmp = v
        For i = 1 To offset
            tmp = tmp * 2

        Next i
        LeftShift = tmp
    End Function

End Module
End Namespace
