' Receives files over a serial link through a header-driven exchange. ZModemReceive waits for an
' opening command and answers it, then loops on incoming frames: it opens a file under
' SerialNative.WorkDir for each file header, appends data blocks and reports progress, and closes
' the file at its end command. All protocol state lives in shared SerialNative fields that the
' SerialPortDriver calls read and write, so a reply is built by setting TransmitCommand and the
' header word before calling SendHexEncodedFrame. IsNameWithinFolder vets each incoming name
' before it is joined to the working folder.
Imports System.Threading
Imports App.Encoding


Namespace WelleDex
Partial Public Class PocketPC

	''' <summary>
	''' Returns False for a rooted name, any colon, or any segment made only of dots and spaces such
	''' as ".." or " . ". Empty segments from doubled separators pass, and Nothing returns True.
	''' Example: "sub\a.txt" passes, but "sub\..\a.txt" fails on its second segment.
	''' </summary>
	Private Shared Function IsNameWithinFolder(ByVal name As String) As Boolean
		If name Is Nothing Then Return True
		If System.IO.Path.IsPathRooted(name) OrElse name.IndexOf(":"c) >= 0 Then Return False
		For Each part As String In name.Split(New Char() {"\"c, "/"c})
			If part.Length > 0 AndAlso part.Trim().Trim("."c).Trim().Length = 0 Then Return False
		Next
		Return True
	End Function

	''' <summary>
	''' Main function for file transfer.
	''' </summary>
	Private Sub ZModemReceive()
		' Declared at method level so the byte count for the current file survives the GoTo jumps
		' back to reconnect between frames.
		Dim fileBytesReceived As Integer
		' Any runtime error in this method jumps to Fail, so the transfer is always released rather
		' than left half open.
		On Error GoTo Fail
		If SerialNative.StopRequested Then GoTo Fail

		' Clearing the tick count and the retry flag restarts the timeout measure that the loops
		' below divide by _timeoutTenths.
		SerialNative.TimeoutTicks = 0
		Me._retryOnTimeout = False
		Me._awaitingAck = True

		If Not Me.DoInitEvent Is Nothing Then Me.DoInitEvent.Invoke()

		Dim reply As Integer
		Dim blockCount As Integer
		Dim readResult As Integer

		While (True)
			If SerialNative.StopRequested Then
				Me.ReleaseTransfer()
				Exit Sub
			End If

			' In this first loop only the command left in ReceivedCommand matters, and the return
			' value is ignored. Command 0 is answered with command 1 and a header word of 256
			' whose fourth byte is then set to 71.
			readResult = SerialPortDriver.ReceiveFrame()

			If SerialNative.ReceivedCommand = 0 Then
				Me._awaitingAck = False
				SerialPortDriver.SplitWord(256)
				SerialNative.HeaderBytes(3) = 71
				SerialNative.TransmitCommand = 1
				SerialPortDriver.SendHexEncodedFrame()
				Exit While
			End If
			If SerialNative.ReceivedCommand = 16 Then
				Me.ReleaseTransfer()
				Exit Sub
			End If
			' When _retryOnTimeout is set and the limit is not yet reached, the flag is cleared
			' and polling resumes every 10 ms.
			If Me._retryOnTimeout Then
				' This is floating division, so 30 ticks over a _timeoutTenths of 5 give 6.0 and the
				' session is abandoned.
				If SerialNative.TimeoutTicks / Me._timeoutTenths >= 6 Then GoTo Fail
				Me._retryOnTimeout = False
				Me._awaitingAck = True
				Sleep(10)
			Else
				Sleep(10)
			End If
		End While

