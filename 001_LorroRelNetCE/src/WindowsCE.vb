' Wraps a serial port on Windows CE for a host that sets properties and listens for events. Port
' settings are stored in private fields through plain properties, and coredll.dll entry points are
' declared for the native port calls. Line status, data transfer and transfer progress go through
' SerialNative, which holds the port handle, the open flag and the transfer flags. The caller sets
' the port settings, opens the port by setting PortOpen to True, moves bytes with InputData and
' OutputData, and starts a file transfer with XferStart, which needs an open port and no transfer
' already running. XferStop then raises the stop flags read by the transfer, and the XferCurr
' properties report its progress.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Threading

Partial Public Class WindowsCE

    Private m_bFirstOpen As Boolean = True
    Private m_bSetBuffer As Boolean = False
    Private m_bStopMonitor As Boolean = True
    Private StatusThreadRunning As Boolean
    ''' <summary>
    ''' m_bStopTimeout is cleared by XferStart just before the timeout thread is started for the
    ''' first time.
    ''' </summary>
    Private m_bStopTimeout As Boolean

#Region "Public Declarations"

    Public Event OnComm As OnCommEventHandler
    Public Event CTSChanged As CTSChangedEventHandler
    Public Event DSRChanged As DSRChangedEventHandler
    Public Event RingChanged As RingChangedEventHandler
    Public Event CDChanged As CDChangedEventHandler
    Public Event HasWarning As HasWarningEventHandler
    ''' <summary>
    ''' HasError carries a message string. PortOpen and XferStart raise it when a request cannot be
    ''' carried out.
    ''' </summary>
    Public Event HasError As HasErrorEventHandler
    Public Event DoInit As DoInitEventHandler
    Public Event StartFile As StartFileEventHandler
    Public Event OneBlockDone As OneBlockDoneEventHandler
    Public Event FinishFile As FinishFileEventHandler
    Public Event FinishTransfer As FinishTransferEventHandler
    ''' <summary>
    ''' XferStart raises AbortTransfer whenever it refuses a start request or fails to prepare the
    ''' file list.
    ''' </summary>
    Public Event AbortTransfer As AbortTransferEventHandler

#End Region

#Region "Private Declaraions"

    Private Const c_Device As String = "System Data\\USB NC"

    ''' <summary>
    ''' The starting values of the settings fields below are the real defaults. The DefaultValue
    ''' attributes on the properties are only designer and serializer metadata and do not set any
    ''' field.
    ''' </summary>
    Private m_BaudRate As Integer = 9600

    Private m_Binary As Boolean
    Private m_DataBits As enumDataBits = enumDataBits.db8Bits
    Private m_FlowControl As enumFlowControl = enumFlowControl.fcNone
    ''' <summary>
    ''' InputQ and OutputQ start at 0 until they are assigned, even though their properties carry
    ''' DefaultValue(16384).
    ''' </summary>
    Private m_InputQ As Integer
    Private m_OutputQ As Integer
    Private m_Parity As enumParity = enumParity.pNone
    ''' <summary>
    ''' The starting port name is read from the message table when the object is constructed, not
    ''' taken from the property's DefaultValue attribute.
    ''' </summary>
    Private m_Port As String = Messages.GetString(1635)
    Private m_StopBits As enumStopBits = enumStopBits.sb1Bit
    Private m_PortOpen As Boolean
    Private m_AvailByteCount As Integer
    ''' <summary>
    ''' 17 and 19 are the ASCII DC1 and DC3 control codes, which are conventionally used as XON and
    ''' XOFF in software flow control.
    ''' </summary>
    Private m_XoffChar As Byte = 19
    Private m_XonChar As Byte = 17
    Private m_iTimeout As Integer
    Private m_LineControl As Integer
    Private m_DownCRC As Short
    Private m_ccitt As Boolean

    Private m_RThreshold As Integer

    ''' <summary>
    ''' These two fields back XferMode and XferProtocol, which store any enum value without checking
    ''' it.
    ''' </summary>
    Private m_enumState As enumAction
    Private m_enumProtocol As enumProtocol

    Private m_sFilename As String

    Private m_bXferStart As Boolean
    Private m_bStopFileTransmission As Boolean
    Private m_bEndFileTransmission As Boolean
    Private m_bCreateDat As Boolean
    Private m_bfilecompleted As Boolean
    Private m_iFileSize As Integer
    Private m_bRetry As Boolean
    Private m_iBytesTotal As Integer
    Private m_iThreshold As Integer
    Private m_iBlockSize As Integer
    Private m_bResendBlock As Boolean
    Private CHECK_SIZE As Integer
    Private buffer_nonempty As Boolean
    Private cb_block_nr As Integer
    Private block_length As Integer
    Private START_CHAR_128 As Byte
    Private START_CHAR_1K As Byte
    Private read_count As Integer
    Private m_bHandshake As Boolean
    Private TotalByteReceived As Integer
    Private m_RTS As Integer

    ''' <summary>
    ''' A new m_XferThread is created for each transfer. m_TimeoutThread is created once and kept
    ''' for the life of the object.
    ''' </summary>
    Private m_XferThread As Thread
    Private StatusThread As Thread
    Private m_TimeoutThread As Thread

    Private m_bPortOpened As Boolean = False
    ''' <summary>
    ''' m_bTimeoutStarted keeps XferStart from creating a second timeout thread.
    ''' </summary>
    Private m_bTimeoutStarted As Boolean = False
    ''' <summary>
    ''' m_bPortIdle is cleared while a property is touching the port and set again afterwards.
    ''' PortOpen leaves it False after closing, and XferStop sets it to True.
    ''' </summary>
    Private m_bPortIdle As Boolean
    Private m_bCountTimeout As Boolean
    Private m_bTimedOut As Boolean
    Private StatusbarDCD As Boolean
    Private StatusbarCTS As Boolean
    Private StatusbarDSR As Boolean
    Private StatusbarRI As Boolean
