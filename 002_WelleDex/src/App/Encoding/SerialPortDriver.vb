' Implements a serial-line file-transfer protocol over a native port handle. Bytes read from the
' port are cached and filtered, then decoded as escaped binary, hex or CRC-32 header frames and as
' data frames, and the same encodings are produced for sending. Escaping uses a 0x18 lead byte
' followed by the byte XORed with 0x40; on receipt, escaped codes 0x68–0x6B come back with bit 8
' set so they can serve as frame terminators. State is shared through SerialNative: TransmitBuffer
' holds frame contents and CRC input, ReceiveBuffer is scratch output handed to WriteChunks,
' HeaderBytes carries the four header bytes, and LastLineEndingByte carries the previous byte sent
' for the escape rule. OpenFileToSend builds the name-and-size header that ParseFileHeader reads
' back, and WriteReceivedBlock stores the data the payload readers leave in TransmitBuffer.
Imports System.Runtime.InteropServices

Namespace App.Encoding
Module SerialPortDriver
    ''' <summary>
    ''' Native serial, file and event functions from coredll.dll. Handles travel as 32-bit Integers,
    ''' and the DCB, timeout, status and overlapped structures are passed ByRef so the native side
    ''' can fill them in.
    ''' </summary>
    Private Declare Function SetCommState Lib "coredll.dll" (ByVal hPort As Integer, ByRef dcb As SerialNative.DeviceControlBlock) As Integer

    Private Declare Function GetCommState Lib "coredll.dll" (ByVal hPort As Integer, ByRef dcb As SerialNative.DeviceControlBlock) As Integer

    Private Declare Auto Function BuildCommDCB Lib "coredll.dll" (ByVal definition As String, ByRef dcb As SerialNative.DeviceControlBlock) As Integer

    Private Declare Function SetupComm Lib "coredll.dll" (ByVal hFile As Integer, ByVal inQueueSize As Integer, ByVal outQueueSize As Integer) As Integer

    Private Declare Function SetCommTimeouts Lib "coredll.dll" (ByVal hFile As Integer, ByRef timeouts As SerialNative.CommTimeouts) As Integer

    Private Declare Function GetCommTimeouts Lib "coredll.dll" (ByVal hFile As Integer, ByRef timeouts As SerialNative.CommTimeouts) As Integer

    Private Declare Function ClearCommError Lib "coredll.dll" (ByVal hFile As Integer, ByRef errors As Integer, ByRef status As SerialNative.CommStatus) As Integer

    Private Declare Function GetCommError Lib "coredll.dll" (ByVal hFile As Integer, ByRef status As SerialNative.CommStatus) As Integer

    Private Declare Function GetLastError Lib "coredll.dll" () As Integer

    Private Declare Function PurgeComm Lib "coredll.dll" (ByVal hFile As Integer, ByVal flags As Integer) As Integer

    Private Declare Function EscapeCommFunction Lib "coredll.dll" (ByVal hFile As Integer, ByVal func As Integer) As Boolean

    Private Declare Function WriteFile Lib "coredll.dll" (ByVal hFile As Integer, ByVal buffer() As Byte, ByVal bytesToWrite As Integer, ByRef bytesWritten As Integer, ByVal lpOverlapped As Integer) As Integer

    ''' <summary>
    ''' Same WriteFile export, declared a second time so an overlapped structure can be passed ByRef
    ''' instead of the null pointer 0 used by WriteFile above.
    ''' </summary>
    Private Declare Function WriteFileOverlapped Lib "coredll.dll" Alias "WriteFile" (ByVal hFile As Integer, ByVal buffer() As Byte, ByVal bytesToWrite As Integer, ByRef bytesWritten As Integer, ByRef lpOverlapped As SerialNative.Overlapped) As Integer

    Private Declare Function ReadFile Lib "coredll.dll" (ByVal hFile As Integer, <Out()> ByVal buffer() As Byte, ByVal bytesToRead As Integer, ByRef bytesRead As Integer, ByVal lpOverlapped As Integer) As Integer

    ''' <summary>
    ''' Same ReadFile export, declared a second time to take an overlapped structure ByRef instead
    ''' of a null pointer.
    ''' </summary>
    Private Declare Function ReadFileOverlapped Lib "coredll.dll" Alias "ReadFile" (ByVal hFile As Integer, <Out()> ByVal buffer() As Byte, ByVal bytesToRead As Integer, ByRef bytesRead As Integer, ByRef lpOverlapped As SerialNative.Overlapped) As Integer

    Private Declare Auto Function CreateFile Lib "coredll.dll" (ByVal fileName As String, ByVal desiredAccess As Integer, ByVal shareMode As Integer, ByVal securityAttributes As Integer, ByVal creationDisposition As Integer, ByVal flagsAndAttributes As Integer, ByVal templateFile As Integer) As Integer

    Private Declare Function CloseHandle Lib "coredll.dll" (ByVal hObject As Integer) As Boolean

    Friend Declare Function GetCommModemStatus Lib "coredll.dll" (ByVal hFile As Integer, _
                                                                ByRef modemStatus As Integer) As Boolean

    Private Declare Function SetEvent Lib "coredll.dll" (ByVal hEvent As Integer) As Boolean

    Private Declare Function WaitForSingleObject Lib "coredll.dll" (ByVal hHandle As Integer, ByVal milliseconds As Integer) As Integer

    Private Declare Function GetOverlappedResult Lib "coredll.dll" (ByVal hFile As Integer, ByRef lpOverlapped As SerialNative.Overlapped, ByRef bytesTransferred As Integer, ByVal waitForCompletion As Integer) As Integer

    Private Declare Function SetCommMask Lib "coredll.dll" (ByVal hFile As Integer, ByVal eventMask As Integer) As Integer

    Private Declare Function SetCommBreak Lib "coredll.dll" (ByVal hFile As Integer) As Boolean

    Private Declare Function ClearCommBreak Lib "coredll.dll" (ByVal hFile As Integer) As Boolean

    Private Declare Auto Function CreateEvent Lib "coredll.dll" (ByVal eventAttributes As Integer, ByVal manualReset As Integer, ByVal initialState As Integer, ByVal eventName As String) As Integer

    Private Declare Function GetFileSize Lib "coredll.dll" (ByVal hFile As Integer, ByRef fileSizeHigh As Integer) As Integer

    Private Declare Sub Sleep Lib "coredll.dll" (ByVal milliseconds As Integer)

    Private Declare Function SetFilePointer Lib "coredll.dll" (ByVal hFile As Integer, ByVal distanceToMove As Integer, ByVal distanceToMoveHigh As Integer, ByVal moveMethod As Integer) As Integer

    Private Declare Function FlushFileBuffer Lib "coredll.dll" (ByVal hFile As Integer) As Integer

    Private eventOverlapped As New SerialNative.Overlapped()
    ''' <summary>
    ''' writeOverlapped receives the write event handle in WriteReceivedBlock.
    ''' </summary>
    Private writeOverlapped As New SerialNative.Overlapped()
    Private ioOverlapped As New SerialNative.Overlapped()
    ''' <summary>
    ''' BufferLength is the count of valid bytes in receiveCache, and BufferIndex is the next byte
    ''' ReadFilteredByte hands out. When the two are equal the cache is empty and the next call
    ''' refills it from the port.
    ''' </summary>
    Friend BufferLength As Integer
    Friend BufferIndex As Integer
    Private Const FlagOff As Integer = 0
    Private Const FlagOn As Integer = 1
    Private Const CarriageReturn As Integer = &HD
    ''' <summary>
    ''' XON flow-control byte. ReadFilteredByte drops it on input, and several send routines append
    ''' it.
    ''' </summary>
    Private Const Xon As Integer = &H11
    ''' <summary>
    ''' Receive cache filled by ReadIntoBuffer. 0 To 16384 gives 16385 slots, one more than the
    ''' largest single read ReadFilteredByte requests.
    ''' </summary>
    Private receiveCache(0 To 16384) As Byte
    Friend Function ReadIntoBuffer(ByVal offset As Integer, ByVal count As Integer) As Integer

        ' ChunkBuffer is resized to exactly count bytes on every call, so its length matches the
        ' count passed to ReadFile.
        ReDim SerialNative.ChunkBuffer(0 To count - 1)
        Dim readResult As Integer
        Dim bytesRead As Integer

        ' Synchronous read (null overlapped pointer). bytesRead can be smaller than count if fewer
        ' bytes arrive before the port's timeouts expire, and only bytesRead bytes are copied into
        ' the cache at offset.
        readResult = ReadFile(SerialNative.PortHandle, _
                              SerialNative.ChunkBuffer, _
                              count, _
                              bytesRead, _
                              0)

        Array.Copy(SerialNative.ChunkBuffer, 0, receiveCache, offset, bytesRead)
        Sleep(10)

        Return bytesRead

    End Function

    Friend Function ReadFilteredByte() As Integer
        'Reads 1 byte from the serial port
        'Returns
        '-       the byte read as an integer
        '-       -2 if timed out or the transfer is stopped

        On Error GoTo readFailed

        ' waitCount counts 10 ms pauses. After 1001 passes without a usable byte (about 10 s plus
        ' read time), or on a stop request, the call gives up with -2.
        Dim waitCount As Integer = 0
        Dim available As Integer
        Dim result As Integer
        Do

            ' Refill only when every cached byte has been used. If the port's input queue is
            ' empty, BufferLength and BufferIndex stay equal and the loop falls through to the
            ' pause below.
            If BufferIndex = BufferLength Then
                available = SerialNative.GetInputQueueLength()
                If available > 0 Then
                    ' Reads are capped at 16384 bytes to fit receiveCache. Example: 20000 queued
                    ' bytes give a 16384-byte read now, and the rest come on a later refill.
                    If available > 16384 Then
                        BufferLength = ReadIntoBuffer(&H0, 16384)
                    Else
                        BufferLength = ReadIntoBuffer(0, available)
                    End If
                    ' Reset to 0 because ReadIntoBuffer was called with offset 0. BufferLength is
                    ' the count actually read, which can be below the count requested.
                    BufferIndex = 0
                End If
            End If

            If BufferIndex < BufferLength Then
                SerialNative.RxBuffer(0) = receiveCache(BufferIndex)
                BufferIndex = BufferIndex + 1
                ' Flow-control bytes 0x11 and 0x13, and the same two with bit 7 set (145, 147),
                ' are discarded. A discarded byte still costs one 10 ms pause and one wait count
                ' before the next cached byte is tried.
                If (SerialNative.RxBuffer(0) <> Xon) And _
                    (SerialNative.RxBuffer(0) <> 19) And _
                    (SerialNative.RxBuffer(0) <> 145) And _
                    (SerialNative.RxBuffer(0) <> 147) Then
                    result = SerialNative.RxBuffer(0)
                    GoTo done
                End If
            End If
            ' Only if no byte is readily available
            Sleep(10)
            waitCount = waitCount + 1
            If waitCount > 1000 Or SerialNative.StopRequested Then
                ' &HFFFFFFFE is -2 as a 32-bit Integer, the timeout/stop code that callers test
                ' for.
                result = &HFFFFFFFE
                GoTo done
            End If

        Loop

readFailed:
done:
        Return result

    End Function

    ''' <summary>
    ''' Converts the upper four bits to one lowercase ASCII hex digit: 0–9 become 48–57 and 10–15
    ''' become 97–102. For 0xB7, 0xB7 \ 16 = 11, so 11 - 10 + 97 = 98, which is 'b'.
    ''' </summary>
    Friend Function ToHexHigh(ByVal value As Byte) As Byte

        Dim result As Byte

        result = value \ &H10
        If result < 10 Then
            result = result + 48
        Else
            result = result - 10 + 97
        End If
        ToHexHigh = result

    End Function

    ''' <summary>
    ''' Same mapping for the lower four bits. 0xB7 And 0xF = 7 gives 55, which is '7'.
    ''' </summary>
    Friend Function ToHexLow(ByVal value As Byte) As Byte

        Dim result As Byte

        result = value And &HF
        If result < 10 Then
            result = result + 48
        Else
            result = result - 10 + 97
        End If
        ToHexLow = result

    End Function

    Friend Function ReadHexByte() As Integer
        'Reads 1 hex byte (2 hex characters) from the serial port
        'Returns -1 on a timeout, otherwise the byte for the 2 hex characters

        Dim highNibble As Integer
        Dim result As Integer

        ' Any negative result from ReadFilteredByte, including its -2 timeout, is turned into -1
        ' here.
        highNibble = ReadFilteredByte()
        If highNibble < 0 Then
            result = -1
            GoTo done
        End If
        ' Digits map to 0–9, and every other character is taken as a lowercase letter. So 'b' (98)
        ' becomes 98 - 97 + 10 = 11.
        If (highNibble >= 48) And (highNibble <= 57) Then
            highNibble = highNibble - 48
        Else
            highNibble = highNibble - 97 + 10
        End If

        Dim lowNibble As Integer
        lowNibble = ReadFilteredByte()
        If lowNibble < 0 Then
            result = -1
            GoTo done
        End If
        If (lowNibble >= 48) And (lowNibble <= 57) Then
            lowNibble = lowNibble - 48
        Else
            lowNibble = lowNibble - 97 + 10
        End If
        ' For the pair "b7": 11 * 16 + 7 = 183 (0xB7). This reverses ToHexHigh and ToHexLow.
        result = highNibble * 16 + lowNibble

