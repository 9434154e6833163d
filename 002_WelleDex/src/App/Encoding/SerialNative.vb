' Declares Win32-style serial-port and file calls bound to coredll.dll, and holds the module-level
' state and fixed byte buffers that the helpers here move data between. Port helpers
' (ClearReceiveQueue, GetInputQueueLength, ReadBytes, FillRxBuffer, WriteChunks) act on
' PortHandle. File helpers (ReadBlocks, WriteBlocks) act on FileHandle. Both handles must already
' be open before any helper runs. ReadBlocks fills ReceiveBuffer or TransmitBuffer from the file,
' WriteBlocks sends TransmitBuffer to the file, and WriteChunks sends ReceiveBuffer to the port;
' ComputeCrc16 and the CRC-32 trio checksum those same buffers. CRC-32 needs BuildCrc32Table
' first, then UpdateCrc32 once per piece with the running value, then FinalizeCrc32.
Imports System.Runtime.InteropServices

Namespace App.Encoding
Module SerialNative
#Region " P/Invoke "
    Friend ReadOverlapped As Overlapped
    ''' <summary>
    ''' Single-bit masks for the status word that GetCommModemStatus fills; test one line with And,
    ''' e.g. a status of 48 has both ModemCtsOn (16) and ModemDsrOn (32) set.
    ''' </summary>
    Friend Const ModemCtsOn = 16L
    Friend Const ModemDsrOn = 32L
    Friend Const ModemRingOn = 64L
    Friend Const ModemRlsdOn = 128L
    ''' <summary>
    ''' Single-bit event masks in the form SetCommMask takes; they are combined with Or to watch
    ''' several events at once.
    ''' </summary>
    Friend Const EventRxChar = 1
    Friend Const EventRxFlag = 2
    Friend Const EventTxEmpty = 4
    Friend Const EventCts = 8
    Friend Const EventDsr = 16
    Friend Const EventRlsd = 32
    Friend Const EventBreak = 64
    Friend Const EventError = 128
    Friend Const EventRing = 256
    Friend Const EventPrinterError = 512
    ''' <summary>
    ''' 1023 is the sum of the ten masks above (1 + 2 + ... + 512), so passing it selects every
    ''' event at once.
    ''' </summary>
    Friend Const EventAll = 1023
    ''' <summary>
    ''' Handle of the open serial port, used by every port helper below; it stays 0 until code
    ''' elsewhere stores a handle from CreateFile.
    ''' </summary>
    Friend PortHandle As Integer
    Friend PortFlags As Integer
    Friend PortMode As Integer
    ''' <summary>
    ''' Scratch array that ReadBlocks, WriteBlocks and WriteChunks each reallocate per piece, so
    ''' after any call it holds only the last piece handled, sized to that piece.
    ''' </summary>
    Friend ChunkBuffer() As Byte
    ''' <summary>
    ''' Written by ComputeCrc16: the full 16-bit result, plus its low and high bytes split out for
    ''' sending.
    ''' </summary>
    Friend Crc16Value As Integer
    Friend CrcLowByte As Byte
    Friend CrcHighByte As Byte
    Friend CommValue1 As Integer
    Friend CommValue2 As Integer
    '
    Friend CommText1 As String
    Friend CommValue3 As Integer
    '
    Friend Const ReadChunkSize = 1200
    '
    Friend Const WriteChunkSize = 1200
    Friend CommValue4 As Integer
    'Only one of the following may be selected.
    Friend Const OneStopBit = 1 'One stop bit.
    Friend Const OneHalfStopBits = 2 'One and one-half stop bit.
    Friend Const TwoStopBits = 4 'Two stop bits.
    'Parity: Only one of the following may be selected
    Friend Const MarkParityFlag = 8 'Enables mark parity.
    Friend Const SpaceParityFlag = 16 'Enables space parity.
    'Framing error: Only one of the following may be selected
    Friend Const FramingMarkSpace = 32 'Enables framing error on RD when using mark or space parity
    Friend Const FramingOddEven = 64 'Enables framing error on RD when using odd or even parity
    Friend Const FramingOdd = 128 'Enables framing error on RD when using odd parity
    'Software flow control: Only one of the following may be selected
    Friend Const FlowCtsRts = 256 'Enables flow control using CTS and RTS
    Friend Const FlowOutCts = 512 'Enables output flow control using CTS and transmission stops when the CTS signal is dropped
    Friend Const FlowRts = 1024 'Enables flow control using RTS
    Friend Const FlowDtr = 2048 'Enables flow control using DTR
    Friend Const FlowOutDsr = 4096 'Enables output flow control using DSR and transmission stops when the DSR signal is dropped
    Friend Const FlowOutXonXoff = 8192 'Enables output flow control using XON/XOFF
    Friend Const FlowInXonXoff = 16384 'Enables input flow control using XON/XOFF.
    '

    ''''''dcb struct
    Friend Const DcbFlag16 = 16
    Friend Const DcbFlag32 = 32
    ''' <summary>
    ''' Equals DcbFlag16 Or DcbFlag32 (16 + 32), so it covers both bits together.
    ''' </summary>
    Friend Const DcbFlag48 = 48
    Friend Const DcbFlag4096 = 4096
    Friend Const DcbFlag8192 = 8192
    Friend CommValue5 As Integer
    Friend CommValue6 As Integer
    '
    Friend CommText2 As String
    Friend CommObject1 As Object
    Friend CommObject2 As Object
    Friend CommValue7 As Integer
    Friend CommText3 As String
    Friend CommFlag1 As Boolean
    Friend FileHandle As Integer
    Friend CommText4 As String
    Friend CommByte1 As Byte
    Friend CommValue8 As Integer
    Friend CommValue9 As Integer


    '''''''Commtimeouts:
    Friend Const TimeoutMaxDword As Integer = &H80000000
    Friend Const ReadMultiplierSet = 0
    Friend Const WriteConstantSet = 1
    Friend Const ReadIntervalSet = 131072
    Friend Const ReadConstantSet = 1
    Friend Const WriteMultiplierSet = 2
    Friend Const ReadTimeoutUnused = 4 'MS Help : A value of zero indicates that interval or total time-out are not used for read operations.
    Friend Const WriteTotalUnused = 8 'MS Help : A value of zero indicates that total time-outs are not used for write operations. 
    Friend Const ReadTotalUnused = 16 'MS Help : A value of zero for both the ReadTotalTimeoutConstant and ReadTotalTimeoutMultiplier values indicates that total time-outs are not used for read operations.
    Friend Const WriteBothUnused = 32 'MS Help : A value of zero for both the WriteTotalTimeoutConstant and WriteTotalTimeoutMultiplier members indicates that total time-outs are not used for write operations.
    ''' <summary>
    ''' &amp;H2003F is ReadIntervalSet (&amp;H20000 = 131072) Or'd with &amp;H3F, which is 1 Or 2 Or
    ''' 4 Or 8 Or 16 Or 32, the six lower timeout bits above.
    ''' </summary>
    Friend Const TimeoutAllSet As Integer = &H2003F
    Friend Const GetIntervalTimeout = 1 'Specifies that the GetCommTimeouts function retrieves the set interval time-out.
    Friend Const GetTotalTimeout = 2 'Specifies that the GetCommTimeouts function retrieves the total time-out.

    Friend Const ProviderCode1 = 6
    Friend Const ProviderCode3 = 2
    Friend Const ProviderCode4 = 4
    Friend Const ProviderCode5 = 6
    Friend Const ProviderCode6 = 21
    Friend Const ProviderCode7 = 24
    Friend Const ProviderCode8 = 42
    Friend Const ProviderCode9 = 24
    Friend Const ProviderCode10 = 84
    Friend Const ProviderCode11 = 65
    Friend Const ProviderCode12 = 66
    Friend Const ProviderCode13 = 67
    Friend Const ProviderCode14 = 68
    Friend Const ListIndex0 = 0
    Friend Const ListIndex1 = 1
    Friend Const ListIndex2 = 2
    Friend Const ListIndex3 = 3
    Friend Const ListIndex4 = 4
    Friend Const ListIndex5 = 5
    Friend Const ListIndex6 = 6
    Friend Const ListIndex7 = 7
    Friend Const ListIndex8 = 8
    Friend Const ListIndex9 = 9
    Friend Const ListIndex10 = 10
    Friend Const ListIndex11 = 11
    Friend Const ListIndex12 = 12
    Friend Const ListIndex13 = 13
    Friend Const ListIndex14 = 14
    Friend Const ListIndex15 = 15
    Friend Const ListIndex16 = 16
    Friend Const ListIndex17 = 17
    Friend Const ListIndex18 = 18
    Friend Const ListIndex19 = 19
    Friend Const ZCrcE = 104
    Friend Const ZCrcG = 105
    Friend Const ZCrcQ = 106
    Friend Const ZCrcW = 107
    Friend Const ZRub0 = 108
    Friend Const ZRub1 = 109
    Friend Const GotOr = 256
    ''' <summary>
    ''' Each GotCrc value is GotOr plus the matching ZCrc value, e.g. 256 + 104 = 360 and 256 + 107
    ''' = 363.
    ''' </summary>
    Friend Const GotCrcE = 360
    Friend Const GotCrcG = 361
    Friend Const GotCrcQ = 362
    Friend Const GotCrcW = 363
    ''' <summary>
    ''' 272 is GotOr (256) plus 16.
    ''' </summary>
    Friend Const GotCan = 272
    Friend Const ReturnCode0 = 0
    Friend Const ReturnCodeMinus1 = -1
    Friend Const ReturnCodeMinus2 = -2
    Friend Const ReturnCodeMinus3 = -3
    Friend Const LevelThree = 3
    Friend Const LevelTwo = 2
    Friend Const LevelOne = 1
    Friend Const LevelZero = 0
    Friend Const ModeCode0 = 0
    Friend Const ModeCode1 = 1
    Friend Const ModeCode2 = 2
    Friend Const ModeCode3 = 3
    Friend Const ModeCode8 = 8
    Friend Const ModeCode9 = 9
    Friend Const OptionBit1 = 1
    Friend Const OptionBit2 = 2
    Friend Const OptionBit4 = 4
    Friend Const OptionBit8 = 8
    Friend Const OptionBit16 = 16
    Friend Const OptionBit32 = 32
    Friend Const OptionBit64 = 64
    Friend Const OptionBit128 = 128

    Friend Const MaskCode1 = 1
    Friend Const MaskCode2 = 8
    Friend Const MaskCode3 = 16
    Friend Const MaskCode4 = 24
    Friend Const MaskCode5 = 32
    Friend Const MaskCode6 = 2
    Friend Const MaskCode7 = 64
    Friend Const MaskCode8 = 128

    Friend Const TimeoutSection1 = 1
    Friend Const TimeoutSection2 = 2
    Friend Const TimeoutSection3 = 3
    Friend Const ConvertStep1 = 1
    Friend Const ConvertStep2 = 2
    Friend Const ConvertStep3 = 3
    Friend Const ConvertStep4 = 4
    Friend Const ConvertStep5 = 5
    Friend Const ConvertStep6 = 6
    Friend Const ConvertStep7 = 7

