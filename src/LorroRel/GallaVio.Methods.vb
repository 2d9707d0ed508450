Imports System.Threading
Imports App.SerialTransfer

Namespace LorroRel
Partial Public Class GallaVio
    Inherits System.ComponentModel.Component

    Public Sub XferAddFile(ByVal FileName As String)
        'Add a file for sending
        If ((_protocol = enumProtocol.pXModemChecksum) Or (_protocol = enumProtocol.pXModemCRC) Or (_protocol = enumProtocol.pXModem1K)) And (TapiCommNative.SendFileCount >= 1) Then
            RaiseEvent HasError(Messages.GetText(4188))
            Return
        End If
        ' FileNames is indexed by SendFileCount, so a full array throws here before the count is
        ' raised.
        TapiCommNative._fileNames(TapiCommNative.SendFileCount) = FileName
        TapiCommNative.SendFileCount += 1
    End Sub
    Public Sub XferSetDstFile(ByVal FileName As String)
        'Tên file đích dùng cho việc nhận
        TapiCommNative.DstFile = FileName
    End Sub
    Public Function InitTAPI() As Boolean
        ' Lines are opened only on the first call. Later calls do nothing, and the result is
        ' always True.
        If Not (TapiCommNative.linesOpened) Then
            OpenLines()
            TapiCommNative.linesOpened = True
        End If
        InitTAPI = True
    End Function
    Public Function CloseTAPI() As Boolean

        ' The flag is cleared before HangUpAll, so a failure while hanging up still leaves the
        ' component marked as closed. CloseTAPI always returns True.
        If TapiCommNative.linesOpened Then
            TapiCommNative.linesOpened = False
            HangUpAll()
        End If
        CloseTAPI = True
    End Function
    '==========================================================================================================
    '==========================================================================================================
