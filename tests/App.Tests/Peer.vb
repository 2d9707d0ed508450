Imports System.Diagnostics
Imports System.IO
Imports System.Threading
Imports LorroRel

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A socat pseudo-terminal pair: the component opens Near as the port named Port (through the
''' stand-in's GALLAVIO_ setting), and peer programs run on Far. Dir is a fresh folder.
''' </summary>
Public Class PtyPair
    Implements IDisposable

    Public ReadOnly Dir, Near, Far As String
    Private ReadOnly _socat As Process

    Public Sub New(Optional ByVal port As String = "COM1")
        Dir = Path.Combine(Path.GetTempPath(), "gv" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Dir)
        Near = Path.Combine(Dir, "near")
        Far = Path.Combine(Dir, "far")
        _socat = Process.Start(New ProcessStartInfo("socat", "pty,raw,echo=0,link=" & Near & " pty,raw,echo=0,link=" & Far) With {.UseShellExecute = False})
        Peer.WaitFor(Function() File.Exists(Near) AndAlso File.Exists(Far), 5000)
        Environment.SetEnvironmentVariable("GALLAVIO_" & port, Near)
    End Sub

    ''' <summary>
    ''' Runs a shell command in Dir with its input and output on the far end, which stays open a
    ''' second after the command ends (a pseudo-terminal closed at once can lose its last bytes).
    ''' </summary>
    Public Function Run(ByVal command As String) As Process
        Dim info As New ProcessStartInfo("sh", "-c ""exec <'" & Far & "' >'" & Far & "' 2>/dev/null; " & command & "; s=$?; sleep 1; exit $s""") With {.UseShellExecute = False, .WorkingDirectory = Dir}
        Return Process.Start(info)
    End Function

    ''' <summary>
    ''' Copies the next count bytes that reach the far end into the file name in Dir.
    ''' </summary>
    Public Function Capture(ByVal count As Integer, ByVal name As String) As Process
        Dim info As New ProcessStartInfo("sh", "-c ""exec head -c " & count & " <'" & Far & "' >'" & name & "'""") With {.UseShellExecute = False, .WorkingDirectory = Dir}
        Return Process.Start(info)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Peer.CloseComponents()
        If Not _socat.HasExited Then _socat.Kill()
        _socat.WaitForExit()
    End Sub
End Class

Public Module Peer

    Private ReadOnly Components As New List(Of GallaVio)

    ''' <summary>
    ''' A component that the next PtyPair to end closes: the port, the lines and the polling timer
    ''' share one state, and a component a failed test left open would take the next test's events.
    ''' </summary>
    Public Function NewComponent() As GallaVio
        Dim gv As New GallaVio()
        Components.Add(gv)
        Return gv
    End Function

    Public Sub CloseComponents()
        For Each gv As GallaVio In Components
            gv.PortOpen = False
            gv.CloseTAPI()
        Next
        Components.Clear()
    End Sub

    Public Function WaitFor(ByVal condition As Func(Of Boolean), ByVal milliseconds As Integer) As Boolean
        Dim until As DateTime = DateTime.Now.AddMilliseconds(milliseconds)
        Do Until condition()
            If DateTime.Now > until Then Return False
            Thread.Sleep(20)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Every byte value, twice over and then some, so that no block is full.
    ''' </summary>
    Public Function AllBytes(ByVal length As Integer) As Byte()
        Dim data(length - 1) As Byte
        For i As Integer = 0 To length - 1
            data(i) = CByte((i * 7 + i \ 256) Mod 256)
        Next
        Return data
    End Function

    ''' <summary>
    ''' Makes name a link to /dev/full, so that every write to it fails as on a full disk.
    ''' </summary>
    Public Sub FullDisk(ByVal name As String)
        Process.Start("ln", "-s /dev/full " & name).WaitForExit()
    End Sub

    ''' <summary>
    ''' A component with its port open on the near end of the pair.
    ''' </summary>
    Public Function OpenComponent(ByVal pair As PtyPair) As GallaVio
        Dim gv As GallaVio = NewComponent()
        gv.Port = "COM1"
        gv.PortOpen = True
        Return gv
    End Function

End Module
