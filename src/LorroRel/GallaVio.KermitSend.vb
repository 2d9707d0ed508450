' Sends a batch of files over the serial link as a Kermit sender, driven by a state value kept in
' TapiCommNative that moves from S (init) to F (file header), then to D (data) and Z (end of
' file), then to F again or to a final B. Each state sends a packet, then polls
' ReceiveCheckedPacket and branches on _packetType. A Y with the expected sequence advances the
' sequence number and the state. An E, an N or a mismatched Y resends, bounded by CheckRetryLimit,
' and a B aborts. KermitSerialPort does the packet encoding and I/O, while TapiCommNative holds
' the shared sequence, file index, counters and buffers. PollTimer is armed while waiting for a
' reply, and _cancelRequested with TimeOutCount decides whether a wait ends in a resend or an
' abort. Progress is reported through the DoInit, StartFile, OneBlockDone, FinishFile,
' FinishTransfer and HasError events.
Imports System.Threading
Imports App.SerialTransfer

Namespace LorroRel
    Partial Public Class GallaVio
        Inherits System.ComponentModel.Component

        ''' <summary>
        ''' Runs the whole batch on the calling thread. It returns either from a success exit inside
        ''' the Z state, after FinishTransfer, or through AbortTransfer, which calls ResetTransfer.
        ''' </summary>
        Private Sub SendKermit()
            ' An abort flag already set before the transfer starts skips all setup and goes
            ' straight to ResetTransfer.
            If TapiCommNative.XferAborted Then GoTo AbortTransfer

            ' Per-batch state starts from zero: the first file is index 0, the state is S (83) and
            ' the first packet uses sequence 0.
            TapiCommNative.FileIndex = 0
            TapiCommNative.ErrorCount = 0
            TapiCommNative.State = 83
            TapiCommNative.SequenceNumber = 0
            ' Holds the packet length returned by EncodeFileData for each D packet. Only the D
            ' state uses it.
            Dim blockLength As Integer

            ' DoInit is raised once per batch, before any packet is sent.
            RaiseEvent DoInit()

            Do
' Every state entry resets TimeOutCount, clears _cancelRequested and re-arms
' PollTimer. A state that jumps here without changing State therefore starts over with fresh
' counters.
NextState:
                If TapiCommNative.XferAborted Then GoTo AbortTransfer
                TapiCommNative.TimeOutCount = 0
                TapiCommNative.TimeoutCount = 0
                _cancelRequested = False
                PollTimer.Enabled = True

                ' Each Case loops until it sets a new State and jumps to NextState. A State value
                ' with no Case leaves the outer loop and returns without calling ResetTransfer or
                ' raising FinishTransfer.
                Select Case TapiCommNative.State
                    Case 83     ' S - send init
                        Do
