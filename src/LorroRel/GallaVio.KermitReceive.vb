' Receives files over Kermit as a state machine held in TapiCommNative.BACKUP, whose value matches
' the packet type the receiver works with: 82 requests the transfer and waits for Send-Init, 70
' waits for a file header, 68 takes file data, and 90 waits after a file ends for another header
' or a Break. Each state calls KermitSerialPort.ReceiveCheckedPacket, reads
' TapiCommNative._packetType, answers with ACK packets (type 89, 'Y') and switches state. Leaving
' the inner loop returns to the outer loop, which clears the timeout count and turns PollTimer
' back on before the next packet. A received file is opened with CreateFile only after
' IsFullPathInsideFolder confirms its path lies inside the target folder. Error, abort and cancel
' paths jump to EndTransfer, where ResetTransfer sends the protocol's cancel if aborted, closes
' the file handle and stops the worker thread.
Imports App.SerialTransfer

Namespace LorroRel
Partial Public Class GallaVio
    Inherits System.ComponentModel.Component

    Private Sub ReceiveKermit()
        Dim I As Integer
        Dim KKERR As String
        Dim k As Char()
        Dim A As Integer
        Dim KERR As String
        Dim PTR As IntPtr
        ' An abort flagged before the session starts goes straight to cleanup, so no packet is
        ' sent.
        If TapiCommNative.XferAborted Then
            ResetTransfer()
            Exit Sub
        End If

        TapiCommNative.NonCANCount = 0
        RaiseEvent DoInit()

        ' The first state is 82 ('R'), with version one settings and default parameters, because
        ' no parameters have been negotiated yet; the first outgoing packet uses sequence number
        ' 0.
        TapiCommNative.BACKUP = 82
        KermitSerialPort.SetVersionOne()

        TapiCommNative.SequenceNumber = 0
        KermitSerialPort.SetDefaultParameters()
        ' Each pass of the outer loop starts a fresh wait, so every Exit Do from a state below
        ' counts as progress and clears the timeout count.
        Do
            If TapiCommNative.XferAborted Then
                ResetTransfer()
                Exit Sub
            End If
            TapiCommNative.TimeOutCount = 0
            TapiCommNative.TimeoutCount = 0
            PollTimer.Enabled = True

            Do
                If TapiCommNative.XferAborted Then GoTo EndTransfer

                Select Case TapiCommNative.BACKUP
                    Case 82
                        ' An empty SZBuffer sends no 'R' packet and only listens for Send-Init;
                        ' otherwise each character becomes one byte, so a 7-character name fills
                        ' bytes 0 to 6 and is sent with length 7.
                        If TapiCommNative.SZBuffer.Length > 0 Then
                            A = TapiCommNative.SZBuffer.Length
                            k = TapiCommNative.SZBuffer.ToCharArray
                            For I = 1 To A
                                TapiCommNative._writeBuffer(I - 1) = Convert.ToByte(k(I - 1))
                            Next
                            KermitSerialPort.SendPacket(82, TapiCommNative.SequenceNumber, A)
                        End If