' Each completed step (file header, acknowledged data frame, end of file) jumps back here, so the
' timeout measure restarts for every step.
reconnect:
		SerialNative.TimeoutTicks = 0
		Me._retryOnTimeout = False
		Me._awaitingAck = True

		While (True)
			If SerialNative.StopRequested Then
				Me.ReleaseTransfer()
				Exit Sub
			End If

			readResult = SerialPortDriver.ReceiveFrame()

			' Results -1 and -2 only count toward the timeout; with no retry pending, the loop
			' spins again without sleeping.
			If readResult = -1 Or readResult = -2 Then
				If Me._retryOnTimeout Then
					If SerialNative.TimeoutTicks / Me._timeoutTenths >= 6 Then GoTo Fail
					Me._retryOnTimeout = False
					Me._awaitingAck = True
					Sleep(100)
					Continue While
				End If
			Else
				' Command 4 carries a file header. Only a reply of 363 from the frame read is
				' accepted, and anything else abandons the session.
				If SerialNative.ReceivedCommand = 4 Then
					SerialNative.TimeoutTicks = 0
					Me._retryOnTimeout = False
					Me._awaitingAck = False
					If SerialNative.UseChecksum Then
						reply = SerialPortDriver.ReadFrameWithChecksum()
					Else
						reply = SerialPortDriver.ReadPayloadFrame()
					End If
					If reply = 363 Then
						SerialPortDriver.ParseFileHeader()
						SerialNative.binaryReceiveFile = SerialNative.FilePath
						' The name is checked before it is appended to WorkDir, so a drive, a root
						' or a dot-only segment stops the whole transfer instead of creating a
						' file.
						If Not IsNameWithinFolder(SerialNative.FilePath) Then
							If Not Me.HasErrorEvent Is Nothing Then Me.HasErrorEvent.Invoke(Messages.GetString(873) & SerialNative.binaryReceiveFile)
							GoTo Fail
						End If
						SerialNative.FilePath = SerialNative.WorkDir & Messages.GetString(1) & SerialNative.FilePath
						SerialNative.FileHandle = CreateFile(SerialNative.FilePath, SerialNative.GenericWrite, 0, 0, SerialNative.CreateAlways, SerialNative.FileAttributeNormal, 0)
						If SerialNative.FileHandle = SerialNative.InvalidHandleValue Then
							If Not Me.HasErrorEvent Is Nothing Then Me.HasErrorEvent.Invoke(Messages.GetString(873) & SerialNative.binaryReceiveFile)
							CloseHandle(SerialNative.FileHandle)
							GoTo Fail
						End If
						If Not Me.StartFileEvent Is Nothing Then Me.StartFileEvent.Invoke(SerialNative.binaryReceiveFile)

						blockCount = CInt(SerialNative.FileSize / 1024)
						If SerialNative.FileSize Mod 1024 <> 0 Then
							blockCount += 1
						End If

						' The answer is command 9 with offset 0, because fileBytesReceived starts
						' again for each file.
						SerialNative.TransmitCommand = 9
						fileBytesReceived = 0
						SerialPortDriver.SplitWord(fileBytesReceived)
						SerialPortDriver.SendHexEncodedFrame()
						SerialNative.Checksum = 0
						GoTo reconnect
					End If
					GoTo Fail
				End If

				' Command 10 starts data frames, which are read in an inner loop. A reply of 361
				' continues it, 363 acknowledges with command 3 and the file's byte total, and 360
				' expects an end command next.
				If SerialNative.ReceivedCommand = 10 Then
					SerialNative.TimeoutTicks = 0
					Me._retryOnTimeout = False
					Me._awaitingAck = True

					While (True)
						If SerialNative.StopRequested Then
							Me.ReleaseTransfer()
							Exit Sub
						End If

						If SerialNative.UseChecksum Then
							reply = SerialPortDriver.ReadFrameWithChecksum()
						Else
							reply = SerialPortDriver.ReadPayloadFrame()
						End If
						If SerialNative.StopRequested Then
							Me.ReleaseTransfer()
							Exit Sub
						End If

						If reply = 361 Then
							Me._awaitingAck = False
							' Each accepted block is written before the counters grow, so
							' OldBytesTransferred keeps the total from before this block.
							SerialNative.OldBytesTransferred = SerialNative.BytesTransferred
							SerialPortDriver.WriteReceivedBlock()
							' fileBytesReceived is reset only at a file header, so it is the byte total
							' for the current file.
							fileBytesReceived += SerialNative.ReceivedByteCount
							SerialNative.BytesTransferred += SerialNative.ReceivedByteCount
							If Not Me.OneBlockDoneEvent Is Nothing Then Me.OneBlockDoneEvent.Invoke()
							SerialNative.TimeoutTicks = 0
							Me._awaitingAck = True
						ElseIf reply = 363 Then
							Me._awaitingAck = False
							SerialNative.OldBytesTransferred = SerialNative.BytesTransferred
							SerialPortDriver.WriteReceivedBlock()
							fileBytesReceived += SerialNative.ReceivedByteCount
							SerialNative.BytesTransferred += SerialNative.ReceivedByteCount
							If Not Me.OneBlockDoneEvent Is Nothing Then Me.OneBlockDoneEvent.Invoke()
							SerialNative.TransmitCommand = 3
							SerialPortDriver.SplitWord(fileBytesReceived)
							SerialPortDriver.SendHexEncodedFrame()
							GoTo reconnect
						ElseIf reply = 360 Then
							Me._awaitingAck = False
							SerialNative.OldBytesTransferred = SerialNative.BytesTransferred
							SerialPortDriver.WriteReceivedBlock()
							fileBytesReceived += SerialNative.ReceivedByteCount
							SerialNative.BytesTransferred += SerialNative.ReceivedByteCount
							If Not Me.OneBlockDoneEvent Is Nothing Then Me.OneBlockDoneEvent.Invoke()

							reply = SerialPortDriver.ReceiveFrame()

							' Command 11 closes the current file and sends command 1 with a zero
							' word for the next file. Any other command keeps the inner loop
							' reading data.
							If SerialNative.ReceivedCommand = 11 Then
								Dim endOffset As Integer = SerialPortDriver.ComposeWord()
								CloseHandle(SerialNative.FileHandle)
								If Not Me.FinishFileEvent Is Nothing Then Me.FinishFileEvent.Invoke(SerialNative.binaryReceiveFile)
								SerialPortDriver.SplitWord(0)
								SerialNative.TransmitCommand = 1
								SerialPortDriver.SendHexEncodedFrame()
								SerialNative.TimeoutTicks = 0
								Me._awaitingAck = True
								GoTo reconnect
							End If
							SerialNative.TimeoutTicks = 0
							Me._awaitingAck = True
						Else
							' Command 16 means the remote stopped. StopRequested is cleared so
							' that the next call is not ended by the check at its top.
							If SerialNative.ReceivedCommand = 16 Then
								SerialNative.StopRequested = False
								GoTo Fail
							End If
							If Me._retryOnTimeout Then
								If SerialNative.TimeoutTicks / Me._timeoutTenths >= 6 Then GoTo Fail
								Me._retryOnTimeout = False
								Me._awaitingAck = True
							End If
						End If
					End While
				End If

				' Command 8 ends the session. It is echoed back, and the next two bytes must both
				' be 79 before the transfer is marked finished; any other byte releases the
				' transfer instead.
				If SerialNative.ReceivedCommand = 8 Then
					SerialNative.TimeoutTicks = 0
					Me._retryOnTimeout = False
					Me._awaitingAck = False
					Sleep(10)
					SerialNative.TransmitCommand = 8
					SerialPortDriver.SplitWord(0)
					SerialPortDriver.SendHexEncodedFrame()
					readResult = SerialPortDriver.ReadFilteredByte()
					If readResult <> 79 Then GoTo Fail
					readResult = SerialPortDriver.ReadFilteredByte()
					If readResult <> 79 Then GoTo Fail
					Me._awaitingAck = False
					' This finish clears the state itself rather than calling ReleaseTransfer.
					SerialNative.TransferInProgress = False
					Me._workerThread = Nothing
					If Not Me.FinishTransferEvent Is Nothing Then Me.FinishTransferEvent.Invoke()
					Exit Sub
				End If

				If SerialNative.ReceivedCommand = 16 Then
					SerialNative.StopRequested = False
					GoTo Fail
				End If
				If Me._retryOnTimeout Then
					If SerialNative.TimeoutTicks / Me._timeoutTenths >= 6 Then GoTo Fail
					Me._retryOnTimeout = False
					Me._awaitingAck = True
				End If
			End If
		End While
		Exit Sub

' Reached from every runtime error, timeout, remote stop or rejected frame.
Fail:
		Me.ReleaseTransfer()
	End Sub
End Class
End Namespace
