' Checks a licence key and records whether it was accepted, and declares the delegate, structure
' and enum types the PocketPC class has for serial-port settings and file transfers. SetKey runs
' the key through IsValidKey and stores the outcome in _isKeyAccepted, so that flag reflects only
' the most recent call. The structures hold serial-port configuration, status, timeout and
' overlapped-I/O records, and the enums list the selectable line settings, protocols and transfer
' directions.
Namespace WelleDex
Partial Public Class PocketPC


	''' <summary>
	''' A key passes only if it is exactly 11 characters: six digits, a hyphen at position 7, then
	''' four digits. The four-digit group, read as a decimal number, must also equal a weighted
	''' checksum of the first six digits reduced modulo 10000. Positions are 1-based because Mid is
	''' used throughout.
	''' </summary>
	Private Function IsValidKey(ByVal Key As String) As Boolean
		' The length is checked first so the Mid calls below never read past the end of the
		' string, which would hand Asc an empty string and raise an error.
		If Len(Key) <> 11 Then Return False
		If Asc(Mid(Key, 7, 1)) <> &H2D Then Return False

		For i As Integer = 1 To 6
			' Comparing character codes against &H30 and &H39 accepts only the ASCII digits 0 to
			' 9.
			If Asc(Mid(Key, i, 1)) < &H30 Or Asc(Mid(Key, i, 1)) > &H39 Then Return False
		Next

		For i As Integer = 8 To 11
			If Asc(Mid(Key, i, 1)) < &H30 Or Asc(Mid(Key, i, 1)) > &H39 Then Return False
		Next

		Dim strTemp1 As String
		strTemp1 = Mid(Key, 1, 6)
		Dim s1 As Integer
		s1 = Len(strTemp1)
		Dim k1 As Double = 0
		' Each digit is weighted by 1111, 2222, 3333, 444, 555 or 666 according to its position.
		' The total is reduced modulo 10000 after each of the first five terms and once more after
		' the loop, so k1 ends between 0 and 9999. For example, a 9 in position 3 adds 9*3333 =
		' 29997, which reduces to 9997.
		For i As Integer = 1 To s1
			If i = 1 Then
				k1 += ((Asc(Mid(strTemp1, i, 1)) - &H30) * 1111) Mod 10000
				k1 = k1 Mod 10000
			End If
			If i = 2 Then
				k1 += ((Asc(Mid(strTemp1, i, 1)) - &H30) * 2222) Mod 10000
				k1 = k1 Mod 10000
			End If
			If i = 3 Then
				k1 += ((Asc(Mid(strTemp1, i, 1)) - &H30) * 3333) Mod 10000
				k1 = k1 Mod 10000
			End If
			If i = 4 Then
				k1 += ((Asc(Mid(strTemp1, i, 1)) - &H30) * 444) Mod 10000
				k1 = k1 Mod 10000
			End If
			If i = 5 Then
				k1 += ((Asc(Mid(strTemp1, i, 1)) - &H30) * 555) Mod 10000
				k1 = k1 Mod 10000
			End If
			If i = 6 Then
				k1 += ((Asc(Mid(strTemp1, i, 1)) - &H30) * 666) Mod 10000
			End If
		Next
		k1 = k1 Mod 10000

		strTemp1 = Mid(Key, 8, 4)
		s1 = Len(strTemp1)
		' The last four digits are subtracted with place values 1000, 100, 10 and 1, which removes
		' their decimal value. For example, the group 0420 subtracts 420, so k1 reaches exactly 0
		' only when that group equals the checksum.
		For i As Integer = 1 To s1
			If i = 1 Then
				k1 -= ((Asc(Mid(strTemp1, i, 1)) - &H30) * 1000)
			End If
			If i = 2 Then
				k1 -= ((Asc(Mid(strTemp1, i, 1)) - &H30) * 100)
			End If
			If i = 3 Then
				k1 -= ((Asc(Mid(strTemp1, i, 1)) - &H30) * 10)
			End If
			If i = 4 Then
				k1 -= ((Asc(Mid(strTemp1, i, 1)) - &H30) * 1)
			End If
		Next

		If k1 = 0 Then
			Return True
		Else
			Return False
		End If
	End Function

	''' <summary>
	''' The result is stored in _isKeyAccepted as well as returned, so a failing key also clears any
	''' earlier acceptance.
	''' </summary>
	Public Function SetKey(ByVal Key As String) As Boolean
		If IsValidKey(Key) Then
			Me._isKeyAccepted = True
			Return True
		Else
			Me._isKeyAccepted = False
			Return False
		End If
	End Function


	'IDisposable
	Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
		End If
	End Sub

	''' <summary>
	''' Only the file-name, error, warning and count handlers carry data; the rest are bare
	''' notifications.
	''' </summary>
	Public Delegate Sub AbortTransferEventHandler()
	Public Delegate Sub CDChangedEventHandler()
	Public Delegate Sub CTSChangedEventHandler()
	Public Delegate Sub DSRChangedEventHandler()
	Public Delegate Sub DoInitEventHandler()
	Public Delegate Sub FinishFileEventHandler(ByVal FileName As String)
	Public Delegate Sub FinishTransferEventHandler()
	Public Delegate Sub HasErrorEventHandler(ByVal ErrorMsg As String)
	Public Delegate Sub HasWarningEventHandler(ByVal WarningMsg As String)
	Public Delegate Sub OnCommEventHandler(ByVal Count As Integer)
	Public Delegate Sub OneBlockDoneEventHandler()
	Public Delegate Sub RingChangedEventHandler()
	Public Delegate Sub StartFileEventHandler(ByVal FileName As String)

	Private Structure CommConfig
		Friend Size As Integer
		Friend Version As Short
		Friend Reserved As Short
		Friend Dcb As DeviceControlBlock
		Friend ProviderSubType As Integer
		Friend ProviderOffset As Integer
		Friend ProviderSize As Integer
		Friend ProviderData As Short
	End Structure

	Private Structure OverlappedBuffer
		Friend Internal As Integer
		Friend InternalHigh As Integer
		Friend Offset As Integer
		Friend OffsetHigh As Integer
		Friend EventHandle As Integer
	End Structure

	Private Structure CommStatus
		Public fbitfields As Integer
		Public cbinque As Integer
		Public cboutque As Integer
	End Structure

	Private Structure CommTimeouts
		Friend ReadIntervalTimeout As Integer
		Friend ReadTotalTimeoutMultiplier As Integer
		Friend ReadTotalTimeoutConstant As Integer
		Friend WriteTotalTimeoutMultiplier As Integer
		Friend WriteTotalTimeoutConstant As Integer
	End Structure

	Private Structure DeviceControlBlock
		Friend Length As Integer
		Friend BaudRate As Integer
		Friend Flags As Short
		Friend FlagsHigh As Short
		Friend Reserved As Short
		Friend XonLimit As Short
		Friend XoffLimit As Short
		Friend ByteSize As Byte
		Friend ParityMode As Byte
		Friend StopBitsMode As Byte
		Friend XonChar As Byte
		Friend XoffChar As Byte
		Friend ErrorChar As Byte
		Friend EofChar As Byte
		Friend EventChar As Byte
		Friend Reserved2 As Short
	End Structure

	''' <summary>
	''' Each member is a distinct power of two, so several events can be combined in one value with
	''' Or and tested with And.
	''' </summary>
	<Flags()> _
	Private Enum CommEventBuffer As Integer
		RxChar = 1
		RXFlag = 2
		TxBufferEmpty = 4
		ClearToSend = 8
		DataSetReady = 16
		CarrierDetect = 32
		Break = 64
		StatusError = 128
		Ring = 256
	End Enum

	Public Enum enumAction As Integer
		aUpload = 0
		aDownload = 1
	End Enum

	''' <summary>
	''' Numbering starts at 0 for four data bits, so each member's value is its bit count minus
	''' four.
	''' </summary>
	Public Enum enumDataBits As Integer
		db4Bits = 0
		db5Bits = 1
		db6Bits = 2
		db7Bits = 3
		db8Bits = 4
	End Enum

	Public Enum enumFlowControl As Integer
		fcNone = 0
		fcXonXoff = 1
		fcHardware = 2
		fcDTR = 3
		fcRTS = 4
		fcDTR_RTS = 5
	End Enum

	Public Enum enumParity As Integer
		pNone = 0
		pOdd = 1
		pEven = 2
		pMark = 3
		pSpace = 4
	End Enum

	Public Enum enumProtocol As Integer
		pXModemChecksum = 0
		pXModemCRC = 1
		pXModem1K = 2
		pYModem = 3
		pYModemG = 4
		pZModem = 5
		pKermit = 6
	End Enum

	Public Enum enumStopBits As Integer
		sb1Bit = 0
		sb1x5Bits = 1
		sb2Bits = 2
	End Enum

End Class
End Namespace
