Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Diagnostics.Debug


Imports System.IO.Ports

Partial Public Class WindowsCE

    Private Const ACK As Byte = 6
    Private Const NAK As Byte = 21
    Private Const EOT As Byte = 4
    Private Const CAN As Byte = 24

    Private Sub p_receive_xmodem()
        Dim retry_nr As Integer
        Dim i, j As Integer
        Dim checksumOk As Boolean
        Dim reception_finished As Boolean
        Dim bytes_received As Integer
        Dim tLocalName As String

        ' Any runtime error jumps to CancelReceive, so the port and the state are always released.
        On Error GoTo CancelReceive

        If SerialNative.StopRequested Then
            SerialNative.TransferInProgress = False
            TrThread_Close()
            Exit Sub
        End If

        If m_enumProtocol = enumProtocol.pXModemChecksum Then
            SerialNative.XModemBlockSize = 128
            CHECK_SIZE = 1
            SerialNative.SingleByteToSend = NAK
            START_CHAR_128 = 1
            START_CHAR_1K = 1
            SerialNative.CurrentFileSize = 0
        ElseIf m_enumProtocol = enumProtocol.pXModemCRC Then
            SerialNative.XModemBlockSize = 128
            CHECK_SIZE = 2
            SerialNative.SingleByteToSend = 67
            START_CHAR_128 = 1
            START_CHAR_1K = 1
            SerialNative.CurrentFileSize = 0
        ElseIf m_enumProtocol = enumProtocol.pXModem1K Then
            SerialNative.XModemBlockSize = 1024
            CHECK_SIZE = 2
            SerialNative.SingleByteToSend = 67
            START_CHAR_128 = 1
            START_CHAR_1K = 2
            SerialNative.CurrentFileSize = 0
        ElseIf m_enumProtocol = enumProtocol.pYModem Then
            ' CurrentFileSize is not cleared for YModem because each header sets it.
            SerialNative.XModemBlockSize = 1024
            CHECK_SIZE = 2
            SerialNative.SingleByteToSend = 67
            START_CHAR_128 = 1
            START_CHAR_1K = 2
        ElseIf m_enumProtocol = enumProtocol.pYModemG Then
            SerialNative.XModemBlockSize = 1024
            CHECK_SIZE = 2
            SerialNative.SingleByteToSend = 71
            START_CHAR_128 = 1
            START_CHAR_1K = 2
        End If

        SerialNative.StatusText = ""
        RaiseEvent DoInit()

        SerialNative.TimeoutTicks = 0
        m_bTimedOut = False ' added for support for restart transfer
        m_bCountTimeout = True ' added for support for restart transfer

        'Sending init sequence for xmodem protocol
