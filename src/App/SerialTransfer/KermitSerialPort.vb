Namespace App.SerialTransfer
''' <summary>
''' All protocol state (negotiated parameters, check type, running checksum, data offset and the
''' three byte buffers) lives in module-level fields. Every call reads or changes what earlier calls
''' left, so the order in which callers invoke these routines matters.
''' </summary>
Module KermitSerialPort
    Private Const ModeOff = 0
    Private Const ModeOn = 1
    ''' <summary>
    ''' Largest packet length the peer accepts in the single-character length field. SendPacket
    ''' switches to the extended header once the computed length exceeds it.
    ''' </summary>
    Private _maxPacket As Integer 'MaxPacket
    Private _minPacket As Integer 'MinPacket
    Private _padCount As Integer 'Index
    Private _padChar As Byte 'fromIndex
    Private _eol As Byte 'EOL
    Private _qctl As Byte 'QCTL
    Private _qbin As Byte 'QBIN
    ''' <summary>
    ''' Check type in force for framing and verification: "1", "2" or "3". GetHeaderLength,
    ''' AccumulateChecksum, SendPacket and ReceivePacket all branch on it.
    ''' </summary>
    Private _checkType As Byte 'CheckSum
    ''' <summary>
    ''' Check type asked for during negotiation. ValidatePacket tests received packets against it
    ''' and then adopts it as _checkType.
    ''' </summary>
    Private _requestedCheckType As Byte 'KcheckSum
    Private _repeatChar As Byte 'RepeatFlag
    ''' <summary>
    ''' Running sum of packet characters after the mark byte. AccumulateChecksum adds to it only for
    ''' check types "1" and "2"; type "3" is computed separately through KCRC16.
    ''' </summary>
    Private _checksum As Integer 'KCheckSum
    ''' <summary>
    ''' Capability bits. Bit 2 (CapLongPackets) enables the long-length fields, and bit 4
    ''' (CapSlidingWindows) enables the window-size field in the parameter exchange.
    ''' </summary>
    Private _capabilities As Byte 'Capas
    Private _windowSize As Integer 'WindowsSize
    ''' <summary>
    ''' Negotiated long-packet length. A value of 0 means no long packets, and the encoders then
    ''' fall back to _maxPacket as their size limit.
    ''' </summary>
    Private _longPacket As Integer 'LongPacket
    Private _repeatEnabled As Boolean 'RepeatEnable
    Private _qbinEnabled As Boolean 'QBINenable
    ''' <summary>
    ''' Index in TapiCommNative._writeBuffer where the received data field begins: 4 after a normal
    ''' header, 7 after an extended one. The decoders and parameter parsers all read from here.
    ''' </summary>
    Private _dataOffset As Integer
    Private _lastPacketLength As Integer
    Private Const CapNone = &H0
    Private Const CapLongPackets = &H2
    Private Const CapSlidingWindows = &H4
    Private Const CapAttributes = &H8
    ''' <summary>
    ''' BufferCount and BufferPosition mark the unread window of _receiveBuffer. TryReadByte refills
    ''' from the port only when the two are equal.
    ''' </summary>
    Friend BufferCount As Integer 'RxData_End
    Friend BufferPosition As Integer 'RxData_Ptr
    Private _retryCount As Integer
    Private _linkActive As Boolean

    ''' <summary>
    ''' Win32 serial and file APIs, with handles passed as 32-bit Integers.
    ''' </summary>
    Private Declare Function SetCommState Lib "kernel32.dll" Alias "SetCommState"(ByVal hCommDev As Integer, ByRef lpDCB As TapiCommNative.DeviceControlBlock) As Integer
    Private Declare Function GetCommState Lib "kernel32.dll" Alias "GetCommState"(ByVal hCommDev As Integer, ByRef lpDCB As TapiCommNative.DeviceControlBlock) As Integer
    Private Declare Auto Function BuildCommDCB Lib "kernel32.dll" Alias "BuildCommDCB"(ByVal lpDef As String, ByRef lpDCB As TapiCommNative.DeviceControlBlock) As Integer
    Private Declare Function SetupComm Lib "kernel32.dll" Alias "SetupComm"(ByVal hFile As Integer, ByVal dwInQueue As Integer, ByVal dwOutQueue As Integer) As Integer
    Private Declare Function SetCommTimeouts Lib "kernel32.dll" Alias "SetCommTimeouts"(ByVal hFile As Integer, ByRef lpCommTimeouts As TapiCommNative.CommTimeouts) As Integer
    Private Declare Function GetCommTimeouts Lib "kernel32.dll" Alias "GetCommTimeouts"(ByVal hFile As Integer, ByRef lpCommTimeouts As TapiCommNative.CommTimeouts) As Integer
    Private Declare Function ClearCommError Lib "kernel32.dll" Alias "ClearCommError"(ByVal hFile As Integer, ByRef lpErrors As Integer, ByRef lpStat As TapiCommNative.ComStat) As Integer
    Private Declare Function GetCommError Lib "kernel32.dll" Alias "GetCommError"(ByVal hFile As Integer, ByRef lpStat As TapiCommNative.ComStat) As Integer
    Private Declare Function GetLastError Lib "KERNEL32.dll" Alias "GetLastError"() As Integer
    Private Declare Function PurgeComm Lib "kernel32.dll" Alias "PurgeComm"(ByVal hFile As Integer, ByVal dwFlags As Integer) As Integer
    Private Declare Function EscapeCommFunction Lib "kernel32.dll" Alias "EscapeCommFunction"(ByVal hFile As Integer, ByVal dwFunc As Integer) As Boolean
    ''' <summary>
    ''' WriteFile and ReadFile are each declared twice: once passing 0 as the overlapped pointer for
    ''' blocking calls, and once passing an Overlapped structure by reference for asynchronous port
    ''' I/O.
    ''' </summary>
    Private Declare Function WriteFileSync Lib "kernel32.dll" Alias "WriteFile"(ByVal hFile As Integer, ByVal lpBuffer() As Byte, ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByVal lpOverlapped As Integer) As Integer
    Private Declare Function WriteFileOverlapped Lib "kernel32.dll" Alias "WriteFile"(ByVal hFile As Integer, ByVal lpBuffer() As Byte, ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByRef lpOverlapped As TapiCommNative.Overlapped) As Integer
    Private Declare Function ReadFileSync Lib "kernel32.dll" Alias "ReadFile"(ByVal hFile As Integer, <System.Runtime.InteropServices.Out()> ByVal lpBuffer() As Byte, ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByVal lpOverlapped As Integer) As Integer
    Private Declare Function ReadFileOverlapped Lib "kernel32.dll" Alias "ReadFile"(ByVal hFile As Integer, <System.Runtime.InteropServices.Out()> ByVal lpBuffer() As Byte, ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByRef lpOverlapped As TapiCommNative.Overlapped) As Integer
    Private Declare Auto Function CreateFile Lib "kernel32.dll" Alias "CreateFile"(ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As Integer, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer
    Friend Declare Function GetCommModemStatus Lib "kernel32.dll" Alias "GetCommModemStatus"(ByVal hFile As Integer, ByRef lpModemStat As Integer) As Boolean
    Private Declare Function SetEvent Lib "kernel32.dll" Alias "SetEvent"(ByVal hEvent As Integer) As Boolean
    Private Declare Function WaitForSingleObject Lib "kernel32.dll" Alias "WaitForSingleObject"(ByVal hHandle As Integer, ByVal dwMilliseconds As Integer) As Integer
    Private Declare Function GetOverlappedResult Lib "kernel32.dll" Alias "GetOverlappedResult"(ByVal hFile As Integer, ByRef lpOverlapped As TapiCommNative.Overlapped, ByRef lpNumberOfBytesTransferred As Integer, ByVal bWait As Integer) As Integer
    Private Declare Function CancelIo Lib "kernel32.dll" Alias "CancelIo"(ByVal hFile As Integer) As Integer
    Private Declare Function SetCommMask Lib "kernel32.dll" Alias "SetCommMask"(ByVal hFile As Integer, ByVal dwEvtMask As Integer) As Integer
    Private Declare Function SetCommBreak Lib "kernel32.dll" Alias "SetCommBreak"(ByVal hFile As Integer) As Boolean
    Private Declare Function ClearCommBreak Lib "kernel32.dll" Alias "ClearCommBreak"(ByVal hFile As Integer) As Boolean
    Private Declare Auto Function CreateEvent Lib "kernel32.dll" Alias "CreateEvent"(ByVal lpEventAttributes As Integer, ByVal bManualReset As Integer, ByVal bInitialState As Integer, ByVal lpName As String) As Integer
    Private Declare Function GetFileSize Lib "kernel32.dll" Alias "GetFileSize"(ByVal hFile As Integer, ByRef lpFileSizeHigh As Integer) As Integer
    Private Declare Sub Sleep Lib "kernel32.dll" Alias "Sleep"(ByVal dwMilliseconds As Integer)
    Private Declare Function SetFilePointer Lib "kernel32.dll" Alias "SetFilePointer"(ByVal hFile As Integer, ByVal lDistanceToMove As Integer, ByVal lpDistanceToMoveHigh As Integer, ByVal dwMoveMethod As Integer) As Integer
    Private Declare Function FlushFileBuffer Lib "kernel32.dll" Alias "FlushFileBuffer"(ByVal hFile As Integer) As Integer

    ''' <summary>
    ''' Each buffer holds 4097 bytes, since VB array bounds are inclusive. _fileBuffer is reused by
    ''' file reading, packet decoding and file writing, so its contents do not survive from one of
    ''' these paths to another.
    ''' </summary>
    Private _fileBuffer(4096) As Byte
    ''' <summary>
    ''' Exact bytes of the last packet SendPacket transmitted, kept so ResendLastPacket can repeat
    ''' it unchanged.
    ''' </summary>
    Private _lastPacket(4096) As Byte
    ''' <summary>
    ''' Holds bytes read from the port. ReadIntoBuffer fills it, and TryReadByte consumes it one
    ''' byte at a time.
    ''' </summary>
    Private _receiveBuffer(4096) As Byte

    ''' <summary>
    ''' Forces single-character checks, for example around an exchange that must use type "1", until
    ''' RestoreVersion puts back the requested type.
    ''' </summary>
    Friend Sub SetVersionOne()
        _checkType = Asc("1")
    End Sub

    Friend Sub SetLinkActive(ByVal active As Boolean)
        _linkActive = active
    End Sub

    Friend Sub RestoreVersion()
        _checkType = _requestedCheckType
    End Sub

    ''' <summary>
    ''' Reads up to count bytes from the port into _receiveBuffer at offset and returns how many
    ''' arrived. The shared chunk buffer is resized to exactly count first, so count must be at
    ''' least 1.
    ''' </summary>
    Friend Function ReadIntoBuffer(ByVal offset As Integer, ByVal count As Integer) As Integer
        Dim bytesRead As Integer
        ReDim TapiCommNative._chunkBuffer(count - 1)
        Dim lastError As Integer, result As Integer 'SERIAL_READFILE
        ' The buffer stays pinned while an overlapped read may still write into it.
        Dim pinned As Runtime.InteropServices.GCHandle = Runtime.InteropServices.GCHandle.Alloc(TapiCommNative._chunkBuffer, Runtime.InteropServices.GCHandleType.Pinned)
        If TapiCommNative.useOverlapped Then
            result = ReadFileOverlapped(TapiCommNative._portHandle, TapiCommNative._chunkBuffer, count, bytesRead, TapiCommNative._readOverlapped)
        Else
            result = ReadFileSync(TapiCommNative._portHandle, TapiCommNative._chunkBuffer, count, bytesRead, 0)
        End If
        ' In overlapped mode, a zero result with last error 997 (ERROR_IO_PENDING) means the read
        ' is still in progress. It is given 500 ms on its event before being cancelled.
        If result = 0 And TapiCommNative.useOverlapped Then
            lastError = GetLastError()
            If lastError = 997 Then
                result = WaitForSingleObject(TapiCommNative._readOverlapped.hEvent, 500)
                ' A wait result of 0 is WAIT_OBJECT_0: the read finished, and GetOverlappedResult
                ' without waiting supplies the byte count.
                If result = 0 Then
                    ' Get the bytes read
                    If GetOverlappedResult(TapiCommNative._portHandle, TapiCommNative._readOverlapped, bytesRead, 0) Then lastError = bytesRead
                Else
                    ' A read still pending is cancelled and waited for, so it writes nothing later.
                    CancelIo(TapiCommNative._portHandle)
                    GetOverlappedResult(TapiCommNative._portHandle, TapiCommNative._readOverlapped, bytesRead, 1)
                End If
            End If
        End If
        pinned.Free()

        ' Only bytesRead bytes are copied, so a timed-out or cancelled read contributes zero or
        ' partial data.
        Array.Copy(TapiCommNative._chunkBuffer, 0, _receiveBuffer, offset, bytesRead)
        Sleep(1)
        Return bytesRead
    End Function

    ''' <summary>
    ''' Delivers the next received byte in TapiCommNative._rxByte(0) and returns True. It makes 101
    ''' attempts with a 100 ms sleep after each empty one, so it gives up and returns False after
    ''' roughly ten seconds without data.
    ''' </summary>
    Friend Function TryReadByte() As Boolean
        Dim attempt As Integer
        Dim available As Integer
        For attempt = 0 To 100
            If BufferPosition = BufferCount Then
                available = TapiCommNative.GetAvailDataCount()
                If available > 0 Then
                    ' Refills are capped at 1600 bytes per port read. Any surplus stays queued in
                    ' the driver for the next refill.
                    If available > 1600 Then
                        BufferCount = ReadIntoBuffer(0, 1600)
                    Else
                        BufferCount = ReadIntoBuffer(0, available)
                    End If

                    ' Each refill starts writing at index 0, which is safe only because it happens
                    ' when the previous window is fully consumed.
                    BufferPosition = 0
                End If
            End If

            If BufferPosition < BufferCount Then
                TapiCommNative._rxByte(0) = _receiveBuffer(BufferPosition)
                BufferPosition = BufferPosition + 1
                Return True
            End If
            Sleep(100)
        Next
        Return False
    End Function

    ''' <summary>
    ''' Sends the text "Cancelled" as the data of a packet of type 69 ("E") with the current
    ''' sequence number. The nine bytes are staged in _writeBuffer because SendPacket takes its data
    ''' from there.
    ''' </summary>
    Friend Sub SendCancelCommand()
        TapiCommNative._writeBuffer(0) = Asc("C")
        TapiCommNative._writeBuffer(1) = Asc("a")
        TapiCommNative._writeBuffer(2) = Asc("n")
        TapiCommNative._writeBuffer(3) = Asc("c")
        TapiCommNative._writeBuffer(4) = Asc("e")
        TapiCommNative._writeBuffer(5) = Asc("l")
        TapiCommNative._writeBuffer(6) = Asc("l")
        TapiCommNative._writeBuffer(7) = Asc("e")
        TapiCommNative._writeBuffer(8) = Asc("d")
        SendPacket(69, TapiCommNative.SequenceNumber, 9)
    End Sub

    ''' <summary>
    ''' Maps a value 0..94 onto a printable character by adding 32, so 94 becomes 126 "~". Only the
    ''' low 8 bits are used, and any sum above 255 is clamped to 255, for example 250 gives 255.
    ''' </summary>
    Friend Function ToPrintable(ByVal value As Integer) As Byte
        If (value And 255) + 32 > 255 Then
            Return 255
        Else
            Return CByte((value And 255) + 32)
        End If
    End Function

    ''' <summary>
    ''' Inverse of ToPrintable: subtracts 32, so "~" (126) gives 94. A byte below 32 cannot be
    ''' decoded and yields 255 instead of a negative value.
    ''' </summary>
    Friend Function FromPrintable(ByVal value As Integer) As Byte
        If (value And 255) - 32 < 0 Then
            Return 255
        Else
            Return CByte((value And 255) - 32)
        End If
    End Function

    ''' <summary>
    ''' Flips bit 6, turning control codes into printable letters and back: 1 becomes 65 "A", 127
    ''' becomes 63 "?".
    ''' </summary>
    Friend Function ToggleControlBit(ByVal value As Byte) As Byte
        Return CByte(value Xor 64)
    End Function

    ''' <summary>
    ''' Sequence numbers wrap modulo 64, so 63 is followed by 0.
    ''' </summary>
    Friend Function NextSequence(ByVal sequence As Byte) As Byte
        Return ((sequence + 1) Mod 64)
    End Function

    ''' <summary>
    ''' Steps back one sequence number, wrapping 0 to 63.
    ''' </summary>
    Friend Function PreviousSequence(ByVal sequence As Byte) As Byte
        Dim previous As Integer = sequence
        previous -= 1
        If previous < 0 Then previous = 63
        Return CByte(previous)
    End Function

    Friend Function IsControlChar(ByVal value As Byte) As Boolean
        If value <= 31 Or value = 127 Then
            Return True
        Else
            Return False
        End If
    End Function

    Friend Function HasHighBit(ByVal value As Byte) As Boolean
        Dim highBit As Integer = (value And &H80)
        If highBit = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns the count of packet characters besides the data that the length field covers:
    ''' sequence, type and the check characters. The result is 2 plus 1, 2 or 3 check characters for
    ''' types "1", "2" and "3", so 9 data bytes under type "1" give a length of 12.
    ''' </summary>
    Friend Function GetHeaderLength() As Integer
        Dim headerLength As Integer
        If _checkType = Asc("1") Then
            headerLength = 3
        ElseIf _checkType = Asc("2") Then
            headerLength = 4
        Else
            headerLength = 5
        End If
        Return headerLength
    End Function

    ''' <summary>
    ''' Adds a transmitted or received character to the running arithmetic sum. A Byte is always
    ''' within 0..255, so in practice the first branch handles every value. For type "3" nothing is
    ''' added.
    ''' </summary>
    Friend Sub AccumulateChecksum(ByVal value As Byte)
        If _checkType = Asc("1") Or _checkType = Asc("2") Then
            If value >= 0 And value <= 256 Then
                _checksum = _checksum + value
            Else
                If value < 0 Then
                    _checksum = _checksum + 256 + value
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds and transmits one framed packet into TapiCommNative._readBuffer: mark byte 1, length,
    ''' sequence, type, the data taken from _writeBuffer(0..dataLength-1), the check characters and
    ''' _eol. It then saves a copy for resending. The caller must have placed the data in
    ''' _writeBuffer beforehand.
    ''' </summary>
    Friend Sub SendPacket(ByVal packetType As Byte, ByVal sequence As Integer, ByVal dataLength As Integer)
        Dim packetLength As Integer
        Dim i As Integer
        Dim headerSum As Integer

        ' Padding characters go out as a separate transmission first. _readBuffer is then
        ' overwritten by the packet itself.
        If _padCount > 0 Then
            For i = 0 To _padCount - 1
                TapiCommNative._readBuffer(i) = _padChar
            Next

            TapiCommNative.TxData(0, _padCount)
        End If

        'unnumbered
        TapiCommNative._readBuffer(0) = 1

        packetLength = dataLength + GetHeaderLength()
        ' The sum restarts here and covers every character from the length field onward, never the
        ' mark byte.
        _checksum = 0

        ' Normal header example: 9 data bytes with type "1" give length 12, sent as
        ' ToPrintable(12) = 44 ",".
        If packetLength <= _maxPacket Then
            TapiCommNative._readBuffer(1) = ToPrintable(packetLength)
            AccumulateChecksum(TapiCommNative._readBuffer(1))
            TapiCommNative._readBuffer(2) = ToPrintable(sequence)
            AccumulateChecksum(TapiCommNative._readBuffer(2))

            TapiCommNative._readBuffer(3) = packetType
            AccumulateChecksum(TapiCommNative._readBuffer(3))

            TapiCommNative._txLength = 4
        Else
            ' Extended header. A length character of 32 (value 0) announces that the real length
            ' follows in two base-95 characters, protected by a header check character.
            TapiCommNative._readBuffer(1) = ToPrintable(0)
            AccumulateChecksum(TapiCommNative._readBuffer(1))
            headerSum = TapiCommNative._readBuffer(1)

            TapiCommNative._readBuffer(2) = ToPrintable(sequence)
            AccumulateChecksum(TapiCommNative._readBuffer(2))
            headerSum = headerSum + TapiCommNative._readBuffer(2)

            TapiCommNative._readBuffer(3) = packetType
            AccumulateChecksum(TapiCommNative._readBuffer(3))
            headerSum = headerSum + TapiCommNative._readBuffer(3)

            'Extended length
            packetLength = packetLength - 2
            TapiCommNative._readBuffer(4) = ToPrintable(packetLength \ 95)
            AccumulateChecksum(TapiCommNative._readBuffer(4))
            headerSum = headerSum + TapiCommNative._readBuffer(4)
            TapiCommNative._readBuffer(5) = ToPrintable(packetLength Mod 95)
            AccumulateChecksum(TapiCommNative._readBuffer(5))
            headerSum = headerSum + TapiCommNative._readBuffer(5)

            'Header checksum
            headerSum = headerSum And &HFFF

            ' Folds the top two bits of the low byte back into six bits. For example, a sum of 200
            ' has bits 6 and 7 set (value 3), so (3 + 200) And 63 = 11.
            headerSum = ((TapiCommNative.RightShift(headerSum And 192, 6)) + headerSum) And &H3F

            TapiCommNative._readBuffer(6) = ToPrintable(headerSum)
            AccumulateChecksum(TapiCommNative._readBuffer(6))

            TapiCommNative._txLength = 7
        End If

        For i = 0 To dataLength - 1
            TapiCommNative._readBuffer(TapiCommNative._txLength) = TapiCommNative._writeBuffer(i)
            TapiCommNative._txLength = TapiCommNative._txLength + 1

            AccumulateChecksum(TapiCommNative._writeBuffer(i))
        Next

        ' Appends the check characters. Type "1" is one folded 6-bit character. Type "2" splits a
        ' 12-bit sum into two 6-bit characters, for example 1000 gives 15 and 40. Type "3" splits
        ' the 16-bit CRC into 4 + 6 + 6 bits.
        Select Case _checkType
            Case Asc("1")
                _checksum = _checksum And &HFFF
                _checksum = ((TapiCommNative.RightShift(_checksum And 192, 6)) + _checksum) And &H3F
                TapiCommNative._readBuffer(TapiCommNative._txLength) = ToPrintable(_checksum)
                TapiCommNative._txLength = TapiCommNative._txLength + 1
            Case Asc("2")
                _checksum = _checksum And &HFFF
                TapiCommNative._readBuffer(TapiCommNative._txLength) = ToPrintable(TapiCommNative.RightShift(_checksum, 6) And &H3F)
                TapiCommNative._txLength = TapiCommNative._txLength + 1
                TapiCommNative._readBuffer(TapiCommNative._txLength) = ToPrintable(_checksum And &H3F)
                TapiCommNative._txLength = TapiCommNative._txLength + 1
            Case Asc("3")
                ' KCRC16 is called with positions 1 through _txLength - 1, starting after the mark
                ' byte, and leaves its result in TapiCommNative._crcValue.
                TapiCommNative.KCRC16(1, TapiCommNative._txLength - 1, False)
                TapiCommNative._readBuffer(TapiCommNative._txLength) = ToPrintable(TapiCommNative.RightShift(TapiCommNative._crcValue, 12) And &HF)
                TapiCommNative._txLength = TapiCommNative._txLength + 1
                TapiCommNative._readBuffer(TapiCommNative._txLength) = ToPrintable(TapiCommNative.RightShift(TapiCommNative._crcValue, 6) And &H3F)
                TapiCommNative._txLength = TapiCommNative._txLength + 1
                TapiCommNative._readBuffer(TapiCommNative._txLength) = ToPrintable(TapiCommNative._crcValue And &H3F)
                TapiCommNative._txLength = TapiCommNative._txLength + 1
        End Select

        ' Terminates the packet with the negotiated end-of-line byte (13 by default).
        TapiCommNative._readBuffer(TapiCommNative._txLength) = _eol 'CrReturn
        TapiCommNative._txLength = TapiCommNative._txLength + 1

        TapiCommNative.TxData(0, TapiCommNative._txLength)

        ' Saves the whole frame, padding excluded, so ResendLastPacket can reproduce it byte for
        ' byte even after _readBuffer is reused.
        For i = 0 To TapiCommNative._txLength - 1
            _lastPacket(i) = TapiCommNative._readBuffer(i)
        Next

        _lastPacketLength = TapiCommNative._txLength
    End Sub

    ''' <summary>
    ''' Retransmits the saved frame verbatim, including its old sequence number and check
    ''' characters. Pending input is cleared first so stale bytes are not taken as the peer's reply.
    ''' </summary>
    Friend Sub ResendLastPacket()
        Dim i As Integer

        TapiCommNative.ClearInput()

        TapiCommNative._txLength = _lastPacketLength

        For i = 0 To _lastPacketLength - 1
            TapiCommNative._readBuffer(i) = _lastPacket(i)
        Next

        TapiCommNative.TxData(0, TapiCommNative._txLength)
    End Sub

    ''' <summary>
    ''' Moves the received data field from _dataOffset down to the start of _writeBuffer, staging it
    ''' through _readBuffer because the source and destination ranges overlap.
    ''' </summary>
    Friend Sub RestoreFromSaved()
        Dim i As Short

        'fromMem -> Mem
        For i = 1 To TapiCommNative._dataLength
            TapiCommNative._readBuffer(i - 1) = TapiCommNative._writeBuffer(_dataOffset + i - 1)
        Next

        'Mem -> fromMem
        For i = 1 To TapiCommNative._dataLength
            TapiCommNative._writeBuffer(i - 1) = TapiCommNative._readBuffer(i - 1)
        Next
    End Sub

    ''' <summary>
    ''' Moves the data before the first space to the front of _writeBuffer. The count is reset at
    ''' every space, so it ends as the number of bytes before the last space. For example, "abc def"
    ''' returns 3 with "abc" in place, and data without a space returns 0.
    ''' </summary>
    Friend Function TrimFromBuffer() As Short
        Dim found As Boolean = False
        Dim i As Short
        Dim count As Short
        Dim result As Short
        For i = 1 To TapiCommNative._dataLength
            If TapiCommNative._writeBuffer(_dataOffset + i - 1) = Asc(" ") Then
                found = True
                count = i - 1
                Continue For
            End If
            If found = True Then Continue For
            TapiCommNative._readBuffer(i - 1) = TapiCommNative._writeBuffer(_dataOffset + i - 1)

        Next
        For i = 1 To count
            TapiCommNative._writeBuffer(i - 1) = TapiCommNative._readBuffer(i - 1)
        Next
        result = count
        Return result
    End Function

    ''' <summary>
    ''' Keeps only what follows the first space, dropping every later space as well, and moves it to
    ''' the front of _writeBuffer. For example, "GET a b" yields "ab" and returns 2. Data with no
    ''' space yields 0.
    ''' </summary>
    Friend Function StripSpaces() As Short
        Dim found = False 'White Space Loop.
        Dim count As Short = 0
        Dim i As Short
        Dim result As Short
        For i = 1 To TapiCommNative._dataLength
            If TapiCommNative._writeBuffer(_dataOffset + i - 1) = Asc(" ") Then
                found = True
                Continue For
            End If
            If found Then
                TapiCommNative._readBuffer(count) = TapiCommNative._writeBuffer(_dataOffset + i - 1)
                count = count + 1
            End If
        Next
        For i = 1 To count
            TapiCommNative._writeBuffer(i - 1) = TapiCommNative._readBuffer(i - 1)
        Next
        result = count
        Return result
    End Function

    ''' <summary>
    ''' Reinterprets a type "1" check failure as the first character of the requested longer check.
    ''' For type "2" the already accumulated sum is compared in two halves. For type "3" a CRC over
    ''' the received frame is compared in three parts, reading the extra characters from the port.
    ''' On success the requested type becomes the current one.
    ''' </summary>
    Friend Function ValidatePacket() As Object
        Dim expected As Integer

        ' The running sum is available here only because it was accumulated while _checkType was
        ' still "1".
        If _requestedCheckType = Asc("2") Then
            _checksum = _checksum And &HFFF
            expected = (TapiCommNative.RightShift(_checksum, 6) And &H3F)
            If expected = FromPrintable(TapiCommNative._rxByte(0)) Then
                If Not TryReadByte() Then Return False
                If (_checksum And &H3F) <> FromPrintable(TapiCommNative._rxByte(0)) Then Return False
                GoTo Accepted
            Else
                Return False
            End If
        ElseIf _requestedCheckType = Asc("3") Then
            ' The CRC covers _writeBuffer positions 1 through the last data byte, matching the
            ' span SendPacket protects.
            TapiCommNative.KCRC16(1, _dataOffset + TapiCommNative._dataLength - 1, True)
            expected = (TapiCommNative.RightShift(TapiCommNative._crcValue, 12) And &HF)
            If expected <> FromPrintable(TapiCommNative._rxByte(0)) Then Return False
            If Not TryReadByte() Then Return False
            If ((TapiCommNative.RightShift(TapiCommNative._crcValue, 6) And &H3F)) <> FromPrintable(TapiCommNative._rxByte(0)) Then Return False
            If Not TryReadByte() Then Return False
            If (TapiCommNative._crcValue And &H3F) <> FromPrintable(TapiCommNative._rxByte(0)) Then Return False
        Else
            Return False
        End If
' Reached only when every check character matched. Later packets are framed and verified with the
' longer check.
Accepted:
        _checkType = _requestedCheckType
        Return True
    End Function

    ''' <summary>
    ''' ReceivePacket for the file transfers: a packet that fails its check counts as none, with
    ''' type Q as before its type is read.
    ''' </summary>
    Friend Sub ReceiveCheckedPacket()
        If Not CBool(ReceivePacket()) Then TapiCommNative._packetType = Asc("Q")
    End Sub

    ''' <summary>
    ''' Reads one packet from the port into TapiCommNative._writeBuffer, mirroring SendPacket's
    ''' layout with the mark byte at index 0. It sets _rxSequence, _packetType, _dataLength,
    ''' _decodedLength and _dataOffset. The result is a boxed Boolean: False on a timeout, a padding
    ''' mismatch or any check failure.
    ''' </summary>
    Friend Function ReceivePacket() As Object
        ' _packetType is preset to "Q" so a failure before the type byte is read leaves a
        ' recognisable value.
        TapiCommNative._packetType = Asc("Q")
        _checksum = 0
        If _padCount > 0 Then
            For i As Integer = 0 To _padCount - 1
                If Not TryReadByte() Then Return False
                If Not TapiCommNative._rxByte(0) = _padChar Then Return False
            Next
        End If

        ' Bytes before the first mark are discarded. Extra mark bytes right after it are skipped
        ' as well, because neither branch fires for them. The first non-mark byte after a mark is
        ' the length character.
        Dim markSeen As Boolean = False
        Dim headerStarted As Boolean = False
        While Not headerStarted
            If Not TryReadByte() Then Return False
            If TapiCommNative._rxByte(0) = 1 And markSeen = False Then
                markSeen = True
            ElseIf TapiCommNative._rxByte(0) <> 1 And markSeen = True Then
                headerStarted = True
            End If
        End While

        'numbered
        TapiCommNative._writeBuffer(0) = 1
        _checksum = 0

        ' A length value of 0 selects the extended header, so the sum is restarted and built from
        ' the length character onward, as on the sending side.
        If FromPrintable(TapiCommNative._rxByte(0)) = 0 Then
            Dim headerSum As Integer = 0
            TapiCommNative._writeBuffer(1) = TapiCommNative._rxByte(0)
            AccumulateChecksum(TapiCommNative._rxByte(0))
            headerSum = headerSum + TapiCommNative._rxByte(0)
            '3
            If Not TryReadByte() Then Return False
            TapiCommNative._rxSequence = FromPrintable(TapiCommNative._rxByte(0))
            AccumulateChecksum(TapiCommNative._rxByte(0))
            '4
            headerSum = headerSum + TapiCommNative._rxByte(0)
            TapiCommNative._writeBuffer(2) = TapiCommNative._rxByte(0)
            '5
            If Not TryReadByte() Then Return False
            TapiCommNative._packetType = TapiCommNative._rxByte(0)
            AccumulateChecksum(TapiCommNative._rxByte(0))
            '6
            headerSum = headerSum + TapiCommNative._rxByte(0)
            TapiCommNative._writeBuffer(3) = TapiCommNative._rxByte(0)
            '7
            If Not TryReadByte() Then Return False

            TapiCommNative._dataLength = 95 * FromPrintable(TapiCommNative._rxByte(0))
            AccumulateChecksum(TapiCommNative._rxByte(0))
            '8
            headerSum = headerSum + TapiCommNative._rxByte(0)
            TapiCommNative._writeBuffer(4) = TapiCommNative._rxByte(0)
            '9
            If Not TryReadByte() Then Return False

            ' Data length = 95 * high + low - header length + 2, restoring the two characters
            ' SendPacket removed. For example, characters 2 and 13 under type "3" give 203 - 5 + 2
            ' = 200.
            TapiCommNative._dataLength = TapiCommNative._dataLength + FromPrintable(TapiCommNative._rxByte(0)) - GetHeaderLength() + 2
            AccumulateChecksum(TapiCommNative._rxByte(0))
            '10
            headerSum = headerSum + TapiCommNative._rxByte(0)
            TapiCommNative._writeBuffer(5) = TapiCommNative._rxByte(0)

            headerSum = headerSum And &HFFF
            headerSum = ((TapiCommNative.RightShift(headerSum And 192, 6)) + headerSum) And &H3F

            '11
            If Not TryReadByte() Then Return False
            ' A header check mismatch rejects the packet before any data is read.
            If headerSum <> FromPrintable(TapiCommNative._rxByte(0)) Then Return False
            AccumulateChecksum(TapiCommNative._rxByte(0))

            TapiCommNative._writeBuffer(6) = TapiCommNative._rxByte(0)
            _dataOffset = 7
        Else
            ' Normal header: data length is the length value minus GetHeaderLength, for example 12
            ' - 3 = 9 under type "1". A length character below 32 decodes as 255, which gives a
            ' large length.
            TapiCommNative._dataLength = FromPrintable(TapiCommNative._rxByte(0)) - GetHeaderLength()
            AccumulateChecksum(TapiCommNative._rxByte(0))

            TapiCommNative._writeBuffer(1) = TapiCommNative._rxByte(0)
            If Not TryReadByte() Then Return False

            TapiCommNative._rxSequence = FromPrintable(TapiCommNative._rxByte(0))
            AccumulateChecksum(TapiCommNative._rxByte(0))
            TapiCommNative._writeBuffer(2) = TapiCommNative._rxByte(0)

            If Not TryReadByte() Then Return False
            TapiCommNative._packetType = TapiCommNative._rxByte(0)
            AccumulateChecksum(TapiCommNative._rxByte(0))
            TapiCommNative._writeBuffer(3) = TapiCommNative._rxByte(0)

            _dataOffset = 4
        End If

        'DataField
        For i As Integer = 0 To TapiCommNative._dataLength - 1
            If Not TryReadByte() Then Return False
            TapiCommNative._writeBuffer(_dataOffset + i) = TapiCommNative._rxByte(0)
            AccumulateChecksum(TapiCommNative._rxByte(0))
        Next

        'CrReturn
        TapiCommNative._writeBuffer(_dataOffset + TapiCommNative._dataLength) = 0

        ' _decodedLength starts as the raw field length; DecodePacketData later replaces it with
        ' the decoded length.
        TapiCommNative._decodedLength = TapiCommNative._dataLength
        Select Case _checkType
            Case Asc("1")
                _checksum = _checksum And &HFFF
                If Not TryReadByte() Then Return False
                ' A matching single check character accepts the packet. Otherwise ValidatePacket
                ' tries the same character as the start of the requested longer check.
                If (((TapiCommNative.RightShift(_checksum And 192, 6)) + _checksum) And &H3F) = FromPrintable(TapiCommNative._rxByte(0)) Then

                ElseIf Not ValidatePacket() Then
                    Return False
                End If
            Case Asc("2")
                _checksum = _checksum And &HFFF
                If Not TryReadByte() Then Return False
                If ((TapiCommNative.RightShift(_checksum, 6)) And &H3F) <> FromPrintable(TapiCommNative._rxByte(0)) Then Return False
                If Not TryReadByte() Then Return False
                If (_checksum And &H3F) <> FromPrintable(TapiCommNative._rxByte(0)) Then Return False
            Case Asc("3")
                ' KCRC16 must run before the check characters are read, because it works on the
                ' frame already stored in _writeBuffer.
                TapiCommNative.KCRC16(1, _dataOffset + TapiCommNative._dataLength - 1, True)
                If Not TryReadByte() Then Return False

                Dim crcHigh As Integer = (TapiCommNative.RightShift(TapiCommNative._crcValue, 12) And &HF)
                If crcHigh <> FromPrintable(TapiCommNative._rxByte(0)) Then Return False
                If Not TryReadByte() Then Return False

                If ((TapiCommNative.RightShift(TapiCommNative._crcValue, 6)) And &H3F) <> FromPrintable(TapiCommNative._rxByte(0)) Then Return False
                If Not TryReadByte() Then Return False

                If (TapiCommNative._crcValue And &H3F) <> FromPrintable(TapiCommNative._rxByte(0)) Then Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Reads count bytes from the open file into _fileBuffer at offset, in blocks of 1200, and
    ''' returns the bytes actually read. For example, 2048 gives one full block and one remainder of
    ''' 848. The total is also added to TapiCommNative._totalRead.
    ''' </summary>
    Friend Function ReadFileChunks(ByVal offset As Integer, ByVal count As Integer) As Integer
        Dim readResult As Integer
        Dim block As Integer
        Dim totalRead As Integer
        Dim blockCount As Integer
        Dim chunkSize As Integer
        Dim bytesRead As Integer
        Dim remaining As Integer
        Dim result As Integer
        chunkSize = 1200
        Select Case count
            Case 0
                result = 0
            Case Else
                blockCount = count \ chunkSize
                ' A nonzero remainder converts to True, adding one more block for the partial
                ' tail.
                If count Mod chunkSize Then
                    blockCount = blockCount + 1
                End If
                totalRead = 0
                ReDim TapiCommNative._chunkBuffer(chunkSize - 1)
                For block = 1 To blockCount - 1
                    readResult = ReadFileSync(TapiCommNative._fileHandle, TapiCommNative._chunkBuffer, chunkSize, bytesRead, 0)
                    Array.Copy(TapiCommNative._chunkBuffer, 0, _fileBuffer, offset + (block - 1) * chunkSize, bytesRead)
                    Sleep(1)

                    totalRead = totalRead + bytesRead
                Next
                ' The last block is read separately with an exactly sized chunk buffer. For count
                ' 1200 the full-block loop does nothing, and this step reads all 1200.
                If (blockCount - 1) * chunkSize < count Then
                    remaining = count - (blockCount - 1) * chunkSize
                    ReDim TapiCommNative._chunkBuffer(remaining - 1)
                    readResult = ReadFileSync(TapiCommNative._fileHandle, TapiCommNative._chunkBuffer, remaining, bytesRead, 0)
                    Array.Copy(TapiCommNative._chunkBuffer, 0, _fileBuffer, offset + (blockCount - 1) * chunkSize, bytesRead)
                    Sleep(1)

                    totalRead = totalRead + bytesRead
                End If
                TapiCommNative._totalRead = TapiCommNative._totalRead + totalRead
                result = totalRead
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Undoes the sender's encoding of the data field in place. A repeat prefix plus count
    ''' character expands a run, the 8th-bit prefix sets bit 7, and the control prefix restores the
    ''' next character. The decoded bytes are rebuilt in _fileBuffer, copied back to _dataOffset,
    ''' and _decodedLength is set to the new size.
    ''' </summary>
    Friend Sub DecodePacketData()
        Dim position As Integer
        Dim highBit As Byte
        Dim current As Byte
        Dim repeatCount As Integer
        Dim low7 As Byte
        Dim i As Integer
        TapiCommNative._bufferIndex = 0
        For position = _dataOffset To _dataOffset + TapiCommNative._decodedLength - 1
            current = TapiCommNative._writeBuffer(position)
            repeatCount = 1
            ' Changing the For variable inside the loop in VB moves the scan forward, so each
            ' prefix consumes its following characters. For example, "~(A" decodes the count "("
            ' as 40 - 32 = 8 and emits 8 bytes of "A".
            If _repeatEnabled And current = _repeatChar Then
                position = position + 1
                current = TapiCommNative._writeBuffer(position)
                repeatCount = FromPrintable(current)
                position = position + 1
                current = TapiCommNative._writeBuffer(position)
            End If
            highBit = 0
            If _qbinEnabled And current = _qbin Then
                highBit = 128
                position = position + 1
                current = TapiCommNative._writeBuffer(position)
            End If
            ' After the control prefix, only characters whose low 7 bits are in 63..95 are
            ' toggled: "#J" becomes 10. Any other character is taken literally, so "##" yields "#"
            ' itself.
            If current = _qctl Then
                position = position + 1
                current = TapiCommNative._writeBuffer(position)
                low7 = current And &H7F
                If (low7 > 62) And (low7 < 96) Then
                    current = ToggleControlBit(current)
                End If
            End If
            ' The 8th bit is applied after control decoding, so "&#J" yields 128 Or 10 = 138.
            current = current Or highBit
            For i = 1 To repeatCount
                _fileBuffer(TapiCommNative._bufferIndex) = current
                TapiCommNative._bufferIndex = TapiCommNative._bufferIndex + 1
            Next
        Next
        For i = 1 To TapiCommNative._bufferIndex
            TapiCommNative._writeBuffer(_dataOffset + i - 1) = _fileBuffer(i - 1)
        Next
        TapiCommNative._decodedLength = TapiCommNative._bufferIndex
    End Sub

    ''' <summary>
    ''' Encodes the first length bytes of _writeBuffer into _readBuffer, then copies the result back
    ''' to the front of _writeBuffer and returns its size. It stops early once the packet budget is
    ''' reached. The local position is lost on return, and TapiCommNative._byteCount, which is added
    ''' to and not reset here, records how many source bytes were consumed.
    ''' </summary>
    Friend Function EncodeOutput(ByVal length As Integer) As Integer
        Dim current As Byte
        Dim position As Integer
        Dim outCount As Integer
        Dim runLength As Integer
        Dim i As Integer
        Dim savedPosition As Integer
        Dim low7 As Byte
        Dim high As Byte
        Dim headerLength As Integer
        Dim maxLength As Integer
        Dim done As Boolean

        ' The budget comes from the larger of the long-packet and normal limits, so with the
        ' defaults it uses 255.
        If _longPacket > _maxPacket Then
            maxLength = _longPacket
        Else
            maxLength = _maxPacket
        End If

        headerLength = GetHeaderLength()

        outCount = 0
        done = False

        Do
            If position >= length Then
                For i = 1 To outCount
                    TapiCommNative._writeBuffer(i - 1) = TapiCommNative._readBuffer(i - 1)
                Next
                Return outCount
            End If
            current = TapiCommNative._writeBuffer(position)

            TapiCommNative._byteCount = TapiCommNative._byteCount + 1

            If _repeatEnabled Then
                runLength = 1
                savedPosition = position
                position = position + 1
                ' Counts identical bytes while the run is at most 94. A longer run reaches 95,
                ' fails the test below and goes out one byte plainly, and the scan restarts on the
                ' next byte. For example, 100 equal bytes give 6 plain bytes followed by one
                ' compressed run of 94.
                Do While (runLength <= 94) And (position < length)
                    If TapiCommNative._writeBuffer(position) = current Then
                        runLength = runLength + 1
                        position = position + 1
                    Else
                        Exit Do
                    End If
                Loop
                ' Runs of 4 to 94 become the repeat character plus ToPrintable(run), for example
                ' 10 bytes become "~" and "*". Shorter runs are cheaper to send plainly.
                If (runLength >= 4) And (runLength <= 94) Then
                    TapiCommNative._readBuffer(outCount) = _repeatChar
                    outCount = outCount + 1
                    TapiCommNative._readBuffer(outCount) = ToPrintable(runLength)
                    outCount = outCount + 1
                    TapiCommNative._byteCount = TapiCommNative._byteCount + runLength - 1
                    ' Steps back one because SpecialChar adds one, leaving position on the first
                    ' byte after the run.
                    position = position - 1
                    GoTo Unturbo
                End If
                position = savedPosition
            End If
Unturbo:
            low7 = CByte(current And &H7F)
            high = CByte(current And &H80)

            If _qbinEnabled Then
                ' A byte equal to the 8th-bit prefix, with or without bit 7, is sent as the
                ' control prefix followed by the prefix character, preceded by the 8th-bit prefix
                ' when bit 7 was set.
                If (current = _qbin) Or (current = (_qbin Or &H80)) Then
                    If (high > 0) Then
                        TapiCommNative._readBuffer(outCount) = _qbin
                        outCount = outCount + 1
                    End If
                    TapiCommNative._readBuffer(outCount) = _qctl
                    outCount = outCount + 1
                    TapiCommNative._readBuffer(outCount) = _qbin
                    outCount = outCount + 1
                    GoTo SpecialChar
                End If
                If (high > 0) Then
                    TapiCommNative._readBuffer(outCount) = _qbin
                    outCount = outCount + 1
                End If
            End If

            ' Control codes (0..31 and 127, judged on the low 7 bits) are sent as the control
            ' prefix plus the byte with bit 6 flipped. For example, 13 becomes "#M".
            If (low7 < 32) Or (low7 = 127) Then
                TapiCommNative._readBuffer(outCount) = _qctl
                outCount = outCount + 1
                current = ToggleControlBit(current)
                GoTo QCTLChar
            End If
            ' The control prefix character itself is escaped by doubling it.
            If (current = _qctl) Or (current = (_qctl Or 128)) Then
                TapiCommNative._readBuffer(outCount) = _qctl
                outCount = outCount + 1
                GoTo QCTLChar
            End If
            If _repeatEnabled And current = _repeatChar Or current = (_repeatChar Or 128) Then
                TapiCommNative._readBuffer(outCount) = _qctl
                outCount = outCount + 1
            End If
QCTLChar:
            ' Bit 7 is always stripped here. It travels only as the 8th-bit prefix emitted
            ' earlier.
            TapiCommNative._readBuffer(outCount) = CByte(current And &H7F)
            outCount = outCount + 1
SpecialChar:
            position = position + 1
            ' Stops once the output exceeds the limit minus header minus 6, leaving room for the
            ' longest single encoding of up to 5 characters (repeat pair, 8th-bit prefix, control
            ' prefix, character).
            If outCount > maxLength - headerLength - 6 Then done = True
        Loop Until done
        For i = 1 To outCount
            TapiCommNative._writeBuffer(i - 1) = TapiCommNative._readBuffer(i - 1)
        Next

        Return outCount
    End Function

    ''' <summary>
    ''' Encodes file bytes into TapiCommNative._writeBuffer for the next data packet and returns its
    ''' length. Encoding is the same as in EncodeOutput. TapiCommNative._bufferIndex and _bufferFill
    ''' persist between calls, so each packet continues where the previous one stopped in the file.
    ''' </summary>
    Friend Function EncodeFileData() As Integer
        Dim maxLength As Integer
        Dim outCount As Integer
        Dim done = False
        Dim headerLength As Integer
        Dim current As Byte
        Dim runLength As Integer
        Dim savedIndex As Integer
        Dim matching As Boolean
        Dim low7 As Byte
        Dim high As Byte
        If _longPacket > _maxPacket Then
            maxLength = _longPacket
        Else
            maxLength = _maxPacket
        End If
        headerLength = GetHeaderLength() 'Set Header size.
        outCount = 0
        ' Unlike EncodeOutput, this resets _byteCount, so afterwards it holds the number of file
        ' bytes placed in this packet.
        TapiCommNative._byteCount = 0
        Do
            If TapiCommNative._bufferIndex >= TapiCommNative._bufferFill Then
                ' Refills up to 2048 bytes from the file. A read of 0 marks end of file with -1
                ' and returns what was already encoded, which may be 0.
                TapiCommNative._bufferFill = ReadFileChunks(0, 2048)
                If TapiCommNative._bufferFill = 0 Then
                    TapiCommNative._endOfFile = -1
                    Return outCount
                End If
                TapiCommNative._bufferIndex = 0
            End If
            current = _fileBuffer(TapiCommNative._bufferIndex)

            TapiCommNative._byteCount = TapiCommNative._byteCount + 1

            If _repeatEnabled Then
                runLength = 1
                savedIndex = TapiCommNative._bufferIndex
                TapiCommNative._bufferIndex = TapiCommNative._bufferIndex + 1
                matching = True
                ' Runs are bounded by _bufferFill, so a run of equal bytes that spans a refill is
                ' encoded as two separate pieces.
                Do While (runLength <= 94) And matching And (TapiCommNative._bufferIndex < TapiCommNative._bufferFill)
                    If _fileBuffer(TapiCommNative._bufferIndex) = current Then
                        runLength = runLength + 1
                        TapiCommNative._bufferIndex = TapiCommNative._bufferIndex + 1
                    Else
                        matching = False
                    End If
                Loop
                If (runLength >= 4) And (runLength <= 94) Then
                    TapiCommNative._writeBuffer(outCount) = _repeatChar
                    outCount = outCount + 1
                    TapiCommNative._writeBuffer(outCount) = ToPrintable(runLength)
                    outCount = outCount + 1
                    TapiCommNative._byteCount = TapiCommNative._byteCount + runLength - 1
                    ' Steps back one so that SpecialChar's increment lands on the first byte after
                    ' the run.
                    TapiCommNative._bufferIndex = TapiCommNative._bufferIndex - 1
                    GoTo Unturbo
                End If
                TapiCommNative._bufferIndex = savedIndex
            End If
Unturbo:
            low7 = CByte(current And &H7F)
            high = CByte(current And &H80)

            If _qbinEnabled Then
                If (current = _qbin) Or (current = (_qbin Or &H80)) Then
                    If (high > 0) Then
                        TapiCommNative._writeBuffer(outCount) = _qbin
                        outCount = outCount + 1
                    End If
                    TapiCommNative._writeBuffer(outCount) = _qctl
                    outCount = outCount + 1
                    TapiCommNative._writeBuffer(outCount) = _qbin
                    outCount = outCount + 1
                    GoTo SpecialChar
                End If
                If (high > 0) Then
                    TapiCommNative._writeBuffer(outCount) = _qbin
                    outCount = outCount + 1
                End If
            End If

            If ((low7 < 32) Or (low7 = 127)) Then
                TapiCommNative._writeBuffer(outCount) = _qctl
                outCount = outCount + 1
                current = ToggleControlBit(current)
                GoTo QCTLChar
            Else
                If (current = _qctl) Or (current = (_qctl Or 128)) Then
                    TapiCommNative._writeBuffer(outCount) = _qctl
                    outCount = outCount + 1
                    GoTo QCTLChar
                End If
                If _repeatEnabled And current = _repeatChar Or current = (_repeatChar Or 128) Then
                    TapiCommNative._writeBuffer(outCount) = _qctl
                    outCount = outCount + 1
                End If
            End If
QCTLChar:
            TapiCommNative._writeBuffer(outCount) = CByte(current And &H7F)
            outCount = outCount + 1
SpecialChar:
            TapiCommNative._bufferIndex = TapiCommNative._bufferIndex + 1
            ' The same size budget as EncodeOutput. The stop is checked only after a whole encoded
            ' byte, so an escape sequence is never split across packets.
            If outCount > maxLength - headerLength - 6 Then done = True
        Loop Until done
        Return outCount
    End Function

    ''' <summary>
    ''' Decodes the data field with the same prefix rules as DecodePacketData, but appends the
    ''' result to TapiCommNative._commandData starting at _byteCount. The caller must set _byteCount
    ''' to the append position beforehand.
    ''' </summary>
    Public Sub KCommandData()
        Dim position As Integer
        Dim current As Byte
        Dim repeatCount As Integer
        Dim highBit As Integer
        Dim i As Integer
        For position = _dataOffset To _dataOffset + TapiCommNative._decodedLength - 1
            current = TapiCommNative._writeBuffer(position)
            repeatCount = 1
            If _repeatEnabled And current = _repeatChar Then
                position = position + 1
                current = TapiCommNative._writeBuffer(position)
                repeatCount = FromPrintable(current)
                position = position + 1
                current = TapiCommNative._writeBuffer(position)
            End If
            highBit = 0
            If _qbinEnabled And current = _qbin Then
                highBit = 128
                position = position + 1
                current = TapiCommNative._writeBuffer(position)
            End If
            If current = _qctl Then
                position = position + 1
                current = TapiCommNative._writeBuffer(position)
                i = current And &H7F
                If (i > 62) And (i < 96) Then
                    current = ToggleControlBit(current)
                End If
            End If
            current = current Or highBit
            For i = 1 To repeatCount
                ' The array grows by 1000 entries whenever it is exactly full, so appends never
                ' fall off the end.
                If TapiCommNative._byteCount = TapiCommNative._commandData.Length Then
                    ReDim Preserve TapiCommNative._commandData(TapiCommNative._byteCount + 1000)
                End If
                TapiCommNative._commandData(TapiCommNative._byteCount) = current
                TapiCommNative._byteCount = TapiCommNative._byteCount + 1
            Next
        Next
    End Sub

    ''' <summary>
    ''' Decodes the data field with the same prefix rules and writes the bytes to the open file. It
    ''' returns False if a write fails or writes fewer bytes than asked. Every written count is
    ''' added to XferFileBytes, even on failure.
    ''' </summary>
    Friend Function WriteEncodedData() As Boolean
        Dim position As Integer
        Dim current As Byte
        Dim repeatCount As Integer
        Dim highBit As Integer
        Dim i As Integer
        Dim result As Integer
        Dim written As Integer
        position = _dataOffset
        TapiCommNative._bufferIndex = 0
        Do While position < _dataOffset + TapiCommNative._decodedLength
            current = TapiCommNative._writeBuffer(position)
            repeatCount = 1
            If _repeatEnabled And current = _repeatChar Then
                position = position + 1
                current = TapiCommNative._writeBuffer(position)
                repeatCount = FromPrintable(current)
                position = position + 1
                current = TapiCommNative._writeBuffer(position)
            End If
            highBit = 0
            If _qbinEnabled And current = _qbin Then
                highBit = 128
                position = position + 1
                current = TapiCommNative._writeBuffer(position)
            End If
            If current = _qctl Then
                position = position + 1
                current = TapiCommNative._writeBuffer(position)
                i = current And &H7F
                If (i > 62) And (i < 96) Then
                    current = ToggleControlBit(current)
                End If
            End If
            current = current Or highBit
            ' Flushes before a run would exceed 4000 bytes. Since one run adds at most 94 bytes
            ' (or 255 from a bad count character), the 4097-byte _fileBuffer never overflows.
            If TapiCommNative._bufferIndex + repeatCount > 4000 Then
                result = WriteFileSync(TapiCommNative._fileHandle, _fileBuffer, TapiCommNative._bufferIndex, written, 0)
                TapiCommNative.XferFileBytes = TapiCommNative.XferFileBytes + written
                If result = 0 Or written <> TapiCommNative._bufferIndex Then Return False
                TapiCommNative._bufferIndex = 0
            End If
            For i = 1 To repeatCount
                _fileBuffer(TapiCommNative._bufferIndex) = current
                TapiCommNative._bufferIndex = TapiCommNative._bufferIndex + 1
            Next
            position = position + 1
        Loop
        ' The final write always runs, even with 0 bytes pending. That write returns nonzero with
        ' 0 written, which still counts as success.
        result = WriteFileSync(TapiCommNative._fileHandle, _fileBuffer, TapiCommNative._bufferIndex, written, 0)
        TapiCommNative.XferFileBytes = TapiCommNative.XferFileBytes + written
        Return result <> 0 And written = TapiCommNative._bufferIndex
    End Function

    ''' <summary>
    ''' Sets the values this side offers before negotiation. Packets start with type "1" checks
    ''' while type "3" is requested, control prefix "#", 8th-bit prefix "&amp;" and repeat prefix
    ''' "~".
    ''' </summary>
    Friend Sub SetDefaultParameters()
        'Default.
        _maxPacket = 94
        _minPacket = 5
        _padCount = 0
        _padChar = 0
        _eol = 13
        _qctl = 35 '#23
        _qbin = 38 '&26
        _qbinEnabled = True
        _checkType = Asc("1")
        _requestedCheckType = Asc("3")
        _repeatChar = 126 '~
        _repeatEnabled = True
        ' Capabilities 3 include the long-packet bit (2) but not sliding windows (4), so
        ' WriteParametersToBuffer sends a window of 0 and a long length of 255.
        _capabilities = 3
        _windowSize = 1
        _longPacket = 255
    End Sub

    ''' <summary>
    ''' Lays out the parameter exchange fields in _writeBuffer(0..12). Numbers are made printable,
    ''' the pad character has its bit 6 flipped (0 becomes "@"), and prefixes and the check type go
    ''' as literal characters. The layout matches the offsets LoadParametersFromBuffer reads.
    ''' </summary>
    Friend Sub WriteParametersToBuffer()
        'Set
        TapiCommNative._writeBuffer(0) = ToPrintable(_maxPacket)
        TapiCommNative._writeBuffer(1) = ToPrintable(_minPacket)
        TapiCommNative._writeBuffer(2) = ToPrintable(_padCount)
        TapiCommNative._writeBuffer(3) = ToggleControlBit(_padChar)
        TapiCommNative._writeBuffer(4) = ToPrintable(_eol)
        TapiCommNative._writeBuffer(5) = _qctl
        TapiCommNative._writeBuffer(6) = _qbin
        TapiCommNative._writeBuffer(7) = _requestedCheckType
        TapiCommNative._writeBuffer(8) = _repeatChar
        TapiCommNative._writeBuffer(9) = ToPrintable(_capabilities)
        If _capabilities And 4 Then
            TapiCommNative._writeBuffer(10) = ToPrintable(_windowSize)
        Else
            TapiCommNative._writeBuffer(10) = ToPrintable(0)
        End If
        If _capabilities And 2 Then
            ' The long length is split base 95: 255 gives 2 and 65, sent as characters 34 and 97.
            TapiCommNative._writeBuffer(11) = ToPrintable(_longPacket \ 95)
            TapiCommNative._writeBuffer(12) = ToPrintable(_longPacket Mod 95)
        Else
            TapiCommNative._writeBuffer(11) = ToPrintable(0)
            TapiCommNative._writeBuffer(12) = ToPrintable(0)
        End If
    End Sub

    ''' <summary>
    ''' Reads the peer's parameters from the received data field at _dataOffset, replacing each
    ''' value that is out of range with a default. Optional fields are taken only when _dataLength
    ''' shows they were sent, and a missing field disables its feature.
    ''' </summary>
    Friend Sub LoadParametersFromBuffer()
        Dim longLength As Integer
        'MaxPacket
        _maxPacket = FromPrintable(TapiCommNative._writeBuffer(_dataOffset + 0))
        ' A maximum packet length below 10 is treated as unusable and replaced with 94.
        If _maxPacket < 10 Then
            _maxPacket = 94
        End If
        'MinPacket
        _minPacket = FromPrintable(TapiCommNative._writeBuffer(_dataOffset + 1))
        If _minPacket < 0 Then
            _minPacket = 5
        End If
        'Index
        _padCount = FromPrintable(TapiCommNative._writeBuffer(_dataOffset + 2))
        If _padCount < 0 Then
            _padCount = 0
        End If
        'fromIndex
        _padChar = ToggleControlBit(TapiCommNative._writeBuffer(_dataOffset + 3))
        'EOL
        _eol = FromPrintable(TapiCommNative._writeBuffer(_dataOffset + 4))
        ' The end-of-line byte must be a control code from 2 to 31; anything else becomes 13.
        If (_eol < 2) Or (_eol > 31) Then
            _eol = 13
        End If
        'QCTL
        _qctl = TapiCommNative._writeBuffer(_dataOffset + 5)
        'QBIN
        If TapiCommNative._dataLength >= 7 Then
            _qbinEnabled = True
            _qbin = TapiCommNative._writeBuffer(_dataOffset + 6)
        Else
            _qbinEnabled = False
        End If
        'Checksum
        If TapiCommNative._dataLength >= 8 Then
            _requestedCheckType = TapiCommNative._writeBuffer(_dataOffset + 7)
            ' Only "1" (49), "2" (50) and "3" (51) are accepted. The type is also made current at
            ' once, so the next packet sent or received uses it.
            If _requestedCheckType > 51 Or _requestedCheckType < 49 Then
                _requestedCheckType = 49 '1
            End If
            _checkType = _requestedCheckType
        End If
        'RepeatFlag
        If TapiCommNative._dataLength >= 9 Then
            _repeatEnabled = True
            _repeatChar = TapiCommNative._writeBuffer(_dataOffset + 8)
        Else
            _repeatEnabled = False
        End If
        'Capabilities
        If TapiCommNative._dataLength >= 10 Then
            ' Only bits 2, 4 and 8 are kept, so any other capability bits from the peer are
            ' ignored.
            _capabilities = FromPrintable(TapiCommNative._writeBuffer(_dataOffset + 9)) And (CapLongPackets Or CapSlidingWindows Or CapAttributes)
        Else
            _capabilities = 0
        End If

        If _capabilities And 4 Then
            _windowSize = FromPrintable(TapiCommNative._writeBuffer(_dataOffset + 10))
            ' Windows larger than 1 are cut to 1, so transfers stay one packet at a time.
            If _windowSize > 1 Then _windowSize = 1
        Else
            _windowSize = 0
        End If
        If _capabilities And 2 Then
            longLength = 95 * FromPrintable(TapiCommNative._writeBuffer(_dataOffset + 11))
            longLength = longLength + FromPrintable(TapiCommNative._writeBuffer(_dataOffset + 12))
            ' The long length is clamped to the range 10..1024. A value below 10 becomes 80, and
            ' 1024 keeps long packets within the 4097-byte buffers.
            If longLength < 10 Then longLength = 80
            If longLength > 1024 Then longLength = 1024
            _longPacket = longLength
        Else
            _longPacket = 0
        End If
    End Sub

    ''' <summary>
    ''' Checks the negotiated prefix characters. A valid prefix must lie in 33..62 or 96..126. The
    ''' 8th-bit field may also be "Y" (use "&amp;") or "N" (off). Anything else falls back to "#"
    ''' for control quoting, or turns 8th-bit and repeat prefixing off.
    ''' </summary>
    Friend Sub NormalizeParameters()
        'Check
        If (_qctl > 32 And _qctl < 63) Or (_qctl > 95 And _qctl < 127) Then
        Else
            _qctl = 35
        End If
        ' These branches apply only when LoadParametersFromBuffer found the 8th-bit field;
        ' otherwise the final Else turns the feature off.
        If _qbin = Asc("Y") And _qbinEnabled Then
            _qbin = 38
            _qbinEnabled = True
        ElseIf _qbin = Asc("N") And _qbinEnabled Then
            _qbin = 38
            _qbinEnabled = False
        ElseIf ((_qbin > 32 And _qbin < 63) Or (_qbin > 95 And _qbin < 127)) And _qbinEnabled Then
            'OK.
            _qbinEnabled = True
        Else
            _qbin = 38
            _qbinEnabled = False
        End If
        If ((_repeatChar > 32 And _repeatChar < 63) Or (_repeatChar > 95 And _repeatChar < 127)) And _repeatEnabled Then
            _repeatEnabled = True
        Else
            _repeatChar = 32
            _repeatEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Opens the indexed file from TapiCommNative._folderPath for reading and publishes its name
    ''' and size for the transfer display. It then places the file name in _writeBuffer with its
    ''' length in _txLength, ready to be sent as packet data. Returns False if the file cannot be
    ''' opened.
    ''' </summary>
    Friend Function OpenSendFile(ByVal index As Integer) As Boolean

        Dim sizeHigh As Integer
        Dim position As Integer

        TapiCommNative._fileName = TapiCommNative._folderPath & IO.Path.DirectorySeparatorChar & TapiCommNative._fileNames(index)
        ' Win32 values: Integer.MinValue is GENERIC_READ, 3 is OPEN_EXISTING and &H80 is
        ' FILE_ATTRIBUTE_NORMAL. A share mode of 0 denies other access while the file is open.
        TapiCommNative._fileHandle = CreateFile(TapiCommNative._fileName, Integer.MinValue, 0, 0, 3, &H80, 0)

        If TapiCommNative._fileHandle = -1 Then Return False

        ' Only the low 32 bits of the size are used; the high part returned in sizeHigh is
        ' ignored.
        TapiCommNative._fileSize = GetFileSize(TapiCommNative._fileHandle, sizeHigh)

        TapiCommNative.FileSize = TapiCommNative._fileSize
        TapiCommNative.XferFileName = TapiCommNative._fileNames(index)
        TapiCommNative.XferFileBytes = 0
        ' Counts 1024-byte blocks, rounding up: 2500 bytes give 3.
        TapiCommNative._blockCount = TapiCommNative._fileSize \ 1024
        If TapiCommNative._fileSize Mod 1024 <> 0 Then
            TapiCommNative._blockCount = TapiCommNative._blockCount + 1
        End If
        TapiCommNative._txLength = 0
        TapiCommNative._fileName = TapiCommNative._fileNames(index)

        For position = 1 To Len(TapiCommNative._fileName)
            If Asc(Mid(TapiCommNative._fileName, position, 1)) >= 65 And Asc(Mid(TapiCommNative._fileName, position, 1)) <= 90 Then
                TapiCommNative._writeBuffer(TapiCommNative._txLength) = Asc(Mid(TapiCommNative._fileName, position, 1)) - Asc("A") + Asc("A")
            ElseIf Asc(Mid(TapiCommNative._fileName, position, 1)) = 92 Then
                TapiCommNative._writeBuffer(TapiCommNative._txLength) = Asc("/")
            Else
                TapiCommNative._writeBuffer(TapiCommNative._txLength) = Asc(Mid(TapiCommNative._fileName, position, 1))
            End If
            TapiCommNative._txLength = TapiCommNative._txLength + 1
        Next

        Return True
    End Function

    ''' <summary>
    ''' Parses the received file header text in the decoded data field. Characters up to the first
    ''' NUL or space form the name, with ":", "\" and "/" dropped, so "dir/a.txt" becomes
    ''' "dira.txt". Digits after that build the size in decimal. For example, "a.txt 1234" gives
    ''' name "a.txt" and size 1234.
    ''' </summary>
    Friend Sub ParseFileHeader()
        TapiCommNative._fileSize = 0
        Dim readingName As Boolean = True
        TapiCommNative._fileName = ""
        Dim position As Integer
        For position = _dataOffset To _dataOffset + TapiCommNative._decodedLength - 1
            If (TapiCommNative._writeBuffer(position) <> 58) And (TapiCommNative._writeBuffer(position) <> 92) And (TapiCommNative._writeBuffer(position) <> 47) And readingName And (TapiCommNative._writeBuffer(position) <> 0) Then
                TapiCommNative._fileName = TapiCommNative._fileName + Chr(TapiCommNative._writeBuffer(position))
            ElseIf readingName And ((TapiCommNative._writeBuffer(position) = 0) Or (TapiCommNative._writeBuffer(position) = 32)) Then
                readingName = False
            ElseIf readingName = False And ((TapiCommNative._writeBuffer(position) >= 48) And (TapiCommNative._writeBuffer(position) <= 57)) Then
                TapiCommNative._fileSize = TapiCommNative._fileSize * 10 + TapiCommNative._writeBuffer(position) - 48
            ElseIf (readingName = False) And ((TapiCommNative._writeBuffer(position) = 0) Or (TapiCommNative._writeBuffer(position) = 32)) Then
                Exit For
            End If
        Next
        TapiCommNative.XferFileName = TapiCommNative._fileName
        TapiCommNative.FileSize = TapiCommNative._fileSize
        TapiCommNative.XferFileBytes = 0
    End Sub
End Module
End Namespace
