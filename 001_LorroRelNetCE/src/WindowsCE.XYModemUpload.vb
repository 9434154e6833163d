' Sends files over the serial port, either as one XModem file (checksum, CRC or 1K blocks) or as a
' YModem or YModem-G batch, in the single method XModemSend, which runs as labelled stages joined
' by GoTo. The protocol settings are chosen from m_enumProtocol at the start and may be changed by
' the receiver's first byte. They are shared with the other stages through SerialNative fields
' (block size, expected start byte, file list and index, packet number, buffers) and the class
' field CHECK_SIZE. Each file passes through WaitForStart, then OpenNextFile, then a header block
' for YModem only, then one SendBlock round per data block, then SendEOT; YModem returns to
' WaitForStart for each further file and ends at BatchEnd. Every wait polls the input queue and
' gives up through m_bTimedOut and SerialNative.TimeoutTicks. A stop request, a timeout, five CAN
' bytes or a runtime error ends in TrThread_Close instead of FinishTransfer.
Partial Public Class WindowsCE

    Private Sub XModemSend()
        '------------------------------------------------------------------------------- XModemSend

        Dim FileSizeHigh As Integer

        ' Every runtime error jumps to Err_Syst, which lies inside the If below. It clears
        ' TransferInProgress and then stops all transfers.
        On Error GoTo Err_Syst

        '------------------------------------------------------------------------------- Fehlbedingung?

        If SerialNative.StopRequested Then
Err_Syst:
            ' Reached when StopRequested is already set on entry, and from every GoTo Err_Syst in
            ' the stages below; the surrounding If only guards the entry path.
            SerialNative.TransferInProgress = False
            TrThread_Close()

            Exit Sub
        End If

        If m_enumProtocol = enumProtocol.pXModemChecksum Then
            '------------------------------------------------------------------------------- XModemChecksum
            SerialNative.XModemBlockSize = 128
            ' SingleByteToSend holds the byte expected from the receiver, not one that is sent:
            ' WaitForStart and the reply loops compare incoming bytes against it. NAK is the start
            ' byte for checksum XModem.
            SerialNative.SingleByteToSend = NAK
            ' CHECK_SIZE is the number of check bytes after the data: 1 for the checksum, 2
            ' for a CRC.
            CHECK_SIZE = 1
            ' XModem sends a single file. For YModem, FileCount is left as XferAddFile set it.
            SerialNative.FileCount = 1
        ElseIf m_enumProtocol = enumProtocol.pXModemCRC Then
            '------------------------------------------------------------------------------- XModemCRC
            SerialNative.XModemBlockSize = 128
            CHECK_SIZE = 2
            ' 67 is ASCII 'C', the receiver's request for blocks with a 16-bit CRC.
            SerialNative.SingleByteToSend = 67
            SerialNative.FileCount = 1
        ElseIf m_enumProtocol = enumProtocol.pXModem1K Then
            '------------------------------------------------------------------------------- XModem1K
            SerialNative.XModemBlockSize = 1024
            CHECK_SIZE = 2
            SerialNative.SingleByteToSend = 67 ' C
            SerialNative.FileCount = 1

        ElseIf m_enumProtocol = enumProtocol.pYModem Then
            '------------------------------------------------------------------------------- YModem
            SerialNative.XModemBlockSize = 1024
            CHECK_SIZE = 2
            SerialNative.SingleByteToSend = 67 ' C

        ElseIf m_enumProtocol = enumProtocol.pYModemG Then
            '------------------------------------------------------------------------------- YModemG
            SerialNative.XModemBlockSize = 1024
            CHECK_SIZE = 2
            ' With 'G' the receiver streams: further down, the wait for a reply after each data
            ' block is skipped for this protocol.
            SerialNative.SingleByteToSend = 71 ' G

        End If
        '-------------------------------------------------------------------------------


        RaiseEvent DoInit()

        SerialNative.StatusText = Messages.GetString(875)

        SerialNative.TimeoutTicks = 0
        SerialNative.StopRequested = False
        ' FileIndex points into FileList for both the batch-end test after WaitForStart and the
        ' file opened at OpenNextFile.
        SerialNative.FileIndex = 0
        ' YModem: the receiver asks for every header, the closing empty one too, with its start byte.
