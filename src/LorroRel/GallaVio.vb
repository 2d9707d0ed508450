' Declares a component that binds Win32 serial-port, event and TAPI line functions and reports
' comm status and file-transfer progress through events. Its fields hold the shared state of a
' transfer: start, stop and hang-up request flags, block counters and sizes, file names and paths,
' retry and timeout values, and TAPI handles and versions. The native functions come from
' kernel32.dll and tapi32.dll through P/Invoke. The container constructor chains to the
' parameterless constructor, resets type-level comm settings, creates the shared overlapped-read
' event once, allocates four collections and finally adds the component to its container.
Imports System.Threading
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.ComponentModel
Imports App.SerialTransfer

Namespace LorroRel

<System.Drawing.ToolboxBitmap(GetType(GallaVio))>
Partial Public Class GallaVio
    Inherits System.ComponentModel.Component

#Region " Event Definition "

    ''' <summary>
    ''' Line and modem status events. Each handler signature comes from the delegate type named
    ''' here, and RaiseEvent runs subscribers synchronously on whichever thread raises the event.
    ''' </summary>
    Public Event OnComm As OnCommEventHandler
    Public Event KCommandDone As KCommandDoneEventHandler
    Public Event CTSChanged As CTSChangedEventHandler
    Public Event DSRChanged As DSRChangedEventHandler
    Public Event RingChanged As RingChangedEventHandler
    Public Event CDChanged As CDChangedEventHandler
    Public Event LineStatus As LineStatusEventHandler
    Public Event HasWarning As HasWarningEventHandler
    Public Event HasError As HasErrorEventHandler

    ''' <summary>
    ''' Transfer lifecycle events, kept apart from the status events above. A handler runs inside
    ''' the raising call, so a slow handler holds up that step of the transfer.
    ''' </summary>
    Public Event DoInit As DoInitEventHandler
    Public Event StartFile As StartFileEventHandler
    Public Event OneBlockDone As OneBlockDoneEventHandler
    Public Event FinishFile As FinishFileEventHandler
    Public Event FinishTransfer As FinishTransferEventHandler
    Public Event AbortTransfer As AbortTransferEventHandler

#End Region

#Region " Variable declarations "

#Region " Win32 Registry "
    ''' <summary>
    ''' VB string literals have no escape sequences, so this path holds both backslash characters
    ''' exactly as written.
    ''' </summary>
    Private Const DeviceRegistryPath As String = "System Data\\USB NC"
    ''' <summary>
    ''' A RegistryKey wraps an open registry handle; stored in a field, it stays open across calls
    ''' until it is closed or disposed.
    ''' </summary>
    Private _registryKey As RegistryKey
#End Region

    ''' <summary>
    ''' Integer fields start at 0 and Boolean fields at False unless assigned, and the container
    ''' constructor below assigns none of them.
    ''' </summary>
    Private _bytesRead As Integer
    Private _bytesWritten As Integer

#Region " Win32 Comm API "
    Private _commThreshold As Integer
    Private _pendingAction As enumAction
    Private _protocol As enumProtocol
#End Region

    Private _phoneNumber As String

    Private _xferStartRequested As Boolean
    Private _xferStopRequested As Boolean
    Private _isHangupRequested As Boolean
    Private _isDeviceReady As Boolean
    Private _isAborted As Boolean

    Private _retryCount As Integer

    Private _currentPosition As Integer
    Private _callHandle As Integer
    Private _deviceId As Integer
    Private _isOpenPending As Boolean
    Private _blockTotal As Integer
    Private _currentBlock As Integer
    Private _statusByte As Byte
    Private _blockSize As Integer
    Private _blockHeld As Boolean
    Private _lastBlockNumber As Integer
    Private _heldLength As Integer
    Private _controlByte As Byte
    Private _terminatorByte As Byte
    Private _progressPercent As Integer
    Private _isFileTransferring As Boolean
    Private _blockCounter As Integer
    Private _blockBytesRead As Integer

#Region " Win32 Comm API Declarations "
    ''' <summary>
    ''' Two Thread fields let work run off the caller's thread; each stays Nothing until a Thread is
    ''' created and assigned to it.
    ''' </summary>
    Private _workerThread As Thread
    Private _sendThread As Thread

    Private _commandBufferLength As Integer
    Private _commandCode As Byte

    Private _expectsReply As Boolean
    Private _cancelRequested As Boolean

    ''' <summary>
    ''' 1073741824 is &amp;H40000000, the GENERIC_WRITE access right for CreateFile's desiredAccess
    ''' argument.
    ''' </summary>
    Private Const GenericWrite As Integer = 1073741824
    Private Const ZeroFlag As Integer = 0
    Private Const OneFlag As Integer = 1
