' SendZModem sends a batch of files over the serial link as a single label-and-GoTo state machine.
' It performs a start handshake, reads the receiver's capability flags from Rxb, and then sends
' each file in _fileNames. Each file gets a name subpacket, a wait for accept or skip, 1024-byte
' data subpackets and an end-of-file exchange. Every wait loop calls DataPort.CharInput and then
' branches on TapiCommNative.ResponseCode, treating _cancelRequested as a timeout tick and giving
' up through Leave once TimeOutCount reaches 6. Success ends with a quit exchange and
' FinishTransfer, while every abort or failure ends in ResetTransfer.
Option Explicit On
Imports System.IO.File
Imports System.Threading
Imports System.Timers
Imports App.SerialTransfer

Namespace LorroRel
Partial Public Class GallaVio
    Inherits System.ComponentModel.Component

#Region "Class Variables"
    'Events


#End Region

    Private Sub SendZModem()
        Dim RemoteOffset As Integer
        Dim ReadValue As Integer
        Dim AvailLen As Integer
        Dim K As Integer

        ' If the transfer was aborted before it began, the code skips all protocol steps and goes
        ' straight to cleanup.
        If TapiCommNative.XferAborted Then GoTo Leave

        TapiCommNative.TimeOutCount = 0
        _cancelRequested = False
        PollTimer.Enabled = True

        RaiseEvent DoInit()

Start:
        ' _readBuffer also serves as the transmit buffer here, and TxData(0, 3) sends its first
        ' three bytes.
        TapiCommNative._readBuffer(0) = 114
        TapiCommNative._readBuffer(1) = 122
        TapiCommNative._readBuffer(2) = 13
        TapiCommNative.TxData(0, 3)

        ' Input is cleared after the command is built and before it is written, so leftover bytes
        ' are not read as the reply.
        TapiCommNative.CommandCode = 0
        DataPort.BuildCommand(0)
        TapiCommNative.ClearInput()
        DataPort.Write()

WaitForAnswer:
        K = DataPort.CharInput()

        ' -1 means nothing has arrived yet, so poll every 10 ms. Once _cancelRequested is set, the
        ' handshake is restarted unless TimeOutCount has reached 6, which abandons the transfer.
        If K = -1 Then
            If _cancelRequested Then
                If TapiCommNative.TimeOutCount = 6 Then GoTo Leave

                _cancelRequested = False
                PollTimer.Enabled = True

                Sleep(10)
                GoTo Start
            End If

            Sleep(10)
            GoTo WaitForAnswer
        End If

        ' A CharInput result of 272 ends the transfer, whatever ResponseCode holds.
        If K = 272 Then GoTo Leave

        ' On response 14, the code sends command 3 carrying the receiver's offset, then repeats
        ' the whole handshake with fresh timeout state.
        If TapiCommNative.ResponseCode = 14 Then
            RemoteOffset = DataPort.GetRemoteOffset()
            DataPort.BuildCommand(RemoteOffset)
            TapiCommNative.CommandCode = 3
            DataPort.Write()
            TapiCommNative.TimeOutCount = 0
            _cancelRequested = False
            PollTimer.Enabled = True
            GoTo Start
        End If

        If TapiCommNative.ResponseCode = 1 Then
            ' AvailLen is a little-endian 16-bit value. For example, Rxb(1)=4 and Rxb(0)=0 give
            ' 4*256+0 = 1024. When AvailLen is zero, window counting and the
            ' wait-for-acknowledgment branch in the data loop are both disabled.
            AvailLen = TapiCommNative.LeftShift(TapiCommNative.Rxb(1), 8) + TapiCommNative.Rxb(0)

            ' Bits of Rxb(3) set the flags: 32 sets CanFC32, 128 sets Esc8, and BlockSizeLimit is
            ' used as the mask for EscCtl.
            TapiCommNative.CanFC32 = ((TapiCommNative.Rxb(3) And 32) <> 0)
            TapiCommNative.EscCtl = ((TapiCommNative.Rxb(3) And BlockSizeLimit) <> 0)
            TapiCommNative.Esc8 = ((TapiCommNative.Rxb(3) And 128) <> 0)

            TapiCommNative.TimeOutCount = 0
            _cancelRequested = False
            PollTimer.Enabled = False

            GoTo SendFile
        End If

        ' Any code other than 14, 1 or 16 resends the handshake, while 16 ends the transfer
        ' through Leave.
        If TapiCommNative.ResponseCode <> 16 Then GoTo Start

        TapiCommNative.TimeOutCount = 0
        GoTo Leave

SendFile:
        If TapiCommNative.XferAborted Then GoTo Leave

        TapiCommNative.BlockSize = 1024
        TapiCommNative.FileIndex = 0

