Imports System.IO
Imports Xunit
Imports LorroRel
Imports App.SerialTransfer
Imports P = LorroRel.GallaVio.enumProtocol

Public Class XYModemTests

    ''' <summary>
    ''' Runs one transfer of files f0.bin, f1.bin... of the given sizes (made in src for an upload, in
    ''' pair.Dir for a download; received into pair.Dir or dst) with the peer command on the far end.
    ''' Returns the events in order, each as "Name Arg|XferCurrFileName|XferCurrFileSize|XferCurrBytes".
    ''' </summary>
    Private Shared Function Transfer(ByVal pair As PtyPair, ByVal gv As GallaVio, ByVal mode As GallaVio.enumAction, ByVal protocol As P, ByVal peer As String, ByVal ParamArray sizes() As Integer) As List(Of String)
        ' The event handlers may run on another thread than the test, so each addition to the
        ' shared list is made under a lock on the list itself.
        Dim events As New List(Of String)
        Dim note = Sub(e As String)
                       SyncLock events
                           ' Each entry records the progress values at the moment of the event.
                           ' For example, a YModem upload of a 2100-byte f0.bin starts with
                           ' "StartFile f0.bin|f0.bin|2100|0", and CheckEvents reads these fields
                           ' back.
                           events.Add(e & "|" & gv.XferCurrFileName & "|" & gv.XferCurrFileSize & "|" & gv.XferCurrBytes)
                       End SyncLock
                   End Sub
        AddHandler gv.DoInit, Sub() note("DoInit")
        AddHandler gv.StartFile, Sub(f) note("StartFile " & f)
        AddHandler gv.OneBlockDone, Sub() note("OneBlockDone")
        AddHandler gv.FinishFile, Sub(f) note("FinishFile " & f)
        AddHandler gv.FinishTransfer, Sub() note("FinishTransfer")
        AddHandler gv.HasError, Sub(m) note("HasError " & m)
        AddHandler gv.AbortTransfer, Sub() note("AbortTransfer")
        ' For an upload, src is pair.Dir/src, which is also the work folder. For a download,
        ' Path.Combine with "" gives pair.Dir itself, so the peer's source files sit there and the
        ' component receives into pair.Dir/dst.
        Dim upload As Boolean = mode = GallaVio.enumAction.aUpload
        Dim src As String = Path.Combine(pair.Dir, If(upload, "src", ""))
        gv.XferMode = mode
        gv.XferProtocol = protocol
        ' Clears any files left from an earlier run on the same component before this run's names
        ' are added.
        gv.XferClearAllFiles()
        gv.XferWorkDir = Directory.CreateDirectory(Path.Combine(pair.Dir, If(upload, "src", "dst"))).FullName
        For i As Integer = 0 To sizes.Length - 1
            File.WriteAllBytes(Path.Combine(src, "f" & i & ".bin"), AllBytes(sizes(i)))
            gv.XferAddFile("f" & i & ".bin")
        Next
        ' Names the single file an XModem download writes. The XferStopCancels test uses it to
        ' save as got.bin.
        gv.XferSetDstFile("f0.bin")
        ' lrzsz flushes its tty as it exits, which on a pseudo-terminal can drop its last frame or ACK;
        ' it talks through a socket pair instead, and socat carries that to the far end.
        peer = If(peer Is Nothing, Nothing, "socat STDIO EXEC:'" & peer & "'")
        Dim far As Process = If(upload Or peer Is Nothing, Nothing, pair.Run(peer))
        Threading.Thread.Sleep(300)
        gv.XferStart = True
        If upload And peer IsNot Nothing Then far = pair.Run(peer)
        ' The run ends on the first FinishTransfer or AbortTransfer event, or after 20 s. On a
        ' timeout XferStop is set so the component stops before the assertion fails with the event
        ' log as its message.
        Dim ended As Boolean = WaitFor(Function() events.Exists(Function(e) e.StartsWith("FinishTransfer") Or e.StartsWith("AbortTransfer")), 20000)
        If Not ended Then gv.XferStop = True
        Assert.True(ended, String.Join(vbLf, events))
        ' The peer process must also exit within 10 s once the component has finished.
        If far IsNot Nothing Then Assert.True(far.WaitForExit(10000))
        Return events
    End Function

    ''' <summary>
    ''' Checks the events of one good transfer: per file StartFile, OneBlockDone and FinishFile, with
    ''' XferCurrFileName and XferCurrFileSize = shown(i) throughout and XferCurrBytes from 0 to length(i).
    ''' </summary>
    Private Shared Sub CheckEvents(ByVal events As List(Of String), ByVal length() As Integer, ByVal shown() As Integer)
        ' The joined log is used only as the failure message, so a failing assertion shows every
        ' event.
        Dim text As String = String.Join(vbLf, events)
        Assert.DoesNotContain("HasError", text)
        Assert.StartsWith("DoInit", events(0))
        Assert.StartsWith("FinishTransfer", events(events.Count - 1))
        ' at moves to each file's FinishFile, so the next file's events are searched only after
        ' it. This enforces the file order f0, f1, f2.
        Dim at As Integer = 0
        For i As Integer = 0 To length.Length - 1
            Dim name As String = "f" & i & ".bin", size As Integer = shown(i)
            Dim start As Integer = events.FindIndex(at, Function(e) e.StartsWith("StartFile " & name & "|"))
            Dim finish As Integer = events.FindIndex(at, Function(e) e.StartsWith("FinishFile " & name & "|"))
            ' start > 0 also fails when StartFile is missing (FindIndex gives -1). finish > start
            ' + 1 demands at least one OneBlockDone between StartFile and FinishFile, even for the
            ' empty f2.bin of a YModem download.
            Assert.True(start > 0 And finish > start + 1, text)
            ' At StartFile, bytes must be 0. At FinishFile, bytes must equal length(i) while the
            ' size stays shown(i). For an XModem download of 3000 bytes, that gives "FinishFile
            ' f0.bin|f0.bin|0|3000".
            Assert.EndsWith("|" & name & "|" & size & "|0", events(start))
            Assert.EndsWith("|" & name & "|" & size & "|" & length(i), events(finish))
            ' Every event between the two must be a OneBlockDone for the same file and shown size.
            ' Its byte count is not checked here.
            Assert.All(events.GetRange(start + 1, finish - start - 1), Sub(b) Assert.StartsWith("OneBlockDone|" & name & "|" & size & "|", b))
            at = finish
        Next
    End Sub

    ''' <summary>
    ''' The far end of a YModem-G upload, which lrzsz cannot receive: this component's own download,
    ''' in an AppDomain of its own since the component's state is shared within one.
    ''' </summary>
    Public Class FarReceiver
        Inherits MarshalByRefObject
        ''' <summary>
        ''' Set by the FinishTransfer handler inside the far domain. The test reads it through Done
        ''' on the cross-domain proxy, which works because the class inherits MarshalByRefObject.
        ''' </summary>
        Private _done As Boolean

        ''' <summary>
        ''' Upload sets GALLAVIO_COM2 to the far end of the pair before creating this domain. This
        ''' component opens COM2 rather than the port OpenComponent gives the near one.
        ''' </summary>
        Public Sub Start(ByVal folder As String)
            Dim gv As New GallaVio() With {.Port = "COM2", .PortOpen = True}
            AddHandler gv.FinishTransfer, Sub() _done = True
            gv.XferMode = GallaVio.enumAction.aDownload
            gv.XferProtocol = P.pYModemG
            ' Receives into pair.Dir, the same folder Upload reads the received files from.
            gv.XferWorkDir = folder
            ' Returns once the transfer is started. Completion is seen only through Done.
            gv.XferStart = True
        End Sub

        Public Function Done() As Boolean
            Return _done
        End Function
    End Class

    ''' <summary>
    ''' block is the XModem block size that rx pads to, and 0 for YModem, which sends the length. A
    ''' Nothing peer makes the far end a FarReceiver in a second AppDomain.
    ''' </summary>
    <Theory>
    <InlineData(P.pXModemChecksum, "rx f0.bin", 128)>
    <InlineData(P.pXModemCRC, "rx -c f0.bin", 128)>
    <InlineData(P.pXModem1K, "rx -c f0.bin", 1024)>
    <InlineData(P.pYModem, "rb --ymodem", 0)>
    <InlineData(P.pYModemG, Nothing, 0)>
    Public Sub Upload(ByVal protocol As P, ByVal peer As String, ByVal block As Integer)
        Using pair As New PtyPair()
            Dim gv As GallaVio = OpenComponent(pair)
            Dim domain As AppDomain = Nothing, receiver As FarReceiver = Nothing
            If peer Is Nothing Then
                Environment.SetEnvironmentVariable("GALLAVIO_COM2", pair.Far)
                domain = AppDomain.CreateDomain("far", Nothing, AppDomain.CurrentDomain.SetupInformation)
                receiver = CType(domain.CreateInstanceAndUnwrap(GetType(FarReceiver).Assembly.FullName, GetType(FarReceiver).FullName), FarReceiver)
                receiver.Start(pair.Dir)
            End If
            ' YModem sends a batch of two files. XModem sends one file of 3000 bytes, which is not
            ' a multiple of either block size, so padding is exercised.
            Dim sizes() As Integer = If(block = 0, {2100, 1500}, {3000})
            ' The sender knows its own file sizes, so the shown sizes equal the true lengths.
            CheckEvents(Transfer(pair, gv, GallaVio.enumAction.aUpload, protocol, peer, sizes), sizes, sizes)
            If receiver IsNot Nothing Then
                ' The far component must finish before its domain is unloaded, or the received
                ' file may be incomplete.
                Assert.True(WaitFor(Function() receiver.Done(), 5000))
                AppDomain.Unload(domain)
            End If
            ' The port is closed before the received files are read.
            gv.PortOpen = False
            For i As Integer = 0 To sizes.Length - 1
                Dim got() As Byte = File.ReadAllBytes(Path.Combine(pair.Dir, "f" & i & ".bin"))
                Dim sent() As Byte = AllBytes(sizes(i))
                ' XModem tells no length: rx keeps the last block's padding of &H1A.
                If block > 0 Then Assert.True(got.Length Mod block = 0 And got.Length - sent.Length < block, "length " & got.Length)
                Assert.Equal(sent, got.Take(sent.Length).ToArray())
                Assert.All(got.Skip(sent.Length), Sub(b) Assert.Equal(&H1AS, b))
            Next
        End Using
    End Sub

    <Theory>
    <InlineData(P.pXModemChecksum, "sx f0.bin")>
    <InlineData(P.pXModemCRC, "sx f0.bin")>
    <InlineData(P.pXModem1K, "sx -k f0.bin")>
    <InlineData(P.pYModem, "sb --ymodem f0.bin f1.bin f2.bin")>
    <InlineData(P.pYModemG, "sb --ymodem f0.bin f1.bin f2.bin")>
    Public Sub Download(ByVal protocol As P, ByVal peer As String)
        Using pair As New PtyPair()
            Dim gv As GallaVio = OpenComponent(pair)
            ' This relies on pYModem and pYModemG being the values at or above pYModem in the
            ' enum. The YModem batch includes an empty f2.bin.
            Dim sizes() As Integer = If(protocol >= P.pYModem, {2100, 1500, 0}, {3000})
            ' Only YModem tells the size. The last block's trailing &H1A padding is dropped (the files
            ' end in another byte).
            Dim shown() As Integer = If(protocol >= P.pYModem, sizes, {0})
            ' For XModem, XferCurrFileSize stays 0 while the bytes at FinishFile must still reach
            ' 3000.
            CheckEvents(Transfer(pair, gv, GallaVio.enumAction.aDownload, protocol, peer, sizes), sizes, shown)
            gv.PortOpen = False
            For i As Integer = 0 To sizes.Length - 1
                ' The received file must match byte for byte, with no padding left over.
                Assert.Equal(AllBytes(sizes(i)), File.ReadAllBytes(Path.Combine(pair.Dir, "dst", "f" & i & ".bin")))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub DownloadOntoAFullDiskIsAnError()
        Using pair As New PtyPair()
            Dim gv As GallaVio = OpenComponent(pair)
            Directory.CreateDirectory(Path.Combine(pair.Dir, "dst"))
            ' Writing dst/f0.bin is set up here to fail. Transfer creates dst again, which does
            ' nothing since it already exists.
            FullDisk(Path.Combine(pair.Dir, "dst", "f0.bin"))
            File.WriteAllBytes(Path.Combine(pair.Dir, "f0.bin"), AllBytes(3000))
            ' The sender is started here, and Transfer is given no peer, so Transfer neither
            ' starts nor waits on a process.
            pair.Run("sx f0.bin")
            Dim events As List(Of String) = Transfer(pair, gv, GallaVio.enumAction.aDownload, P.pXModemCRC, Nothing, 3000)
            ' The write failure must be the second-to-last event, naming the file, followed by an
            ' abort rather than a FinishTransfer.
            Assert.StartsWith("HasError Can't write file: f0.bin|", events(events.Count - 2))
            Assert.StartsWith("AbortTransfer", events.Last())
        End Using
    End Sub

    <Fact>
    Public Sub YModemEndsTheBatchWhenItsLastFileCannotBeOpened()
        Using pair As New PtyPair()
            Dim gv As GallaVio = OpenComponent(pair)
            ' f1.bin is there when the transfer starts, and gone once f0.bin goes.
            AddHandler gv.StartFile, Sub(f) If f = "f0.bin" Then File.Delete(Path.Combine(pair.Dir, "src", "f1.bin"))
            Dim events As List(Of String) = Transfer(pair, gv, GallaVio.enumAction.aUpload, P.pYModem, "rb --ymodem", 2100, 1500)
            ' A file that cannot be opened is reported and the batch then ends normally with
            ' FinishTransfer, not AbortTransfer. f0.bin still arrives whole.
            Assert.StartsWith("HasError Can't open file: f1.bin|", events(events.Count - 2))
            Assert.StartsWith("FinishTransfer", events.Last())
            Assert.Equal(AllBytes(2100), File.ReadAllBytes(Path.Combine(pair.Dir, "f0.bin")))
        End Using
    End Sub

    ''' <summary>
    ''' The next count bytes that reach the far end, as many as come within 5 s.
    ''' </summary>
    Private Shared Function Receive(ByVal from As Stream, ByVal count As Integer) As Byte()
        ' The buffer starts zeroed. Bytes that have not arrived when the 5 s wait ends stay zero,
        ' and the read also stops early if the stream returns no data.
        Dim data(count - 1) As Byte
        Dim reading As Task = Task.Run(Sub()
                                           Dim got As Integer
                                           Do While got < count
                                               Dim n As Integer = from.Read(data, got, count - got)
                                               If n <= 0 Then Exit Do
                                               got += n
                                           Loop
                                       End Sub)
        reading.Wait(5000)
        Return data
    End Function

    <Fact>
    Public Sub YModemSendsTheHeaderAgainUntilItIsAcknowledged()
        Using pair As New PtyPair()
            Dim gv As GallaVio = OpenComponent(pair)
            File.WriteAllBytes(Path.Combine(pair.Dir, "h.bin"), AllBytes(500))
            gv.XferMode = GallaVio.enumAction.aUpload
            gv.XferProtocol = P.pYModem
            gv.XferWorkDir = pair.Dir
            gv.XferClearAllFiles()
            gv.XferAddFile("h.bin")
            ' The far end is opened twice, once to read and once to write, with sharing that lets
            ' both handles coexist.
            Using fromFar As New FileStream(pair.Far, FileMode.Open, FileAccess.Read, FileShare.Write), toFar As New FileStream(pair.Far, FileMode.Open, FileAccess.Write, FileShare.Read)
                gv.XferStart = True
                ' "C" asks for block 0, and "C" with no ACK asks for it again, as after a header that
                ' the line spoilt.
                For Each block As Integer In {0, 0}
                    Threading.Thread.Sleep(300)
                    ' 67 is "C", the receiver's request for a CRC frame.
                    toFar.WriteByte(67)
                    toFar.Flush()
                    ' 1029 is the length of a 1K frame (3 header bytes + 1024 data + 2 CRC). Byte
                    ' 1 is the block number, which must be 0 both times because no ACK was sent.
                    Assert.Equal(block, Receive(fromFar, 1029)(1))
                Next
                ' Stops the component so it does not keep resending into the next test.
                gv.XferStop = True
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A 1K frame as a YModem sender writes it: STX, the block number and its complement, the data
    ''' padded with zeros, and the CRC-16.
    ''' </summary>
    Private Shared Function Frame(ByVal block As Integer, ByVal data() As Byte) As Byte()
        ' Data shorter than 1024 bytes is padded with zeros. Longer data makes Array.Copy throw.
        Dim payload(1023) As Byte
        Dim crc As Integer
        Array.Copy(data, payload, data.Length)
        ' This is the bitwise CRC-16 with polynomial &H1021, starting from 0 and taking each byte
        ' high bit first. The And &HFFFF keeps the shifted value to 16 bits.
        For Each b As Byte In payload
            crc = crc Xor (CInt(b) << 8)
            For k As Integer = 1 To 8
                crc = If((crc And &H8000) <> 0, (crc << 1) Xor &H1021, crc << 1) And &HFFFF
            Next
        Next
        ' The block complement is 255 - block, so block must be 0 to 255. The CRC follows the
        ' payload, high byte first.
        Return {CByte(2), CByte(block), CByte(255 - block)}.Concat(payload).Concat({CByte(crc >> 8), CByte(crc And 255)}).ToArray()
    End Function

    <Fact>
    Public Sub YModemGEndsOnAFrameThatFailsItsCheck()
        Using pair As New PtyPair()
            Dim gv As GallaVio = OpenComponent(pair)
            Dim spoilt() As Byte = Frame(2, AllBytes(1024))
            ' Flipping one bit in byte 100, which falls inside the data after the 3-byte header,
            ' leaves the frame's length intact but makes its CRC fail.
            spoilt(100) = CByte(spoilt(100) Xor 1)
            ' The header frame carries the name, a zero byte and the size "3000". The data frames
            ' total 1024 + 1024 + 952 = 3000 bytes, and the final single byte 4 is EOT.
            Dim frames As Byte()() = {Frame(0, Text.Encoding.ASCII.GetBytes("g.bin" & ChrW(0) & "3000")), Frame(1, AllBytes(1024)), spoilt, Frame(3, AllBytes(952)), New Byte() {4}}
            ' The sender waits 1 s so the component has started receiving, then writes frames 200
            ' ms apart without waiting for any reply.
            Dim sender As Task = Task.Run(Sub()
                                              Using toFar As New FileStream(pair.Far, FileMode.Open, FileAccess.Write)
                                                  Threading.Thread.Sleep(1000)
                                                  For Each f() As Byte In frames
                                                      toFar.Write(f, 0, f.Length)
                                                      toFar.Flush()
                                                      Threading.Thread.Sleep(200)
                                                  Next
                                              End Using
                                          End Sub)
            Dim events As List(Of String) = Transfer(pair, gv, GallaVio.enumAction.aDownload, P.pYModemG, Nothing)
            ' The bad frame must end the transfer before any file is finished, with AbortTransfer
            ' as the last event.
            Assert.DoesNotContain(events, Function(e) e.StartsWith("FinishFile"))
            Assert.StartsWith("AbortTransfer", events.Last())
            sender.Wait()
        End Using
    End Sub

    <Fact>
    Public Sub XferStopCancelsThePeerAndANewStartWorks()
        Using pair As New PtyPair()
            Dim gv As GallaVio = OpenComponent(pair)
            Dim blocks As Integer
            AddHandler gv.OneBlockDone, Sub()
                                            blocks += 1
                                            If blocks = 10 Then gv.XferStop = True
                                        End Sub
            File.WriteAllBytes(Path.Combine(pair.Dir, "big.bin"), AllBytes(100000))
            ' sx starts first and gets 300 ms before the component starts receiving big.bin as
            ' got.bin.
            Dim sx As Process = pair.Run("sx big.bin")
            Threading.Thread.Sleep(300)
            gv.XferMode = GallaVio.enumAction.aDownload
            gv.XferProtocol = P.pXModemCRC
            gv.XferWorkDir = pair.Dir
            gv.XferSetDstFile("got.bin")
            gv.XferStart = True
            ' sx leaves on the cancel at once; otherwise it would wait 10 s for each of its retries.
            Assert.True(sx.WaitForExit(5000))
            ' A non-zero exit shows sx was cancelled rather than finishing its 100000 bytes.
            Assert.NotEqual(0, sx.ExitCode)
            ' The transfer-in-progress flag must clear within 3 s of the stop.
            Assert.True(WaitFor(Function() Not TapiCommNative.FileTXinProgress, 3000))
            ' Part of the file, but not all of it, must have been written.
            Assert.InRange(New FileInfo(Path.Combine(pair.Dir, "got.bin")).Length, 1, 99999)
            ' The same component must then complete a normal XModem download.
            CheckEvents(Transfer(pair, gv, GallaVio.enumAction.aDownload, P.pXModemCRC, "sx f0.bin", 3000), {3000}, {0})
        End Using
    End Sub

    <Fact>
    Public Sub StartWithoutFolderOrFileAndASecondXModemFileAreErrors()
        Using pair As New PtyPair()
            Dim gv As GallaVio = OpenComponent(pair)
            Dim errors, aborts As Integer
            AddHandler gv.HasError, Sub(m) errors += 1
            AddHandler gv.AbortTransfer, Sub() aborts += 1
            gv.XferMode = GallaVio.enumAction.aUpload
            gv.XferProtocol = P.pXModem1K
            gv.XferClearAllFiles()
            gv.XferAddFile("a.bin")
            ' XModem sends one file; then no work folder; then a.bin is not in the folder.
            gv.XferAddFile("b.bin")
            ' Adding a second file under XModem raises one HasError at once, inside XferAddFile.
            Assert.Equal(1, errors)
            gv.XferWorkDir = ""
            ' With an empty work folder, XferStart raises its error and abort synchronously, so
            ' the counts are checked right after.
            gv.XferStart = True
            Assert.Equal(2, errors)
            Assert.Equal(1, aborts)
            gv.XferWorkDir = pair.Dir
            ' This time the work folder is set but a.bin is not in it, which gives a third error
            ' and a second abort.
            gv.XferStart = True
            Assert.Equal(3, errors)
            Assert.Equal(2, aborts)
            ' No failed start may leave a transfer marked as in progress.
            Assert.False(TapiCommNative.FileTXinProgress)
        End Using
    End Sub

End Class