WaitForStart:
        ' Each wait below follows the same pattern: set m_bCountTimeout True while waiting, and
        ' clear it together with TimeoutTicks once the expected byte arrives.
        m_bCountTimeout = True


        Do

            If SerialNative.StopRequested Then
                TrThread_Close()
                Exit Sub
            End If

            Dim AnzChars As Integer
            AnzChars = SerialNative.GetInputQueueLength
            If AnzChars >= 1 Then
                SerialNative.FillRxBuffer(AnzChars)
                ' Only the last byte read is tested, so bytes in front of the start byte are
                ' ignored; three bytes ending in 'C' count as a start when 'C' is expected.
                If SerialNative.RxBuffer(AnzChars - 1) = SerialNative.SingleByteToSend Then
                    SerialNative.TimeoutTicks = 0
                    m_bTimedOut = False
                    m_bCountTimeout = False
                    Exit Do
                Else
                    ' The five-CAN test runs only when five or more bytes are waiting, and the
                    ' protocol fallback below only when fewer are waiting, so a lone 'C' can
                    ' switch protocols but a longer burst cannot.
                    If AnzChars >= 5 Then
                        ' CAN,CAN,CAN,CAN,CAN
                        If SerialNative.RxBuffer(AnzChars - 1) = CAN And SerialNative.RxBuffer(AnzChars - 2) = CAN And SerialNative.RxBuffer(AnzChars - 3) = CAN And SerialNative.RxBuffer(AnzChars - 4) = CAN And SerialNative.RxBuffer(AnzChars - 5) = CAN Then
                            ' Sendebreak
                            '------------------------------------------------------------------------------- Sequenz CAN
                            SerialNative.StopRequested = False
                            m_bCountTimeout = False
                            GoTo Err_Syst
                            '-------------------------------------------------------------------------------
                        End If
                    Else
                        '------------------------------------------------------------------------------- Protokollumschaltung
                        If SerialNative.RxBuffer(AnzChars - 1) = 67 And (m_enumProtocol = enumProtocol.pYModemG) Then
                            ' A receiver that answers a YModem-G offer with 'C' gets plain YModem,
                            ' with an ACK awaited after every block.
                            m_enumProtocol = enumProtocol.pYModem
                            ' 'C' is the start byte from now on, as in YModem.
                            SerialNative.SingleByteToSend = 67
                            SerialNative.TimeoutTicks = 0
                            m_bTimedOut = False
                            m_bCountTimeout = False
                            Exit Do
                        ElseIf SerialNative.RxBuffer(AnzChars - 1) = 67 And (m_enumProtocol = enumProtocol.pXModemChecksum) Then
                            ' A receiver that asks with 'C' for a checksum send gets 1K blocks
                            ' with CRC. SingleByteToSend stays NAK here, so NAK is still the only
                            ' resend request the reply loop knows.
                            m_enumProtocol = enumProtocol.pXModem1K
                            SerialNative.XModemBlockSize = 1024
                            CHECK_SIZE = 2
                            SerialNative.TimeoutTicks = 0
                            m_bTimedOut = False
                            m_bCountTimeout = False
                            Exit Do
                        End If
                        '-------------------------------------------------------------------------------

                    End If
                    '-------------------------------------------------------------------------------
                End If
            End If


            If m_bTimedOut = True Then
                ' TimeoutTicks is divided by 50, so the wait gives up once it reaches 300; at 299
                ' the quotient is 5.98, m_bTimedOut is cleared and waiting goes on.
                If SerialNative.TimeoutTicks / 50 >= 6 Then
                    GoTo Err_Syst
                Else
                    m_bTimedOut = False
                    m_bCountTimeout = True
                    Call Sleep(10)
                End If
            Else
                Call Sleep(10)
            End If


        Loop
        ' After the last YModem file, FileIndex equals FileCount, so this start byte asks for the
        ' closing header at BatchEnd. For XModem, FileCount is 1 and FileIndex is 0, so the test
        ' fails on the single pass.
        If SerialNative.FileIndex >= SerialNative.FileCount Then GoTo BatchEnd