done:
        Return result

    End Function

    Friend Function NeedsEscape(ByVal ch As Byte) As Boolean

        'Returns True if ch must be sent as &H18 followed by ch Xor &H40.
        'The byte that goes out is kept in LastLineEndingByte.

        Dim result As Boolean
        Dim current As Byte
        Dim currentLow As Byte
        Dim lastLow As Byte

        current = ch And &HFF
        ' A byte with bit 5 or 6 set (0x20–0x7F, 0xA0–0xFF) is never escaped. Only bytes in
        ' 0x00–0x1F and 0x80–0x9F reach the checks below.
        If (current And &H60) <> 0 Then
            result = False
            SerialNative.LastLineEndingByte = current
        Else
            currentLow = current And &H7F
            lastLow = SerialNative.LastLineEndingByte And &H7F

            ' The fixed set is 0x10, 0x11, 0x13, their bit-7 versions, and the escape byte 0x18
            ' itself. Example: 0x11 gives True and LastLineEndingByte 0x51, sent as 0x18 0x51.
            If ch = &H10 Or _
               ch = &H11 Or _
               ch = &H13 Or _
               ch = &H90 Or _
               ch = &H91 Or _
               ch = &H93 Or _
               ch = &H18 Then
                '(x) ing a XON or XOFF
                result = True
                SerialNative.LastLineEndingByte = current Xor &H40
            ElseIf currentLow = CarriageReturn And lastLow = &H40 And Not SerialNative.TransparentMode Then
                'Carriage return after &H40 while not in transparent mode
                result = True
                ' '@' (0x40) has bit 6 set, so it is stored unchanged. When "@" is followed by CR
                ' (0x0D), lastLow is 0x40 and the CR goes out as 0x18 0x4D. Comparing only the low
                ' 7 bits also catches 0x8D, and a previous 0xC0.
                SerialNative.LastLineEndingByte = current Xor &H40
            Else
                result = False
                SerialNative.LastLineEndingByte = current
            End If
        End If

        Return result

    End Function

    Friend Sub BuildEscapedFrame()

        'Escapes TransmitBuffer(0 .. BytesInTransmitBuffer - 1) into ReceiveBuffer.
        'Each byte that needs escaping is preceded by &H18 and sent (x)ed,
        'then the escaped bytes are written out.

        Dim escapeTotal As Integer
        Dim outIndex As Integer
        Dim index As Integer
        Dim current As Byte

        outIndex = 0
        ' Starts at 0 so the CR-after-'@' rule never sees a byte from an earlier frame.
        SerialNative.LastLineEndingByte = 0

        ' Output can be up to twice the input length, so ReceiveBuffer needs room for 2 ×
        ' BytesInTransmitBuffer bytes. Example: 0x41 0x11 becomes 0x41 0x18 0x51, and outIndex
        ' ends at 3.
        For index = &H0 To SerialNative.BytesInTransmitBuffer - 1

            current = SerialNative.TransmitBuffer(index)
            If NeedsEscape(current) Then
                escapeTotal = escapeTotal + 24
                SerialNative.ReceiveBuffer(outIndex) = &H18
                outIndex = outIndex + 1
            End If
            ' NeedsEscape leaves the byte to send in LastLineEndingByte, already XORed with 0x40
            ' when escaping is needed. It must therefore run before this read.
            SerialNative.ReceiveBuffer(outIndex) = SerialNative.LastLineEndingByte
            outIndex = outIndex + 1

        Next

        ' The whole escaped frame goes out in one WriteChunks call.
        SerialNative.WriteChunks(0, outIndex)

    End Sub

    Friend Sub WriteEscapedByte(ByVal ch As Byte)

        ' Determines if (x)ing and outputs the 1-2 bytes needed to EscapedBuffer
        Dim current As Byte
        Dim currentLow As Byte
        Dim count As Integer

        current = ch And &HFF
        count = 0
        ' In TransparentMode every byte with bits 5 and 6 clear is escaped, e.g. 0x05 becomes 0x18
        ' 0x45. Outside TransparentMode only the fixed set and CR after '@' are escaped. This
        ' differs from NeedsEscape, whose CR rule is off in TransparentMode.
        If ((current And &H60) = 0) And SerialNative.TransparentMode Then
            SerialNative.ReceiveBuffer(count) = &H18
            count = count + 1
            SerialNative.ReceiveBuffer(count) = current Xor &H40
            count = count + 1
            SerialNative.LastLineEndingByte = current Xor &H40
        Else
            ' Get the low 7 bits
            currentLow = current And &H7F
            ' Get the low 7 bits of LastLineEndingByte
            Dim lastLow As Byte = SerialNative.LastLineEndingByte And &H7F

            If ch = &H10 Or _
                ch = &H11 Or _
                ch = &H13 Or _
                ch = &H90 Or _
                ch = &H91 Or _
                ch = &H93 Or _
                ch = &H18 Then
                SerialNative.ReceiveBuffer(count) = &H18
                count = count + 1
                SerialNative.ReceiveBuffer(count) = current Xor &H40
                count = count + 1
                SerialNative.LastLineEndingByte = current Xor &H40
            ElseIf (currentLow = CarriageReturn) And (lastLow = &H40) Then
                'Carriage return after &H40
                SerialNative.ReceiveBuffer(count) = &H18
                count = count + 1
                SerialNative.ReceiveBuffer(count) = current Xor &H40
                count = count + 1
                SerialNative.LastLineEndingByte = current Xor &H40
            Else
                ' Sent unchanged, and remembered for the CR rule on the next call.
                SerialNative.ReceiveBuffer(count) = ch
                count = count + 1
                SerialNative.LastLineEndingByte = ch
            End If
        End If

        ' Writes one or two bytes from ReceiveBuffer(0..count-1). Callers must not keep other data
        ' in ReceiveBuffer(0..1) across this call.
        SerialNative.WriteChunks(0, count)

    End Sub

    Friend Sub WriteStagedBytes()

        ' UBound + 1 is the element count of a zero-based array. Each byte is escaped and written
        ' on its own, and LastLineEndingByte carries over from whatever was sent before.
        Dim stagedCount As Integer = UBound(SerialNative.StagedBytes) + 1
        Dim index As Integer

        For index = &H0 To stagedCount - 1
            WriteEscapedByte(SerialNative.StagedBytes(index))
        Next

    End Sub

    Friend Sub SendCancelSequence()

        Dim index As Integer

        ' Eight 0x18 bytes followed by eight 0x08 bytes, sent raw in one 16-byte write. On
        ' receipt, ReadUnescapedByte turns five 0x18 in a row into 0x110.
        For index = 0 To 7
            SerialNative.ReceiveBuffer(index) = 24
        Next

        For index = 0 To 7
            SerialNative.ReceiveBuffer(8 + index) = 8
        Next

        SerialNative.WriteChunks(0, 16)

    End Sub

    Friend Sub SendBinaryFrame()


        ' The lead-in '*', 0x18, 'A' is written raw, not escaped, so ReceiveFrame can match it
        ' byte for byte.
        SerialNative.ReceiveBuffer(0) = &H2A
        SerialNative.ReceiveBuffer(1) = &H18
        SerialNative.ReceiveBuffer(2) = &H41
        SerialNative.WriteChunks(0, 3)

        ' The seven bytes are: command, four HeaderBytes, CRC-16 high, CRC-16 low.
        ' ReceiveBinaryFrame reads them back in the same order.
        SerialNative.TransmitBuffer(0) = SerialNative.TransmitCommand
        Dim index As Integer
        For index = 0 To &H3
            SerialNative.TransmitBuffer(index + 1) = SerialNative.HeaderBytes(index)
        Next

        ' The CRC-16 over TransmitBuffer(0..4) is left in CrcHighByte and CrcLowByte, which are read
        ' next.
        SerialNative.ComputeCrc16(0, 5, True)
        SerialNative.TransmitBuffer(&H5) = SerialNative.CrcHighByte
        SerialNative.TransmitBuffer(&H6) = SerialNative.CrcLowByte

        ' Each byte is escaped on its own. LastLineEndingByte is not reset here, so the CR rule
        ' can link this frame to the previous byte sent.
        For index = &H0 To &H6
            WriteEscapedByte(SerialNative.TransmitBuffer(index))
        Next

    End Sub

    Friend Sub SendCrcFrame()

        ' The lead-in '*', 0x18, 'C' marks the CRC-32 header form. ReceiveCrcFrame checks the nine
        ' bytes that follow using a CRC-32 residue.
        SerialNative.ReceiveBuffer(0) = &H2A
        SerialNative.ReceiveBuffer(1) = &H18
        SerialNative.ReceiveBuffer(2) = &H43
        SerialNative.WriteChunks(0, 3)
        Dim index As Integer
        Dim unusedResult As Integer = 0

        SerialNative.ReceiveBuffer(0) = SerialNative.TransmitCommand
        SerialNative.TransmitBuffer(0) = SerialNative.TransmitCommand
        ' BuildCrc32Table is given the polynomial 0xEDB88320 and -1. Its result is the starting
        ' value fed to UpdateCrc32 below.
        Dim crc As Integer = SerialNative.BuildCrc32Table(&HEDB88320, -1)
        For index = &H0 To &H3
            SerialNative.ReceiveBuffer(index + 1) = SerialNative.HeaderBytes(index)
            SerialNative.TransmitBuffer(index + 1) = SerialNative.HeaderBytes(index)
        Next index
        crc = SerialNative.UpdateCrc32(0, 5, crc)
        ' The CRC-32 is stored most significant byte first in positions 5..8. The nine bytes go
        ' out from TransmitBuffer, since WriteEscapedByte uses ReceiveBuffer(0..1) as scratch.
        SerialNative.TransmitBuffer(5) = SerialNative.ShiftRight(crc, 24) And &HFF
        SerialNative.TransmitBuffer(6) = SerialNative.ShiftRight(crc, 16) And &HFF
        SerialNative.TransmitBuffer(7) = SerialNative.ShiftRight(crc, 8) And &HFF
        SerialNative.TransmitBuffer(8) = SerialNative.ShiftRight(crc, 0) And &HFF

        For index = &H0 To &H8
            WriteEscapedByte(SerialNative.TransmitBuffer(index))
        Next

    End Sub

    Friend Sub SendHexEncodedFrame()

        Dim index As Integer

        ' Layout, all raw: 0–1 "**", 2 0x18, 3 'B', 4–5 the command in hex, 6–13 the four
        ' HeaderBytes in hex (byte i at 6+2i and 7+2i), 14–17 the CRC-16 in hex, 18 CR, 19 0x8A,
        ' and an optional XON at 20. Example: command 0x01 with header 00 00 00 00 gives "**",
        ' 0x18, "B0100000000", then four CRC digits.
        SerialNative.ReceiveBuffer(0) = &H2A
        SerialNative.ReceiveBuffer(1) = &H2A
        SerialNative.ReceiveBuffer(2) = &H18
        SerialNative.ReceiveBuffer(3) = &H42
        SerialNative.ReceiveBuffer(4) = ToHexHigh(SerialNative.TransmitCommand)
        SerialNative.ReceiveBuffer(5) = ToHexLow(SerialNative.TransmitCommand)
        SerialNative.TransmitBuffer(0) = SerialNative.TransmitCommand
        For index = &H0 To &H3
            SerialNative.ReceiveBuffer(6 + 2 * index) = ToHexHigh(SerialNative.HeaderBytes(index))
            SerialNative.ReceiveBuffer(6 + 2 * index + 1) = ToHexLow(SerialNative.HeaderBytes(index))
            SerialNative.TransmitBuffer(index + 1) = SerialNative.HeaderBytes(index)
        Next
        SerialNative.ComputeCrc16(&H0, &H5, True)
        SerialNative.ReceiveBuffer(&HE) = ToHexHigh(SerialNative.CrcHighByte)
        SerialNative.ReceiveBuffer(&HF) = ToHexLow(SerialNative.CrcHighByte)
        SerialNative.ReceiveBuffer(&H10) = ToHexHigh(SerialNative.CrcLowByte)
        SerialNative.ReceiveBuffer(&H11) = ToHexLow(SerialNative.CrcLowByte)
        ' The line end is CR then 0x8A (0x0A with bit 7 set). Hex digits and these bytes are
        ' written without escaping.
        SerialNative.ReceiveBuffer(&H12) = CarriageReturn
        SerialNative.ReceiveBuffer(&H13) = &H8A
        ' XON follows the line end except for commands 8 and 3. ReadFilteredByte drops it on the
        ' receiving side, so ReceiveHexFrame's two line-end reads see only CR and 0x8A.
        If (SerialNative.TransmitCommand <> &H8) And (SerialNative.TransmitCommand <> &H3) Then
            SerialNative.ReceiveBuffer(&H14) = Xon
            SerialNative.WriteChunks(0, 21)
        Else
            SerialNative.WriteChunks(0, 20)
        End If

    End Sub

    Friend Sub SendPayloadFrame()

        ' BuildEscapedFrame sends TransmitBuffer(0..BytesInTransmitBuffer-1) escaped, using
        ' ReceiveBuffer as its output. ReceiveBuffer is therefore free again afterwards.
        BuildEscapedFrame()
        ' The confirm code is placed after the payload so the CRC-16 covers payload plus code.
        ' ReadPayloadFrame stores the terminator's low byte in the same position before checking, so
        ' both sides sum the same bytes. TransmitBuffer needs room for BytesInTransmitBuffer + 1
        ' bytes.
        SerialNative.TransmitBuffer(SerialNative.BytesInTransmitBuffer) = SerialNative.ConfirmCode And &HFF
        SerialNative.ComputeCrc16(&H0, SerialNative.BytesInTransmitBuffer + 1, True)
        ' 0x18 plus ConfirmCode ends the data. ReadUnescapedByte reports codes 0x68–0x6B as
        ' 0x168–0x16B, so a terminator can't be taken for a data byte.
        SerialNative.ReceiveBuffer(&H0) = &H18
        SerialNative.ReceiveBuffer(&H1) = SerialNative.ConfirmCode
        SerialNative.WriteChunks(0, 2)
        ' CRC bytes are escaped like data, high byte first, matching the read order in
        ' ReadPayloadFrame.
        WriteEscapedByte(SerialNative.CrcHighByte)
        WriteEscapedByte(SerialNative.CrcLowByte)
        ' For code 0x6B an XON is appended, written raw.
        If (SerialNative.ConfirmCode = &H6B) Then
            SerialNative.ReceiveBuffer(&H0) = Xon
            SerialNative.WriteChunks(0, 1)
        End If

    End Sub

    Friend Sub SendFrameCopy()
        Dim index As Integer

        ' The whole frame is copied first and sent from the copy, because WriteEscapedByte uses
        ' ReceiveBuffer(0..1) as scratch.
        Array.Copy(SerialNative.ReceiveBuffer, SerialNative.TransmitBuffer, SerialNative.BytesInTransmitBuffer)
        For index = &H0 To SerialNative.BytesInTransmitBuffer - 1
            WriteEscapedByte(SerialNative.TransmitBuffer(index))
        Next

        SerialNative.ReceiveBuffer(&H0) = &H18
        SerialNative.ReceiveBuffer(&H1) = SerialNative.ConfirmCode
        SerialNative.WriteChunks(0, 2)

        SerialNative.TransmitBuffer(SerialNative.BytesInTransmitBuffer) = SerialNative.ConfirmCode And &HFF
        ' The CRC-32 covers payload plus confirm code. Its four bytes go out most significant
        ' first, the order ReadFrameWithChecksum compares them in.
        SerialNative.Crc32Value = SerialNative.BuildCrc32Table(&HEDB88320, -1)
        SerialNative.Crc32Value = SerialNative.UpdateCrc32(0, SerialNative.BytesInTransmitBuffer + 1, SerialNative.Crc32Value)
        WriteEscapedByte(SerialNative.ShiftRight(SerialNative.Crc32Value, 24) And &HFF)
        WriteEscapedByte(SerialNative.ShiftRight(SerialNative.Crc32Value, 16) And &HFF)
        WriteEscapedByte(SerialNative.ShiftRight(SerialNative.Crc32Value, 8) And &HFF)
        WriteEscapedByte(SerialNative.ShiftRight(SerialNative.Crc32Value, 0) And &HFF)

        If (SerialNative.ConfirmCode = &H6B) Then
            SerialNative.ReceiveBuffer(&H0) = Xon
            SerialNative.WriteChunks(0, 1)
        End If

    End Sub

    Friend Function ComposeWord() As Integer

        Dim result As Integer

        ' HeaderBytes(0) is the least significant byte. The word is built from byte 3 downward,
        ' shifting left 8 bits each step, so 00 04 00 00 gives 0x400 = 1024.
        result = SerialNative.HeaderBytes(&H3)
        result = SerialNative.ShiftLeft(result, 8) + SerialNative.HeaderBytes(&H2)
        result = SerialNative.ShiftLeft(result, 8) + SerialNative.HeaderBytes(&H1)
        result = SerialNative.ShiftLeft(result, 8) + SerialNative.HeaderBytes(&H0)
        ComposeWord = result

    End Function

    Friend Function SplitWord(ByVal value As Integer) As Object

        ' Reverses ComposeWord: 1024 gives HeaderBytes 00 04 00 00.
        SerialNative.HeaderBytes(&H0) = value And &HFF
        SerialNative.HeaderBytes(&H1) = (SerialNative.ShiftRight(value, 8) And &HFF)
        SerialNative.HeaderBytes(&H2) = (SerialNative.ShiftRight(value, 16) And &HFF)
        SerialNative.HeaderBytes(&H3) = (SerialNative.ShiftRight(value, 24) And &HFF)

    End Function

    Friend Function ReadUnescapedByte() As Integer

        Dim result As Integer
        Dim received As Integer

        ' Any byte other than 0x18, including the -2 timeout, passes through unchanged.
        received = ReadFilteredByte()
        If received <> &H18 Then
            result = received
        Else
            ' It might be a (x)ed character
            received = ReadFilteredByte()

            If received < 0 Then
                result = received
            Else
                ' Up to three more 0x18 bytes after the first are skipped. A fifth consecutive
                ' 0x18 gives 0x110.
                If (received = &H18) Then
                    received = ReadFilteredByte()
                    If received < 0 Then
                        result = received
                        GoTo done
                    End If
                End If
                If received = &H18 Then
                    received = ReadFilteredByte()
                    If received < 0 Then
                        result = received
                        GoTo done
                    End If
                End If
                If received = &H18 Then
                    received = ReadFilteredByte()
                    If received < 0 Then
                        result = received
                        GoTo done
                    End If
                End If
                ' The byte after the escape is decoded as follows. 0x68–0x6B become 0x168–0x16B
                ' (bit 8 marks a terminator). 0x6C gives 0x7F and 0x6D gives 0xFF. A byte whose
                ' bits 5–6 are exactly 10 is XORed back, so 0x51 gives 0x11 and 0x4D gives 0x0D.
                ' Anything else is -1.
                If (received = &H18) Then
                    result = &H110
                ElseIf (((received = &H68) Or (received = &H69) Or _
                    (received = &H6A) Or (received = &H6B))) Then
                    result = (received Or &H100)
                ElseIf (received = &H6C) Then
                    result = &H7F
                ElseIf (received = &H6D) Then
                    result = &HFF
                ElseIf received < 0 Then
                    result = received
                ElseIf (received And &H60) = &H40 Then
                    result = received Xor &H40
                Else
                    result = -1
                End If
            End If
        End If

