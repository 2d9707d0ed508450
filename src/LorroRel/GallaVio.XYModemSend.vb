' Sends one file by XMODEM (checksum, CRC or 1K), or a batch by YMODEM or YMODEM-G, over the
' serial link whose state lives in shared TapiCommNative fields. SendXYModem first waits for the
' receiver to ask for data. For each file it opens the file with Win32 CreateFile and, when
' batching, sends a block 0 header. It then builds numbered frames in TapiCommNative._readBuffer
' and ends the file with EOT until ACKed. Every wait re-arms PollTimer and gives up through the
' TORETRY exit once TimeOutCount reaches six, and XferAborted is checked at each stage.
Imports System.ComponentModel
Imports App.SerialTransfer

Namespace LorroRel
    Partial Public Class GallaVio
        Inherits Component

        Private Sub SendXYModem()
            Dim fileSizeHigh As Integer

            ' If XferAborted is already set, control falls through to the TORETRY exit; otherwise
            ' the first pass jumps to TOEND, so this loop never repeats.
            While Not TapiCommNative.XferAborted
                GoTo TOEND
            End While

' Failure exit, reached on a receiver cancel, the retry limit or six time-outs; it does not clear
' _workerThread or raise FinishTransfer.
TORETRY:
            TapiCommNative.FileTXinProgress = False
            ResetTransfer()
            Exit Sub

TOEND:
            ' LastPack is the payload size per frame and _blockSize the number of check bytes (1
            ' for checksum, 2 for CRC-16). _statusByte is the byte the receiver sends to ask for
            ' data: NAK (21), 'C' (67) or 'G' (71). XMODEM sends one file; YMODEM keeps
            ' SendFileCount as already set.
            If _protocol = enumProtocol.pXModemChecksum Then
                TapiCommNative.LastPack = 128
                _statusByte = 21
                _blockSize = 1
                TapiCommNative.SendFileCount = 1
            ElseIf _protocol = enumProtocol.pXModemCRC Then
                TapiCommNative.LastPack = 128
                _blockSize = 2
                _statusByte = 67
                TapiCommNative.SendFileCount = 1
            ElseIf _protocol = enumProtocol.pXModem1K Then
                TapiCommNative.LastPack = 1024
                _blockSize = 2
                _statusByte = 67
                TapiCommNative.SendFileCount = 1
            ElseIf _protocol = enumProtocol.pYModem Then
                TapiCommNative.LastPack = 1024
                _blockSize = 2
                _statusByte = 67
            ElseIf _protocol = enumProtocol.pYModemG Then
                TapiCommNative.LastPack = 1024
                _blockSize = 2
                _statusByte = 71
            End If

            Dim i As Integer
            Dim copySendLen As Integer
            Dim rxlen As Integer
            Dim buflen As Integer
            Dim filesns As String
            Dim fileLenText As String
            Dim filenm As String
            Dim handlePtr As IntPtr
            Dim headerAcked As Boolean

            RaiseEvent DoInit()

            TapiCommNative.StatusMessage = Messages.GetText(4750)
            TapiCommNative.TimeOutCount = 0
            TapiCommNative.XferAborted = False

            PollTimer.Enabled = True

