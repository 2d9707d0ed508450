Imports System.IO
Imports Xunit
Imports LorroRel
Imports App.SerialTransfer

Public Class KermitTests

    ''' <summary>
    ''' Runs Debian's C-Kermit in Dir on the far end of the pair with the given commands, under a shell
    ''' of its own: its logout hangs up its parent.
    ''' </summary>
    Private Shared Function Kermit(ByVal pair As PtyPair, ByVal commands As String) As Process
        ' Commands are joined by commas into one -C list. Carrier-watch is off because a
        ' pseudo-terminal has no carrier. Binary type and literal names let bytes and names arrive
        ' unchanged, and the packet log goes to "packets" in Dir.
        Dim script As String = "set line " & pair.Far & ", set carrier-watch off, set flow none, set file type binary, set file names literal, log packets packets, " & commands & ", exit"
        ' The script sits inside double quotes inside a single-quoted sh -c, so commands must
        ' contain no quotes. Standard input and output are redirected so C-Kermit stays off the
        ' test's console.
        Dim peer As Process = Process.Start(New ProcessStartInfo("sh", "-c 'kermit -Y -B -H -C """ & script & """; exit $?'") With {.UseShellExecute = False, .WorkingDirectory = pair.Dir, .RedirectStandardInput = True, .RedirectStandardOutput = True})
        ' It drops what arrives before it starts: wait for its packet log to open.
        WaitFor(Function() File.Exists(Path.Combine(pair.Dir, "packets")), 5000)
        ' The log file appears slightly before the line is ready, hence the extra pause.
        Threading.Thread.Sleep(200)
        Return peer
    End Function

    ''' <summary>
    ''' A component set for a Kermit transfer in folder, recording its transfer events.
    ''' </summary>
    Private Shared Function Transfer(ByVal pair As PtyPair, ByVal mode As GallaVio.enumAction, ByVal folder As String, ByVal events As List(Of String)) As GallaVio
        ' OpenComponent registers the component so the pair closes it on Dispose.
        Dim gv As GallaVio = OpenComponent(pair)
        AddHandler gv.DoInit, Sub() events.Add("init")
        AddHandler gv.StartFile, Sub(n) events.Add("start " & n)
        ' A run of blocks is recorded as a single "block", so expected lists do not depend on how
        ' many blocks a file takes.
        AddHandler gv.OneBlockDone, Sub() If events.Last() <> "block" Then events.Add("block")
        ' The entry records name, current name, size and bytes sent. Uploads expect "3000 3000",
        ' while downloads report size 0 with 3000 bytes.
        AddHandler gv.FinishFile, Sub(n) events.Add("finish " & n & " " & gv.XferCurrFileName & " " & gv.XferCurrFileSize & " " & gv.XferCurrBytes)
        AddHandler gv.FinishTransfer, Sub() events.Add("done")
        AddHandler gv.AbortTransfer, Sub() events.Add("abort")
        Directory.CreateDirectory(folder)
        gv.XferProtocol = GallaVio.enumProtocol.pKermit
        gv.XferMode = mode
        gv.XferWorkDir = folder
        ' Clears any file list left on the component, so only the files this test adds are sent.
        gv.XferClearAllFiles()
        Return gv
    End Function

    <Fact>
    Public Sub UploadReachesCKermitUnchanged()
        Using pair As New PtyPair()
            Dim events As New List(Of String)
            Dim gv As GallaVio = Transfer(pair, GallaVio.enumAction.aUpload, Path.Combine(pair.Dir, "out"), events)
            Dim data() As Byte = AllBytes(3000)
            File.WriteAllBytes(Path.Combine(pair.Dir, "out", "up.bin"), data)
            ' C-Kermit must be receiving before XferStart sends the first packet. In the download
            ' tests the order is reversed: the component waits first and the peer then sends.
            Dim peer As Process = Kermit(pair, "receive")
            gv.XferAddFile("up.bin")
            gv.XferStart = True
            ' Either end event stops the wait. On failure the message lists every event seen.
            Assert.True(WaitFor(Function() events.Contains("done") Or events.Contains("abort"), 20000), String.Join("|", events))
            Assert.True(peer.WaitForExit(5000))
            ' C-Kermit saves into its working directory, which is pair.Dir.
            Assert.Equal(data, File.ReadAllBytes(Path.Combine(pair.Dir, "up.bin")))
            Assert.Equal({"init", "start up.bin", "block", "finish up.bin up.bin 3000 3000", "done"}, events)
        End Using
    End Sub

    ''' <summary>
    ''' With block check 2 C-Kermit's long packets carry a running checksum over the whole header.
    ''' </summary>
    <Theory>
    <InlineData("3")>
    <InlineData("2")>
    Public Sub DownloadFromCKermitArrivesUnchanged(ByVal blockCheck As String)
        Using pair As New PtyPair()
            Dim events As New List(Of String)
            Dim gv As GallaVio = Transfer(pair, GallaVio.enumAction.aDownload, Path.Combine(pair.Dir, "in"), events)
            Dim data() As Byte = AllBytes(3000)
            ' The source goes in pair.Dir, where C-Kermit runs; the component saves into the "in"
            ' folder.
            File.WriteAllBytes(Path.Combine(pair.Dir, "down.bin"), data)
            gv.XferStart = True
            Dim peer As Process = Kermit(pair, "set block-check " & blockCheck & ", send down.bin")
            Assert.True(WaitFor(Function() events.Contains("done") Or events.Contains("abort"), 20000), String.Join("|", events))
            Assert.True(peer.WaitForExit(5000))
            Assert.Equal(data, File.ReadAllBytes(Path.Combine(pair.Dir, "in", "down.bin")))
            Assert.Equal({"init", "start down.bin", "block", "finish down.bin down.bin 0 3000", "done"}, events)
        End Using
    End Sub

    <Fact>
    Public Sub DownloadOntoAFullDiskIsAnError()
        Using pair As New PtyPair()
            Dim events As New List(Of String)
            Dim gv As GallaVio = Transfer(pair, GallaVio.enumAction.aDownload, Path.Combine(pair.Dir, "in"), events)
            AddHandler gv.HasError, Sub(m) events.Add(m)
            ' Writes to down.bin in the download folder now fail, as on a full disk.
            FullDisk(Path.Combine(pair.Dir, "in", "down.bin"))
            File.WriteAllBytes(Path.Combine(pair.Dir, "down.bin"), AllBytes(3000))
            gv.XferStart = True
            Dim peer As Process = Kermit(pair, "send down.bin")
            Assert.True(WaitFor(Function() events.Contains("done") Or events.Contains("abort"), 20000), String.Join("|", events))
            ' No block or finish events are expected: the failed write raises HasError with the
            ' file name, then the transfer aborts.
            Assert.Equal({"init", "start down.bin", "Can't write file: down.bin", "abort"}, events)
        End Using
    End Sub

    ''' <summary>
    ''' A packet as a sender on a line with type-1 checks writes it: SOH, length, sequence, type, data,
    ''' check and CR.
    ''' </summary>
    Private Shared Function Packet(ByVal seq As Integer, ByVal type As Char, ByVal data As String) As Byte()
        ' The length character is 32 plus the count of characters after it (sequence, type, data
        ' and a one-character check), hence 35 + data.Length.
        Dim body As String = Chr(35 + data.Length) & Chr(32 + seq) & type & data
        ' The check sums LEN, SEQ, TYPE and DATA, then folds the top two bits of the low byte back
        ' in. For Packet(3,"Z"c,"") the body is 35+35+90 = 160; 160 And 192 is 128, and 128\64 =
        ' 2. Then (162 And 63) = 34, and 32 + 34 = 66 gives "B".
        Dim sum As Integer = body.Sum(Function(c) AscW(c))
        Return Text.Encoding.ASCII.GetBytes(Chr(1) & body & Chr(32 + ((sum + (sum And 192) \ 64) And 63)) & vbCr)
    End Function

    ''' <summary>
    ''' The next packet that reaches the far end, from SOH to CR; Nothing after 5 s.
    ''' </summary>
    Private Shared Function NextPacket(ByVal far As Stream) As String
        Dim text As New Text.StringBuilder()
        Dim reading As Task = Task.Run(Sub()
                                           Dim b(0) As Byte
                                           Do While far.Read(b, 0, 1) = 1
                                               ' An SOH restarts the buffer, so stray bytes before
                                               ' a packet are dropped.
                                               If b(0) = 1 Then text.Clear()
                                               text.Append(ChrW(b(0)))
                                               ' The loop stops only at a CR that follows an SOH.
                                               ' text(0) always exists here because a byte was just
                                               ' appended.
                                               If b(0) = 13 And text(0) = ChrW(1) Then Exit Do
                                           Loop
                                       End Sub)
        Return If(reading.Wait(5000), text.ToString(), Nothing)
    End Function

    <Fact>
    Public Sub DownloadTakesNoPacketThatFailsItsCheck()
        Using pair As New PtyPair()
            Dim events As New List(Of String)
            Dim gv As GallaVio = Transfer(pair, GallaVio.enumAction.aDownload, Path.Combine(pair.Dir, "in"), events)
            gv.XferStart = True
            ' Type-1 checks, as the S packet asks; then noise turns one "l" of the data into "L".
            Dim noisy() As Byte = Packet(2, "D"c, "hello")
            noisy(6) = AscW("L")
            Using far As New FileStream(pair.Far, FileMode.Open, FileAccess.Write)
                ' The damaged D packet with sequence 2 is followed by an intact copy under the
                ' same number. The component's replies are never read here; the 500 ms gaps give
                ' it time to handle each packet.
                For Each p() As Byte In {Packet(0, "S"c, "~* @-#N1"), Packet(1, "F"c, "k.bin"), noisy, Packet(2, "D"c, "hello"), Packet(3, "Z"c, ""), Packet(4, "B"c, "")}
                    Threading.Thread.Sleep(500)
                    far.Write(p, 0, p.Length)
                    far.Flush()
                Next
            End Using
            Assert.True(WaitFor(Function() events.Contains("done"), 5000), String.Join("|", events))
            ' Exactly "hello" shows the damaged data was not written and the good copy was written
            ' once.
            Assert.Equal("hello", File.ReadAllText(Path.Combine(pair.Dir, "in", "k.bin")))
        End Using
    End Sub

    <Fact>
    Public Sub UploadSendsAPacketAgainWhenThePreviousOneIsAcknowledged()
        Using pair As New PtyPair()
            Dim events As New List(Of String)
            Dim gv As GallaVio = Transfer(pair, GallaVio.enumAction.aUpload, Path.Combine(pair.Dir, "out"), events)
            File.WriteAllBytes(Path.Combine(pair.Dir, "out", "up.bin"), AllBytes(300))
            ' Two streams on the far end, one reading and one writing. Their FileShare settings
            ' let both stay open together.
            Using fromFar As New FileStream(pair.Far, FileMode.Open, FileAccess.Read, FileShare.Write), toFar As New FileStream(pair.Far, FileMode.Open, FileAccess.Write, FileShare.Read)
                gv.XferAddFile("up.bin")
                gv.XferStart = True
                Dim data As String = Nothing
                ' S, F, then the first D is answered with the ACK of F.
                For Each reply() As Byte In {Packet(0, "Y"c, "~* @-#N1"), Packet(1, "Y"c, ""), Packet(1, "Y"c, "")}
                    data = NextPacket(fromFar)
                    toFar.Write(reply, 0, reply.Length)
                    toFar.Flush()
                Next
                ' Index 3 is the type character, after SOH, LEN and SEQ.
                Assert.Equal("D"c, data(3))
                ' An ACK for the previous packet must make the component send the same D again,
                ' byte for byte.
                Assert.Equal(data, NextPacket(fromFar))
                ' Stops the transfer so the component is not left waiting for replies when the
                ' pair closes.
                gv.XferStop = True
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub XferStopCancelsAnUploadAndCKermitSeesIt()
        Using pair As New PtyPair()
            Dim events As New List(Of String)
            Dim gv As GallaVio = Transfer(pair, GallaVio.enumAction.aUpload, Path.Combine(pair.Dir, "out"), events)
            ' The file is large enough that the transfer is still running when the first block
            ' completes.
            File.WriteAllBytes(Path.Combine(pair.Dir, "out", "big.bin"), AllBytes(200000))
            AddHandler gv.OneBlockDone, Sub() gv.XferStop = True
            Dim peer As Process = Kermit(pair, "receive")
            gv.XferAddFile("big.bin")
            gv.XferStart = True
            Assert.True(peer.WaitForExit(15000))
            ' C-Kermit exits with a non-zero code, and its packet log holds an E packet whose data
            ' reads "Cancelled".
            Assert.NotEqual(0, peer.ExitCode)
            Assert.Contains("ECancelled", File.ReadAllText(Path.Combine(pair.Dir, "packets")))
            ' The transfer flag is shared, so the test waits for it to clear before the next test
            ' can start.
            Assert.True(WaitFor(Function() Not TapiCommNative.FileTXinProgress, 5000))
            ' A stopped upload raises none of finish, done or abort.
            Assert.Equal({"init", "start big.bin", "block"}, events)
        End Using
    End Sub

    ''' <summary>
    ''' Runs one server command and returns its KCommandDone: the success flag and the reply as text.
    ''' </summary>
    Private Shared Function Command(ByVal gv As GallaVio, ByVal run As Action) As Tuple(Of Boolean, String)
        Dim result As Tuple(Of Boolean, String) = Nothing
        ' The reply text is the first n bytes of data, read as ASCII.
        Dim done As GallaVio.KCommandDoneEventHandler = Sub(ok, n, data) result = Tuple.Create(ok, Text.Encoding.ASCII.GetString(data, 0, n))
        AddHandler gv.KCommandDone, done
        run()
        ' If no reply comes within 15 s, result stays Nothing, and the callers' equality or
        ' property checks reject that.
        WaitFor(Function() result IsNot Nothing, 15000)
        ' Removing the handler keeps later commands from overwriting a result already returned.
        RemoveHandler gv.KCommandDone, done
        Return result
    End Function

    <Fact>
    Public Sub ServerCommandsAgainstCKermit()
        Using pair As New PtyPair()
            ' The flag lives in shared static state, so it is set to False here for this test,
            ' since tests run one after another in the same process.
            TapiCommNative.TAPI_ConnectionOpen = False
            Dim work As String = Path.Combine(pair.Dir, "sub")
            Directory.CreateDirectory(work)
            File.WriteAllText(Path.Combine(work, "a.txt"), "alpha")
            File.WriteAllText(Path.Combine(work, "b.txt"), "beta")
            ' The server requires this login, and "enable all" permits every command used below.
            Dim peer As Process = Kermit(pair, "set server login user secret, enable all, server")
            Dim gv As GallaVio = OpenComponent(pair)
            Assert.Equal(Tuple.Create(True, "Logged in"), Command(gv, Sub() gv.KLogin("user", "secret", "")))
            ' The reply to a change of directory is the new full path.
            Assert.Equal(Tuple.Create(True, work), Command(gv, Sub() gv.KCWD("sub", "")))
            Dim r As Tuple(Of Boolean, String) = Command(gv, Sub() gv.KListDirectory(""))
            ' " 5 " matches the size of a.txt, whose text "alpha" is five bytes.
            Assert.True(r.Item1 And r.Item2.Contains(" 5 ") And r.Item2.Contains("a.txt") And r.Item2.Contains("b.txt"), r.Item2)
            r = Command(gv, Sub() gv.KDiskUsage())
            Assert.True(r.Item1 And r.Item2.Contains("Available"), r.Item2)
            r = Command(gv, Sub() gv.KErase("a.txt"))
            Assert.True(r.Item1 And r.Item2.Contains("a.txt") And Not File.Exists(Path.Combine(work, "a.txt")), r.Item2)
            ' Rename and copy succeed with an empty reply text.
            Assert.Equal(Tuple.Create(True, ""), Command(gv, Sub() gv.KRename("b.txt", "c.txt")))
            Assert.Equal(Tuple.Create(True, ""), Command(gv, Sub() gv.KCopy("c.txt", "d.txt")))
            Assert.Equal({"c.txt", "d.txt"}, Directory.GetFiles(work).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
            Assert.Equal("beta", File.ReadAllText(Path.Combine(work, "d.txt")))
            ' Finish ends server mode, so C-Kermit goes on to its "exit" and the process ends.
            Assert.Equal(Tuple.Create(True, ""), Command(gv, Sub() gv.KFinish()))
            Assert.True(peer.WaitForExit(5000))
        End Using
    End Sub

    <Fact>
    Public Sub SecondCommandWhileOneRunsIsAnErrorAndLogoutEndsTheServer()
        Using pair As New PtyPair()
            TapiCommNative.TAPI_ConnectionOpen = False
            Dim peer As Process = Kermit(pair, "set server login user secret, enable all, server")
            Dim gv As GallaVio = OpenComponent(pair)
            Dim errors As New List(Of String)
            AddHandler gv.HasError, Sub(m) errors.Add(m)
            Assert.Equal(Tuple.Create(False, "Access denied."), Command(gv, Sub() gv.KLogin("user", "wrong", "")))
            Assert.True(Command(gv, Sub() gv.KLogin("user", "secret", "")).Item1)
            ' The second command, issued while the listing runs, only raises HasError. The result
            ' is the listing's reply, which names the "far" link in pair.Dir.
            Dim r As Tuple(Of Boolean, String) = Command(gv, Sub()
                                                                gv.KListDirectory("")
                                                                gv.KCWD("x", "")
                                                            End Sub)
            Assert.Equal({"#4267"}, errors)
            Assert.True(r.Item1 And r.Item2.Contains("far"), r.Item2)
            ' Logout ends the server; C-Kermit's hang-up falls on its own shell, so the test
            ' process is unaffected.
            Assert.Equal(Tuple.Create(True, ""), Command(gv, Sub() gv.KLogout()))
            Assert.True(peer.WaitForExit(5000))
        End Using
    End Sub

    <Fact>
    Public Sub EncodeOutputAndDecodePacketDataRoundTripEveryByte()
        ' Every byte value, then a run of 100 × 126 and a run of 5 × 200, checks run handling for
        ' a printable value and for a high-bit value.
        Dim data() As Byte = AllBytes(256).Concat(Enumerable.Repeat(CByte(126), 100)).Concat(Enumerable.Repeat(CByte(200), 5)).ToArray()
        Dim got As New List(Of Byte)
        ' _dataOffset is private and static, so reflection is used to set where DecodePacketData
        ' starts reading.
        Dim dataOffset As Reflection.FieldInfo = GetType(KermitSerialPort).GetField("_dataOffset", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        KermitSerialPort.SetDefaultParameters()
        Do While got.Count < data.Length
            ' One packet's worth: EncodeOutput takes what fits and counts it in _byteCount.
            TapiCommNative._byteCount = 0
            Array.Copy(data, got.Count, TapiCommNative._writeBuffer, 0, data.Length - got.Count)
            ' EncodeOutput encodes only what fits in one packet, returns the encoded length, and
            ' counts the input bytes it took in _byteCount; the loop continues from there.
            Dim n As Integer = KermitSerialPort.EncodeOutput(data.Length - got.Count)
            ' Every encoded byte must be printable, from 32 to 126.
            Assert.True(n > 0 And TapiCommNative._writeBuffer.Take(n).All(Function(b) b >= 32 And b < 127))
            ' As ReceivePacket leaves a short packet: its data at offset 4.
            Array.Copy(TapiCommNative._writeBuffer, 0, TapiCommNative._writeBuffer, 4, n)
            dataOffset.SetValue(Nothing, 4)
            TapiCommNative._decodedLength = n
            KermitSerialPort.DecodePacketData()
            ' Decoding must yield exactly as many bytes as the encoder consumed.
            Assert.Equal(TapiCommNative._byteCount, TapiCommNative._decodedLength)
            ' The decoded bytes are left in _writeBuffer from offset 4.
            got.AddRange(TapiCommNative._writeBuffer.Skip(4).Take(TapiCommNative._decodedLength))
        Loop
        Assert.Equal(data, got.ToArray())
    End Sub

    <Fact>
    Public Sub SetKeyRefusesMalformedKeys()
        Dim gv As New GallaVio()
        ' Each entry departs in one way from a six-digit, hyphen, four-digit shape: empty, too
        ' short, no hyphen, a wrong separator, letters in either part, or the hyphen misplaced.
        For Each key As String In {"", "123456", "1234567890123", "123456+1234", "12345a-1234", "123456-12b4", "abcdef-ghij", "-1234561234"}
            Assert.False(gv.SetKey(key), key)
        Next
    End Sub

End Class
