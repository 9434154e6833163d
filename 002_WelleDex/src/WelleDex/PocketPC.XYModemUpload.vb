Imports App.Encoding

Namespace WelleDex
Partial Public Class PocketPC
    Private Sub SendFile()

        Dim FileSizeHighWord As Integer
        Dim BytesSent As Integer
        Dim DataLength As Integer

        ' Any runtime error goes to PROC_ERR.
        On Error GoTo PROC_ERR
        ' A break already set before the start counts as an error, not a plain exit.
        If SerialNative.StopRequested = True Then GoTo PROC_ERR

        ' SingleByteToSend is the start byte expected from the receiver. _checkByteCount is the number
        ' of trailer bytes: 1 for a checksum, 2 for a CRC. XModem sends a single file.
        If _activeProtocol = enumProtocol.pXModemChecksum Then
            SerialNative.XModemBlockSize = 128
            SerialNative.SingleByteToSend = &H15
            _checkByteCount = 1
            SerialNative.FileCount = 1
        ElseIf _activeProtocol = enumProtocol.pXModemCRC Then
            SerialNative.XModemBlockSize = 128
            _checkByteCount = 2
            SerialNative.SingleByteToSend = &H43
            SerialNative.FileCount = 1
        ElseIf _activeProtocol = enumProtocol.pXModem1K Then
            SerialNative.XModemBlockSize = 1024
            _checkByteCount = 2
            SerialNative.SingleByteToSend = &H43
            SerialNative.FileCount = 1
        ElseIf _activeProtocol = enumProtocol.pYModem Then
            SerialNative.XModemBlockSize = 1024
            _checkByteCount = 2
            SerialNative.SingleByteToSend = &H43

            'G version of Ymodem is enabled
        ElseIf _activeProtocol = enumProtocol.pYModemG Then
            SerialNative.XModemBlockSize = 1024
            _checkByteCount = 2
            SerialNative.SingleByteToSend = &H47
        End If

        'Call the setup event
        If DoInitEvent IsNot Nothing Then
            DoInitEvent.Invoke()
        End If

        SerialNative.StatusText = Messages.GetString(764)

        'Reset the Wait for reply timer
        SerialNative.TimeoutTicks = 0

        'Reset the break loop signal
        SerialNative.StopRequested = False
        ' The batch starts at the first file whichever start byte ends the wait below.
        SerialNative.FileIndex = 0
WAITFORSTART:
        _awaitingAck = True
        Do
            If SerialNative.StopRequested = True Then GoTo PROC_EXIT
            DataLength = SerialNative.GetInputQueueLength()
            If DataLength >= 1 Then
                SerialNative.FillRxBuffer(DataLength)
                ' Only the newest byte is tested, so an older start byte followed by noise does
                ' not start the transfer.
                If SerialNative.RxBuffer(DataLength - 1) = SerialNative.SingleByteToSend Then
                    SerialNative.TimeoutTicks = 0
                    _retryOnTimeout = False
                    _awaitingAck = False
                    Exit Do
                    'Exit if we get a CAN message
                ElseIf DataLength >= 5 Then
                    ' Five CAN bytes (24) at the end of the input mean the receiver cancelled.
                    If (SerialNative.RxBuffer(DataLength - 1) = 24 And SerialNative.RxBuffer(DataLength - 2) = 24 And SerialNative.RxBuffer(DataLength - 3) = 24 _
                               And SerialNative.RxBuffer(DataLength - 4) = 24 And SerialNative.RxBuffer(DataLength - 5) = 24) Then
                        SerialNative.StopRequested = False
                        _awaitingAck = False
                        GoTo PROC_ERR
                    End If
                ElseIf SerialNative.RxBuffer(DataLength - 1) = Asc("C") And _activeProtocol = enumProtocol.pYModemG Then
                    'this is old protocol do not let G work
                    _activeProtocol = enumProtocol.pYModem
                    ' The receiver asked with 'C', not 'G', so the transfer falls back to YModem
                    ' with an acknowledgement after every block, and 'C' is the start byte from now on.
                    SerialNative.SingleByteToSend = &H43
                    SerialNative.TimeoutTicks = 0
                    _retryOnTimeout = False
                    _awaitingAck = False
                    Exit Do
                ElseIf SerialNative.RxBuffer(DataLength - 1) = Asc("C") And _activeProtocol = enumProtocol.pXModemChecksum Then
                    ' A checksum sender that sees 'C' switches to 1K blocks with a two-byte CRC.
                    _activeProtocol = enumProtocol.pXModem1K
                    'upgrade this to 1k
                    SerialNative.XModemBlockSize = 1024
                    _checkByteCount = 2
                    SerialNative.TimeoutTicks = 0
                    _retryOnTimeout = False
                    _awaitingAck = False
                    Exit Do
                End If
            End If
            If _retryOnTimeout Then
                ' While a retry is flagged, the transfer gives up once the elapsed total reaches
                ' six times _timeoutTenths. With 10 that is 60.
                If SerialNative.TimeoutTicks / _timeoutTenths >= 6 Then
                    GoTo PROC_ERR
                Else
                    _retryOnTimeout = False
                    _awaitingAck = True
                    Sleep(10)
                End If
            Else
                Sleep(10)
            End If
        Loop
        If SerialNative.FileIndex >= SerialNative.FileCount Then GoTo ENDBATCH