BL:
            ' Waits for the receiver's start request. Only the last byte of each read is tested,
            ' so a start byte followed by other bytes in the same read is not accepted.
            Do
                If TapiCommNative.XferAborted = True Then
                    ResetTransfer()
                    Exit Sub
                End If

                rxlen = TapiCommNative.GetAvailDataCount()

                If rxlen >= 1 Then
                    TapiCommNative.ReadData(rxlen)

                    If TapiCommNative.ComRxBuffer(rxlen - 1) = _statusByte Then
                        TapiCommNative.TimeOutCount = 0

                        _cancelRequested = False
                        PollTimer.Enabled = False
                        TapiCommNative.SendFileIndex = 0

                        GoTo ContinueOK
                    ElseIf rxlen >= 5 Then
                        ' Five CAN (24) bytes at the end of the read mean the receiver cancelled.
                        If TapiCommNative.ComRxBuffer(rxlen - 1) = 24 And TapiCommNative.ComRxBuffer(rxlen - 2) = 24 And TapiCommNative.ComRxBuffer(rxlen - 3) = 24 And TapiCommNative.ComRxBuffer(rxlen - 4) = 24 And TapiCommNative.ComRxBuffer(rxlen - 5) = 24 Then
                            TapiCommNative.XferAborted = False
                            PollTimer.Enabled = False
                            GoTo TORETRY
                        End If
                    ElseIf TapiCommNative.ComRxBuffer(rxlen - 1) = 67 And _protocol = enumProtocol.pYModemG Then
                        _protocol = enumProtocol.pYModem
                        GoTo ContinueOK
                    ElseIf TapiCommNative.ComRxBuffer(rxlen - 1) = 67 And _protocol = enumProtocol.pXModemChecksum Then
                        _protocol = enumProtocol.pXModem1K
                        TapiCommNative.LastPack = 1024
                        _blockSize = 2
                        GoTo ContinueOK
                    End If
                End If

                ' The test is for equality with 6, so the wait ends only when TimeOutCount lands
                ' exactly on six; below that the flag is cleared and the timer re-armed.
                If _cancelRequested = True Then
                    If TapiCommNative.TimeOutCount = 6 Then GoTo TORETRY

                    _cancelRequested = False

                    PollTimer.Enabled = True

                    Sleep(10)

                    GoTo BL

                End If
                Sleep(10)
            Loop