#End Region

#Region " Initializer "

    Private _components As System.ComponentModel.IContainer
    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread unless SynchronizingObject is
    ''' set, so handlers for these timers can run alongside the caller's thread. WithEvents lets
    ''' Handles clauses bind to them.
    ''' </summary>
    Friend WithEvents TimerOut As System.Timers.Timer
    Friend WithEvents MISC As System.Timers.Timer

#End Region

    ''' <summary>
    ''' Holding the delegate in a field keeps it reachable for as long as this component lives. The
    ''' marshaller does not keep a delegate alive after the native call that received it returns,
    ''' yet TAPI can still invoke the pointer later.
    ''' </summary>
    Private _lineCallback As DG_LineCallbackProc 'Address of LineCallbackProc to be passed
    ' to TAPI as a parameter.

#Region " Collection object used with tapi "
#End Region

#End Region

#Region " Property "

    Private _modemSelIndex As Short

    Private Const TwoValue As Integer = 2
    Private Const OneValue As Integer = 1
    Private Const ZeroValue As Integer = 0

    Private _isStopRequested As Boolean

    Private Const BlockSizeLimit As Integer = 64
    ''' <summary>
    ''' Because 3 equals 1 Or 2, these state codes work only when compared as whole values; they
    ''' cannot be combined and tested as independent bit flags.
    ''' </summary>
    Private Const StateIdle As Integer = 1
    Private Const StateRunning As Integer = 2
    Private Const StatePaused As Integer = 3
    Private Const StateDone As Integer = 4
    Private Const StateFailed As Integer = 8

    Private _eventMask As Integer
    ''' <summary>
    ''' Declared without bounds, these arrays are Nothing until they are created with ReDim or New,
    ''' so indexing one before then throws NullReferenceException.
    ''' </summary>
    Private _portHandles() As Integer

    Private _apiVersionInfos() As ApiVersionInfo

    Private _nextBlockIndex As Integer
    Private _cursorPosition As Integer
    Private _startOffset As Integer
    Private _endOffset As Integer
    Private _retryLimit As Integer

    ''' <summary>
    ''' LineDevCaps is a value type held in place: assigning it elsewhere copies the whole
    ''' structure, while a ByRef argument such as LineGetDevCaps takes lets the native call fill
    ''' this field directly.
    ''' </summary>
    Private _lineDevCaps As TapiCommNative.LineDevCaps

    Private _fileName As String
    Private _remotePath As String
    Private _localPath As String

    Private _sentBytes As Integer
    Private _elapsedTicks As Integer
    Private _timeoutSeconds As Integer
    Private _lastStatus As Integer
    Private _modemStatus As Integer
    Private _handleCount As Integer
    Private _lineApiVersion As Integer
    Private _extVersion As Integer
    Private _deviceClass As Integer
    Private _callState As Integer
    Private _addressId As Integer
    Private _requestId As Integer
    Private _nativeError As Integer
    Private _pollInterval As Integer

#End Region

#Region " API Functions "

#Region " Win32 Comm API "

    ''' <summary>
    ''' SetLastError:=True on every binding makes the marshaller save the thread's Win32 error right
    ''' after the call. Marshal.GetLastWin32Error then reports that call's failure code even if
    ''' other runtime work runs in between.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="SetCommState", SetLastError:=True)>
    Private Shared Function SetCommState(ByVal hFile As Integer, ByRef dcb As DeviceControlBlock) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GetCommState", SetLastError:=True)>
    Private Shared Function GetCommState(ByVal hFile As Integer, ByRef dcb As DeviceControlBlock) As Integer
    End Function

    ''' <summary>
    ''' CharSet.Auto selects the wide-character export on current Windows, so the definition string
    ''' is passed as UTF-16.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="BuildCommDCB", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function BuildCommDCB(ByVal definition As String, ByRef dcb As DeviceControlBlock) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="SetupComm", SetLastError:=True)>
    Private Shared Function SetupComm(ByVal hFile As Integer, ByVal inQueue As Integer, ByVal outQueue As Integer) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="SetCommTimeouts", SetLastError:=True)>
    Private Shared Function SetCommTimeouts(ByVal hFile As Integer, ByRef timeouts As CommTimeouts) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GetCommTimeouts", SetLastError:=True)>
    Private Shared Function GetCommTimeouts(ByVal hFile As Integer, ByRef timeouts As CommTimeouts) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="ClearCommError", SetLastError:=True)>
    Private Shared Function ClearCommError(ByVal hFile As Integer, ByRef errors As Integer, ByRef status As CommStatus) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="PurgeComm", SetLastError:=True)>
    Private Shared Function PurgeComm(ByVal hFile As Integer, ByVal flags As Integer) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="EscapeCommFunction", SetLastError:=True)>
    Private Shared Function EscapeCommFunction(ByVal hFile As Integer, ByVal func As Integer) As Boolean
    End Function

    ''' <summary>
    ''' The Overlapped structure is passed ByRef, so the native side receives its address for the
    ''' duration of the call.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="WaitCommEvent", SetLastError:=True)>
    Private Shared Function WaitCommEvent(ByVal hFile As Integer, ByRef eventMask As CommEventMask, ByRef overlapped As TapiCommNative.Overlapped) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="WriteFile", SetLastError:=True)>
    Private Shared Function WriteFile(ByVal hFile As Integer, ByVal buffer() As Byte, ByVal bytesToWrite As Integer, ByRef bytesWritten As Integer, ByRef overlapped As TapiCommNative.Overlapped) As Integer
    End Function

    ''' <summary>
    ''' &lt;Out()&gt; marks the buffer as written by the native side. A Byte array is blittable and
    ''' pinned during the call, so the bytes ReadFile stores are visible in the caller's array
    ''' afterward.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="ReadFile", SetLastError:=True)>
    Private Shared Function ReadFile(ByVal hFile As Integer, <Out()> ByVal buffer() As Byte, ByVal bytesToRead As Integer, ByRef bytesRead As Integer, ByRef overlapped As TapiCommNative.Overlapped) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="CreateFile", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function CreateFile(ByVal fileName As String, ByVal desiredAccess As Integer, ByVal shareMode As Integer, ByVal securityAttributes As Integer, ByVal creationDisposition As Integer, ByVal flagsAndAttributes As Integer, ByVal templateFile As Integer) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="CloseHandle", SetLastError:=True)>
    Private Shared Function CloseHandle(ByVal handle As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GetCommModemStatus", SetLastError:=True)>
    Private Shared Function GetCommModemStatus(ByVal hFile As Integer, ByRef modemStat As Integer) As Boolean
    End Function

    <DllImport("kernel32.dll", EntryPoint:="SetEvent", SetLastError:=True)>
    Private Shared Function SetEvent(ByVal hEvent As Integer) As Boolean
    End Function

    ''' <summary>
    ''' manualReset and initialState are Integers that Win32 treats as BOOL, so 0 means False and
    ''' any nonzero value means True.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="CreateEvent", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function CreateEvent(ByVal eventAttributes As Integer, ByVal manualReset As Integer, ByVal initialState As Integer, ByVal name As String) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="WaitForSingleObject", SetLastError:=True)>
    Private Shared Function WaitForSingleObject(ByVal handle As Integer, ByVal milliseconds As Integer) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GetOverlappedResult", SetLastError:=True)>
    Private Shared Function GetOverlappedResult(ByVal hFile As Integer, ByRef overlapped As TapiCommNative.Overlapped, ByRef bytesTransferred As Integer, ByVal wait As Integer) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="SetCommMask", SetLastError:=True)>
    Private Shared Function SetCommMask(ByVal hFile As Integer, ByVal mask As Integer) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GetDefaultCommConfig", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function GetDefaultCommConfig(ByVal name As String, ByRef config As CommConfig, ByRef size As Integer) As Boolean
    End Function

    <DllImport("kernel32.dll", EntryPoint:="SetCommBreak", SetLastError:=True)>
    Private Shared Function SetCommBreak(ByVal hFile As Integer) As Boolean
    End Function

    <DllImport("kernel32.dll", EntryPoint:="ClearCommBreak", SetLastError:=True)>
    Private Shared Function ClearCommBreak(ByVal hFile As Integer) As Boolean
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GetFileSize", SetLastError:=True)>
    Private Shared Function GetFileSize(ByVal hFile As Integer, ByRef fileSizeHigh As Integer) As Integer
    End Function

    ''' <summary>
    ''' This blocks the calling thread for the given number of milliseconds; on a UI thread it also
    ''' stops message processing for that time.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="Sleep", SetLastError:=True)>
    Private Shared Sub Sleep(ByVal milliseconds As Integer)
    End Sub

    <DllImport("kernel32.dll", EntryPoint:="SetFilePointer", SetLastError:=True)>
    Private Shared Function SetFilePointer(ByVal hFile As Integer, ByVal distanceToMove As Integer, ByVal distanceToMoveHigh As Integer, ByVal moveMethod As Integer) As Integer
    End Function

#End Region

#Region " TAPI "

    ''' <summary>
    ''' The tapi32 bindings set no CharSet, so String arguments marshal as ANSI. With ExactSpelling
    ''' False, the runtime falls back to an A-suffixed export if the bare name is not found. The
    ''' callback delegate is turned into a native function pointer for the call.
    ''' </summary>
    <DllImport("tapi32.dll", EntryPoint:="lineInitialize", SetLastError:=True)>
    Private Shared Function LineInitialize(ByRef hLineApp As Integer, ByVal hInstance As Integer, ByVal callback As DG_LineCallbackProc, ByVal appName As String, ByRef numDevs As Integer) As Integer
    End Function

    <DllImport("tapi32.dll", EntryPoint:="lineInitializeEx", SetLastError:=True)>
    Private Shared Function LineInitializeEx(ByRef hLineApp As Integer, ByVal hInstance As Integer, ByVal callback As DG_LineCallbackProc, ByVal friendlyAppName As String, ByRef numDevs As Integer, ByRef apiVersion As Integer, ByRef initParams As TapiCommNative.LineInitializeExParams) As Integer
    End Function

    <DllImport("tapi32.dll", EntryPoint:="lineGetDevCaps", SetLastError:=True)>
    Private Shared Function LineGetDevCaps(ByVal hLineApp As Integer, ByVal deviceId As Integer, ByVal apiVersion As Integer, ByVal extVersion As Integer, ByRef devCaps As TapiCommNative.LineDevCaps) As Integer
    End Function

    <DllImport("tapi32.dll", EntryPoint:="lineConfigDialog", SetLastError:=True)>
    Private Shared Function LineConfigDialog(ByVal deviceId As Integer, ByVal hwndOwner As Integer, ByVal deviceClass As String) As Integer
    End Function

    <DllImport("tapi32.dll", EntryPoint:="lineClose", SetLastError:=True)>
    Private Shared Function LineClose(ByVal hLine As Integer) As Integer
    End Function

    <DllImport("tapi32.dll", EntryPoint:="lineOpen", SetLastError:=True)>
    Private Shared Function LineOpen(ByVal hLineApp As Integer, ByVal deviceId As Integer, ByRef hLine As Integer, ByVal apiVersion As Integer, ByVal extVersion As Integer, ByVal callbackInstance As Integer, ByVal privileges As Integer, ByVal mediaModes As Integer, ByRef callParams As TapiCommNative.LineCallParams) As Integer
    End Function

    <DllImport("tapi32.dll", EntryPoint:="lineTranslateDialog", SetLastError:=True)>
    Private Shared Function LineTranslateDialog(ByVal hLineApp As Integer, ByVal deviceId As Integer, ByVal apiVersion As Integer, ByVal hwndOwner As Integer, ByVal addressIn As String) As Integer
    End Function

    <DllImport("tapi32.dll", EntryPoint:="lineShutdown", SetLastError:=True)>
    Private Shared Function LineShutdown(ByVal hLineApp As Integer) As Integer
    End Function

    <DllImport("tapi32.dll", EntryPoint:="lineMakeCall", SetLastError:=True)>
    Private Shared Function LineMakeCall(ByVal hLine As Integer, ByRef hCall As Integer, ByVal destAddress As String, ByVal countryCode As Integer, ByRef callParams As TapiCommNative.LineCallParams) As Integer
    End Function

    <DllImport("tapi32.dll", EntryPoint:="lineAnswer", SetLastError:=True)>
    Private Shared Function LineAnswer(ByVal hCall As Integer, ByVal userUserInfo As String, ByVal size As Integer) As Integer
    End Function

    <DllImport("tapi32.dll", EntryPoint:="lineDeallocateCall", SetLastError:=True)>
    Private Shared Function LineDeallocateCall(ByVal hCall As Integer) As Integer
    End Function

    <DllImport("tapi32.dll", EntryPoint:="lineDrop", SetLastError:=True)>
    Private Shared Function LineDrop(ByVal hCall As Integer, ByVal userUserInfo As String, ByVal size As Integer) As Integer
    End Function

    <DllImport("tapi32.dll", EntryPoint:="lineGetIcon", SetLastError:=True)>
    Private Shared Function LineGetIcon(ByVal deviceId As Integer, ByVal deviceClass As Integer, ByRef hIcon As Integer) As Integer
    End Function

    ''' <summary>
    ''' The extension-ID structure is passed ByRef so the negotiation can write into the caller's
    ''' ApiVersionInfo, as it does with the negotiated version number.
    ''' </summary>
    <DllImport("tapi32.dll", EntryPoint:="lineNegotiateAPIVersion", SetLastError:=True)>
    Private Shared Function LineNegotiateAPIVersion(ByVal hLineApp As Integer, ByVal deviceId As Integer, ByVal apiLowVersion As Integer, ByVal apiHighVersion As Integer, ByRef apiVersion As Integer, ByRef extensionId As ApiVersionInfo) As Integer
    End Function

    <DllImport("tapi32.dll", EntryPoint:="lineGetID", SetLastError:=True)>
    Private Shared Function LineGetID(ByVal hLine As Integer, ByVal addressId As Integer, ByVal hCall As Integer, ByVal selectMode As Integer, ByRef deviceId As TapiCommNative.VarString, ByVal deviceClass As String) As Integer
    End Function