SendInit:
                            If TapiCommNative.XferAborted Then GoTo AbortTransfer
                            ' The init packet always goes out as sequence 0, including on every
                            ' retry, because each retry jumps back to SendInit.
                            TapiCommNative.SequenceNumber = 0
                            ' Parameters are reset to defaults and written into the outgoing
                            ' buffer, then version one is forced for the S exchange.
                            ' RestoreVersion undoes this only after the peer's Y arrives.
                            KermitSerialPort.SetDefaultParameters()
                            KermitSerialPort.WriteParametersToBuffer()
                            TapiCommNative.ClearInput()
                            KermitSerialPort.SetVersionOne()
                            ' The S packet carries 13 bytes of parameter data from the buffer just
                            ' filled.
                            KermitSerialPort.SendPacket(83, TapiCommNative.SequenceNumber, 13)
                            Do
                                If TapiCommNative.XferAborted Then GoTo AbortTransfer
                                ' ReceiveCheckedPacket leaves its result in _packetType. The abort
                                ' flag is checked again after the call, so an abort raised during
                                ' the wait is honoured before the packet is examined.
                                KermitSerialPort.ReceiveCheckedPacket()
                                If TapiCommNative.XferAborted Then GoTo AbortTransfer
                                If TapiCommNative._packetType = 89 Then     ' Y - acknowledged
                                    TapiCommNative.TimeOutCount = 0
                                    TapiCommNative.TimeoutCount = 0
                                    PollTimer.Enabled = False
                                    ' The peer's parameters are read back from the buffer and
                                    ' normalized before any file is opened, so all later encoding
                                    ' uses the negotiated values.
                                    KermitSerialPort.LoadParametersFromBuffer()
                                    KermitSerialPort.NormalizeParameters()
                                    ' For example, sequence 0 from the init becomes 1 for the F
                                    ' packet. When the sum reaches BlockSizeLimit, the sequence
                                    ' wraps to 0.
                                    TapiCommNative.SequenceNumber = (TapiCommNative.SequenceNumber + 1) Mod BlockSizeLimit
                                    KermitSerialPort.RestoreVersion()
                                    TapiCommNative.State = 70
                                    ' OpenSendFile takes the file index. A failure aborts the whole
                                    ' batch, not just this file.
                                    If Not KermitSerialPort.OpenSendFile(TapiCommNative.FileIndex) Then
                                        RaiseEvent HasError(Messages.GetText(4799) + TapiCommNative._fileNames(TapiCommNative.FileIndex))
                                        GoTo AbortTransfer
                                    End If
                                    ' EncodeOutput receives the current _txLength and returns the
                                    ' F packet length. It is computed once here, so every resend
                                    ' of the header reuses this length.
                                    TapiCommNative._txLength = KermitSerialPort.EncodeOutput(TapiCommNative._txLength)
                                    RaiseEvent StartFile(TapiCommNative._fileNames(TapiCommNative.FileIndex))
                                    GoTo NextState
                                End If
                                If TapiCommNative._packetType = 69 Or TapiCommNative._packetType = 78 Then     ' E - error, N - not acknowledged
                                    If Not CheckRetryLimit() Then GoTo AbortTransfer
                                    PollTimer.Enabled = True
                                    GoTo SendInit
                                End If
                                If TapiCommNative._packetType = 66 Then GoTo AbortTransfer     ' B - break occured
                                If _cancelRequested Then
                                    ' With _cancelRequested set, the transfer aborts only when
                                    ' TimeOutCount is exactly 6. At any other count the flag is
                                    ' cleared, PollTimer is re-armed and the init packet is sent
                                    ' again.
                                    If TapiCommNative.TimeOutCount = 6 Then GoTo AbortTransfer
                                    _cancelRequested = False
                                    PollTimer.Enabled = True
                                    GoTo SendInit
                                End If
                                ' Paces the polling when none of the checked packet types arrived
                                ' and no cancel is pending.
                                Sleep(100)
                            Loop
                        Loop

                    Case 70     ' F - file header
                        ' Repeats the resets that NextState already made when the F state is
                        ' entered.
                        TapiCommNative.TimeOutCount = 0
                        TapiCommNative.TimeoutCount = 0
                        _cancelRequested = False
                        PollTimer.Enabled = True
                        Do