#End Region
#Region " Constants for IO "
    Friend Const IoCode5 = 5
    Friend Const IoCode15 = 15


    Friend Const CaretChar = 94
    Friend Const CarriageReturn = 13

    Friend Const SpaceChar = 32

    Friend Const DeleteChar = 127

    Friend Const Dc1Char = 17

    Friend Const LineFeed = 10
    '''''key combinations on PC keyboard
    Friend Const HashChar = 35

    Friend Const IoCode0 = 0
    Friend Const IoCode1 = 1
    Friend Const IoCode2 = 2
    Friend Const IoCode3 = 3
    Friend Const IoCode4 = 4
    Friend Const IoCode6 = 6
    Friend Const IoCode7 = 7
    Friend Const IoCode8 = 8
    Friend Const IoCode9 = 9
    Friend Const IoCode10 = 10
    Friend Const IoCode11 = 11
    Friend Const IoCode12 = 12
    Friend Const IoCode13 = 13
    Friend Const IoCode14 = 14
    Friend Const IoCode16 = 16
    Friend Const IoCode17 = 17
    Friend Const IoCode18 = 18
    Friend Const IoCode19 = 19
    Friend Const IoCode20 = 20
    Friend Const IoCode21 = 21
    Friend Const IoCode22 = 22
    Friend Const IoCode23 = 23
    Friend Const IoCode24 = 24
    Friend Const IoCode25 = 25
    Friend Const IoCode26 = 26
#End Region

#Region " PushPC MY P/Invoke "
    Friend Const InvalidFile = 0 'the file is 'invalid'
    Friend Const FileNone = 0
    ''' <summary>
    ''' Creation dispositions for CreateFile's creationDisposition argument; only one is passed per
    ''' call.
    ''' </summary>
    Friend Const CreateNew = 1
    Friend Const CreateAlways = 2
    Friend Const OpenExisting = 3
    ''' <summary>
    ''' Access bits for CreateFile's desiredAccess; Or them together to open for both reading and
    ''' writing.
    ''' </summary>
    Friend Const GenericRead As Integer = &H80000000
    Friend Const GenericWrite As Integer = &H40000000
    ''' <summary>
    ''' Not 0 sets all 32 bits, giving -1; a CreateFile result equal to this means the open failed,
    ''' unlike InvalidFile, which is 0.
    ''' </summary>
    Friend Const InvalidHandleValue As Integer = Not 0
    Friend Const WordMask As Integer = &HFFFF
    ''' <summary>
    ''' Flags for PurgeComm: PurgeTxClear drops queued output, PurgeRxClear drops unread input; they
    ''' can be Or'd to do both.
    ''' </summary>
    Friend Const PurgeTxClear = 4
    Friend Const PurgeRxClear = 8
    ''' <summary>
    ''' Bits that ClearCommError reports through its lpErrors argument; several can be set at once,
    ''' so test each with And.
    ''' </summary>
    Friend Const ErrorRxOver = 1
    Friend Const ErrorOverrun = 2
    Friend Const ErrorRxParity = 4
    Friend Const ErrorFrame = 8
    Friend Const ErrorBreak = 16
    Friend Const ErrorTxFull = 256
    ''' <summary>
    ''' Function codes for EscapeCommFunction that raise the RTS or DTR line.
    ''' </summary>
    Friend Const EscapeSetRts = 3
    Friend Const EscapeSetDtr = 5
    Friend Const DtrControlDisable = 0
    Friend Const DtrControlEnable = 1
    Friend Const RtsControlDisable = 0
    Friend Const RtsControlHandshake = 2
    Friend Const FileAttributeNormal = 128
    ''' <summary>
    ''' 1073741824 is &amp;H40000000, the same bit as GenericWrite, but it belongs in
    ''' flagsAndAttributes rather than desiredAccess, so the two must not be swapped.
    ''' </summary>
    Friend Const FileFlagOverlapped = 1073741824
    Friend Const DaysToUnixEpoch = 719163
    Friend Const SecondsPerDay = 86400
    Friend Const ValueOff = 0
    Friend Const ValueOn = 1
    Friend Const ProviderCode2 = 1
    Friend Const PhaseCode1 = 1
    Friend Const PhaseCode2 = 2
    Friend Const PhaseCode3 = 3
    Friend Const BaudOther = 524288


    Friend Const ServiceCode1 = 1
    Friend Const ServiceCode2 = 2
    Friend Const ServiceCode64 = 64
