' Holds the settings, state flags, counters and thread references for a serial port link, and
' declares the native coredll.dll calls used for comm, event, wait and file work. The line and
' buffer settings are exposed as properties whose setters store into private fields without
' touching the port. Modem lines, queue length and data I/O go through SerialNative, using its
' PortHandle and IsPortOpen. AvailDataCount, InputData and OutputData set _pollAllowed to False
' while they access the port and back to True afterwards. The four modem status properties turn
' any error into a reading of 0.
Imports App.Encoding
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Threading

Namespace WelleDex
Partial Public Class PocketPC

#Region "Local Variables"

    Private _fireEvents As Boolean = True


    Private _isKeyAccepted As Boolean = False
    Private _stopStatusPoll As Boolean
    Private _stopTimeoutLoop As Boolean
    Private _statusPollPending As Boolean

    ''' <summary>
    ''' Holds TimeOutInterval multiplied by ten, so the initial 50 matches that property's default
    ''' of 5. Its setter never stores less than 10.
    ''' </summary>
    Private _timeoutTenths As Integer = 50
    Private Const DataFolderPath As String = "System Data\\USB NC"
    ''' <summary>
    ''' BaudRate stores any integer here, including zero or negative values, with no range check.
    ''' </summary>
    Private _baudRateValue As Integer = 9600
    Private _slowMode As Boolean
    Private _dataBitsValue As enumDataBits = enumDataBits.db8Bits
    Private _flowControlValue As enumFlowControl = enumFlowControl.fcNone
    ''' <summary>
    ''' These back InputQ and OutputQ and start at 0 until they are assigned.
    ''' </summary>
    Private _inputBufferSize As Integer
    Private _outputBufferSize As Integer
    Private _parityValue As enumParity = enumParity.pNone
    ''' <summary>
    ''' The initial port name comes from Messages.GetString(1524). Any assignment to Port replaces
    ''' it exactly as given.
    ''' </summary>
    Private _portName As String = Messages.GetString(1524)
    Private _stopBitsValue As enumStopBits = enumStopBits.sb1Bit

    Private _portOpenValue As Boolean
    ''' <summary>
    ''' AvailDataCount and InputData both overwrite this with the current input queue length, so it
    ''' holds the count from whichever of them ran last.
    ''' </summary>
    Private _availableCount As Integer
    ''' <summary>
    ''' 19 and 17 are the ASCII control codes DC3 and DC1, which software flow control uses as XOFF
    ''' and XON.
    ''' </summary>
    Private _xoffChar As Byte = 19
    Private _xonChar As Byte = 17
    Private _readTimeoutMs As Integer
    Private _writeTimeoutMs As Integer
    Private _statusWord As Short

    Private _closing As Boolean
    Private _readThreshold As Integer

    Private _currentAction As enumAction
    Private _activeProtocol As enumProtocol
    Private _lastMessage As String
    Private _xferStartValue As Boolean
    Private _xferStopValue As Boolean
    Private _writeRequested As Boolean
    Private _threadRunning As Boolean
    Private _workDirExists As Boolean
    Private _eventHandle As Integer
    Private _eventSignaled As Boolean

    Private _startOffset As Integer
    Private _currentOffset As Integer
    Private _firstOffset As Integer
    Private _resendBlock As Boolean
    Private _checkByteCount As Integer
    Private _blockPending As Boolean
    Private _lastBlockNumber As Integer
    Private _pendingBlockLength As Integer
    Private _smallBlockHeader As Byte
    Private _largeBlockHeader As Byte
    Private _readCount As Integer
    Private _rtsHandshake As Boolean
    Private _totalBytesReceived As Integer
    Private _bytesSent As Integer
    Private _workerThread As System.Threading.Thread
    Private _statusThread As System.Threading.Thread
    Private _timeoutThread As System.Threading.Thread
    Private _readerStopped As Boolean

    Private _timeoutLoopStarted As Boolean
    ''' <summary>
    ''' The properties below set this to False before each direct queue read or write and back to
    ''' True after it. It therefore reads False while one of them is using the port.
    ''' </summary>
    Private _pollAllowed As Boolean
    Private _awaitingAck As Boolean
    Private _retryOnTimeout As Boolean
    Private _cdOn As Boolean
    Private _ctsOn As Boolean

    Private _dsrOn As Boolean

    Private _ringOn As Boolean

