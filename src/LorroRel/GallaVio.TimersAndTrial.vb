' Validates file-transfer settings, watches modem control lines and TAPI call state on timers,
' counts transfer timeouts, and enforces a trial period stamped in the registry. The poll handler
' reads shared TapiCommNative flags such as callDisconnected, NoDCD, replyError and lineWarning,
' reports one state per tick through LineStatus, and clears the flag it reported. The trial check
' reads a stored letter-encoded timestamp, writes one on first run, and compares it with the
' current stamp by decoding both back into dates. Problems reach the caller as HasError or
' HasWarning events paired with False results.
Imports System.IO.Ports
Imports System.Threading
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports App.SerialTransfer

Namespace LorroRel
Partial Public Class GallaVio
    Inherits Component

#Region "Link state change API"
#End Region

#Region "Event define"
#End Region

#Region "Common declare"
#End Region

#Region "Common Function"
    Private Function ValidateFileTransfer() As Boolean
        ' Any runtime error in the checks below jumps to ErrHandler, so the function returns False
        ' without raising an event.
        On Error GoTo ErrHandler
        Dim strFileName As String
        Dim i As Integer
        ValidateFileTransfer = True
        Dim filename As String
        If Len(Trim(TapiCommNative._folderPath)) = 0 Then
            ' The message for a missing folder depends on whether a download or some other action
            ' is pending.
            Select Case _pendingAction
                Case enumAction.aDownload
                    RaiseEvent HasError(Messages.GetText(5095))
                Case Else
                    RaiseEvent HasError(Messages.GetText(5158))
            End Select
            Return False
        End If

        ' Only the folder's existence is checked here; the individual files are checked later, and
        ' only for uploads.
        If Not System.IO.Directory.Exists(TapiCommNative._folderPath) Then
            ValidateFileTransfer = False
            RaiseEvent HasError(Messages.GetText(5217) & TapiCommNative._folderPath & Messages.GetText(5234))
            Return False
        End If

        ' Removing one trailing separator keeps the joined path from having a doubled separator,
        ' for example a folder ending in a separator plus "a.bin" yields a single separator before
        ' "a.bin".
        If TapiCommNative._folderPath.EndsWith(IO.Path.DirectorySeparatorChar) Then
            filename = TapiCommNative._folderPath.Substring(0, TapiCommNative._folderPath.Length - 1)
        Else
            filename = TapiCommNative._folderPath
        End If

        If _pendingAction = enumAction.aUpload Then
            ' Every file up to SendFileCount is checked and each missing or empty one raises its
            ' own HasError, so one call can report several files before returning False.
            For i = 0 To TapiCommNative.SendFileCount - 1
                strFileName = filename & IO.Path.DirectorySeparatorChar & TapiCommNative._fileNames(i)
                ' Dir returns an empty string when no file matches the path, which is treated as
                ' missing.
                If Dir(strFileName) = "" Then
                    ValidateFileTransfer = False
                    RaiseEvent HasError(Messages.GetText(5269) & strFileName & Messages.GetText(5234))
                Else
                    If FileLen(strFileName) = 0 Then
                        ValidateFileTransfer = False
                        RaiseEvent HasError(Messages.GetText(5269) & strFileName & Messages.GetText(5282))
                    End If
                End If
            Next
        End If

        ' XModem carries no file name in the protocol, so for these three variants a download
        ' needs DstFile to be set.
        If _protocol = enumProtocol.pXModemChecksum Or _protocol = enumProtocol.pXModemCRC Or _protocol = enumProtocol.pXModem1K Then
            If Len(Trim(TapiCommNative.DstFile)) = 0 And _pendingAction = enumAction.aDownload Then
                RaiseEvent HasError(Messages.GetText(5305))
                ValidateFileTransfer = False
            End If
        End If
        Return ValidateFileTransfer
ErrHandler:
        Return False
    End Function
#End Region