SendFileHeader:
                            If TapiCommNative.XferAborted Then GoTo AbortTransfer
                            TapiCommNative.ClearInput()
                            ' The header uses the sequence number that the S exchange advanced to.
                            KermitSerialPort.SendPacket(70, TapiCommNative.SequenceNumber, TapiCommNative._txLength)
                            Do
                                If TapiCommNative.XferAborted Then GoTo AbortTransfer
                                KermitSerialPort.ReceiveCheckedPacket()
                                If TapiCommNative.XferAborted Then GoTo AbortTransfer
                                If TapiCommNative._packetType = 89 Then
                                    ' A Y carrying another sequence number counts against the
                                    ' retry limit and resends the header, exactly as an E or an N
                                    ' does.
                                    If TapiCommNative.SequenceNumber <> TapiCommNative._rxSequence Then
                                        If Not CheckRetryLimit() Then GoTo AbortTransfer
                                        PollTimer.Enabled = True
                                        GoTo SendFileHeader
                                    End If
                                    TapiCommNative.TimeOutCount = 0
                                    TapiCommNative.TimeoutCount = 0
                                    PollTimer.Enabled = False
                                    ' The end-of-file flag and the buffer counters are cleared
                                    ' before the first D block, so EncodeFileData starts this file
                                    ' from an empty buffer.
                                    TapiCommNative._endOfFile = 0
                                    TapiCommNative._bufferFill = 0
                                    TapiCommNative._bufferIndex = 0
                                    TapiCommNative.State = 68
                                    TapiCommNative.SequenceNumber = (TapiCommNative.SequenceNumber + 1) Mod BlockSizeLimit
                                    GoTo NextState
                                End If
                                If TapiCommNative._packetType = 69 Or TapiCommNative._packetType = 78 Then
                                    If Not CheckRetryLimit() Then GoTo AbortTransfer
                                    PollTimer.Enabled = True
                                    GoTo SendFileHeader
                                End If
                                If TapiCommNative._packetType = 66 Then GoTo AbortTransfer
                            Loop Until _cancelRequested
                            ' Same cancel rule as in the S state, except that the outer Do here
                            ' falls back to SendFileHeader to resend the header.
                            If TapiCommNative.TimeOutCount = 6 Then GoTo AbortTransfer
                            _cancelRequested = False
                            PollTimer.Enabled = True
                        Loop

                    Case 68     ' D - data
                        TapiCommNative.TimeOutCount = 0
                        TapiCommNative.TimeoutCount = 0
                        _cancelRequested = False
                        PollTimer.Enabled = True
                        Do
SendData:
                            If TapiCommNative.XferAborted Then GoTo AbortTransfer
                            ' EncodeFileData encodes the next block and returns its packet length.
                            ' Because it is called only at SendData, only an acknowledged block
                            ' leads to a fresh block being encoded.
                            blockLength = KermitSerialPort.EncodeFileData()
                            TapiCommNative.ClearInput()
                            KermitSerialPort.SendPacket(68, TapiCommNative.SequenceNumber, blockLength)
                            ' Both byte totals grow by _byteCount as soon as the block is first
                            ' sent, before it is acknowledged. Resends go through ResendLastPacket
                            ' and do not add to the totals again.
                            TapiCommNative.TotalBytesSent = TapiCommNative.TotalBytesSent + TapiCommNative._byteCount
                            TapiCommNative.XferFileBytes = TapiCommNative.XferFileBytes + TapiCommNative._byteCount
                            ' OneBlockDone is raised once per block, on the first send, not on its
                            ' acknowledgement.
                            RaiseEvent OneBlockDone()
                            Do
                                If TapiCommNative.XferAborted Then GoTo AbortTransfer
                                KermitSerialPort.ReceiveCheckedPacket()
                                If TapiCommNative.XferAborted Then GoTo AbortTransfer
                                If TapiCommNative._packetType = 89 Then
                                    ' Another packet's acknowledgement resends this one, as E or N do.
                                    If TapiCommNative.SequenceNumber <> TapiCommNative._rxSequence Then
                                        If Not CheckRetryLimit() Then GoTo AbortTransfer
                                        KermitSerialPort.ResendLastPacket()
                                        PollTimer.Enabled = True
                                        ' Continue Do returns to the inner receive loop, not to
                                        ' SendData, so the same block is awaited again instead of
                                        ' a new one being encoded.
                                        Continue Do
                                    End If
                                    TapiCommNative.TimeOutCount = 0
                                    PollTimer.Enabled = False
                                    TapiCommNative.SequenceNumber = (TapiCommNative.SequenceNumber + 1) Mod BlockSizeLimit
                                    ' The file is closed and the machine moves to Z only after the
                                    ' block that set _endOfFile is acknowledged. Otherwise
                                    ' NextState re-enters D for the next block.
                                    If TapiCommNative._endOfFile <> 0 Then
                                        TapiCommNative.State = 90
                                        Try
                                            ' _fileHandle is wrapped in an IntPtr and closed. Any
                                            ' exception from the close is caught and ignored, so
                                            ' the move to Z goes ahead.
                                            Dim fileHandle As IntPtr = New IntPtr(TapiCommNative._fileHandle)
                                            CloseHandle(fileHandle)
                                        Catch ex As Exception
                                        End Try
                                        ' FinishFile names the file at FileIndex, which is
                                        ' advanced only later, in the Z state.
                                        RaiseEvent FinishFile(TapiCommNative._fileNames(TapiCommNative.FileIndex))
                                    End If
                                    GoTo NextState
                                End If
                                If TapiCommNative._packetType = 69 Or TapiCommNative._packetType = 78 Then
                                    If Not CheckRetryLimit() Then GoTo AbortTransfer
                                    ' E or N resends the last packet in place instead of jumping
                                    ' to SendData, because SendData calls EncodeFileData and would
                                    ' read a fresh block.
                                    KermitSerialPort.ResendLastPacket()
                                    PollTimer.Enabled = True
                                Else
                                    If TapiCommNative._packetType = 66 Then GoTo AbortTransfer
                                    ' A pending cancel at any TimeOutCount other than 6 resends
                                    ' the block, clears the flag, re-arms PollTimer and pauses
                                    ' before polling again.
                                    If _cancelRequested Then
                                        If TapiCommNative.TimeOutCount = 6 Then GoTo AbortTransfer
                                        KermitSerialPort.ResendLastPacket()
                                        _cancelRequested = False
                                        PollTimer.Enabled = True
                                        Sleep(100)
                                    End If
                                End If
                            Loop
                        Loop

                    Case 90     ' Z - end of file
                        TapiCommNative.TimeOutCount = 0
                        TapiCommNative.TimeoutCount = 0
                        _cancelRequested = False
                        PollTimer.Enabled = True
                        Do