#End Region

#Region "Properties"

    Public Event OneBlockDone As OneBlockDoneEventHandler
    Public Event RingChanged As RingChangedEventHandler
    Public Event DSRChanged As DSRChangedEventHandler
    Public Event HasError As HasErrorEventHandler
    Public Event CDChanged As CDChangedEventHandler
    Public Event CTSChanged As CTSChangedEventHandler
    Public Event OnComm As OnCommEventHandler
    Public Event HasWarning As HasWarningEventHandler
    Public Event AbortTransfer As AbortTransferEventHandler
    Public Event FinishTransfer As FinishTransferEventHandler
    Public Event DoInit As DoInitEventHandler
    Public Event FinishFile As FinishFileEventHandler
    Public Event StartFile As StartFileEventHandler

#End Region

#Region "Event Declarations"

#End Region

#Region "External Calls"

    ''' <summary>
    ''' Handles are passed as 32-bit Integer values. Functions declared to return Integer follow the
    ''' Win32 BOOL convention, where nonzero means success.
    ''' </summary>
    <DllImport("coredll.dll", EntryPoint:="CreateEvent", SetLastError:=True)>
    Private Shared Function CreateEvent(ByVal lpEventAttributes As Integer, ByVal bManualReset As Integer, ByVal bInitialState As Integer, ByVal lpName As String) As Integer
    End Function
    <DllImport("coredll.dll", EntryPoint:="WaitForSingleObject", SetLastError:=True)>
    Private Shared Function WaitForSingleObject(ByVal hHandle As Integer, ByVal dwMilliseconds As Integer) As Integer
    End Function
    <DllImport("coredll.dll", EntryPoint:="GetOverlappedResult", SetLastError:=True)>
    Private Shared Function GetOverlappedResult(ByVal hFile As Integer,
         ByRef lpOverlapped As OverlappedBuffer,
         ByRef lpNumberOfBytesTransfered As Integer,
         ByVal bWait As Integer) As Integer
    End Function


    <DllImport("coredll.dll", EntryPoint:="SetCommMask", SetLastError:=True)>
    Private Shared Function SetCommMask(ByVal hFile As Integer, ByVal dwEvtMask As Integer) As Integer
    End Function
    <DllImport("coredll.dll", EntryPoint:="GetDefaultCommConfig", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function GetDefaultCommConfig(ByVal lpszName As String, ByRef lpCC As CommConfig, ByRef lpdwSize As Integer) As Boolean
    End Function

    <DllImport("coredll.dll", EntryPoint:="SetCommBreak", SetLastError:=True)>
    Private Shared Function SetCommBreak(ByVal hFile As Integer) As Boolean
    End Function
    <DllImport("coredll.dll", EntryPoint:="ClearCommBreak", SetLastError:=True)>
    Private Shared Function ClearCommBreak(ByVal hFile As Integer) As Boolean
    End Function

    <DllImport("coredll.dll", EntryPoint:="SetCommState", SetLastError:=True)>
    Private Shared Function SetCommState(ByVal nCid As Integer, ByRef lpDCB As DeviceControlBlock) As Integer
    End Function
    <DllImport("coredll.dll", EntryPoint:="GetCommState", SetLastError:=True)>
    Private Shared Function GetCommState(ByVal nCid As Integer, ByRef lpDCB As DeviceControlBlock) As Integer
    End Function

    <DllImport("coredll.dll", EntryPoint:="BuildCommDCB", SetLastError:=True)>
    Private Shared Function BuildCommDCB(ByVal lpDef As String, ByRef lpDCB As DeviceControlBlock) As Integer
    End Function
    <DllImport("coredll.dll", EntryPoint:="SetupComm", SetLastError:=True)>
    Private Shared Function SetupComm(ByVal nCid As Integer, ByVal nInQueue As Integer, ByVal nOutQueue As Integer) As Integer
    End Function
    <DllImport("coredll.dll", EntryPoint:="SetCommTimeouts", SetLastError:=True)>
    Private Shared Function SetCommTimeouts(ByVal nCid As Integer, ByRef lpCommTimeouts As CommTimeouts) As Integer
    End Function
    <DllImport("coredll.dll", EntryPoint:="GetCommTimeouts", SetLastError:=True)>
    Private Shared Function GetCommTimeouts(ByVal nCid As Integer, ByRef lpCommTimeouts As CommTimeouts) As Integer
    End Function
    <DllImport("coredll.dll", EntryPoint:="ClearCommError", SetLastError:=True)>
    Private Shared Function ClearCommError(ByVal nCid As Integer, ByRef lpErrors As Integer, ByRef lpCommStat As CommStatus) As Integer
    End Function

    <DllImport("coredll.dll", EntryPoint:="GetCommModemStatus", SetLastError:=True)>
    Private Shared Function GetCommModemStatus(ByVal nCid As Integer, ByRef lpModemStatus As Integer) As Boolean
    End Function
    <DllImport("coredll.dll", EntryPoint:="CloseHandle", SetLastError:=True)>
    Private Shared Function CloseHandle(ByVal hObject As Integer) As Boolean
    End Function

    ''' <summary>
    ''' A Declare statement is implicitly Shared, so CreateFile can be called without an instance,
    ''' and unlike the DllImport members it is Public.
    ''' </summary>
    Public Declare Function CreateFile Lib "coredll.dll" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As Integer, ByVal dwCreationDisposition As Integer, ByVal dwFLagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer

    <DllImport("coredll.dll", EntryPoint:="WriteFile", SetLastError:=True)>
    Private Shared Function WriteFile(ByVal hCid As Integer, ByVal lpBytesToWrite() As Byte, ByVal nBytesToWrite As Integer, ByRef lpBytesWritten As Integer, ByRef lpOverlapped As Integer) As Integer
    End Function
    <DllImport("coredll.dll", EntryPoint:="ReadFile", SetLastError:=True)>
    Private Shared Function ReadFile(ByVal hCid As Integer, <Out()> ByVal lpTransferredBuffer() As Byte, ByVal nBytesToRead As Integer, ByRef lpBytesRead As Integer, ByRef lpOverlapped As OverlappedBuffer) As Integer
    End Function
    <DllImport("coredll.dll", EntryPoint:="SetEvent", SetLastError:=True)>
    Private Shared Function SetEvent(ByVal hEvent As Integer) As Boolean
    End Function
    <DllImport("coredll.dll", EntryPoint:="PurgeComm", SetLastError:=True)>
    Private Shared Function PurgeComm(ByVal hFile As Integer, ByVal dwFlags As Integer) As Integer
    End Function
    <DllImport("coredll.dll", EntryPoint:="EscapeCommFunction", SetLastError:=True)>
    Private Shared Function EscapeCommFunction(ByVal nCid As Integer, ByVal dwFunc As Integer) As Boolean
    End Function
    <DllImport("coredll.dll", EntryPoint:="WaitCommEvent", SetLastError:=True)>
    Private Shared Function WaitCommEvent(ByVal nCid As Integer, ByRef lpEvtMask As CommEventBuffer, ByVal lpOverlapped As OverlappedBuffer) As Integer
    End Function


    <DllImport("coredll.dll", EntryPoint:="GetFileSize", SetLastError:=True)>
    Private Shared Function GetFileSize(ByVal hFile As Integer, ByRef lpFileSizeHigh As Integer) As Integer
    End Function
    <DllImport("coredll.dll", EntryPoint:="Sleep", SetLastError:=True)>
    Private Shared Sub Sleep(ByVal dwMilliseconds As Integer)
    End Sub


    <DllImport("coredll.dll", EntryPoint:="SetFilePointer", SetLastError:=True)>
    Private Shared Function SetFilePointer(ByVal hFile As Integer, ByVal lDistanceToMove As Integer, ByVal lpDistanceToMoveHigh As Integer, ByVal dwMoveMethod As Integer) As Integer
    End Function
#End Region


    Public Sub New()

        ' The timeout loop may run, and the status poll is stopped until the first open starts
        ' it.
        _stopTimeoutLoop = False
        _stopStatusPoll = True
        _statusPollPending = True

    End Sub

#Region "Properties"


    <DefaultValueAttribute("0")>
    Public ReadOnly Property CDStatus() As Integer
        Get
            ' On Error routes any exception from the native call, such as a failure to load
            ' coredll.dll, to ErrorHandler. Normal flow returns before reaching that label.
            On Error GoTo ErrorHandler
            ' modemStatus starts at 0, so if the call fails without writing a status, the bit test
            ' returns 0. The value put in result is not examined.
            Dim modemStatus, result As Integer
            result = GetCommModemStatus(SerialNative.PortHandle, modemStatus)
            ' Returns 1 when bit 128 of the status word is set, whatever other lines are on. Any
            ' exception raised on the way yields 0 through the handler below.
            If (modemStatus And SerialNative.ModemRlsdOn) = SerialNative.ModemRlsdOn Then Return 1 Else Return 0
' This label is reached only from the error handler, because both branches of the If above return.
ErrorHandler:
            Return 0
        End Get
    End Property

    <DefaultValueAttribute("0")>
    Public ReadOnly Property RingStatus() As Integer
        Get
            On Error GoTo ErrorHandler
            Dim modemStatus, result As Integer
            result = GetCommModemStatus(SerialNative.PortHandle, modemStatus)
            ' The same bit test as CDStatus applies here, with 64.
            If (modemStatus And SerialNative.ModemRingOn) = SerialNative.ModemRingOn Then Return 1 Else Return 0
ErrorHandler:
            Return 0
        End Get
    End Property

    <DefaultValueAttribute("0")>
    Public ReadOnly Property DSRStatus() As Integer
        Get
            On Error GoTo ErrorHandler
            Dim modemStatus, result As Integer
            result = GetCommModemStatus(SerialNative.PortHandle, modemStatus)
            ' The same bit test applies here, with 32.
            If (modemStatus And SerialNative.ModemDsrOn) = SerialNative.ModemDsrOn Then Return 1 Else Return 0
ErrorHandler:
            Return 0
        End Get
    End Property

    <DefaultValueAttribute("0")>
    Public ReadOnly Property CTSStatus() As Short
        Get
            On Error GoTo ErrorHandler
            Dim modemStatus, result As Integer
            ' Each status property makes its own GetCommModemStatus call. Reading two of them one
            ' after the other can therefore reflect two different moments on the line.
            result = GetCommModemStatus(SerialNative.PortHandle, modemStatus)
            ' The same bit test applies here, with 16. The result is narrowed to Short for
            ' this property.
            If (modemStatus And SerialNative.ModemCtsOn) = SerialNative.ModemCtsOn Then Return 1 Else Return 0
ErrorHandler:
            Return 0
        End Get
    End Property

    ' AvailDataCount is the count of the current data

    <DefaultValueAttribute(0)>
    Public ReadOnly Property AvailDataCount() As Integer
        Get
            ' _pollAllowed stays False while the queue is queried and is set back to True
            ' afterwards. The other buffer members follow the same pattern.
            _pollAllowed = False
            ' If GetInputQueueLength throws, _pollAllowed stays False, since no Finally block sets
            ' it back.
            _availableCount = SerialNative.GetInputQueueLength()
            _pollAllowed = True
            Return _availableCount
        End Get
    End Property
    ' default 9600
    <DefaultValueAttribute(9600)>
    Public Property BaudRate() As Integer
        Get
            Return _baudRateValue
        End Get
        Set(ByVal value As Integer)
            ' DefaultValueAttribute only tells designers and serializers which value counts as the
            ' default. The field initializer is what actually gives 9600.
            _baudRateValue = value
        End Set
    End Property

    <DefaultValueAttribute(5)>
    Public Property TimeOutInterval() As Integer
        Get
            ' Dividing by ten undoes the setter's scaling: setting 7 stores 70, and this returns
            ' 7.
            Return _timeoutTenths \ 10
        End Get
        Set(ByVal value As Integer)
            ' Values below 1, including 0 and negatives, become one interval: setting 0 stores 10
            ' and reads back 1. VB checks the multiply for overflow, so any value above 214748364
            ' throws OverflowException and leaves the field unchanged.
            If value < 1 Then
                _timeoutTenths = 10
            Else
                _timeoutTenths = value * 10
            End If
        End Set
    End Property

    ''' <summary>
    ''' Connected and IsConnected both read SerialNative.IsPortOpen, so they always agree.
    ''' </summary>
    Public ReadOnly Property Connected() As Boolean
        Get
            Return SerialNative.IsPortOpen
        End Get
    End Property

    ' DataBits : default 8
    <DefaultValueAttribute(4)>
    Public Property DataBits() As enumDataBits
        Get
            Return _dataBitsValue
        End Get
        Set(ByVal value As enumDataBits)
            _dataBitsValue = value
        End Set
    End Property
    ' Flowcontrol : default is none
    <DefaultValueAttribute(0)>
    Public Property FlowControl() As enumFlowControl
        Get
            Return _flowControlValue
        End Get
        Set(ByVal value As enumFlowControl)
            _flowControlValue = value
        End Set
    End Property
    <DefaultValueAttribute(16384)>
    Public Property InputQ() As Integer
        Get
            Return _inputBufferSize
        End Get
        Set(ByVal value As Integer)
            _inputBufferSize = value
        End Set
    End Property
    <DefaultValueAttribute(False)>
    Public ReadOnly Property IsConnected() As Boolean
        Get
            Return SerialNative.IsPortOpen
        End Get
    End Property
    Public ReadOnly Property InputData() As Byte()
        Get
            ' The queue length is read before IsPortOpen is checked. When the port is open, the
            ' array from ReadBytes replaces the preallocated one, so the caller gets whatever
            ' length ReadBytes produces.
            _availableCount = SerialNative.GetInputQueueLength()
            ' VB array bounds are inclusive, so this allocates count bytes. When the port is
            ' closed, the count is 0 and this empty array is what the caller gets.
            Dim data(_availableCount - 1) As Byte
            If SerialNative.IsPortOpen Then
                _pollAllowed = False
                data = SerialNative.ReadBytes(_availableCount)
                _pollAllowed = True
            End If
            Return data
        End Get
    End Property
    <DefaultValueAttribute(0)>
    Public Property RThreshold() As Integer
        Get
            ' Only this property reads or writes _readThreshold in this code.
            Return _readThreshold
        End Get
        Set(ByVal value As Integer)
            _readThreshold = value
        End Set
    End Property
    ' use this method when the output data is byte Array.
    Public WriteOnly Property OutputData() As Byte()
        Set(ByVal value() As Byte)
            ' With the port closed, the bytes are dropped with no error or event. With the port
            ' open, value must not be Nothing, because its Length is read.
            If SerialNative.IsPortOpen Then
                ' The bytes are written straight from value, so any length goes out and
                ' SerialNative.ReceiveBuffer keeps what it holds.
                Dim written As Integer
                _pollAllowed = False
                ' This calls SerialNative.WriteFile rather than this class's own WriteFile,
                ' passing 0 for the overlapped argument. The count returned in written is not
                ' checked, so a short write is not reported here.
                SerialNative.WriteFile(SerialNative.PortHandle, value, value.Length, written, 0)
                _pollAllowed = True
            End If
        End Set
    End Property

    ' use this to set output buffer 
    Public WriteOnly Property OutputStringData() As String
        Set(ByVal value As String)
            ' The string is encoded as Latin-1. For example, "Aé€" becomes bytes 65, 233 and 63. A
            ' Nothing string makes GetBytes throw ArgumentNullException when the port is open;
            ' when it is closed, the value is ignored before encoding.
            If SerialNative.IsPortOpen Then
                ' Each character up to 255 becomes that one byte, any other becomes "?", and any
                ' length is sent, through OutputData.
                OutputData = System.Text.Encoding.GetEncoding(28591).GetBytes(value)
            End If
        End Set

    End Property

    ' OuputQ 
    <DefaultValueAttribute(16384)>
    Public Property OutputQ() As Integer
        Get
            Return _outputBufferSize
        End Get

        Set(ByVal value As Integer)
            _outputBufferSize = value
        End Set
    End Property
    '   Parity : default is none
    <DefaultValueAttribute(0)>
    Public Property Parity() As enumParity
        Get
            Return _parityValue
        End Get
        Set(ByVal value As enumParity)
            _parityValue = value
        End Set
    End Property

    ' Set Port Number : COM1, COM2, COM3, COM4, ..., default is COM1
    <DefaultValueAttribute("COM1")>
    Public Property Port() As String
        Get
            Return _portName
        End Get
        Set(ByVal value As String)

            ' Any string is stored as is, including Nothing or an empty string. No COMn format is
            ' enforced here.
            _portName = value
        End Set
    End Property

#End Region

End Class
End Namespace