#Region "Com Port"
    Private Sub OnWarningTimerElapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles PollTimer.Elapsed
        ' The timer is disabled first so one timeout produces exactly one elapsed handling until
        ' something re-enables it.
        PollTimer.Enabled = False
        _cancelRequested = True
        TapiCommNative.TimeOutCount += 1
        ' The first five timeouts raise a warning with the running count; the sixth and every
        ' later one raise an error instead.
        If TapiCommNative.TimeOutCount < 6 Then
            RaiseEvent HasWarning(Messages.GetText(5439) & TapiCommNative.TimeOutCount & Messages.GetText(5512))
        Else
            RaiseEvent HasError(Messages.GetText(5523))
        End If
    End Sub
    Private Sub OnModemPollElapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles MiscTimer.Elapsed
        Dim LineState As Long
        Dim TotalBufCount As Long

        ' If reading the modem status fails, control skips to the line-status checks so call state
        ' is still reported on this tick.
        On Error GoTo CheckLineStatus
        ' Modem lines are read only while a port handle is open and the port is not being closed.
        If TapiCommNative._portHandle > 0 And Not TapiCommNative.CloseFlag Then
            GetCommModemStatus(TapiCommNative._portHandle, LineState)

            ' The bit reflects the current carrier-detect state; the event fires only on a
            ' transition, tracked by DcdFlag, so a steady line raises nothing.
            If (LineState And &H80) = &H80 Then 'CD Status changed
                If Not TapiCommNative.DcdFlag Then
                    TapiCommNative.DcdFlag = True
                    RaiseEvent CDChanged()
                End If
            Else
                If ((LineState And &H80) = 0) AndAlso TapiCommNative.DcdFlag Then
                    TapiCommNative.DcdFlag = False
                    RaiseEvent CDChanged()
                End If
            End If

            ' CTS, DSR and Ring below follow the same pattern as carrier detect, each with its own
            ' remembered flag.
            If (LineState And &H10) = &H10 Then 'CTS Status changed
                If Not TapiCommNative.CtsFlag Then
                    TapiCommNative.CtsFlag = True
                    RaiseEvent CTSChanged()
                End If
            Else
                If (LineState And &H10) = 0 Then
                    If TapiCommNative.CtsFlag Then
                        TapiCommNative.CtsFlag = False
                        RaiseEvent CTSChanged()
                    End If
                End If
            End If

            If (LineState And &H20) = &H20 Then 'DSR Status changed
                If Not TapiCommNative.m_NowDSR Then
                    TapiCommNative.m_NowDSR = True
                    RaiseEvent DSRChanged()
                End If
            Else
                If ((LineState And &H20) = 0) Then
                    If TapiCommNative.m_NowDSR Then
                        TapiCommNative.m_NowDSR = False
                        RaiseEvent DSRChanged()
                    End If
                End If
            End If

            If (LineState And &H40) = &H40 Then 'Ring Status changed
                If Not TapiCommNative.RingFlag Then
                    TapiCommNative.RingFlag = True
                    RaiseEvent RingChanged()
                End If
            Else
                If ((LineState And &H40) = 0) AndAlso TapiCommNative.RingFlag Then
                    TapiCommNative.RingFlag = False
                    RaiseEvent RingChanged()
                End If
            End If

            Sleep(10)
        End If