OpenNextFile:

        If SerialNative.StopRequested Then

            TrThread_Close()
            Exit Sub

        End If

        ' Data blocks are numbered from 1; the YModem header below writes block number 0 straight
        ' into the buffer.
        SerialNative.PacketNumber = 1
        m_bResendBlock = False

        SerialNative.StopRequested = False


        Dim ei As Integer
        ' The initializer runs each time control passes this line, so AnzTotal restarts at 0 for
        ' every file opened, including files reached by GoTo OpenNextFile.
        Dim AnzTotal As Integer = 0 ' Anzahl Gesamte Bytes
        Dim Ausgabe_Datei As String

        Ausgabe_Datei = SerialNative.WorkDir & Messages.GetString(110) & SerialNative.FileList(SerialNative.FileIndex)
        ' CreateFile is called with GENERIC_READ (&H80000000), no sharing, OPEN_EXISTING (3) and
        ' FILE_ATTRIBUTE_NORMAL (128), so a missing file gives -1 instead of being created.
        SerialNative.FileHandle = CreateFile(Ausgabe_Datei, &H80000000, 0, 0, 3, 128, 0)

        ' A file that cannot be opened is reported and skipped. If it was the last one, a YModem
        ' batch ends with its closing header and XModem ends in an error.
        If SerialNative.FileHandle = -1 Then
            RaiseEvent HasError(Messages.GetString(924) & SerialNative.FileList(SerialNative.FileIndex))

            ' A skipped file goes straight back to OpenNextFile without waiting for another start
            ' byte.
            SerialNative.FileIndex += 1
            If SerialNative.FileIndex < SerialNative.FileCount Then

                Call CloseHandle(SerialNative.FileHandle)
                GoTo OpenNextFile
            End If
            If (m_enumProtocol = enumProtocol.pYModem Or m_enumProtocol = enumProtocol.pYModemG) Then GoTo BatchEnd
            GoTo Err_Syst
            '-------------------------------------------------------------------------------
        Else
            ' GetFileSize returns the low 32 bits and writes the high part into FileSizeHigh; only
            ' the returned low part is used below.
            SerialNative.FileSizeTotal = GetFileSize(SerialNative.FileHandle, FileSizeHigh)
            SerialNative.CurrentFileSize = SerialNative.FileSizeTotal
            SerialNative.CurrentFileName = SerialNative.FileList(SerialNative.FileIndex)
            SerialNative.BytesTransferred = 0
            RaiseEvent StartFile(SerialNative.FileList(SerialNative.FileIndex))
            '-------------------------------------------------------------------------------
            ' Senden
            '-------------------------------------------------------------------------------
            SerialNative.BlockTotal = SerialNative.FileSizeTotal \ SerialNative.XModemBlockSize
            If (SerialNative.FileSizeTotal Mod SerialNative.XModemBlockSize) <> 0 Then
                SerialNative.BlockTotal += 1
            End If

            ' SOH (1) marks a 128-byte block and STX (2) a 1024-byte block; the byte stays in
            ' Buffer(0) for every block of the file unless the short-block rule below changes it.
            If SerialNative.XModemBlockSize = 128 Then
                SerialNative.ReceiveBuffer(0) = 1 ' SOH
            Else
                SerialNative.ReceiveBuffer(0) = 2 ' STX
            End If

            If (m_enumProtocol = enumProtocol.pYModem Or m_enumProtocol = enumProtocol.pYModemG) Then

                ' The header goes out as block 0, with 255 as its complement.
                SerialNative.ReceiveBuffer(1) = 0
                SerialNative.ReceiveBuffer(2) = 255

                Dim FileName As String = SerialNative.FileList(SerialNative.FileIndex)
                ' The file name is copied from Buffer(3) onwards, one byte per character through
                ' Asc, and ends with a NUL.
                For ei = 1 To Len(FileName)
                    SerialNative.ReceiveBuffer(2 + ei) = Asc(Mid(FileName, ei, 1))
                Next
                SerialNative.ReceiveBuffer(3 + Len(FileName)) = 0

                ' The file size follows as decimal ASCII digits, also NUL-terminated.
                Dim FSize As String = CStr(SerialNative.FileSizeTotal)
                For ei = 1 To Len(FSize)
                    SerialNative.ReceiveBuffer(3 + Len(FileName) + ei) = Asc(Mid(FSize, ei, 1))
                Next
                SerialNative.ReceiveBuffer(3 + Len(FileName) + Len(FSize) + 1) = 0


                ' For the name "A.TXT" and size 3000, the name fills Buffer(3) to Buffer(7), the
                ' NUL Buffer(8), "3000" Buffer(9) to Buffer(12) and the NUL Buffer(13). The call
                ' then gets 14 and 1013, and 14 + 1013 - 1 = 1026 is the last of the 1024 data
                ' bytes from Buffer(3).
                TableBuilder.PadRange(3 + Len(FileName) + 2 + Len(FSize), 1024 - Len(FileName) - Len(FSize) - 2)

                ' The CRC covers the data area from Buffer(3) and is stored high byte first,
                ' directly after it.
                SerialNative.ComputeCrc16(3, SerialNative.XModemBlockSize, False)
                SerialNative.ReceiveBuffer(3 + SerialNative.XModemBlockSize) = SerialNative.CrcHighByte
                SerialNative.ReceiveBuffer(4 + SerialNative.XModemBlockSize) = SerialNative.CrcLowByte

                ' CHECK_SIZE is 2 for YModem, so a 1024-byte header goes out as 1024 + 4 + 1 =
                ' 1029 bytes.
                SerialNative.WriteChunks(0, SerialNative.XModemBlockSize + 4 + (CHECK_SIZE - 1))

                ' The receiver acknowledges the header and asks for the data with its start byte
                ' ('G' alone in YModem-G). Block 1 waits for that byte, so the header's ACK is not
                ' read as the reply to block 1.
                SerialNative.TimeoutTicks = 0
                m_bTimedOut = False
                m_bCountTimeout = True
                ' Uses the same 300-tick limit as WaitForStart but does not test for CAN.
                Do
                    If SerialNative.StopRequested Then
                        TrThread_Close()
                        Exit Sub
                    End If
                    Dim AnzChars As Integer
                    AnzChars = SerialNative.GetInputQueueLength
                    If AnzChars >= 1 Then
                        SerialNative.FillRxBuffer(AnzChars)
                        If SerialNative.RxBuffer(AnzChars - 1) = SerialNative.SingleByteToSend Then Exit Do
                    End If
                    If m_bTimedOut = True Then
                        If SerialNative.TimeoutTicks / 50 >= 6 Then GoTo Err_Syst
                        m_bTimedOut = False
                        m_bCountTimeout = True
                    End If
                    Call Sleep(10)
                Loop
                ' Cleared so that the reply wait for block 1 starts its count from zero.
                SerialNative.TimeoutTicks = 0
                m_bCountTimeout = False
                '-------------------------------------------------------------------------------
            ElseIf m_enumProtocol = enumProtocol.pYModemG Then
                SerialNative.ClearReceiveQueue()
            End If


            '-------------------------------------------------------------------------------