#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Native Windows CE port and file calls from coredll.dll. Handles are passed as 32-bit Integer
    ''' values. Auto lets the runtime choose the character set for String arguments.
    ''' </summary>
    Private Declare Auto Function BuildCommDCB Lib "coredll.dll" ( _
       ByVal lpDef As String, ByRef lpDCB As DCB) As Integer
    Private Declare Function ClearCommBreak Lib "coredll.dll" ( _
       ByVal hCommDev As Integer) As Boolean
    Private Declare Function ClearCommError Lib "coredll.dll" ( _
       ByVal hFile As Integer, ByRef lpErrors As Integer, _
       ByRef lpStat As COMSTAT) As Integer
    Private Declare Function CloseHandle Lib "coredll.dll" ( _
       ByVal hObject As Integer) As Boolean
    Private Declare Auto Function CreateEvent Lib "coredll.dll" ( _
        ByVal lpEventAttributes As Integer, ByVal bManualReset As Integer, _
        ByVal bInitialState As Integer, ByVal lpName As String) As Integer
    Private Declare Auto Function CreateFile Lib "coredll.dll" ( _
      ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, _
      ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As Integer, _
      ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, _
      ByVal hTemplateFile As Integer) As Integer
    Private Declare Function EscapeCommFunction Lib "coredll.dll" ( _
      ByVal hFile As Integer, ByVal dwFunc As Integer) As Boolean
    Private Declare Auto Function GetDefaultCommConfig Lib "coredll.dll" ( _
      ByVal lpszName As String, ByRef lpCC As COMMCONFIG, ByRef lpdwSize As Integer) As Boolean
    Private Declare Function GetFileSize Lib "coredll.dll" ( _
      ByVal hFile As Integer, ByRef lpFileSizeHigh As Integer) As Integer
    Private Declare Function SetFilePointer Lib "coredll.dll" ( _
      ByVal hFile As Integer, ByVal lDistanceToMove As Integer, _
      ByVal lpDistanceToMoveHigh As Integer, ByVal dwMoveMethod As Integer) As Integer
    Private Declare Function GetCommModemStatus Lib "coredll.dll" ( _
      ByVal hFile As Integer, ByRef lpModemStat As Integer) As Boolean
    Private Declare Function GetCommState Lib "coredll.dll" ( _
       ByVal hFile As Integer, ByRef lpDCB As DCB) As Integer
    Private Declare Function GetCommTimeouts Lib "coredll.dll" ( _
      ByVal hFile As Integer, ByRef lpCommTimeouts As COMMTIMEOUTS) As Integer
    Private Declare Function GetOverlappedResult Lib "coredll.dll" (ByVal hFile As Integer, ByRef lpOverlapped As OVERLAPPED, ByRef lpNumberOfBytesTransferred As Integer, ByVal bWait As Integer) As Integer
    Private Declare Function PurgeComm Lib "coredll.dll" ( _
       ByVal hFile As Integer, _
       ByVal dwFlags As Integer) As Integer
    ''' <summary>
    ''' The Out attribute on the ByVal array makes the marshaler copy the bytes written by the
    ''' native call back into the managed buffer.
    ''' </summary>
    Private Declare Function ReadFile Lib "coredll.dll" ( _
       ByVal hFile As Integer, <Out()> ByVal lpBuffer() As Byte, _
       ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, _
       ByRef E As OVERLAPPED) As Integer
    Private Declare Function SetCommBreak Lib "coredll.dll" ( _
       ByVal nPort As Integer) As Boolean
    Private Declare Function SetCommMask Lib "coredll.dll" (ByVal hFile As Integer, ByVal dwEvtMask As Integer) As Integer
    Private Declare Function SetCommState Lib "coredll.dll" ( _
       ByVal hFile As Integer, ByRef lpDCB As DCB) As Integer
    Private Declare Function SetCommTimeouts Lib "coredll.dll" ( _
      ByVal hFile As Integer, ByRef lpCommTimeouts As COMMTIMEOUTS) As Integer
    Private Declare Function SetEvent Lib "coredll.dll" ( _
      ByVal hEvent As Integer) As Boolean
    Private Declare Function SetupComm Lib "coredll.dll" ( _
       ByVal hFile As Integer, ByVal dwInQueue As Integer, ByVal dwOutQueue As Integer) As Integer
    Private Declare Sub Sleep Lib "coredll.dll" ( _
      ByVal dwms As Integer)
    ''' <summary>
    ''' This is declared under the name WaitForCommEvent, but Alias binds it to the native
    ''' WaitCommEvent export.
    ''' </summary>
    Private Declare Function WaitForCommEvent Lib "coredll.dll" Alias "WaitCommEvent" (ByVal hFile As Integer, ByRef lpEvtMask As EventMask, ByVal lpOverlapped As OVERLAPPED) As Integer
    Private Declare Function WaitForSingleObject Lib "coredll.dll" ( _
        ByVal hHandle As Integer, ByVal dwMilliseconds As Integer) As Integer
    Private Declare Function WriteFile Lib "coredll.dll" ( _
       ByVal hFile As Integer, ByVal lpBuffer() As Byte, _
       ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, _
       ByRef lpOverlapped As Integer) As Integer

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Returns 1 when the carrier-detect bit is set in the live modem status, and 0 otherwise. The
    ''' hardware is queried on every read, with no caching.
    ''' </summary>
    <DefaultValue("0")> _
    Public ReadOnly Property CDStatus() As Integer
        Get
            Dim lStatus As Integer
            Dim lRet As Integer
            ' Any runtime error raised by the query jumps to ErrorHandler and reports 0, so
            ' callers cannot tell a failure from a low line.
            On Error GoTo ErrorHandler
            ' The Boolean result of the call does not decide the return value. Only the bits left
            ' in lStatus do.
            lRet = CInt(GetCommModemStatus(SerialNative.PortHandle, lStatus))
            ' ANDing with the mask and comparing the result to the mask is True only when every
            ' bit of the mask is present in lStatus. The three properties below use the same test.
            If (lStatus And SerialNative.ModemRlsdOn) = SerialNative.ModemRlsdOn Then
                Return 1
            End If
            Return 0
