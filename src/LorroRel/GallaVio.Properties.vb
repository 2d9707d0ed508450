' Exposes the serial-port and modem settings of the GallaVio component as designer properties.
' Settings are kept in private fields, and actions are passed on to shared TapiCommNative state
' and native calls. Setting the write-only action properties opens or closes the port, dials or
' waits on a modem line, or starts and stops a file transfer on a worker thread. Many port actions
' first call OpenComm unless _isBusy2 is set. Modem actions need OpenLines to have filled the line
' collections and ModemSelIndex to point into them. Most reads and writes pause MiscTimer around
' each native call.
Imports System.Threading
Imports App.SerialTransfer

Namespace LorroRel
Partial Public Class GallaVio
    Inherits System.ComponentModel.Component

    'Declaration Section

    Private _isBusy2 As Boolean = False
    Private _isTransmitting As Boolean = True
    Private _receiveEnabled As Boolean = True
    Private _isCancelled As Boolean = True
    Private _isDesignMode As Boolean = False
    Private _baudRate As Int32 = 9600
    Private _dataBits As enumDataBit = enumDataBit.db8Bits
    Private _flowControl As enumFlowControl = enumFlowControl.fcNone
    Private _parity2 As enumParity = enumParity.pNone
    Private _portName As String = Messages.GetText(6036)
    Private _stopBits As enumStopBit = enumStopBit.sb1Bit
    Private _xoffChar As Byte = 19
    Private _xonChar As Byte = 17
    ''' <summary>
    ''' An upper bound of 300 gives 301 bytes, while _sendBuffer below holds a single byte.
    ''' </summary>
    Private _receiveBuffer(300) As Byte
    Private _sendBuffer(0) As Byte
    Private _commErrorCode As Int32 = 0
    Private _isPolling As Boolean = False
    Private _inputBufferSize As Int32 = 65536
    Private _outputBufferSize As Int32 = 65536
    Private _connectRequested As Boolean = False
    Private _availableCount As Int32 = 0
    Private _isAutoAnswer As Boolean = False
    ''' <summary>
    ''' Collection objects are 1-based, so the 0-based modem index used by the public members is
    ''' shifted by one when these are read. ModemCount, MakeCall and WaitForCall call OpenLines
    ''' before reading them when lines are not yet open.
    ''' </summary>
    Private _lineCollection As New Collection
    Private _deviceCollection As New Collection
    ''' <summary>
    ''' In MakeCall and WaitForCall, _callCollection supplies the line device id and
    ''' _eventCollection the line handle for the selected modem.
    ''' </summary>
    Private _callCollection As New Collection
    Private _eventCollection As New Collection

    ''' <summary>
    ''' Paused around native reads and writes and enabled once a call is set up; PortOpen(False) and
    ''' DropCall switch it off.
    ''' </summary>
    Private WithEvents MiscTimer As System.Timers.Timer

    ''' <summary>
    ''' TapiCommNative is reached through its type name, so resetting its connection and transfer
    ''' flags here affects every instance, not only the new one.
    ''' </summary>
    Public Sub New()
        TapiCommNative.OKtoConnect = False
        TapiCommNative.FileTXinProgress = False
        TapiCommNative.IConnected = False
        ' CreateEvent with these arguments gives an auto-reset event that starts non-signaled; it
        ' becomes the event for overlapped reads, unless an earlier instance made it.
        If TapiCommNative._readOverlapped.hEvent = 0 Then TapiCommNative._readOverlapped.hEvent = CreateEvent(0, 0, 0, CStr(0))
        InitializeComponent()
    End Sub

    <System.ComponentModel.DefaultValue("0"), System.ComponentModel.Category("GallaVio")> Public ReadOnly Property DSRStatus() As Int32
        Get
            Dim StatusValue As Int32

            On Error GoTo ErrorHandler
            GetCommModemStatus(TapiCommNative._portHandle, StatusValue)
            ' Assigning a Boolean to this Int32 result gives -1 when DSR is on and 0 otherwise;
            ' any error from the native call goes to ErrorHandler and reports 0.
            If (StatusValue And MS_DSR_ON) <> 0 Then
                DSRStatus = True
            Else
                DSRStatus = False
            End If

            Exit Property
