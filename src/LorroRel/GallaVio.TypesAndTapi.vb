' Declares the native structures, option enums and event delegates used by the GallaVio component,
' and holds its TAPI line handling and a key check. OpenLines initializes TAPI with two fallbacks,
' then probes each device and, for those reporting media mode 16, fills four parallel collections
' and opens a line whose handle goes into TapiCommNative._lineHandle. The dialing and teardown
' methods then act on the handles shared through TapiCommNative and on _eventMask, so OpenLines
' must run first. ReleaseLines and HangUpAll zero _eventMask after LineShutdown, so a repeated
' call skips the shutdown. SetKey runs ValidateKey and records the result in _isDesignMode.
Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices
Imports App.SerialTransfer

Namespace LorroRel
Partial Public Class GallaVio
    Inherits System.ComponentModel.Component

    Private Structure CommTimeouts
        Dim readintervaltimeout As Integer
        Dim readtotaltimeoutmultiplier As Integer
        Dim readtotaltimeoutconstant As Integer
        Dim writetotaltimeoutmultiplier As Integer
        Dim writetotaltimeoutconstant As Integer
    End Structure

    ''' <summary>
    ''' Fields are declared in the order of the Win32 DCB structure, with the flag bits held in the
    ''' two Int16 fields flags and fdummy2. Any code that hands this to native code depends on that
    ''' order, so fields must not be reordered.
    ''' </summary>
    Private Structure DeviceControlBlock
        Dim dcblength As Int32
        Dim baudrate As Int32
        Dim flags As Int16
        Dim fdummy2 As Int16
        Dim wreserved As Int16
        Dim xonlim As Int16
        Dim xofflim As Int16
        Dim bytesize As Byte
        Dim parity As Byte
        Dim stopbits As Byte
        Dim xonchar As Byte
        Dim xoffchar As Byte
        Dim errorchar As Byte
        Dim eofchar As Byte
        Dim evtchar As Byte
        Dim wreserved2 As Int16
    End Structure

    ''' <summary>
    ''' Embeds a DeviceControlBlock by value in the middle of the layout, so a change to that
    ''' structure also shifts every field after dcbx.
    ''' </summary>
    Private Structure CommConfig
        Dim dwsize As Int32
        Dim wversion As Int16
        Dim wreserved As Int16
        Dim dcbx As DeviceControlBlock
        Dim dwprovidersubtype As Int32
        Dim dwprovideroffset As Int32
        Dim dwprovidersize As Int32
        Dim wcproviderdata As Int16
    End Structure

    ''' <summary>
    ''' fbitfields packs status bits into one Int32; cbinque and cboutque hold the input and output
    ''' queue byte counts.
    ''' </summary>
    Private Structure CommStatus
        Dim fbitfields As Int32
        Dim cbinque As Int32
        Dim cboutque As Int32
    End Structure

    ''' <summary>
    ''' Each member is a separate bit, so members combine with Or. For example, RxChar Or Ring gives
    ''' &amp;H101 and tests back with And.
    ''' </summary>
    <Flags()> _
    Private Enum CommEventMask
        RxChar = &H1&
        RXFlag = &H2&
        TxBufferEmpty = &H4&
        ClearToSend = &H8&
        DataSetReady = &H10&
        CarrierDetect = &H20&
        Break = &H40&
        StatusError = &H80&
        Ring = &H100&
    End Enum

    ''' <summary>
    ''' Pack:=1 with four Integers gives a 16-byte block. OpenLines reuses one instance, lec, for
    ''' every device, so afterwards it holds only the last device's values.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)> Private Structure ApiVersionInfo
        Dim dwExtensionID0 As Integer
        Dim dwExtensionID1 As Integer
        Dim dwExtensionID2 As Integer
        Dim dwExtensionID3 As Integer
    End Structure

    ''' <summary>
    ''' OpenLines sets OSVSize to 148, which is five 4-byte Integers plus the 128-byte array
    ''' declared by SizeConst.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)> Private Structure OsVersionInfo
        Public OSVSize As Integer
        Public dwVerMajor As Integer
        Public dwVerMinor As Integer
        Public dwBuildNumber As Integer
        Public PlatformID As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=128)> Public szCSDVersion() As Byte
        Sub Initialize()
            szCSDVersion = New Byte(128) {}
        End Sub
    End Structure

    Public Enum enumAction As Integer
        aUpload = 0
        aDownload = 1
    End Enum
    Public Enum enumProtocol As Integer
        pXModemChecksum = 0
        pXModemCRC = 1
        pXModem1K = 2
        pYModem = 3
        pYModemG = 4
        pZModem = 5
        pKermit = 6
    End Enum


    Public Enum enumParity As Integer
        pNone = 0
        pOdd = 1
        pEven = 2
        pMark = 3
        pSpace = 4
    End Enum

    Public Enum enumStopBit As Integer
        sb1Bit = 0
        sb1x5Bits = 1
        sb2Bits = 2
    End Enum

    Public Enum enumFlowControl As Integer
        fcNone = 0
        fcXonXoff = 1
        fcHardware = 2
        fcDTR = 3
        fcRTS = 4
        fcDTR_RTS = 5
    End Enum

    ''' <summary>
    ''' The values are list positions, not bit counts: db8Bits is 4 and db4Bits is 0. Code that
    ''' needs the real number of data bits must map them.
    ''' </summary>
    Public Enum enumDataBit As Integer
        db4Bits = 0
        db5Bits = 1
        db6Bits = 2
        db7Bits = 3
        db8Bits = 4
    End Enum

    Public Enum enumDTRControl As Integer
        dtrDisable = 0
        dtrEnable = 1
    End Enum

    Public Delegate Sub OnCommEventHandler(ByVal Count As Int32)
    Public Delegate Sub LineStatusEventHandler(ByVal StatusID As Short)
    Public Delegate Sub DoInitEventHandler()
    Public Delegate Sub StartFileEventHandler(ByVal FileName As String)
    Public Delegate Sub FinishFileEventHandler(ByVal FileName As String)
    Public Delegate Sub OneBlockDoneEventHandler()
    Public Delegate Sub AbortTransferEventHandler()
    Public Delegate Sub FinishTransferEventHandler()
    Public Delegate Sub KCommandDoneEventHandler(ByVal Success As Boolean, ByVal Length As Integer, ByVal Data() As Byte)
    Public Delegate Sub HasErrorEventHandler(ByVal ErrorMsg As String)
    Public Delegate Sub HasWarningEventHandler(ByVal WarningMsg As String)
    Public Delegate Sub CDChangedEventHandler()
    Public Delegate Sub DSRChangedEventHandler()
    Public Delegate Sub CTSChangedEventHandler()
    Public Delegate Sub RingChangedEventHandler()

    Private Function OpenLines() As Boolean
        Dim lc As TapiCommNative.LineInitializeExParams
        Dim lec As ApiVersionInfo
        Dim osvi As OsVersionInfo
        Dim vc As TapiCommNative.LineCallParams
        Dim lcl As TapiCommNative.VarString
        ' The callback delegate is created once and kept in a field, so the same delegate stays
        ' referenced for as long as the lines may call back into it.
        If _lineCallback Is Nothing Then
            _lineCallback = AddressOf TapiCommNative.LineCallbackProc
        End If
        ' _cursorPosition and _startOffset become the third and fourth arguments of
        ' LineNegotiateAPIVersion for every device. _startOffset is set again before that call.
        _cursorPosition = 65539
        _startOffset = 65540
        With lc
            .dwTotalSize = Len(lc)
            .dwOptions = 1
        End With
        _lineDevCaps.Initialize()
        ' The size given to TAPI is the marshalled size, vbByteBuffer included.
        _lineDevCaps.dwTotalSize = Marshal.SizeOf(_lineDevCaps)
        With vc
            .dwTotalSize = Len(vc)
            .dwMediaMode = 16
            .dwAddressID = 0
            .dwMinRate = 115200
            .dwMaxRate = 115200
            .dwAddressMode = 1
            .dwCallParamFlags = 2
        End With
        'Clear all queue
        _lineCollection = New Collection
        _deviceCollection = New Collection
        _callCollection = New Collection
        _eventCollection = New Collection
        TapiCommNative._callHandle = 0
        With osvi
            .Initialize()
            .OSVSize = 148
        End With
        Dim WinVer As Boolean = False
        Dim Ret As Integer = GetVersionEx(osvi)
        If Ret = 1 Then
            If osvi.PlatformID = 1 And osvi.dwVerMinor = 0 Then
                WinVer = True
            Else
                WinVer = False
            End If
        Else
            WinVer = False
        End If

        ' Three attempts are made in turn. If the first LineInitializeEx succeeds, _startOffset
        ' stays 196608. If only the second succeeds, it becomes 65540. If the code falls back to
        ' LineInitialize, it is put back to 196608. On failure of all three, the error code is
        ' kept in _endOffset and the function returns False.
        _startOffset = 196608
        Dim lresult As Integer = LineInitializeEx(_eventMask, 0, _lineCallback, Messages.GetText(5912), _retryLimit, _startOffset, lc)
        If lresult <> 0 Then
            lresult = LineInitializeEx(_eventMask, 0, _lineCallback, Messages.GetText(5912), _retryLimit, 65540, lc)
            _startOffset = 65540
            If lresult <> 0 Then
                lresult = LineInitialize(_eventMask, 0, _lineCallback, Messages.GetText(5912), _retryLimit)
                _startOffset = 196608
            End If
        End If
        If lresult <> 0 Then
            _endOffset = lresult
            Return False
        End If
        ' _retryLimit, as left after initialization, is used as the device count. With a count
        ' below 1 no device is probed, and the function returns its default of False.
        If _retryLimit >= 1 Then
            ReDim _portHandles(_retryLimit - 1)
            ReDim _apiVersionInfos(_retryLimit - 1)
            Dim dwDevice As Integer = 0
            While dwDevice <= _retryLimit - 1
                lresult = LineNegotiateAPIVersion(_eventMask, dwDevice, _cursorPosition, _startOffset, _portHandles(dwDevice), lec)
                If lresult = 0 Then
                    lresult = LineGetDevCaps(_eventMask, dwDevice, _portHandles(dwDevice), 0, _lineDevCaps)
                    If lresult = 0 Then
                        ' Only devices with bit 16 in dwMediaModes are recorded and opened. Others
                        ' add nothing to any collection, so collection positions do not match
                        ' device numbers.
                        If (_lineDevCaps.dwMediaModes And 16L) = 16L Then
                            ' The name offset minus 252 is used as the index into vbByteBuffer.
                            ' For example, an offset of 260 and a size of 5 read bytes 8 through
                            ' 12. Zero bytes are skipped, and each byte becomes one character
                            ' through Chr.
                            Dim dwLineNamePtr As Integer = _lineDevCaps.dwLineNameOffset - 252
                            Dim LineName As String = ""
                            Dim I As Integer
                            For I = 1 To _lineDevCaps.dwLineNameSize
                                If _lineDevCaps.vbByteBuffer(dwLineNamePtr + I - 1) <> 0 Then
                                    LineName = LineName & Chr(_lineDevCaps.vbByteBuffer(dwLineNamePtr + I - 1))
                                End If
                            Next
                            _lineCollection.Add(LineName)
                            ' Every opened line is written to TapiCommNative._lineHandle, so after
                            ' the loop it holds the handle of the last device opened; a device that
                            ' fails to open gets 0, not the handle of the one before.
                            lresult = LineOpen(_eventMask, dwDevice, TapiCommNative._lineHandle, _portHandles(dwDevice), 0, 0, 4, 16, vc)
                            If lresult <> 0 Then TapiCommNative._lineHandle = 0
                            ' lcl is prepared with total size 1048 and string format 4 before
                            ' LineGetID fills it for the line just opened, or for handle 0 if the
                            ' open failed.
                            lcl.Initialize()
                            lcl.dwTotalSize = 1048
                            lcl.dwStringFormat = 4
                            lresult = LineGetID(TapiCommNative._lineHandle, 0, 0, 1, lcl, Messages.GetText(5931))
                            ' lresult is reused here as the start index into StringBuffer, so the
                            ' LineGetID return code is discarded. The text is then read from that
                            ' index in the same way as the line name.
                            lresult = lcl.dwStringOffset - 24
                            Dim PhoneNumber As String = ""
                            For I = 1 To lcl.dwStringSize
                                If lcl.StringBuffer(lresult + I - 1) <> 0 Then
                                    PhoneNumber = PhoneNumber & Chr(lcl.StringBuffer(lresult + I - 1))
                                End If
                            Next
                            ' The four collections gain one entry each per recorded device. So the
                            ' same 1-based index gives that device's name, ID string, device
                            ' number and line handle. HangUpAll later closes every handle in
                            ' _eventCollection, including 0 entries.
                            _deviceCollection.Add(PhoneNumber)
                            _callCollection.Add(dwDevice)
                            _eventCollection.Add(TapiCommNative._lineHandle)
                        End If
                    End If
                End If
                dwDevice += 1
            End While
            ' Set once the loop ends, even when no device passed the media-mode check.
            TapiCommNative.linesOpened = True
            OpenLines = True
        End If
    End Function
    Private Function IsMediaModeSupported(Optional ByVal deviceId As Integer = 1, Optional ByVal mediaMode As Integer = 16) As Boolean
        Return True
    End Function
    Private Function DialNumber(Optional ByVal phoneNumber As String = "") As Boolean
        Dim vc As TapiCommNative.LineCallParams
        With vc
            .dwTotalSize = Len(vc)
            .dwMediaMode = 16
            .dwCallParamFlags = 2
            .dwAddressMode = 1
            .dwAddressID = 0
            .dwOrigAddressSize = 0
            .dwOrigAddressOffset = 0
            .DialParams.dwDialSpeed = 0
            .DialParams.dwDigitDuration = 0
            .DialParams.dwDialPause = 0
            .DialParams.dwWaitForDialtone = 0
        End With
        ' Errors raised from here on go to ErrorHandler. That handler raises HasError with message
        ' 5978 and returns False. Errors while building vc happen before it is armed.
        On Error GoTo ErrorHandler
        ' Without an open line the function exits at once and returns False.
        If TapiCommNative._lineHandle = 0 Then Exit Function
        TapiCommNative._callHandle = 0
        Dim lresult As Integer
        If phoneNumber = "" Then
            lresult = LineMakeCall(TapiCommNative._lineHandle, TapiCommNative._callHandle, Nothing, 0, vc)
        Else
            lresult = LineMakeCall(TapiCommNative._lineHandle, TapiCommNative._callHandle, phoneNumber, 0, vc)
        End If
        ' A positive result counts as success and is kept in _addressId. Zero or a negative result
        ' is kept in _endOffset, and the function returns False.
        If lresult > 0 Then
            _addressId = lresult
            DialNumber = True
            Exit Function
        End If
        _endOffset = lresult
        Exit Function
ErrorHandler:
        RaiseEvent HasError(Messages.GetText(5978))
        DialNumber = False
    End Function
    Private Function HangUpAll() As Boolean
        Dim I As Integer
        If TapiCommNative._portHandle > 0 Then
            ClosePort()
        End If
        ' The call is dropped only if no other drop is in progress. The loop then polls
        ' isCancelled every 500 ms, at most six times, so it waits about 3 seconds before
        ' continuing.
        If TapiCommNative._callHandle <> 0 Then
            If Not TapiCommNative.isBusy Then
                TapiCommNative.isBusy = True
                TapiCommNative.isCancelled = False
                Dim lresult As Integer = LineDrop(TapiCommNative._callHandle, Nothing, 0)
                I = 0
                While Not TapiCommNative.isCancelled And I < 6
                    Sleep(500)
                    I += 1
                End While
            End If
        End If
        ' Closes every line handle recorded by OpenLines, and only then clears the shared handle
        ' and shuts down.
        For I = 1 To _eventCollection.Count
            Dim lresult As Integer = LineClose(CInt(_eventCollection(I)))
        Next
        TapiCommNative._lineHandle = 0
        If _eventMask <> 0 Then
            Dim lresult As Integer = LineShutdown(_eventMask)
            _eventMask = 0
        End If
    End Function
    Private Function ResetModem() As Boolean
        Dim command As String = Messages.GetText(6013)
        ' The function returns True whenever a call handle existed on entry, whether or not it was
        ' positive. Byte 6 is sent first, with TxData(0, 1) taking one byte from _readBuffer(0).
        If TapiCommNative._callHandle <> 0 Then
            TapiCommNative._readBuffer(0) = 6
            TapiCommNative.TxData(0, 1)
            If TapiCommNative._callHandle > 0 Then
                TapiCommNative.isBusy = True
                TapiCommNative.isCancelled = False
                ' The drop comes before the deallocation, with a 200 ms pause between them. The
                ' handle is then zeroed so later calls see no call.
                LineDrop(TapiCommNative._callHandle, Nothing, 0)
                Sleep(200)
                Dim lresult As Integer = LineDeallocateCall(TapiCommNative._callHandle)
                TapiCommNative._callHandle = 0
            End If
            ResetModem = True
        End If
    End Function
    Private Function CloseCall() As Boolean
        ' The shared handle is zeroed whatever LineClose returns. True is returned only when
        ' LineClose returns 0.
        If 0 <> TapiCommNative._lineHandle Then
            Dim lresult As Integer = LineClose(TapiCommNative._lineHandle)
            TapiCommNative._lineHandle = 0
            If lresult = 0 Then
                CloseCall = True
            End If
        End If
    End Function
    Private Function IsReadyToDial(Optional ByVal ownerHandle As Integer = 0, Optional ByVal address As String = "") As Boolean
        Return True
    End Function
    Private Function ShowTranslateDialog(Optional ByVal ownerHandle As Integer = 0, Optional ByVal phoneNumber As String = "") As Boolean
        Dim lresult As Integer
        ' An empty number is passed as Nothing rather than as an empty string. A nonzero result is
        ' kept in _endOffset.
        If phoneNumber = "" Then
            lresult = LineTranslateDialog(_eventMask, TapiCommNative._lineDeviceId, _nextBlockIndex, ownerHandle, Nothing)
        Else
            lresult = LineTranslateDialog(_eventMask, TapiCommNative._lineDeviceId, _nextBlockIndex, ownerHandle, phoneNumber)
        End If
        If lresult = 0 Then
            ShowTranslateDialog = True
        Else
            _endOffset = lresult
        End If
    End Function
    ''' <summary>
    ''' Releases in order: the call first, then the line through CloseCall, then the TAPI session.
    ''' Each step runs only if its handle is nonzero and zeroes it afterwards, so calling this twice
    ''' is harmless.
    ''' </summary>
    Private Sub ReleaseLines()
        If TapiCommNative._callHandle <> 0 Then
            Dim lresult As Integer = LineDeallocateCall(TapiCommNative._callHandle)
            TapiCommNative._callHandle = 0
        End If
        If TapiCommNative._lineHandle <> 0 Then
            CloseCall()
        End If
        If _eventMask <> 0 Then
            Dim lresult As Integer = LineShutdown(_eventMask)
            _eventMask = 0
        End If
    End Sub
    Private Function ValidateKey(ByVal key As String) As Boolean
        Dim length As Integer
        Dim I As Integer
        Dim sum As Double
        Dim part As String
        ' A key must have 11 characters: six digits, a hyphen (code 45) at position 7, and four
        ' digits, with digits checked as codes 48 to 57.
        If Len(key) <> 11 Then
            Return False
        End If
        If Asc(Mid(key, 7, 1)) <> 45 Then
            Return False
        End If
        For I = 1 To 6
            If Asc(Mid(key, I, 1)) < 48 Or Asc(Mid(key, I, 1)) > 57 Then
                Return False
            End If
        Next
        For I = 8 To 11
            If Asc(Mid(key, I, 1)) < 48 Or Asc(Mid(key, I, 1)) > 57 Then
                Return False
            End If
        Next
        part = Mid(key, 1, 6)
        length = Len(part)
        sum = 0
        ' Builds a weighted sum of the first six digits, weights 1111, 2222, 3333, 444, 555 and
        ' 666, reduced modulo 10000. For example, a first digit of 9 adds 9999, and a second digit
        ' of 9 adds 9998, giving 19997 and then 9997.
        For I = 1 To length
            Select Case I
                Case 1
                    sum += ((Asc(Mid(part, I, 1)) - 48) * 1111) Mod 10000
                    sum = sum Mod 10000
                Case 2
                    sum += ((Asc(Mid(part, I, 1)) - 48) * 2222) Mod 10000
                    sum = sum Mod 10000
                Case 3
                    sum += ((Asc(Mid(part, I, 1)) - 48) * 3333) Mod 10000
                    sum = sum Mod 10000
                Case 4
                    sum += ((Asc(Mid(part, I, 1)) - 48) * 444) Mod 10000
                    sum = sum Mod 10000
                Case 5
                    sum += ((Asc(Mid(part, I, 1)) - 48) * 555) Mod 10000
                    sum = sum Mod 10000
                Case 6
                    sum += ((Asc(Mid(part, I, 1)) - 48) * 666) Mod 10000
            End Select
        Next
        ' Before this step the sum is below 20000, because it was under 10000 before the sixth
        ' term and that term is under 10000, so one Mod brings it into 0 to 9999.
        sum = sum Mod 10000
        part = Mid(key, 8, 4)
        length = Len(part)
        ' Subtracts the four-digit number in positions 8 to 11, so the key is valid only when
        ' those digits equal the weighted sum. For example, a sum of 9997 needs 9997 there.
        For I = 1 To length
            Select Case I
                Case 1
                    sum -= (Asc(Mid(part, I, 1)) - 48) * 1000
                Case 2
                    sum -= (Asc(Mid(part, I, 1)) - 48) * 100
                Case 3
                    sum -= (Asc(Mid(part, I, 1)) - 48) * 10
                Case 4
                    sum -= (Asc(Mid(part, I, 1)) - 48) * 1
            End Select
        Next
        If sum = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' _isDesignMode records the last outcome: True for a key that passes ValidateKey, and False
    ''' otherwise. A bad key therefore clears an earlier good one.
    ''' </summary>
    Public Function SetKey(ByVal Key As String) As Boolean
        If ValidateKey(Key) Then
            _isDesignMode = True
            Return True
        Else
            _isDesignMode = False
            Return False
        End If
    End Function

End Class

''' <summary>
''' Declared at namespace level, outside GallaVio, so other types in LorroRel can name it without
''' qualifying it by the class.
''' </summary>
Public Delegate Sub DG_LineCallbackProc( _
                     ByVal hDevice As Int32, _
                     ByVal dwMsg As Int32, _
                     ByVal dwCallbackInstance As Int32, _
                     ByVal dwParam1 As Int32, _
                     ByVal dwParam2 As Int32, _
                     ByVal dwParam3 As Int32)
End Namespace