done:
        ReadUnescapedByte = result

    End Function

    Friend Function ReceiveHexFrame() As Integer

        Dim result As Integer
        Dim value As Integer

        ' Each field arrives as two hex characters. A -1 from ReadHexByte at any point aborts the
        ' frame with -1.
        value = ReadHexByte()
        If value = -1 Then
            result = -1
            GoTo done
        End If

        SerialNative.ReceivedCommand = value
        SerialNative.TransmitBuffer(&H0) = SerialNative.ReceivedCommand

        ' AwaitingCommand is cleared for commands 4 and 0xA as soon as the command byte is read,
        ' before the CRC check. A frame that later fails still clears it.
        If (SerialNative.ReceivedCommand = &H4) Or (SerialNative.ReceivedCommand = &HA) Then
            SerialNative.AwaitingCommand = False
        End If

        Dim index As Integer
        For index = &H0 To &H3
            value = ReadHexByte()
            If value = -1 Then
                result = -1
                GoTo done
            End If
            ' Bytes are kept both in HeaderBytes and in TransmitBuffer(1..4). The CRC-16 is
            ' computed over TransmitBuffer(0..4).
            SerialNative.HeaderBytes(index) = value
            SerialNative.TransmitBuffer(index + 1) = value
        Next index
        SerialNative.ComputeCrc16(&H0, &H5, True)

        value = ReadHexByte()
        If value = -1 Then
            result = -1
            GoTo done
        End If
        Dim crcHighReceived As Byte = value

        value = ReadHexByte()
        If value = -1 Then
            result = -1
            GoTo done
        End If
        Dim crcLowReceived As Byte = value

        If (crcHighReceived <> SerialNative.CrcHighByte) Or (crcLowReceived <> SerialNative.CrcLowByte) Then
            result = -1
            GoTo done
        End If

        ' The two line-end bytes are read and discarded. Any XON after them is filtered out on a
        ' later read.
        Dim lineEnd As Integer = ReadFilteredByte()
        lineEnd = ReadFilteredByte()
        result = SerialNative.ReceivedCommand