SendBlock:

            Do ' Block senden

                If SerialNative.StopRequested Then
                    TrThread_Close()
                    Exit Sub
                End If

                ' Once PacketNumber passes BlockTotal, the file handle is closed and control
                ' leaves both the loop and the enclosing If and reaches SendEOT.
                If SerialNative.PacketNumber > SerialNative.BlockTotal And Not SerialNative.StopRequested Then

                    Call CloseHandle(SerialNative.FileHandle)
                    Exit Do

                End If


                ' After a NAK, m_bResendBlock is True, so the buffer is kept and the same
                ' block is sent again; ReceiveBuffer must not change between a send and its retry.
                If Not m_bResendBlock Then
                    SerialNative.RetryCount = 0

                    ' The block number wraps at 256 and is followed by its complement; packet 300
                    ' gives 44 and 211.
                    SerialNative.ReceiveBuffer(1) = SerialNative.PacketNumber Mod 256
                    SerialNative.ReceiveBuffer(2) = 255 - SerialNative.ReceiveBuffer(1)
                    SerialNative.OldBytesTransferred = SerialNative.BytesTransferred
                    ' ReadBlocks returns the number of bytes actually read. AnzTotal grows only on
                    ' fresh reads, so a resent block is not counted twice.
                    Dim BlockBytes As Integer = SerialNative.ReadBlocks(3, SerialNative.XModemBlockSize, False)
                    AnzTotal += BlockBytes

                    ' A final read of 128 bytes or fewer goes out as a 128-byte SOH block rather
                    ' than a padded 1024-byte one. XModemBlockSize is not restored afterwards in
                    ' this method.
                    If SerialNative.XModemBlockSize = 1024 And BlockBytes <= 128 Then
                        SerialNative.XModemBlockSize = 128
                        SerialNative.ReceiveBuffer(0) = 1 ' SOH
                    End If

                    ' The last read of a 3000-byte file in 1024-byte blocks has 952 bytes, so
                    ' padding starts at Buffer(955) and covers 72 bytes, up to Buffer(1026).
                    If BlockBytes < SerialNative.XModemBlockSize Then
                        TableBuilder.PadRange(3 + BlockBytes, SerialNative.XModemBlockSize - BlockBytes)
                    End If

                    ' Only checksum XModem uses the one-byte sum; every other protocol has
                    ' CHECK_SIZE 2 and gets the CRC.
                    If m_enumProtocol = enumProtocol.pXModemChecksum Then

                        SerialNative.ReceiveBuffer(3 + SerialNative.XModemBlockSize) = TableBuilder.ComputeChecksum(3, SerialNative.XModemBlockSize, False)
                    Else

                        SerialNative.ComputeCrc16(3, SerialNative.XModemBlockSize, False)
                        SerialNative.ReceiveBuffer(3 + SerialNative.XModemBlockSize) = SerialNative.CrcHighByte
                        SerialNative.ReceiveBuffer(4 + SerialNative.XModemBlockSize) = SerialNative.CrcLowByte
                    End If

                End If


                ' Bytes left over from earlier exchanges are dropped, so the reply check below
                ' reads only what arrives after this block.
                SerialNative.ClearReceiveQueue()
                ' The frame runs from Buffer(0) to Buffer(3 + size) with a checksum, or to
                ' Buffer(4 + size) with a CRC. CHECK_SIZE - 1 adds the second CRC byte, e.g.
                ' 128 + 4 + 0 = 132 and 1024 + 4 + 1 = 1029.
                SerialNative.WriteChunks(0, SerialNative.XModemBlockSize + 4 + (CHECK_SIZE - 1))

                ' Progress counts the bytes handed to WriteChunks, before the receiver has
                ' acknowledged them.
                SerialNative.BytesTransferred = AnzTotal
                RaiseEvent OneBlockDone()
                '-------------------------------------------------------------------------------
                If SerialNative.StopRequested Then

                    TrThread_Close()


                    Exit Sub
                    '-------------------------------------------------------------------------------
                End If
                '-------------------------------------------------------------------------------
                If SerialNative.StopRequested Then

                    TrThread_Close()


                    Exit Sub
                    '-------------------------------------------------------------------------------
                End If
                '-------------------------------------------------------------------------------
                If m_enumProtocol <> enumProtocol.pYModemG Then
                    SerialNative.TimeoutTicks = 0
                    m_bTimedOut = False
                    m_bCountTimeout = True

                    Do

                        If SerialNative.StopRequested Then
                            TrThread_Close()
                            Exit Sub
                        End If

                        Dim AnzChars As Integer
                        AnzChars = SerialNative.GetInputQueueLength
                        If AnzChars >= 1 Then
                            SerialNative.FillRxBuffer(AnzChars)
                            ' Only the first byte read decides. GoTo SendBlock goes back to the
                            ' top of the send loop, where the end-of-file test and the next read
                            ' take place.
                            If SerialNative.RxBuffer(0) = ACK Then
                                m_bResendBlock = False
                                SerialNative.PacketNumber += 1
                                SerialNative.TimeoutTicks = 0
                                SerialNative.RetryCount = 0
                                m_bTimedOut = False
                                m_bCountTimeout = False
                                GoTo SendBlock
                            ElseIf SerialNative.RxBuffer(0) = NAK Or SerialNative.RxBuffer(0) = SerialNative.SingleByteToSend Then ' NAK
                                m_bResendBlock = True
                                ' If CheckErrors returns False the transfer ends through Err_Syst;
                                ' otherwise the unchanged buffer is sent again.
                                If Not CheckErrors() Then
                                    GoTo Err_Syst
                                End If
                                SerialNative.TimeoutTicks = 0
                                m_bCountTimeout = False
                                GoTo SendBlock
                            ElseIf SerialNative.RxBuffer(0) = CAN Then
                                ' After a CAN, five more bytes are read into RxBuffer, and the
                                ' transfer ends only if all five are CAN; otherwise the wait goes
                                ' on.
                                SerialNative.FillRxBuffer(5)
                                If SerialNative.RxBuffer(0) = CAN And SerialNative.RxBuffer(1) = CAN And SerialNative.RxBuffer(2) = CAN And SerialNative.RxBuffer(3) = CAN And SerialNative.RxBuffer(4) = CAN Then
                                    GoTo Err_Syst
                                    '------------------------------------------------------------------------------- Fehlbedingung
                                End If
                                '-------------------------------------------------------------------------------
                            End If

                        End If

                        If m_bTimedOut = True Then
                            ' The same 300-tick limit as the other waits; below it, m_bTimedOut is
                            ' cleared and the wait continues.
                            If SerialNative.TimeoutTicks / 50 >= 6 Then
                                GoTo Err_Syst
                            Else
                                m_bTimedOut = False
                                m_bCountTimeout = True
                            End If

                        Else


                        End If

                    Loop
                End If
                ' Reached only by YModem-G, because the other protocols always leave the reply
                ' wait by GoTo.
                SerialNative.PacketNumber += 1
                m_bResendBlock = False

            Loop
        End If

        '------------------------------------------------------------------------------- EOT