#End Region
    ''' <summary>
    ''' Handles are passed as 32-bit Integer, and Integer or Boolean results follow the Win32 rule
    ''' that nonzero means success; structures go ByRef so the native side can fill them.
    ''' </summary>
    Private Declare Function SetCommState Lib "coredll.dll" Alias "SetCommState" (ByVal hFile As Integer, ByRef lpDcb As DeviceControlBlock) As Integer
    Private Declare Function GetCommState Lib "coredll.dll" Alias "GetCommState" (ByVal hFile As Integer, ByRef lpDcb As DeviceControlBlock) As Integer
    ''' <summary>
    ''' Auto lets the runtime choose the string encoding for the definition text; CreateFile and
    ''' CreateEvent are declared the same way for their string arguments.
    ''' </summary>
    Private Declare Auto Function BuildCommDCB Lib "coredll.dll" Alias "BuildCommDCB" (ByVal definition As String, ByRef lpDcb As DeviceControlBlock) As Integer
    Private Declare Function SetupComm Lib "coredll.dll" Alias "SetupComm" (ByVal hFile As Integer, ByVal inQueueSize As Integer, ByVal outQueueSize As Integer) As Integer

    Private Declare Function SetCommTimeouts Lib "coredll.dll" Alias "SetCommTimeouts" (ByVal hFile As Integer, ByRef lpTimeouts As CommTimeouts) As Integer
    Private Declare Function GetCommTimeouts Lib "coredll.dll" Alias "GetCommTimeouts" (ByVal hFile As Integer, ByRef lpTimeouts As CommTimeouts) As Integer
    ''''''real time stat
    Private Declare Function ClearCommError Lib "coredll.dll" Alias "ClearCommError" (ByVal hFile As Integer, ByRef lpErrors As Integer, ByRef lpStat As CommStatus) As Integer
    ''' <summary>
    ''' Nonzero return means success; on failure GetLastError gives the reason, e.g. ErrorIoPending
    ''' (997).
    ''' </summary>
    Private Declare Function GetCommError Lib "coredll.dll" Alias "GetCommError" (ByVal hFile As Integer, ByRef lpStat As CommStatus) As Integer
    Private Declare Function GetLastError Lib "coredll.dll" Alias "GetLastError" () As Integer
    Private Declare Function PurgeComm Lib "coredll.dll" Alias "PurgeComm" (ByVal hFile As Integer, ByVal flags As Integer) As Integer
    Private Declare Function EscapeCommFunction Lib "coredll.dll" Alias "EscapeCommFunction" (ByVal hFile As Integer, ByVal functionCode As Integer) As Boolean

    ''' <summary>
    ''' Returns InvalidHandleValue (-1) on failure; securityAttributes and templateFile are Integer,
    ''' so 0 passes no pointer or template.
    ''' </summary>
    Private Declare Auto Function CreateFile Lib "coredll.dll" Alias "CreateFile" (ByVal fileName As String, ByVal desiredAccess As Integer, ByVal shareMode As Integer, ByVal securityAttributes As Integer, ByVal creationDisposition As Integer, ByVal flagsAndAttributes As Integer, ByVal templateFile As Integer) As Integer
    Private Declare Function CloseHandle Lib "coredll.dll" Alias "CloseHandle" (ByVal hObject As Integer) As Boolean

    ''' <summary>
    ''' GetCommModemStatus and WriteFile are Friend, so code outside this module can call them
    ''' directly; every other native call is reachable only through the helpers here.
    ''' </summary>
    Friend Declare Function GetCommModemStatus Lib "coredll.dll" Alias "GetCommModemStatus" (ByVal hFile As Integer, ByRef modemStat As Integer) As Boolean
    Private Declare Function SetEvent Lib "coredll.dll" Alias "SetEvent" (ByVal hEvent As Integer) As Boolean
    Private Declare Function WaitForSingleObject Lib "coredll.dll" Alias "WaitForSingleObject" (ByVal hHandle As Integer, ByVal milliseconds As Integer) As Integer
    Private Declare Function GetOverlappedResult Lib "coredll.dll" Alias "GetOverlappedResult" (ByVal hFile As Integer, ByRef lpOverlapped As Overlapped, ByRef bytesTransferred As Integer, ByVal wait As Integer) As Integer
    Private Declare Function SetCommMask Lib "coredll.dll" Alias "SetCommMask" (ByVal hFile As Integer, ByVal eventMask As Integer) As Integer
    Private Declare Function SetCommBreak Lib "coredll.dll" Alias "SetCommBreak" (ByVal hFile As Integer) As Boolean
    Private Declare Function ClearCommBreak Lib "coredll.dll" Alias "ClearCommBreak" (ByVal hFile As Integer) As Boolean
    Private Declare Auto Function CreateEvent Lib "coredll.dll" Alias "CreateEvent" (ByVal eventAttributes As Integer, ByVal manualReset As Integer, ByVal initialState As Integer, ByVal name As String) As Integer
    Private Declare Function GetFileSize Lib "coredll.dll" Alias "GetFileSize" (ByVal hFile As Integer, ByRef fileSizeHigh As Integer) As Integer

    Private Declare Sub Sleep Lib "coredll.dll" Alias "Sleep" (ByVal milliseconds As Integer)

    Private Declare Function SetFilePointer Lib "coredll.dll" Alias "SetFilePointer" (ByVal hFile As Integer, ByVal distanceToMove As Integer, ByVal distanceToMoveHigh As Integer, ByVal moveMethod As Integer) As Integer
    Private Declare Function FlushFileBuffer Lib "coredll.dll" Alias "FlushFileBuffer" (ByVal hFile As Integer) As Integer
    ''' <summary>
    ''' Passing 0 as lpOverlapped makes the write synchronous: the call returns only when the driver
    ''' has taken the bytes or failed.
    ''' </summary>
    Friend Declare Function WriteFile Lib "coredll.dll" Alias "WriteFile" (ByVal hFile As Integer, ByVal buffer() As Byte, ByVal bytesToWrite As Integer, ByRef bytesWritten As Integer, ByVal lpOverlapped As Integer) As Integer

    ''' <summary>
    ''' Also called with lpOverlapped 0 everywhere in this module, so each read blocks until it
    ''' finishes, according to the timeouts set on the handle.
    ''' </summary>
    Private Declare Function ReadFile Lib "coredll.dll" Alias "ReadFile" (ByVal hFile As Integer, <Out()> ByVal buffer() As Byte, ByVal bytesToRead As Integer, ByRef bytesRead As Integer, ByVal lpOverlapped As Integer) As Integer

