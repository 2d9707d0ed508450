Imports App.SerialTransfer

Namespace LorroRel
Partial Public Class GallaVio
    Inherits System.ComponentModel.Component

    ''' <summary>
    ''' Returns at once unless _isCancelled is set, and calls OpenComm only when _isBusy2 is false;
    ''' a failed open clears TAPI_ConnectionOpen without raising any event.
    ''' </summary>
    Private Sub RunCommandLoop()
        If (Not Me._isCancelled) Then Return
        If (Not Me._isBusy2) AndAlso (Not OpenComm()) Then
            TapiCommNative.TAPI_ConnectionOpen = False
            Return
        End If
        ' From here on a runtime error jumps to MyEH, so callers get a failed KCommandDone
        ' carrying message text 4900 as data instead of an exception.
        On Error GoTo MyEH
        TapiCommNative.XferAborted = False
        ' _sendBuffer is the data passed with a count of 0 when the link is not connected.
        Me._sendBuffer(0) = 0
        Dim i As Integer
        Dim d As Boolean
        If (Not TapiCommNative.IConnected) Then
            RaiseEvent HasError(Messages.GetText(3975))
            TapiCommNative.TAPI_ConnectionOpen = False
            RaiseEvent KCommandDone(False, 0, Me._sendBuffer)
            Return
        End If
        ' MyEH sits inside this block so an abort flag seen here and every later GoTo MyEH share
        ' one failure exit. Each message character becomes one byte, so a 12-character text gives
        ' _byteCount 12 and a 12-byte _commandData.
        If (TapiCommNative.XferAborted) Then
MyEH:
            Dim sL As String = Messages.GetText(4900)
            TapiCommNative._byteCount = sL.Length
            Dim l() As Char = sL.ToCharArray()
            TapiCommNative._commandData = New Byte(TapiCommNative._byteCount - 1) {}
            For i = 1 To TapiCommNative._byteCount
                TapiCommNative._commandData(i - 1) = Convert.ToByte(l(i - 1))
            Next
            TapiCommNative.TAPI_ConnectionOpen = False
            RaiseEvent KCommandDone(False, TapiCommNative._byteCount, TapiCommNative._commandData)
            Return
        End If
        ' Fresh exchange: no bytes collected, sequence 0, version-one settings, and a 5001-byte
        ' buffer (upper bound 5000) that each finish trims with ReDim Preserve to _byteCount.
        TapiCommNative._byteCount = 0
        TapiCommNative.SequenceNumber = 0
        KermitSerialPort.SetVersionOne()
        TapiCommNative._commandData = New Byte(5000) {}
        ' Each GoTo NEXTTRY re-enters the Select with whatever Mode was set just before, so
        ' setting Mode before the jump is what moves the exchange forward.
        TapiCommNative.Mode = 73
        Dim SendCommand As Boolean = False