SendEOT:

        If SerialNative.StopRequested Then
            TrThread_Close()
            Exit Sub
        End If

        ' EOT is a single byte that marks the end of the file data.
        SerialNative.ReceiveBuffer(0) = EOT

        SerialNative.ClearReceiveQueue()
        SerialNative.WriteChunks(0, 1)
        Call Sleep(10)

        m_bTimedOut = False
        m_bCountTimeout = True

        Do

            If SerialNative.StopRequested Then
                TrThread_Close()
                Exit Sub
            End If

            Dim AnzChars As Integer
            AnzChars = SerialNative.GetInputQueueLength
            If AnzChars >= 1 Then
                ' Only the reply byte is taken; a start byte right behind the ACK stays for WaitForStart.
                SerialNative.FillRxBuffer(1)
                ' Any byte other than ACK makes the EOT go out again.
                If SerialNative.RxBuffer(0) = ACK Then
                    SerialNative.TimeoutTicks = 0
                    m_bTimedOut = False
                    m_bCountTimeout = False
                    Exit Do
                End If
                '------------------------------------------------------------------------------- Fehlbedingung
                m_bTimedOut = False
                m_bCountTimeout = False
                GoTo SendEOT
                '-------------------------------------------------------------------------------
            End If

            ' A timeout under the limit also resends EOT. TimeoutTicks is not reset on these
            ' resends, so the 300-tick limit covers all EOT attempts together.
            If m_bTimedOut = True Then
                If SerialNative.TimeoutTicks / 50 >= 6 Then
                    GoTo Err_Syst
                End If
                m_bTimedOut = False
                m_bCountTimeout = True
                Call Sleep(10)
                GoTo SendEOT
            End If
        Loop
        '-------------------------------------------------------------------------------
        If SerialNative.StopRequested Then

            TrThread_Close()

            Exit Sub
        End If
        Call CloseHandle(SerialNative.FileHandle)
        ' FinishFile is raised only after the receiver has acknowledged EOT.
        RaiseEvent FinishFile(SerialNative.FileList(SerialNative.FileIndex))
        '-------------------------------------------------------------------------------

        If SerialNative.StopRequested Then

            TrThread_Close()


            Exit Sub
        End If
        '-------------------------------------------------------------------------------
        SerialNative.FileIndex += 1
        ' The next header waits for the receiver's start byte, keeping the current protocol and
        ' block size.
        If (m_enumProtocol = enumProtocol.pYModem Or m_enumProtocol = enumProtocol.pYModemG) Then GoTo WaitForStart
        '-------------------------------------------------------------------------------
BatchEnd:
        If (m_enumProtocol = enumProtocol.pYModem Or m_enumProtocol = enumProtocol.pYModemG) Then
            ' A YModem batch ends here with SendEndOfBatch, whether the last file was sent or
            ' could not be opened.
            TableBuilder.SendEndOfBatch()

        End If

        m_bCountTimeout = False
        ' The only way to reach End Sub: TransferInProgress is cleared and the thread reference
        ' dropped before FinishTransfer is raised, while every other exit goes through
        ' TrThread_Close.
        SerialNative.TransferInProgress = False
        m_XferThread = Nothing

        RaiseEvent FinishTransfer()

    End Sub

End Class