' Retries jump back here to receive again without resending the 'R' packet; only the cancel branch
' below resends it, by restarting the inner loop.
TRY82AGAIN:
                        Sleep(10)
                        KermitSerialPort.ReceiveCheckedPacket()

                        If TapiCommNative.XferAborted Then GoTo EndTransfer

                        ' 83 ('S') is the sender's Send-Init: its parameters are read, normalized
                        ' and written back as a 13-byte ACK payload, echoing the sender's sequence
                        ' number from _rxSequence.
                        If TapiCommNative._packetType = 83 Then

                            KermitSerialPort.LoadParametersFromBuffer()
                            KermitSerialPort.NormalizeParameters()
                            KermitSerialPort.WriteParametersToBuffer()
                            KermitSerialPort.SetVersionOne()
                            KermitSerialPort.SendPacket(89, TapiCommNative._rxSequence, 13)
                            KermitSerialPort.RestoreVersion()
                            ' PollTimer is off while the state changes; the outer loop turns it
                            ' back on.
                            PollTimer.Enabled = False
                            Sleep(10)
                            TapiCommNative.BACKUP = 70
                            Exit Do

                        End If

                        ' For packet types 72 and 78 here, KCommandData fills _commandData and
                        ' _byteCount; those bytes are joined into one string and reported through
                        ' HasError before cleanup.
                        If TapiCommNative._packetType = 72 Or TapiCommNative._packetType = 78 Then
                            TapiCommNative._byteCount = 0
                            KermitSerialPort.KCommandData()

                            TapiCommNative.FileTXinProgress = False
                            PollTimer.Enabled = False

                            For I = 1 To TapiCommNative._byteCount
                                KERR = KERR & Chr(TapiCommNative._commandData(I - 1))

                            Next

                            RaiseEvent HasError(KERR)
                            GoTo EndTransfer

                        End If

                        If TapiCommNative._packetType = 66 Then GoTo EndTransfer 'JMP Error state

                        ' A pending cancel ends the transfer only once TimeOutCount has reached 6;
                        ' before that the flag is cleared, polling resumes and the inner loop
                        ' restarts, which sends the 'R' packet again.
                        If _cancelRequested Then
                            If TapiCommNative.TimeOutCount = 6 Then GoTo EndTransfer
                            _cancelRequested = False
                            PollTimer.Enabled = True
                            Sleep(10)
                            Continue Do
                        End If

                        Sleep(10)
                        GoTo TRY82AGAIN

                    Case 70 'getting send file name, in buffer, getting length, pulling name and setting up
                        KermitSerialPort.ReceiveCheckedPacket()
                        If TapiCommNative.XferAborted Then GoTo EndTransfer

                        ' A file header first closes any handle left from before, ignoring
                        ' exceptions, then decodes the packet and parses the name into _fileName.
                        If TapiCommNative._packetType = 70 Then
                            PollTimer.Enabled = False
                            Try
                                PTR = New IntPtr(TapiCommNative._fileHandle)
                                CloseHandle(PTR)
                            Catch SendFileException As Exception
                            End Try

                            KermitSerialPort.DecodePacketData()
                            KermitSerialPort.ParseFileHeader()

                            ' SZBuffer keeps the bare name for events, messages and the ACK
                            ' payload, while _fileName becomes the full path under _folderPath.
                            TapiCommNative.SZBuffer = TapiCommNative._fileName
                            KKERR = TapiCommNative._fileName
                            TapiCommNative._fileName = TapiCommNative._folderPath & IO.Path.DirectorySeparatorChar & TapiCommNative._fileName

                            ' A name that resolves outside _folderPath, such as one with '..'
                            ' parts, is refused and handled like a failed open.
                            If IsFullPathInsideFolder(TapiCommNative._folderPath & IO.Path.DirectorySeparatorChar, TapiCommNative._fileName) Then
                                ' Creation disposition 2 is CREATE_ALWAYS, so an existing file is
                                ' overwritten; share mode 0 opens it exclusively, and -1 is
                                ' INVALID_HANDLE_VALUE.
                                TapiCommNative._fileHandle = CreateFile(TapiCommNative._fileName, GenericWrite, 0, 0, 2, 128, 0)
                            Else
                                TapiCommNative._fileHandle = -1
                            End If
                            If TapiCommNative._fileHandle = -1 Then
                                RaiseEvent HasError(Messages.GetText(4859) & TapiCommNative.SZBuffer)
                                GoTo EndTransfer
                            End If

                            RaiseEvent StartFile(TapiCommNative.SZBuffer)

                            'Make the Current File length
                            For I = 1 To Len(TapiCommNative.SZBuffer)
                                ' The file name is echoed in the ACK: its characters go into
                                ' _writeBuffer, and the result of EncodeOutput serves as the ACK
                                ' data length.
                                TapiCommNative._writeBuffer(I - 1) = Asc(Mid(TapiCommNative.SZBuffer, I, 1))
                            Next

                            TapiCommNative.CurFileLen = KermitSerialPort.EncodeOutput(Len(TapiCommNative.SZBuffer))

                            ' Input already buffered is discarded before the ACK, ahead of the
                            ' data packets that follow.
                            TapiCommNative.ClearInput()
                            KermitSerialPort.SendPacket(89, TapiCommNative._rxSequence, TapiCommNative.CurFileLen)
                            TapiCommNative.BACKUP = 68
                            Exit Do

                        ElseIf TapiCommNative._packetType = 69 Or TapiCommNative._packetType = 78 Then

                            ' Packet types 69 and 78 leave the state unchanged: the timeout count
                            ' is cleared and polling restarts while the same state waits again.
                            TapiCommNative.TimeOutCount = 0
                            TapiCommNative.TimeoutCount = 0
                            PollTimer.Enabled = True

                        Else
                            If TapiCommNative._packetType = 66 Then GoTo EndTransfer 'JMP Error

                            If _cancelRequested Then
                                If TapiCommNative.TimeOutCount = 6 Then GoTo EndTransfer
                                _cancelRequested = False
                                PollTimer.Enabled = True
                            End If

                        End If

                    Case 68 'Receive File
                        KermitSerialPort.ReceiveCheckedPacket()

                        If TapiCommNative.XferAborted Then GoTo EndTransfer

                        ' Each 68 ('D') packet is decoded and written by WriteEncodedData, then
                        ' acknowledged with an empty ACK; a failed write ends the transfer.
                        If TapiCommNative._packetType = 68 Then
                            PollTimer.Enabled = False
                            If Not KermitSerialPort.WriteEncodedData() Then
                                RaiseEvent HasError("Can't write file: " & TapiCommNative.SZBuffer)
                                GoTo EndTransfer
                            End If
                            KermitSerialPort.SendPacket(89, TapiCommNative._rxSequence, 0)
                            RaiseEvent OneBlockDone()
                            Exit Do

                        ElseIf TapiCommNative._packetType = 90 Or TapiCommNative._packetType = 66 Then

                            ' End of file (90, 'Z') or a Break (66) is acknowledged, the file
                            ' handle closed and FinishFile raised; state 90 then waits for another
                            ' header or the final Break.
                            PollTimer.Enabled = False
                            KermitSerialPort.SendPacket(89, TapiCommNative._rxSequence, 0)

                            Try
                                PTR = New IntPtr(TapiCommNative._fileHandle)
                                CloseHandle(PTR)

                            Catch SendFileException As Exception
                            End Try
                            RaiseEvent FinishFile(TapiCommNative.SZBuffer)
                            TapiCommNative.BACKUP = 90
                            Exit Do

                        ElseIf TapiCommNative._packetType = 65 Then
                            ' Attribute packets (65, 'A') are acknowledged, but their contents are
                            ' not used.
                            KermitSerialPort.SendPacket(89, TapiCommNative._rxSequence, 0)
                            Exit Do

                        ElseIf TapiCommNative._packetType = 69 Or TapiCommNative._packetType = 78 Then

                            TapiCommNative.TimeOutCount = 0
                            TapiCommNative.TimeoutCount = 0
                            PollTimer.Enabled = True

                        ElseIf TapiCommNative._packetType = 66 Then 'JMP Error
                            GoTo EndTransfer

                        ElseIf _cancelRequested Then
                            ' Same cancel rule as in state 82, except the state is not restarted.
                            If TapiCommNative.TimeOutCount = 6 Then GoTo EndTransfer
                            _cancelRequested = False
                            PollTimer.Enabled = True

                        End If

                    Case 90 'wait reply from operation after set up for transfer of file data

                        KermitSerialPort.ReceiveCheckedPacket()
                        If TapiCommNative.XferAborted Then GoTo EndTransfer

                        ' A new header after a finished file repeats the open sequence of state
                        ' 70, except that a failed open also sends a 66 packet before cleanup.
                        If TapiCommNative._packetType = 70 Then
                            PollTimer.Enabled = False
                            Try
                                PTR = New IntPtr(TapiCommNative._fileHandle)
                                Dim I21Ret As Boolean = CloseHandle(PTR)
                            Catch SendFileException As Exception
                            End Try
                            KermitSerialPort.DecodePacketData()
                            KermitSerialPort.ParseFileHeader()

                            TapiCommNative.SZBuffer = TapiCommNative._fileName
                            TapiCommNative._fileName = TapiCommNative._folderPath & IO.Path.DirectorySeparatorChar & TapiCommNative._fileName

                            If IsFullPathInsideFolder(TapiCommNative._folderPath & IO.Path.DirectorySeparatorChar, TapiCommNative._fileName) Then
                                TapiCommNative._fileHandle = CreateFile(TapiCommNative._fileName, GenericWrite, 0, 0, 2, 128, 0)
                            Else
                                TapiCommNative._fileHandle = -1
                            End If
                            If TapiCommNative._fileHandle = -1 Then
                                RaiseEvent HasError(Messages.GetText(4859) & TapiCommNative.SZBuffer)
                                KermitSerialPort.SendPacket(66, TapiCommNative.SequenceNumber, 0)
                                GoTo EndTransfer
                            End If

                            RaiseEvent StartFile(TapiCommNative.SZBuffer)

                            'Make the Current File length
                            For I = 1 To Len(TapiCommNative.SZBuffer)
                                TapiCommNative._writeBuffer(I - 1) = Asc(Mid(TapiCommNative.SZBuffer, I, 1))
                            Next

                            TapiCommNative.CurFileLen = KermitSerialPort.EncodeOutput(Len(TapiCommNative.SZBuffer))

                            TapiCommNative.ClearInput()
                            KermitSerialPort.SendPacket(89, TapiCommNative._rxSequence, TapiCommNative.CurFileLen)
                            TapiCommNative.BACKUP = 68
                            Exit Do

                        ElseIf TapiCommNative._packetType = 69 Or TapiCommNative._packetType = 78 Then
                            'Restart Receive List block
                            TapiCommNative.TimeOutCount = 0
                            TapiCommNative.TimeoutCount = 0
                            PollTimer.Enabled = True

                        ElseIf TapiCommNative._packetType = 66 Then 'JMP to End of MEGA

                            ' A Break here ends the session normally: it is acknowledged, input is
                            ' cleared after a 100 ms pause, and FinishTransfer is raised without
                            ' calling ResetTransfer, so neither a cancel nor AbortTransfer
                            ' follows.
                            KermitSerialPort.SendPacket(89, TapiCommNative._rxSequence, 0)
                            'This ends all Receive Processes

                            PollTimer.Enabled = False
                            Sleep(100)
                            TapiCommNative.ClearInput()

                            TapiCommNative.FileTXinProgress = False
                            RaiseEvent FinishTransfer()
                            Exit Sub

                        ElseIf _cancelRequested Then
                            If TapiCommNative.TimeOutCount = 6 Then GoTo EndTransfer
                            _cancelRequested = False
                            PollTimer.Enabled = True

                        End If

                    ' Any other state value leaves without cleanup.
                    Case Else
                        Exit Sub

                End Select
            Loop
        Loop

        Exit Sub