ErrorHandler:
            DSRStatus = False
            Exit Property

        End Get
    End Property

    <System.ComponentModel.DefaultValue("0"), System.ComponentModel.Category("GallaVio")> Public ReadOnly Property CTSStatus() As Int16

        Get
            Dim StatusValue As Int32

            On Error GoTo ErrorHandler
            GetCommModemStatus(TapiCommNative._portHandle, StatusValue)
            ' Same test for CTS; the Boolean converts to Int16, so -1 means on and 0 means off or
            ' error.
            If (StatusValue And MS_CTS_ON) <> 0 Then
                CTSStatus = True
            Else
                CTSStatus = False
            End If

            Exit Property

ErrorHandler:
            CTSStatus = False
            Exit Property

        End Get
    End Property

    <System.ComponentModel.DefaultValue("0"), System.ComponentModel.Category("GallaVio")> Public ReadOnly Property AvailDataCount() As Int32
        Get
            ' The timer is disabled so it raises no further Elapsed events while the native count
            ' is queried.
            MiscTimer.Enabled = False
            _availableCount = TapiCommNative.GetAvailDataCount
            MiscTimer.Enabled = True
            AvailDataCount = _availableCount

        End Get
    End Property

    <System.ComponentModel.DefaultValue("9600"), System.ComponentModel.Category("GallaVio")> Public Property BaudRate() As Int32

        Get
            BaudRate = _baudRate

        End Get
        Set(ByVal Value As Int32)
            _baudRate = Value

        End Set
    End Property

    <System.ComponentModel.Category("GallaVio")> Public ReadOnly Property Connected() As Boolean

        Get
            Connected = TapiCommNative.IConnected
        End Get

    End Property

    <System.ComponentModel.DefaultValue(GetType(enumDataBit), "db8Bits")> _
    <System.ComponentModel.Category("GallaVio")> Public Property DataBits() As enumDataBit

        Get
            DataBits = _dataBits
        End Get
        Set(ByVal Value As enumDataBit)
            _dataBits = Value
        End Set
    End Property

    <System.ComponentModel.DefaultValue(GetType(enumFlowControl), "fcNone")> _
