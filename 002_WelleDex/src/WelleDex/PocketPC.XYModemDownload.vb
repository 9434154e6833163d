' Receives one file over XModem, or a batch of files over YModem, from the serial port and writes
' the data to disk through a Win32 file handle. ReceiveFile first sets the block size, check-byte
' count and start byte for the chosen protocol. It sends the start byte until any input appears,
' then loops: read a lead byte, collect the rest of the block into TransmitBuffer, verify it, and
' reply. A verified in-sequence block is held pending and written only when the next lead byte or
' the end-of-file byte arrives, so the final block can be trimmed. State is shared through
' SerialNative and fields such as _blockPending, _lastBlockNumber and _retryOnTimeout.
Imports App.Encoding

Namespace WelleDex
Partial Public Class PocketPC

    ''' <summary>
    ''' Runs the whole receive session on the worker thread: start handshake, block loop, then end
    ''' of file or end of batch. Every exit path goes through ReleaseTransfer, except the normal
    ''' finish paths, which report through FinishTransferEvent instead.
    ''' </summary>
    Private Sub ReceiveFile()
        ' Counts polls that found the input queue empty while a block was being collected; it
        ' starts at 0 and nothing in this method resets it, so it keeps counting across blocks.
        Dim idleCount As Integer
        ' Any runtime error from here on jumps to Fail, which releases the transfer the same way
        ' as a timeout or cancel.
        On Error GoTo Fail
        Dim packetOK, nameEmpty As Boolean
        Dim index, received, packetLength As Integer
        Dim fileName As String
        Dim fallbackProtocol As enumProtocol

        If SerialNative.StopRequested = True Then
            GoTo Fail
        End If

        ' _checkByteCount is the number of check bytes per block (1 for checksum, 2 for CRC). The two
        ' YModem branches leave CurrentFileSize alone because the header block sets it.
        If _activeProtocol = enumProtocol.pXModemChecksum Then
            ' The start byte sent here (21) is the same byte later sent to reject a bad block; the
            ' CRC modes send 67 and YModem-G sends 71 instead.
            SerialNative.XModemBlockSize = 128
            _checkByteCount = 1
            SerialNative.SingleByteToSend = 21
            _smallBlockHeader = 1
            _largeBlockHeader = 1
            SerialNative.CurrentFileSize = 0
        ElseIf _activeProtocol = enumProtocol.pXModemCRC Then
            SerialNative.XModemBlockSize = 128
            _checkByteCount = 2
            SerialNative.SingleByteToSend = 67
            _smallBlockHeader = 1
            _largeBlockHeader = 1
            SerialNative.CurrentFileSize = 0
        ElseIf _activeProtocol = enumProtocol.pXModem1K Then
            SerialNative.XModemBlockSize = 1024
            _checkByteCount = 2
            SerialNative.SingleByteToSend = 67
            _smallBlockHeader = 1
            ' A lead byte of 2 is accepted as a 1024-byte block only where _largeBlockHeader is 2;
            ' in both 128-byte modes small and large headers are both 1, so every block is 128
            ' bytes.
            _largeBlockHeader = 2
            SerialNative.CurrentFileSize = 0
        ElseIf _activeProtocol = enumProtocol.pYModem Then
            SerialNative.XModemBlockSize = 1024
            _checkByteCount = 2
            SerialNative.SingleByteToSend = 67
            _smallBlockHeader = 1
            _largeBlockHeader = 2
        ElseIf _activeProtocol = enumProtocol.pYModemG Then
            SerialNative.XModemBlockSize = 1024
            _checkByteCount = 2
            SerialNative.SingleByteToSend = 71
            _smallBlockHeader = 1
            _largeBlockHeader = 2
        End If

        SerialNative.StatusText = Messages.GetString(850)
        If DoInitEvent IsNot Nothing Then
            DoInitEvent.Invoke()
        End If

        ' Clears the timeout state so the handshake below starts its own timeout count.
        SerialNative.TimeoutTicks = 0
        _retryOnTimeout = False
        _awaitingAck = True

SendStart:
        If SerialNative.StopRequested = True Then
            ReleaseTransfer()
            Exit Sub
        End If
        ' The queue is cleared before each start byte so stale input is not taken as the sender's
        ' answer.
        SerialNative.ClearReceiveQueue()
        SerialNative.ReceiveBuffer(0) = SerialNative.SingleByteToSend
        SerialNative.WriteChunks(0, 1)
        Sleep(10)

        While True
            If SerialNative.StopRequested = True Then
                ReleaseTransfer()
                Exit Sub
            End If
            _readCount = SerialNative.GetInputQueueLength()
            ' Any byte at all ends the handshake; it is left in the queue, and the first read at
            ' NextPacket takes it as the lead byte.
            If _readCount >= 1 Then
                SerialNative.TimeoutTicks = 0
                _retryOnTimeout = False
                _awaitingAck = False
                Exit While
            End If
            If _retryOnTimeout = True Then
                ' VB's / divides as floating point: with _timeoutTenths at 10, 59 ticks gives 5.9
                ' and the start byte is resent, while 60 ticks gives 6 and the session fails.
                If SerialNative.TimeoutTicks / _timeoutTenths >= 6 Then
                    GoTo Fail
                End If
                _retryOnTimeout = False
                _awaitingAck = True
                Sleep(10)
                GoTo SendStart
            End If
            Sleep(10)
        End While

        If SerialNative.StopRequested = True Then
            ReleaseTransfer()
            Exit Sub
        End If
        ' XModem carries no file name, so the file is opened here from binaryReceiveFile as
        ' already set, joined to WorkDir by Messages.GetString(1); YModem opens its file only when
        ' the header block arrives.
        If _activeProtocol <> enumProtocol.pYModem And _activeProtocol <> enumProtocol.pYModemG Then
            fileName = SerialNative.WorkDir & Messages.GetString(1) & SerialNative.binaryReceiveFile
            ' CreateAlways replaces any existing file of that name rather than appending to it.
            SerialNative.FileHandle = CreateFile(fileName, SerialNative.GenericWrite, 0, 0, SerialNative.CreateAlways, SerialNative.FileAttributeNormal, 0)
            If SerialNative.FileHandle = SerialNative.InvalidHandleValue Then
                If HasErrorEvent IsNot Nothing Then
                    HasErrorEvent.Invoke(Messages.GetString(873) & SerialNative.binaryReceiveFile)
                End If
                GoTo Fail
            Else
                SerialNative.CurrentFileName = SerialNative.binaryReceiveFile
                SerialNative.BytesTransferred = 0
                SerialNative.CurrentFileSize = 0
                If StartFileEvent IsNot Nothing Then
                    StartFileEvent.Invoke(SerialNative.binaryReceiveFile)
                End If
            End If
        End If

        ' These counters must be zero before the first block: the YModem header test needs
        ' _totalBytesReceived = 0, and the sequence test expects the first data block to be number
        ' 1.
        _totalBytesReceived = 0
        _blockPending = False
        _lastBlockNumber = 0
        SerialNative.intReceivedBlocks = 0

NextPacket:
        If SerialNative.StopRequested = True Then
            ReleaseTransfer()
            Exit Sub
        End If
        ' Only the lead byte is read here; the loop below reads the rest of the block clamped.
        _readCount = 1
        SerialNative.FillRxBuffer(_readCount)
        ' After a lead byte of 24, five more bytes are read; only if RxBuffer positions 0 to 4 all
        ' hold 24 does the session fail. Otherwise no reply is sent and the code waits for the
        ' next byte.
        If SerialNative.RxBuffer(0) = 24 Then
            SerialNative.FillRxBuffer(5)
            If SerialNative.RxBuffer(0) = 24 And SerialNative.RxBuffer(1) = 24 And SerialNative.RxBuffer(2) = 24 And _
            SerialNative.RxBuffer(3) = 24 And SerialNative.RxBuffer(4) = 24 Then
                GoTo Fail
            End If
        ElseIf SerialNative.RxBuffer(0) = 4 Then
            ' Only a block marked ready is still unwritten: a resent duplicate was written once
            ' already, and a header (an empty file) is no data.
            If _blockPending = True Then
                ' This is the only write that passes the length returned by
                ' TableBuilder.UnpaddedLength rather than the full block size, so only the file's
                ' last block is trimmed.
                packetLength = CInt(TableBuilder.UnpaddedLength(_pendingBlockLength))
                SerialNative.OldBytesTransferred = SerialNative.BytesTransferred
                SerialNative.WriteBlocks(3, packetLength)
                _totalBytesReceived = _totalBytesReceived + packetLength
                SerialNative.intReceivedBlocks = SerialNative.intReceivedBlocks + 1
                SerialNative.BytesTransferred = _totalBytesReceived
            End If
            CloseHandle(SerialNative.FileHandle)
            If OneBlockDoneEvent IsNot Nothing Then
                OneBlockDoneEvent.Invoke()
            End If
            If FinishFileEvent IsNot Nothing Then
                FinishFileEvent.Invoke(SerialNative.binaryReceiveFile)
            End If
            ' XModem sends one accepting byte and ends the session here; the YModem modes reply
            ' with two bytes, the accept followed by their start byte, asking for the next header.
            If _activeProtocol <> enumProtocol.pYModem And _activeProtocol <> enumProtocol.pYModemG Then
                SerialNative.ReceiveBuffer(0) = 6
                SerialNative.WriteChunks(0, 1)
                _awaitingAck = False
                SerialNative.TransferInProgress = False
                If FinishTransferEvent IsNot Nothing Then
                    FinishTransferEvent.Invoke()
                End If
                Exit Sub
            Else
                If _activeProtocol = enumProtocol.pYModem Then
                    SerialNative.ReceiveBuffer(0) = 6
                    SerialNative.ReceiveBuffer(1) = 67
                    SerialNative.WriteChunks(0, 2)
                ElseIf _activeProtocol = enumProtocol.pYModemG Then
                    SerialNative.ReceiveBuffer(0) = 6
                    SerialNative.ReceiveBuffer(1) = 71
                    SerialNative.WriteChunks(0, 2)
                End If
            End If
            ' Resetting these returns the state to that of a fresh batch, so the next block 0 is
            ' parsed as a new file's header rather than checked as data.
            _totalBytesReceived = 0
            _blockPending = False
            _lastBlockNumber = 0
            SerialNative.intReceivedBlocks = 0
            SerialNative.TimeoutTicks = 0
            _awaitingAck = True
            GoTo WaitData
        ElseIf SerialNative.RxBuffer(0) = _smallBlockHeader Or SerialNative.RxBuffer(0) = _largeBlockHeader Then
            ' The lead byte picks this block's size, so a 1K session can still receive 128-byte
            ' blocks; the expected byte count below follows from it.
            If SerialNative.RxBuffer(0) = 1 Then
                SerialNative.XModemBlockSize = 128
            Else
                SerialNative.XModemBlockSize = 1024
            End If
            If _blockPending = True Then
                ' The pending block's number must be read now, before the collection loop
                ' overwrites TransmitBuffer with the new block.
                _lastBlockNumber = SerialNative.TransmitBuffer(1)
                _totalBytesReceived = _totalBytesReceived + _pendingBlockLength
                SerialNative.intReceivedBlocks = SerialNative.intReceivedBlocks + 1
                SerialNative.BytesTransferred = _totalBytesReceived
                If OneBlockDoneEvent IsNot Nothing Then
                    OneBlockDoneEvent.Invoke()
                End If
                ' Offset 3 is where the data starts in TransmitBuffer, after the lead byte and two
                ' header bytes.
                SerialNative.WriteBlocks(3, _pendingBlockLength)
                _blockPending = False
            End If
            received = 0
            SerialNative.TimeoutTicks = 0
            _awaitingAck = True

            Do
                If SerialNative.StopRequested = True Then
                    ReleaseTransfer()
                    Exit Sub
                End If
                ' On the first pass _readCount is still 1, so this copies the lead byte into
                ' TransmitBuffer(0); later passes append what FillRxBuffer read.
                For index = 0 To _readCount - 1
                    SerialNative.TransmitBuffer(received) = SerialNative.RxBuffer(index)
                    received = received + 1
                Next
                ' A full block is the lead byte, two header bytes, the data and the check bytes:
                ' 128 + 4 + 1 - 1 = 132 bytes for a checksum block, 1024 + 4 + 2 - 1 = 1029 for a
                ' 1K CRC block.
                If received = SerialNative.XModemBlockSize + 4 + _checkByteCount - 1 Then
                    SerialNative.TimeoutTicks = 0
                    _awaitingAck = False
                    Exit Do
                End If
                ' When the block is exactly one byte short and the idle counter stands at exactly
                ' 6, collection stops and the bytes already received are verified as they are.
                If received = SerialNative.XModemBlockSize + 4 + _checkByteCount - 2 And idleCount = 6 Then
                    fallbackProtocol = enumProtocol.pXModemChecksum
                    SerialNative.TimeoutTicks = 0
                    _awaitingAck = False
                    Exit Do
                End If
                _readCount = SerialNative.GetInputQueueLength()
                If _readCount >= 1 Then
                    ' Reads are clamped so that bytes belonging to the next block stay queued; for
                    ' example, with 132 expected, 100 received and 50 queued, only 32 are read.
                    If _readCount > SerialNative.XModemBlockSize + 4 + _checkByteCount - 1 - received Then
                        _readCount = SerialNative.XModemBlockSize + 4 + _checkByteCount - 1 - received
                    End If
                    SerialNative.FillRxBuffer(_readCount)
                Else
                    idleCount = idleCount + 1
                    If _retryOnTimeout = True Then
                        If SerialNative.TimeoutTicks / _timeoutTenths >= 6 Then
                            GoTo Fail
                        End If
                        _retryOnTimeout = False
                        _awaitingAck = True
                    End If
                End If
            Loop

            If SerialNative.StopRequested = True Then
                ReleaseTransfer()
                Exit Sub
            End If

            If _activeProtocol = enumProtocol.pXModemChecksum Then
                ' In checksum mode the single byte after the data is compared with the value
                ' TableBuilder.ComputeChecksum returns for the data range.
                If SerialNative.TransmitBuffer(3 + SerialNative.XModemBlockSize) = TableBuilder.ComputeChecksum(3, SerialNative.XModemBlockSize, True) Then
                    packetOK = True
                Else
                    packetOK = False
                End If
            Else
                ' ComputeCrc16 leaves its result in CrcHighByte and CrcLowByte; the block must
                ' carry the high byte first, then the low byte.
                SerialNative.ComputeCrc16(3, SerialNative.XModemBlockSize, True)
                If SerialNative.TransmitBuffer(3 + SerialNative.XModemBlockSize) = SerialNative.CrcHighByte And SerialNative.TransmitBuffer(4 + SerialNative.XModemBlockSize) = SerialNative.CrcLowByte Then
                    packetOK = True
                Else
                    packetOK = False
                End If
            End If

            If packetOK = True Then
                ' Block 0 arriving before any data is the YModem header. If its name field is
                ' empty (a NUL first), the sender is ending the batch.
                If SerialNative.TransmitBuffer(1) = 0 And _totalBytesReceived = 0 Then
                    _blockPending = False
                    nameEmpty = SerialNative.TransmitBuffer(3) = 0
                    If nameEmpty = True Then
                        SerialNative.ReceiveBuffer(0) = 6
                        SerialNative.WriteChunks(0, 1)
                        _awaitingAck = False
                        SerialNative.TransferInProgress = False
                        _workerThread = Nothing
                        If FinishTransferEvent IsNot Nothing Then
                            FinishTransferEvent.Invoke()
                        End If
                        Exit Sub
                    Else
                        SerialNative.binaryReceiveFile = ""
                        index = 0
                        ' The name runs up to a NUL or a space; the loop has no length bound of
                        ' its own.
                        While SerialNative.TransmitBuffer(3 + index) <> 0 And SerialNative.TransmitBuffer(3 + index) <> 32
                            SerialNative.binaryReceiveFile = SerialNative.binaryReceiveFile & Chr(SerialNative.TransmitBuffer(3 + index))
                            index = index + 1
                        End While
                        ' Only the last path component is kept, with '/' treated as a separator,
                        ' so the file is created directly inside WorkDir. A name of "."
                        ' or ".." is emptied.
                        SerialNative.binaryReceiveFile = System.IO.Path.GetFileName(SerialNative.binaryReceiveFile.Replace("/"c, "\"c))
                        If SerialNative.binaryReceiveFile = "." Or SerialNative.binaryReceiveFile = ".." Then
                            SerialNative.binaryReceiveFile = ""
                        End If
                        SerialNative.CurrentFileName = SerialNative.binaryReceiveFile
                        ' index counts the raw name characters before any trimming, so this step
                        ' skips exactly the byte that ended the name and lands on the size field.
                        index = index + 1
                        SerialNative.CurrentFileSize = 0
                        ' The size is read as decimal ASCII digits: the text 1234 gives 1, 12, 123
                        ' and then 1234. Reading stops at NUL, space, 26 or the end of the block.
                        While SerialNative.TransmitBuffer(3 + index) <> 0 And SerialNative.TransmitBuffer(3 + index) <> 32 And SerialNative.TransmitBuffer(3 + index) <> 26 And index < SerialNative.XModemBlockSize
                            SerialNative.CurrentFileSize = (10 * SerialNative.CurrentFileSize) + (SerialNative.TransmitBuffer(3 + index) - 48)
                            index = index + 1
                        End While

                        fileName = SerialNative.WorkDir & Messages.GetString(1) & SerialNative.binaryReceiveFile
                        SerialNative.FileHandle = CreateFile(fileName, SerialNative.GenericWrite, 0, 0, SerialNative.CreateAlways, SerialNative.FileAttributeNormal, 0)
                        If SerialNative.FileHandle = SerialNative.InvalidHandleValue Then
                            If HasErrorEvent IsNot Nothing Then
                                HasErrorEvent.Invoke(Messages.GetString(873) & SerialNative.binaryReceiveFile & Messages.GetString(635))
                            End If
                            GoTo Fail
                        Else
                            If StartFileEvent IsNot Nothing Then
                                StartFileEvent.Invoke(SerialNative.binaryReceiveFile)
                            End If
                            ' YModem accepts the header and sends its start byte to ask for the
                            ' data; YModem-G answers with its start byte only.
                            If _activeProtocol = enumProtocol.pYModem Then
                                SerialNative.ReceiveBuffer(0) = 6
                                SerialNative.ReceiveBuffer(1) = 67
                                SerialNative.WriteChunks(0, 2)
                            ElseIf _activeProtocol = enumProtocol.pYModemG Then
                                SerialNative.ReceiveBuffer(0) = 71
                                SerialNative.WriteChunks(0, 1)
                            End If
                        End If
                    End If
                ElseIf _lastBlockNumber = SerialNative.TransmitBuffer(1) - 1 And _lastBlockNumber < 255 Or SerialNative.TransmitBuffer(1) = 0 And _lastBlockNumber = 255 Then
                    ' The block is not written yet; it is written when the next lead byte arrives
                    ' or trimmed at end of file.
                    _blockPending = True
                    _pendingBlockLength = SerialNative.XModemBlockSize
                    SerialNative.ReceiveBuffer(0) = 6
                    ' YModem-G never replies per block, so the accept byte is only staged in
                    ' ReceiveBuffer.
                    If _activeProtocol <> enumProtocol.pYModemG Then
                        SerialNative.WriteChunks(0, 1)
                    End If
                Else
                    ' A block that fails the sequence test, such as a resent copy of the last
                    ' block, is still accepted but not marked pending, so its data is never
                    ' written a second time.
                    _blockPending = False
                    SerialNative.ReceiveBuffer(0) = 6
                    If _activeProtocol <> enumProtocol.pYModemG Then
                        SerialNative.WriteChunks(0, 1)
                    End If
                End If
            Else
                _blockPending = False
                ' A failed check rejects the block with 21 so the sender can resend it; the block
                ' is not marked pending, so nothing of it is written.
                SerialNative.ReceiveBuffer(0) = 21
                If _activeProtocol <> enumProtocol.pYModemG Then
                    SerialNative.WriteChunks(0, 1)
                End If
            End If
        Else
            _blockPending = False
            SerialNative.ReceiveBuffer(0) = 21
            If _activeProtocol <> enumProtocol.pYModemG Then
                SerialNative.WriteChunks(0, 1)
            End If
        End If

        ' Restarts the timeout count before waiting for the sender's next transmission.
        SerialNative.TimeoutTicks = 0
        _awaitingAck = True

WaitData:
        While True
            If SerialNative.StopRequested = True Then
                ReleaseTransfer()
                Exit Sub
            End If
            _readCount = SerialNative.GetInputQueueLength()
            ' The arriving byte is not consumed here; NextPacket reads it as the lead byte of the
            ' next block or as an end or cancel byte.
            If _readCount >= 1 Then
                SerialNative.TimeoutTicks = 0
                _awaitingAck = False
                GoTo NextPacket
            End If
            If _retryOnTimeout = True Then
                ' The same six-unit limit as the handshake applies, but this loop does not resend
                ' anything before it fails.
                If SerialNative.TimeoutTicks / _timeoutTenths >= 6 Then
                    GoTo Fail
                End If
                _retryOnTimeout = False
                _awaitingAck = True
            End If
        End While

Fail:
        ' Every failure, cancel or timeout ends here and clears TransferInProgress.
        SerialNative.TransferInProgress = False
        ReleaseTransfer()

    End Sub

End Class
End Namespace
