Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Diagnostics.Debug


Imports System.IO.Ports

Partial Public Class WindowsCE

    Private Sub p_receive_xmodem()
        Dim retry_nr As Integer
        Dim i, j As Integer
        Dim checksumOk As Boolean
        Dim reception_finished As Boolean
        Dim bytes_received As Integer
        Dim tLocalName As String

        ' Any runtime error jumps to CancelReceive, so the port and the state are always released.
        On Error GoTo CancelReceive

        If Common.UserCancel Then
            Common.IsReceiving = False
            p_cancelReceiveingXMODEM()
            Exit Sub
        End If

        If pProtocol = enumProtocol.pXModemChecksum Then
            Common.PACKET_SIZE = 128
            BLOCK_SIZE = 1
            Common.BUFFER_SIZE = 21
            PREPACKET_SIZE = 1
            POSTPACKET_SIZE = 1
            Common.TransferSize = 0
        ElseIf pProtocol = enumProtocol.pXModemCRC Then
            Common.PACKET_SIZE = 128
            BLOCK_SIZE = 2
            Common.BUFFER_SIZE = 67
            PREPACKET_SIZE = 1
            POSTPACKET_SIZE = 1
            Common.TransferSize = 0
        ElseIf pProtocol = enumProtocol.pXModem1K Then
            Common.PACKET_SIZE = 1024
            BLOCK_SIZE = 2
            Common.BUFFER_SIZE = 67
            PREPACKET_SIZE = 1
            POSTPACKET_SIZE = 2
            Common.TransferSize = 0
        ElseIf pProtocol = enumProtocol.pYModem Then
            ' TransferSize is not cleared for YModem because each header sets it.
            Common.PACKET_SIZE = 1024
            BLOCK_SIZE = 2
            Common.BUFFER_SIZE = 67
            PREPACKET_SIZE = 1
            POSTPACKET_SIZE = 2
        ElseIf pProtocol = enumProtocol.pYModemG Then
            Common.PACKET_SIZE = 1024
            BLOCK_SIZE = 2
            Common.BUFFER_SIZE = 71
            PREPACKET_SIZE = 1
            POSTPACKET_SIZE = 2
        End If

        Common.TransferStatus = ""
        RaiseEvent DoInit()

        Common.WaitingForAckFromPc = 0
        errorState = False ' added for support for restart transfer
        firstByteReceived = True ' added for support for restart transfer

        'Sending init sequence for xmodem protocol