' Each file in the batch starts here, with packet numbering restarting at 1.
REDOTHETRANSFER:
        If SerialNative.StopRequested = True Then GoTo PROC_EXIT
        SerialNative.PacketNumber = 1
        _resendBlock = False
        SerialNative.StopRequested = False
        BytesSent = 0
        Dim sourceFile As String

        'Open the file
        sourceFile = SerialNative.WorkDir & Messages.GetString(1) & SerialNative.FileList(SerialNative.FileIndex)

        ' Read access, no sharing, open existing only, normal attributes.
        SerialNative.FileHandle = CreateFile(sourceFile, SerialNative.GenericRead, 0, 0, SerialNative.OpenExisting, SerialNative.FileAttributeNormal, 0)

        ' -1 is the invalid handle value. The file is reported and skipped. If it was the last
        ' file, a YModem batch ends with its closing header and XModem ends in an error.
        If SerialNative.FileHandle = SerialNative.InvalidHandleValue Then
            If HasErrorEvent IsNot Nothing Then
                HasErrorEvent.Invoke("Unable to open the file " & SerialNative.FileList(SerialNative.FileIndex))
            End If
            SerialNative.FileIndex = SerialNative.FileIndex + 1
            If SerialNative.FileIndex < SerialNative.FileCount Then
                CloseHandle(SerialNative.FileHandle)
                GoTo REDOTHETRANSFER
            End If
            If _activeProtocol = enumProtocol.pYModem Or _activeProtocol = enumProtocol.pYModemG Then GoTo ENDBATCH
            GoTo PROC_ERR
        Else
            'Get the length of the file 
            SerialNative.FileSizeTotal = GetFileSize(SerialNative.FileHandle, FileSizeHighWord)
            SerialNative.CurrentFileSize = SerialNative.FileSizeTotal
            SerialNative.CurrentFileName = SerialNative.FileList(SerialNative.FileIndex)
            SerialNative.BytesTransferred = 0

            If StartFileEvent IsNot Nothing Then
                StartFileEvent.Invoke(SerialNative.FileList(SerialNative.FileIndex))
            End If

            'Calculate the number of blocks
            SerialNative.BlockTotal = SerialNative.FileSizeTotal \ SerialNative.XModemBlockSize
            If SerialNative.FileSizeTotal Mod SerialNative.XModemBlockSize <> 0 Then SerialNative.BlockTotal = SerialNative.BlockTotal + 1
            ' Header byte: 1 (SOH) for 128-byte blocks, 2 (STX) for 1024-byte blocks.
            If SerialNative.XModemBlockSize = 128 Then
                SerialNative.ReceiveBuffer(0) = 1
            Else
                SerialNative.ReceiveBuffer(0) = 2
            End If

            ' YModem block 0 uses block number 0 and complement 255. It holds the file name, a
            ' NUL, the size as decimal text and a NUL, with the rest of the 1024 bytes filled. For
            ' a name "A.TXT" and size 1500, the name sits at 3..7, a NUL at 8, "1500" at 9..12, a
            ' NUL at 13, and the fill runs from 14 for 1013 bytes up to offset 1026.
            If _activeProtocol = enumProtocol.pYModem Or _activeProtocol = enumProtocol.pYModemG Then
                'we have a file sothis is not the usual pakcet
                SerialNative.ReceiveBuffer(1) = 0
                SerialNative.ReceiveBuffer(2) = 255
                Dim FileName As String = SerialNative.FileList(SerialNative.FileIndex)
                Dim nCnt As Integer
                For nCnt = 1 To Len(FileName)
                    SerialNative.ReceiveBuffer(3 + nCnt - 1) = Asc(Mid(FileName, nCnt, 1))
                Next

                SerialNative.ReceiveBuffer(3 + Len(FileName)) = 0
                Dim FileSizeText As String = "" & SerialNative.FileSizeTotal

                For nCnt = 1 To Len(FileSizeText)
                    SerialNative.ReceiveBuffer(3 + Len(FileName) + nCnt) = Asc(Mid(FileSizeText, nCnt, 1))
                Next

                SerialNative.ReceiveBuffer(3 + Len(FileName) + Len(FileSizeText) + 1) = 0

                TableBuilder.PadRange(3 + Len(FileName) + 2 + Len(FileSizeText), 1024 - Len(FileName) - Len(FileSizeText) - 2)
                SerialNative.ComputeCrc16(3, SerialNative.XModemBlockSize, False)

                SerialNative.ReceiveBuffer(3 + SerialNative.XModemBlockSize) = SerialNative.CrcHighByte
                SerialNative.ReceiveBuffer(4 + SerialNative.XModemBlockSize) = SerialNative.CrcLowByte

                ' The frame is a 3-byte header, the data, then one checksum byte or two CRC bytes.
                ' For a 1024-byte CRC block that is 1024 + 4 + 1 = 1029 bytes, and for a 128-byte
                ' checksum block 128 + 4 + 0 = 132.
                SerialNative.WriteChunks(0, SerialNative.XModemBlockSize + 4 + (_checkByteCount - 1))

                ' The receiver acknowledges the header and asks for the data with its start byte
                ' ('G' alone in YModem-G). Block 1 waits for that byte, so the header's ACK is not
                ' read as the reply to block 1.
                SerialNative.TimeoutTicks = 0
                _retryOnTimeout = False
                _awaitingAck = True
                Do
                    If SerialNative.StopRequested = True Then GoTo PROC_EXIT
                    DataLength = SerialNative.GetInputQueueLength()
                    If DataLength >= 1 Then
                        SerialNative.FillRxBuffer(DataLength)
                        If SerialNative.RxBuffer(DataLength - 1) = SerialNative.SingleByteToSend Then Exit Do
                    End If
                    If _retryOnTimeout Then
                        If SerialNative.TimeoutTicks / _timeoutTenths >= 6 Then GoTo PROC_ERR
                        _retryOnTimeout = False
                        _awaitingAck = True
                    End If
                    Sleep(10)
                Loop
                SerialNative.TimeoutTicks = 0
                _awaitingAck = False
            ElseIf _activeProtocol = enumProtocol.pYModemG Then
                SerialNative.ClearReceiveQueue()
            End If