#End Region

#Region " Global API "

    <DllImport("KERNEL32.dll", EntryPoint:="LocalAlloc", SetLastError:=True)>
    Private Shared Function LocalAlloc(ByVal flags As Integer, ByVal bytes As Integer) As Integer
    End Function

    <DllImport("KERNEL32.dll", EntryPoint:="GetLastError", SetLastError:=True)>
    Private Shared Function GetLastError() As Integer
    End Function

    <DllImport("KERNEL32.dll", EntryPoint:="LocalFree", SetLastError:=True)>
    Private Shared Function LocalFree(ByVal hMem As Integer) As Integer
    End Function

    <DllImport("KERNEL32.dll", EntryPoint:="GetVersionEx", SetLastError:=True)>
    Private Shared Function GetVersionEx(ByRef versionInfo As OsVersionInfo) As Integer
    End Function

#End Region

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Designer-style constructor: it builds the component, sets its comm defaults and then
    ''' registers it with the supplied container.
    ''' </summary>
    Public Sub New(ByVal Container As IContainer)
        ' Chaining first means any setup in the parameterless constructor runs before the defaults
        ' below, so these assignments override it.
        Me.New()

        ' These flags and LineString are set through the type rather than this instance, so every
        ' construction resets them for all existing instances too.
        TapiCommNative.EnableHardwareFlow = False
        TapiCommNative.EnableSoftwareFlow = False
        _commErrorCode = 0
        _isPolling = False
        ' Both queue sizes are 65536 bytes, that is 64 KiB each.
        _inputBufferSize = 65536
        _outputBufferSize = 65536
        _connectRequested = False
        _availableCount = 0
        _isAutoAnswer = False
        TapiCommNative.LineString = ""

        ' Auto-reset (manualReset 0), initially nonsignaled and unnamed; a pending overlapped read
        ' signals it. _readOverlapped is also reached through the type, so one event serves every
        ' instance and a later construction keeps it.
        If TapiCommNative._readOverlapped.hEvent = 0 Then TapiCommNative._readOverlapped.hEvent = CreateEvent(0, 0, 0, vbNullString)

        ' These are VB Collection objects, which index from 1 and can key items by string. Each
        ' instance gets its own, unlike the type-level settings above.
        _lineCollection = New Collection()
        _deviceCollection = New Collection()
        _callCollection = New Collection()
        _eventCollection = New Collection()

        ' Registration comes last, so if any earlier step throws, the container never holds a
        ' half-built component. Once registered, disposing the container disposes this component
        ' as well. A Nothing Container throws NullReferenceException here.
        Container.Add(Me)
    End Sub

#End Region

End Class

End Namespace
