' Receives one file by XModem (checksum, CRC or 1K) or a batch of files by YModem or YModem-G over
' the serial link in TapiCommNative, writing each file into the work folder. ReceiveXYModem sets
' frame sizes and a start byte for the protocol, repeats that start byte until the sender answers,
' then reads frames one at a time into TapiCommNative._writeBuffer, checks them and replies. Each
' accepted data block is held back and written only when the next frame or EOT arrives, so the
' final block can be written with a shorter length at EOT. The polling loops depend on PollTimer,
' _cancelRequested, TimeoutCount and XferAborted, which this method reads but others must change.
' Every exit ends in ResetTransfer or in FinishTransfer.
Imports App.SerialTransfer

Namespace LorroRel
    Partial Public Class GallaVio
        Inherits System.ComponentModel.Component

        Private Sub ReceiveXYModem()
            Dim idleCount As Integer
            Dim blockValid As Boolean
            Dim isEmptyHeader As Boolean
            Dim index As Integer
            Dim received As Integer
            Dim lastLength As Integer
            Dim filePath As String

            If TapiCommNative.XferAborted Then
                TapiCommNative.FileTXinProgress = False
                ResetTransfer()
                Return
            End If

            ' _blockSize is the count of check bytes after the data: 1 for the additive checksum,
            ' 2 for CRC-16. _statusByte is the start byte sent to the sender: 21 (NAK) for
            ' checksum mode, 67 ('C') for CRC modes, 71 ('G') for YModem-G. _controlByte and
            ' _terminatorByte are the two accepted frame start bytes, 1 (SOH) and 2 (STX). The
            ' XModem modes clear FileSize here, while YModem leaves it, since each header block
            ' sets it.
            Select Case _protocol
                Case enumProtocol.pXModemChecksum
                    TapiCommNative.BlockLength = 128
                    _blockSize = 1
                    _statusByte = 21
                    _controlByte = 1
                    _terminatorByte = 1
                    TapiCommNative.FileSize = 0
                Case enumProtocol.pXModemCRC
                    TapiCommNative.BlockLength = 128
                    _blockSize = 2
                    _statusByte = 67
                    _controlByte = 1
                    _terminatorByte = 1
                    TapiCommNative.FileSize = 0
                Case enumProtocol.pXModem1K
                    TapiCommNative.BlockLength = 1024
                    _blockSize = 2
                    _statusByte = 67
                    _controlByte = 1
                    _terminatorByte = 2
                    TapiCommNative.FileSize = 0
                Case enumProtocol.pYModem
                    TapiCommNative.BlockLength = 1024
                    _blockSize = 2
                    _statusByte = 67
                    _controlByte = 1
                    _terminatorByte = 2
                Case enumProtocol.pYModemG
                    TapiCommNative.BlockLength = 1024
                    _blockSize = 2
                    _statusByte = 71
                    _controlByte = 1
                    _terminatorByte = 2
            End Select

            TapiCommNative.StatusText = Messages.GetText(4836)
            RaiseEvent DoInit()
            TapiCommNative.TimeoutCount = 0
            _cancelRequested = False
            PollTimer.Enabled = True

            ' Handshake: the start byte is sent, then input is polled every 10 ms. When
            ' _cancelRequested is set and TimeoutCount has reached 6 the transfer ends; otherwise
            ' the flag is cleared, the timer re-armed and the inner loop left, so the outer loop
            ' clears input and sends the start byte again. The outer loop ends once at least one
            ' byte is waiting.
            Do
                If TapiCommNative.XferAborted Then
                    ResetTransfer()
                    Return
                End If
                TapiCommNative.ClearInput()
                ' Every reply in this method is staged in _readBuffer and sent by TxData with a
                ' start index and a byte count.
                TapiCommNative._readBuffer(0) = _statusByte
                TapiCommNative.TxData(0, 1)
                Sleep(10)
                Do
                    If TapiCommNative.XferAborted Then
                        ResetTransfer()
                        Return
                    End If
                    ' _progressPercent holds the number of bytes waiting, not a percentage.
                    _progressPercent = TapiCommNative.GetAvailDataCount()
                    If _progressPercent >= 1 Then
                        TapiCommNative.TimeoutCount = 0
                        _cancelRequested = False
                        PollTimer.Enabled = False
                        Exit Do
                    End If
                    If _cancelRequested Then
                        If TapiCommNative.TimeoutCount = 6 Then
                            TapiCommNative.FileTXinProgress = False
                            ResetTransfer()
                            Return
                        End If
                        _cancelRequested = False
                        PollTimer.Enabled = True
                        Sleep(10)
                        Exit Do
                    End If
                    Sleep(10)
                Loop
            Loop Until _progressPercent >= 1

            If TapiCommNative.XferAborted Then
                ResetTransfer()
                Return
            End If

            ' XModem has no header block, so the file is opened now under the DstFile already set;
            ' YModem keeps the handle at -1 until a header block names the file.
            If Not (_protocol = enumProtocol.pYModem) And Not (_protocol = enumProtocol.pYModemG) Then
                filePath = TapiCommNative._folderPath & IO.Path.DirectorySeparatorChar & TapiCommNative.DstFile
                TapiCommNative._fileHandle = CreateFile(filePath, GenericWrite, 0, 0, 2, 128, 0)
                If TapiCommNative._fileHandle = -1 Then
                    RaiseEvent HasError(Messages.GetText(4859) & TapiCommNative.DstFile)
                    TapiCommNative.FileTXinProgress = False
                    ResetTransfer()
                    Return
                End If
                TapiCommNative.XferFileName = TapiCommNative.DstFile
                TapiCommNative.XferFileBytes = 0
                TapiCommNative.FileSize = 0
                RaiseEvent StartFile(TapiCommNative.DstFile)
            Else
                TapiCommNative._fileHandle = -1
            End If

            ' With _lastBlockNumber at 0, the first data block expected is numbered 1.
            _bytesReceived = 0
            _blockHeld = False
            _lastBlockNumber = 0
            _currentBlock = 0

            Do
                If TapiCommNative.XferAborted Then
                    ResetTransfer()
                    Return
                End If
                ' Only the first byte is read here; it tells a frame from EOT or CAN. The rest of a
                ' frame is read below, capped at its length, so queued frames stay queued.
                _progressPercent = 1
                TapiCommNative.ReadData(_progressPercent)

                ' 24 is CAN. Five more bytes are read, and the transfer is cancelled only if all
                ' five are also 24; otherwise nothing is sent and the loop goes on to wait for the
                ' next byte.
                If TapiCommNative.ComRxBuffer(0) = 24 Then
                    TapiCommNative.ReadData(5)
                    If TapiCommNative.ComRxBuffer(0) = 24 And TapiCommNative.ComRxBuffer(1) = 24 And TapiCommNative.ComRxBuffer(2) = 24 And TapiCommNative.ComRxBuffer(3) = 24 And TapiCommNative.ComRxBuffer(4) = 24 Then
                        TapiCommNative.FileTXinProgress = False
                        ResetTransfer()
                        Return
                    End If

                ElseIf TapiCommNative.ComRxBuffer(0) = 4 Then
                    ' 4 is EOT. The held-back last block is written with the length from
                    ' FindLastGap instead of the full block length; none is held back when the last
                    ' frame was not accepted.
                    If Not _blockHeld Then _heldLength = 0
                    lastLength = CInt(FrameBuffer.FindLastGap(_heldLength))
                    TapiCommNative.BytesWritten = TapiCommNative.XferFileBytes
                    If Not TapiCommNative.GoodWriteFile(3, lastLength) Then GoTo WriteFailed
                    ' The last block is counted only here, after its trimmed write, so
                    ' XferFileBytes ends at the written length.
                    _bytesReceived += lastLength
                    _currentBlock += 1
                    TapiCommNative.XferFileBytes = _bytesReceived
                    Try
                        ' Close errors are swallowed so EOT handling completes; setting the handle
                        ' to -1 keeps a later header from closing it again.
                        CloseHandle(New IntPtr(TapiCommNative._fileHandle))
                    Catch ex As Exception
                    End Try
                    TapiCommNative._fileHandle = -1
                    RaiseEvent OneBlockDone()
                    RaiseEvent FinishFile(TapiCommNative.DstFile)
                    ' XModem ends after acknowledging EOT.
                    If Not (_protocol = enumProtocol.pYModem) And Not (_protocol = enumProtocol.pYModemG) Then
                        TapiCommNative._readBuffer(0) = 6
                        TapiCommNative.TxData(0, 1)
                        PollTimer.Enabled = False
                        TapiCommNative.FileTXinProgress = False
                        _workerThread = Nothing
                        RaiseEvent FinishTransfer()
                        Return
                    End If
                    ' YModem acknowledges EOT and sends the start byte again to ask for the next
                    ' header; counters are cleared so that the next block 0 passes the header
                    ' test, which needs _bytesReceived to be 0.
                    If _protocol = enumProtocol.pYModem Then
                        TapiCommNative._readBuffer(0) = 6
                        TapiCommNative._readBuffer(1) = 67
                        TapiCommNative.TxData(0, 2)
                    ElseIf _protocol = enumProtocol.pYModemG Then
                        TapiCommNative._readBuffer(0) = 6
                        TapiCommNative._readBuffer(1) = 71
                        TapiCommNative.TxData(0, 2)
                    End If
                    _bytesReceived = 0
                    _blockHeld = False
                    _lastBlockNumber = 0
                    _currentBlock = 0

                ElseIf TapiCommNative.ComRxBuffer(0) = _controlByte Or TapiCommNative.ComRxBuffer(0) = _terminatorByte Then
                    ' Start byte 1 means a 128-byte block and 2 a 1024-byte block. In the XModem
                    ' checksum and CRC modes both accepted start bytes are 1, so only 128-byte
                    ' frames are taken.
                    If TapiCommNative.ComRxBuffer(0) = 1 Then
                        TapiCommNative.BlockLength = 128
                    Else
                        TapiCommNative.BlockLength = 1024
                    End If
                    ' The held block is still in _writeBuffer, so its number is saved in
                    ' _lastBlockNumber and it is written at full length before the new frame
                    ' overwrites the buffer. The 3 passed to GoodWriteFile matches the data offset
                    ' used by the checks below.
                    If _blockHeld Then
                        _lastBlockNumber = TapiCommNative._writeBuffer(1)
                        _bytesReceived += _heldLength
                        _currentBlock += 1
                        TapiCommNative.XferFileBytes = _bytesReceived
                        RaiseEvent OneBlockDone()
                        If Not TapiCommNative.GoodWriteFile(3, _heldLength) Then GoTo WriteFailed
                        _blockHeld = False
                    End If
                    ' A frame is the start byte, block number, its complement, the data and the
                    ' check bytes, so its length is BlockLength + 4 + _blockSize - 1: 1024 + 4 + 2
                    ' - 1 = 1029 for 1K with CRC, 128 + 4 + 1 - 1 = 132 for checksum. On the first
                    ' pass _progressPercent is 1, so the start byte already in ComRxBuffer(0)
                    ' lands at _writeBuffer(0).
                    received = 0
                    TapiCommNative.TimeoutCount = 0
                    PollTimer.Enabled = True
                    Do
                        If TapiCommNative.XferAborted Then
                            ResetTransfer()
                            Return
                        End If
                        For index = 0 To _progressPercent - 1
                            TapiCommNative._writeBuffer(received) = TapiCommNative.ComRxBuffer(index)
                            received += 1
                        Next
                        If received = TapiCommNative.BlockLength + 4 + _blockSize - 1 Then
                            TapiCommNative.TimeoutCount = 0
                            PollTimer.Enabled = False
                            Exit Do
                        End If
                        ' A frame one byte short is also taken once idleCount, the count of empty
                        ' polls during frame reads, equals 6.
                        If received = TapiCommNative.BlockLength + 4 + _blockSize - 2 And idleCount = 6 Then
                            TapiCommNative.TimeoutCount = 0
                            PollTimer.Enabled = False
                            Exit Do
                        End If
                        _progressPercent = TapiCommNative.GetAvailDataCount()
                        If _progressPercent >= 1 Then
                            ' Reads are capped at the bytes still missing from this frame, so the
                            ' next frame's bytes stay queued for the read at the top of the loop.
                            If _progressPercent > TapiCommNative.BlockLength + 4 + _blockSize - 1 - received Then
                                _progressPercent = TapiCommNative.BlockLength + 4 + _blockSize - 1 - received
                            End If
                            TapiCommNative.ReadData(_progressPercent)
                        Else
                            idleCount += 1
                            ' While a frame is being read, a cancel flag with TimeoutCount below 6
                            ' only re-arms the timer; nothing is sent again.
                            If _cancelRequested Then
                                If TapiCommNative.TimeoutCount = 6 Then
                                    TapiCommNative.FileTXinProgress = False
                                    ResetTransfer()
                                    Return
                                End If
                                _cancelRequested = False
                                PollTimer.Enabled = True
                            End If
                        End If
                    Loop

                    If TapiCommNative.XferAborted Then
                        ResetTransfer()
                        Return
                    End If

                    ' Checksum mode compares the single byte after the data; CRC modes compare the
                    ' high byte at 3 + BlockLength and the low byte right after it with the values
                    ' CRC16 leaves in _crcHigh and _crcLow.
                    If _protocol = enumProtocol.pXModemChecksum Then
                        If TapiCommNative._writeBuffer(3 + TapiCommNative.BlockLength) = FrameBuffer.ComputeChecksum(3, TapiCommNative.BlockLength, True) Then
                            blockValid = True
                        Else
                            blockValid = False
                        End If
                    Else
                        TapiCommNative.CRC16(3, TapiCommNative.BlockLength, True)
                        If TapiCommNative._writeBuffer(3 + TapiCommNative.BlockLength) = TapiCommNative._crcHigh And TapiCommNative._writeBuffer(4 + TapiCommNative.BlockLength) = TapiCommNative._crcLow Then
                            blockValid = True
                        Else
                            blockValid = False
                        End If
                    End If

                    If blockValid Then
                        ' Block number 0 before any data has been counted is taken as a YModem
                        ' header block.
                        If TapiCommNative._writeBuffer(1) = 0 And _bytesReceived = 0 Then
                            _blockHeld = False
                            isEmptyHeader = (TapiCommNative._writeBuffer(3) = 0)
                            ' A header block with an empty name ends the YModem batch.
                            If isEmptyHeader Then
                                TapiCommNative._readBuffer(0) = 6
                                TapiCommNative.TxData(0, 1)
                                PollTimer.Enabled = False
                                TapiCommNative.FileTXinProgress = False
                                _workerThread = Nothing
                                RaiseEvent FinishTransfer()
                                Return
                            End If
                            ' The name runs up to the first NUL or space; for a header starting
                            ' "a.txt", NUL, "4096", space, DstFile becomes "a.txt".
                            TapiCommNative.DstFile = ""
                            index = 0
                            Do While TapiCommNative._writeBuffer(3 + index) <> 0 And TapiCommNative._writeBuffer(3 + index) <> 32
                                TapiCommNative.DstFile &= Chr(TapiCommNative._writeBuffer(3 + index))
                                index += 1
                            Loop
                            ' Only the part after the last '/', '\' or ':' is kept, so the file is
                            ' created directly in the work folder.
                            TapiCommNative.DstFile = StripDirectory(TapiCommNative.DstFile)
                            TapiCommNative.XferFileName = TapiCommNative.DstFile
                            TapiCommNative.XferFileBytes = 0
                            ' index is moved past the byte that ended the name, and the size is
                            ' read as decimal digits until NUL, space, 26 or the end of the block:
                            ' "4096" gives 4, 40, 409, 4096.
                            index += 1
                            TapiCommNative.FileSize = 0
                            Do While TapiCommNative._writeBuffer(3 + index) <> 0 And TapiCommNative._writeBuffer(3 + index) <> 32 And TapiCommNative._writeBuffer(3 + index) <> 26 And index < TapiCommNative.BlockLength
                                TapiCommNative.FileSize = 10 * TapiCommNative.FileSize + (TapiCommNative._writeBuffer(3 + index) - 48)
                                index += 1
                            Loop
                            filePath = TapiCommNative._folderPath & IO.Path.DirectorySeparatorChar & TapiCommNative.DstFile
                            ' A header sent again, as its ACK was lost, finds its file still open.
                            If TapiCommNative._fileHandle <> -1 Then CloseHandle(New IntPtr(TapiCommNative._fileHandle))
                            TapiCommNative._fileHandle = CreateFile(filePath, GenericWrite, 0, 0, 2, 128, 0)
                            If TapiCommNative._fileHandle = -1 Then
                                RaiseEvent HasError(Messages.GetText(4859) & TapiCommNative.DstFile & Messages.GetText(4539))
                                TapiCommNative.FileTXinProgress = False
                                ResetTransfer()
                                Return
                            End If
                            RaiseEvent StartFile(TapiCommNative.DstFile)
                            ' YModem acknowledges the header and sends 'C' to start the data
                            ' blocks; YModem-G sends only 'G'.
                            If _protocol = enumProtocol.pYModem Then
                                TapiCommNative._readBuffer(0) = 6
                                TapiCommNative._readBuffer(1) = 67
                                TapiCommNative.TxData(0, 2)
                            ElseIf _protocol = enumProtocol.pYModemG Then
                                TapiCommNative._readBuffer(0) = 71
                                TapiCommNative.TxData(0, 1)
                            End If
                        ElseIf (_lastBlockNumber = TapiCommNative._writeBuffer(1) - 1 And _lastBlockNumber < 255) Or (TapiCommNative._writeBuffer(1) = 0 And _lastBlockNumber = 255) Then
                            _blockHeld = True
                            _heldLength = TapiCommNative.BlockLength
                            TapiCommNative._readBuffer(0) = 6
                            If _protocol <> enumProtocol.pYModemG Then
                                TapiCommNative.TxData(0, 1)
                            End If
                        Else
                            _blockHeld = False
                            TapiCommNative._readBuffer(0) = 6
                            If _protocol <> enumProtocol.pYModemG Then
                                TapiCommNative.TxData(0, 1)
                            End If
                        End If
                    Else
                        ' A failed check discards the frame and sends NAK so the sender repeats
                        ' it. YModem-G repeats nothing: the sender is cancelled and the transfer
                        ' ends.
                        _blockHeld = False
                        TapiCommNative._readBuffer(0) = 21
                        If _protocol <> enumProtocol.pYModemG Then
                            TapiCommNative.TxData(0, 1)
                        Else
                            FrameBuffer.SendCancel()
                            TapiCommNative.FileTXinProgress = False
                            ResetTransfer()
                            Return
                        End If
                    End If

                Else
                    ' Any other first byte is answered with NAK, except in YModem-G where nothing
                    ' is sent.
                    _blockHeld = False
                    TapiCommNative._readBuffer(0) = 21
                    If _protocol <> enumProtocol.pYModemG Then
                        TapiCommNative.TxData(0, 1)
                    End If
                End If

                ' Waits for the first byte of the next frame, read at the top of the loop.
                TapiCommNative.TimeoutCount = 0
                PollTimer.Enabled = True

                Do
                    If TapiCommNative.XferAborted Then
                        ResetTransfer()
                        Return
                    End If
                    _progressPercent = TapiCommNative.GetAvailDataCount()
                    If _progressPercent >= 1 Then
                        TapiCommNative.TimeoutCount = 0
                        PollTimer.Enabled = False
                        Exit Do
                    End If
                    ' As in the frame read, the transfer ends only when the cancel flag is set and
                    ' TimeoutCount has reached 6.
                    If _cancelRequested Then
                        If TapiCommNative.TimeoutCount = 6 Then
                            TapiCommNative.FileTXinProgress = False
                            ResetTransfer()
                            Return
                        End If
                        _cancelRequested = False
                        PollTimer.Enabled = True
                    End If
                Loop
            Loop
' Reached only from a failed write above.
WriteFailed:
            RaiseEvent HasError("Can't write file: " & TapiCommNative.DstFile)
            TapiCommNative.FileTXinProgress = False
            ResetTransfer()
        End Sub

        ''' <summary>
        ''' Keeps only the text after the last '/', '\' or ':', and turns "." or ".." into an empty
        ''' name. Examples: "dir/sub\file.txt" gives "file.txt", "C:name" gives "name", "a/.." gives
        ''' "".
        ''' </summary>
        Private Shared Function StripDirectory(ByVal name As String) As String
            Dim cut As Integer = name.LastIndexOfAny(New Char() {"/"c, "\"c, ":"c})
            If cut >= 0 Then
                name = name.Substring(cut + 1)
            End If
            If name = "." OrElse name = ".." Then
                name = ""
            End If
            Return name
        End Function

    End Class
End Namespace
