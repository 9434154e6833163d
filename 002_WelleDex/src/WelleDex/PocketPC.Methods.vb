' Drives a serial port for file transfers: property setters open and close the port through Win32
' calls and start transfers, while background threads do the work. Opening builds the device
' control block from the stored line settings and, when a status poll is pending, starts a thread
' that polls the modem lines every 100 ms and raises an event whenever a line changes state.
' Starting a transfer checks the port, validates the request, starts one timeout thread and a
' worker thread that chooses an XModem/YModem, ZModem or Kermit send or receive routine by
' XferMode and XferProtocol. The threads share fields and SerialNative flags such as
' TransferInProgress, StopRequested and _pollAllowed, which XferStop, ClosePort and CleanUp set so
' the loops and the worker stop.
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports App.Encoding

Namespace WelleDex
Partial Public Class PocketPC
    <DefaultValue(0)> _
    Public Property StopBits() As enumStopBits
        Get
            ' OpenPort copies this value into the DCB StopBitsMode, so a change takes effect only
            ' the next time the port is opened.
            Return _stopBitsValue
        End Get
        Set(ByVal Value As enumStopBits)
            _stopBitsValue = Value
        End Set
    End Property

    '当系统设定串口已开启时设定为True，反之为False
    '正常在通讯过程中此属性必须设为 True
    Public WriteOnly Property PortOpen() As Boolean
        Set(ByVal Value As Boolean)
            ' True opens the port unless it is already open, in which case an error is reported
            ' and nothing else changes; False closes it and turns off status polling.
            _portOpenValue = Value
            If _portOpenValue = True Then
                If SerialNative.IsPortOpen Then
                    If Not (HasErrorEvent Is Nothing) Then HasErrorEvent.Invoke(Messages.GetString(4))
                    Exit Property
                End If
                OpenPort()
                Exit Property
            End If
            ClosePort()
            SerialNative.PortHandle = SerialNative.InvalidHandleValue
            SerialNative.IsPortOpen = False
            _pollAllowed = False
        End Set
    End Property

    '设定传输方式
    '*作用：设定上传或下载
    <DefaultValue(0)> _
    Public Property XferMode() As enumAction
        Get
            ' DoTransfer reads this when the worker starts: aDownload selects a receive routine,
            ' and any other value selects a send routine.
            Return _currentAction
        End Get
        Set(ByVal Value As enumAction)
            _currentAction = Value
        End Set
    End Property

    '设定传输协定
    '*作用：设定使用的传输协定
    <DefaultValue(0)> _
    Public Property XferProtocol() As PocketPC.enumProtocol
        Get
            ' Read by XferAddFile to limit the file list and by DoTransfer to pick the routine;
            ' any value that is not an XModem, YModem or ZModem member falls through to Kermit.
            Return _activeProtocol
        End Get
        Set(ByVal Value As enumProtocol)
            _activeProtocol = Value
        End Set
    End Property

    '开始传输
    '*作用：开始传输，执行这个命令通讯才会开始。
    '*设定值：可选( True - 开始传输)
    Public WriteOnly Property XferStart() As Boolean
        Set(ByVal Value As Boolean)
            _xferStartValue = Value
            ' Setting False only records the value; no running transfer is stopped here, since
            ' XferStop does that.
            If Not Value Then Return
            If Not SerialNative.IsPortOpen Then
                If Not (HasErrorEvent Is Nothing) Then HasErrorEvent.Invoke(_portName & Messages.GetString(65))
                If Not (AbortTransferEvent Is Nothing) Then AbortTransferEvent.Invoke()
                SerialNative.TransferInProgress = False
                Return
            ElseIf SerialNative.TransferInProgress Then
                If Not (HasErrorEvent Is Nothing) Then HasErrorEvent.Invoke(Messages.GetString(100))
                If Not (AbortTransferEvent Is Nothing) Then AbortTransferEvent.Invoke()
                Return
            End If
            ' TransferInProgress is set before ValidateTransfer runs, so a second XferStart made
            ' during validation is rejected as busy.
            SerialNative.TransferInProgress = Value
            If Not ValidateTransfer() Then
                SerialNative.TransferInProgress = False
                If Not (AbortTransferEvent Is Nothing) Then AbortTransferEvent.Invoke()
                SerialNative.TransferInProgress = False
                Return
            ElseIf SerialNative.TransferInProgress Then
                ' Clears the status text and any stop request left over from an earlier transfer
                ' before the worker starts.
                SerialNative.StatusText = ""
                SerialNative.StopRequested = False
                GC.Collect()
                SerialNative.TransferInProgress = True
                ' _timeoutLoopStarted is never cleared here, so at most one timeout thread is started.
                If Not _timeoutLoopStarted Then
                    _timeoutThread = New Thread(New ThreadStart(AddressOf TimeoutLoop))
                    _timeoutLoopStarted = True
                    _stopTimeoutLoop = False
                    _timeoutThread.Start()
                End If
                ' _awaitingAck is raised before the worker starts, so TimeoutLoop counts from the
                ' moment the transfer begins.
                _awaitingAck = True
                _workerThread = New Thread(New ThreadStart(AddressOf DoTransfer))
                _workerThread.Start()
            End If
        End Set
    End Property

    '停止传输
    '*作用：停止传输，如果传输过程中发生错误要停止传输，将此条设为 True
    '*设定值：可选（ True-停止传输 )
    Public WriteOnly Property XferStop() As Boolean
        Set(ByVal Value As Boolean)
            _xferStopValue = Value
            ' Setting True asks the running worker to stop; setting False clears a pending stop
            ' request. Either way polling is enabled again.
            SerialNative.StopRequested = Value
            _pollAllowed = True
        End Set
    End Property

    '传输文件大小
    '*作用：读取传输中的文件大小。
    Public ReadOnly Property XferCurrFileSize() As Integer
        Get
            Return SerialNative.CurrentFileSize
        End Get
    End Property

    '已传输文件大小
    '*作用：在传输其间读取已传输的文件大小
    '*设定值：只读属性（唯读）
    Public ReadOnly Property XferCurrBytes() As Integer
        Get
            Return SerialNative.BytesTransferred
        End Get
    End Property

    '传输文件名称
    '*作用：在传输其间读取正在传输中的文件名称
    '*设定值：只读属性（唯读）
    Public ReadOnly Property XferCurrFileName() As String
        Get
            Return SerialNative.CurrentFileName
        End Get
    End Property

    '设定工作目录
    '*作用：目录变更，设定新的工作目录位置。
    '*设定值：可选字符串（路径）
    Public Property XferWorkDir() As String
        Get
            Return SerialNative.WorkDir
        End Get
        Set(ByVal Value As String)
            On Error GoTo ErrorHandler
            SerialNative.WorkDir = Value
            _workDirExists = True
            ' Only a single trailing separator is removed, so the stored path has no trailing
            ' separator when it ended with one.
            If SerialNative.WorkDir.EndsWith(Messages.GetString(1)) Then SerialNative.WorkDir = SerialNative.WorkDir.Substring(0, SerialNative.WorkDir.Length - 1)
            ' _workDirExists records whether the directory exists; any exception also leaves it False.
            If Directory.Exists(SerialNative.WorkDir) Then _workDirExists = True Else _workDirExists = False
            Exit Property