done:
        ReceiveHexFrame = result

    End Function

    Friend Function ReceiveBinaryFrame() As Integer

        Dim result As Integer
        Dim value As Integer

        value = ReadUnescapedByte()
        ' The command byte must be a plain 0–255 value. A terminator (0x1xx) or a negative result
        ' rejects the frame.
        If value < 0 Or value > &HFF Then
            result = -1
            GoTo done
        End If

        SerialNative.ReceivedCommand = value
        SerialNative.TransmitBuffer(&H0) = SerialNative.ReceivedCommand

        If (SerialNative.ReceivedCommand = &H4) Or (SerialNative.ReceivedCommand = &HA) Then
            SerialNative.AwaitingCommand = False
        End If

        Dim index As Integer
        For index = &H0 To &H3
            value = ReadUnescapedByte()
            ' A value with bits above the low eight, such as 0x110 or a terminator, fails the
            ' frame.
            If SerialNative.ShiftRight(value, 8) <> 0 Then
                result = -1
                GoTo done
            End If
            SerialNative.HeaderBytes(index) = (value And &HFF)
            SerialNative.TransmitBuffer(index + 1) = (value And &HFF)
        Next index
        ' The computed pair in CrcHighByte and CrcLowByte is compared below with the two bytes
        ' received.
        SerialNative.ComputeCrc16(&H0, &H5, True)

        value = ReadUnescapedByte()
        If SerialNative.ShiftRight(value, 8) <> 0 Then
            result = -1
            GoTo done
        End If
        Dim crcHighReceived As Byte = (value And &HFF)

        value = ReadUnescapedByte()
        If SerialNative.ShiftRight(value, 8) <> 0 Then
            result = -1
            GoTo done
        End If
        Dim crcLowReceived As Byte = (value And &HFF)

        If (crcHighReceived <> SerialNative.CrcHighByte) Or (crcLowReceived <> SerialNative.CrcLowByte) Then
            result = -1
            GoTo done
        End If

        result = SerialNative.ReceivedCommand