SendNextPacket:
            Do
                If SerialNative.StopRequested = True Then GoTo PROC_EXIT
                If SerialNative.PacketNumber > SerialNative.BlockTotal And Not SerialNative.StopRequested Then
                    CloseHandle(SerialNative.FileHandle)
                    Exit Do
                End If
                ' When _resendBlock is True the previous frame is still in ReceiveBuffer, so a
                ' retry resends it unchanged without reading the file again or moving the packet
                ' number.
                If _resendBlock = False Then
                    SerialNative.RetryCount = 0
                    ' Block numbers wrap modulo 256 and byte 2 holds the ones' complement. Packet
                    ' 257 is sent as 1 with 254.
                    SerialNative.ReceiveBuffer(1) = SerialNative.PacketNumber Mod &H100
                    SerialNative.ReceiveBuffer(2) = 255 - SerialNative.ReceiveBuffer(1)

                    'Remember the position
                    SerialNative.OldBytesTransferred = SerialNative.BytesTransferred

                    'Read a file block
                    DataLength = SerialNative.ReadBlocks(3, SerialNative.XModemBlockSize, False)

                    'Increment the file offset
                    BytesSent = BytesSent + DataLength

                    ' In 1K mode a short last block goes out as a 128-byte frame with the SOH
                    ' header. A 1100-byte file sends 1024 bytes and then 76 bytes padded to 128.
                    ' BlockTotal was already counted with 1024, so the number of blocks stays the
                    ' same.
                    If SerialNative.XModemBlockSize = 1024 And DataLength <= 128 Then
                        SerialNative.XModemBlockSize = 128
                        SerialNative.ReceiveBuffer(0) = 1
                    End If

                    'Pad until we filled the entirebuffer
                    If DataLength < SerialNative.XModemBlockSize Then
                        TableBuilder.PadRange(3 + DataLength, SerialNative.XModemBlockSize - DataLength)
                    End If

                    If _activeProtocol = enumProtocol.pXModemChecksum Then
                        'Calculate the checksum for small block
                        SerialNative.ReceiveBuffer(3 + SerialNative.XModemBlockSize) = TableBuilder.ComputeChecksum(3, SerialNative.XModemBlockSize, False)
                    Else
                        SerialNative.ComputeCrc16(3, SerialNative.XModemBlockSize, False)
                        SerialNative.ReceiveBuffer(3 + SerialNative.XModemBlockSize) = SerialNative.CrcHighByte
                        SerialNative.ReceiveBuffer(4 + SerialNative.XModemBlockSize) = SerialNative.CrcLowByte
                    End If
                End If

                ' Clearing the queue first keeps an old reply from being read as the answer to
                ' this frame.
                SerialNative.ClearReceiveQueue()
                SerialNative.WriteChunks(0, SerialNative.XModemBlockSize + 4 + (_checkByteCount - 1))

                ' Progress counts the block as sent before it is acknowledged.
                SerialNative.BytesTransferred = BytesSent
                If OneBlockDoneEvent IsNot Nothing Then
                    OneBlockDoneEvent.Invoke()
                End If

                If SerialNative.StopRequested = True Then GoTo PROC_EXIT

                'Get the reply
                If SerialNative.StopRequested = True Then GoTo PROC_EXIT
                ' YModem-G streams without waiting for a reply to each block.
                If _activeProtocol <> enumProtocol.pYModemG Then

                    'Wait for the REPLY for a while
                    SerialNative.TimeoutTicks = 0
                    _retryOnTimeout = False
                    _awaitingAck = True
                    Do
                        If SerialNative.StopRequested = True Then GoTo PROC_EXIT
                        DataLength = SerialNative.GetInputQueueLength()
                        If DataLength >= 1 Then
                            SerialNative.FillRxBuffer(DataLength)

                            'Look for an Ack
                            If SerialNative.RxBuffer(0) = &H6 Then
                                _resendBlock = False
                                SerialNative.PacketNumber = SerialNative.PacketNumber + 1
                                SerialNative.TimeoutTicks = 0
                                SerialNative.RetryCount = 0
                                _retryOnTimeout = False
                                _awaitingAck = False
                                Exit Do
                                'Is the other end waiting for us to resend ?
                            ElseIf SerialNative.RxBuffer(0) = &H15 Or SerialNative.RxBuffer(0) = SerialNative.SingleByteToSend Then
                                _resendBlock = True
                                If TryRetry() = False Then GoTo PROC_ERR
                                SerialNative.TimeoutTicks = 0
                                _awaitingAck = False
                                Exit Do
                            ElseIf SerialNative.RxBuffer(0) = &H18 Then
                                SerialNative.FillRxBuffer(5)
                                If SerialNative.RxBuffer(0) = &H18 And SerialNative.RxBuffer(1) = &H18 And SerialNative.RxBuffer(2) = &H18 _
                                            And SerialNative.RxBuffer(3) = &H18 And SerialNative.RxBuffer(4) = &H18 Then
                                    'The other end dropped out
                                    GoTo PROC_ERR
                                End If
                            End If
                        End If
                        If _retryOnTimeout = True Then
                            If SerialNative.TimeoutTicks / _timeoutTenths >= 6 Then
                                GoTo PROC_ERR
                            Else
                                _retryOnTimeout = False
                                _awaitingAck = True
                            End If
                        End If
                    Loop
                Else
                    SerialNative.PacketNumber = SerialNative.PacketNumber + 1
                    _resendBlock = False
                End If
            Loop
        End If

