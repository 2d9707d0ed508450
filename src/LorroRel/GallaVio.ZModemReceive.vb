' Receives a ZModem-style file transfer over a serial data port and writes each incoming file into
' the configured folder, raising progress, finish and error events. ReceiveZModem first waits for
' the sender's opening state and answers it. It then repeats a cycle of header, data blocks and
' end handling, which it chooses by TapiCommNative.DownState after each DataPort read. Per-file
' state (name, handle, offsets, counters, abort flag) lives in TapiCommNative, while PollTimer,
' _cancelRequested and TimeOutCount together limit how long each wait lasts. IsInsideFolder is
' checked before any file is created, so a sender name that resolves outside the target folder is
' refused.
Option Explicit On
Imports System.Math
Imports System.Threading
Imports System.Runtime.InteropServices
Imports App.SerialTransfer

Namespace LorroRel
Partial Public Class GallaVio
    Inherits System.ComponentModel.Component

#Region "Declaration"


#End Region

#Region "Internal"

    ''' <summary>
    ''' Resolves name against the base folder, using the current directory when the base is empty.
    ''' It accepts the name only if the full path still begins with that folder plus one separator.
    ''' Example: base C:\in and name ..\x.txt resolve to C:\x.txt, which does not start with C:\in\,
    ''' so the result is False.
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal baseFolder As String, ByVal name As String) As Boolean
        Try
            Dim root As String = System.IO.Path.GetFullPath(If(String.IsNullOrEmpty(baseFolder), ".", baseFolder))
            ' Trimming and then adding exactly one separator keeps a sibling folder from matching.
            ' For base C:\in, the path C:\inbox\a does not start with C:\in\.
            root = root.TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
            Dim full As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(root, name))
            ' The prefix test ignores case.
            Return full.StartsWith(root, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            ' Any exception during path resolution counts as outside, so the caller refuses the
            ' file.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Receives files in two stages. First it waits for DownState 0 and answers it. Then it loops
    ''' once per file: DownState 4 carries the header, 10 the data blocks, and 8 the end of the
    ''' transfer. DownState 16 or a set XferAborted flag ends the transfer through ResetTransfer.
    ''' </summary>
    Private Sub ReceiveZModem()
        ' Counts the bytes of the current file passed to PutDataToWrite. It is reset at each
        ' header and sent back through BuildPacket in the replies.
        Dim filewrited As Integer
        ' An abort that is already set when the method starts ends it before any timer or event
        ' work.
        If TapiCommNative.XferAborted Then
            ResetTransfer()
            Return
        End If
        ' Resets the timeout bookkeeping before the timer is armed for the first wait.
        TapiCommNative.TimeOutCount = 0
        _cancelRequested = False
        PollTimer.Enabled = True
        Dim readCode As Integer
        Dim filesize As Integer
        Dim tryCode As Integer
        Dim locsizefixed As Integer
        Dim ioin As IntPtr
        ' DoInit is raised once, before any port read.
        RaiseEvent DoInit()
        ' First stage: polls every 10 ms until DownState reaches 0 or 16, the abort flag is set,
        ' or the timeout limit is hit.
        While True
            If TapiCommNative.XferAborted Then
                ResetTransfer()
                Return
            End If
            ' The return value is not checked here; only DownState decides the branch after each
            ' read.
            tryCode = DataPort.TryRead()
            If TapiCommNative.DownState = 0 Then
                PollTimer.Enabled = False
                ' SendBuffer(3) is set to 71 after BuildPacket fills the buffer, so that value is
                ' what TryWrite sends. The same reply is sent after each completed file further
                ' down.
                DataPort.BuildPacket(1024)
                TapiCommNative.SendBuffer(3) = 71
                TapiCommNative.WriteState = 1
                DataPort.TryWrite()
                Exit While
            End If
            If TapiCommNative.DownState = 16 Then
                ResetTransfer()
                Return
            End If
            If _cancelRequested Then
                ' A poll timer timeout with TimeOutCount at 6 gives up. Otherwise the flag is cleared
                ' and the timer rearmed to keep waiting.
                If TapiCommNative.TimeOutCount = 6 Then
                    ResetTransfer()
                    Return
                End If
                _cancelRequested = False
                PollTimer.Enabled = True
                Sleep(10)
                Continue While
            End If
            Sleep(10)
        End While
        ' Second stage: each pass of this outer loop resets TimeOutCount and _cancelRequested and
        ' rearms the timer before the next wait.
        While True
            TapiCommNative.TimeOutCount = 0
            _cancelRequested = False
            PollTimer.Enabled = True
            While True
                ' XferAborted is checked before every read, so an abort is noticed within one
                ' poll.
                If TapiCommNative.XferAborted Then
                    ResetTransfer()
                    Return
                End If
                tryCode = DataPort.TryRead()
                ' For TryRead results -1 and -2, only a pending timeout is handled. Any other
                ' result dispatches on DownState.
                If tryCode = -1 Or tryCode = -2 Then
                    If _cancelRequested Then
                        If TapiCommNative.TimeOutCount = 6 Then
                            ResetTransfer()
                            Return
                        Else
                            _cancelRequested = False
                            PollTimer.Enabled = True
                            Sleep(5)
                        End If
                    End If
                Else
                    Select Case TapiCommNative.DownState

                        ' Header state: the timer is stopped while the header is read and the file
                        ' is opened.
                        Case 4
                            TapiCommNative.TimeOutCount = 0
                            _cancelRequested = False
                            PollTimer.Enabled = False
                            If TapiCommNative.IsRecursive Then
                                readCode = DataPort.GetNextCharInt()
                            Else
                                readCode = DataPort.GetNextCharInt()
                            End If
                            ' Any read code other than 363 ends the method without ResetTransfer
                            ' or an event.
                            If readCode <> 363 Then
                                Return
                            End If
                            DataPort.ParseFileHeader()
                            ' XferFileName keeps the sender's name for events and the folder
                            ' check. FileName becomes the full local path.
                            TapiCommNative.XferFileName = TapiCommNative.FileName
                            ' Example: folder C:\in and sent name a.txt give FileName C:\in\a.txt.
                            TapiCommNative.FileName = TapiCommNative._folderPath & IO.Path.DirectorySeparatorChar & TapiCommNative.FileName
                            If IsInsideFolder(TapiCommNative._folderPath, TapiCommNative.XferFileName) Then
                                ' CreateFile is called with share mode 0, creation disposition 2
                                ' and attributes 128. A name that fails the folder check never
                                ' reaches it and is treated like a failed open.
                                TapiCommNative._fileHandle = CreateFile(TapiCommNative.FileName, GenericWrite, _
                                    0, 0, 2, 128, _
                                    0)
                            Else
                                TapiCommNative._fileHandle = -1
                            End If
                            If TapiCommNative._fileHandle = -1 Then
                                ' When the open fails, message 4859 plus the sender's name is
                                ' raised and a handle close is attempted with exceptions
                                ' swallowed. The transfer is then reset.
                                RaiseEvent HasError(Messages.GetText(4859) & TapiCommNative.XferFileName)
                                Try
                                    ioin = New IntPtr(TapiCommNative._fileHandle)
                                    CloseHandle(ioin)
                                Catch ex As Exception
                                End Try
                                ResetTransfer()
                                Return
                            Else
                                RaiseEvent StartFile(TapiCommNative.XferFileName)
                                ' Converts the size to 1024-byte blocks, rounded up. Example: 2500
                                ' bytes gives 2.44, which CInt makes 2; the remainder of 452 then
                                ' adds 1, for 3.
                                filesize = CInt(TapiCommNative.FileSize / 1024)
                                If (TapiCommNative.FileSize Mod 1024) <> 0 Then
                                    filesize += 1
                                End If
                                ' Acknowledges the header with WriteState 9 and offset 0. Leaving
                                ' the inner loop lets the outer loop rearm the timer for the data
                                ' state.
                                TapiCommNative.WriteState = 9
                                filewrited = 0
                                Dim temp As Object = DataPort.BuildPacket(filewrited)
                                DataPort.TryWrite()
                                _currentBlock = 0
                                Sleep(5)
                                Exit While
                            End If

                        ' Data state: reads subpackets until the file or frame ends. Codes 361,
                        ' 363 and 360 each store the subpacket first and differ only in what
                        ' follows.
                        Case 10
                            TapiCommNative.TimeOutCount = 0
                            _cancelRequested = False
                            PollTimer.Enabled = True
                            While True
                                If TapiCommNative.XferAborted Then
                                    ResetTransfer()
                                    Return
                                End If
                                If TapiCommNative.IsRecursive Then
                                    readCode = DataPort.GetNextCharInt()
                                Else
                                    readCode = DataPort.GetNextCharInt()
                                End If
                                If TapiCommNative.XferAborted Then
                                    ResetTransfer()
                                    Return
                                End If
                                ' After 361 the same data loop keeps reading.
                                If readCode = 361 Then
                                    PollTimer.Enabled = False
                                    ' WriteOffset must be set to the running offset before
                                    ' PutDataToWrite. Afterwards both counters move on by RxSubpacketLength
                                    ' bytes.
                                    TapiCommNative.WriteOffset = TapiCommNative.XferFileBytes
                                    ' A False result jumps to WriteFailed, skipping the counter
                                    ' updates for that subpacket.
                                    If Not DataPort.PutDataToWrite() Then GoTo WriteFailed
                                    filewrited = filewrited + TapiCommNative.RxSubpacketLength
                                    ' Example: after two 1024-byte subpackets, XferFileBytes is
                                    ' 2048, and that becomes WriteOffset for the third.
                                    TapiCommNative.XferFileBytes = TapiCommNative.XferFileBytes + TapiCommNative.RxSubpacketLength
                                    RaiseEvent OneBlockDone()
                                    TapiCommNative.TimeOutCount = 0
                                    PollTimer.Enabled = True
                                ElseIf readCode = 363 Then
                                    ' After 363, the method replies with WriteState 3 and the
                                    ' running byte count. It then returns to the outer loop to
                                    ' wait for the next state.
                                    PollTimer.Enabled = False
                                    TapiCommNative.WriteOffset = TapiCommNative.XferFileBytes
                                    If Not DataPort.PutDataToWrite() Then GoTo WriteFailed
                                    filewrited = filewrited + TapiCommNative.RxSubpacketLength
                                    TapiCommNative.XferFileBytes = TapiCommNative.XferFileBytes + TapiCommNative.RxSubpacketLength
                                    RaiseEvent OneBlockDone()
                                    TapiCommNative.WriteState = 3
                                    Dim temp As Object = DataPort.BuildPacket(filewrited)
                                    DataPort.TryWrite()
                                    Exit While
                                ElseIf readCode = 360 Then
                                    ' After 360, one more read follows. DownState 11 closes the
                                    ' file and sends the next-file reply; any other state stays in
                                    ' the data loop.
                                    PollTimer.Enabled = False
                                    TapiCommNative.WriteOffset = TapiCommNative.XferFileBytes
                                    If Not DataPort.PutDataToWrite() Then GoTo WriteFailed
                                    filewrited = filewrited + TapiCommNative.RxSubpacketLength
                                    TapiCommNative.XferFileBytes = TapiCommNative.XferFileBytes + TapiCommNative.RxSubpacketLength
                                    RaiseEvent OneBlockDone()
                                    readCode = DataPort.TryRead()
                                    If TapiCommNative.DownState = 11 Then
                                        ' The offset from the closing header is read, but the file
                                        ' is closed without comparing it.
                                        locsizefixed = DataPort.GetHeaderOffset()
                                        Try
                                            ioin = New IntPtr(TapiCommNative._fileHandle)
                                            CloseHandle(ioin)
                                        Catch ex As Exception
                                        End Try
                                        RaiseEvent FinishFile(TapiCommNative.XferFileName)
                                        ' Same reply as after the opening stage, so the next outer
                                        ' pass waits for another header or the end state.
                                        Dim temp As Object = DataPort.BuildPacket(1024)
                                        TapiCommNative.SendBuffer(3) = 71
                                        TapiCommNative.WriteState = 1
                                        DataPort.TryWrite()
                                        TapiCommNative.TimeOutCount = 0
                                        PollTimer.Enabled = True
                                        Exit While
                                    Else
                                        TapiCommNative.TimeOutCount = 0
                                        PollTimer.Enabled = True
                                    End If
                                Else
                                    If TapiCommNative.DownState = 16 Then
                                        ' XferAborted is cleared here before the reset, which the
                                        ' outer checks do not do.
                                        TapiCommNative.XferAborted = False
                                        ResetTransfer()
                                        Return
                                    End If
                                    If _cancelRequested Then
                                        If TapiCommNative.TimeOutCount = 6 Then
                                            ResetTransfer()
                                            Return
                                        Else
                                            _cancelRequested = False
                                            PollTimer.Enabled = True
                                        End If
                                    End If
                                End If
                            End While
                            ' Leaving the data loop also leaves the dispatch loop, so the outer
                            ' loop resets the timeout state before the next state.
                            Exit While

                        ' End state: the method replies with WriteState 8 and offset 0, then
                        ' requires the next two bytes to both equal 79. Anything else returns
                        ' without an event or a reset.
                        Case 8
                            TapiCommNative.TimeOutCount = 0
                            _cancelRequested = False
                            PollTimer.Enabled = False
                            Sleep(1)
                            TapiCommNative.WriteState = 8
                            Dim temp As Object = DataPort.BuildPacket(0)
                            DataPort.TryWrite()
                            tryCode = DataPort.GetNextByte()
                            If tryCode <> 79 Then
                                Return
                            Else
                                tryCode = DataPort.GetNextByte()
                                If tryCode <> 79 Then
                                    Return
                                Else
                                    PollTimer.Enabled = False
                                    TapiCommNative.FileTXinProgress = False
                                    ' _workerThread and FileTXinProgress are cleared before
                                    ' FinishTransfer is raised, so handlers already see the
                                    ' transfer as finished.
                                    _workerThread = Nothing

                                    RaiseEvent FinishTransfer()
                                    Return
                                End If
                            End If

                        ' For other states only abort and timeout are checked, so the dispatch
                        ' loop keeps reading.
                        Case Else
                            If TapiCommNative.DownState = 16 Then
                                TapiCommNative.XferAborted = False
                                ResetTransfer()
                                Return
                            End If
                            If _cancelRequested Then
                                If TapiCommNative.TimeOutCount = 6 Then
                                    ResetTransfer()
                                    Return
                                Else
                                    _cancelRequested = False
                                    PollTimer.Enabled = True
                                End If
                            End If
                    End Select
                End If
            End While
        End While
' Reached only from a failed write above.
WriteFailed:
        ' The error text here is a fixed English string rather than one from Messages.
        RaiseEvent HasError("Can't write file: " & TapiCommNative.XferFileName)
        ResetTransfer()
    End Sub

#End Region

#Region "Interface"

#End Region

End Class
End Namespace