#Region "   Public Routine "
    Friend CommFlag6 As Boolean

    Friend CommLong1 As Long

    Friend CommFlag7 As Boolean

    Friend CommLong2 As Long

    Friend CommFlag8, CommFlag9, CommFlag10, CommFlag11, CommFlag12, CommFlag13, CommFlag14, CommFlag15, CommFlag16 As Boolean

    ''' <summary>
    ''' Single-bit baud flags: each value is one bit, so they combine with Or and test with And.
    ''' </summary>
    Friend Const Baud75 = 1
    Friend Const Baud110 = 2
    Friend Const Baud134 = 4
    Friend Const Baud150 = 8
    Friend Const Baud300 = 16
    Friend Const Baud600 = 32
    Friend Const Baud1200 = 64
    Friend Const Baud1800 = 128
    Friend Const Baud2400 = 256
    Friend Const Baud4800 = 512
    Friend Const Baud7200 = 1024
    Friend Const Baud9600 = 2048
    Friend Const Baud14400 = 4096
    Friend Const Baud19200 = 8192
    Friend Const Baud38400 = 16384
    Friend Const Baud56K = 32768
    Friend Const Baud128K = 65536
    ''' <summary>
    ''' The bit order here does not follow the rate: 115200 uses 131072, while 57600 uses the higher
    ''' bit 262144.
    ''' </summary>
    Friend Const Baud115200 = 131072
    Friend Const Baud57600 = 262144
    Friend Const SettingFour = 4
    Friend Const DefaultQueueSize = 2048
    Friend Const SettingTwentyFour = 24
    ''' <summary>
    ''' GetLastError value returned when an overlapped operation has started but not finished.
    ''' </summary>
    Friend Const ErrorIoPending = 997
    Friend Const NoError = 0
    ''' <summary>
    ''' Each ErrorCodeNN equals Integer.MinValue (-2147483648) plus NN, e.g. ErrorCode86 =
    ''' -2147483648 + 86 = -2147483562.
    ''' </summary>
    Friend Const ErrorCode01 = -2147483647
    Friend Const ErrorCode02 = -2147483646
    Friend Const ErrorCode03 = -2147483645
    Friend Const ErrorCode05 = -2147483643
    Friend Const ErrorCode06 = -2147483642
    Friend Const ErrorCode07 = -2147483641
    Friend Const ErrorCode08 = -2147483640
    Friend Const ErrorCode09 = -2147483639
    Friend Const ErrorCode10 = -2147483638
    Friend Const ErrorCode11 = -2147483637
    Friend Const ErrorCode12 = -2147483636
    Friend Const ErrorCode13 = -2147483635
    Friend Const ErrorCode14 = -2147483634
    Friend Const ErrorCode15 = -2147483633
    Friend Const ErrorCode16 = -2147483632
    Friend Const ErrorCode17 = -2147483631
    Friend Const ErrorCode18 = -2147483630
    Friend Const ErrorCode19 = -2147483629
    Friend Const ErrorCode20 = -2147483628
    Friend Const ErrorCode21 = -2147483627
    Friend Const ErrorCode22 = -2147483626
    Friend Const ErrorCode23 = -2147483625
    Friend Const ErrorCode24 = -2147483624
    Friend Const ErrorCode25 = -2147483623
    Friend Const ErrorCode26 = -2147483622
    Friend Const ErrorCode27 = -2147483621
    Friend Const ErrorCode28 = -2147483620
    Friend Const ErrorCode29 = -2147483619
    Friend Const ErrorCode30 = -2147483618
    Friend Const ErrorCode31 = -2147483617
    Friend Const ErrorCode32 = -2147483616
    Friend Const ErrorCode33 = -2147483615
    Friend Const ErrorCode34 = -2147483614
    Friend Const ErrorCode35 = -2147483613
    Friend Const ErrorCode36 = -2147483612
    Friend Const ErrorCode38 = -2147483610
    Friend Const ErrorCode39 = -2147483609
    Friend Const ErrorCode40 = -2147483608
    Friend Const ErrorCode41 = -2147483607
    Friend Const ErrorCode42 = -2147483606
    Friend Const ErrorCode43 = -2147483605
    Friend Const ErrorCode44 = -2147483604
    Friend Const ErrorCode45 = -2147483603
    Friend Const ErrorCode46 = -2147483602
    Friend Const ErrorCode47 = -2147483601
    Friend Const ErrorCode48 = -2147483600
    Friend Const ErrorCode50 = -2147483598
    Friend Const ErrorCode51 = -2147483597
    Friend Const ErrorCode52 = -2147483596
    Friend Const ErrorCode53 = -2147483595
    Friend Const ErrorCode54 = -2147483594
    Friend Const ErrorCode55 = -2147483593
    Friend Const ErrorCode56 = -2147483592
    Friend Const ErrorCode57 = -2147483591
    Friend Const ErrorCode58 = -2147483590
    Friend Const ErrorCode59 = -2147483589
    Friend Const ErrorCode60 = -2147483588
    Friend Const ErrorCode61 = -2147483587
    Friend Const ErrorCode62 = -2147483586
    Friend Const ErrorCode63 = -2147483585
    Friend Const ErrorCode64 = -2147483584
    Friend Const ErrorCode65 = -2147483583
    Friend Const ErrorCode66 = -2147483582
    Friend Const ErrorCode67 = -2147483581
    Friend Const ErrorCode68 = -2147483580
    Friend Const ErrorCode69 = -2147483579
    Friend Const ErrorCode70 = -2147483578
    Friend Const ErrorCode71 = -2147483577
    Friend Const ErrorCode72 = -2147483576
    Friend Const ErrorCode73 = -2147483575
    Friend Const ErrorCode74 = -2147483574
    Friend Const ErrorCode75 = -2147483573
    Friend Const ErrorCode76 = -2147483572
    Friend Const ErrorCode77 = -2147483571
    Friend Const ErrorCode78 = -2147483570
    Friend Const ErrorCode79 = -2147483569
    Friend Const ErrorCode80 = -2147483568
    Friend Const ErrorCode81 = -2147483567
    Friend Const ErrorCode82 = -2147483566
    Friend Const ErrorCode83 = -2147483565
    Friend Const ErrorCode84 = -2147483564
    Friend Const ErrorCode85 = -2147483563
    Friend Const ErrorCode86 = -2147483562
    Friend Const ProviderFlag1 = 1
    Friend Const ProviderFlag2 = 2
    Friend Const ProviderFlag4 = 4
    Friend Const ProviderFlag8 = 8
    Friend Const ProviderFlag16 = 16
    Friend Const ProviderFlag32 = 32
    ''' <summary>
    ''' SettableFlagNN is 2 to the power NN - 1, e.g. SettableFlag28 = 2^27 = 134217728.
    ''' </summary>
    Friend Const SettableFlag01 = 1
    Friend Const SettableFlag02 = 2
    Friend Const SettableFlag03 = 4
    Friend Const SettableFlag04 = 8
    Friend Const SettableFlag05 = 16
    Friend Const SettableFlag06 = 32
    Friend Const SettableFlag07 = 64
    Friend Const SettableFlag08 = 128
    Friend Const SettableFlag09 = 256
    Friend Const SettableFlag10 = 512
    Friend Const SettableFlag11 = 1024
    Friend Const SettableFlag12 = 2048
    Friend Const SettableFlag13 = 4096
    Friend Const SettableFlag14 = 8192
    Friend Const SettableFlag15 = 16384
    Friend Const SettableFlag16 = 32768
    Friend Const SettableFlag17 = 65536
    Friend Const SettableFlag18 = 131072
    Friend Const SettableFlag19 = 262144
    Friend Const SettableFlag20 = 524288
    Friend Const SettableFlag21 = 1048576
    Friend Const SettableFlag22 = 2097152
    Friend Const SettableFlag23 = 4194304
    Friend Const SettableFlag24 = 8388608
    Friend Const SettableFlag25 = 16777216
    Friend Const SettableFlag26 = 33554432
    Friend Const SettableFlag27 = 67108864
    Friend Const SettableFlag28 = 134217728
    Friend Const SizeFlag1 = 1
    Friend Const SizeFlag2 = 2
    Friend Const SizeFlag4 = 4
    ''' <summary>
    ''' StatusBitNN is 2 to the power NN - 1, e.g. StatusBit16 = 2^15 = 32768.
    ''' </summary>
    Friend Const StatusBit01 = 1
    Friend Const StatusBit02 = 2
    Friend Const StatusBit03 = 4
    Friend Const StatusBit04 = 8
    Friend Const StatusBit05 = 16
    Friend Const StatusBit06 = 32
    Friend Const StatusBit07 = 64
    Friend Const StatusBit08 = 128
    Friend Const StatusBit09 = 256
    Friend Const StatusBit10 = 512
    Friend Const StatusBit11 = 1024
    Friend Const StatusBit12 = 2048
    Friend Const StatusBit13 = 4096
    Friend Const StatusBit14 = 8192
    Friend Const StatusBit15 = 16384
    Friend Const StatusBit16 = 32768
    Friend Const StepCode1 = 1
    Friend Const StepCode2 = 2
    Friend Const StepCode3 = 3
    Friend Const StepCode4 = 4
    Friend Const LongCode1 = 1L
    Friend Const LongCode2 = 2L
    Friend Const LongCode3 = 3L
    Friend Const LongCode4 = 4L
    Friend Const LongMode1 = 1L
    Friend Const LongMode2 = 2L
    Friend Const LongOption1 = 1L
    Friend Const LongOption2 = 2L
    Friend Const LongOption4 = 4L
    Friend Const LongOption8 = 8L
    Friend Const LongOption16 = 16L
    Friend Const LongOption32 = 32L
    Friend Const LongBit2 = 2L
    Friend Const LongBit4 = 4L
    Friend Const LongBit8 = 8L
    Friend Const LongBit16 = 16L
    Friend Const LongBit32 = 32L
    Friend Const LongBit64 = 64L
    Friend Const LongBit128 = 128L
    Friend Const LongBit256 = 256L
    Friend Const LongBit512 = 512L
    Friend Const LongBit1024 = 1024L
    Friend Const LongBit2048 = 2048L
    Friend Const LongBit4096 = 4096L
    Friend Const LongBit8192 = 8192L
    Friend Const LongMask1 = 1L
    Friend Const LongMask2 = 2L
    Friend Const LongMask4 = 4L
    Friend Const LongMask8 = 8L
    Friend Const LongMask16 = 16L

    ''' <summary>
    ''' New Byte(4096) gives an upper bound of 4096, so it holds 4097 bytes; the same holds for
    ''' ReceiveBuffer and TransmitBuffer below.
    ''' </summary>
    Friend RxBuffer() As Byte = New Byte(4096) {}

    Friend ReceiveBuffer() As Byte = New Byte(4096) {} 'contents of text/file to send or receive
    ''' <summary>
    ''' Source for WriteBlocks, UpdateCrc32 and ComputeCrc16 when fromTransmit is True, and a target
    ''' of ReadBlocks when intoTransmit is True; offset plus length must stay within its 4097 bytes.
    ''' </summary>
    Friend TransmitBuffer() As Byte = New Byte(4096) {}