CheckLineStatus:

        ' This ElseIf chain reports at most one state per tick in priority order: reply error,
        ' line warning, new connection, no carrier, disconnect, then data threshold.
        If TapiCommNative.replyError And Not TapiCommNative.CallConnected Then
            RaiseEvent LineStatus(0)
            TapiCommNative.replyError = False
        ElseIf TapiCommNative.lineWarning And Not TapiCommNative.CloseFlag Then
            RaiseEvent LineStatus(1)
            TapiCommNative.lineWarning = False
        ElseIf TapiCommNative._portHandle > 0 And Not TapiCommNative.CallConnected Then
            TapiCommNative.isBusy = False
            TapiCommNative.isCancelled = False
            TapiCommNative.CallConnected = True
            RaiseEvent LineStatus(2)
        ElseIf TapiCommNative.NoDCD And Not TapiCommNative.CloseFlag Then
            RaiseEvent LineStatus(4)
            MiscTimer.Enabled = False
            TapiCommNative.NoDCD = False
            Return
        ElseIf TapiCommNative.callDisconnected Then
            ' The call is dropped only if it was marked connected, and CDChanged tells listeners
            ' the carrier is gone.
            If TapiCommNative.CallConnected Then
                TapiCommNative.isBusy = True
                TapiCommNative.isCancelled = False
                LineDrop(TapiCommNative._callHandle, vbNullString, 0)
                TapiCommNative.CallConnected = False
                RaiseEvent CDChanged()
            End If
            ' Each recognised DisconnectMode value maps to its own LineStatus code; any other
            ' value reports status 3.
            If TapiCommNative.DisconnectMode = 4096 Then
                RaiseEvent LineStatus(5)
            ElseIf TapiCommNative.DisconnectMode = 64 Then
                RaiseEvent LineStatus(6)
            ElseIf TapiCommNative.DisconnectMode = 32 Then
                RaiseEvent LineStatus(4)
            Else
                RaiseEvent LineStatus(3)
            End If
            TapiCommNative.NoCarrier = True
            MiscTimer.Enabled = False
            TapiCommNative.callDisconnected = False
            ' Resetting DisconnectMode to -1 and clearing callDisconnected prevents the same
            ' disconnect being reported twice.
            TapiCommNative.DisconnectMode = -1
            Return
        ElseIf Not TapiCommNative.CloseFlag And TapiCommNative._portHandle > 0 And _commThreshold > 0 Then
            TotalBufCount = TapiCommNative.GetAvailDataCount()
            'When Buffer is not empty yet and buffer has new data coming in Event
            If TotalBufCount >= _commThreshold And TotalBufCount > 0 And _commThreshold > 0 Then
                RaiseEvent OnComm(CInt(TotalBufCount))
            End If
        End If

    End Sub