<System.ComponentModel.Category("GallaVio")> Public Property FlowControl() As enumFlowControl

        Get
            FlowControl = _flowControl
        End Get
        Set(ByVal Value As enumFlowControl)
            _flowControl = Value
        End Set
    End Property

    <System.ComponentModel.DefaultValue("65536"), System.ComponentModel.Category("GallaVio")> Public Property InputQ() As Int32
        Get
            InputQ = _inputBufferSize
        End Get
        Set(ByVal Value As Int32)
            _inputBufferSize = Value
        End Set
    End Property

    <System.ComponentModel.Category("GallaVio"), System.ComponentModel.DefaultValue("False")> _
    Public ReadOnly Property IsConnected() As Boolean
        Get

            ' Returns the same shared flag as Connected.
            IsConnected = TapiCommNative.IConnected

        End Get
    End Property

    <System.ComponentModel.Category("GallaVio")> Public ReadOnly Property InputData() As Byte()
        Get
            Dim LocData() As Byte

            ' When _isBusy2 is False, OpenComm runs first and a failure returns Nothing; when it
            ' is True that call is skipped.
            If Not _isBusy2 AndAlso Not OpenComm() Then Exit Property

            _availableCount = TapiCommNative.GetAvailDataCount()
            ' ReDim uses the count as upper bound, giving count + 1 zero bytes; when not connected
            ' that zero-filled array is returned, so 5 waiting bytes yield 6 zeros.
            ReDim LocData(_availableCount)

            If TapiCommNative.IConnected Then
                MiscTimer.Enabled = False
                ' The read result replaces the preallocated array, so its length is whatever
                ' ReadDataVar returns.
                LocData = TapiCommNative.ReadDataVar(_availableCount)
                MiscTimer.Enabled = True
            End If

            InputData = LocData

        End Get

    End Property

    <System.ComponentModel.Category("GallaVio")> Public ReadOnly Property ModemCount() As Int16

        Get
            ' The line list is filled lazily on first use, so reading this may open the lines.
            If Not TapiCommNative.linesOpened Then OpenLines()
            ModemCount = _lineCollection.Count
        End Get

    End Property

    <System.ComponentModel.DefaultValue("-1"), System.ComponentModel.Category("GallaVio")> Public Property ModemSelIndex() As Int16

        Get
            ModemSelIndex = _modemSelIndex

        End Get
        Set(ByVal Value As Int16)
            ' 0-based index into the modem lists; MakeCall and WaitForCall reject anything outside
            ' 0 to ModemCount - 1, including the default -1.
            _modemSelIndex = Value

        End Set
    End Property

    <System.ComponentModel.Category("GallaVio")> Public Property PhoneNumber() As String


        Get
            PhoneNumber = _phoneNumber

        End Get
        Set(ByVal Value As String)
            _phoneNumber = Value

        End Set
    End Property

    <System.ComponentModel.DefaultValue("0"), System.ComponentModel.Category("GallaVio")> Public Property RThreshold() As Int32

        Get
            RThreshold = _commThreshold
        End Get
        Set(ByVal Value As Int32)
            _commThreshold = Value
        End Set
    End Property

    <System.ComponentModel.Category("GallaVio")> Public WriteOnly Property OutputData() As Byte()
        Set(ByVal Value As Byte())
            Dim Datalen As Int32

            ' Nothing is sent unless already connected, and OpenComm is only tried after that
            ' check.
            If Not TapiCommNative.IConnected Then Exit Property

            If Not _isBusy2 AndAlso Not OpenComm() Then Exit Property

            Datalen = Value.Length
            ' The native read buffer doubles as the transmit staging area: bytes are copied in,
            ' then TxData is called with 0 and Datalen.
            Array.Copy(Value, TapiCommNative._readBuffer, Datalen)
            MiscTimer.Enabled = False
            TapiCommNative.TxData(0, Datalen)
            MiscTimer.Enabled = True

        End Set
    End Property

    <System.ComponentModel.Category("GallaVio")> Public WriteOnly Property OutputStringData() As String

        Set(ByVal Value As String)
            Dim ByteLen As Int16
            Dim Index As Int16

            If TapiCommNative.IConnected Then
                ByteLen = Value.Length
                If Not _isBusy2 AndAlso Not OpenComm() Then Exit Property

                For Index = 0 To ByteLen - 1
                    ' Each character becomes one byte through Convert.ToByte, which throws
                    ' OverflowException for a character code above 255; "AB" stages 65 and 66.
                    TapiCommNative._readBuffer(Index) = System.Convert.ToByte(Value(Index))
                Next
                MiscTimer.Enabled = False
                TapiCommNative.TxData(0, ByteLen)
                MiscTimer.Enabled = True

            End If
        End Set
    End Property

    <System.ComponentModel.Category("GallaVio"), System.ComponentModel.DefaultValue("65536")> Public Property OutputQ() As Int32

        Get
            OutputQ = _outputBufferSize
        End Get
        Set(ByVal Value As Int32)
            _outputBufferSize = Value
        End Set
    End Property

    <System.ComponentModel.Category("GallaVio"), System.ComponentModel.DefaultValue(GetType(enumParity), "pNone")> _
    Public Property Parity() As enumParity
        Get
            Parity = _parity2

        End Get
        Set(ByVal Value As enumParity)
            _parity2 = Value

        End Set
    End Property

    <System.ComponentModel.Category("GallaVio"), System.ComponentModel.DefaultValue("COM1")> Public Property Port() As String

        Get
            Port = _portName
        End Get
        Set(ByVal Value As String)
            _portName = Value

        End Set
    End Property

    <System.ComponentModel.Category("GallaVio"), System.ComponentModel.DefaultValue(GetType(enumStopBit), "sb1Bit")> _
    Public Property StopBits() As enumStopBit

        Get
            StopBits = _stopBits

        End Get
        Set(ByVal Value As enumStopBit)

            _stopBits = Value

        End Set
    End Property

    <System.ComponentModel.Category("GallaVio")> Public WriteOnly Property PortOpen() As Boolean
        Set(ByVal Value As Boolean)
            _connectRequested = Value
            TapiCommNative.OKtoConnect = False

            ' Connecting requires no open connection; OKtoConnect was cleared above in both
            ' branches.
            If _connectRequested Then       ' connect port
                If Not TapiCommNative.IConnected Then

                    If Not _isBusy2 AndAlso Not OpenComm() Then Exit Property

                    OpenPort()

                Else
                    RaiseEvent HasError(Messages.GetText(3426))
                End If
            Else              ' disconnect port

                ' A port handle of -1 marks no open port, the same value MakeCall and WaitForCall
                ' set before setting up a call.
                ClosePort()
                TapiCommNative._portHandle = -1
                TapiCommNative.IConnected = False
                MiscTimer.Enabled = False
            End If
        End Set
    End Property

    <System.ComponentModel.Category("GallaVio")> Public WriteOnly Property MakeCall() As Boolean

        Set(ByVal Value As Boolean)
            _connectRequested = Value
            TapiCommNative.OKtoConnect = False

            ' And does not short-circuit, but both operands are plain fields, so this exits only
            ' when _isBusy2 is True outside design mode.
            If _isBusy2 And Not _isDesignMode Then Exit Property

            If _connectRequested Then       ' connect port
                If TapiCommNative.IConnected Then
                    RaiseEvent HasError(Messages.GetText(3479))
                Else

                    If Not _isBusy2 AndAlso Not OpenComm() Then Exit Property

                    'Let's test if our modem is opened
                    If Not TapiCommNative.linesOpened And _modemSelIndex >= 0 Then
                        ' With a negative index no lines are opened, and the range check below
                        ' then rejects it anyway.
                        OpenLines()
                    End If

                    'Validating the modem device name index
                    If (_modemSelIndex < 0) Or (_modemSelIndex >= _lineCollection.Count) Then
                        'Invalid device name index
                        TapiCommNative.OKtoConnect = False
                        RaiseEvent HasError(Messages.GetText(3586))
                        Exit Property
                    Else
                        ' The per-call progress flags are cleared so the new call starts from a
                        ' clean state.
                        TapiCommNative._portHandle = -1
                        TapiCommNative.callReplyReceived = False
                        TapiCommNative.callConnected = False
                        TapiCommNative.callProceeding = False
                        TapiCommNative.callBusy = False
                        TapiCommNative.callDisconnected = False
                        ' ModemSelIndex 0 reads item 1 of each collection.
                        TapiCommNative._lineDeviceId = CInt(_callCollection.Item(_modemSelIndex + 1))
                        TapiCommNative._lineHandle = CInt(_eventCollection.Item(_modemSelIndex + 1))
                        TapiCommNative._callHandle = 0

                        ' A zero line handle means the selected line gives nothing to call on, so
                        ' the call is abandoned.
                        If TapiCommNative._lineHandle = 0 Then
                            RaiseEvent HasError(Messages.GetText(3645))
                            Exit Property
                        End If

                    End If

                    ' The timer starts before the phone number check, so an empty number raises
                    ' HasError with the timer left running.
                    MiscTimer.Enabled = True

                    If Len(_phoneNumber) = 0 Then
                        RaiseEvent HasError(Messages.GetText(3815))
                        Exit Property
                    Else
                        DialNumber(_phoneNumber)
                        ' OKtoConnect is set only after DialNumber returns.
                        TapiCommNative.OKtoConnect = True
                    End If

                End If
            End If
        End Set
    End Property

    <System.ComponentModel.Category("GallaVio")> Public WriteOnly Property WaitForCall() As Boolean

        Set(ByVal Value As Boolean)

            ' AutoAnswer is set before the busy check, so it keeps the new value even when the rest
            ' is skipped.
            TapiCommNative.AutoAnswer = Value
            _connectRequested = Value
            TapiCommNative.OKtoConnect = False

            If _isBusy2 And Not _isDesignMode Then Exit Property

            If _connectRequested Then       ' connect port
                If TapiCommNative.IConnected Then
                    ' Follows the same checks as MakeCall but, once the line is chosen, waits
                    ' instead of dialling.
                    RaiseEvent HasError(Messages.GetText(3860))
                Else
                    If Not _isBusy2 AndAlso Not OpenComm() Then Exit Property

                    'Let's test if our modem is opened
                    If Not TapiCommNative.linesOpened And _modemSelIndex >= 0 Then
                        OpenLines()
                    End If

                    'Validating the modem device name index
                    If (_modemSelIndex < 0) Or (_modemSelIndex >= _lineCollection.Count) Then
                        'Invalid device name index
                        TapiCommNative.OKtoConnect = False
                        RaiseEvent HasError(Messages.GetText(3586))
                        Exit Property
                    Else
                        TapiCommNative._portHandle = -1
                        TapiCommNative.callReplyReceived = False
                        TapiCommNative.callConnected = False
                        TapiCommNative.callProceeding = False
                        TapiCommNative.callBusy = False
                        TapiCommNative.callDisconnected = False
                        TapiCommNative._lineDeviceId = CInt(_callCollection.Item(_modemSelIndex + 1))
                        TapiCommNative._lineHandle = CInt(_eventCollection.Item(_modemSelIndex + 1))
                        TapiCommNative._callHandle = 0
                        If TapiCommNative._lineHandle = 0 Then
                            RaiseEvent HasError(Messages.GetText(3645))
                            Exit Property
                        End If
                        MiscTimer.Enabled = True
                        ' No number is dialled; the line is left with the timer running and
                        ' OKtoConnect set.
                        TapiCommNative.OKtoConnect = True
                    End If
                End If
            End If
        End Set
    End Property

    <System.ComponentModel.Category("GallaVio")> Public WriteOnly Property DropCall() As Boolean
        Set(ByVal Value As Boolean)
            Dim DropIt As Boolean

            DropIt = Value

            ' Only True acts; setting False does nothing.
            If Not DropIt Then Exit Property

            ' A single byte with value 6 is sent while the port is still open, before ClosePort.
            TapiCommNative._readBuffer(0) = 6
            TapiCommNative.TxData(0, 1)

            ClosePort()

            ' ResetModem runs only when modem lines were opened, so plain port use skips it.
            If TapiCommNative.linesOpened Then ResetModem()

            TapiCommNative._portHandle = -1
            TapiCommNative.IConnected = False
            TapiCommNative.OKtoConnect = False

            MiscTimer.Enabled = False
        End Set
    End Property

    <System.ComponentModel.Category("GallaVio"), System.ComponentModel.DefaultValue(GetType(enumAction), "aUpload")> _
    Public Property XferMode() As enumAction
        Get

            XferMode = _pendingAction

        End Get
        Set(ByVal Value As enumAction)

            _pendingAction = Value

        End Set
    End Property

    <System.ComponentModel.Category("GallaVio"), System.ComponentModel.DefaultValue(GetType(enumProtocol), "pXModemChecksum")> _