Xmodem_init:
        If Common.UserCancel Then
            p_cancelReceiveingXMODEM()
            Exit Sub
        End If

        Common.p_alloc_bu()

        ' BUFFER_SIZE doubles as the start character sent to the PC: NAK (21) asks for checksum
        ' mode, 'C' (67) for CRC and 'G' (71) for YModem-G.
        Common.tx_data(0) = Common.BUFFER_SIZE

        Common.p_send(0, 1) 'sending initial sequence protocol character
        '=====================================================================

        p_sleep(10) 'waiting for 10 milisecond 

        'waiting for incoming data
        While True

            If Common.UserCancel Then
                p_cancelReceiveingXMODEM()
                Exit Sub
            End If

            readed = Common.p_available() 'available from serial port buffer
            'read the data when coming
            If readed >= 1 Then 'incoming data expected
                Common.WaitingForAckFromPc = 0
                errorState = False
                firstByteReceived = False

                Exit While 'must exit to read the data
            End If

            'if 3 seconds nothing is happened, stop the reception, otherwise resend the init sequence
            If errorState Then

                ' "/" is floating division, so this gives up once WaitingForAckFromPc reaches 300.
                ' Otherwise the start character is sent again.
                If Common.WaitingForAckFromPc / 50 >= 6 Then 'no incoming data
                    Common.IsReceiving = False
                    p_cancelReceiveingXMODEM()
                    Exit Sub
                End If

                errorState = False
                firstByteReceived = True
                p_sleep(10)
                GoTo Xmodem_init
            End If

            p_sleep(10) 'try to avoid event queue pending

        End While


        If Common.UserCancel Then
            p_cancelReceiveingXMODEM()
            Exit Sub
        End If

        'xmodem has no header block, the file is opened with the given name
        If pProtocol <> enumProtocol.pYModem And pProtocol <> enumProtocol.pYModemG Then
            tLocalName = Common.TransferFolderOutput & "\" & Common.TransferFileName

            ' GENERIC_WRITE, no sharing, CREATE_ALWAYS and a normal attribute, so an existing file
            ' of the same name is overwritten.
            Common.TransferHandleFile = CreateFile(tLocalName, &H40000000, 0, 0, 2, 128, 0)

            If Common.TransferHandleFile = -1 Then
                RaiseEvent HasError("ERROR : Error on Open File " & Common.TransferFileName)
                Common.IsReceiving = False
                p_cancelReceiveingXMODEM()
                Exit Sub
            End If

            Common.CurrentFileName = Common.TransferFileName
            Common.monitor_Rx_nByteReceived = 0
            Common.TransferSize = 0

            RaiseEvent StartFile(Common.TransferFileName)
        End If

        TotalByteReceived = 0
        buffer_nonempty = False
        cb_block_nr = 0
        Common.monitor_Rx_nBlockReceived = 0 'monitoring stat

        While True
            If Common.UserCancel Then
                p_cancelReceiveingXMODEM()
                Exit Sub
            End If

            ' readed holds the count found by the previous wait loop.
            Common.p_pop(readed) 'move incoming data to buffer

            '======================================================================

            If Common.rx_buffer(0) = CAN Then 'first byte is CAN
                ' A single CAN is not enough. Five more bytes are taken, and only five CAN bytes
                ' in a row stop the reception.
                Common.p_pop(5) 'get 5 bytes

                'sender must send five consecutive CAN characters to abort transmission
                If Common.rx_buffer(0) = CAN And Common.rx_buffer(1) = CAN And Common.rx_buffer(2) = CAN And Common.rx_buffer(3) = CAN And Common.rx_buffer(4) = CAN Then
                    Common.IsReceiving = False
                    p_cancelReceiveingXMODEM()
                    Exit Sub 'file receiving stop
                End If

            ElseIf Common.rx_buffer(0) = EOT Then 'end of file
                ' Length of the final block without its padding, derived from the full block size.
                bytes_received = CInt(Utility.p_dataLength(block_skip))

                Common.monitor_Rx_previous_nByteReceived = Common.monitor_Rx_nByteReceived 'monitoring stat
                Common.p_Send_Notify(3, bytes_received) 'last block without padding
                TotalByteReceived = TotalByteReceived + bytes_received
                Common.monitor_Rx_nBlockReceived = Common.monitor_Rx_nBlockReceived + 1 'monitoring stat
                Common.monitor_Rx_nByteReceived = TotalByteReceived 'monitoring stat

                CloseHandle(Common.TransferHandleFile)

                RaiseEvent OneBlockDone()

                RaiseEvent FinishFile(Common.TransferFileName)

                'xmodem protocol: only one file
                If pProtocol <> enumProtocol.pYModem And pProtocol <> enumProtocol.pYModemG Then

                    Common.tx_data(0) = ACK
                    Common.p_send(0, 1)

                    firstByteReceived = False
                    Common.IsReceiving = False

                    ' Released before FinishTransfer is raised.
                    DataBufferWrite = Nothing 'RELEASE FIRST
                    RaiseEvent FinishTransfer()

                    Exit Sub
                End If

                'ymodem protocol: wait for the next file header
                If pProtocol = enumProtocol.pYModem Then
                    Common.tx_data(0) = ACK
                    Common.tx_data(1) = 67
                    Common.p_send(0, 2) 'Ack+C

                ElseIf pProtocol = enumProtocol.pYModemG Then
                    Common.tx_data(0) = ACK
                    Common.tx_data(1) = 71
                    Common.p_send(0, 2) 'Ack+G

                End If

                ' Resetting TotalByteReceived to zero makes the next block 0 be read as the next
                ' file's header.
                TotalByteReceived = 0
                buffer_nonempty = False
                cb_block_nr = 0
                Common.monitor_Rx_nBlockReceived = 0 'monitoring stat

            ElseIf Common.rx_buffer(0) = PREPACKET_SIZE Or Common.rx_buffer(0) = POSTPACKET_SIZE Then ' = SOH or STX

                ' SOH (1) means a 128-byte packet and STX (2) a 1024-byte one. In checksum and CRC
                ' XModem, PREPACKET_SIZE and POSTPACKET_SIZE are both 1, so only SOH is accepted
                ' there.
                If Common.rx_buffer(0) = 1 Then
                    Common.PACKET_SIZE = 128
                Else
                    Common.PACKET_SIZE = 1024
                End If

                ' Data is written one packet late. A block's bytes go to the file only when the
                ' next SOH/STX arrives, or at EOT, where the last block is trimmed by
                ' p_dataLength. rx_data(1) still holds the previous block's number here because
                ' rx_data is refilled only below.
                If buffer_nonempty Then ' previous block is ready
                    cb_block_nr = Common.rx_data(1)
                    TotalByteReceived = TotalByteReceived + block_skip
                    Common.monitor_Rx_nBlockReceived = Common.monitor_Rx_nBlockReceived + 1 'monitoring stat
                    Common.monitor_Rx_nByteReceived = TotalByteReceived 'monitoring stat

                    RaiseEvent OneBlockDone()

                    Common.p_Send_Notify(3, block_skip) 'streaming data to file

                    buffer_nonempty = False 'no outstanding 
                End If

                ' i is the write offset into rx_data across all reads of this packet.
                i = 0

                'reset count
                Common.WaitingForAckFromPc = 0
                firstByteReceived = True
                While True
                    If Common.UserCancel Then
                        p_cancelReceiveingXMODEM()
                        Exit Sub
                    End If

                    'from buffer to rx_data
                    'rx_data are data in  PACKET SIZE + CHECKSUM
                    'checksum can by cyclic or simple
                    For j = 0 To readed - 1
                        Common.rx_data(i) = Common.rx_buffer(j)
                        i += 1
                    Next

                    ' A whole packet is the start byte, block number and its complement (3 bytes),
                    ' the data, then 1 checksum byte or 2 CRC bytes. For example 128 + 4 + 1 - 1 =
                    ' 132 bytes for checksum mode, and 1024 + 4 + 2 - 1 = 1029 for a 1K CRC
                    ' packet. The check bytes therefore start at index 3 + PACKET_SIZE.
                    If i = (Common.PACKET_SIZE + 4 + BLOCK_SIZE - 1) Then 'whole packet received
                        Common.WaitingForAckFromPc = 0
                        firstByteReceived = False
                        Exit While
                    End If

                    ' Once retry_nr equals exactly 6, a packet one byte short of a full one is
                    ' taken as complete.
                    If i = (Common.PACKET_SIZE + 4 + BLOCK_SIZE - 2) And retry_nr = 6 Then
                        Common.WaitingForAckFromPc = 0
                        firstByteReceived = False
                        Exit While
                    End If

                    readed = Common.p_available()
                    If readed >= 1 Then
                        ' Reads no more than the bytes still missing from this packet, so bytes of
                        ' the next packet stay in the port buffer.
                        If readed > (Common.PACKET_SIZE + 4 + BLOCK_SIZE - 1 - i) Then
                            readed = Common.PACKET_SIZE + 4 + BLOCK_SIZE - 1 - i
                        End If

                        Common.p_pop(readed)
                    Else
                        retry_nr = retry_nr + 1

                        If errorState Then
                            If Common.WaitingForAckFromPc / 50 >= 6 Then 'no incoming data
                                Common.IsReceiving = False
                                p_cancelReceiveingXMODEM()
                                Exit Sub
                            End If

                            errorState = False
                            firstByteReceived = True
                        End If
                    End If

                End While

                If Common.UserCancel Then
                    p_cancelReceiveingXMODEM()
                    Exit Sub
                End If

                If pProtocol = enumProtocol.pXModemChecksum Then

                    ' Checksum mode has a single check byte right after the data.
                    If Common.rx_data(3 + Common.PACKET_SIZE) = Utility.p_calcChecksum(3, Common.PACKET_SIZE, True) Then
                        checksumOk = True
                    Else
                        checksumOk = False
                    End If

                Else 'if ymodem or xmodem CRC 16
                    'check if the CRC of the whole packet is ok
                    Common.p_CalcCRC(3, Common.PACKET_SIZE, True)

                    ' The two check bytes must match CRCY and then CRCX, in that order.
                    If Common.rx_data(3 + Common.PACKET_SIZE) = Common.CRCY And Common.rx_data(4 + Common.PACKET_SIZE) = Common.CRCX Then
                        checksumOk = True
                    Else
                        checksumOk = False
                    End If
                End If

                If checksumOk Then
                    ' Block 0 before any data bytes is a YModem header. An all-zero name field
                    ' means the batch has ended.
                    If Common.rx_data(1) = 0 And TotalByteReceived = 0 Then 'ymodem header block

                        buffer_nonempty = False

                        reception_finished = True 'suspect yes

                        For j = 0 To Common.PACKET_SIZE
                            If Common.rx_data(3 + j) <> 0 Then
                                reception_finished = False 'soon gonna be name file
                            End If
                        Next

                        ' The empty header is acknowledged so the sender can finish its batch.
                        If reception_finished Then 'empty header: all files received
                            Common.tx_data(0) = ACK
                            Common.p_send(0, 1)
                            firstByteReceived = False
                            Common.IsReceiving = False
                            DataBufferWrite = Nothing 'release

                            RaiseEvent FinishTransfer()
                            Exit Sub ' file transfer done
                        End If

                        Common.TransferFileName = ""

                        'filename
                        j = 0
                        ' The file name ends at a NUL or a space. The decimal size follows it, so
                        ' "123" gives 123, each digit being its ASCII code minus 48.
                        While Common.rx_data(3 + j) <> 0 And Common.rx_data(3 + j) <> 32
                            Common.TransferFileName &= Chr(Common.rx_data(3 + j))
                            j = j + 1
                        End While
                        Common.CurrentFileName = Common.TransferFileName

                        j = j + 1

                        Common.TransferSize = 0

                        'file size
                        While Common.rx_data(3 + j) <> 0 And Common.rx_data(3 + j) <> 32 And Common.rx_data(3 + j) <> 26 And j < Common.PACKET_SIZE
                            Common.TransferSize = 10 * Common.TransferSize + (Common.rx_data(3 + j) - 48)
                            j = j + 1
                        End While

                        ' The name comes from the PC, so it is checked before it is joined to the
                        ' output folder.
                        If Not p_isNameInsideFolder(Common.TransferFileName) Then
                            RaiseEvent HasError("ERROR : Error on Open File " & Common.TransferFileName)
                            Common.IsReceiving = False
                            p_cancelReceiveingXMODEM()
                            Exit Sub
                        End If

                        tLocalName = Common.TransferFolderOutput & "\" & Common.TransferFileName

                        Common.TransferHandleFile = CreateFile(tLocalName, &H40000000, 0, 0, 2, 128, 0)

                        If Common.TransferHandleFile = -1 Then
                            RaiseEvent HasError("ERROR : Error on Open File " & Common.TransferFileName)
                            Common.IsReceiving = False
                            p_cancelReceiveingXMODEM()
                            Exit Sub
                        End If

                        RaiseEvent StartFile(Common.TransferFileName)

                        If pProtocol = enumProtocol.pYModem Then
                            Common.tx_data(0) = ACK
                            Common.tx_data(1) = 67 '0x43,Start CRC initial sequence packet
                            Common.p_send(0, 2)

                        ElseIf pProtocol = enumProtocol.pYModemG Then
                            ' YModem-G streams without per-packet ACKs, so only 'G' is sent to
                            ' start the data.
                            Common.tx_data(0) = 71
                            Common.p_send(0, 1)

                        End If

                    ElseIf (cb_block_nr = Common.rx_data(1) - 1 And cb_block_nr < 255) Or (Common.rx_data(1) = 0 And cb_block_nr = 255) Then
                        'this block get is continues or there is a roll over
                        buffer_nonempty = True
                        block_skip = Common.PACKET_SIZE

                        Common.tx_data(0) = ACK
                        ' No ACK in YModem-G, because the sender does not wait for one.
                        If pProtocol <> enumProtocol.pYModemG Then
                            Common.p_send(0, 1)
                        End If

                    Else 'repeated or out of order block is ignored
                        buffer_nonempty = False
                        Common.tx_data(0) = ACK
                        If pProtocol <> enumProtocol.pYModemG Then
                            Common.p_send(0, 1)
                        End If
                    End If

                Else 'checksum not ok
                    buffer_nonempty = False
                    Common.tx_data(0) = NAK
                    ' In YModem-G a bad packet is not NAKed, and its data is not marked for
                    ' writing.
                    If pProtocol <> enumProtocol.pYModemG Then
                        Common.p_send(0, 1)
                    End If
                End If

            Else
                buffer_nonempty = False
                Common.tx_data(0) = NAK
                Common.p_send(0, 1)
                If pProtocol <> enumProtocol.pYModemG Then
                    Common.p_send(0, 1)
                End If
            End If

            Common.WaitingForAckFromPc = 0
            firstByteReceived = True

            'waiting for the next data
            While True
                If Common.UserCancel Then
                    p_cancelReceiveingXMODEM()
                    Exit Sub
                End If

                readed = Common.p_available()
                If readed >= 1 Then
                    Common.WaitingForAckFromPc = 0
                    firstByteReceived = False
                    Exit While
                End If

                If errorState Then
                    If Common.WaitingForAckFromPc / 50 >= 6 Then 'no incoming data
                        Common.IsReceiving = False
                        p_cancelReceiveingXMODEM()
                        Exit Sub
                    End If

                    errorState = False
                    firstByteReceived = True
                End If
            End While
        End While

' Reached only through On Error, because every normal path leaves with Exit Sub.
CancelReceive:
        Common.IsReceiving = False
        p_cancelReceiveingXMODEM()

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