done:
        ReceiveBinaryFrame = result

    End Function

    Friend Function ReceiveCrcFrame() As Integer

        Dim value As Integer
        Dim result As Integer

        value = ReadUnescapedByte()
        If value < 0 Or value > &HFF Then
            result = -1
            GoTo done
        End If

        SerialNative.ReceivedCommand = value
        SerialNative.TransmitBuffer(&H0) = SerialNative.ReceivedCommand

        If (SerialNative.ReceivedCommand = &H4) Or _
        (SerialNative.ReceivedCommand = &HA) Then
            SerialNative.AwaitingCommand = False
        End If

        Dim index As Integer

        For index = &H0 To &H3
            value = ReadUnescapedByte()
            If SerialNative.ShiftRight(value, 8) <> 0 Then
                result = -1
                GoTo done
            End If
            SerialNative.HeaderBytes(index) = (value And 255)
            SerialNative.TransmitBuffer(index + 1) = (value And 255)
        Next index

        ' The four CRC bytes are stored in TransmitBuffer(5..8) so the residue check below runs
        ' over all nine bytes at once.
        value = ReadUnescapedByte()
        If SerialNative.ShiftRight(value, 8) <> 0 Then
            result = -1
            GoTo done
        End If
        SerialNative.TransmitBuffer(5) = (value And 255)

        value = ReadUnescapedByte()
        If SerialNative.ShiftRight(value, 8) <> 0 Then
            result = -1
            GoTo done
        End If
        SerialNative.TransmitBuffer(6) = (value And 255)

        value = ReadUnescapedByte()
        If SerialNative.ShiftRight(value, 8) <> 0 Then
            result = -1
            GoTo done
        End If
        SerialNative.TransmitBuffer(7) = (value And 255)

        value = ReadUnescapedByte()
        If SerialNative.ShiftRight(value, 8) <> 0 Then
            result = -1
            GoTo done
        End If
        SerialNative.TransmitBuffer(8) = (value And 255)

        ' Run over the header and its four CRC bytes, a good CRC-32 leaves the residue &HDEBB20E3.
        SerialNative.Crc32Value = SerialNative.BuildCrc32Table(&HEDB88320, -1)
        SerialNative.Crc32Value = SerialNative.UpdateCrc32(0, &H9, SerialNative.Crc32Value)

        If SerialNative.Crc32Value <> &HDEBB20E3 Then
            result = -1
            GoTo done
        End If

        result = SerialNative.ReceivedCommand