#End Region
    ''' <summary>
    ''' 51 slots (indexes 0 to 50).
    ''' </summary>
    Friend FileList() As String = New String(50) {}
    ''' <summary>
    ''' 256 entries, one per byte value; they are all zero until BuildCrc32Table has run, and
    ''' UpdateCrc32 gives wrong results before then.
    ''' </summary>
    Friend CrcTable() As Integer = New Integer(255) {}
    ''' <summary>
    ''' Five bytes (indexes 0 to 4).
    ''' </summary>
    Friend HeaderBytes() As Byte = New Byte(4) {}
    Friend IsPortOpen, StopRequested, TransferInProgress, TransparentMode, UseChecksum, SlowDevice As Boolean
    Friend IsCompressed, IsLastCompressMode, AwaitingCommand As Boolean
    Friend TimeoutTicks, RetryCount, FileCount, FileIndex, CurrentFileSize, BytesTransferred, OldBytesTransferred As Integer
    Friend XModemBlockSize, TransmitCommand, ConfirmCode, BytesInTransmitBuffer, ReceivedByteCount, ReceivedCommand As Integer
    Friend PacketType, PacketSequence, SequenceNumber, FileComplete, EncodeIndex, BytesConsumed, EncodedLength, DataLength As Integer
    Friend PagePointer, PageLength, PageCount, TotalBytesRead, ContentLength, FileLength, Checksum, Crc32Value, State As Integer
    Friend PacketNumber, BlockTotal, FileSizeTotal, intReceivedBlocks, FileSize, FrameType, BlockCount, BlockSize, ReadOffset As Integer
    Friend DoneBlocks, CancelSteps, ReceiveAStep, WriteEventHandle As Integer
    Friend WorkDir, CurrentFileName, binaryReceiveFile, FilePath, StatusText As String
    Friend SingleByteToSend, LastLineEndingByte As Byte
    Friend StagedBytes() As Byte

    Friend CommFlag2, CommFlag3, CommFlag4 As Boolean
    Friend ExtraBuffer() As Byte
    Friend CommValue10 As Integer
    Friend CommValue11 As Integer

    Friend CommValue12 As Integer

    Friend CommValue13 As Integer

    Friend CommValue14 As Integer

    Friend CommFlag5 As Boolean

    Friend CommValue15 As Integer

    Friend CommValue16 As Integer

    Friend CommValue17 As Integer
    Friend CommValue18 As Integer

    Friend CommText5 As String

    Friend CommValue19 As Integer
    Friend CommValue20 As Integer
    Friend CommByte2 As Byte
    Friend CommValue21 As Integer

    Friend CommValue22 As Integer
    Friend CommValue23 As Integer
    Friend CommValue24 As Integer
    Friend CommValue25 As Integer
    Friend CommValue26 As Integer

    Friend CommValue27 As Integer
    Friend Const DefaultLimit As Integer = 100

    Friend CommValue28 As Integer
    Friend CommValue29 As Integer
    Friend CommValue30 As Integer
    Friend CommValue31 As Integer
    Friend CommValue32 As Integer

    Friend CommValue33 As Integer

    Friend CommValue34 As Integer
    '''''''''''''
    Friend CommValue35 As Integer
    Friend CommValue36 As Integer
    Friend CommValue37 As Integer
    Friend CommValue38 As Integer
    Friend CommValue39 As Integer
    Friend CommByte3 As Byte
    '
    Friend CommValue40 As Integer
    Friend CommValue41 As Integer

    ''' <summary>
    ''' Discards whatever the driver has received on PortHandle but not yet read; the PurgeComm
    ''' result is not checked.
    ''' </summary>
    Friend Sub ClearReceiveQueue()
        PurgeComm(PortHandle, PurgeRxClear)
    End Sub

    ''' <summary>
    ''' Returns the number of received bytes waiting in the driver's input queue for PortHandle.
    ''' </summary>
    Friend Function GetInputQueueLength() As Integer
        Dim status As CommStatus
        Dim errors As Integer
        ' ClearCommError both reads the queue counts into status and clears the port's error
        ' state; the error bits land in errors and are not used here.
        ClearCommError(PortHandle, errors, status)
        Dim count As Integer = 0
        ' status starts zeroed, so the count stays 0 unless the call reports queued bytes.
        If status.cbInQue <> 0 Then
            count = status.cbInQue
        End If
        Return count
    End Function

    ''' <summary>
    ''' Reads up to count bytes from PortHandle and returns just the bytes actually read, so a
    ''' short read gives a shorter array (an empty one when nothing was read or the call failed).
    ''' </summary>
    Friend Function ReadBytes(ByVal count As Integer) As Byte()
        Dim buffer As Byte() = New Byte(count - 1) {}
        Dim bytesRead As Integer
        ' The ReadFile result is not checked; only bytesRead decides how much of buffer is kept.
        Dim result As Integer = ReadFile(PortHandle, buffer, count, bytesRead, 0)
        ' The upper bound becomes bytesRead - 1, e.g. count 10 with 4 bytes read keeps indexes 0
        ' to 3.
        ReDim Preserve buffer(bytesRead - 1)
        Return buffer
    End Function

    ''' <summary>
    ''' Reads up to count bytes from PortHandle into RxBuffer, then pauses 10 ms. count must not
    ''' exceed RxBuffer's 4097 bytes. Any error jumps to L0, and the sub returns without reporting
    ''' it.
    ''' </summary>
    Friend Sub FillRxBuffer(ByVal count As Integer)
        Dim bytesRead As Integer
        On Error GoTo L0
        Dim result As Integer = ReadFile(PortHandle, RxBuffer, count, bytesRead, 0)
        ' Adds a fixed 10 ms to every call, even when ReadFile returned at once.
        Sleep(10)
        Exit Sub