Xmodem_init:
        If SerialNative.StopRequested Then
            TrThread_Close()
            Exit Sub
        End If

        SerialNative.ClearReceiveQueue()

        ' SingleByteToSend doubles as the start character sent to the PC: NAK (21) asks for checksum
        ' mode, 'C' (67) for CRC and 'G' (71) for YModem-G.
        SerialNative.ReceiveBuffer(0) = SerialNative.SingleByteToSend

        SerialNative.WriteChunks(0, 1) 'sending initial sequence protocol character
        '=====================================================================

        Sleep(10) 'waiting for 10 milisecond 

        'waiting for incoming data
        While True

            If SerialNative.StopRequested Then
                TrThread_Close()
                Exit Sub
            End If

            read_count = SerialNative.GetInputQueueLength() 'available from serial port buffer
            'read the data when coming
            If read_count >= 1 Then 'incoming data expected
                SerialNative.TimeoutTicks = 0
                m_bTimedOut = False
                m_bCountTimeout = False

                Exit While 'must exit to read the data
            End If

            'if 3 seconds nothing is happened, stop the reception, otherwise resend the init sequence
            If m_bTimedOut Then

                ' "/" is floating division, so this gives up once TimeoutTicks reaches 300.
                ' Otherwise the start character is sent again.
                If SerialNative.TimeoutTicks / 50 >= 6 Then 'no incoming data
                    SerialNative.TransferInProgress = False
                    TrThread_Close()
                    Exit Sub
                End If

                m_bTimedOut = False
                m_bCountTimeout = True
                Sleep(10)
                GoTo Xmodem_init
            End If

            Sleep(10) 'try to avoid event queue pending

        End While


        If SerialNative.StopRequested Then
            TrThread_Close()
            Exit Sub
        End If

        'xmodem has no header block, the file is opened with the given name
        If m_enumProtocol <> enumProtocol.pYModem And m_enumProtocol <> enumProtocol.pYModemG Then
            tLocalName = SerialNative.WorkDir & "\" & SerialNative.binaryReceiveFile

            ' GENERIC_WRITE, no sharing, CREATE_ALWAYS and a normal attribute, so an existing file
            ' of the same name is overwritten.
            SerialNative.FileHandle = CreateFile(tLocalName, &H40000000, 0, 0, 2, 128, 0)

            If SerialNative.FileHandle = -1 Then
                RaiseEvent HasError("ERROR : Error on Open File " & SerialNative.binaryReceiveFile)
                SerialNative.TransferInProgress = False
                TrThread_Close()
                Exit Sub
            End If

            SerialNative.CurrentFileName = SerialNative.binaryReceiveFile
            SerialNative.BytesTransferred = 0
            SerialNative.CurrentFileSize = 0

            RaiseEvent StartFile(SerialNative.binaryReceiveFile)
        End If

        TotalByteReceived = 0
        buffer_nonempty = False
        cb_block_nr = 0
        SerialNative.intReceivedBlocks = 0 'monitoring stat

        While True
            If SerialNative.StopRequested Then
                TrThread_Close()
                Exit Sub
            End If

            ' Only the lead byte is read here; the loop below reads the rest of the block clamped.
            read_count = 1
            SerialNative.FillRxBuffer(read_count) 'move incoming data to buffer

            '======================================================================

            If SerialNative.RxBuffer(0) = CAN Then 'first byte is CAN
                ' A single CAN is not enough. Five more bytes are taken, and only five CAN bytes
                ' in a row stop the reception.
                SerialNative.FillRxBuffer(5) 'get 5 bytes

                'sender must send five consecutive CAN characters to abort transmission
                If SerialNative.RxBuffer(0) = CAN And SerialNative.RxBuffer(1) = CAN And SerialNative.RxBuffer(2) = CAN And SerialNative.RxBuffer(3) = CAN And SerialNative.RxBuffer(4) = CAN Then
                    SerialNative.TransferInProgress = False
                    TrThread_Close()
                    Exit Sub 'file receiving stop
                End If

            ElseIf SerialNative.RxBuffer(0) = EOT Then 'end of file
                ' Only a block marked ready is still unwritten: a resent duplicate was written once
                ' already, and a header (an empty file) is no data.
                If buffer_nonempty Then
                    ' Length of the final block without its padding, derived from the full block size.
                    bytes_received = CInt(TableBuilder.UnpaddedLength(block_length))

                    SerialNative.OldBytesTransferred = SerialNative.BytesTransferred 'monitoring stat
                    SerialNative.WriteBlocks(3, bytes_received) 'last block without padding
                    TotalByteReceived = TotalByteReceived + bytes_received
                    SerialNative.intReceivedBlocks = SerialNative.intReceivedBlocks + 1 'monitoring stat
                    SerialNative.BytesTransferred = TotalByteReceived 'monitoring stat
                End If

                CloseHandle(SerialNative.FileHandle)

                RaiseEvent OneBlockDone()

                RaiseEvent FinishFile(SerialNative.binaryReceiveFile)

                'xmodem protocol: only one file
                If m_enumProtocol <> enumProtocol.pYModem And m_enumProtocol <> enumProtocol.pYModemG Then

                    SerialNative.ReceiveBuffer(0) = ACK
                    SerialNative.WriteChunks(0, 1)

                    m_bCountTimeout = False
                    SerialNative.TransferInProgress = False

                    ' Released before FinishTransfer is raised.
                    m_XferThread = Nothing 'RELEASE FIRST
                    RaiseEvent FinishTransfer()

                    Exit Sub
                End If

                'ymodem protocol: wait for the next file header
                If m_enumProtocol = enumProtocol.pYModem Then
                    SerialNative.ReceiveBuffer(0) = ACK
                    SerialNative.ReceiveBuffer(1) = 67
                    SerialNative.WriteChunks(0, 2) 'Ack+C

                ElseIf m_enumProtocol = enumProtocol.pYModemG Then
                    SerialNative.ReceiveBuffer(0) = ACK
                    SerialNative.ReceiveBuffer(1) = 71
                    SerialNative.WriteChunks(0, 2) 'Ack+G

                End If

                ' Resetting TotalByteReceived to zero makes the next block 0 be read as the next
                ' file's header.
                TotalByteReceived = 0
                buffer_nonempty = False
                cb_block_nr = 0
                SerialNative.intReceivedBlocks = 0 'monitoring stat

            ElseIf SerialNative.RxBuffer(0) = START_CHAR_128 Or SerialNative.RxBuffer(0) = START_CHAR_1K Then ' = SOH or STX

                ' SOH (1) means a 128-byte packet and STX (2) a 1024-byte one. In checksum and CRC
                ' XModem, START_CHAR_128 and START_CHAR_1K are both 1, so only SOH is accepted
                ' there.
                If SerialNative.RxBuffer(0) = 1 Then
                    SerialNative.XModemBlockSize = 128
                Else
                    SerialNative.XModemBlockSize = 1024
                End If

                ' Data is written one packet late. A block's bytes go to the file only when the
                ' next SOH/STX arrives, or at EOT, where the last block is trimmed by
                ' UnpaddedLength. TransmitBuffer(1) still holds the previous block's number here because
                ' TransmitBuffer is refilled only below.
                If buffer_nonempty Then ' previous block is ready
                    cb_block_nr = SerialNative.TransmitBuffer(1)
                    TotalByteReceived = TotalByteReceived + block_length
                    SerialNative.intReceivedBlocks = SerialNative.intReceivedBlocks + 1 'monitoring stat
                    SerialNative.BytesTransferred = TotalByteReceived 'monitoring stat

                    RaiseEvent OneBlockDone()

                    SerialNative.WriteBlocks(3, block_length) 'streaming data to file

                    buffer_nonempty = False 'no outstanding 
                End If

                ' i is the write offset into TransmitBuffer across all reads of this packet.
                i = 0

                'reset count
                SerialNative.TimeoutTicks = 0
                m_bCountTimeout = True
                While True
                    If SerialNative.StopRequested Then
                        TrThread_Close()
                        Exit Sub
                    End If

                    'from buffer to TransmitBuffer
                    'TransmitBuffer are data in  PACKET SIZE + CHECKSUM
                    'checksum can by cyclic or simple
                    For j = 0 To read_count - 1
                        SerialNative.TransmitBuffer(i) = SerialNative.RxBuffer(j)
                        i += 1
                    Next

                    ' A whole packet is the start byte, block number and its complement (3 bytes),
                    ' the data, then 1 checksum byte or 2 CRC bytes. For example 128 + 4 + 1 - 1 =
                    ' 132 bytes for checksum mode, and 1024 + 4 + 2 - 1 = 1029 for a 1K CRC
                    ' packet. The check bytes therefore start at index 3 + XModemBlockSize.
                    If i = (SerialNative.XModemBlockSize + 4 + CHECK_SIZE - 1) Then 'whole packet received
                        SerialNative.TimeoutTicks = 0
                        m_bCountTimeout = False
                        Exit While
                    End If

                    ' Once retry_nr equals exactly 6, a packet one byte short of a full one is
                    ' taken as complete.
                    If i = (SerialNative.XModemBlockSize + 4 + CHECK_SIZE - 2) And retry_nr = 6 Then
                        SerialNative.TimeoutTicks = 0
                        m_bCountTimeout = False
                        Exit While
                    End If

                    read_count = SerialNative.GetInputQueueLength()
                    If read_count >= 1 Then
                        ' Reads no more than the bytes still missing from this packet, so bytes of
                        ' the next packet stay in the port buffer.
                        If read_count > (SerialNative.XModemBlockSize + 4 + CHECK_SIZE - 1 - i) Then
                            read_count = SerialNative.XModemBlockSize + 4 + CHECK_SIZE - 1 - i
                        End If

                        SerialNative.FillRxBuffer(read_count)
                    Else
                        retry_nr = retry_nr + 1

                        If m_bTimedOut Then
                            If SerialNative.TimeoutTicks / 50 >= 6 Then 'no incoming data
                                SerialNative.TransferInProgress = False
                                TrThread_Close()
                                Exit Sub
                            End If

                            m_bTimedOut = False
                            m_bCountTimeout = True
                        End If
                    End If

                End While

                If SerialNative.StopRequested Then
                    TrThread_Close()
                    Exit Sub
                End If

                If m_enumProtocol = enumProtocol.pXModemChecksum Then

                    ' Checksum mode has a single check byte right after the data.
                    If SerialNative.TransmitBuffer(3 + SerialNative.XModemBlockSize) = TableBuilder.ComputeChecksum(3, SerialNative.XModemBlockSize, True) Then
                        checksumOk = True
                    Else
                        checksumOk = False
                    End If

                Else 'if ymodem or xmodem CRC 16
                    'check if the CRC of the whole packet is ok
                    SerialNative.ComputeCrc16(3, SerialNative.XModemBlockSize, True)

                    ' The two check bytes must match CrcHighByte and then CrcLowByte, in that order.
                    If SerialNative.TransmitBuffer(3 + SerialNative.XModemBlockSize) = SerialNative.CrcHighByte And SerialNative.TransmitBuffer(4 + SerialNative.XModemBlockSize) = SerialNative.CrcLowByte Then
                        checksumOk = True
                    Else
                        checksumOk = False
                    End If
                End If

                If checksumOk Then
                    ' Block 0 before any data bytes is a YModem header. An empty name (a NUL
                    ' first) means the batch has ended.
                    If SerialNative.TransmitBuffer(1) = 0 And TotalByteReceived = 0 Then 'ymodem header block

                        buffer_nonempty = False

                        reception_finished = SerialNative.TransmitBuffer(3) = 0

                        ' The empty header is acknowledged so the sender can finish its batch.
                        If reception_finished Then 'empty header: all files received
                            SerialNative.ReceiveBuffer(0) = ACK
                            SerialNative.WriteChunks(0, 1)
                            m_bCountTimeout = False
                            SerialNative.TransferInProgress = False
                            m_XferThread = Nothing 'release

                            RaiseEvent FinishTransfer()
                            Exit Sub ' file transfer done
                        End If

                        SerialNative.binaryReceiveFile = ""

                        'filename
                        j = 0
                        ' The file name ends at a NUL or a space. The decimal size follows it, so
                        ' "123" gives 123, each digit being its ASCII code minus 48.
                        While SerialNative.TransmitBuffer(3 + j) <> 0 And SerialNative.TransmitBuffer(3 + j) <> 32
                            SerialNative.binaryReceiveFile &= Chr(SerialNative.TransmitBuffer(3 + j))
                            j = j + 1
                        End While
                        SerialNative.CurrentFileName = SerialNative.binaryReceiveFile

                        j = j + 1

                        SerialNative.CurrentFileSize = 0

                        'file size
                        While SerialNative.TransmitBuffer(3 + j) <> 0 And SerialNative.TransmitBuffer(3 + j) <> 32 And SerialNative.TransmitBuffer(3 + j) <> 26 And j < SerialNative.XModemBlockSize
                            SerialNative.CurrentFileSize = 10 * SerialNative.CurrentFileSize + (SerialNative.TransmitBuffer(3 + j) - 48)
                            j = j + 1
                        End While

                        ' The name comes from the PC, so it is checked before it is joined to the
                        ' output folder.
                        If Not p_isNameInsideFolder(SerialNative.binaryReceiveFile) Then
                            RaiseEvent HasError("ERROR : Error on Open File " & SerialNative.binaryReceiveFile)
                            SerialNative.TransferInProgress = False
                            TrThread_Close()
                            Exit Sub
                        End If

                        tLocalName = SerialNative.WorkDir & "\" & SerialNative.binaryReceiveFile

                        SerialNative.FileHandle = CreateFile(tLocalName, &H40000000, 0, 0, 2, 128, 0)

                        If SerialNative.FileHandle = -1 Then
                            RaiseEvent HasError("ERROR : Error on Open File " & SerialNative.binaryReceiveFile)
                            SerialNative.TransferInProgress = False
                            TrThread_Close()
                            Exit Sub
                        End If

                        RaiseEvent StartFile(SerialNative.binaryReceiveFile)

                        If m_enumProtocol = enumProtocol.pYModem Then
                            SerialNative.ReceiveBuffer(0) = ACK
                            SerialNative.ReceiveBuffer(1) = 67 '0x43,Start CRC initial sequence packet
                            SerialNative.WriteChunks(0, 2)

                        ElseIf m_enumProtocol = enumProtocol.pYModemG Then
                            ' YModem-G streams without per-packet ACKs, so only 'G' is sent to
                            ' start the data.
                            SerialNative.ReceiveBuffer(0) = 71
                            SerialNative.WriteChunks(0, 1)

                        End If

                    ElseIf (cb_block_nr = SerialNative.TransmitBuffer(1) - 1 And cb_block_nr < 255) Or (SerialNative.TransmitBuffer(1) = 0 And cb_block_nr = 255) Then
                        'this block get is continues or there is a roll over
                        buffer_nonempty = True
                        block_length = SerialNative.XModemBlockSize

                        SerialNative.ReceiveBuffer(0) = ACK
                        ' No ACK in YModem-G, because the sender does not wait for one.
                        If m_enumProtocol <> enumProtocol.pYModemG Then
                            SerialNative.WriteChunks(0, 1)
                        End If

                    Else 'repeated or out of order block is ignored
                        buffer_nonempty = False
                        SerialNative.ReceiveBuffer(0) = ACK
                        If m_enumProtocol <> enumProtocol.pYModemG Then
                            SerialNative.WriteChunks(0, 1)
                        End If
                    End If

                Else 'checksum not ok
                    buffer_nonempty = False
                    SerialNative.ReceiveBuffer(0) = NAK
                    ' In YModem-G a bad packet is not NAKed, and its data is not marked for
                    ' writing.
                    If m_enumProtocol <> enumProtocol.pYModemG Then
                        SerialNative.WriteChunks(0, 1)
                    End If
                End If

            Else
                buffer_nonempty = False
                SerialNative.ReceiveBuffer(0) = NAK
                If m_enumProtocol <> enumProtocol.pYModemG Then
                    SerialNative.WriteChunks(0, 1)
                End If
            End If

            SerialNative.TimeoutTicks = 0
            m_bCountTimeout = True

            'waiting for the next data
            While True
                If SerialNative.StopRequested Then
                    TrThread_Close()
                    Exit Sub
                End If

                read_count = SerialNative.GetInputQueueLength()
                If read_count >= 1 Then
                    SerialNative.TimeoutTicks = 0
                    m_bCountTimeout = False
                    Exit While
                End If

                If m_bTimedOut Then
                    If SerialNative.TimeoutTicks / 50 >= 6 Then 'no incoming data
                        SerialNative.TransferInProgress = False
                        TrThread_Close()
                        Exit Sub
                    End If

                    m_bTimedOut = False
                    m_bCountTimeout = True
                End If
            End While
        End While

' Reached only through On Error, because every normal path leaves with Exit Sub.
CancelReceive:
        SerialNative.TransferInProgress = False
        TrThread_Close()

    End Sub

    'a received file name must be relative and must not step out of the output folder
    Private Shared Function p_isNameInsideFolder(ByVal name As String) As Boolean
        ' Rejects rooted names. Any path segment made only of two or more dots, like ".." or
        ' "...", is also rejected, so the file cannot leave the output folder.
        If Path.IsPathRooted(name) Then Return False
        For Each part As String In name.Split("\"c, "/"c)
            If part.Length >= 2 AndAlso part.TrimEnd("."c).Length = 0 Then Return False
        Next
        Return True
    End Function
End Class
