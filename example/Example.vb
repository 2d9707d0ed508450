Imports LorroRel

''' <summary>
''' Hosts GallaVio as a program would: opens a port (or dials a modem line), sends or receives
''' files with the protocol named on the command line, prints the component's events and ends.
''' </summary>
Module Example

    ''' <summary>
    ''' Done is set by the FinishTransfer or AbortTransfer handler, and Main blocks on it until one
    ''' of them fires; Failed is set only on abort and picks the exit code.
    ''' </summary>
    Private ReadOnly Done As New Threading.ManualResetEvent(False)
    Private Failed As Boolean

    Function Main(ByVal args() As String) As Integer
        ' Direction, protocol, link and folder are required, and files are optional; too few
        ' arguments exit with code 2.
        If args.Length < 4 Then
            Console.WriteLine("usage: Example upload|download xmodem|xmodem-crc|xmodem-1k|ymodem|ymodem-g|zmodem|kermit PORT|LINE:NUMBER FOLDER [FILE...]")
            Console.WriteLine("  upload sends the FILEs of FOLDER; download receives into FOLDER (XModem: as the one FILE)")
            Return 2
        End If
        Dim protocols() As String = {"xmodem", "xmodem-crc", "xmodem-1k", "ymodem", "ymodem-g", "zmodem", "kermit"}
        Dim gv As New GallaVio()
        AddHandler gv.StartFile, Sub(name) Console.WriteLine("StartFile " & name)
        AddHandler gv.OneBlockDone, Sub() Console.Write(".")
        AddHandler gv.FinishFile, Sub(name) Console.WriteLine(" FinishFile " & name & " (" & gv.XferCurrBytes & " bytes)")
        AddHandler gv.HasWarning, Sub(text) Console.WriteLine("HasWarning " & text)
        AddHandler gv.HasError, Sub(text) Console.WriteLine("HasError " & text)
        AddHandler gv.FinishTransfer, Sub()
                                          Console.WriteLine("FinishTransfer")
                                          Done.Set()
                                      End Sub
        AddHandler gv.AbortTransfer, Sub()
                                         Console.WriteLine("AbortTransfer")
                                         Failed = True
                                         Done.Set()
                                     End Sub

        ' A colon picks a modem call: the text before it is the modem index, the text after it is
        ' the number to dial, as in "2:100".
        If args(2).Contains(":") Then
            gv.InitTAPI()
            gv.ModemSelIndex = CShort(args(2).Split(":"c)(0))
            gv.PhoneNumber = args(2).Split(":"c)(1)
            gv.MakeCall = True
            ' Polls every 100 ms for up to 30 s; if the call has not connected by then, the
            ' IsConnected check below returns 1.
            Dim until As DateTime = DateTime.Now.AddSeconds(30)
            Do Until gv.IsConnected Or DateTime.Now > until
                Threading.Thread.Sleep(100)
            Loop
        Else
            gv.Port = args(2)
            gv.PortOpen = True
        End If
        If Not gv.IsConnected Then Return 1

        ' The protocol value is the name's index in protocols, so that array's order must match
        ' the enum; an unknown name gives -1.
        gv.XferProtocol = CType(Array.IndexOf(protocols, args(1).ToLower()), GallaVio.enumProtocol)
        ' Any first argument other than "download" means upload.
        gv.XferMode = If(args(0) = "download", GallaVio.enumAction.aDownload, GallaVio.enumAction.aUpload)
        gv.XferWorkDir = IO.Path.GetFullPath(args(3))
        gv.XferClearAllFiles()
        ' Extra arguments are added as files to send on upload, or passed to XferSetDstFile on
        ' download.
        For i As Integer = 4 To args.Length - 1
            If gv.XferMode = GallaVio.enumAction.aUpload Then gv.XferAddFile(args(i)) Else gv.XferSetDstFile(args(i))
        Next
        gv.XferStart = True
        ' Waits with no timeout.
        Done.WaitOne()
        ' Closes the link the way it was opened: hang up and close TAPI for a call, else close the
        ' port.
        If args(2).Contains(":") Then gv.DropCall = True : gv.CloseTAPI() Else gv.PortOpen = False
        Return If(Failed, 1, 0)
    End Function

End Module
