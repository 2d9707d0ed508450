Imports System.IO
Imports Xunit
Imports LorroRel

Public Class SerialTests

    <Fact>
    Public Sub PortOpenAppliesSettingsAndClosingDisconnects()
        Using pair As New PtyPair()
            Dim gv As GallaVio = NewComponent()
            gv.Port = "COM1"
            ' Settings made before opening must reach the device when the port opens.
            gv.BaudRate = 19200
            gv.StopBits = GallaVio.enumStopBit.sb2Bits
            gv.PortOpen = True
            Assert.True(gv.Connected)
            Assert.True(gv.IsConnected)
            ' stty reads the near terminal's settings: "speed 19200" shows the baud rate and
            ' "cstopb" shows two stop bits.
            Dim stty As Process = Process.Start(New ProcessStartInfo("stty", "-a -F " & pair.Near) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim settings As String = stty.StandardOutput.ReadToEnd()
            Assert.Contains("speed 19200", settings)
            Assert.Contains("cstopb", settings)
            gv.PortOpen = False
            Assert.False(gv.Connected)
        End Using
    End Sub

    <Fact>
    Public Sub OutputDataAndOutputStringDataArriveUnchanged()
        Using pair As New PtyPair()
            Dim gv As GallaVio = OpenComponent(pair)
            Dim data() As Byte = AllBytes(256)
            ' 259 is the 256 data bytes plus "abc". The capture and the pause come first so head
            ' is already reading when the bytes arrive.
            Dim reader As Process = pair.Capture(259, "got")
            Threading.Thread.Sleep(300)
            gv.OutputData = data
            gv.OutputStringData = "abc"
            Assert.True(reader.WaitForExit(5000))
            Dim got() As Byte = File.ReadAllBytes(Path.Combine(pair.Dir, "got"))
            Assert.Equal(data, got.Take(256).ToArray())
            ' The string follows the binary data in the order written, as ASCII.
            Assert.Equal("abc", Text.Encoding.ASCII.GetString(got, 256, 3))
        End Using
    End Sub

    <Fact>
    Public Sub BytesFromThePeerComeBackThroughInputDataReadAndOnComm()
        Using pair As New PtyPair()
            Dim gv As GallaVio = OpenComponent(pair)
            Dim counts As New Concurrent.ConcurrentQueue(Of Integer)
            AddHandler gv.OnComm, Sub(n) counts.Enqueue(n)
            ' With a threshold of 4, OnComm must report a count of 4 once all of "WXYZ" is
            ' waiting.
            gv.RThreshold = 4
            pair.Run("printf 'WXYZ'").WaitForExit()
            Assert.True(WaitFor(Function() counts.Contains(4), 3000))
            Assert.Equal(4, gv.AvailDataCount)
            ' InputData takes all four waiting bytes, so the count starts again from the "Q" sent
            ' next.
            Dim got() As Byte = gv.InputData
            Assert.Equal("WXYZ", Text.Encoding.ASCII.GetString(got, 0, 4))
            pair.Run("printf 'Q'").WaitForExit()
            Assert.True(WaitFor(Function() gv.AvailDataCount = 1, 3000))
            ' Read(1) returns just the single byte waiting.
            Assert.Equal(CByte(AscW("Q"c)), gv.Read(1)(0))
        End Using
    End Sub

    <Fact>
    Public Sub ModemStatusGivesCtsAndDsrAndTheirEvents()
        Using pair As New PtyPair()
            Dim gv As GallaVio = NewComponent()
            Dim cts, dsr As Boolean
            ' The flags hold the last status seen, by any component before this one.
            App.SerialTransfer.TapiCommNative.CtsFlag = False
            App.SerialTransfer.TapiCommNative.m_NowDSR = False
            AddHandler gv.CTSChanged, Sub() cts = True
            AddHandler gv.DSRChanged, Sub() dsr = True
            gv.Port = "COM1"
            gv.PortOpen = True
            Assert.True(WaitFor(Function() cts And dsr, 3000))
            ' The pseudo-terminal reports both CTS and DSR as set once the port is open.
            Assert.NotEqual(0, gv.DSRStatus)
            Assert.NotEqual(0, gv.CTSStatus)
            Assert.True(gv.EscapeCommFunc(5))
        End Using
    End Sub

    <Fact>
    Public Sub OpeningTwiceIsAnErrorAndClosedPortSendsNothing()
        Using pair As New PtyPair()
            Dim gv As GallaVio = OpenComponent(pair)
            Dim errors As New List(Of String)
            AddHandler gv.HasError, Sub(m) errors.Add(m)
            ' A second open raises exactly one error and leaves the first connection in place.
            gv.PortOpen = True
            Assert.Single(errors)
            Assert.True(gv.Connected)
            gv.PortOpen = False
            ' Data written while the port is closed must be dropped; the far end later receives
            ' only the 9.
            gv.OutputData = New Byte() {1, 2, 3}
            gv.PortOpen = True
            gv.OutputData = New Byte() {9}
            Dim reader As Process = pair.Capture(1, "got")
            Assert.True(reader.WaitForExit(5000))
            Assert.Equal(New Byte() {9}, File.ReadAllBytes(Path.Combine(pair.Dir, "got")))
        End Using
    End Sub

End Class
