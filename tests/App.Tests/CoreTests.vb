Imports Xunit
Imports App.SerialTransfer
Imports LorroRel
Imports Microsoft.Win32

Public Class CoreTests

    <Fact>
    Public Sub Crc16AndKermitCrcGiveTheirCheckValues()
        ' "123456789" is the usual CRC check input: CRC-16/XMODEM gives 0x31C3 over it and
        ' CRC-16/KERMIT gives 0x2189.
        Dim check() As Byte = System.Text.Encoding.ASCII.GetBytes("123456789")
        ' Both routines read the shared _readBuffer and leave their result in _crcValue rather
        ' than returning it, so the check string is copied there first.
        Array.Copy(check, TapiCommNative._readBuffer, 9)
        TapiCommNative.CRC16(0, 9, False)
        Assert.Equal(&H31C3, TapiCommNative._crcValue)
        TapiCommNative.KCRC16(0, 9, False)
        Assert.Equal(&H2189, TapiCommNative._crcValue)
    End Sub

    ''' <summary>
    ''' Stores (or with Nothing deletes) the trial stamp, a DateTime written as the component does:
    ''' yyyyMMddHHmmss with each digit as a letter. Returns the stamp stored before.
    ''' </summary>
    Private Shared Function SetStamp(ByVal moment As DateTime?) As DateTime?
        Using key As RegistryKey = Registry.ClassesRoot.CreateSubKey("#5864")
            ' A missing value reads back as "" through the default, which counts as no stamp.
            Dim old As String = CStr(key.GetValue("#5903", ""))
            If moment.HasValue Then
                ' Each character of the 14-digit text is shifted up 17 code points, so '0' (48)
                ' becomes 'A' (65) and '9' becomes 'J'.
                key.SetValue("#5903", String.Concat(moment.Value.ToString("yyyyMMddHHmmss").Select(Function(c) ChrW(AscW(c) + 17))))
            ElseIf old <> "" Then
                key.DeleteValue("#5903")
            End If
            If old = "" Then Return Nothing
            ' Undoes the shift of 17 and parses the digits back. A Nothing provider means the
            ' current culture.
            Return DateTime.ParseExact(String.Concat(old.Select(Function(c) ChrW(AscW(c) - 17))), "yyyyMMddHHmmss", Nothing)
        End Using
    End Function

    <Fact>
    Public Sub TheTrialCheckStoresAStampAndRefusesOnceItIsOld()
        ' A stamp 71 days old must be refused. The stamp returned here is the one that was stored
        ' before, kept for the Finally block.
        Dim stored As DateTime? = SetStamp(DateTime.Now.AddDays(-71))
        Try
            Using pair As New PtyPair()
                Dim gv As GallaVio = NewComponent()
                Dim errors As New List(Of String)
                AddHandler gv.HasError, Sub(m) errors.Add(m)
                gv.Port = "COM1"
                gv.PortOpen = True
                Assert.False(gv.Connected)
                Assert.Single(errors)
                ' At 69 days the open succeeds, so the limit lies between 69 and 71 days.
                SetStamp(DateTime.Now.AddDays(-69))
                gv.PortOpen = True
                Assert.True(gv.Connected)
                ' The port is closed first because opening an open port raises an error of its
                ' own.
                gv.PortOpen = False
                ' With no stamp stored, opening must write a fresh one. The next SetStamp reads it
                ' back, removes it, and it must fall within the last minute.
                SetStamp(Nothing)
                gv.PortOpen = True
                Assert.True(gv.Connected)
                Assert.InRange(SetStamp(Nothing).Value, DateTime.Now.AddMinutes(-1), DateTime.Now)
            End Using
        Finally
            ' Puts back whatever stamp the machine had before the test.
            If stored.HasValue Then SetStamp(stored)
        End Try
    End Sub

End Class