#End Region
#Region "Common Registry control "
    ''' <summary>
    ''' The trial check. The first run stores the current stamp; later runs pass while the stored
    ''' stamp is within the trial period, and fail with HasError after it.
    ''' </summary>
    Private Function OpenComm() As Boolean
        Dim stamp As String = ReadRegistryValue()
        ' An empty stamp means the registry key or value is missing, which is treated as the first
        ' run; the key must be created before WriteRegistryValue can open it for writing.
        If stamp = "" Then
            CreateRegistryKey()
            WriteRegistryValue(GetEncodedTimestamp())
            Return True
        End If
        If IsWithinTrialPeriod(stamp, GetEncodedTimestamp()) Then Return True
        RaiseEvent HasError("Trial period expired")
        Return False
    End Function
    Private Function EncodeDigitsToLetters(ByVal StrDigits As String) As String
        Dim chars() As Char = StrDigits.ToCharArray()
        Dim length As Integer = StrDigits.Length
        Dim i As Integer
        Dim result As String = ""
        For i = 1 To length
            ' Each digit character maps to a letter by offset: '0' becomes 'A' and '9' becomes
            ' 'J', so "07" encodes to "AH".
            result &= Chr(65 + Convert.ToByte(chars(i - 1)) - 48)
        Next i
        Return result
    End Function
    Private Function IsWithinTrialPeriod(ByVal StrDate As String, ByVal CurDate As String) As Boolean
        Dim lngDate As DateTime
        Dim pDat As Date
        Dim i As Short
        Dim lng() As Short = New Short(6) {}
        Dim hng() As Short = New Short(6) {}
        ' Both stamps must hold at least 14 letters: a 4-letter year followed by five 2-letter
        ' fields for month, day, hour, minute and second.
        For i = 0 To 5
            If i = 0 Then
                lng(0) = DecodeLetterNumber(StrDate.Substring(0, 4))
                hng(0) = DecodeLetterNumber(CurDate.Substring(0, 4))
            Else
                lng(i) = DecodeLetterNumber(StrDate.Substring(4 + (i - 1) * 2, 2))
                hng(i) = DecodeLetterNumber(CurDate.Substring(4 + (i - 1) * 2, 2))
            End If
        Next i
        lngDate = New DateTime(lng(0), lng(1), lng(2), lng(3), lng(4), lng(5))
        pDat = New Date(hng(0), hng(1), hng(2), hng(3), hng(4), hng(5))
        ' Days counts whole days only, so the check passes through day 70 and fails once 71 full
        ' days have elapsed.
        If pDat.Subtract(lngDate).Days > 70 Then
            IsWithinTrialPeriod = False
        Else
            IsWithinTrialPeriod = True
        End If
    End Function
    Private Function DecodeLetterNumber(ByVal StrDate As String) As Short
        Dim tmpInt As Integer
        Dim Ref As Integer
        Dim i As Integer
        tmpInt = StrDate.Length
        Ref = 0
        For i = 1 To tmpInt
            ' Decoding reverses EncodeDigitsToLetters and builds a base-10 number, for example
            ' "BC" gives 1*10+2 = 12.
            Ref = 10 * Ref + (Asc(StrDate.Substring(i - 1, 1)) - 65)
        Next i
        DecodeLetterNumber = Ref
    End Function
    Private Function GetEncodedTimestamp() As String
        Dim Dat As String
        Dat = ""

        ' Each field after the year is zero-padded to two digits, giving a 14-digit string that
        ' IsWithinTrialPeriod can split at fixed positions.
        Dat &= System.DateTime.Now.Year
        If System.DateTime.Now.Month < 10 Then
            Dat &= "0" & System.DateTime.Now.Month
        Else
            Dat &= System.DateTime.Now.Month
        End If
        Select Case System.DateTime.Now.Day
            Case Is < 10
                Dat &= "0" & System.DateTime.Now.Day
            Case Else
                Dat &= System.DateTime.Now.Day
        End Select
        Select Case System.DateTime.Now.Hour
            Case Is < 10
                Dat &= "0" & System.DateTime.Now.Hour
            Case Else
                Dat &= System.DateTime.Now.Hour
        End Select
        Select Case System.DateTime.Now.Minute
            Case Is < 10
                Dat &= "0" & System.DateTime.Now.Minute
            Case Else
                Dat &= System.DateTime.Now.Minute
        End Select
        Select Case System.DateTime.Now.Second
            Case Is < 10
                Dat &= "0" & System.DateTime.Now.Second
            Case Else
                Dat &= System.DateTime.Now.Second
        End Select
        GetEncodedTimestamp = EncodeDigitsToLetters(Dat)
    End Function
    Private Sub CreateRegistryKey()
        ' The key is created under HKEY_CLASSES_ROOT and closed immediately; its name comes from
        ' Messages.
        _registryKey = Registry.ClassesRoot.CreateSubKey(Messages.GetText(5864))
        _registryKey.Close()
    End Sub
    Private Function ReadRegistryValue() As String
        On Error GoTo ErrHandler
        ' OpenSubKey returns Nothing when the key is absent, so GetValue then throws and the
        ' handler returns an empty string.
        _registryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(Messages.GetText(5864))
        ReadRegistryValue = CStr(_registryKey.GetValue(Messages.GetText(5903)))
        _registryKey.Close()
        Return ReadRegistryValue
ErrHandler:
        Return ""
    End Function
    Private Sub WriteRegistryValue(ByVal WriteDate As String)
        ' The key is opened writable; it must already exist, which OpenComm ensures on first run
        ' by calling CreateRegistryKey first.
        _registryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(Messages.GetText(5864), True)
        _registryKey.SetValue(Messages.GetText(5903), WriteDate)
        _registryKey.Close()
    End Sub
#End Region

#Region "Line error"
    Private Function GetLineError(ByVal LineError As Integer) As String
        ' Translation of the TAPI line error code is delegated entirely to TapiCommNative.
        Dim retStr As String = TapiCommNative.GetLineErrString(LineError)
        Return retStr
    End Function
#End Region
End Class
End Namespace
