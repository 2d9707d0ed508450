Namespace App.SerialTransfer
''' <summary>
''' ZModem framing for the sender (SendZModem) and the receiver (ReceiveZModem). Frames are built
''' in TapiCommNative._readBuffer and sent with TxData; input goes through this module's own raw
''' buffer, TapiCommNative._frameBuffer, read up to BufferCount. Headers are hex or binary ZBIN, and
''' every CRC is the 16-bit one of TapiCommNative.CRC16.
''' Codes returned: a frame type 0..19, -1 nothing usable, -2 timeout, 360..363 = &amp;H100 Or the
''' subpacket end 'h'..'k'. Five CANs in a row mean the peer cancelled.
''' </summary>
Module DataPort
    Private Declare Auto Function CreateFile Lib "kernel32.dll" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As Integer, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer
    Private Declare Function GetFileSize Lib "kernel32.dll" (ByVal hFile As Integer, ByRef lpFileSizeHigh As Integer) As Integer
    Private Declare Function SetFilePointer Lib "kernel32.dll" (ByVal hFile As Integer, ByVal lDistanceToMove As Integer, ByVal lpDistanceToMoveHigh As Integer, ByVal dwMoveMethod As Integer) As Integer

    Friend BufferCount As Integer 'bytes held in _frameBuffer
    Friend BufferPosition As Integer 'next byte of _frameBuffer to read
    Private _cans As Integer 'CANs seen in a row
    Private _frameLength As Integer 'length of the frame being built in _readBuffer
    Private _hdr(3) As Byte 'data bytes of the last header TryRead read