ContinueOK:

            ' One pass per file: SendFileIndex picks the name in _fileNames, joined to
            ' _folderPath.
            Do
                If TapiCommNative.XferAborted = True Then
                    ResetTransfer()
                    Exit Sub
                End If

                ''start send to here

                _currentBlock = 1
                _isOpenPending = False
                TapiCommNative.XferAborted = False
                copySendLen = 0

                filenm = TapiCommNative._folderPath & IO.Path.DirectorySeparatorChar & TapiCommNative._fileNames(TapiCommNative.SendFileIndex)
                ' Win32 arguments: GENERIC_READ, no sharing, OPEN_EXISTING, FILE_ATTRIBUTE_NORMAL.
                TapiCommNative._fileHandle = CreateFile(filenm, &H80000000, 0, 0, 3, 128, 0)
                ' -1 is INVALID_HANDLE_VALUE. The file is reported, and it is skipped while more
                ' files remain; after the last one the batch ends.
                If TapiCommNative._fileHandle = -1 Then
                    RaiseEvent HasError("Can't open file: " & TapiCommNative._fileNames(TapiCommNative.SendFileIndex))

                    TapiCommNative.SendFileIndex = TapiCommNative.SendFileIndex + 1
                    If TapiCommNative.SendFileIndex < TapiCommNative.SendFileCount Then
                        Try
                            handlePtr = New IntPtr(TapiCommNative._fileHandle)
                            CloseHandle(handlePtr)
                        Catch ex As Exception
                        End Try
                        Continue Do
                    End If
                    GoTo ENDED
                Else
                    TapiCommNative.FileSize = GetFileSize(TapiCommNative._fileHandle, fileSizeHigh)
                    TapiCommNative.FileSize = TapiCommNative.FileSize
                    TapiCommNative.XferFileName = TapiCommNative._fileNames(TapiCommNative.SendFileIndex)
                    TapiCommNative.XferFileBytes = 0

                    RaiseEvent StartFile(TapiCommNative._fileNames(TapiCommNative.SendFileIndex))

                    ' Frame count is rounded up: 3000 bytes at 1024 gives 2 remainder 952, so 3
                    ' frames; at 128 it gives 23 remainder 56, so 24.
                    _blockTotal = TapiCommNative.FileSize \ TapiCommNative.LastPack
                    If TapiCommNative.FileSize Mod TapiCommNative.LastPack <> 0 Then
                        _blockTotal = _blockTotal + 1
                    End If

                    ' First frame byte is SOH (1) for 128-byte payloads and STX (2) for 1024-byte
                    ' ones.
                    If TapiCommNative.LastPack = 128 Then
                        TapiCommNative._readBuffer(0) = 1
                    Else
                        TapiCommNative._readBuffer(0) = 2
                    End If

                    '''''send sending file
                    If _protocol = enumProtocol.pYModem Or _protocol = enumProtocol.pYModemG Then
                        ' Block 0 holds sequence 0 and complement 255, then the name, NUL, the
                        ' size as decimal text, NUL, and fill up to 1024 payload bytes. For
                        ' "a.txt" of 3000 bytes: name at 3–7, NUL at 8, "3000" at 9–12, NUL at 13,
                        ' and FillMarkers covers 14 through 1026 (1013 bytes).
                        TapiCommNative._readBuffer(1) = 0
                        TapiCommNative._readBuffer(2) = 255
                        filesns = TapiCommNative._fileNames(TapiCommNative.SendFileIndex)
                        For i = 1 To Len(filesns)
                            TapiCommNative._readBuffer(3 + i - 1) = Asc(Mid(filesns, i, 1))
                        Next
                        TapiCommNative._readBuffer(3 + Len(filesns)) = 0
                        fileLenText = "" & TapiCommNative.FileSize
                        For i = 1 To Len(fileLenText)
                            TapiCommNative._readBuffer(3 + Len(filesns) + i) = Asc(Mid(fileLenText, i, 1))
                        Next
                        TapiCommNative._readBuffer(3 + Len(filesns) + Len(fileLenText) + 1) = 0
                        Call FrameBuffer.FillMarkers(3 + Len(filesns) + 2 + Len(fileLenText), 1024 - Len(filesns) - Len(fileLenText) - 2)
                        ' CRC covers only the payload, not the three header bytes, and is stored
                        ' high byte first at 1027 and 1028.
                        TapiCommNative.CRC16(3, TapiCommNative.LastPack, False)
                        TapiCommNative._readBuffer(3 + TapiCommNative.LastPack) = TapiCommNative._crcHigh
                        TapiCommNative._readBuffer(4 + TapiCommNative.LastPack) = TapiCommNative._crcLow
                        ' Frame length is 3 header bytes plus the payload plus the check bytes:
                        ' 1029 for 1K CRC and 132 for 128 checksum. The receiver acknowledges block
                        ' 0 and then sends its start byte again before the first data block; a
                        ' start byte with no ACK (YModem-G has none) asks for block 0 again.
                        Do
                            headerAcked = False
                            TapiCommNative.TxData(0, TapiCommNative.LastPack + 4 + (_blockSize - 1))
                            If Not WaitForStartByte(headerAcked) Then GoTo TORETRY
                        Loop Until headerAcked Or _protocol = enumProtocol.pYModemG
                    End If

NEXTPACKET:

                    ' Data frame loop; it ends once _currentBlock passes _blockTotal.
                    Do
                        If TapiCommNative.XferAborted = True Then
                            ResetTransfer()
                            Exit Sub
                        End If
                        If _currentBlock > _blockTotal And Not TapiCommNative.XferAborted Then
                            Exit Do
                        End If

                        ' _isOpenPending marks a resend: the frame still in _readBuffer goes out
                        ' unchanged, so nothing may overwrite _readBuffer between a send and its
                        ' retry, and copySendLen grows only for new frames.
                        If Not _isOpenPending Then
                            TapiCommNative.ErrorNum = 0

                            ' The sequence number wraps: block 300 goes out as 44 with complement
                            ' 211.
                            TapiCommNative._readBuffer(1) = _currentBlock Mod 256
                            TapiCommNative._readBuffer(2) = 255 - TapiCommNative._readBuffer(1)
                            TapiCommNative.SavedSendLength = TapiCommNative.XferFileBytes

                            buflen = TapiCommNative.GoodReadFile(3, TapiCommNative.LastPack, False)

                            copySendLen = copySendLen + buflen
                            '' modified on 7 Jan 2002 to handle 128/1024 mode
                            If (TapiCommNative.LastPack = 1024) And (buflen <= 128) Then
                                TapiCommNative.LastPack = 128
                                TapiCommNative._readBuffer(0) = 1
                            End If
                            If buflen < TapiCommNative.LastPack Then
                                FrameBuffer.FillMarkers(3 + buflen, TapiCommNative.LastPack - buflen)
                            End If
                            ' The checksum is one byte at 3 + LastPack; CRC mode writes two.
                            If _protocol = enumProtocol.pXModemChecksum Then
                                TapiCommNative._readBuffer(3 + TapiCommNative.LastPack) = FrameBuffer.ComputeChecksum(3, TapiCommNative.LastPack, False)
                            Else
                                TapiCommNative.CRC16(3, TapiCommNative.LastPack, False)
                                TapiCommNative._readBuffer(3 + TapiCommNative.LastPack) = TapiCommNative._crcHigh
                                TapiCommNative._readBuffer(4 + TapiCommNative.LastPack) = TapiCommNative._crcLow
                            End If
                        End If
                        ' Clearing input before sending means the next reply read belongs to this
                        ' frame.
                        TapiCommNative.ClearInput()
                        TapiCommNative.TxData(0, TapiCommNative.LastPack + 4 + (_blockSize - 1))

                        TapiCommNative.XferFileBytes = copySendLen

                        RaiseEvent OneBlockDone()

                        If TapiCommNative.XferAborted = True Then
                            ResetTransfer()
                            Exit Sub
                        End If
                        If TapiCommNative.XferAborted = True Then
                            ResetTransfer()
                            Exit Sub
                        End If
                        ' YMODEM-G streams frames without waiting for any reply.
                        If _protocol = enumProtocol.pYModemG Then
                            GoTo NEXT1
                        End If

                        TapiCommNative.TimeOutCount = 0
                        _cancelRequested = False
                        PollTimer.Enabled = True

                        ' Reply wait; only the first byte of each read decides the outcome.
                        Do
                            If TapiCommNative.XferAborted = True Then
                                ResetTransfer()
                                Exit Sub
                            End If
                            rxlen = TapiCommNative.GetAvailDataCount()
                            If rxlen >= 1 Then
                                TapiCommNative.ReadData(rxlen)

                                If TapiCommNative.ComRxBuffer(0) = 6 Then      'do next packet
                                    _isOpenPending = False
                                    _currentBlock = _currentBlock + 1
                                    TapiCommNative.TimeOutCount = 0
                                    TapiCommNative.ErrorNum = 0
                                    _cancelRequested = False
                                    PollTimer.Enabled = False
                                    GoTo NEXTPACKET
                                ElseIf TapiCommNative.ComRxBuffer(0) = 21 Or TapiCommNative.ComRxBuffer(0) = _statusByte Then
                                    _isOpenPending = True
                                    If Not CheckRetryLimit() Then
                                        GoTo TORETRY
                                    End If

                                    TapiCommNative.TimeOutCount = 0
                                    PollTimer.Enabled = False
                                    GoTo NEXTPACKET

                                ElseIf TapiCommNative.ComRxBuffer(0) = 24 Then
                                    ' A CAN triggers a read of five more bytes, and the transfer
                                    ' ends only if buffer positions 0–4 are all CAN; otherwise
                                    ' waiting goes on.
                                    TapiCommNative.ReadData(5)
                                    If TapiCommNative.ComRxBuffer(0) = 24 And TapiCommNative.ComRxBuffer(1) = 24 And TapiCommNative.ComRxBuffer(2) = 24 And TapiCommNative.ComRxBuffer(3) = 24 And TapiCommNative.ComRxBuffer(4) = 24 Then
                                        GoTo TORETRY
                                    End If
                                End If
                            End If

                            ' A time-out below six only re-arms the timer; the frame is not resent
                            ' from here.
                            If _cancelRequested Then
                                If TapiCommNative.TimeOutCount = 6 Then GoTo TORETRY
                                _cancelRequested = False
                                PollTimer.Enabled = True
                            End If
                        Loop
NEXT1:

                        ' Reached only by YMODEM-G, which advances without an ACK.
                        _currentBlock = _currentBlock + 1
                        _isOpenPending = False
                    Loop
                End If

                ' EOT (4) is sent from _readBuffer(0), overwriting the frame header, which the
                ' next file rebuilds. Any reply other than ACK, or a time-out below six, leaves
                ' the inner loop and sends EOT again. TimeOutCount is not reset between EOTs, so
                ' six time-outs in total end the transfer.
                Do
                    If TapiCommNative.XferAborted = True Then
                        ResetTransfer()
                        Exit Sub
                    End If
                    TapiCommNative._readBuffer(0) = 4
                    TapiCommNative.ClearInput()
                    TapiCommNative.TxData(0, 1)

                    Sleep(10)
                    _cancelRequested = False
                    PollTimer.Enabled = True

                    Do
                        If TapiCommNative.XferAborted = True Then
                            ResetTransfer()
                            Exit Sub
                        End If
                        rxlen = TapiCommNative.GetAvailDataCount()
                        If rxlen >= 1 Then
                            TapiCommNative.ReadData(rxlen)

                            If TapiCommNative.ComRxBuffer(0) = 6 Then
                                TapiCommNative.TimeOutCount = 0
                                _cancelRequested = False
                                PollTimer.Enabled = False
                                GoTo NEXTConnect
                            Else
                                _cancelRequested = False
                                PollTimer.Enabled = False
                            End If
                            Exit Do
                        End If

                        If _cancelRequested Then
                            If TapiCommNative.TimeOutCount = 6 Then GoTo TORETRY
                            _cancelRequested = False
                            PollTimer.Enabled = True
                            Sleep(10)
                            Exit Do
                        End If
                    Loop
                Loop
NEXTConnect:

                If TapiCommNative.XferAborted = True Then
                    ResetTransfer()
                    Exit Sub
                End If

                ' A failure to close the handle is ignored so the batch can go on.
                Try
                    handlePtr = New IntPtr(TapiCommNative._fileHandle)
                    CloseHandle(handlePtr)
                Catch ex As Exception
                End Try

                RaiseEvent FinishFile(TapiCommNative._fileNames(TapiCommNative.SendFileIndex))

                ' The YMODEM check below uses rxlen from the read that carried the EOT's ACK, so a
                ' start byte that came in that same read is not waited for again.
                If TapiCommNative.XferAborted = True Then
                    ResetTransfer()
                    Exit Sub
                End If

                ' After the EOT's ACK a YMODEM receiver sends its start byte for the next block 0.
                If (_protocol = enumProtocol.pYModem Or _protocol = enumProtocol.pYModemG) AndAlso TapiCommNative.ComRxBuffer(rxlen - 1) <> _statusByte AndAlso Not WaitForStartByte() Then GoTo TORETRY
                ' The batch ends once SendFileIndex reaches SendFileCount.
                TapiCommNative.SendFileIndex = TapiCommNative.SendFileIndex + 1
                If TapiCommNative.SendFileIndex >= TapiCommNative.SendFileCount Then      'is last file?
                    GoTo ENDED
                End If

                '''''''end send file
            Loop

ENDED:
            ' YMODEM batches get a closing frame from SendEndOfBatch. XMODEM ends after the EOT is
            ' acknowledged.
            If _protocol = enumProtocol.pYModem Or _protocol = enumProtocol.pYModemG Then
                ' This also runs when the last file could not be opened.
                FrameBuffer.SendEndOfBatch()
            End If

            PollTimer.Enabled = False

            TapiCommNative.FileTXinProgress = False

            ' Clearing _workerThread and FileTXinProgress before FinishTransfer lets handlers start
            ' a new transfer.
            _workerThread = Nothing

            ' FinishTransfer is raised only on this path, not on the TORETRY exit.
            RaiseEvent FinishTransfer()

        End Sub

        ''' <summary>
        ''' Waits until the last byte received is the receiver's start byte, setting acked when an ACK
        ''' came with it or before it. False on a user abort or after six time-outs.
        ''' </summary>
        Private Function WaitForStartByte(Optional ByRef acked As Boolean = False) As Boolean
            Dim rxlen As Integer
            ' Each call starts a fresh budget; the loop stops on an abort or once TimeOutCount
            ' reaches six.
            TapiCommNative.TimeOutCount = 0
            _cancelRequested = False
            PollTimer.Enabled = True
            Do While Not TapiCommNative.XferAborted And TapiCommNative.TimeOutCount < 6
                rxlen = TapiCommNative.GetAvailDataCount()
                If rxlen >= 1 Then
                    TapiCommNative.ReadData(rxlen)
                    ' An ACK anywhere in the read sets acked, and nothing here clears it, so the
                    ' caller must reset it before each send, as the block 0 loop does.
                    If Array.IndexOf(TapiCommNative.ComRxBuffer, CByte(6), 0, rxlen) >= 0 Then acked = True
                    ' Success needs the start byte to be the last byte of a read.
                    If TapiCommNative.ComRxBuffer(rxlen - 1) = _statusByte Then
                        PollTimer.Enabled = False
                        Return True
                    End If
                End If
                ' The time-out flag is cleared and the timer re-armed; the loop condition alone
                ' decides when to give up.
                If _cancelRequested Then
                    _cancelRequested = False
                    PollTimer.Enabled = True
                End If
                Sleep(10)
            Loop
            Return False
        End Function

    End Class
End Namespace