NextFile:
        If TapiCommNative.XferAborted Then GoTo Leave

        TapiCommNative.CommandCode = 4
        DataPort.BuildCommand(0)
        ' Rxb(3) is overwritten only after the capability flags were decoded, so those booleans
        ' keep their handshake values.
        TapiCommNative.Rxb(3) = 1
        DataPort.SendCommand()

        ' If a file fails to open, the code reports message 4799 followed by the file name and
        ' abandons the whole batch.
        If Not DataPort.OpenFile(TapiCommNative.FileIndex) Then
            RaiseEvent HasError(Messages.GetText(4799) & TapiCommNative._fileNames(TapiCommNative.FileIndex))
            GoTo Leave
        End If

        RaiseEvent StartFile(TapiCommNative._fileNames(TapiCommNative.FileIndex))

        ' ByteIn is the end marker passed to SendSubpacket. The name subpacket uses 107.
        TapiCommNative.ByteIn = 107
        TapiCommNative.ClearInput()
        DataPort.SendSubpacket()

        TapiCommNative.TimeOutCount = 0
        _cancelRequested = False
        PollTimer.Enabled = True

NextCR:
        K = DataPort.CharInput()
        ' Codes -1 and 1 keep waiting. Any unlisted code reaches FileDone with ByteIn still 107,
        ' which leads straight to QuitTransfer.
        Select Case TapiCommNative.ResponseCode
            Case 5
                GoTo SkipFile
            Case 9
                GoTo FileAccepted
            Case 16, 8, 7
                GoTo Leave
            Case -1, 1
                If _cancelRequested Then
                    If TapiCommNative.TimeOutCount = 6 Then GoTo Leave

                    _cancelRequested = False
                    PollTimer.Enabled = True
                End If
                GoTo NextCR
            Case Else
                GoTo FileDone
        End Select

FileAccepted:
        TapiCommNative.TimeOutCount = 0
        _cancelRequested = False
        PollTimer.Enabled = False
        ' _deviceId keeps the offset the file started from, so XferFileBytes can be rebuilt on a
        ' mid-file restart. If the file started at 2048 and the device later asks for 5120,
        ' XferFileBytes becomes 3072.
        _currentPosition = DataPort.GetRemoteOffset()
        _deviceId = _currentPosition

NewBlock:
        ' _callHandle is the running file offset, and command 10 announces the offset from which
        ' data will follow.
        _callHandle = _currentPosition
        TapiCommNative.CommandCode = 10
        DataPort.BuildCommand(_callHandle)
        DataPort.SendCommand()

        _currentBlock = 0
        _blockBytesRead = 0

        ' The file is seeked from its beginning, using move method 0 and a zero high word, so data
        ' resumes exactly at _currentPosition.
        SetFilePointer(TapiCommNative._fileHandle, _currentPosition, 0, 0)

        If AvailLen = 0 Then TapiCommNative.ClearInput()

ReadData:
        If TapiCommNative.XferAborted Then GoTo Leave
        TapiCommNative.FileOffset = _callHandle

        ' Each read takes at most 1024 bytes, and the count is also added to XferFileBytes for
        ' progress reporting.
        ReadValue = TapiCommNative.GoodReadFile(0, 1024, True)

        TapiCommNative.XferFileBytes = TapiCommNative.XferFileBytes + ReadValue

        TapiCommNative.BytesRead = ReadValue

        ' _callHandle is the file offset after this block. End of file is detected only by exact
        ' equality with FileSize.
        _callHandle = _callHandle + TapiCommNative.BytesRead

        _currentBlock = _currentBlock + 1

        If AvailLen > 0 Then _blockBytesRead = _blockBytesRead + ReadValue

        ' Take FileSize 10000 and AvailLen 2048. Blocks one and two end with 105 (1024 and 2048
        ' bytes counted, neither above 2048). Block three reaches 3072 > 2048 and ends with 107,
        ' which forces a wait for acknowledgment. A block ending exactly at FileSize gets 104.
        If _callHandle = TapiCommNative.FileSize Then
            TapiCommNative.ByteIn = 104
        ElseIf AvailLen > 0 And _blockBytesRead > AvailLen Then
            TapiCommNative.ByteIn = 107
        Else
            TapiCommNative.ByteIn = 105
        End If

        ' A negative read result sends nothing and leads to FileDone below.
        If TapiCommNative.BytesRead >= 0 Then
            DataPort.SendSubpacket()

            Sleep(5)

            If AvailLen = 0 And TapiCommNative.ExtraDelay Then Sleep(5)

            RaiseEvent OneBlockDone()
        End If

        If TapiCommNative.ByteIn = 104 And TapiCommNative.BytesRead >= 0 Then
            ' After the last subpacket, command 11 carries the final offset, and the file counts
            ' as done only once response 1 arrives.
            TapiCommNative.CommandCode = 11
            DataPort.BuildCommand(_callHandle)
            DataPort.Write()

            TapiCommNative.TimeOutCount = 0
            _cancelRequested = False
            PollTimer.Enabled = True