NEXTTRY:
        If (TapiCommNative.XferAborted) Then GoTo MyEH
        ' Every state entry starts a fresh wait: timeout count and cancel flag cleared, PollTimer
        ' running.
        TapiCommNative.TimeOutCount = 0
        TapiCommNative.TimeOutCount = 0
        Me._cancelRequested = False
        Me.PollTimer.Enabled = True
        Select Case TapiCommNative.Mode
            Case 73
                ' The outer loop rebuilds default parameters and resends the type-73 packet at
                ' sequence 0 each time the inner wait gives up.
                Do
                    If (TapiCommNative.XferAborted) Then
                        Me.ResetTransfer()
                        TapiCommNative.TAPI_ConnectionOpen = False
                        Return
                    End If
                    TapiCommNative.SequenceNumber = 0
                    KermitSerialPort.SetDefaultParameters()
                    KermitSerialPort.WriteParametersToBuffer()
                    TapiCommNative.ClearInput()
                    KermitSerialPort.BufferCount = 0
                    KermitSerialPort.BufferPosition = 0
                    KermitSerialPort.SendPacket(73, TapiCommNative.SequenceNumber, 13)
                    Do
                        If (TapiCommNative.XferAborted) Then
                            Me.ResetTransfer()
                            TapiCommNative.TAPI_ConnectionOpen = False
                            Return
                        End If
                        Sleep(200)
                        KermitSerialPort.ReceivePacket()
                        If (TapiCommNative.XferAborted) Then GoTo MyEH
                        ' A type-89 reply supplies the agreed parameters, which are loaded,
                        ' normalized and written back before the sequence advances modulo
                        ' BlockSizeLimit (0 becomes 1) and the exchange moves to mode 71.
                        Select Case TapiCommNative._packetType
                            Case 89
                                TapiCommNative.TimeOutCount = 0
                                TapiCommNative.TimeOutCount = 0
                                Me.PollTimer.Enabled = False
                                KermitSerialPort.LoadParametersFromBuffer()
                                KermitSerialPort.NormalizeParameters()
                                KermitSerialPort.WriteParametersToBuffer()
                                KermitSerialPort.SetVersionOne()
                                TapiCommNative.SequenceNumber = (TapiCommNative.SequenceNumber + 1) Mod BlockSizeLimit
                                TapiCommNative.Mode = 71
                                Sleep(200)
                                SendCommand = False
                                GoTo NEXTTRY
                            ' Types 69 and 78 leave the inner loop so the outer loop resends the
                            ' packet; type 66 fails the exchange.
                            Case 69, 78
                                Me.PollTimer.Enabled = True
                                Exit Do
                            Case 66
                                GoTo MyEH
                        End Select
                        ' Without a recognized reply the cancel flag decides: at TimeOutCount 6
                        ' the exchange fails, otherwise the packet is resent.
                        If Me._cancelRequested Then
                            If TapiCommNative.TimeOutCount = 6 Then GoTo MyEH
                            Me._cancelRequested = False
                            Me.PollTimer.Enabled = True
                            Exit Do
                        End If
                        Sleep(100)
                    Loop
                Loop
            Case 71
                Do
                    If (TapiCommNative.XferAborted) Then GoTo MyEH
                    ' The first _commandBufferLength bytes of _receiveBuffer are copied to
                    ' _writeBuffer; EncodeOutput returns the encoded length that SendPacket sends
                    ' under _commandCode at sequence 0.
                    For i = 1 To Me._commandBufferLength
                        TapiCommNative._writeBuffer(i - 1) = Me._receiveBuffer(i - 1)
                    Next
                    TapiCommNative.EncodedLength = KermitSerialPort.EncodeOutput(Me._commandBufferLength)
                    TapiCommNative.ClearInput()
                    KermitSerialPort.BufferCount = 0
                    KermitSerialPort.BufferPosition = 0
                    KermitSerialPort.SendPacket(Me._commandCode, 0, TapiCommNative.EncodedLength)
                    Do
                        If (TapiCommNative.XferAborted) Then GoTo MyEH
                        Sleep(200)
                        ' The reply to a command is read with version-one settings.
                        KermitSerialPort.SetVersionOne()
                        ' d holds the receive result as a Boolean; together with a first command
                        ' byte of 85 it decides both the settings reset below and the two-byte
                        ' trim on a type-89 reply.
                        d = CBool(KermitSerialPort.ReceivePacket())
                        If Me._receiveBuffer(0) = 85 And Not d Then
                            KermitSerialPort.SetVersionOne()
                        End If
                        ' A type-83 reply carries new parameters: they are adopted, acknowledged
                        ' with type 89 under version-one settings, then RestoreVersion applies
                        ' them and mode 88 starts collecting data from zero.
                        If TapiCommNative._packetType = 83 Then
                            KermitSerialPort.LoadParametersFromBuffer()
                            KermitSerialPort.NormalizeParameters()
                            KermitSerialPort.WriteParametersToBuffer()
                            TapiCommNative.ClearInput()
                            KermitSerialPort.SetVersionOne()
                            KermitSerialPort.SendPacket(89, TapiCommNative._rxSequence, 13)
                            KermitSerialPort.RestoreVersion()
                            Me.PollTimer.Enabled = False
                            TapiCommNative.Mode = 88
                            KermitSerialPort.BufferCount = 0
                            KermitSerialPort.BufferPosition = 0
                            Sleep(100)
                            TapiCommNative._byteCount = 0
                            TapiCommNative._rxSequence = 0
                            TapiCommNative.PacketCount = 0
                            GoTo NEXTTRY
                        End If
                        ' A type-69 reply is collected via KCommandData, answered with type 66 and
                        ' reported as a failure carrying the collected bytes; a count of 0 yields
                        ' an empty array.
                        If TapiCommNative._packetType = 69 Then
                            TapiCommNative._byteCount = 0
                            KermitSerialPort.KCommandData()
                            KermitSerialPort.SendPacket(66, TapiCommNative._rxSequence, 0)
                            TapiCommNative.TAPI_ConnectionOpen = False
                            Me.PollTimer.Enabled = False
                            ReDim Preserve TapiCommNative._commandData(0 To TapiCommNative._byteCount - 1)
                            RaiseEvent KCommandDone(False, TapiCommNative._byteCount, TapiCommNative._commandData)
                            Return
                        End If
                        ' A type-89 reply carries the result directly. When the command's first
                        ' byte is 69, a further type-89 packet with sequence 1 is sent after
                        ' RestoreVersion.
                        If TapiCommNative._packetType = 89 Then
                            TapiCommNative.TimeOutCount = 0
                            TapiCommNative.TimeOutCount = 0
                            Me.PollTimer.Enabled = False
                            If Me._receiveBuffer(0) = 69 Then
                                KermitSerialPort.RestoreVersion()
                                KermitSerialPort.SendPacket(89, 1, 0)
                            End If
                            TapiCommNative._byteCount = 0
                            KermitSerialPort.KCommandData()
                            ' Example: 10 collected bytes with first command byte 85 and d False
                            ' are reported as 8.
                            If Me._receiveBuffer(0) = 85 And Not d Then
                                TapiCommNative._byteCount = TapiCommNative._byteCount - 2
                            End If
                            ReDim Preserve TapiCommNative._commandData(0 To TapiCommNative._byteCount - 1)
                            TapiCommNative.TAPI_ConnectionOpen = False
                            RaiseEvent KCommandDone(True, TapiCommNative._byteCount, TapiCommNative._commandData)
                            Return
                        End If
                    Loop Until Me._cancelRequested
                    If TapiCommNative.TimeOutCount = 6 Then GoTo MyEH
                    Me._cancelRequested = False
                    Me.PollTimer.Enabled = True
                Loop
            ' Mode 88 reads until a packet ends the exchange. Types 68, 88, 89, 65 and 90 are
            ' acknowledged with type 89 at the received sequence and re-enter this mode through
            ' NEXTTRY, which resets the timeout and cancel flags.
            Case 88
                Do
                    d = CBool(KermitSerialPort.ReceivePacket())
                    If (TapiCommNative.XferAborted) Then GoTo MyEH
                    Select Case TapiCommNative._packetType
                        ' Type 69 ends the exchange as a failure but still reports the bytes
                        ' gathered so far.
                        Case 69
                            KermitSerialPort.SendPacket(66, TapiCommNative._rxSequence, 0)
                            Me.PollTimer.Enabled = False
                            TapiCommNative.TAPI_ConnectionOpen = False
                            Me.PollTimer.Enabled = False
                            ReDim Preserve TapiCommNative._commandData(0 To TapiCommNative._byteCount - 1)
                            RaiseEvent KCommandDone(False, TapiCommNative._byteCount, TapiCommNative._commandData)
                            Return
                        ' Only type 68 adds to _commandData, through KCommandData, before it is
                        ' acknowledged.
                        Case 68
                            Me.PollTimer.Enabled = False
                            KermitSerialPort.KCommandData()
                            KermitSerialPort.SendPacket(89, TapiCommNative._rxSequence, 0)
                            Sleep(100)
                            GoTo NEXTTRY
                        Case 88
                            Me.PollTimer.Enabled = False
                            KermitSerialPort.SendPacket(89, TapiCommNative._rxSequence, 0)
                            Sleep(100)
                            GoTo NEXTTRY
                        Case 89
                            KermitSerialPort.SendPacket(89, TapiCommNative._rxSequence, 0)
                            Me.PollTimer.Enabled = False
                            GoTo NEXTTRY
                        Case 65
                            KermitSerialPort.SendPacket(89, TapiCommNative._rxSequence, 0)
                            GoTo NEXTTRY
                        Case 90
                            KermitSerialPort.SendPacket(89, TapiCommNative._rxSequence, 0)
                            Me.PollTimer.Enabled = False
                            Sleep(100)
                            GoTo NEXTTRY
                        ' Type 66 is acknowledged and ends the exchange as a success with all data
                        ' gathered in this mode.
                        Case 66
                            KermitSerialPort.SendPacket(89, TapiCommNative._rxSequence, 0)
                            Me.PollTimer.Enabled = False
                            TapiCommNative.TAPI_ConnectionOpen = False
                            ReDim Preserve TapiCommNative._commandData(0 To TapiCommNative._byteCount - 1)
                            RaiseEvent KCommandDone(True, TapiCommNative._byteCount, TapiCommNative._commandData)
                            Return
                    End Select
                    ' When nothing decisive arrived, the cancel flag triggers the timeout check;
                    ' either way the loop polls again after 10 ms.
                    If Me._cancelRequested Then
                        If TapiCommNative.TimeOutCount = 6 Then GoTo MyEH
                        Me._cancelRequested = False
                        Me.PollTimer.Enabled = True
                        Sleep(10)
                    Else
                        Sleep(10)
                    End If
                Loop
        End Select
    End Sub

End Class
End Namespace
