Namespace App.Encoding
Module SerialTransfer
	'----------------
	'Externals
	'----------------

	'For Windows Mobile Framework
	Private Declare Auto Function BuildCommDCB Lib "coredll.dll" Alias "BuildCommDCB" (ByVal lpDef As String, ByRef lpDCB As SerialNative.DeviceControlBlock) As Integer
	Private Declare Function SetCommState Lib "coredll.dll" Alias "SetCommState" (ByVal hCommDev As Integer, ByRef lpDCB As SerialNative.DeviceControlBlock) As Integer
	Private Declare Function GetCommState Lib "coredll.dll" Alias "GetCommState" (ByVal hCommDev As Integer, ByRef lpDCB As SerialNative.DeviceControlBlock) As Integer
	Private Declare Function GetCommTimeouts Lib "coredll.dll" Alias "GetCommTimeouts" (ByVal hFile As Integer, ByRef lpCommTimeouts As SerialNative.CommTimeouts) As Integer
	Private Declare Function SetCommTimeouts Lib "coredll.dll" Alias "SetCommTimeouts" (ByVal hFile As Integer, ByRef lpCommTimeouts As SerialNative.CommTimeouts) As Integer
	Private Declare Function PurgeComm Lib "coredll.dll" Alias "PurgeComm" (ByVal hFile As Integer, ByVal dwFlags As Integer) As Integer
	Private Declare Function SetupComm Lib "coredll.dll" Alias "SetupComm" (ByVal hFile As Integer, ByVal dwInQueue As Integer, ByVal dwOutQueue As Integer) As Integer
	Private Declare Function GetCommError Lib "coredll.dll" Alias "GetCommError" (ByVal hFile As Integer, ByRef lpStat As SerialNative.CommStatus) As Integer
	Private Declare Function ClearCommError Lib "coredll.dll" Alias "ClearCommError" (ByVal hFile As Integer, ByRef lpErrors As Integer, ByRef lpStat As SerialNative.CommStatus) As Integer
	Private Declare Function GetLastError Lib "coredll.dll" Alias "GetLastError" () As Integer
	Private Declare Function SetCommBreak Lib "coredll.dll" Alias "SetCommBreak" (ByVal hFile As Integer) As Boolean
	Private Declare Function ClearCommBreak Lib "coredll.dll" Alias "ClearCommBreak" (ByVal hFile As Integer) As Boolean
	Private Declare Function EscapeCommFunction Lib "coredll.dll" Alias "EscapeCommFunction" (ByVal hFile As Integer, ByVal dwFunc As Integer) As Boolean
	Private Declare Auto Function CreateFile Lib "coredll.dll" Alias "CreateFile" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As Integer, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer
	Private Declare Function WriteFile Lib "coredll.dll" Alias "WriteFile" (ByVal hFile As Integer, ByVal lpBuffer As Byte(), ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByVal lpOverlapped As Integer) As Integer
	Private Declare Function WriteFileOverlapped Lib "coredll.dll" Alias "WriteFile" (ByVal hFile As Integer, ByVal lpBuffer As Byte(), ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByRef lpOverlapped As SerialNative.Overlapped) As Integer
	Private Declare Function ReadFile Lib "coredll.dll" Alias "ReadFile" (ByVal hFile As Integer, <System.Runtime.InteropServices.Out()> ByVal lpBuffer As Byte(), ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByVal lpOverlapped As Integer) As Integer
	Private Declare Function ReadFileOverlapped Lib "coredll.dll" Alias "ReadFile" (ByVal hFile As Integer, <System.Runtime.InteropServices.Out()> ByVal lpBuffer As Byte(), ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByRef lpOverlapped As SerialNative.Overlapped) As Integer
	Private Declare Function CloseHandle Lib "coredll.dll" Alias "CloseHandle" (ByVal hObject As Integer) As Boolean
	Friend Declare Function GetCommModemStatus Lib "coredll.dll" Alias "GetCommModemStatus" (ByVal hFile As Integer, ByRef lpModemStat As Integer) As Boolean
	Private Declare Function SetEvent Lib "coredll.dll" Alias "SetEvent" (ByVal hEvent As Integer) As Boolean
	Private Declare Function WaitForSingleObject Lib "coredll.dll" Alias "WaitForSingleObject" (ByVal hHandle As Integer, ByVal dwMilliseconds As Integer) As Integer
	Private Declare Function GetOverlappedResult Lib "coredll.dll" Alias "GetOverlappedResult" (ByVal hFile As Integer, ByRef lpOverlapped As SerialNative.Overlapped, ByRef lpNumberOfBytesTransferred As Integer, ByVal bWait As Integer) As Integer
	Private Declare Function SetCommMask Lib "coredll.dll" Alias "SetCommMask" (ByVal hFile As Integer, ByVal dwEvtMask As Integer) As Integer
	Private Declare Auto Function CreateEvent Lib "coredll.dll" Alias "CreateEvent" (ByVal lpEventAttributes As Integer, ByVal bManualReset As Integer, ByVal bInitialState As Integer, ByVal lpName As String) As Integer
	Private Declare Function GetFileSize Lib "coredll.dll" Alias "GetFileSize" (ByVal hFile As Integer, ByRef lpFileSizeHigh As Integer) As Integer
	Private Declare Sub Sleep Lib "coredll.dll" Alias "Sleep" (ByVal dwMilliseconds As Integer)
	Private Declare Function SetFilePointer Lib "coredll.dll" Alias "SetFilePointer" (ByVal hFile As Integer, ByVal lDistanceToMove As Integer, ByVal lpDistanceToMoveHigh As Integer, ByVal dwMoveMethod As Integer) As Integer
	Private Declare Function FlushFileBuffer Lib "coredll.dll" Alias "FlushFileBuffer" (ByVal hFile As Integer) As Integer


	'----------------
	'Code Start
	'----------------

	Private Const StateOff As Integer = 0
	Private Const StateOn As Integer = 1

	Private MaxPacketSize As Integer	'Max Packet Size
	Private PacketTimeout As Integer
	Private PadCount As Integer
	Private PadChar As Byte		'Pad char
	Private PacketTerminator As Byte		'* prefix (actual)
	Private ControlPrefix As Byte		'& prefix (actual)
	Private HighBitPrefix As Byte		'High bit prefix
	Private CheckType As Byte		'Check Type
	Private RepeatPrefix As Byte		'Repeat prefix
	Private FileProperties As Byte		'Binary File Properties
	Private TxDelay As Integer
	Private MaxFileSize As Integer
	Private UseCompression As Boolean	'Append Compression
	Private UseHighBitPrefix As Boolean	'High bit Flag

	''' <summary>
	''' Set by ReceivePacket to 4 for a short header and 7 for an extended one.
	''' </summary>
	Private DataIndex As Integer	'the index of the data part of the packet
	Private SavedLength As Integer	'the output pointers that are saved at push

	'packet prefix to encode
	Private Const PropertyNone As Integer = &H0
	Private Const PropertyFileSize As Integer = &H2
	Private Const PropertyTxDelay As Integer = &H4
	Private Const PropertyReserved As Integer = &H8

	'externally defined: init
	Friend BufferedCount As Integer	'number of bytes in PacketBuffer
	Friend ReadPosition As Integer	'index to get a byte from PacketBuffer
	Private LocalFileHandle As Integer	'file handle
	''' <summary>
	''' VB array bounds make each buffer 4097 bytes.
	''' </summary>
	Private PageBuffer(4096) As Byte	'incoming data file pages
	Private BackupBuffer(4096) As Byte	'a buffer for packet backup
	Private PacketBuffer(4096) As Byte	'completed packets

	Friend Function ReadChunk(ByVal offset As Integer, ByVal count As Integer) As Integer
		Dim bytesRead As Integer
		ReDim SerialNative.ChunkBuffer(count - 1)
		' 997 is ERROR_IO_PENDING; the wait is capped at 500 ms, GetOverlappedResult then gives
		' the count read so far, and only bytesRead bytes are copied.
		If ReadFileOverlapped(SerialNative.PortHandle, SerialNative.ChunkBuffer, count, bytesRead, SerialNative.ReadOverlapped) = 0 AndAlso GetLastError() = SerialNative.ErrorIoPending Then
			'Reading is pending, wait for completion
			WaitForSingleObject(SerialNative.ReadOverlapped.EventHandle, 500)
			GetOverlappedResult(SerialNative.PortHandle, SerialNative.ReadOverlapped, bytesRead, 0)
		End If
		Array.Copy(SerialNative.ChunkBuffer, 0, PacketBuffer, offset, bytesRead)
		Sleep(10)
		Return bytesRead
	End Function

	Friend Function TryReadByte() As Boolean
		'reads the next byte from the port into RxBuffer(0), returns False after a timeout or on a stop
		Dim retries As Integer
		retries = 0
		Do
			' Refills only after every buffered byte has been taken, starting again at index 0,
			' with at most 1600 bytes per read.
			If ReadPosition = BufferedCount Then
				Dim available As Integer = SerialNative.GetInputQueueLength()
				If available > 0 Then
					If available > 1600 Then
						BufferedCount = ReadChunk(0, 1600)
					Else
						BufferedCount = ReadChunk(0, available)
					End If
					ReadPosition = 0	'reset to the beginning of the page
				End If
			End If
			If ReadPosition < BufferedCount Then
				SerialNative.RxBuffer(0) = PacketBuffer(ReadPosition)
				ReadPosition += 1
				Return True
			Else
				' About 1000 polls of 10 ms, roughly ten seconds without a byte, count as a
				' timeout; a stop ends the wait at once.
				Sleep(10)
				retries += 1
				If retries > 1000 Or SerialNative.StopRequested Then
					Return False
				End If
			End If
		Loop
	End Function 'TryReadByte

	''' <summary>
	''' The length 9 passed to SendPacket must equal the number of message bytes stored.
	''' </summary>
	Friend Sub SendCancelMessage()
		'Send error packet with the text "Cancelled"
		SerialNative.TransmitBuffer(0) = &H43 'C
		SerialNative.TransmitBuffer(1) = &H61 'a
		SerialNative.TransmitBuffer(2) = &H6E 'n
		SerialNative.TransmitBuffer(3) = &H63 'c
		SerialNative.TransmitBuffer(4) = &H65 'e
		SerialNative.TransmitBuffer(5) = &H6C 'l
		SerialNative.TransmitBuffer(6) = &H6C 'l
		SerialNative.TransmitBuffer(7) = &H65 'e
		SerialNative.TransmitBuffer(8) = &H64 'd
		SendPacket(&H45, SerialNative.SequenceNumber, 9)
	End Sub

	''' <summary>
	''' Maps 0 to 94 onto printable &amp;H20 to &amp;H7E, so 80 becomes &amp;H70; ShiftDown32 undoes
	''' it and gives a negative value for bytes below &amp;H20.
	''' </summary>
	Friend Function ShiftUp32(ByVal value As Byte) As Integer
		Return value + &H20
	End Function 'ShiftUp32

	Friend Function ShiftDown32(ByVal value As Byte) As Integer
		Return value - &H20
	End Function 'ShiftDown32

	''' <summary>
	''' Flips bit 6, mapping 0 to 31 onto &amp;H40 to &amp;H5F and 127 onto &amp;H3F, and back
	''' again.
	''' </summary>
	Friend Function ToggleBit6(ByVal value As Byte) As Integer
		Return value Xor &H40
	End Function 'ToggleBit6

	''' <summary>
	''' Sequence numbers wrap at 64: 63 goes to 0, and PrevIndex64(0) gives 63, as does any negative
	''' index.
	''' </summary>
	Friend Function NextIndex64(ByVal index As Integer) As Integer
		Return (index + 1) Mod 64
	End Function 'NextIndex64

	Friend Function PrevIndex64(ByVal index As Integer) As Integer
		If index <= 0 Then index = 64
		index -= 1
		Return index
	End Function 'PrevIndex64

	Friend Function IsControlChar(ByVal value As Integer) As Boolean
		If value <= 31 Or value = 127 Then Return True Else Return False
	End Function 'IsControlChar

	Friend Function HasHighBit(ByVal value As Integer) As Boolean
		If (value And &H80) <> 0 Then
			Return True
		Else
			Return False
		End If
	End Function 'HasHighBit

	''' <summary>
	''' The check width plus 2 for sequence and type: 1, 2 or 3 check chars for &amp;H31, &amp;H32
	''' and &amp;H33; any other type counts as &amp;H33.
	''' </summary>
	Friend Function GetModeWidth() As Integer
		If CheckType = &H31 Then
			Return 3
		ElseIf CheckType = &H32 Then
			Return 4
		Else '&H33
			Return 5
		End If
	End Function 'GetModeWidth

	''' <summary>
	''' Type &amp;H33 uses a CRC computed over the buffer instead, so the running sum is left alone.
	''' </summary>
	Friend Sub UpdateChecksum(ByVal value As Byte)
		'Appends the current char to check sum
		If CheckType = &H31 Or CheckType = &H32 Then
			SerialNative.Checksum += value
		End If
	End Sub 'UpdateChecksum

	Friend Sub SendPacket(ByVal packetType As Byte, ByVal sequence As Integer, ByVal length As Integer)
		'Encode
		Dim i, totalLength As Integer
		' These pad bytes are written out before the header is built, because the header reuses
		' the same buffer positions from index 0.
		If PadCount > 0 Then '/PadCount>0 sends pad chars
			For i = 0 To PadCount - 1
				SerialNative.ReceiveBuffer(i) = PadChar
			Next
			SerialNative.WriteChunks(0, PadCount)
		End If

		'encode packet header
		SerialNative.ReceiveBuffer(0) = 1	'header is always 1
		' The length char counts sequence, type, data and check chars; GetModeWidth supplies 2
		' plus the check width, so 10 data bytes with type &H31 give 13.
		totalLength = length + GetModeWidth()
		SerialNative.Checksum = 0
		' Lengths up to 93 fit one char, at most &H7D after the shift; longer packets use a zero
		' length char and a base-95 pair that counts only data and check chars, so 202 becomes 2
		' and 10.
		If totalLength < 94 Then
			'encode the length into 1 byte
			SerialNative.ReceiveBuffer(1) = ShiftUp32(totalLength)
			UpdateChecksum(SerialNative.ReceiveBuffer(1))
			SerialNative.ReceiveBuffer(2) = ShiftUp32(sequence)
			UpdateChecksum(SerialNative.ReceiveBuffer(2))
			SerialNative.ReceiveBuffer(3) = packetType
			UpdateChecksum(SerialNative.ReceiveBuffer(3))
			SerialNative.EncodedLength = 4
		Else
			'encode the length into the extended header
			' The header check and the block check both sum the chars as sent, as ReceivePacket does.
			Dim headerSum As Object = 0
			totalLength -= 2
			SerialNative.ReceiveBuffer(1) = ShiftUp32(0)
			UpdateChecksum(SerialNative.ReceiveBuffer(1))
			headerSum += SerialNative.ReceiveBuffer(1)

			SerialNative.ReceiveBuffer(2) = ShiftUp32(sequence)
			UpdateChecksum(SerialNative.ReceiveBuffer(2))
			headerSum += SerialNative.ReceiveBuffer(2)

			SerialNative.ReceiveBuffer(3) = packetType
			UpdateChecksum(packetType)
			headerSum += packetType

			SerialNative.ReceiveBuffer(4) = ShiftUp32(totalLength \ 95)
			UpdateChecksum(SerialNative.ReceiveBuffer(4))
			headerSum += SerialNative.ReceiveBuffer(4)

			SerialNative.ReceiveBuffer(5) = ShiftUp32(totalLength Mod 95)
			UpdateChecksum(SerialNative.ReceiveBuffer(5))
			headerSum += SerialNative.ReceiveBuffer(5)

			' And binds looser than +, so this is (sum + ShiftRight(sum, 6)) And &H3F on the low 8
			' bits, folding the header sum into 6 bits; a sum of 200 gives (200 + 3) And 63 = 11.
			headerSum = (headerSum And &HFF) + SerialNative.ShiftRight(headerSum And &HFF, 6) And &H3F

			SerialNative.ReceiveBuffer(6) = ShiftUp32(headerSum)
			UpdateChecksum(SerialNative.ReceiveBuffer(6))

			SerialNative.EncodedLength = 7
		End If

		'add data fields
		For i = 0 To length - 1
			SerialNative.ReceiveBuffer(SerialNative.EncodedLength) = SerialNative.TransmitBuffer(i)
			SerialNative.EncodedLength += 1
			UpdateChecksum(SerialNative.TransmitBuffer(i))
		Next

		'if binary file properites on
		If CheckType = &H31 Then
			SerialNative.Checksum = SerialNative.Checksum And &HFF
			' Type &H31 check: keep the low 8 bits, add bits 6 and up back in, keep 6 bits; a sum
			' of &H1C5 gives 197, then 197 + 3 = 200, then 200 And 63 = 8, sent as char 40.
			SerialNative.Checksum = (SerialNative.ShiftRight(SerialNative.Checksum, 6) + SerialNative.Checksum) And &H3F
			SerialNative.ReceiveBuffer(SerialNative.EncodedLength) = ShiftUp32(SerialNative.Checksum)
			SerialNative.EncodedLength += 1
		ElseIf CheckType = &H32 Then
			' Type &H32 sends the checksum as two 6-bit chars, high part first; a sum of 1000
			' gives 15 and 40, sent as 47 and 72.
			SerialNative.ReceiveBuffer(SerialNative.EncodedLength) = ShiftUp32(SerialNative.ShiftRight(SerialNative.Checksum, 6) And &H3F)
			SerialNative.EncodedLength += 1
			SerialNative.ReceiveBuffer(SerialNative.EncodedLength) = ShiftUp32(SerialNative.Checksum And &H3F)
			SerialNative.EncodedLength += 1
		ElseIf CheckType = &H33 Then
			SerialNative.ComputeCrc16(0, SerialNative.EncodedLength, True)	'prog_reset checksum calculateion
			' Type &H33 splits the CRC into three groups, bits 12 and up, bits 6 to 11 and bits 0
			' to 5, each shifted into the printable range.
			SerialNative.ReceiveBuffer(SerialNative.EncodedLength) = ShiftUp32((SerialNative.ShiftRight(SerialNative.Crc16Value, 12) And &H3F))
			SerialNative.EncodedLength += 1	'x
			SerialNative.ReceiveBuffer(SerialNative.EncodedLength) = ShiftUp32((SerialNative.ShiftRight(SerialNative.Crc16Value, 6) And &H3F))
			SerialNative.EncodedLength += 1	'y
			SerialNative.ReceiveBuffer(SerialNative.EncodedLength) = ShiftUp32(SerialNative.Crc16Value And &H3F)
			SerialNative.EncodedLength += 1	'z
		End If

		' The copy kept after sending lets RestoreSavedBuffer resend the identical packet, with
		' the same sequence number, without encoding it again.
		SerialNative.ReceiveBuffer(SerialNative.EncodedLength) = PacketTerminator
		SerialNative.EncodedLength += 1
		SerialNative.WriteChunks(0, SerialNative.EncodedLength)
		For i = 0 To SerialNative.EncodedLength - 1
			BackupBuffer(i) = SerialNative.ReceiveBuffer(i)
		Next
		SavedLength = SerialNative.EncodedLength
	End Sub

	''' <summary>
	''' Resends the packet last built by SendPacket; every SendPacket call replaces the saved
	''' copy.
	''' </summary>
	Friend Sub RestoreSavedBuffer()
		Dim i As Integer
		SerialNative.ClearReceiveQueue()
		SerialNative.EncodedLength = SavedLength
		For i = 0 To SavedLength - 1
			SerialNative.ReceiveBuffer(i) = BackupBuffer(i)
		Next
		SerialNative.WriteChunks(0, SerialNative.EncodedLength)
	End Sub

	''' <summary>
	''' The Object holds a Boolean: True only when the header, data and check chars all match, False
	''' on a timeout or any mismatch.
	''' </summary>
	Friend Function ReceivePacket() As Object
		'checks the validity of the incoming packet, Return True if the packet is recognized,
		' check for <len><seq><type><data><checksum> packets
		Dim headerSum As Integer
		Dim index As Integer
		' Preset so that a packet failing early leaves a known type.
		SerialNative.PacketType = &H51
		SerialNative.Checksum = 0
		' Bytes before the &H1 mark are discarded, so noise between packets is skipped.
		Do
			If Not TryReadByte() Then Return False
		Loop Until (SerialNative.RxBuffer(0) = &H1)
		If Not TryReadByte() Then Return False
		'check the header part
		SerialNative.TransmitBuffer(0) = &H1	'Store HTYP
		SerialNative.Checksum = 0	'checksum start
		If ShiftDown32(SerialNative.RxBuffer(0)) = &H0 Then	'binary length check is always 0
			SerialNative.TransmitBuffer(1) = &H0
			UpdateChecksum(SerialNative.RxBuffer(0))
			If Not TryReadByte() Then Return False
			SerialNative.PacketSequence = ShiftDown32(SerialNative.RxBuffer(0))
			UpdateChecksum(SerialNative.RxBuffer(0))
			headerSum = &H20 + SerialNative.RxBuffer(0)
			SerialNative.TransmitBuffer(2) = ShiftDown32(SerialNative.RxBuffer(0))	'store sequence number
			If Not TryReadByte() Then Return False
			SerialNative.PacketType = SerialNative.RxBuffer(0)
			UpdateChecksum(SerialNative.RxBuffer(0))
			headerSum += SerialNative.PacketType
			SerialNative.TransmitBuffer(3) = ShiftDown32(SerialNative.RxBuffer(0))	'store acknowledgement
			If Not TryReadByte() Then Return False
			' The extended length is a base-95 pair: chars for 2 and 10 give 2 * 95 + 10 = 200,
			' which counts the data and check chars, so the check chars are taken off.
			SerialNative.DataLength = 95 * ShiftDown32(SerialNative.RxBuffer(0))
			UpdateChecksum(SerialNative.RxBuffer(0))
			headerSum += SerialNative.RxBuffer(0)
			SerialNative.TransmitBuffer(4) = ShiftDown32(SerialNative.RxBuffer(0))	'store data length
			If Not TryReadByte() Then Return False
			SerialNative.DataLength = SerialNative.DataLength + ShiftDown32(SerialNative.RxBuffer(0)) - GetModeWidth() + 2
			UpdateChecksum(SerialNative.RxBuffer(0))
			headerSum += SerialNative.RxBuffer(0)
			' The type &H31 fold over the five header chars as sent, (sum + ShiftRight(sum, 6))
			' And &H3F on the low 8 bits, then compared with the next char shifted down.
			headerSum = (headerSum And &HFF) + SerialNative.ShiftRight(headerSum And &HFF, 6) And &H3F
			SerialNative.TransmitBuffer(5) = ShiftDown32(SerialNative.RxBuffer(0))
			If Not TryReadByte() Then Return False
			If ShiftDown32(SerialNative.RxBuffer(0)) <> headerSum Then Return False
			UpdateChecksum(SerialNative.RxBuffer(0))
			SerialNative.TransmitBuffer(6) = ShiftDown32(SerialNative.RxBuffer(0))	'header checksum
			DataIndex = 7
		Else
			' The short length char also counts sequence, type and check chars, so they are taken
			' off; char &H70 means 80, leaving 77 data bytes with type &H31.
			SerialNative.DataLength = ShiftDown32(SerialNative.RxBuffer(0)) - GetModeWidth()
			UpdateChecksum(SerialNative.RxBuffer(0))
			SerialNative.TransmitBuffer(1) = ShiftDown32(SerialNative.RxBuffer(0))	'expanded length
			If Not TryReadByte() Then Return False
			SerialNative.PacketSequence = ShiftDown32(SerialNative.RxBuffer(0))
			UpdateChecksum(SerialNative.RxBuffer(0))
			SerialNative.TransmitBuffer(2) = ShiftDown32(SerialNative.RxBuffer(0))	'sequence number
			If Not TryReadByte() Then Return False
			SerialNative.PacketType = SerialNative.RxBuffer(0)
			UpdateChecksum(SerialNative.RxBuffer(0))
			SerialNative.TransmitBuffer(3) = SerialNative.RxBuffer(0)
			DataIndex = 4
		End If
		'the data and its terminating null must fit into the packet buffer
		If SerialNative.DataLength < 0 OrElse DataIndex + SerialNative.DataLength >= SerialNative.TransmitBuffer.Length Then Return False
		For index = 0 To SerialNative.DataLength - 1
			If Not TryReadByte() Then Return False
			SerialNative.TransmitBuffer(DataIndex + index) = SerialNative.RxBuffer(0)
			UpdateChecksum(SerialNative.RxBuffer(0))
		Next

		SerialNative.TransmitBuffer(DataIndex + SerialNative.DataLength) = &H0	'null terminate the data

		SerialNative.ContentLength = SerialNative.DataLength

		' Each branch mirrors the check in SendPacket; on a mismatch or timeout the buffers are
		' left partly filled.
		If CheckType = &H31 Then
			'read the binary file properties, just check the byte agains the checksum, also the
			'total length of content begins at the first byte of HTYP up to checksume
			SerialNative.Checksum = SerialNative.Checksum And &HFF
			SerialNative.Checksum = (SerialNative.ShiftRight(SerialNative.Checksum, 6) + SerialNative.Checksum) And &H3F
			If Not TryReadByte() Then Return False
			If SerialNative.Checksum <> ShiftDown32(SerialNative.RxBuffer(0)) Then Return False
		ElseIf CheckType = &H32 Then
			If Not TryReadByte() Then Return False
			If (SerialNative.ShiftRight(SerialNative.Checksum, 6) And &H3F) <> ShiftDown32(SerialNative.RxBuffer(0)) Then Return False
			If Not TryReadByte() Then Return False
			If (SerialNative.Checksum And &H3F) <> ShiftDown32(SerialNative.RxBuffer(0)) Then Return False
		ElseIf CheckType = &H33 Then
			'checksum prog_reset
			SerialNative.ComputeCrc16(0, DataIndex + SerialNative.DataLength, True)
			If Not TryReadByte() Then Return False
			If (SerialNative.ShiftRight(SerialNative.Crc16Value, 12) And &H3F) <> ShiftDown32(SerialNative.RxBuffer(0)) Then Return False
			If Not TryReadByte() Then Return False
			If (SerialNative.ShiftRight(SerialNative.Crc16Value, 6) And &H3F) <> ShiftDown32(SerialNative.RxBuffer(0)) Then Return False
			If Not TryReadByte() Then Return False
			If (SerialNative.Crc16Value And &H3F) <> ShiftDown32(SerialNative.RxBuffer(0)) Then Return False
		End If
		Return True
	End Function 'ReceivePacket

	Friend Function ReadFileIntoBuffer(ByVal offset As Integer, ByVal count As Integer) As Integer
		'reads chunks of number of bytes from the file and copies them to the PageBuffer
		'returns the total number of bytes read
		Dim result As Integer			'actual value returned from call
		Dim totalRead As Integer 			'total number of bytes actually read
		Dim lastRead As Integer			'the number of bytes last read, this equals to
		'the number of bytes to copy to the PageBuffer

		Dim chunkSize As Integer = 1200	'number of bytes to read at once
		Dim pageCount As Integer 'number of pages
		Dim page As Integer 'loop counter
		Dim lastPageLength As Integer	'the last page length

		If count = 0 Then Return 0
		' Reads in 1200-byte chunks; a count of 2048 gives two reads, 1200 then 848. The caller
		' must keep offset + count within the 4097-byte PageBuffer.
		pageCount = count \ chunkSize
		If count Mod chunkSize <> 0 Then pageCount += 1

		totalRead = 0
		ReDim SerialNative.ChunkBuffer(chunkSize - 1)
		For page = 1 To pageCount - 1
			result = ReadFile(SerialNative.FileHandle, SerialNative.ChunkBuffer, chunkSize, lastRead, 0)
			Array.Copy(SerialNative.ChunkBuffer, 0, PageBuffer, offset + (page - 1) * chunkSize, lastRead)
			Sleep(10)
			totalRead += lastRead
		Next
		' For any count above zero this holds, so the last chunk always goes through here with its
		' exact size.
		If (pageCount - 1) * chunkSize < count Then
			'read the remainder
			lastPageLength = count - (pageCount - 1) * chunkSize
			ReDim SerialNative.ChunkBuffer(lastPageLength - 1)
			result = ReadFile(SerialNative.FileHandle, SerialNative.ChunkBuffer, lastPageLength, lastRead, 0)
			Array.Copy(SerialNative.ChunkBuffer, 0, PageBuffer, offset + (pageCount - 1) * chunkSize, lastRead)
			Sleep(10)
			totalRead += lastRead
		End If

		SerialNative.TotalBytesRead = SerialNative.TotalBytesRead + totalRead
		Return totalRead
	End Function 'ReadFileIntoBuffer

	Friend Sub EncodeBuffer()
		'encode the contents of PageBuffer into TransmitBuffer, compress repeated bytes and escape prefix and control characters
		Dim current, lowBits, highBit As Byte
		Dim modeWidth, runLength As Integer
		Dim packetFull As Boolean
		Dim continueRun As Boolean
		Dim isHighBitPrefixChar As Boolean
		Dim savedPointer As Integer

		modeWidth = GetModeWidth()
		SerialNative.EncodeIndex = 0	'starting encode index
		packetFull = False
		SerialNative.BytesConsumed = 0	'debug version only
		Do While Not packetFull
			If SerialNative.PagePointer >= SerialNative.PageLength Then
				SerialNative.PageLength = ReadFileIntoBuffer(0, 2048)
				If SerialNative.PageLength = 0 Then
					SerialNative.FileComplete = -1 'EOF
					' PageLength 0 marks the end of the file; the packet built so far, possibly
					' empty, stays in TransmitBuffer with EncodeIndex as its length.
					Exit Do
				End If
				SerialNative.PagePointer = 0 'beginning of the page
			End If
			current = PageBuffer(SerialNative.PagePointer)
			SerialNative.BytesConsumed += 1
			If UseCompression Then
				runLength = 1
				savedPointer = SerialNative.PagePointer
				SerialNative.PagePointer += 1
				continueRun = True
				' The scan stops at the page end, so a run split across two 2048-byte pages is
				' encoded as two runs.
				Do While runLength <= 94 And continueRun And SerialNative.PagePointer < SerialNative.PageLength
					'try to compress only at least 4 sequences
					If PageBuffer(SerialNative.PagePointer) = current Then
						runLength += 1
						SerialNative.PagePointer += 1
					Else
						continueRun = False	'stops compressing
					End If
				Loop
				' Runs of 4 to 94 become RepeatPrefix, count char and the byte, so ten equal bytes
				' take three chars instead of ten; shorter runs rewind the pointer and are sent
				' one at a time.
				If runLength >= 4 And runLength <= 94 Then
					'encode
					SerialNative.TransmitBuffer(SerialNative.EncodeIndex) = RepeatPrefix
					SerialNative.EncodeIndex += 1
					SerialNative.TransmitBuffer(SerialNative.EncodeIndex) = ShiftUp32(runLength)
					SerialNative.EncodeIndex += 1
					SerialNative.BytesConsumed += runLength - 1
					' Leaves the pointer on the last byte of the run so the increment after the
					' byte moves past the whole run.
					SerialNative.PagePointer -= 1
				Else
					SerialNative.PagePointer = savedPointer	'reset pointer
				End If
			End If
			lowBits = current And &H7F
			highBit = current And &H80
			isHighBitPrefixChar = False
			If UseHighBitPrefix Then
				' With the high bit prefix on, a set high bit is sent as a leading HighBitPrefix,
				' and the high bit prefix character itself is escaped with ControlPrefix.
				If current = HighBitPrefix Or current = (HighBitPrefix Or &H80) Then
					If highBit > 0 Then
						SerialNative.TransmitBuffer(SerialNative.EncodeIndex) = HighBitPrefix
						SerialNative.EncodeIndex += 1
					End If
					SerialNative.TransmitBuffer(SerialNative.EncodeIndex) = ControlPrefix
					SerialNative.EncodeIndex += 1
					SerialNative.TransmitBuffer(SerialNative.EncodeIndex) = HighBitPrefix
					SerialNative.EncodeIndex += 1
					isHighBitPrefixChar = True
				ElseIf highBit > 0 Then
					SerialNative.TransmitBuffer(SerialNative.EncodeIndex) = HighBitPrefix
					SerialNative.EncodeIndex += 1
				End If
			End If
			If Not isHighBitPrefixChar Then
				' Control chars go out as ControlPrefix plus the byte with bit 6 flipped: &H0D is
				' sent as the prefix and &H4D.
				If lowBits < &H20 Or lowBits = &H7F Then
					SerialNative.TransmitBuffer(SerialNative.EncodeIndex) = ControlPrefix
					SerialNative.EncodeIndex += 1
					current = ToggleBit6(current)
				ElseIf current = ControlPrefix Or current = (ControlPrefix Or &H80) Then
					SerialNative.TransmitBuffer(SerialNative.EncodeIndex) = ControlPrefix
					SerialNative.EncodeIndex += 1
				ElseIf (UseCompression And current = RepeatPrefix) Or current = (RepeatPrefix Or &H80) Then
					SerialNative.TransmitBuffer(SerialNative.EncodeIndex) = ControlPrefix
					SerialNative.EncodeIndex += 1
				End If
				' The high bit is always cleared here; without the high bit prefix it is not
				' carried in any other way.
				SerialNative.TransmitBuffer(SerialNative.EncodeIndex) = current And &H7F
				SerialNative.EncodeIndex += 1
			End If
			SerialNative.PagePointer += 1
			' One source byte adds at most five chars (repeat prefix, count, high bit prefix,
			' control prefix, char), so stopping above MaxPacketSize - modeWidth - 6 keeps the
			' data at MaxPacketSize - modeWidth - 1 or less; with 80 and type &H31 it stops above
			' 71 and reaches at most 76.
			If SerialNative.EncodeIndex > MaxPacketSize - modeWidth - 6 Then packetFull = True
		Loop
	End Sub 'EncodeBuffer

	Friend Sub WriteEncodedOutput()
		'copy the packet data from TransmitBuffer to the PageBuffer, decompress it and write it to the file.
		'DataIndex is the first element of the data previously decoded from the packet.
		Dim current, masked, flag As Byte
		Dim repeatCount As Byte
		Dim i As Integer
		Dim bytesWritten As Integer
		Dim inputPointer As Integer = DataIndex 'the input reader pointer
		SerialNative.PagePointer = 0

		' Reverses EncodeBuffer: an optional RepeatPrefix and count, an optional HighBitPrefix for
		' the high bit, an optional ControlPrefix, then the char.
		Do While inputPointer < DataIndex + SerialNative.ContentLength
			'The contents of the packet is copied to the PageBuffer
			current = SerialNative.TransmitBuffer(inputPointer)
			repeatCount = 1
			If UseCompression And current = RepeatPrefix Then
				'Compressed data
				inputPointer += 1
				current = SerialNative.TransmitBuffer(inputPointer)
				repeatCount = ShiftDown32(current)
				inputPointer += 1	'go to char after count
				current = SerialNative.TransmitBuffer(inputPointer)
			End If
			flag = 0
			If UseHighBitPrefix And current = HighBitPrefix Then
				'if high bit flag set and char is the high bit prefix, add high bit to the flag
				flag = &H80
				inputPointer += 1	'go to the next char
				current = SerialNative.TransmitBuffer(inputPointer)
			End If
			If current = ControlPrefix Then 'control prefix
				inputPointer += 1
				current = SerialNative.TransmitBuffer(inputPointer)
				masked = current And &H7F
				' Only chars &H3F to &H5F after the prefix are flipped back (&H4D gives &H0D, &H3F
				' gives &H7F); any other char, such as a prefix char, is taken literally.
				If masked > 62 And masked < 96 Then
					current = ToggleBit6(current)
				End If
			End If
			current = current Or flag	'add flag

			' Flushes before a run would pass 4000 bytes, so even a 255-byte run stays inside the
			' 4097-byte PageBuffer.
			If repeatCount + SerialNative.PagePointer > 4000 Then
				WriteFile(SerialNative.FileHandle, PageBuffer, SerialNative.PagePointer, bytesWritten, 0)
				SerialNative.BytesTransferred += SerialNative.PagePointer
				SerialNative.PagePointer = 0
			End If
			For i = 1 To repeatCount
				PageBuffer(SerialNative.PagePointer) = current
				SerialNative.PagePointer += 1
			Next
			inputPointer += 1
		Loop

		' Writes what is left; FilePosition counts the bytes handed to WriteFile.
		WriteFile(SerialNative.FileHandle, PageBuffer, SerialNative.PagePointer, bytesWritten, 0)
		SerialNative.BytesTransferred += SerialNative.PagePointer
	End Sub

	''' <summary>
	''' Local values offered by WriteHeaderBytes before the peer's are read; MaxFileSize &amp;H400
	''' is 1024.
	''' </summary>
	Friend Sub InitializeDefaults()
		'init values
		MaxPacketSize = 80	'Max Packet Size
		PacketTimeout = &H5
		PadCount = &H0
		PadChar = &H0	'Pad char
		PacketTerminator = &HD	'* prefix (actual)
		ControlPrefix = &H23	'& prefix (actual)
		HighBitPrefix = &H26
		CheckType = &H31
		RepeatPrefix = &H7E
		FileProperties = &H0	'Binary File Properites
		TxDelay = &H0
		MaxFileSize = &H400
	End Sub 'InitializeDefaults

	Friend Sub WriteHeaderBytes()
		' The field order must match the offsets in ReadHeaderBytes; counts and sizes are shifted
		' into printable chars, the pad char has bit 6 flipped and the prefixes go as they are.
		SerialNative.TransmitBuffer(0) = ShiftUp32(MaxPacketSize)
		SerialNative.TransmitBuffer(1) = ShiftUp32(PacketTimeout)
		SerialNative.TransmitBuffer(2) = ShiftUp32(PadCount)
		SerialNative.TransmitBuffer(3) = ToggleBit6(PadChar)
		SerialNative.TransmitBuffer(4) = ShiftUp32(PacketTerminator)
		SerialNative.TransmitBuffer(5) = ControlPrefix
		SerialNative.TransmitBuffer(6) = HighBitPrefix
		' Offset 7 always announces type &H31, whatever CheckType holds.
		SerialNative.TransmitBuffer(7) = &H31
		SerialNative.TransmitBuffer(8) = RepeatPrefix
		SerialNative.TransmitBuffer(9) = ShiftUp32(FileProperties)
		' The three extra fields are filled only when the received packet had 13 data bytes;
		' MaxFileSize 1024 is sent as 10 and 74, chars &H2A and &H6A.
		If SerialNative.DataLength = 13 Then
			SerialNative.TransmitBuffer(10) = ShiftUp32(TxDelay)
			SerialNative.TransmitBuffer(11) = ShiftUp32(MaxFileSize \ 95)
			SerialNative.TransmitBuffer(12) = ShiftUp32(MaxFileSize Mod 95)
		End If
	End Sub

	Friend Sub ReadHeaderBytes()
		'parse the packet and set the global variables
		MaxPacketSize = ShiftDown32(SerialNative.TransmitBuffer(DataIndex + &H0))	'Packet Size
		PacketTimeout = ShiftDown32(SerialNative.TransmitBuffer(DataIndex + &H1))	'Packet Time out
		PadCount = ShiftDown32(SerialNative.TransmitBuffer(DataIndex + &H2))	'Pad Count
		PadChar = ToggleBit6(SerialNative.TransmitBuffer(DataIndex + &H3))	'Pad char
		PacketTerminator = ShiftDown32(SerialNative.TransmitBuffer(DataIndex + &H4))	'* prefix
		ControlPrefix = SerialNative.TransmitBuffer(DataIndex + &H5)	'& prefix 
		If SerialNative.DataLength >= 7 Then
			UseHighBitPrefix = True
			HighBitPrefix = SerialNative.TransmitBuffer(DataIndex + &H6)	'high bit prefix
		Else
			UseHighBitPrefix = False
		End If
		' Offset 7, the peer's check type, is not taken: this side always announces &H31 (see
		' WriteHeaderBytes), so both sides use type &H31.
		If SerialNative.DataLength >= 9 Then
			UseCompression = True
			RepeatPrefix = SerialNative.TransmitBuffer(DataIndex + &H8)	'repeat prefix
		Else
			UseCompression = False
		End If
		If SerialNative.DataLength >= 10 Then
			FileProperties = ShiftDown32(SerialNative.TransmitBuffer(DataIndex + &H9))	'Attribute
		End If
		' These bits are tested even when DataLength is below 10, in which case FileProperties
		' still holds its earlier value.
		If (FileProperties And PropertyTxDelay) <> 0 Then
			TxDelay = ShiftDown32(SerialNative.TransmitBuffer(DataIndex + &HA))	'Tx Delay
		End If
		If (FileProperties And PropertyFileSize) <> 0 Then
			' Base-95 pair: chars &H2A and &H6A give 10 * 95 + 74 = 1024.
			MaxFileSize = 95 * ShiftDown32(SerialNative.TransmitBuffer(DataIndex + &HB))	'Maximum File Size
			MaxFileSize += ShiftDown32(SerialNative.TransmitBuffer(DataIndex + &HC))	'Maximum File Size
		End If
	End Sub

	Friend Sub NormalizeFlags()
		'Correct some values
		If HighBitPrefix = &H59 Or HighBitPrefix = &H26 And UseHighBitPrefix Then
			HighBitPrefix = &H26
			UseHighBitPrefix = True
		Else
			HighBitPrefix = &H20
			UseHighBitPrefix = False
		End If
		' A repeat prefix from &H21 to &H3E enables compression even if it was off; one from &H60
		' to &H7E keeps it only when it is already on; anything else turns compression off.
		If RepeatPrefix > &H20 And RepeatPrefix < &H3F Or RepeatPrefix > &H5F And RepeatPrefix < &H7F And UseCompression Then
			UseCompression = True
		Else
			RepeatPrefix = &H20
			UseCompression = False
		End If
		' Only the file-size bit survives; the TxDelay bit is always cleared.
		Dim properties As Byte = PropertyNone
		If (FileProperties And PropertyFileSize) <> 0 Then	'If file size property set, do checks
			properties = properties Or PropertyFileSize
			If (MaxFileSize > &H400) And FileProperties <> PropertyNone Then
				MaxFileSize = &H400	'Max File size is 1024
			ElseIf MaxFileSize < 0 Then
				MaxFileSize = -1	'OO RANGE means "nolimit" can not be expressed
			End If
		End If
		FileProperties = properties
	End Sub

	Friend Function OpenFileForTransfer(ByVal index As Integer) As Boolean
		'opens the file named FileList(index) in the transfer directory for reading and
		' builds the attribute packet with the file name and its length
		SerialNative.FilePath = SerialNative.WorkDir & Messages.GetString(1) & SerialNative.FileList(index)
		' GENERIC_READ, no sharing, OPEN_EXISTING, normal attributes; -1 is INVALID_HANDLE_VALUE.
		SerialNative.FileHandle = CreateFile(SerialNative.FilePath, SerialNative.GenericRead, 0, 0, SerialNative.OpenExisting, SerialNative.FileAttributeNormal, 0)
		If SerialNative.FileHandle = SerialNative.InvalidHandleValue Then Return False
		Dim fileSizeHigh As Integer
		' Only the low 32 bits of the size are kept.
		SerialNative.FileLength = GetFileSize(SerialNative.FileHandle, fileSizeHigh) 'read the length
		SerialNative.CurrentFileSize = SerialNative.FileLength
		SerialNative.CurrentFileName = SerialNative.FileList(index)
		SerialNative.BytesTransferred = 0	'file pointer
		' Rounds up: 2500 bytes give 3 pages.
		SerialNative.PageCount = SerialNative.FileLength \ 1024	'integral number of pages of 1024 bytes
		If (SerialNative.FileLength Mod 1024) <> 0 Then SerialNative.PageCount += 1

		SerialNative.EncodedLength = 0 'out pointer
		SerialNative.FilePath = SerialNative.FileList(index)
		Dim charIndex As Integer
		'file name in lower case with forward slashes
		For charIndex = 1 To Len(SerialNative.FilePath)
			If Asc(Mid(SerialNative.FilePath, charIndex, 1)) >= 65 And Asc(Mid(SerialNative.FilePath, charIndex, 1)) <= 90 Then
				SerialNative.TransmitBuffer(SerialNative.EncodedLength) = Asc(Mid(SerialNative.FilePath, charIndex, 1)) - 65 + 97
			ElseIf Asc(Mid(SerialNative.FilePath, charIndex, 1)) = 92 Then
				SerialNative.TransmitBuffer(SerialNative.EncodedLength) = 47
			Else
				SerialNative.TransmitBuffer(SerialNative.EncodedLength) = Asc(Mid(SerialNative.FilePath, charIndex, 1))
			End If
			SerialNative.EncodedLength += 1
		Next
		' The layout is name, null, decimal length, null; "a.txt" with 2500 bytes takes 11 bytes,
		' and EncodedLength ends as that count.
		SerialNative.TransmitBuffer(SerialNative.EncodedLength) = &H0
		SerialNative.EncodedLength += 1
		'Attrib (length of file to follow)
		Dim lengthText As String
		lengthText = CStr(SerialNative.FileLength)
		For charIndex = 1 To Len(lengthText)
			SerialNative.TransmitBuffer(SerialNative.EncodedLength) = Asc(Mid(lengthText, charIndex, 1))
			SerialNative.EncodedLength += 1
		Next
		SerialNative.TransmitBuffer(SerialNative.EncodedLength) = &H0
		SerialNative.EncodedLength += 1
		Return True
	End Function 'OpenFileForTransfer

	Friend Sub ParseHeader()
		Dim index As Integer
		Dim current, repeatCount, flag As Byte
		SerialNative.FileLength = 0 'length of the file
		'check the validity of the characters in the contents of the packet and copy it
		Dim readingName As Boolean 'loop control
		readingName = True
		SerialNative.FilePath = ""
		' The name ends at a null, a space stays in it; ':' and '\' are dropped rather than ending
		' it, so "C:\a.txt" yields "Ca.txt". Digits after the name build the length, other chars
		' are skipped, and a null or space ends it: "a.txt", null, "2500" gives length 2500.
		' The chars come prefixed as in a D packet and are decoded as WriteEncodedOutput does, so
		' "a~$0.txt" names "a0000.txt".
		For index = DataIndex To DataIndex + SerialNative.ContentLength - 1
			current = SerialNative.TransmitBuffer(index)
			repeatCount = 1
			If UseCompression And current = RepeatPrefix Then
				repeatCount = ShiftDown32(SerialNative.TransmitBuffer(index + 1))
				index += 2
				current = SerialNative.TransmitBuffer(index)
			End If
			flag = 0
			If UseHighBitPrefix And current = HighBitPrefix Then
				flag = &H80
				index += 1
				current = SerialNative.TransmitBuffer(index)
			End If
			If current = ControlPrefix Then
				index += 1
				current = SerialNative.TransmitBuffer(index)
				If (current And &H7F) > 62 And (current And &H7F) < 96 Then current = ToggleBit6(current)
			End If
			current = current Or flag
			'if one of these characters, stop
			If Not (current = &H3A) And Not (current = &H5C) And readingName And Not (current = &H0) Then
				'append to the filename
				SerialNative.FilePath = SerialNative.FilePath & New String(Chr(current), repeatCount)
			ElseIf readingName And (current = &H0 Or current = &H20) Then
				readingName = False
			ElseIf Not readingName And current >= &H30 And current <= &H39 Then
				SerialNative.FileLength = SerialNative.FileLength * &HA + current - &H30
			ElseIf Not readingName And (current = &H0 Or current = &H20) Then
				'end of file length
				Exit For
			End If
		Next
		SerialNative.CurrentFileName = SerialNative.FilePath	'copies file name to a scratch data area
		SerialNative.CurrentFileSize = SerialNative.FileLength
		SerialNative.BytesTransferred = 0	'file pointer
	End Sub 'ParseHeader

End Module
End Namespace