done:
        ReceiveCrcFrame = result

    End Function

    Friend Function ReadPayloadFrame() As Integer

        ' Data bytes build up at TransmitBuffer(ReceivedByteCount). On success ReceivedByteCount
        ' is the data length; the terminator's byte stored just after the data is not counted.
        SerialNative.ReceivedByteCount = &H0
        Dim value As Integer
        Dim crcHighReceived As Byte
        Dim result As Integer

        Do
            value = ReadUnescapedByte()
            If SerialNative.ShiftRight(value, 8) <> &H0 Then
                ' Terminator: its low byte (0x68–0x6B) is stored after the data, so the CRC-16
                ' covers data plus code, the same bytes SendPayloadFrame fed to its CRC. The
                ' result is the marked value, e.g. 0x16B.
                If (value = &H168) Or _
                 (value = &H169) Or _
                 (value = &H16A) Or _
                 (value = &H16B) Then
                    ' The terminator may use the last slot (index = UBound). Data may not (see the
                    ' check below), which leaves that slot free for it.
                    If SerialNative.ReceivedByteCount > UBound(SerialNative.TransmitBuffer) Then
                        result = -1
                        GoTo done
                    End If
                    SerialNative.TransmitBuffer(SerialNative.ReceivedByteCount) = (value And &HFF)
                    SerialNative.ComputeCrc16(0, SerialNative.ReceivedByteCount + 1, True)

                    crcHighReceived = ReadUnescapedByte() And &HFF
                    Dim crcLowReceived As Byte = ReadUnescapedByte() And &HFF

                    If (crcHighReceived <> SerialNative.CrcHighByte) Or _
                    (crcLowReceived <> SerialNative.CrcLowByte) Then
                        result = -1
                        GoTo done
                    End If
                    Exit Do
                End If
                ' 0x110 (five 0x18 in a row) ends the frame with result 0x10.
                If value = &H110 Then
                    value = &H10
                    Exit Do
                End If
            Else
                ' A -2 timeout ends the read with -2, and -3 is also reported as -2.
                If value = &HFFFFFFFE Then 'No more data available on timeout
                    value = &HFFFFFFFE
                    Exit Do
                End If
                If value = &HFFFFFFFD Then
                    value = &HFFFFFFFE
                    Exit Do
                End If
            End If

            If SerialNative.ReceivedByteCount >= UBound(SerialNative.TransmitBuffer) Then
                result = -1
                GoTo done
            End If
            SerialNative.TransmitBuffer(SerialNative.ReceivedByteCount) = (value And &HFF)
            SerialNative.ReceivedByteCount = SerialNative.ReceivedByteCount + 1
        Loop

        crcHighReceived = SerialNative.RxBuffer(0)
        ' result is the terminator value, 0x10, or -2. Only the terminator path has checked a CRC.
        result = value