ErrorHandler:
            _workDirExists = False
        End Set
    End Property

    Public Sub CleanUp()
        ' Setting both flags ends the poll and timeout loops within one 100 ms sleep.
        _stopStatusPoll = True : _stopTimeoutLoop = True
        ' The transfer is told to stop, marked finished and released before the port is closed, so
        ' the worker sees the stop request first.
        If SerialNative.TransferInProgress Then SerialNative.StopRequested = True : SerialNative.TransferInProgress = False : ReleaseTransfer()
        ' ClosePort is called even when the port is not open, and then CleanUp pauses before
        ' returning.
        ClosePort()
        Sleep(300)
    End Sub

    '*作用：读取串口数据的函数
    '*设定值：读取字节数
    Public Function Read(ByVal Count As Integer) As Byte()
        ' VB arrays take an upper bound, so Count - 1 gives Count bytes. With the port closed, these
        ' zero bytes are returned.
        Dim tBuf As Byte() = New Byte(Count - 1) {}
        If SerialNative.IsPortOpen Then
            ' Polling is disabled only for the length of ReadBytes; if ReadBytes throws,
            ' _pollAllowed stays False and the status thread stays idle.
            _pollAllowed = False : tBuf = SerialNative.ReadBytes(Count) : _pollAllowed = True
        End If
        Read = tBuf
    End Function

    Public Sub XferClearAllFiles()
        ' Only the count is reset; names already in FileList remain until later XferAddFile calls
        ' overwrite them from index 0.
        SerialNative.FileCount = 0
    End Sub

    '上传中加入文件名
    '*作用：在多种文件上传时，可 AddFile 方法加入要上传得文件名称
    '*实际大小：非固定长度
    '*调用常数：无
    '*设定值：字符串（文件名称[包含路径]）
    Public Sub XferAddFile(ByVal FileName As String)
        ' The XModem variants send a single file, so a second add is refused: after one XModem
        ' add, FileCount is 1 and the next call only reports an error. YModem, ZModem and Kermit
        ' accept more files.
        If (_activeProtocol = PocketPC.enumProtocol.pXModemChecksum Or _activeProtocol = PocketPC.enumProtocol.pXModemCRC Or _activeProtocol = PocketPC.enumProtocol.pXModem1K) And SerialNative.FileCount >= 1 Then
            If Not HasErrorEvent Is Nothing Then HasErrorEvent.Invoke(Messages.GetString(252))
            Exit Sub
        End If
        ' The file list is stored in SerialNative.FileList, indexed by the current count.
        SerialNative.FileList(SerialNative.FileCount) = FileName
        SerialNative.FileCount += 1
    End Sub

    Public Sub XferSetDstFile(ByVal FileName As String)
        ' The name is kept in shared state for the receive routines; no method in this file reads
        ' it.
        SerialNative.binaryReceiveFile = FileName
    End Sub

    '设定接口控制函数
    '*作用：在通讯过程中调用 EscapeCommFunction 函数
    Public Function EscapeCommFunc(ByVal dwFunc As Integer) As Boolean
        ' Returns what EscapeCommFunction reports, so False when the port is closed or the call fails.
        EscapeCommFunc = EscapeCommFunction(SerialNative.PortHandle, dwFunc)
    End Function

    '等待状态所需时间计算器,时间单位100 毫秒
    Private Sub TimeoutLoop()
        Dim timeoutCount As Integer
        ' The loop runs until CleanUp sets _stopTimeoutLoop, checking it every 100 ms.
        While Not (_stopTimeoutLoop)
            System.Threading.Thread.Sleep(100)
            If Not (_awaitingAck) Then
                ' While no acknowledgement is awaited the local count is zeroed;
                ' SerialNative.TimeoutTicks itself is not reset by this loop.
                timeoutCount = 0
            Else
                SerialNative.TimeoutTicks = SerialNative.TimeoutTicks + 1
                ' _timeoutTenths must be nonzero, since Mod by zero throws. With 30, a timeout is
                ' flagged every 3 seconds.
                If (SerialNative.TimeoutTicks Mod _timeoutTenths = 0) Then
                    ' Clearing _awaitingAck stops the tick count until the transfer code raises it
                    ' again, and _retryOnTimeout marks that a retry is due.
                    _awaitingAck = False
                    _retryOnTimeout = True
                    ' The ticks so far divided by _timeoutTenths give the timeout number. With
                    ' _timeoutTenths at 30, the count reaches 90 ticks for timeout 3 (a warning)
                    ' and 180 ticks for timeout 6, where an error is raised instead.
                    timeoutCount = CInt(SerialNative.TimeoutTicks / _timeoutTenths)
                    If timeoutCount < 6 Then
                        If Not (HasWarningEvent Is Nothing) Then HasWarningEvent.Invoke(Messages.GetString(331) & timeoutCount & Messages.GetString(404))
                    Else
                        If Not (HasErrorEvent Is Nothing) Then HasErrorEvent.Invoke(Messages.GetString(415))
                    End If
                End If
            End If
        End While
    End Sub

    '检查串口状态线程
    Private Sub StatusPollLoop()
        Dim queueLength As Long, dwModemStatus As Long
        While Not (_stopStatusPoll)
            System.Threading.Thread.Sleep(100)
            ' Polling is skipped while Read has _pollAllowed False, so the two never compete for
            ' the port.
            If Not (_pollAllowed) Then
                queueLength = 0
            ElseIf Not SerialNative.TransferInProgress And SerialNative.IsPortOpen Then
                GetCommModemStatus(SerialNative.PortHandle, dwModemStatus)
                ' Each of the four line checks compares the status bit with a cached flag and
                ' raises its event only on a change, so a line that stays on raises one event and
                ' not one per poll.
                If (dwModemStatus And SerialNative.ModemRlsdOn) = SerialNative.ModemRlsdOn Then
                    If Not (_cdOn) Then
                        _cdOn = True
                        If Not (CDChangedEvent Is Nothing) Then CDChangedEvent.Invoke()
                    End If
                ElseIf (dwModemStatus And SerialNative.ModemRlsdOn) = 0 Then
                    If _cdOn Then
                        _cdOn = False
                        If Not (CDChangedEvent Is Nothing) Then CDChangedEvent.Invoke()
                    End If
                End If
                If (dwModemStatus And SerialNative.ModemCtsOn) = SerialNative.ModemCtsOn Then
                    If Not (_ctsOn) Then
                        _ctsOn = True
                        If Not (CTSChangedEvent Is Nothing) Then CTSChangedEvent.Invoke()
                    End If
                ElseIf (dwModemStatus And SerialNative.ModemCtsOn) = 0 Then
                    If _ctsOn Then
                        _ctsOn = False
                        If Not (CTSChangedEvent Is Nothing) Then CTSChangedEvent.Invoke()
                    End If
                End If
                If (dwModemStatus And SerialNative.ModemDsrOn) = SerialNative.ModemDsrOn Then
                    If Not (_dsrOn) Then
                        _dsrOn = True
                        If Not (DSRChangedEvent Is Nothing) Then DSRChangedEvent.Invoke()
                    End If
                ElseIf (dwModemStatus And SerialNative.ModemDsrOn) = 0 Then
                    If _dsrOn Then
                        _dsrOn = False
                        If Not (DSRChangedEvent Is Nothing) Then DSRChangedEvent.Invoke()
                    End If
                End If
                If (dwModemStatus And SerialNative.ModemRingOn) = SerialNative.ModemRingOn Then
                    If Not (_ringOn) Then
                        _ringOn = True
                        If Not (RingChangedEvent Is Nothing) Then RingChangedEvent.Invoke()
                    End If
                ElseIf (dwModemStatus And SerialNative.ModemRingOn) = 0 Then
                    If _ringOn Then
                        _ringOn = False
                        If Not (RingChangedEvent Is Nothing) Then RingChangedEvent.Invoke()
                    End If
                End If
                Sleep(10)
                ' The queue length is read after a further short Sleep on each poll where the
                ' lines were read.
                queueLength = SerialNative.GetInputQueueLength()
                ' A threshold of 0 or less turns this event off. With a threshold of 1 and 5 bytes
                ' waiting, OnCommEvent gets 5, and it fires again on each poll while the bytes
                ' remain unread.
                If queueLength >= _readThreshold And queueLength > 0 And _readThreshold > 0 Then If Not (OnCommEvent Is Nothing) Then OnCommEvent.Invoke(CInt(queueLength))
            End If
        End While
    End Sub

    Private Sub DoTransfer()
        ' Buffer positions and progress counters are reset so a new transfer never inherits counts
        ' from an earlier one.
        SerialPortDriver.BufferLength = 0 : SerialPortDriver.BufferIndex = 0 : SerialTransfer.BufferedCount = 0 : SerialTransfer.ReadPosition = 0
        SerialNative.CurrentFileSize = 0 : SerialNative.CurrentFileName = "" : SerialNative.BytesTransferred = 0 : SerialNative.OldBytesTransferred = 0 : SerialNative.StopRequested = False
        ' Runs on the worker thread created by XferStart, so it returns only when the chosen send
        ' or receive routine has returned.
        If _currentAction = PocketPC.enumAction.aDownload Then
            If (_activeProtocol = PocketPC.enumProtocol.pXModemChecksum Or _activeProtocol = PocketPC.enumProtocol.pXModemCRC Or _activeProtocol = PocketPC.enumProtocol.pXModem1K Or _activeProtocol = PocketPC.enumProtocol.pYModem Or _activeProtocol = PocketPC.enumProtocol.pYModemG) Then
                ReceiveFile()
            ElseIf _activeProtocol = PocketPC.enumProtocol.pZModem Then    'ZModem
                ZModemReceive()
            Else
                KermitReceive()
            End If
        Else
            If (_activeProtocol = PocketPC.enumProtocol.pXModemChecksum Or _activeProtocol = PocketPC.enumProtocol.pXModemCRC Or _activeProtocol = PocketPC.enumProtocol.pXModem1K Or _activeProtocol = PocketPC.enumProtocol.pYModem Or _activeProtocol = PocketPC.enumProtocol.pYModemG) Then
                SendFile()
            ElseIf _activeProtocol = PocketPC.enumProtocol.pZModem Then    'ZModem
                ZModemSend()
            Else
                KermitSend()
            End If
        End If
    End Sub

    '打开串口程序
    '*作用：根据输入信息打开串口，并初始化串口设定
    Private Sub OpenPort()
        Dim ComPort As String, dcb As DeviceControlBlock, CommTime As CommTimeouts, limitRatio As Double
        dcb = New DeviceControlBlock : CommTime = New CommTimeouts
        ' The handle is reset to 0 and the port marked closed first, so every early return leaves
        ' the port closed.
        SerialNative.PortHandle = 0 : SerialNative.IsPortOpen = False
        ' When events are enabled but the key was not accepted, the method returns before
        ' CreateFile, raising no error event.
        If _fireEvents And Not _isKeyAccepted Then Return
        On Error GoTo ErrorHandler
        If Not _fireEvents Then MsgBox(Messages.GetString(490))
        'API函数，创建或打开一个通讯设备，返回通讯设备的句柄
        ComPort = _portName & Messages.GetString(595)
        ' Share mode 0 opens the device exclusively, so the call fails if another handle already
        ' has the port open.
        SerialNative.PortHandle = CreateFile(ComPort, &HC0000000, 0, 0, SerialNative.OpenExisting, SerialNative.FileAttributeNormal, 0)
        If SerialNative.PortHandle = SerialNative.InvalidHandleValue Then       'INVALID_HANDLE_VALUE = -1 – If the function fails, the return value is INVALID_HANDLE_VALUE.
            If Not (HasErrorEvent Is Nothing) Then HasErrorEvent.Invoke(Messages.GetString(598) & _portName & Messages.GetString(635))
            Return
        End If
        ' The input and output buffer sizes set here are also used below to derive the XON/XOFF
        ' limits.
        SetupComm(SerialNative.PortHandle, _inputBufferSize, _outputBufferSize)
        With CommTime
            .ReadIntervalTimeout = -1
            .ReadTotalTimeoutConstant = 0
            .ReadTotalTimeoutMultiplier = 0
            .WriteTotalTimeoutConstant = 0
            .WriteTotalTimeoutMultiplier = 0
        End With
        'API函数，检索指定通信设备的当前配置
        If GetCommState(SerialNative.PortHandle, dcb) = 0 Then
            ClosePort()
            If Not (HasErrorEvent Is Nothing) Then HasErrorEvent.Invoke(Messages.GetString(638))
            Return
        End If
        ' Flags are ORed onto the value GetCommState returned, so bits already set on the device
        ' stay set whatever flow control is chosen.
        dcb.Flags = CShort(dcb.Flags Or 1)
        dcb.BaudRate = _baudRateValue
        dcb.ParityMode = CByte(_parityValue)
        ' The data-bits enumeration is offset by 4, so an enumeration value of 4 gives a byte size
        ' of 8.
        dcb.ByteSize = CByte(_dataBitsValue + 4)
        dcb.StopBitsMode = CByte(_stopBitsValue)
        limitRatio = 0.1
        If _flowControlValue = PocketPC.enumFlowControl.fcXonXoff Then
            dcb.Flags = CShort(dcb.Flags Or 256 Or 512)
            limitRatio = 0.25
            dcb.XonChar = _xonChar
            dcb.XoffChar = _xoffChar
            ' The limit is a quarter of the buffer: a 4096-byte input buffer gives an XonLimit of
            ' 1024. A buffer larger than 131071 would overflow CShort and send control to
            ' ErrorHandler.
            dcb.XonLimit = CShort(limitRatio * _inputBufferSize)
            dcb.XoffLimit = CShort(limitRatio * _outputBufferSize)
        ElseIf _flowControlValue = PocketPC.enumFlowControl.fcHardware Then
            dcb.Flags = CShort(dcb.Flags Or 4 Or 8192 Or 16)
        ElseIf _flowControlValue = PocketPC.enumFlowControl.fcDTR Then
            dcb.Flags = CShort(dcb.Flags Or 16)
        ElseIf _flowControlValue = PocketPC.enumFlowControl.fcRTS Then
            dcb.Flags = CShort(dcb.Flags Or 4096)
        ElseIf _flowControlValue = PocketPC.enumFlowControl.fcDTR_RTS Then
            dcb.Flags = CShort(dcb.Flags Or 16 Or 4096)
        End If
        'API函数，配置一个通讯设备;参数：1、通讯设备的句柄 2、包含配置信息的DCB结构
        'The return value is nonzero if the function is successful.
        'If the function fails, the return value is zero.
        If SetCommState(SerialNative.PortHandle, dcb) = 0 Then
            ClosePort()
            If Not (HasErrorEvent Is Nothing) Then HasErrorEvent.Invoke(Messages.GetString(701))
            Return
        End If
        ' The cached line flags start False, so the first poll raises an event for every line that
        ' is already on.
        SerialNative.IsPortOpen = True : _cdOn = False : _ctsOn = False : _dsrOn = False : _ringOn = False
        ' The status thread is created only while _statusPollPending is True, and the flag is
        ' cleared here, so reopening the port starts no second poll thread.
        If _statusPollPending Then
            _statusThread = New Thread(New ThreadStart(AddressOf StatusPollLoop))
            _stopStatusPoll = False : _statusPollPending = False : _pollAllowed = True : _statusThread.Start()
        End If
        Exit Sub
ErrorHandler:
        ' Any exception during setup closes the handle and raises the same error text as a failed
        ' CreateFile.
        ClosePort()
        If Not (HasErrorEvent Is Nothing) Then HasErrorEvent.Invoke(Messages.GetString(598) & _portName & Messages.GetString(635))
    End Sub

    '关闭串口
    Private Sub ClosePort()
        ' CloseHandle is called even when the handle is already invalid; the handle is then set to
        ' InvalidHandleValue so later calls see a closed port.
        CloseHandle(SerialNative.PortHandle) : SerialNative.IsPortOpen = False : SerialNative.PortHandle = SerialNative.InvalidHandleValue
        ' A running transfer is asked to stop so the worker does not keep using the closed handle.
        If SerialNative.TransferInProgress Then SerialNative.StopRequested = True
    End Sub
End Class
End Namespace