ErrorHandler:
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Returns 1 while the ring-indicator bit is set, using the same query and error handling as
    ''' CDStatus.
    ''' </summary>
    <DefaultValue("0")> _
    Public ReadOnly Property RingStatus() As Integer
        Get
            Dim lStatus As Integer
            Dim lRet As Integer
            On Error GoTo ErrorHandler
            lRet = CInt(GetCommModemStatus(SerialNative.PortHandle, lStatus))
            If (lStatus And SerialNative.ModemRingOn) = SerialNative.ModemRingOn Then
                Return 1
            End If
            Return 0
ErrorHandler:
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Returns 1 while the DSR bit is set, and 0 on a clear bit or on any runtime error.
    ''' </summary>
    <DefaultValue("0")> _
    Public ReadOnly Property DSRStatus() As Integer
        Get
            Dim lStatus As Integer
            Dim lRet As Integer
            On Error GoTo ErrorHandler
            lRet = CInt(GetCommModemStatus(SerialNative.PortHandle, lStatus))
            If (lStatus And SerialNative.ModemDsrOn) = SerialNative.ModemDsrOn Then
                Return 1
            End If
            Return 0
ErrorHandler:
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' This property returns Short, while its three siblings return Integer. Its values are still
    ''' only 1 or 0.
    ''' </summary>
    <DefaultValue("0")> _
    Public ReadOnly Property CTSStatus() As Short
        Get
            Dim lStatus As Integer
            Dim lRet As Integer
            On Error GoTo ErrorHandler
            lRet = CInt(GetCommModemStatus(SerialNative.PortHandle, lStatus))
            If (lStatus And SerialNative.ModemCtsOn) = SerialNative.ModemCtsOn Then
                Return 1
            End If
            Return 0
ErrorHandler:
            Return 0
        End Get
    End Property

    <DefaultValue(0)> _
    Public ReadOnly Property AvailDataCount() As Integer
        Get
            ' m_bPortIdle is False only while the port is accessed and is set back to
            ' True afterwards. The read, write and XferStop members follow the same pattern.
            m_bPortIdle = False
            ' The count is also kept in m_AvailByteCount, which InputData overwrites on its own
            ' reads.
            m_AvailByteCount = SerialNative.GetInputQueueLength()
            m_bPortIdle = True
            Return m_AvailByteCount
        End Get
    End Property

    ''' <summary>
    ''' BaudRate and the other settings setters below only store the value. None of them touches the
    ''' port handle.
    ''' </summary>
    <DefaultValue(9600)> _
    Public Property BaudRate() As Integer
        Get
            Return m_BaudRate
        End Get
        Set(ByVal value As Integer)
            m_BaudRate = value
        End Set
    End Property

    ''' <summary>
    ''' Connected and IsConnected both report SerialNative.IsPortOpen directly, so the two always
    ''' agree.
    ''' </summary>
    Public ReadOnly Property Connected() As Boolean
        Get
            Return SerialNative.IsPortOpen
        End Get
    End Property

    <DefaultValue(4)> _
    Public Property DataBits() As enumDataBits
        Get
            Return m_DataBits
        End Get
        Set(ByVal value As enumDataBits)
            m_DataBits = value
        End Set
    End Property

    <DefaultValue(0)> _
    Public Property FlowControl() As enumFlowControl
        Get
            Return m_FlowControl
        End Get
        Set(ByVal value As enumFlowControl)
            m_FlowControl = value
        End Set
    End Property

    <DefaultValue(16384)> _
    Public Property InputQ() As Integer
        Get
            Return m_InputQ
        End Get
        Set(ByVal value As Integer)
            m_InputQ = value
        End Set
    End Property

    <DefaultValue(False)> _
    Public ReadOnly Property IsConnected() As Boolean
        Get
            Return SerialNative.IsPortOpen
        End Get
    End Property

    Public ReadOnly Property InputData() As Byte()
        Get
            m_AvailByteCount = SerialNative.GetInputQueueLength()
            ' VB sizes arrays by upper bound, so this array is m_AvailByteCount bytes long.
            ' When the port is closed, the count is 0 and the caller receives this empty array.
            Dim buffer(m_AvailByteCount - 1) As Byte
            If SerialNative.IsPortOpen Then
                m_bPortIdle = False
                ' ReadBytes returns its own array, which replaces the pre-sized one. It is passed
                ' the count taken above, so it asks only for the bytes queued at that moment.
                buffer = SerialNative.ReadBytes(m_AvailByteCount)
                m_bPortIdle = True
            End If
            Return buffer
        End Get
    End Property

    ''' <summary>
    ''' The threshold is stored as given, with no range check.
    ''' </summary>
    <DefaultValue(0)> _
    Public Property RThreshold() As Integer
        Get
            Return m_RThreshold
        End Get
        Set(ByVal value As Integer)
            m_RThreshold = value
        End Set
    End Property

    Public WriteOnly Property OutputData() As Byte()
        Set(ByVal value As Byte())
            If SerialNative.IsPortOpen Then
                ' The bytes are written straight from value, so any length goes out and
                ' SerialNative.ReceiveBuffer keeps what it holds. When the port is closed,
                ' nothing is sent and no error is raised.
                Dim written As Integer
                m_bPortIdle = False
                ' Passing 0 as the last argument means no overlapped structure, so the write is
                ' synchronous. written receives the count reported by the driver and is discarded
                ' when the setter ends. A Nothing value throws at value.Length while the port is
                ' open.
                SerialNative.WriteFile(SerialNative.PortHandle, value, value.Length, written, 0)
                m_bPortIdle = True
            End If
        End Set
    End Property

    Public WriteOnly Property OutputStringData() As String
        Set(ByVal value As String)
            If SerialNative.IsPortOpen Then
                ' Each character up to 255 becomes that one byte, any other becomes "?", and
                ' any length is sent, through OutputData.
                OutputData = System.Text.Encoding.GetEncoding(28591).GetBytes(value)
            End If
        End Set
    End Property

    <DefaultValue(16384)> _
    Public Property OutputQ() As Integer
        Get
            Return m_OutputQ
        End Get
        Set(ByVal value As Integer)
            m_OutputQ = value
        End Set
    End Property

    <DefaultValue(0)> _
    Public Property Parity() As enumParity
        Get
            Return m_Parity
        End Get
        Set(ByVal value As enumParity)
            m_Parity = value
        End Set
    End Property

    ''' <summary>
    ''' This property returns whatever string was last assigned, with no validation of the port
    ''' name.
    ''' </summary>
    <DefaultValue("COM1")> _
    Public Property Port() As String
        Get
            Return m_Port
        End Get
        Set(ByVal value As String)
            m_Port = value
        End Set
    End Property

    <DefaultValue(0)> _
    Public Property StopBits() As enumStopBits
        Get
            Return m_StopBits
        End Get
        Set(ByVal value As enumStopBits)
            m_StopBits = value
        End Set
    End Property

    ''' <summary>
    ''' Setting True opens the port unless it is already open. In that case HasError is raised and
    ''' the existing connection is left as it is. Setting False closes the port.
    ''' </summary>
    Public WriteOnly Property PortOpen() As Boolean
        Set(ByVal value As Boolean)
            ' m_PortOpen records the request even when an open request is refused because the port
            ' is already open.
            m_PortOpen = value
            If m_PortOpen Then
                If SerialNative.IsPortOpen Then
                    RaiseEvent HasError(Messages.GetString(113))
                Else
                    OpenCommPort()
                End If
            Else
                ' After CloseCommPort, the handle and open flag are forced to the closed state
                ' whatever CloseCommPort did. IsPortOpen and Connected then read False.
                CloseCommPort()
                SerialNative.PortHandle = -1
                SerialNative.IsPortOpen = False
                ' The idle flag is left False after closing, so it reads as not idle while no port
                ' is open.
                m_bPortIdle = False
            End If
        End Set
    End Property

    <DefaultValue(0)> _
    Public Property XferMode() As enumAction
        Get
            Return m_enumState
        End Get
        Set(ByVal value As enumAction)
            m_enumState = value
        End Set
    End Property

    <DefaultValue(0)> _
    Public Property XferProtocol() As enumProtocol
        Get
            Return m_enumProtocol
        End Get
        Set(ByVal value As enumProtocol)
            m_enumProtocol = value
        End Set
    End Property

    ''' <summary>
    ''' Setting False only stores the flag and does not stop a running transfer. XferStop is the
    ''' member that sets the stop request.
    ''' </summary>
    Public WriteOnly Property XferStart() As Boolean
        Set(ByVal value As Boolean)
            m_bXferStart = value
            If value Then
                ' Three outcomes are possible. With a closed port, an error is raised and the
                ' transfer is aborted. With a transfer already running, an error is raised and the
                ' transfer flag is left True, so that transfer continues. Otherwise the file list
                ' is prepared and the worker starts.
                If Not SerialNative.IsPortOpen Then
                    RaiseEvent HasError(m_Port & Messages.GetString(174))
                    RaiseEvent AbortTransfer()
                    SerialNative.TransferInProgress = False
                ElseIf SerialNative.TransferInProgress Then
                    RaiseEvent HasError(Messages.GetString(209))
                    RaiseEvent AbortTransfer()
                Else
                    ' TransferInProgress is set before GetFilenames, so the transfer already counts
                    ' as active while it is being prepared. A failed preparation clears the
                    ' flag again before AbortTransfer is raised.
                    SerialNative.TransferInProgress = value
                    ' When GetFilenames returns False, no threads are started and the in-progress
                    ' flag ends up False.
                    If Not GetFilenames() Then
                        SerialNative.TransferInProgress = False
                        RaiseEvent AbortTransfer()
                        SerialNative.TransferInProgress = False
                    ElseIf SerialNative.TransferInProgress Then
                        ' Status and abort flags from any previous transfer are reset before
                        ' the worker starts. A stale StopRequested would otherwise end the new
                        ' transfer at once.
                        SerialNative.StatusText = ""
                        SerialNative.StopRequested = False
                        ' GC.Collect runs a blocking full collection on the caller's thread, so
                        ' this setter returns only after it completes.
                        GC.Collect()
                        ' TransferInProgress is set to True again just before the worker starts,
                        ' even though it was already set above.
                        SerialNative.TransferInProgress = True
                        ' The timeout thread is created only once and outlives individual
                        ' transfers; later transfers reuse it. m_bStopTimeout is cleared before
                        ' Start so the new thread does not see a stop request left from
                        ' earlier.
                        If Not m_bTimeoutStarted Then
                            m_TimeoutThread = New Thread(AddressOf Timeout)
                            m_bTimeoutStarted = True
                            m_bStopTimeout = False
                            m_TimeoutThread.Start()
                        End If
                        ' m_bCountTimeout is set to True for every transfer, including those that
                        ' reuse the timeout thread created by an earlier one.
                        m_bCountTimeout = True
                        ' Start returns at once, so the setter does not wait for DoTransfer. The
                        ' reference to any previous worker thread is replaced here.
                        m_XferThread = New Thread(AddressOf DoTransfer)
                        m_XferThread.Start()
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Setting True asks the running transfer to stop by setting both the local flag and
    ''' SerialNative.StopRequested, without waiting for the worker to finish. Setting False clears
    ''' both flags.
    ''' </summary>
    Public WriteOnly Property XferStop() As Boolean
        Set(ByVal value As Boolean)
            m_bStopFileTransmission = value
            SerialNative.StopRequested = value
            ' The port is marked idle whichever value is assigned.
            m_bPortIdle = True
        End Set
    End Property

    Public ReadOnly Property XferCurrFileSize() As Integer
        Get
            ' The file size, byte count and file name below are read from SerialNative and describe
            ' the transfer currently in progress.
            Return SerialNative.CurrentFileSize
        End Get
    End Property

    ''' <summary>
    ''' This is the number of bytes moved so far in the current file, to be compared with
    ''' XferCurrFileSize for progress.
    ''' </summary>
    Public ReadOnly Property XferCurrBytes() As Integer
        Get
            Return SerialNative.BytesTransferred
        End Get
    End Property

    Public ReadOnly Property XferCurrFileName() As String
        Get
            Return SerialNative.CurrentFileName
        End Get
    End Property

#End Region

End Class