done:
        Return result

    End Function

    ''' <summary>
    ''' Works like ReadPayloadFrame, except the terminator is followed by four CRC-32 bytes. They arrive
    ''' most significant first, the order SendFrameCopy writes them in.
    ''' </summary>
    Friend Function ReadFrameWithChecksum() As Integer

        Dim value As Integer
        Dim crcByte3 As Byte
        Dim crcByte2 As Byte
        Dim crcByte1 As Byte
        Dim crcByte0 As Byte
        Dim result As Integer
        Dim dataIndex As Integer

        ' dataIndex counts data bytes. ReceivedByteCount is set only on the terminator path, so
        ' after a timeout or 0x110 it keeps its previous value.
        dataIndex = &H0

        Do
            value = ReadUnescapedByte()
            If SerialNative.ShiftRight(value, 8) <> &H0 Then
                If (value = &H168) Or _
                (value = &H169) Or _
                (value = &H16A) Or _
                (value = &H16B) Then
                    ' Unlike ReadPayloadFrame, data may also fill the last slot. A terminator
                    ' arriving when dataIndex = UBound + 1 therefore fails the frame.
                    If dataIndex > UBound(SerialNative.TransmitBuffer) Then
                        result = -1
                        GoTo done
                    End If
                    SerialNative.TransmitBuffer(dataIndex) = (value And &HFF)
                    SerialNative.ReceivedByteCount = dataIndex
                    ' The CRC-32 covers data plus the terminator's low byte, the same bytes
                    ' SendFrameCopy computed it over.
                    SerialNative.Crc32Value = SerialNative.BuildCrc32Table(&HEDB88320, -1)
                    SerialNative.Crc32Value = SerialNative.UpdateCrc32(0, dataIndex + 1, SerialNative.Crc32Value)
                    crcByte3 = ReadUnescapedByte() And &HFF
                    crcByte2 = ReadUnescapedByte() And &HFF
                    crcByte1 = ReadUnescapedByte() And &HFF
                    crcByte0 = ReadUnescapedByte() And &HFF

                    If (crcByte3 <> (SerialNative.ShiftRight(SerialNative.Crc32Value, 24) And &HFF)) Or _
                    (crcByte2 <> (SerialNative.ShiftRight(SerialNative.Crc32Value, 16) And &HFF)) Or _
                    (crcByte1 <> (SerialNative.ShiftRight(SerialNative.Crc32Value, 8) And &HFF)) Or _
                    (crcByte0 <> (SerialNative.ShiftRight(SerialNative.Crc32Value, 0) And &HFF)) Then
                        result = -1
                        GoTo done
                    End If
                    Exit Do
                End If
                If value = &H110 Then
                    value = &H10
                    Exit Do
                End If
            Else
                If value = &HFFFFFFFE Then 'No more data available on timeout
                    value = &HFFFFFFFE
                    Exit Do
                End If
                If value = &HFFFFFFFD Then
                    value = &HFFFFFFFE
                    Exit Do
                End If
            End If
            If dataIndex > UBound(SerialNative.TransmitBuffer) Then
                result = -1
                GoTo done
            End If
            SerialNative.TransmitBuffer(dataIndex) = (value And &HFF)
            dataIndex = dataIndex + 1
        Loop

        result = value