#Region "Sender"

    ''' <summary>
    ''' Stores pos little-endian in Rxb(0..3), the data of the next header.
    ''' </summary>
    Friend Sub BuildCommand(ByVal pos As Integer)
        Store(pos, TapiCommNative.Rxb)
    End Sub

    ''' <summary>
    ''' Sends a hex header of type CommandCode with data Rxb.
    ''' </summary>
    Friend Sub Write()
        SendHeader(TapiCommNative.CommandCode, TapiCommNative.Rxb, True)
    End Sub

    ''' <summary>
    ''' Sends a binary (ZBIN) header of type CommandCode with data Rxb; a subpacket follows it.
    ''' </summary>
    Friend Sub SendCommand()
        SendHeader(TapiCommNative.CommandCode, TapiCommNative.Rxb, False)
    End Sub

    ''' <summary>
    ''' Opens _fileNames(index) in the work folder for reading, sets the file size, and leaves the
    ''' ZFILE info (name, 0, decimal size, 0) in _writeBuffer(0..BytesRead-1). False if the file
    ''' cannot be opened or is 2 GB or more.
    ''' </summary>
    Friend Function OpenFile(ByVal index As Integer) As Boolean
        Dim sizeHigh As Integer
        Dim info() As Byte

        TapiCommNative._fileHandle = CreateFile(TapiCommNative._folderPath & IO.Path.DirectorySeparatorChar & TapiCommNative._fileNames(index), &H80000000, 1, 0, 3, 128, 0)
        If TapiCommNative._fileHandle = -1 Then Return False

        TapiCommNative.FileSize = GetFileSize(TapiCommNative._fileHandle, sizeHigh)
        If sizeHigh <> 0 Or TapiCommNative.FileSize < 0 Then Return False

        ' Without the size the receiver takes the file for a CP/M one.
        info = Text.Encoding.Default.GetBytes(TapiCommNative._fileNames(index).Replace("\", "/") & ChrW(0) & TapiCommNative.FileSize & ChrW(0))
        Array.Copy(info, TapiCommNative._writeBuffer, info.Length)
        TapiCommNative.BytesRead = info.Length
        TapiCommNative.XferFileName = TapiCommNative._fileNames(index)
        TapiCommNative.XferFileBytes = 0
        Return True
    End Function

    ''' <summary>
    ''' Sends _writeBuffer(0..BytesRead-1) as a data subpacket ended by ByteIn ('h'..'k'). The CRC
    ''' covers the data and the end byte; XON follows a ZCRCW.
    ''' </summary>
    Friend Sub SendSubpacket()
        Dim i As Integer
        _frameLength = 0
        For i = 0 To TapiCommNative.BytesRead - 1
            PutEsc(TapiCommNative._writeBuffer(i))
        Next
        Put(24)
        Put(TapiCommNative.ByteIn)
        TapiCommNative._writeBuffer(TapiCommNative.BytesRead) = TapiCommNative.ByteIn
        TapiCommNative.CRC16(0, TapiCommNative.BytesRead + 1, True)
        PutEsc(TapiCommNative._crcHigh)
        PutEsc(TapiCommNative._crcLow)
        If TapiCommNative.ByteIn = 107 Then Put(17)
        TapiCommNative.TxData(0, _frameLength)
    End Sub

    ''' <summary>
    ''' Does not wait for input: returns the type of a valid header (also in ResponseCode, with its
    ''' data in Rxb), 272 on cancel (ResponseCode 16), else -1 (ResponseCode -1). Once a '*' is
    ''' read, the rest of the header may take 500 ms a byte.
    ''' </summary>
    Friend Function CharInput() As Integer
        CharInput = GetHeader(0, TapiCommNative.Rxb)
        If CharInput = -2 Then CharInput = -1
        TapiCommNative.ResponseCode = CharInput
        If CharInput = -3 Then
            TapiCommNative.ResponseCode = 16
            CharInput = 272
        End If
    End Function

    ''' <summary>
    ''' The position in the last header CharInput read (Rxb little-endian, wrapped to Integer).
    ''' </summary>
    Friend Function GetRemoteOffset() As Integer
        Return BitConverter.ToInt32(TapiCommNative.Rxb, 0)
    End Function

#End Region

#Region "Receiver"

    ''' <summary>
    ''' Waits up to 10 s for a header and reads it whole. Returns its type, -1 if garbled, -2 on
    ''' timeout or user abort, 16 on cancel; DownState gets the same value.
    ''' </summary>
    Friend Function TryRead() As Integer
        TryRead = GetHeader(10000, _hdr)
        If TryRead = -3 Then TryRead = 16
        TapiCommNative.DownState = TryRead
    End Function

    ''' <summary>
    ''' Stores pos little-endian in SendBuffer(0..3), the data of the next header; returns pos.
    ''' </summary>
    Friend Function BuildPacket(ByVal pos As Integer) As Integer
        Store(pos, TapiCommNative.SendBuffer)
        Return pos
    End Function

    ''' <summary>
    ''' Sends a hex header of type WriteState with data SendBuffer.
    ''' </summary>
    Friend Sub TryWrite()
        SendHeader(TapiCommNative.WriteState, TapiCommNative.SendBuffer, True)
    End Sub

    ''' <summary>
    ''' Reads one data subpacket into _writeBuffer(0..RxSubpacketLength-1) and checks its CRC. Returns
    ''' 360..363 for the ends 'h'..'k', -1 on a bad CRC or escape or over 4096 bytes, -2 on timeout,
    ''' 16 on cancel (DownState 16 too).
    ''' </summary>
    Friend Function GetNextCharInt() As Integer
        Dim c, n As Integer
        Do
            c = ZdlRead(10000)
            If c < 0 Or c > 255 Then Exit Do
            If n = 4096 Then Return -1
            TapiCommNative._writeBuffer(n) = c
            n += 1
        Loop
        If c = -3 Then
            TapiCommNative.DownState = 16
            Return 16
        End If
        If c < 0 Then Return c
        TapiCommNative.RxSubpacketLength = n
        TapiCommNative._writeBuffer(n) = c And &HFF
        TapiCommNative.CRC16(0, n + 1, True)
        ' Both CRC bytes are read before they are compared.
        If ZdlRead(10000) <> TapiCommNative._crcHigh Or ZdlRead(10000) <> TapiCommNative._crcLow Then Return -1
        Return c
    End Function

    ''' <summary>
    ''' Takes the name (the bytes before the first 0, as sent) and the decimal size from the ZFILE
    ''' info in _writeBuffer(0..RxSubpacketLength-1), and starts the byte count of the new file.
    ''' </summary>
    Friend Sub ParseFileHeader()
        Dim i As Integer = Array.IndexOf(TapiCommNative._writeBuffer, CByte(0), 0, TapiCommNative.RxSubpacketLength)
        If i < 0 Then i = TapiCommNative.RxSubpacketLength
        TapiCommNative.FileName = Text.Encoding.Default.GetString(TapiCommNative._writeBuffer, 0, i)
        TapiCommNative.FileSize = 0
        For i = i + 1 To TapiCommNative.RxSubpacketLength - 1
            If TapiCommNative._writeBuffer(i) < 48 Or TapiCommNative._writeBuffer(i) > 57 Then Exit For
            TapiCommNative.FileSize = TapiCommNative.FileSize * 10 + TapiCommNative._writeBuffer(i) - 48
        Next
        TapiCommNative.XferFileBytes = 0
    End Sub

    ''' <summary>
    ''' Writes _writeBuffer(0..RxSubpacketLength-1) to the file at offset WriteOffset; False when that fails.
    ''' </summary>
    Friend Function PutDataToWrite() As Boolean
        SetFilePointer(TapiCommNative._fileHandle, TapiCommNative.WriteOffset, 0, 0)
        Return TapiCommNative.GoodWriteFile(0, TapiCommNative.RxSubpacketLength)
    End Function

    ''' <summary>
    ''' The position in the last header TryRead read, wrapped as GetRemoteOffset.
    ''' </summary>
    Friend Function GetHeaderOffset() As Integer
        Return BitConverter.ToInt32(_hdr, 0)
    End Function

    ''' <summary>
    ''' The next byte other than XON/XOFF, waiting up to 5 s; -2 on timeout.
    ''' </summary>
    Friend Function GetNextByte() As Integer
        Return Math.Max(NoXon(5000), -2)
    End Function

#End Region

    ''' <summary>
    ''' Cancels the transfer on either side: 10 CAN, then 10 backspaces.
    ''' </summary>
    Friend Sub SendAbort()
        Dim i As Integer
        For i = 0 To 19
            TapiCommNative._readBuffer(i) = If(i < 10, 24, 8)
        Next
        TapiCommNative.TxData(0, 20)
    End Sub

#Region "Internal"

    Private Sub Store(ByVal pos As Integer, ByVal d() As Byte)
        Dim i As Integer
        For i = 0 To 3
            d(i) = (pos >> (8 * i)) And &HFF
        Next
    End Sub

    ''' <summary>
    ''' Sends a header of type t with data d(0..3). Hex: "**", ZDLE, "B", 14 lowercase hex digits
    ''' (type, data, CRC high byte first), CR, LF Or &amp;H80, and XON except after ZACK and ZFIN.
    ''' Binary: "*", ZDLE, "A" and the 7 bytes escaped. The bytes are staged in _readBuffer(4090..4096)
    ''' for CRC16, clear of the frame built from index 0.
    ''' </summary>
    Private Sub SendHeader(ByVal t As Integer, ByVal d() As Byte, ByVal hex As Boolean)
        Dim i As Integer
        TapiCommNative._readBuffer(4090) = t
        Array.Copy(d, 0, TapiCommNative._readBuffer, 4091, 4)
        TapiCommNative.CRC16(4090, 5, False)
        TapiCommNative._readBuffer(4095) = TapiCommNative._crcHigh
        TapiCommNative._readBuffer(4096) = TapiCommNative._crcLow
        _frameLength = 0
        If hex Then
            Put(42)
            Put(42)
            Put(24)
            Put(66)
            For i = 4090 To 4096
                For Each ch As Char In TapiCommNative._readBuffer(i).ToString("x2")
                    Put(AscW(ch))
                Next
            Next
            Put(13)
            Put(138)
            If t <> 3 And t <> 8 Then Put(17)
        Else
            Put(42)
            Put(24)
            Put(65)
            For i = 4090 To 4096
                PutEsc(TapiCommNative._readBuffer(i))
            Next
        End If
        TapiCommNative.TxData(0, _frameLength)
    End Sub

    Private Sub Put(ByVal b As Integer)
        TapiCommNative._readBuffer(_frameLength) = b
        _frameLength += 1
    End Sub

    ''' <summary>
    ''' Adds b, as ZDLE and b Xor &amp;H40 where it must be escaped: ZDLE, DLE, XON, XOFF and CR
    ''' (with or without bit 7) always, and every control character when the receiver asked for
    ''' it (EscCtl).
    ''' </summary>
    Private Sub PutEsc(ByVal b As Integer)
        Select Case b
            Case &H18, &H10, &H11, &H13, &H90, &H91, &H93, &HD, &H8D
            Case Else
                If Not TapiCommNative.EscCtl Or (b And &H60) <> 0 Then
                    Put(b)
                    Return
                End If
        End Select
        Put(24)
        Put(b Xor &H40)
    End Sub

    ''' <summary>
    ''' Reads a header: skips everything before a '*', then takes a hex or binary header whole
    ''' (ms for each byte up to the '*', 500 ms for the others) and checks its CRC. Returns the type
    ''' with the data bytes copied to d, -1 if garbled, -2 on timeout, -3 on cancel.
    ''' </summary>
    Private Function GetHeader(ByVal ms As Integer, ByVal d() As Byte) As Integer
        Dim c, kind, i As Integer
        Do
            c = RawByte(ms)
            If c < 0 Then Return c
        Loop Until (c And &H7F) = 42
        Do
            c = NoXon(500)
        Loop While (c And &H7F) = 42
        If c = 24 Then kind = NoXon(500) Else kind = c
        If c <> 24 Or (kind <> 65 And kind <> 66) Then Return If(kind < -1, kind, -1)
        For i = 4090 To 4096
            If kind = 66 Then c = HexByte() Else c = ZdlRead(500)
            If c < 0 Or c > 255 Then Return If(c < -1, c, -1)
            TapiCommNative._readBuffer(i) = c
        Next
        ' A hex header ends with CR, LF (either with bit 7) and XON: eat those that come.
        If kind = 66 Then
            For Each c In New Integer() {13, 10, 17}
                If Not Fill(100) OrElse (TapiCommNative._frameBuffer(BufferPosition) And &H7F) <> c Then Exit For
                BufferPosition += 1
            Next
        End If
        TapiCommNative.CRC16(4090, 5, False)
        If TapiCommNative._crcHigh <> TapiCommNative._readBuffer(4095) Or TapiCommNative._crcLow <> TapiCommNative._readBuffer(4096) Then Return -1
        Array.Copy(TapiCommNative._readBuffer, 4091, d, 0, 4)
        Return TapiCommNative._readBuffer(4090)
    End Function

    ''' <summary>
    ''' Two lowercase hex digits (bit 7 ignored) as a byte; -1 for a non-digit, or the NoXon code.
    ''' </summary>
    Private Function HexByte() As Integer
        Dim c, i, v As Integer
        For i = 0 To 1
            c = NoXon(500)
            If c < 0 Then Return c
            c = "0123456789abcdef".IndexOf(ChrW(c And &H7F))
            If c < 0 Then Return -1
            v = v * 16 + c
        Next
        Return v
    End Function

    ''' <summary>
    ''' One ZDLE-decoded byte 0..255, or &amp;H100 Or 'h'..'k' at a subpacket end ('l' and 'm' give
    ''' &amp;H7F and &amp;HFF); -1 for a bad escape, or the NoXon code.
    ''' </summary>
    Private Function ZdlRead(ByVal ms As Integer) As Integer
        Dim c As Integer = NoXon(ms)
        If c <> 24 Then Return c
        c = NoXon(ms)
        If c >= 104 And c <= 107 Then Return &H100 Or c
        If c = 108 Then Return &H7F
        If c = 109 Then Return &HFF
        If c >= 0 And (c And &H60) = &H40 Then Return c Xor &H40
        Return If(c < -1, c, -1)
    End Function

    ''' <summary>
    ''' The next byte that is not XON or XOFF (with or without bit 7), or the RawByte code.
    ''' </summary>
    Private Function NoXon(ByVal ms As Integer) As Integer
        Do
            NoXon = RawByte(ms)
        Loop While (NoXon And &H7D) = &H11
    End Function

    ''' <summary>
    ''' The next raw byte, waiting up to ms; -2 on timeout or user abort, -3 at the fifth CAN in a
    ''' row (the ZDLE that starts a cancel counts).
    ''' </summary>
    Private Function RawByte(ByVal ms As Integer) As Integer
        If Not Fill(ms) Then Return -2
        RawByte = TapiCommNative._frameBuffer(BufferPosition)
        BufferPosition += 1
        If RawByte = 24 Then _cans += 1 Else _cans = 0
        If _cans = 5 Then
            _cans = 0
            Return -3
        End If
    End Function

    ''' <summary>
    ''' True when a byte waits at BufferPosition. An empty buffer is refilled with what the port
    ''' has queued (never more: a longer read could block), polling every 10 ms for up to ms; False
    ''' on timeout or when the user aborts.
    ''' </summary>
    Private Function Fill(ByVal ms As Integer) As Boolean
        Dim i, n As Integer
        For i = 0 To ms \ 10
            If BufferPosition < BufferCount Then Return True
            n = Math.Min(TapiCommNative.GetAvailDataCount(), 5001)
            If n > 0 Then
                Array.Copy(TapiCommNative.ReadDataVar(n), TapiCommNative._frameBuffer, n)
                BufferCount = n
                BufferPosition = 0
                Return True
            End If
            If TapiCommNative.XferAborted Then Exit For
            If i < ms \ 10 Then Threading.Thread.Sleep(10)
        Next
        Return False
    End Function

#End Region

End Module
End Namespace
