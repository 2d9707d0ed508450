Imports Xunit
Imports LorroRel

Public Class TapiTests

    ''' <summary>
    ''' Two stand-in modem lines, each on a pseudo-terminal pair.
    ''' </summary>
    Private Shared Function Lines(ByVal a As PtyPair, ByVal b As PtyPair) As GallaVio
        ' Line A uses COM3 and line B uses COM4. The pairs set those ports to their near ends, so
        ' A talks through pair a and B through pair b.
        Environment.SetEnvironmentVariable("GALLAVIO_LINES", "Modem A=COM3;Modem B=COM4")
        Dim gv As GallaVio = NewComponent()
        gv.InitTAPI()
        Return gv
    End Function

    <Fact>
    Public Sub ListsModemsDialsCarriesBytesAndHangsUp()
        Using a As New PtyPair("COM3"), b As New PtyPair("COM4")
            Dim gv As GallaVio = Lines(a, b)
            Dim status As New Concurrent.ConcurrentQueue(Of Short)
            Dim carrier As Boolean
            AddHandler gv.LineStatus, Sub(s) status.Enqueue(s)
            AddHandler gv.CDChanged, Sub() carrier = True
            ' Both lines are listed in the order given by the setting.
            Assert.Equal(2, gv.ModemCount)
            Assert.Equal("Modem B", gv.GetModemName(1))
            Assert.Equal("COM3", gv.GetModemPort(0))
            ' Indexes outside 0 to 1 return "" rather than raising an error.
            Assert.Equal("", gv.GetModemName(2))
            Assert.Equal("", gv.GetModemPort(-1))
            gv.ModemSelIndex = 0
            gv.PhoneNumber = "5551234"
            gv.MakeCall = True
            ' Dialing must connect, report status 2 and raise a carrier change.
            Assert.True(WaitFor(Function() gv.IsConnected And status.Contains(2) And carrier, 5000))
            Dim reader As Process = a.Capture(3, "got")
            gv.OutputStringData = "ATZ"
            Assert.True(reader.WaitForExit(5000))
            Assert.Equal("ATZ", IO.File.ReadAllText(IO.Path.Combine(a.Dir, "got")))
            a.Run("printf OK").WaitForExit()
            Assert.True(WaitFor(Function() gv.AvailDataCount = 2, 3000))
            Assert.Equal("OK", Text.Encoding.ASCII.GetString(gv.Read(2), 0, 2))
            gv.DropCall = True
            ' Dropping the call disconnects at once; status 3 follows.
            Assert.False(gv.IsConnected)
            Assert.True(WaitFor(Function() status.Contains(3), 3000))
        End Using
    End Sub

    <Fact>
    Public Sub WaitForCallAnswersAnIncomingCall()
        Using a As New PtyPair("COM3"), b As New PtyPair("COM4")
            Dim gv As GallaVio = Lines(a, b)
            Dim status As New Concurrent.ConcurrentQueue(Of Short)
            AddHandler gv.LineStatus, Sub(s) status.Enqueue(s)
            ' Index 1 is Modem B, whose port is on pair b.
            gv.ModemSelIndex = 1
            gv.WaitForCall = True
            Threading.Thread.Sleep(300)
            Assert.False(gv.IsConnected)
            ' Bytes arriving on the waiting line count as an incoming call. The call is answered,
            ' and the bytes remain available as input.
            b.Run("printf RING").WaitForExit()
            Assert.True(WaitFor(Function() gv.IsConnected And status.Contains(2), 5000))
            Assert.True(WaitFor(Function() gv.AvailDataCount = 4, 3000))
            Assert.Equal("RING", Text.Encoding.ASCII.GetString(gv.InputData, 0, 4))
            gv.DropCall = True
        End Using
    End Sub

    <Fact>
    Public Sub ASerialPortSeesTheRingOfACallOfferedOnItsLine()
        Using a As New PtyPair("COM3"), b As New PtyPair("COM4")
            Dim gv As GallaVio = Lines(a, b)
            Dim rings As Integer
            ' The flag is shared, so it is cleared so that the ring registers as a change.
            App.SerialTransfer.TapiCommNative.RingFlag = False
            AddHandler gv.RingChanged, Sub() rings += 1
            gv.Port = "COM3"
            gv.PortOpen = True
            ' Any byte reaching COM3 offers a call on line A, and the serial port open on that
            ' line must raise RingChanged once.
            a.Run("printf x").WaitForExit()
            Assert.True(WaitFor(Function() rings = 1, 3000))
        End Using
    End Sub

    <Fact>
    Public Sub MakeCallRefusesNoNumberABadIndexAndAnOpenConnection()
        Using a As New PtyPair("COM3"), b As New PtyPair("COM4")
            Dim gv As GallaVio = Lines(a, b)
            Dim errors As New List(Of String)
            AddHandler gv.HasError, Sub(m) errors.Add(m)
            gv.ModemSelIndex = 0
            gv.PhoneNumber = ""
            ' Three refusals follow: an empty number, index 2 beyond the two lines, and a call
            ' while the port is already open on COM3.
            gv.MakeCall = True
            gv.ModemSelIndex = 2
            gv.PhoneNumber = "1"
            gv.MakeCall = True
            gv.Port = "COM3"
            gv.PortOpen = True
            gv.ModemSelIndex = 0
            gv.MakeCall = True
            Assert.Equal(3, errors.Count)
            ' The refused call leaves the serial connection from PortOpen intact.
            Assert.True(gv.IsConnected)
        End Using
    End Sub

End Class