' Error, abort and cancel exits all arrive here.
EndTransfer:
        ResetTransfer()

    End Sub

    ''' <summary>
    ''' Resolves both paths with GetFullPath and requires the target to start with the root plus a
    ''' trailing separator, ignoring case, and to be longer than it. Example: folder "C:\in\" with
    ''' "C:\in\..\x.txt" resolves to "C:\x.txt" and returns False, while "C:\in\a.txt" returns True.
    ''' An empty folder means the current directory, and any exception returns False.
    ''' </summary>
    Private Shared Function IsFullPathInsideFolder(ByVal folder As String, ByVal fullName As String) As Boolean
        Try
            If String.IsNullOrEmpty(folder) Then folder = "."
            Dim root As String = System.IO.Path.GetFullPath(folder)
            If Not root.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then root &= System.IO.Path.DirectorySeparatorChar
            Dim target As String = System.IO.Path.GetFullPath(fullName)
            Return target.Length > root.Length AndAlso target.StartsWith(root, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Each call counts one timeout: the sixth and later calls raise error text 5030 and return
    ''' False, earlier calls raise 4981 and return True.
    ''' </summary>
    Private Function CheckRetryLimit() As Boolean
        TapiCommNative.TimeoutCount += 1
        If TapiCommNative.TimeoutCount >= 6 Then
            RaiseEvent HasError(Messages.GetText(5030))


            Return (False)
        End If

        RaiseEvent HasError(Messages.GetText(4981))
        Return (True)
    End Function

    ''' <summary>
    ''' Cleanup for every ending path: a cancel in the active protocol's own form is sent only when
    ''' XferAborted is set, while AbortTransfer is raised only when it is not.
    ''' </summary>
    Private Sub ResetTransfer()
        If TapiCommNative.XferAborted Then

            If _protocol = enumProtocol.pXModemChecksum Or _protocol = enumProtocol.pXModemCRC Or _protocol = enumProtocol.pXModem1K Or _protocol = enumProtocol.pYModem Or _protocol = enumProtocol.pYModemG Then
                FrameBuffer.SendCancel()
            Else
                If _protocol = enumProtocol.pZModem Then
                    DataPort.SendAbort()
                Else
                    If _protocol = enumProtocol.pKermit Then KermitSerialPort.SendCancelCommand()
                End If
            End If
        End If

        If Not (TapiCommNative.XferAborted) Then RaiseEvent AbortTransfer()

        TapiCommNative.FileTXinProgress = False
        PollTimer.Enabled = False
        ' The handle is closed even if no file was opened; exceptions from CloseHandle are
        ' ignored.
        Try
            Dim CommHand1A As New IntPtr(TapiCommNative._fileHandle)
            Dim I As Boolean = CloseHandle(CommHand1A)

        Catch closecommexception As Exception
        End Try

        ' The worker thread is aborted and its reference cleared.
        If _workerThread IsNot Nothing Then _workerThread.Abort()
        _workerThread = Nothing

    End Sub

End Class

End Namespace
