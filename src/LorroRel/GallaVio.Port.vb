' Opens, configures and closes a Win32 serial port and starts a pending file transfer over it,
' keeping port and transfer state in shared TapiCommNative fields. ProcessAction opens the port
' through OpenComm unless _isBusy2 is set, clears buffer and transfer state, then picks a receive
' or send routine by protocol. OpenPort builds the device handle, timeouts, DCB, queues and event
' mask in that order, and sets IConnected and starts MiscTimer only after every step succeeds.
' ClosePort releases the handle and always leaves IConnected False and the handle at -1.
Imports System.ComponentModel
Imports App.SerialTransfer

Namespace LorroRel
Partial Public Class GallaVio : Inherits Component

    Private Sub ProcessAction()
        If Not _isBusy2 Then
            ' On a failed open, only FileTXinProgress is cleared and the method returns before any
            ' buffer or transfer state is reset.
            If Not OpenComm() Then
                TapiCommNative.FileTXinProgress = False
                Exit Sub
            End If
        End If
        ' Zeroing both buffers' counters and the shared transfer fields keeps a new transfer from
        ' reading data or flags left by the previous one.
        DataPort.BufferCount = 0
        DataPort.BufferPosition = 0
        KermitSerialPort.BufferCount = 0
        KermitSerialPort.BufferPosition = 0
        TapiCommNative.State = 0
        TapiCommNative.ComL = ""
        TapiCommNative.SendSize = 0
        TapiCommNative.ReceiveSize = 0
        TapiCommNative.XferAborted = False
        ' The five X/Y-modem variants are checked first, ZModem runs only while _isTransmitting is
        ' set, and Kermit is the fallback only when _receiveEnabled is set. For example, pZModem
        ' with _isTransmitting False and _receiveEnabled True runs ReceiveKermit, and if no
        ' condition holds nothing runs.
        If _pendingAction = enumAction.aDownload Then
            If _protocol = enumProtocol.pXModemChecksum Or _protocol = enumProtocol.pXModemCRC Or _protocol = enumProtocol.pXModem1K Or _protocol = enumProtocol.pYModem Or _protocol = enumProtocol.pYModemG Then
                ReceiveXYModem()
            ElseIf _protocol = enumProtocol.pZModem And _isTransmitting Then
                ReceiveZModem()
            ElseIf _receiveEnabled Then
                ReceiveKermit()
            End If
        Else
            ' The sending branch uses the same selection as the receiving branch.
            If _protocol = enumProtocol.pXModemChecksum Or _protocol = enumProtocol.pXModemCRC Or _protocol = enumProtocol.pXModem1K Or _protocol = enumProtocol.pYModem Or _protocol = enumProtocol.pYModemG Then
                SendXYModem()
            ElseIf _protocol = enumProtocol.pZModem And _isTransmitting Then
                SendZModem()
            ElseIf _receiveEnabled Then
                SendKermit()
            End If
        End If
    End Sub

    'Open CommPort
    Private Sub OpenPort()
        Dim MyDCB As DeviceControlBlock
        Dim MyTcommTO As CommTimeouts
        Dim st As Double
        TapiCommNative.IConnected = False
        ' Leaves the port untouched while busy, except at design time. IConnected is already
        ' False, so every early exit below leaves it False.
        If _isBusy2 And Not _isDesignMode Then Exit Sub
        ' Any runtime error from here on jumps to ExitProcedure, which reports the same
        ' port-in-use message whatever the real cause.
        On Error GoTo ExitProcedure
        ' In overlapped mode FILE_FLAG_OVERLAPPED opens the handle for asynchronous I/O.
        If TapiCommNative.useOverlapped Then
            ' Access &HC0000000 asks for read and write, share mode 0 makes the open exclusive,
            ' and 3 opens an existing device only.
            TapiCommNative._portHandle = CreateFile("\\.\" & _portName, &HC0000000, 0, 0, 3, TapiCommNative.FILE_FLAG_OVERLAPPED, 0)
        Else
            TapiCommNative._portHandle = CreateFile("\\.\" & _portName, &HC0000000, 0, 0, 3, 0, 0)
        End If
        'Try open port
        If TapiCommNative._portHandle = -1 Then
            RaiseEvent HasError("Can not open " & _portName & " COM port currently opened by other program!")
            Exit Sub
        End If
        ' An interval timeout of -1 with zero total read timeouts makes reads return at once with
        ' whatever bytes are already queued.
        MyTcommTO.readintervaltimeout = -1
        MyTcommTO.readtotaltimeoutconstant = 0
        MyTcommTO.readtotaltimeoutmultiplier = 0
        MyTcommTO.writetotaltimeoutconstant = 0
        MyTcommTO.writetotaltimeoutmultiplier = 0
        SetCommTimeouts(TapiCommNative._portHandle, MyTcommTO)

        ' The current driver state is read first, so DCB fields not set below keep their existing
        ' values.
        If GetCommState(TapiCommNative._portHandle, MyDCB) = 0 Then
            RaiseEvent HasError("Can not init Com State")
            Exit Sub
        End If
        MyDCB.DCBlength = Len(MyDCB)
        ' BuildCommDCB fills a 115200 8N1 default that the fields below overwrite, and bit 1 sets
        ' binary mode.
        BuildCommDCB("baud=115200 parity=n data=8 stop=1", MyDCB)
        MyDCB.Flags = MyDCB.Flags Or 1

        'Set baud rate, parity and stop bits
        '0 = no parity
        '1 = odd parity
        '2 = even parity
        '3 = mark parity
        '4 = space parity
        'data size (e.g. 7 or 8 bits)
        'number of stop bits, e.g. 0 = 1, 1 = 1.5, 2 = 2

        MyDCB.BaudRate = _baudRate
        MyDCB.Parity = CByte(_parity2)
        ' The stored data-bit value is offset by 4, so _dataBits 3 gives ByteSize 7 and 4 gives 8.
        MyDCB.ByteSize = _dataBits + 4
        MyDCB.StopBits = _stopBits

        st = 0.1
        Select Case _flowControl
            Case enumFlowControl.fcXOnXOff
                MyDCB.Flags = MyDCB.Flags Or 256 Or 512
                st = 0.25
                MyDCB.XonChar = _xonChar
                MyDCB.XoffChar = _xoffChar
                ' With st at 0.25, both XonLim and XoffLim become 8192.
                MyDCB.XonLim = CShort(st * 32768)
                MyDCB.XoffLim = CShort(st * 32768)
            Case enumFlowControl.fcHardware
                ' Flag 4 enables CTS output flow, 8192 selects RTS handshaking and 16 enables the
                ' DTR line.
                MyDCB.Flags = MyDCB.Flags Or 4 Or 8192 Or 16
            Case enumFlowControl.fcRTS
                MyDCB.Flags = MyDCB.Flags Or 4096
            Case enumFlowControl.fcDTR
                MyDCB.Flags = MyDCB.Flags Or 16
            Case enumFlowControl.fcDTR_RTS
                MyDCB.Flags = MyDCB.Flags Or 16 Or 4096
        End Select
        'Set state of control and parity checking
        If SetCommState(TapiCommNative._portHandle, MyDCB) = 0 Then
            RaiseEvent HasError("Cannot initialize Com State")
            Exit Sub
        End If
        'Set buffer
        SetupComm(TapiCommNative._portHandle, _inputBufferSize, _outputBufferSize)
        If TapiCommNative.useOverlapped Then
            ' Overlapped mode watches the low ten comm event bits; the blocking path watches only
            ' received-character events.
            If SetCommMask(TapiCommNative._portHandle, 1023) = 0 Then
                RaiseEvent HasError("Cannot initialize CommMask")
                Exit Sub
            End If
        Else
            SetCommMask(TapiCommNative._portHandle, 1)
        End If
        ' IConnected and the timer are enabled only after the whole setup succeeds.
        TapiCommNative.IConnected = True
        ' Handshake, abort and completion flags are cleared so the new session starts from a known
        ' state.
        TapiCommNative.Established = False
        TapiCommNative.XferAborted = False
        TapiCommNative.RemoteAbort = False
        TapiCommNative.TransferDone = False
        MiscTimer.Enabled = True
        Exit Sub

ExitProcedure:
        RaiseEvent HasError("Can not open " & _portName & " COM port currently opened by other program!")
    End Sub

    Private Sub ClosePort()
        Try
            Dim Cid As IntPtr = New IntPtr(TapiCommNative._portHandle)
            Dim retvalue As Boolean = CloseHandle(Cid)
            TapiCommNative.IConnected = False
            TapiCommNative._portHandle = -1
            Exit Sub
        Catch ex As Exception
            Exit Sub
        Finally
            ' Finally resets the connection flag and handle even when CloseHandle throws, so a
            ' later open check sees the port as closed.
            TapiCommNative.IConnected = False
            TapiCommNative._portHandle = -1
        End Try
    End Sub

End Class
End Namespace