#Region "Component Designer generated code"

    ' Component overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Add code here to dispose your component, if required
        Try
            ' Called not only when user calls Control.Dispose()
            ' Could be also called by the finalizer, when the user didn't 
            ' call Dispose() unfortunately. 
            '  dispose all managed resources 
        Catch ex As Exception
            ' dispose could be called twice (now implicitly by the finalizer)
            ' but no harm is done. Unmanaged resources had been already cleaned.
        Finally

        End Try
        ' Only _components is released here. Lines opened by InitTAPI stay open unless CloseTAPI
        ' is called.
        If disposing Then
            '  the finalizer does not have to worry about disposing anything because of Conditional Finalization 
            If Not (_components Is Nothing) Then
                _components.Dispose()
            End If
        End If
        ' call base class
        MyBase.Dispose(disposing)

    End Sub
    ' Required by the Component Designer

    ''' <summary>
    ''' System.Timers.Timer intervals are in milliseconds. InitializeComponent sets PollTimer to
    ''' 5000 and MiscTimer to 30.
    ''' </summary>
    Friend WithEvents PollTimer As System.Timers.Timer
    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        ' 
        ' PollTimer
        ' 
        Me.PollTimer = New System.Timers.Timer
        Me.MiscTimer = New System.Timers.Timer
        CType(Me.PollTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.MiscTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        ' 
        Me.PollTimer.Interval = 5000
        ' 
        Me.MiscTimer.Interval = 30
        ' 
        CType(Me.PollTimer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.MiscTimer, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
#End Region

    '========================================================================
    Private Sub AppendToCommandBuffer(ByVal strData As String)
        ' Each field is written as one length byte (character count plus 32) followed by one byte
        ' per character. "ABC" becomes 35, 65, 66, 67. An empty string writes nothing at all, so
        ' every later field moves forward one slot. A string longer than 223 characters overflows
        ' the Byte and throws.
        Dim DataLen As Integer
        '( length of string data )
        DataLen = Len(strData)
        'IF we have a valid string,THEN add it
        If DataLen > 0 Then
            '( add string length +32 )
            _receiveBuffer(_commandBufferLength) = strData.Length + 32
            _commandBufferLength += 1
            '( add each character )
            For i = 1 To DataLen
                _receiveBuffer(_commandBufferLength) = Asc(Mid(strData, i, 1))
                _commandBufferLength += 1
            Next
        End If
    End Sub

    Public Sub KLogin(ByVal UserID As String, ByVal Password As String, ByVal Account As String)
        '(  make sure we aren't entering a duplicate command )
        If TapiCommNative.TAPI_ConnectionOpen Then
            RaiseEvent HasError(Messages.GetText(4267))
        Else
            '( set flag to indicate we are executing a command )
            TapiCommNative.TAPI_ConnectionOpen = True
            '( save command type and setup parameters )
            _commandCode = 71
            _expectsReply = False
            _commandBufferLength = 0
            '(setup the data to send )
            _receiveBuffer(_commandBufferLength) = 73
            _commandBufferLength += 1
            '( add all string data )
            If Len(UserID) > 0 Then
                AppendToCommandBuffer(UserID)
                AppendToCommandBuffer(Password)
                AppendToCommandBuffer(Account)
            End If
            '( Run another thread to do all the work )
            _sendThread = New Thread(AddressOf Me.RunCommandLoop)
            _sendThread.Start()
        End If
    End Sub
    Sub KCWD(ByVal Directory As String, ByVal Password As String)
        If TapiCommNative.TAPI_ConnectionOpen Then
            RaiseEvent HasError(Messages.GetText(4267))
        Else
            TapiCommNative.TAPI_ConnectionOpen = True
            _commandCode = 71
            _expectsReply = False
            _commandBufferLength = 0
            _receiveBuffer(_commandBufferLength) = 67
            _commandBufferLength += 1
            ' An empty Directory drops Password too. An empty Directory with a non-empty Password
            ' is sent as the bare command.
            If Len(Directory) > 0 Then
                AppendToCommandBuffer(Directory)
                AppendToCommandBuffer(Password)
            End If
            _sendThread = New Thread(AddressOf Me.RunCommandLoop)
            _sendThread.Start()
        End If
    End Sub
    Public Sub KLogout()
        '(  make sure we aren't entering a duplicate command )
        If TapiCommNative.TAPI_ConnectionOpen Then
            RaiseEvent HasError(Messages.GetText(4267))
        Else
            TapiCommNative.TAPI_ConnectionOpen = True
            _commandCode = 71
            _expectsReply = False
            _commandBufferLength = 0
            _receiveBuffer(_commandBufferLength) = 76
            _commandBufferLength += 1
            _sendThread = New Thread(AddressOf Me.RunCommandLoop)
            _sendThread.Start()
        End If
    End Sub
    Sub KFinish()
        '(  make sure we aren't entering a duplicate command )
        If TapiCommNative.TAPI_ConnectionOpen Then
            RaiseEvent HasError(Messages.GetText(4267))
        Else
            TapiCommNative.TAPI_ConnectionOpen = True
            _commandCode = 71
            _expectsReply = False
            _commandBufferLength = 0
            _receiveBuffer(_commandBufferLength) = 70
            _commandBufferLength += 1
            _sendThread = New Thread(AddressOf Me.RunCommandLoop)
            _sendThread.Start()
        End If
    End Sub
    Public Sub KListDirectory(ByVal Mask As String)
        If TapiCommNative.TAPI_ConnectionOpen Then
            RaiseEvent HasError(Messages.GetText(4267))
        Else
            TapiCommNative.TAPI_ConnectionOpen = True
            _commandCode = 71
            ' Only directory listing and disk usage set _expectsReply to True. All other commands
            ' set it to False.
            _expectsReply = True
            _commandBufferLength = 0
            _receiveBuffer(_commandBufferLength) = 68
            _commandBufferLength += 1
            If Len(Mask) > 0 Then
                AppendToCommandBuffer(Mask)
            End If
            _sendThread = New Thread(AddressOf Me.RunCommandLoop)
            _sendThread.Start()
        End If
    End Sub

    Sub KDiskUsage()
        '(  make sure we aren't entering a duplicate command )
        If TapiCommNative.TAPI_ConnectionOpen Then
            RaiseEvent HasError(Messages.GetText(4267))
        Else
            TapiCommNative.TAPI_ConnectionOpen = True
            _commandCode = 71
            _expectsReply = True
            _commandBufferLength = 0
            _receiveBuffer(_commandBufferLength) = 85
            _commandBufferLength += 1
            'thread 
            _sendThread = New Thread(AddressOf Me.RunCommandLoop)
            _sendThread.Start()
        End If
    End Sub
    Sub KErase(ByVal File As String)
        '(  make sure we aren't entering a duplicate command )
        If TapiCommNative.TAPI_ConnectionOpen Then
            RaiseEvent HasError(Messages.GetText(4267))
        Else
            TapiCommNative.TAPI_ConnectionOpen = True
            _commandCode = 71
            _expectsReply = False
            _commandBufferLength = 0
            _receiveBuffer(_commandBufferLength) = 69
            _commandBufferLength += 1
            If Len(File) > 0 Then
                AppendToCommandBuffer(File)
            End If
            _sendThread = New Thread(AddressOf Me.RunCommandLoop)
            _sendThread.Start()
        End If

    End Sub
    Public Sub KRename(ByVal OldFile As String, ByVal NewFile As String)
        '(  make sure we aren't entering a duplicate command )
        If TapiCommNative.TAPI_ConnectionOpen Then
            RaiseEvent HasError(Messages.GetText(4267))
        Else
            TapiCommNative.TAPI_ConnectionOpen = True
            _commandCode = 71
            _expectsReply = False
            _commandBufferLength = 0
            _receiveBuffer(_commandBufferLength) = 82
            _commandBufferLength += 1

            ' Both names are appended with no check. An empty OldFile makes NewFile the first
            ' field.
            AppendToCommandBuffer(OldFile)
            AppendToCommandBuffer(NewFile)
            'thread
            _sendThread = New Thread(AddressOf Me.RunCommandLoop)
            _sendThread.Start()
        End If
    End Sub
    Public Sub KCopy(ByVal SrcFile As String, ByVal DstFile As String)
        '(  make sure we aren't entering a duplicate command )
        If TapiCommNative.TAPI_ConnectionOpen Then
            RaiseEvent HasError(Messages.GetText(4267))
        Else
            TapiCommNative.TAPI_ConnectionOpen = True
            _commandCode = 71
            _expectsReply = False
            _commandBufferLength = 0
            _receiveBuffer(_commandBufferLength) = 75
            _commandBufferLength += 1
            ' As in KRename, an empty SrcFile leaves DstFile as the only field.
            AppendToCommandBuffer(SrcFile)
            AppendToCommandBuffer(DstFile)
            'thread
            _sendThread = New Thread(AddressOf Me.RunCommandLoop)
            _sendThread.Start()
        End If
    End Sub
#Region "Other Declare api"
    ''' <summary>
    ''' dwFunc goes straight to EscapeCommFunction on the port handle held by TapiCommNative.
    ''' </summary>
    Public Function EscapeCommFunc(ByVal dwFunc As Integer) As Boolean
        Dim ret_jesus As Boolean
        ret_jesus = EscapeCommFunction(TapiCommNative._portHandle, dwFunc)
        EscapeCommFunc = ret_jesus
    End Function

#End Region

End Class
End Namespace