L0:
    End Sub

    ''' <summary>
    ''' Reads length bytes from FileHandle into ReceiveBuffer, or into TransmitBuffer when
    ''' intoTransmit is True, starting at offset, in pieces of up to ReadChunkSize (1200) bytes. It
    ''' returns the total bytes actually read, which can be less than length at end of file; length
    ''' 0 reads nothing and returns 0.
    ''' </summary>
    Friend Function ReadBlocks(ByVal offset As Integer, ByVal length As Integer, ByVal intoTransmit As Boolean) As Integer
        Dim result, total, index, bytesRead, blockCount As Integer
        Dim chunkSize As Integer = ReadChunkSize
        Dim lastSize As Integer
        Dim remaining As Integer = length
        If remaining = 0 Then
            total = 0
        Else
            ' Ceiling division: 3000 bytes give 3000 \ 1200 = 2, plus 1 for the 600 left over, so
            ' blockCount = 3; 2400 bytes give exactly 2.
            blockCount = remaining \ chunkSize
            If remaining Mod chunkSize <> 0 Then
                blockCount += 1
            End If
            Dim received As Integer = 0
            ChunkBuffer = New Byte(chunkSize - 1) {}
            ' Reads every piece but the last in full 1200-byte requests; with blockCount 1 the
            ' loop runs zero times.
            For index = 1 To blockCount - 1
                result = ReadFile(FileHandle, ChunkBuffer, chunkSize, bytesRead, 0)
                If Not intoTransmit Then
                    ' Each piece lands at its fixed slot offset + (index - 1) * 1200, and only
                    ' bytesRead bytes are copied, so a short read leaves the rest of that slot
                    ' untouched.
                    Array.Copy(ChunkBuffer, 0, ReceiveBuffer, offset + (index - 1) * chunkSize, bytesRead)
                Else
                    Array.Copy(ChunkBuffer, 0, TransmitBuffer, offset + (index - 1) * chunkSize, bytesRead)
                End If
                received += bytesRead
            Next
            ' For any positive length this always holds, so the final piece, from 1 to 1200 bytes,
            ' is always read here; for 3000 it is 3000 - 2 * 1200 = 600 bytes at offset + 2400.
            If (blockCount - 1) * chunkSize < remaining Then
                lastSize = remaining - (blockCount - 1) * chunkSize
                ChunkBuffer = New Byte(lastSize - 1) {}
                result = ReadFile(FileHandle, ChunkBuffer, lastSize, bytesRead, 0)
                If Not intoTransmit Then
                    Array.Copy(ChunkBuffer, 0, ReceiveBuffer, offset + (blockCount - 1) * chunkSize, bytesRead)
                Else
                    Array.Copy(ChunkBuffer, 0, TransmitBuffer, offset + (blockCount - 1) * chunkSize, bytesRead)
                End If
                received += bytesRead
            End If
            Sleep(10)
            ' The result is the sum of bytesRead over all pieces, not length.
            total = received
        End If
        Return total
    End Function

    ''' <summary>
    ''' Writes length bytes of TransmitBuffer, starting at offset, to FileHandle in pieces of up to
    ''' WriteChunkSize (1200) bytes, the same way ReadBlocks splits its reads; WriteFile results are
    ''' not checked, and length 0 writes nothing.
    ''' </summary>
    Friend Sub WriteBlocks(ByVal offset As Integer, ByVal length As Integer)
        Dim result, index, bytesWritten, blockCount As Integer
        Dim chunkSize As Integer = WriteChunkSize
        Dim lastSize As Integer
        Dim remaining As Integer = length
        If remaining = 0 Then
        Else
            ' Same ceiling division as ReadBlocks: 2500 bytes give blockCount 3, written as 1200,
            ' 1200 and 100.
            blockCount = remaining \ chunkSize
            If remaining Mod chunkSize <> 0 Then
                blockCount += 1
            End If
            ChunkBuffer = New Byte(chunkSize - 1) {}
            For index = 1 To blockCount - 1
                ' Full pieces reuse the 1200-byte ChunkBuffer allocated above, so each copy
                ' overwrites the previous piece.
                Array.Copy(TransmitBuffer, offset + (index - 1) * chunkSize, ChunkBuffer, 0, chunkSize)
                result = WriteFile(FileHandle, ChunkBuffer, chunkSize, bytesWritten, 0)
            Next
            If (blockCount - 1) * chunkSize < remaining Then
                lastSize = remaining - (blockCount - 1) * chunkSize
                ' The last piece gets its own array sized exactly lastSize, because WriteFile is
                ' told lastSize bytes.
                ChunkBuffer = New Byte(lastSize - 1) {}
                Array.Copy(TransmitBuffer, offset + (blockCount - 1) * chunkSize, ChunkBuffer, 0, lastSize)
                result = WriteFile(FileHandle, ChunkBuffer, lastSize, bytesWritten, 0)
            End If
            ' Pauses once after the whole write, not after each piece.
            Sleep(10)
        End If
    End Sub

    ''' <summary>
    ''' Sends length bytes of ReceiveBuffer, starting at offset, to PortHandle in 128-byte pieces,
    ''' pausing 10 ms after each piece. For example, 300 bytes go out as 128, 128 and 44 with 30 ms
    ''' of pauses. Length 0 does nothing.
    ''' </summary>
    Friend Sub WriteChunks(ByVal offset As Integer, ByVal length As Integer)
        Dim chunkSize As Short
        Dim result, index, bytesWritten As Integer
        If length = 0 Then
        Else
            chunkSize = 128
            Dim blockCount As Integer = length \ chunkSize
            If length Mod chunkSize <> 0 Then
                blockCount += 1
            End If
            ' The final pass sends the remainder, which is a full 128 bytes when length is a
            ' multiple of 128, e.g. 256 goes out as 128 and 128.
            For index = 1 To blockCount
                If index < blockCount Then
                    ChunkBuffer = New Byte(chunkSize - 1) {}
                    Array.Copy(ReceiveBuffer, offset + (index - 1) * chunkSize, ChunkBuffer, 0, chunkSize)
                    result = WriteFile(PortHandle, ChunkBuffer, chunkSize, bytesWritten, 0)
                Else
                    ' Remainder size is length - (blockCount - 1) * 128, e.g. 300 - 2 * 128 = 44.
                    ChunkBuffer = New Byte(length - (blockCount - 1) * chunkSize - 1) {}
                    Array.Copy(ReceiveBuffer, offset + (blockCount - 1) * chunkSize, ChunkBuffer, 0, length - (blockCount - 1) * chunkSize)
                    result = WriteFile(PortHandle, ChunkBuffer, length - (blockCount - 1) * chunkSize, bytesWritten, 0)
                End If
                Sleep(10)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Computes a 16-bit CRC over length bytes of ReceiveBuffer, or of TransmitBuffer when
    ''' fromTransmit is True, starting from 0 each call. It uses the well-known byte-wise CCITT form
    ''' of polynomial &amp;H1021 and stores the result in Crc16Value, CrcHighByte and CrcLowByte.
    ''' Example for the single byte 1: swap gives 0, xor gives 1, the next step leaves 1, the 12-bit
    ''' shift gives &amp;H1001, and the 5-bit shift gives &amp;H1021, so CrcHighByte = &amp;H10 and
    ''' CrcLowByte = &amp;H21. Length 0 leaves all three zero.
    ''' </summary>
    Friend Sub ComputeCrc16(ByVal offset As Integer, ByVal length As Integer, ByVal fromTransmit As Boolean)
        Crc16Value = 0
        Dim index As Integer
        For index = 0 To length - 1
            ' Swaps the high and low bytes of the running value; the masks keep it within 16 bits,
            ' so ShiftRight's division never sees a negative number.
            Crc16Value = ShiftRight(Crc16Value And 65280, 8) Or (ShiftLeft(Crc16Value And 255, 8) And WordMask)
            If Not fromTransmit Then
                Crc16Value = Crc16Value Xor ReceiveBuffer(offset + index)
            Else
                Crc16Value = Crc16Value Xor TransmitBuffer(offset + index)
            End If
            ' These three xors fold the new byte into the register; each left shift is masked with
            ' WordMask so bits above 16 are dropped.
            Crc16Value = Crc16Value Xor ShiftRight(Crc16Value And 240, 4)
            Crc16Value = Crc16Value Xor (ShiftLeft(Crc16Value And 15, 12) And WordMask)
            Crc16Value = Crc16Value Xor (ShiftLeft(Crc16Value And 255, 5) And WordMask)
        Next
        CrcHighByte = CByte(ShiftRight(Crc16Value, 8) And 255)
        CrcLowByte = CByte(Crc16Value And 255)
    End Sub

    ''' <summary>
    ''' Fills CrcTable with the 256 entries of a reflected CRC-32 table for the given polynomial and
    ''' returns initialValue unchanged, which becomes the starting crc for UpdateCrc32. Example:
    ''' index 128 shifts right seven times to reach 1, and the eighth step xors in the polynomial,
    ''' so CrcTable(128) = &amp;HEDB88320. Any runtime error inside is skipped by On Error Resume
    ''' Next.
    ''' </summary>
    Friend Function BuildCrc32Table(Optional ByVal polynomial As Integer = &HEDB88320, Optional ByVal initialValue As Integer = -1) As Integer
        On Error Resume Next
        Dim bit As Integer
        Dim index As Integer
        For index = 0 To 255
            Dim value As Integer = index
            For bit = 0 To 7
                ' Clearing bit 0 makes the \ 2 exact even for negative values, and the &H7FFFFFFF
                ' mask then clears the sign bit, so the three lines form an unsigned right shift
                ' by one; e.g. -1 becomes -2, then -1, then &H7FFFFFFF.
                Dim shifted As Integer = value And &HFFFFFFFE
                shifted \= 2
                shifted = shifted And &H7FFFFFFF
                If (value And 1) <> 0 Then
                    value = shifted Xor polynomial
                Else
                    value = shifted
                End If
            Next
            CrcTable(index) = value
        Next
        Return initialValue
    End Function

    ''' <summary>
    ''' Adds length bytes of TransmitBuffer, starting at offset, to a running CRC-32 and returns the
    ''' new value; pass the result back in for the next piece to checksum data spread over several
    ''' buffers. CrcTable must already be filled by BuildCrc32Table.
    ''' </summary>
    Friend Function UpdateCrc32(ByVal offset As Integer, ByVal length As Integer, ByVal crc As Integer) As Integer
        On Error Resume Next
        Dim value As Byte
        Dim index, high, low, entry As Integer
        For index = 0 To length - 1
            value = TransmitBuffer(offset + index)
            ' Together with the next two lines this is an unsigned right shift by 8: clearing the
            ' low byte makes the \ 256 exact, and the &HFFFFFF mask removes the sign bits.
            high = crc And &HFFFFFF00
            high \= 256
            high = high And &HFFFFFF
            low = crc And 255
            low = low Xor value
            ' The low byte of the running value, xored with the data byte, selects the table entry
            ' that is folded into the shifted value.
            entry = CrcTable(low)
            crc = high Xor entry
        Next
        Return crc
    End Function

    ''' <summary>
    ''' Xor with -1 inverts all 32 bits, turning the running value from UpdateCrc32 into the final
    ''' CRC-32.
    ''' </summary>
    Friend Function FinalizeCrc32(ByVal crc As Integer) As Integer
        On Error Resume Next
        Return crc Xor -1
    End Function

    ''' <summary>
    ''' Divides by 2 count times; for non-negative input this equals a right shift by count, and
    ''' count 0 returns value unchanged. Negative input truncates toward zero instead, so callers
    ''' mask first.
    ''' </summary>
    Friend Function ShiftRight(ByVal value As Integer, ByVal count As Integer) As Integer
        Dim index As Integer
        Dim result As Integer = value
        For index = 1 To count
            result \= 2
        Next
        Return result
    End Function

    ''' <summary>
    ''' Doubles value count times, i.e. a left shift by count; higher bits are not discarded, so
    ''' ComputeCrc16 masks the result with WordMask itself.
    ''' </summary>
    Friend Function ShiftLeft(ByVal value As Integer, ByVal count As Integer) As Integer
        Dim index As Integer
        Dim result As Integer = value
        For index = 1 To count
            result *= 2
        Next
        Return result
    End Function

    ''' <summary>
    ''' Field order matches the Win32 COMMTIMEOUTS structure that GetCommTimeouts and
    ''' SetCommTimeouts take by reference; all values are in milliseconds.
    ''' </summary>
    Friend Structure CommTimeouts
        Friend ReadIntervalTimeout As Integer
        Friend ReadTotalTimeoutMultiplier As Integer
        Friend ReadTotalTimeoutConstant As Integer
        Friend WriteTotalTimeoutMultiplier As Integer
        Friend WriteTotalTimeoutConstant As Integer
    End Structure

    ''' <summary>
    ''' Field order follows the Win32 DCB that GetCommState, SetCommState and BuildCommDCB take by
    ''' reference; Flags packs that structure's one-bit and two-bit settings into one Integer.
    ''' </summary>
    Friend Structure DeviceControlBlock
        Friend Length As Integer
        'BAUDRATE
        Friend BaudRate As Integer
        Friend Flags As Integer
        Friend Reserved As Short
        Friend XonLimit As Short

        Friend XoffLimit As Short

        Friend ByteSize As Byte  'the value of BITS (5, 6, 7 or 8)
        Friend Parity As Byte ' the value of PARITY
        Friend StopBits As Byte 'the value of STOPBITS
        Friend XonChar As Char
        Friend XoffChar As Char
        Friend ErrorChar As Char
        Friend EofChar As Char
        Friend EventChar As Char
        Friend Reserved1 As Short
    End Structure

    ''' <summary>
    ''' Filled by ClearCommError and GetCommError; GetInputQueueLength reads only cbInQue.
    ''' </summary>
    Friend Structure CommStatus
        Public fBitFields As Integer

        Public cbInQue As Integer 'tells you if we have received anything.  See MSDN
        Public cbOutQue As Integer
    End Structure

    ''' <summary>
    ''' Field order follows the Win32 OVERLAPPED structure that GetOverlappedResult takes by
    ''' reference; EventHandle receives the event that is signalled when the operation completes.
    ''' </summary>
    Friend Structure Overlapped
        Friend Internal As Integer
        Friend InternalHigh As Integer
        Friend Offset As Integer
        Friend OffsetHigh As Integer
        Friend EventHandle As Integer
    End Structure

    ''' <summary>
    ''' Embeds a full DeviceControlBlock by value, with provider-specific fields after it.
    ''' </summary>
    Friend Structure CommConfig
        Friend Size As Integer
        Friend Version As Short
        Friend Reserved As Short
        Friend Dcb As DeviceControlBlock
        Friend ProviderSubType As Integer
        Friend ProviderOffset As Integer
        Friend ProviderSize As Integer
        Friend ProviderData As Short
    End Structure

    ''' <summary>
    ''' Plain holder for a split time of day; nothing in this module fills it.
    ''' </summary>
    Friend Structure TimeParts
        Friend Hours As Integer
        Friend Minutes As Integer
        Friend Seconds As Integer
    End Structure
End Module
End Namespace