Public Property XferProtocol() As enumProtocol
        Get

            XferProtocol = _protocol

        End Get
        Set(ByVal Value As enumProtocol)

            _protocol = Value

        End Set
    End Property

    <System.ComponentModel.Category("GallaVio")> Public WriteOnly Property XferStart() As Boolean

        Set(ByVal Value As Boolean)

            _xferStartRequested = Value

            ' False is recorded but starts nothing.
            If Not Value Then Exit Property

            ' Both refusals raise HasError and then AbortTransfer. Only the not-connected case
            ' clears FileTXinProgress, so a running transfer keeps its flag.
            If Not TapiCommNative.IConnected Then
                RaiseEvent HasError(Messages.GetText(3975))
                RaiseEvent AbortTransfer()
                TapiCommNative.FileTXinProgress = False
                Exit Property
            ElseIf TapiCommNative.FileTXinProgress Then
                RaiseEvent HasError(Messages.GetText(4044))
                RaiseEvent AbortTransfer()
                Exit Property

            End If

            ' The in-progress flag is raised before ValidateFileTransfer runs and cleared again if
            ' validation fails.
            TapiCommNative.FileTXinProgress = Value

            If Not ValidateFileTransfer() Then
                TapiCommNative.FileTXinProgress = False
                RaiseEvent AbortTransfer()
                TapiCommNative.FileTXinProgress = False
                Exit Property
            End If

            If TapiCommNative.FileTXinProgress Then
                ' Clearing the error text and the abort flag here discards any XferStop issued
                ' before this point.
                TapiCommNative.XferErrMsg = ""
                TapiCommNative.XferAborted = False
                GC.Collect()

                ' ProcessAction runs on a new thread, so this setter returns while the transfer
                ' continues; progress is read back through the XferCurr properties.
                _workerThread = New Thread(AddressOf ProcessAction)
                _workerThread.Start()
            End If

        End Set
    End Property

    <System.ComponentModel.Category("GallaVio")> Public WriteOnly Property XferStop() As Boolean

        Set(ByVal Value As Boolean)

            _xferStopRequested = Value
            ' True raises the shared abort flag that XferStart clears before each new transfer;
            ' False clears it.
            TapiCommNative.XferAborted = Value
        End Set
    End Property

    <System.ComponentModel.Category("GallaVio")> Public ReadOnly Property XferCurrFileSize() As Int32
        Get
            XferCurrFileSize = TapiCommNative.FileSize
        End Get
    End Property

    <System.ComponentModel.Category("GallaVio")> Public ReadOnly Property XferCurrBytes() As Int32
        Get
            XferCurrBytes = TapiCommNative.XferFileBytes
        End Get
    End Property

    <System.ComponentModel.Category("GallaVio")> Public ReadOnly Property XferCurrFileName() As String
        Get
            XferCurrFileName = TapiCommNative.XferFileName
        End Get

    End Property

    <System.ComponentModel.Category("GallaVio")> Public Property XferWorkDir() As String
        Get
            XferWorkDir = TapiCommNative._folderPath
        End Get
        Set(ByVal Value As String)
            ' Stored in shared TapiCommNative state, so every instance sees the same folder.
            TapiCommNative._folderPath = Value
        End Set

    End Property

    Public Function Read(ByVal Count As Integer) As Byte()
        ' Count is the upper bound, giving Count + 1 bytes, so Read(10) while disconnected returns
        ' 11 zeros; when connected, the ReadDataVar array is returned instead.
        Dim LocData(Count) As Byte

        If TapiCommNative.IConnected Then
            MiscTimer.Enabled = False
            LocData = TapiCommNative.ReadDataVar(Count)
            MiscTimer.Enabled = True
        End If

        Read = LocData
    End Function

    Public Function GetModemName(ByVal Index As Int16) As String

        ' Index 0 maps to collection item 1; any index out of range, including -1, yields an empty
        ' string instead of an error.
        If (Index >= 0) And (Index < _lineCollection.Count) Then
            GetModemName = _lineCollection(Index + 1)
        Else
            GetModemName = ""
        End If

    End Function

    Public Function GetModemPort(ByVal Index As Int16) As String


        ' Bounded by _deviceCollection's own count, which is checked separately from the line
        ' list.
        If (Index >= 0) And (Index < _deviceCollection.Count) Then
            GetModemPort = _deviceCollection(Index + 1)
        Else
            GetModemPort = ""
        End If

    End Function

    Public Sub XferClearAllFiles()
        ' Only the count of queued send files is reset; no other transfer state is touched.
        TapiCommNative.SendFileCount = 0
    End Sub

End Class
End Namespace