WaitEndOfFile:
            If TapiCommNative.XferAborted Then GoTo Leave

            Sleep(1)
            If AvailLen = 0 And TapiCommNative.linesOpened Then Sleep(5)

            K = DataPort.CharInput()

            If _cancelRequested Then
                If TapiCommNative.TimeOutCount = 6 Then GoTo Leave

                _cancelRequested = False
                PollTimer.Enabled = True
                GoTo WaitEndOfFile
            End If

            If TapiCommNative.ResponseCode <> 1 Then
                Sleep(5)
                GoTo WaitEndOfFile
            End If

            TapiCommNative.TimeOutCount = 0
            _cancelRequested = False
            PollTimer.Enabled = False
            GoTo FileDone
        End If

        If TapiCommNative.ByteIn = 107 And TapiCommNative.BytesRead >= 0 Then
            TapiCommNative.TimeOutCount = 0
            _cancelRequested = False
            PollTimer.Enabled = True

WaitBlockAck:
            If TapiCommNative.XferAborted Then GoTo Leave

            K = DataPort.CharInput()

            If _cancelRequested Then
                If TapiCommNative.TimeOutCount = 6 Then GoTo Leave

                _cancelRequested = False
                PollTimer.Enabled = True
                GoTo WaitBlockAck
            End If

            ' Response 3 reopens the window: the code resets the byte count and resends command 10
            ' at the current offset. It does not reseek, because the file pointer already sits
            ' there.
            If TapiCommNative.ResponseCode = 3 Then
                _blockBytesRead = 0
                PollTimer.Enabled = False
                TapiCommNative.CommandCode = 10
                DataPort.BuildCommand(_callHandle)
                DataPort.SendCommand()
                GoTo ReadData
            End If

            Sleep(5)
            GoTo WaitBlockAck
        End If

        If TapiCommNative.BytesRead < 0 Then GoTo FileDone

        ' When no input is pending, streaming continues. Otherwise one reply is read, and code 9
        ' rebuilds XferFileBytes and reseeks through NewBlock.
        If TapiCommNative.GetAvailDataCount() <= 0 Then GoTo ReadData

        Sleep(1)
        K = DataPort.CharInput()

        If TapiCommNative.ResponseCode <> 9 Then GoTo ReadData

        _currentPosition = DataPort.GetRemoteOffset()
        TapiCommNative.XferFileBytes = _currentPosition - _deviceId
        ' The result is clamped at zero in case the requested offset falls below the starting
        ' offset.
        If TapiCommNative.XferFileBytes < 0 Then TapiCommNative.XferFileBytes = 0
        GoTo NewBlock

FileDone:
        ' Exceptions from closing the handle are ignored so that bookkeeping still continues.
        Try
            CloseHandle(New IntPtr(TapiCommNative._fileHandle))
        Catch ex As Exception
        End Try

        ' Only a file finished with 104 counts as complete. Anything else, once the file is
        ' closed, skips the remaining files and goes straight to the quit exchange.
        If TapiCommNative.ByteIn <> 104 Then GoTo QuitTransfer

        RaiseEvent FinishFile(TapiCommNative._fileNames(TapiCommNative.FileIndex))

        TapiCommNative.FileIndex = TapiCommNative.FileIndex + 1
        If TapiCommNative.FileIndex >= TapiCommNative.SendFileCount Then GoTo QuitTransfer
        GoTo NextFile

' A skipped file still raises FinishFile and advances the index, so the batch continues.
SkipFile:
        TapiCommNative.TimeOutCount = 0
        _cancelRequested = False
        PollTimer.Enabled = False

        Try
            CloseHandle(New IntPtr(TapiCommNative._fileHandle))
        Catch ex As Exception
        End Try

        RaiseEvent FinishFile(TapiCommNative._fileNames(TapiCommNative.FileIndex))

        TapiCommNative.FileIndex = TapiCommNative.FileIndex + 1

        If TapiCommNative.FileIndex >= TapiCommNative.SendFileCount Then GoTo QuitTransfer
        GoTo NextFile

QuitTransfer:
        If TapiCommNative.XferAborted Then GoTo Leave

        ' Command 8 starts the quit exchange once all files are done or the batch has ended early.
        TapiCommNative.CommandCode = 8
        DataPort.BuildCommand(0)
        DataPort.Write()

' This wait ends only on code 8 or XferAborted. It has no timer limit.
WaitingForQuitAck:
        If TapiCommNative.XferAborted Then GoTo Leave

        K = DataPort.CharInput()
        If TapiCommNative.ResponseCode <> 8 Then GoTo WaitingForQuitAck

        Sleep(1)

        ' A two-byte closing sequence goes out through _readBuffer, sent with TxData(0, 2).
        TapiCommNative._readBuffer(0) = 79
        TapiCommNative._readBuffer(1) = 79

        TapiCommNative.TxData(0, 2)

        PollTimer.Enabled = False
        TapiCommNative.FileTXinProgress = False

        ' The success path exits here and so never calls ResetTransfer.
        _workerThread = Nothing

        RaiseEvent FinishTransfer()
        Exit Sub

Leave:
        ' All aborts, timeouts and failures meet here and share a single cleanup path.
        ResetTransfer()

    End Sub

End Class
End Namespace