SendEndOfFile:
                            If TapiCommNative.XferAborted Then GoTo AbortTransfer
                            TapiCommNative.ClearInput()
                            ' The Z packet carries no data and uses the sequence number left by
                            ' the last acknowledged D block.
                            KermitSerialPort.SendPacket(90, TapiCommNative.SequenceNumber, 0)
                            Do
                                If TapiCommNative.XferAborted Then GoTo AbortTransfer
                                KermitSerialPort.ReceiveCheckedPacket()
                                If TapiCommNative.XferAborted Then GoTo AbortTransfer
                                ' A Z received while waiting for the acknowledgement of our own Z
                                ' is answered with a one-byte N at the next sequence. If a B
                                ' follows, a one-byte Y is sent and the transfer ends as a
                                ' success. Otherwise the code falls through to the checks below,
                                ' with _packetType now holding that later packet.
                                If TapiCommNative._packetType = 90 Then
                                    TapiCommNative._writeBuffer(0) = 33
                                    TapiCommNative.SequenceNumber = (TapiCommNative.SequenceNumber + 1) Mod BlockSizeLimit
                                    KermitSerialPort.SendPacket(78, TapiCommNative.SequenceNumber, 1)
                                    ' The pause gives the peer time to answer, because only one
                                    ' ReceiveCheckedPacket follows.
                                    Sleep(200)
                                    KermitSerialPort.ReceiveCheckedPacket()
                                    If TapiCommNative._packetType = 66 Then
                                        TapiCommNative._writeBuffer(0) = 39
                                        TapiCommNative.SequenceNumber = (TapiCommNative.SequenceNumber + 1) Mod BlockSizeLimit
                                        KermitSerialPort.SendPacket(89, TapiCommNative.SequenceNumber, 1)
                                        PollTimer.Enabled = False
                                        TapiCommNative.FileTXinProgress = False
                                        ' Success exit: PollTimer is stopped, FileTXinProgress is
                                        ' cleared and _workerThread is released before
                                        ' FinishTransfer is raised. ResetTransfer is not called on
                                        ' this path.
                                        _workerThread = Nothing
                                        RaiseEvent FinishTransfer()
                                        Exit Sub
                                    End If
                                End If
                                If TapiCommNative._packetType = 89 Then
                                    If TapiCommNative.SequenceNumber <> TapiCommNative._rxSequence Then
                                        If Not CheckRetryLimit() Then GoTo AbortTransfer
                                        PollTimer.Enabled = True
                                        GoTo SendEndOfFile
                                    End If
                                    TapiCommNative.TimeOutCount = 0
                                    PollTimer.Enabled = False
                                    TapiCommNative.SequenceNumber = (TapiCommNative.SequenceNumber + 1) Mod BlockSizeLimit
                                    ' FileIndex advances only on a Y whose sequence matches our Z,
                                    ' so a resent Z never skips a file.
                                    TapiCommNative.FileIndex = TapiCommNative.FileIndex + 1
                                    ' With SendFileCount 3, the check passes after the third file,
                                    ' when FileIndex becomes 3. The B packet is sent without
                                    ' waiting for an acknowledgement.
                                    If TapiCommNative.FileIndex >= TapiCommNative.SendFileCount Then
                                        ' all files sent
                                        KermitSerialPort.SendPacket(66, TapiCommNative.SequenceNumber, 0)
                                        ' Same success exit as the B reply above, reached after
                                        ' the final B packet has been sent.
                                        PollTimer.Enabled = False
                                        TapiCommNative.FileTXinProgress = False
                                        _workerThread = Nothing
                                        RaiseEvent FinishTransfer()
                                        Exit Sub
                                    End If
                                    ' The header state for the next file is set before the file is
                                    ' opened, and FileBytesSent starts again from zero for that
                                    ' file.
                                    TapiCommNative.State = 70
                                    TapiCommNative.TimeOutCount = 0
                                    TapiCommNative.FileBytesSent = 0
                                    If Not KermitSerialPort.OpenSendFile(TapiCommNative.FileIndex) Then
                                        ' Unlike the message for the first file, this one puts
                                        ' _folderPath and the directory separator before the file
                                        ' name.
                                        RaiseEvent HasError(Messages.GetText(4799) + TapiCommNative._folderPath & IO.Path.DirectorySeparatorChar & TapiCommNative._fileNames(TapiCommNative.FileIndex))
                                        GoTo AbortTransfer
                                    End If
                                    TapiCommNative._txLength = KermitSerialPort.EncodeOutput(TapiCommNative._txLength)
                                    RaiseEvent StartFile(TapiCommNative._fileNames(TapiCommNative.FileIndex))
                                    ' NextState enters the F state for the new file with fresh
                                    ' counters, using the sequence number just advanced.
                                    GoTo NextState
                                End If
                                If TapiCommNative._packetType = 69 Or TapiCommNative._packetType = 78 Then
                                    If Not CheckRetryLimit() Then GoTo AbortTransfer
                                    PollTimer.Enabled = True
                                    GoTo SendEndOfFile
                                End If
                                If TapiCommNative._packetType = 66 Then GoTo AbortTransfer
                            Loop Until _cancelRequested
                            If TapiCommNative.TimeOutCount = 6 Then GoTo AbortTransfer
                            _cancelRequested = False
                            PollTimer.Enabled = True
                        Loop

                    Case Else
                        Exit Do
                End Select
            Loop
            ' Every normal exit returns from inside a state, so this line is reached only when
            ' State held a value with no Case.
            Exit Sub

' Every abort path, including a failed OpenSendFile and an exhausted retry limit, ends here.
AbortTransfer:
            ' Only aborts run ResetTransfer; the success exits clear their own state and return
            ' earlier.
            ResetTransfer()
        End Sub

    End Class
End Namespace