done:
        Return result

    End Function

    ''' <summary>
    ''' Dispatches on the frame header: "**" &amp;H18 "B" is a hex frame, "*" &amp;H18 "A" a
    ''' binary frame and "*" &amp;H18 "C" a CRC-32 frame, matching the Send routines. FrameType
    ''' records the letter. Any other sequence gives -1 and sets ReceivedCommand to -1.
    ''' </summary>
    Friend Function ReceiveFrame() As Integer

        Dim received As Integer
        Dim result As Integer

        ' The first byte may be '*' (42), 'r' (0x72) or 0x110. Anything else gives -1.
        received = ReadFilteredByte()
        If (received <> 42) And (received <> &H72) And (received <> &H110) Then
            SerialNative.ReceivedCommand = -1
            result = -1
        ElseIf received = &H110 Then
            SerialNative.ReceivedCommand = &H10
            result = &H110
        Else
            ' After 'r', three more bytes are read and only the last one is checked. It must be
            ' '*', which then stands for the frame's first '*'. Example: 'r', x, y, '*', '*',
            ' 0x18, 'B' leads to ReceiveHexFrame.
            If received = &H72 Then
                'Don't act on this
                received = ReadFilteredByte()
                received = ReadFilteredByte()
                received = ReadFilteredByte()
                If received <> &H2A Then
                    SerialNative.ReceivedCommand = -1
                    result = -1
                    GoTo done
                End If
            End If

            ' The second byte picks the frame form. Another '*' means a hex frame ('**', 0x18,
            ' 'B'); 0x18 means a binary frame followed by 'A' or 'C'. Example: 2A 18 43 sets
            ' FrameType 0x43 and calls ReceiveCrcFrame.
            received = ReadFilteredByte()
            If (received = &H2A) Then
                received = ReadFilteredByte()
                If received <> &H18 Then
                    SerialNative.ReceivedCommand = -1
                    result = -1
                Else
                    received = ReadFilteredByte()
                    If received <> &H42 Then
                        SerialNative.ReceivedCommand = -1
                        result = -1
                    Else
                        SerialNative.FrameType = &H42
                        result = ReceiveHexFrame()
                    End If
                End If

            ElseIf received = &H18 Then
                received = ReadFilteredByte()

                If received = &H41 Then
                    SerialNative.FrameType = &H41
                    result = ReceiveBinaryFrame()
                ElseIf received = &H43 Then
                    SerialNative.FrameType = &H43
                    result = ReceiveCrcFrame()
                Else
                    SerialNative.ReceivedCommand = -1
                    result = -1
                End If

            Else
                SerialNative.ReceivedCommand = -1
                result = -1
            End If
        End If

done:
        Return result

    End Function

    ''' <summary>
    ''' Opens the file named by FileList(fileIndex) for reading (GENERIC_READ, no sharing,
    ''' OPEN_EXISTING) and builds the transfer header in TransmitBuffer. Returns False when
    ''' CreateFile returns INVALID_HANDLE_VALUE (-1).
    ''' </summary>
    Friend Function OpenFileToSend(ByVal fileIndex As Integer) As Boolean

        ' Full path for CreateFile. FilePath is overwritten further down with just the list entry,
        ' which is used for the header.
        SerialNative.FilePath = SerialNative.WorkDir & Messages.GetString(&H1) & SerialNative.FileList(fileIndex)

        SerialNative.FileHandle = CreateFile(SerialNative.FilePath, SerialNative.GenericRead, 0, 0, SerialNative.OpenExisting, SerialNative.FileAttributeNormal, 0)
        Dim index As Integer
        Dim fileSizeHigh As Integer
        If SerialNative.FileHandle = SerialNative.InvalidHandleValue Then
            OpenFileToSend = False
        Else

            ' Only the low 32-bit size returned by GetFileSize feeds FileSize and BlockCount.
            SerialNative.FileSize = GetFileSize(SerialNative.FileHandle, fileSizeHigh)
            SerialNative.CurrentFileSize = SerialNative.FileSize

            SerialNative.CurrentFileName = SerialNative.FileList(fileIndex)
            SerialNative.BytesTransferred = 0

            ' Ceiling of FileSize / 1024: 2500 gives 2, plus 1 for the 452-byte remainder, so 3
            ' blocks.
            SerialNative.BlockCount = SerialNative.FileSize \ 1024
            If (SerialNative.FileSize Mod 1024) <> 0 Then
                SerialNative.BlockCount = SerialNative.BlockCount + 1
            End If

            SerialNative.BytesInTransmitBuffer = 0
            SerialNative.FilePath = SerialNative.FileList(fileIndex)
            ' Header name: A–Z are lowercased, '\' becomes '/', and other characters are copied as
            ' their Asc value. Example: "Data\A.TXT" becomes "data/a.txt".
            For index = &H1 To Len(SerialNative.FilePath)
                If (Asc(Mid(SerialNative.FilePath, index, 1)) >= Asc("A")) And (Asc(Mid(SerialNative.FilePath, index, 1)) <= Asc("Z")) Then
                    SerialNative.TransmitBuffer(SerialNative.BytesInTransmitBuffer) = Asc(Mid(SerialNative.FilePath, index, 1)) - Asc("A") + Asc("a")
                ElseIf (Asc(Mid(SerialNative.FilePath, index, 1)) = Asc("\")) Then
                    SerialNative.TransmitBuffer(SerialNative.BytesInTransmitBuffer) = Asc("/")
                Else
                    SerialNative.TransmitBuffer(SerialNative.BytesInTransmitBuffer) = Asc(Mid(SerialNative.FilePath, index, 1))
                End If
                SerialNative.BytesInTransmitBuffer = SerialNative.BytesInTransmitBuffer + 1
            Next index

            '//Placed here to add null termination to end
            SerialNative.TransmitBuffer(SerialNative.BytesInTransmitBuffer) = &H0
            SerialNative.BytesInTransmitBuffer = SerialNative.BytesInTransmitBuffer + 1

            ' The size follows as decimal ASCII digits and a NUL. For a 2500-byte "Data\A.TXT" the
            ' header is 11 + 5 = 16 bytes, leaving BytesInTransmitBuffer at 16.
            Dim sizeText As String = "" & SerialNative.FileSize

            For index = &H1 To Len(sizeText)
                SerialNative.TransmitBuffer(SerialNative.BytesInTransmitBuffer) = Asc(Mid(sizeText, index, 1))
                SerialNative.BytesInTransmitBuffer = SerialNative.BytesInTransmitBuffer + 1
            Next index

            '//Placed here to add null termination to end
            SerialNative.TransmitBuffer(SerialNative.BytesInTransmitBuffer) = &H0
            SerialNative.BytesInTransmitBuffer = SerialNative.BytesInTransmitBuffer + 1

            OpenFileToSend = True
        End If

    End Function

    ''' <summary>
    ''' Parses the header built by OpenFileToSend from TransmitBuffer(0..ReceivedByteCount). ":" and "\"
    ''' are dropped from the name, and the name ends at the first NUL or space. Digits after that
    ''' build FileSize; the next NUL or space stops parsing, and other characters are skipped. A NUL
    ''' or space right after the name's terminator leaves FileSize at 0. Example: "data/a.txt" NUL
    ''' "2500" NUL gives FilePath "data/a.txt" and FileSize 2500.
    ''' </summary>
    Friend Sub ParseFileHeader()

        Dim index As Integer
        Dim inFileName As Boolean

        ' Reset all file params
        SerialNative.FileSize = &H0
        inFileName = True
        SerialNative.FilePath = ""

        ' The inclusive bound reaches the byte stored at index ReceivedByteCount. With a header
        ' built by OpenFileToSend, the second NUL stops the loop before that point.
        For index = &H0 To SerialNative.ReceivedByteCount
            If (SerialNative.TransmitBuffer(index) <> Asc(":")) And _
            (SerialNative.TransmitBuffer(index) <> Asc("\")) And _
            (inFileName) And _
            (SerialNative.TransmitBuffer(index) <> 0) Then
                ' Each kept byte is added with Chr. ':' and '\' are dropped only while still
                ' inside the name.
                SerialNative.FilePath = SerialNative.FilePath & Chr(SerialNative.TransmitBuffer(index))
            ElseIf (inFileName) And ((SerialNative.TransmitBuffer(index) = 0) Or (SerialNative.TransmitBuffer(index) = Asc(" "))) Then
                '//End of filename found
                inFileName = False
            ElseIf ((Not inFileName) And ((SerialNative.TransmitBuffer(index) >= Asc("0")) And (SerialNative.TransmitBuffer(index) <= Asc("9")))) Then
                '//Found file length to download
                SerialNative.FileSize = &HA * SerialNative.FileSize + SerialNative.TransmitBuffer(index) - 48
            ElseIf (Not inFileName) And ((SerialNative.TransmitBuffer(index) = 0) Or (SerialNative.TransmitBuffer(index) = Asc(" "))) Then
                '//End of data to read found
                Exit For
            End If
        Next

        SerialNative.CurrentFileName = SerialNative.FilePath
        SerialNative.CurrentFileSize = SerialNative.FileSize
        SerialNative.BytesTransferred = 0

    End Sub

    Friend Sub WriteReceivedBlock()

        writeOverlapped.EventHandle = SerialNative.WriteEventHandle
        Dim writeResult As Integer
        Dim bytesWritten As Integer
        ' Writes TransmitBuffer(0..ReceivedByteCount-1), the data left by ReadPayloadFrame or
        ' ReadFrameWithChecksum, to FileHandle. It is a synchronous write (overlapped pointer 0),
        ' and the terminator byte after the data is not included.
        writeResult = WriteFile(SerialNative.FileHandle, SerialNative.TransmitBuffer, SerialNative.ReceivedByteCount, _
                                bytesWritten, 0)

    End Sub

End Module
End Namespace