SendEot:
        If SerialNative.StopRequested = True Then GoTo PROC_EXIT

        ' EOT (4). Any reply other than ACK, or a timeout under the limit, sends EOT again.
        SerialNative.ReceiveBuffer(0) = 4
        SerialNative.ClearReceiveQueue()
        SerialNative.WriteChunks(0, 1)

        Sleep(10)

        _retryOnTimeout = False
        _awaitingAck = True

        'Get the reply
        Do
            If SerialNative.StopRequested = True Then GoTo PROC_EXIT
            DataLength = SerialNative.GetInputQueueLength()
            If DataLength >= 1 Then
                ' Only the reply byte is taken; a start byte right behind the ACK stays for WAITFORSTART.
                SerialNative.FillRxBuffer(1)

                'Look for an Ack
                If SerialNative.RxBuffer(0) = &H6 Then
                    SerialNative.TimeoutTicks = 0
                    _retryOnTimeout = False
                    _awaitingAck = False
                    Exit Do
                Else
                    'Unexpected results ! File Transfer ERROR !!
                    _retryOnTimeout = False
                    _awaitingAck = False
                    GoTo SendEot
                End If
            End If

            If _retryOnTimeout Then
                If SerialNative.TimeoutTicks / _timeoutTenths >= 6 Then
                    GoTo PROC_ERR
                Else
                    _retryOnTimeout = False
                    _awaitingAck = True
                    Sleep(10)
                    GoTo SendEot
                End If
            End If
        Loop

        If SerialNative.StopRequested = True Then GoTo PROC_EXIT

        'Close the file
        CloseHandle(SerialNative.FileHandle)
        If FinishFileEvent IsNot Nothing Then
            FinishFileEvent.Invoke(SerialNative.FileList(SerialNative.FileIndex))
        End If
        If SerialNative.StopRequested = True Then GoTo PROC_EXIT

        ' Move on to the next file in the batch, if any.
        SerialNative.FileIndex = SerialNative.FileIndex + 1
        ' A YModem receiver asks for each next header, and for the closing one, with its start byte.
        If _activeProtocol = enumProtocol.pYModem Or _activeProtocol = enumProtocol.pYModemG Then GoTo WAITFORSTART
        If SerialNative.FileIndex < SerialNative.FileCount Then GoTo REDOTHETRANSFER

ENDBATCH:
        If _activeProtocol = enumProtocol.pYModem Or _activeProtocol = enumProtocol.pYModemG Then
            TableBuilder.SendEndOfBatch()
        End If

        _awaitingAck = False
        SerialNative.TransferInProgress = False

        _workerThread = Nothing

        If FinishTransferEvent IsNot Nothing Then
            FinishTransferEvent.Invoke()
        End If
        Exit Sub

' PROC_ERR clears TransferInProgress and then falls into PROC_EXIT, so both paths release the
' transfer.
PROC_ERR:
        SerialNative.TransferInProgress = False

PROC_EXIT:
        ReleaseTransfer()

    End Sub


End Class
End Namespace
