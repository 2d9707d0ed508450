Imports System.IO
Imports Xunit
Imports LorroRel

Public Class ZModemTests

    ''' <summary>
    ''' Records events in the order raised and returns the live list once XferStart is set. Callers
    ''' poll that list until "done" or "abort" appears.
    ''' </summary>
    Private Shared Function Start(ByVal gv As GallaVio, ByVal mode As GallaVio.enumAction, ByVal folder As String, ByVal ParamArray files() As String) As List(Of String)
        Dim events As New List(Of String)
        AddHandler gv.StartFile, Sub(name) events.Add("start " & name)
        ' Each finish entry also records the component's current name and byte count, e.g. "finish
        ' a.bin a.bin 700".
        AddHandler gv.FinishFile, Sub(name) events.Add("finish " & name & " " & gv.XferCurrFileName & " " & gv.XferCurrBytes)
        AddHandler gv.FinishTransfer, Sub() events.Add("done")
        AddHandler gv.AbortTransfer, Sub() events.Add("abort")
        gv.XferProtocol = GallaVio.enumProtocol.pZModem
        gv.XferMode = mode
        gv.XferWorkDir = folder
        ' A download adds no names; the files are named by the sender.
        gv.XferClearAllFiles()
        For Each name As String In files
            gv.XferAddFile(name)
        Next
        gv.XferStart = True
        Return events
    End Function

    <Fact>
    Public Sub UploadsTwoFilesToRz()
        Using pair As New PtyPair()
            Dim folder As String = Directory.CreateDirectory(Path.Combine(pair.Dir, "out")).FullName
            File.WriteAllBytes(Path.Combine(folder, "a.bin"), AllBytes(700))
            File.WriteAllBytes(Path.Combine(folder, "b.bin"), AllBytes(20000))
            Dim rz As Process = pair.Run("rz -y")
            Dim gv As GallaVio = OpenComponent(pair)
            Dim events As List(Of String) = Start(gv, GallaVio.enumAction.aUpload, folder, "a.bin", "b.bin")
            Assert.True(WaitFor(Function() events.Contains("done"), 20000), String.Join(",", events))
            ' The exact list rules out repeated, missing or extra events such as "abort".
            Assert.Equal({"start a.bin", "finish a.bin a.bin 700", "start b.bin", "finish b.bin b.bin 20000", "done"}, events)
            Assert.True(rz.WaitForExit(5000))
            Assert.Equal(AllBytes(700), File.ReadAllBytes(Path.Combine(pair.Dir, "a.bin")))
            Assert.Equal(AllBytes(20000), File.ReadAllBytes(Path.Combine(pair.Dir, "b.bin")))
        End Using
    End Sub

    <Fact>
    Public Sub DownloadsTwoFilesFromSz()
        Using pair As New PtyPair()
            Dim folder As String = Directory.CreateDirectory(Path.Combine(pair.Dir, "in")).FullName
            File.WriteAllBytes(Path.Combine(pair.Dir, "c.bin"), AllBytes(15000))
            File.WriteAllBytes(Path.Combine(pair.Dir, "d.bin"), AllBytes(1))
            Dim gv As GallaVio = OpenComponent(pair)
            Dim events As List(Of String) = Start(gv, GallaVio.enumAction.aDownload, folder)
            ' Through a socket pair: sz flushes its terminal as it ends, which on a pseudo-terminal can
            ' drop its closing "OO" before socat has passed it on.
            Dim sz As Process = pair.Run("socat STDIO EXEC:'sz c.bin d.bin'")
            Assert.True(WaitFor(Function() events.Contains("done"), 20000), String.Join(",", events))
            Assert.Equal({"start c.bin", "finish c.bin c.bin 15000", "start d.bin", "finish d.bin d.bin 1", "done"}, events)
            Assert.True(sz.WaitForExit(5000))
            ' Exit code 0 shows sz saw the transfer complete at its end.
            Assert.Equal(0, sz.ExitCode)
            Assert.Equal(AllBytes(15000), File.ReadAllBytes(Path.Combine(folder, "c.bin")))
            Assert.Equal(AllBytes(1), File.ReadAllBytes(Path.Combine(folder, "d.bin")))
        End Using
    End Sub

    <Fact>
    Public Sub DownloadOntoAFullDiskIsAnError()
        Using pair As New PtyPair()
            Dim folder As String = Directory.CreateDirectory(Path.Combine(pair.Dir, "in")).FullName
            File.WriteAllBytes(Path.Combine(pair.Dir, "c.bin"), AllBytes(15000))
            ' Writing in/c.bin is set up here to fail.
            FullDisk(Path.Combine(folder, "c.bin"))
            Dim gv As GallaVio = OpenComponent(pair)
            Dim errors As New List(Of String)
            AddHandler gv.HasError, Sub(m) errors.Add(m)
            Dim events As List(Of String) = Start(gv, GallaVio.enumAction.aDownload, folder)
            pair.Run("socat STDIO EXEC:'sz c.bin'")
            Assert.True(WaitFor(Function() events.Contains("done") Or events.Contains("abort"), 20000), String.Join(",", events))
            ' Only the start of c.bin and the abort may appear, with no finish or "done".
            Assert.Equal({"start c.bin", "abort"}, events)
            ' Exactly one error must be raised, naming the file that could not be written.
            Assert.Equal({"Can't write file: c.bin"}, errors)
        End Using
    End Sub

    <Fact>
    Public Sub XferStopCancelsTheTransferAtThePeer()
        Using pair As New PtyPair()
            ' 3000000 bytes is large enough that the transfer cannot finish before the stop lands.
            File.WriteAllBytes(Path.Combine(pair.Dir, "big.bin"), AllBytes(3000000))
            Dim rz As Process = pair.Run("rz -y")
            Dim gv As GallaVio = OpenComponent(pair)
            ' Stops the upload on its first completed block.
            AddHandler gv.OneBlockDone, Sub() gv.XferStop = True
            Dim events As List(Of String) = Start(gv, GallaVio.enumAction.aUpload, pair.Dir, "big.bin")
            Assert.True(rz.WaitForExit(10000))
            ' rz must leave with a non-zero code, showing the cancel reached the peer.
            Assert.NotEqual(0, rz.ExitCode)
            Assert.DoesNotContain("done", events)
            ' The component must also clear its transfer-in-progress flag within 5 s.
            Assert.True(WaitFor(Function() Not App.SerialTransfer.TapiCommNative.FileTXinProgress, 5000))
        End Using
    End Sub

End Class
