Partial Public Class WindowsCE

    Private Sub VBasic_Send()
        '------------------------------------------------------------------------------- VBasic_Send

        Dim FileSizeHigh As Integer

        ' Every runtime error jumps to Err_Syst, which lies inside the If below. It clears
        ' VBasic_Busy and then stops all transfers.
        On Error GoTo Err_Syst

        '------------------------------------------------------------------------------- Fehlbedingung?

        If VBasic_StopAll Then
Err_Syst:
            VBasic_Busy = False
            StoppAllTransfers()

            Exit Sub
        End If

        If VBasic_Protocol = enumProtocol.pXModemChecksum Then
            '------------------------------------------------------------------------------- XModemChecksum
            VBasic_YBlockSize = 128
            ' 21 (NAK) is the start character in checksum mode; 67 and 71 below are 'C' and 'G'.
            ConstC1C = 21
            ' RepeatHead_Cnt is the number of check bytes after the data: 1 for the checksum, 2
            ' for a CRC.
            RepeatHead_Cnt = 1
            ' XModem sends a single file. For YModem, VBasic_NrOfXFileNames is left as it is.
            VBasic_NrOfXFileNames = 1
        ElseIf VBasic_Protocol = enumProtocol.pXModemCRC Then
            '------------------------------------------------------------------------------- XModemCRC
            VBasic_YBlockSize = 128
            RepeatHead_Cnt = 2
            ConstC1C = 67
            VBasic_NrOfXFileNames = 1
        ElseIf VBasic_Protocol = enumProtocol.pXModem1K Then
            '------------------------------------------------------------------------------- XModem1K
            VBasic_YBlockSize = 1024
            RepeatHead_Cnt = 2
            ConstC1C = 67 ' C
            VBasic_NrOfXFileNames = 1

        ElseIf VBasic_Protocol = enumProtocol.pYModem Then
            '------------------------------------------------------------------------------- YModem
            VBasic_YBlockSize = 1024
            RepeatHead_Cnt = 2
            ConstC1C = 67 ' C

        ElseIf VBasic_Protocol = enumProtocol.pYModemG Then
            '------------------------------------------------------------------------------- YModemG
            VBasic_YBlockSize = 1024
            RepeatHead_Cnt = 2
            ConstC1C = 71 ' G

        End If
        '-------------------------------------------------------------------------------


        RaiseEvent DoInit()

        VBasic_TimeBase = Conv(875)

        VBasic_TimeOut_Cnt = 0
        VBasic_StopAll = False
        VBasic_MayTerminate = True


        Do

            If VBasic_StopAll Then
                StoppAllTransfers()
                Exit Sub
            End If

            Dim AnzChars As Integer
            AnzChars = VBasic_IsChar
            If AnzChars >= 1 Then
                VBasic_GetChars(AnzChars)
                ' Sending begins only when the last byte received is the start character.
                If VBasic_Receive(AnzChars - 1) = ConstC1C Then
                    VBasic_TimeOut_Cnt = 0
                    VBasic_XReadyToSend = False
                    VBasic_MayTerminate = False
                    VBasic_DoSend_FileNameNr = 0
                    Exit Do
                Else
                    ' Five CAN bytes at the end of the input abort the transfer.
                    If AnzChars >= 5 Then
                        ' CAN,CAN,CAN,CAN,CAN
                        If VBasic_Receive(AnzChars - 1) = 24 And VBasic_Receive(AnzChars - 2) = 24 And VBasic_Receive(AnzChars - 3) = 24 And VBasic_Receive(AnzChars - 4) = 24 And VBasic_Receive(AnzChars - 5) = 24 Then
                            ' Sendebreak
                            '------------------------------------------------------------------------------- Sequenz CAN
                            VBasic_StopAll = False
                            VBasic_MayTerminate = False
                            GoTo Err_Syst
                            '-------------------------------------------------------------------------------
                        End If
                    Else
                        '------------------------------------------------------------------------------- Protokollumschaltung
                        If VBasic_Receive(AnzChars - 1) = 67 And (VBasic_Protocol = enumProtocol.pYModemG) Then
                            VBasic_Protocol = enumProtocol.pYModem
                            Exit Do
                        ElseIf VBasic_Receive(AnzChars - 1) = 67 And (VBasic_Protocol = enumProtocol.pXModemChecksum) Then
                            VBasic_Protocol = enumProtocol.pXModem1K
                            VBasic_YBlockSize = 1024
                            RepeatHead_Cnt = 2
                            Exit Do
                        End If
                        '-------------------------------------------------------------------------------

                    End If
                    '-------------------------------------------------------------------------------
                End If
            End If


            If VBasic_XReadyToSend = True Then
                ' Gives up once the timeout counter reaches 300 (300 / 50 = 6).
                If VBasic_TimeOut_Cnt / 50 >= 6 Then
                    GoTo Err_Syst
                Else
                    VBasic_XReadyToSend = False
                    VBasic_MayTerminate = True
                    Call VBasic_wait(10)
                End If
            Else
                Call VBasic_wait(10)
            End If


        Loop


WechselNachYModemG:

        If VBasic_StopAll Then

            StoppAllTransfers()
            Exit Sub

        End If

        ' Data blocks are numbered from 1; block 0 is the YModem header.
        VBasic_XBlockNr = 1
        VBasic_CancelXSend = False

        VBasic_StopAll = False


        Dim ei As Integer
        Dim AnzTotal As Integer = 0 ' Anzahl Gesamte Bytes
        Dim Ausgabe_Datei As String

        Ausgabe_Datei = VBasic_UserPath & Conv(110) & VBasic_FileNameNr(VBasic_DoSend_FileNameNr)
        VBasic_SendHandle = VBasic_Open(Ausgabe_Datei, &H80000000, 0, 0, 3, 128, 0)

        ' A file that cannot be opened is reported and skipped. If it was the last one, control
        ' falls through to the EOT sequence.
        If VBasic_SendHandle = -1 Then
            RaiseEvent HasError(Conv(924) & VBasic_FileNameNr(VBasic_DoSend_FileNameNr))

            VBasic_DoSend_FileNameNr += 1
            If VBasic_DoSend_FileNameNr < VBasic_NrOfXFileNames Then

                Call VBasic_CloseFile(VBasic_SendHandle)
                GoTo WechselNachYModemG
            End If
            '-------------------------------------------------------------------------------
        Else
            VBasic_SendFileSize = VBasic_GetFileSize(VBasic_SendHandle, FileSizeHigh)
            VBasic_SendFileSizeMax = VBasic_SendFileSize
            VBasic_SendFileNamePrev = VBasic_FileNameNr(VBasic_DoSend_FileNameNr)
            VBasic_DoSend_FileNameNrGesamt = 0
            RaiseEvent StartFile(VBasic_FileNameNr(VBasic_DoSend_FileNameNr))
            '-------------------------------------------------------------------------------
            ' Senden
            '-------------------------------------------------------------------------------
            VBasic_Anz_Blocks = VBasic_SendFileSize \ VBasic_YBlockSize
            If (VBasic_SendFileSize Mod VBasic_YBlockSize) <> 0 Then
                VBasic_Anz_Blocks += 1
            End If

            If VBasic_YBlockSize = 128 Then
                VBasic_Buffer(0) = 1 ' SOH
            Else
                VBasic_Buffer(0) = 2 ' STX
            End If

            If (VBasic_Protocol = enumProtocol.pYModem Or VBasic_Protocol = enumProtocol.pYModemG) Then

                ' The YModem header is block 0 with complement 255.
                VBasic_Buffer(1) = 0
                VBasic_Buffer(2) = 255

                ' The header data is the file name, a NUL, the size in decimal and a NUL. For
                ' "A.TXT" of 1500 bytes that is Buffer(3..7), Buffer(8) = 0, Buffer(9..12) and
                ' Buffer(13) = 0.
                Dim FileName As String = VBasic_FileNameNr(VBasic_DoSend_FileNameNr)
                For ei = 1 To Len(FileName)
                    VBasic_Buffer(2 + ei) = Asc(Mid(FileName, ei, 1))
                Next
                VBasic_Buffer(3 + Len(FileName)) = 0

                Dim FSize As String = "" & CStr(VBasic_SendFileSize)
                For ei = 1 To Len(FSize)
                    VBasic_Buffer(3 + Len(FileName) + ei) = Asc(Mid(FSize, ei, 1))
                Next
                VBasic_Buffer(3 + Len(FileName) + Len(FSize) + 1) = 0


                ' In that example padding starts at Buffer(14) and runs for 1013 bytes to
                ' Buffer(1026), the end of the 1024-byte data area.
                VBasic_FillAt(3 + Len(FileName) + 2 + Len(FSize), 1024 - Len(FileName) - Len(FSize) - 2)

                VBasic_FillCRC(3, VBasic_YBlockSize, False)
                VBasic_Buffer(3 + VBasic_YBlockSize) = VBasic_CRC_Low
                VBasic_Buffer(4 + VBasic_YBlockSize) = VBasic_CRC_Hi

                ' The header is sent without waiting for an acknowledgement; the first data block
                ' follows directly.
                VBasic_SendChars(0, VBasic_YBlockSize + 4 + (RepeatHead_Cnt - 1))
                '-------------------------------------------------------------------------------
            ElseIf VBasic_Protocol = enumProtocol.pYModemG Then
                VBasic_FlushInput()
            End If


            '-------------------------------------------------------------------------------
Err_Repeat:

            Do ' Block senden

                If VBasic_StopAll Then
                    StoppAllTransfers()
                    Exit Sub
                End If

                If VBasic_XBlockNr > VBasic_Anz_Blocks And Not VBasic_StopAll Then

                    Call VBasic_CloseFile(VBasic_SendHandle)
                    Exit Do

                End If


                ' After a NAK, VBasic_CancelXSend is True, so the buffer is kept and the same
                ' block is sent again; VBasic_Buffer must not change between a send and its retry.
                If Not VBasic_CancelXSend Then
                    VBasic_RepeatCnt = 0

                    ' The block number wraps at 256, e.g. block 300 is sent as 44 with complement
                    ' 211.
                    VBasic_Buffer(1) = VBasic_XBlockNr Mod 256
                    VBasic_Buffer(2) = 255 - VBasic_Buffer(1)
                    ' Holds the bytes sent before this block.
                    VBasic_XBlockNrLow = VBasic_DoSend_FileNameNrGesamt
                    Dim a2 As Integer = VBasic_ReadBlock(3, VBasic_YBlockSize, False)
                    AnzTotal += a2

                    ' A final read of 128 bytes or fewer goes out as a 128-byte SOH block rather
                    ' than a padded 1024-byte one. VBasic_YBlockSize is not restored afterwards in
                    ' this method.
                    If VBasic_YBlockSize = 1024 And a2 <= 128 Then
                        VBasic_YBlockSize = 128
                        VBasic_Buffer(0) = 1 ' SOH
                    End If

                    If a2 < VBasic_YBlockSize Then
                        VBasic_FillAt(3 + a2, VBasic_YBlockSize - a2)
                    End If

                    If VBasic_Protocol = enumProtocol.pXModemChecksum Then

                        VBasic_Buffer(3 + VBasic_YBlockSize) = VBasic_FillChecksum(3, VBasic_YBlockSize, False)
                    Else

                        VBasic_FillCRC(3, VBasic_YBlockSize, False)
                        VBasic_Buffer(3 + VBasic_YBlockSize) = VBasic_CRC_Low
                        VBasic_Buffer(4 + VBasic_YBlockSize) = VBasic_CRC_Hi
                    End If

                End If


                ' Discards stale input so an old byte is not read as the reply to this block.
                VBasic_FlushInput()
                ' The frame runs from Buffer(0) to Buffer(3 + size) with a checksum, or to
                ' Buffer(4 + size) with a CRC. RepeatHead_Cnt - 1 adds the second CRC byte, e.g.
                ' 128 + 4 + 0 = 132 and 1024 + 4 + 1 = 1029.
                VBasic_SendChars(0, VBasic_YBlockSize + 4 + (RepeatHead_Cnt - 1))

                ' Progress counts the bytes read so far, before the receiver has acknowledged the
                ' block.
                VBasic_DoSend_FileNameNrGesamt = AnzTotal
                RaiseEvent OneBlockDone()
                '-------------------------------------------------------------------------------
                If VBasic_StopAll Then

                    StoppAllTransfers()


                    Exit Sub
                    '-------------------------------------------------------------------------------
                End If
                '-------------------------------------------------------------------------------
                If VBasic_StopAll Then

                    StoppAllTransfers()


                    Exit Sub
                    '-------------------------------------------------------------------------------
                End If
                '-------------------------------------------------------------------------------
                If VBasic_Protocol <> enumProtocol.pYModemG Then
                    VBasic_TimeOut_Cnt = 0
                    VBasic_XReadyToSend = False
                    VBasic_MayTerminate = True

                    Do

                        If VBasic_StopAll Then
                            StoppAllTransfers()
                            Exit Sub
                        End If

                        Dim AnzChars As Integer
                        AnzChars = VBasic_IsChar
                        If AnzChars >= 1 Then
                            VBasic_GetChars(AnzChars)
                            ' Only the first byte of what arrived is examined.
                            If VBasic_Receive(0) = 6 Then ' ACK
                                VBasic_CancelXSend = False
                                VBasic_XBlockNr += 1
                                VBasic_TimeOut_Cnt = 0
                                VBasic_RepeatCnt = 0
                                VBasic_XReadyToSend = False
                                VBasic_MayTerminate = False
                                GoTo Err_Repeat
                            ElseIf VBasic_Receive(0) = 21 Or VBasic_Receive(0) = ConstC1C Then ' NAK
                                VBasic_CancelXSend = True
                                If Not VBasic_XCheckNAK() Then
                                    GoTo Err_Syst
                                End If
                                VBasic_TimeOut_Cnt = 0
                                VBasic_MayTerminate = False
                                GoTo Err_Repeat
                            ElseIf VBasic_Receive(0) = 24 Then ' CAN
                                ' One CAN is not enough: the five bytes read next must all be CAN
                                ' to abort.
                                VBasic_GetChars(5)
                                If VBasic_Receive(0) = 24 And VBasic_Receive(1) = 24 And VBasic_Receive(2) = 24 And VBasic_Receive(3) = 24 And VBasic_Receive(4) = 24 Then
                                    GoTo Err_Syst
                                    '------------------------------------------------------------------------------- Fehlbedingung
                                End If
                                '-------------------------------------------------------------------------------
                            End If

                        End If

                        If VBasic_XReadyToSend = True Then
                            If VBasic_TimeOut_Cnt / 50 >= 6 Then
                                GoTo Err_Syst
                            Else
                                VBasic_XReadyToSend = False
                                VBasic_MayTerminate = True
                            End If

                        Else


                        End If

                    Loop
                End If
                ' Only YModem-G reaches this line. The acknowledgement loop above is left only by
                ' GoTo or Exit Sub, so for other protocols the block number advances in the ACK
                ' branch instead.
                VBasic_XBlockNr += 1
                VBasic_CancelXSend = False

            Loop
        End If

        '------------------------------------------------------------------------------- EOT
Err_SendEOT:

        If VBasic_StopAll Then
            StoppAllTransfers()
            Exit Sub
        End If

        VBasic_Buffer(0) = 4 ' EOT

        VBasic_FlushInput()
        VBasic_SendChars(0, 1)
        Call VBasic_wait(10)

        VBasic_XReadyToSend = False
        VBasic_MayTerminate = True

        Do

            If VBasic_StopAll Then
                StoppAllTransfers()
                Exit Sub
            End If

            Dim AnzChars As Integer
            AnzChars = VBasic_IsChar
            If AnzChars >= 1 Then
                VBasic_GetChars(AnzChars)
                If VBasic_Receive(0) = 6 Then ' ACK
                    VBasic_TimeOut_Cnt = 0
                    VBasic_XReadyToSend = False
                    VBasic_MayTerminate = False
                    Exit Do
                End If
                '------------------------------------------------------------------------------- Fehlbedingung
                VBasic_XReadyToSend = False
                VBasic_MayTerminate = False
                ' Any reply other than ACK sends EOT again.
                GoTo Err_SendEOT
                '-------------------------------------------------------------------------------
            End If

            ' On timeout EOT is sent again, until the counter reaches 300.
            If VBasic_XReadyToSend = True Then
                If VBasic_TimeOut_Cnt / 50 >= 6 Then
                    GoTo Err_Syst
                End If
                VBasic_XReadyToSend = False
                VBasic_MayTerminate = True
                Call VBasic_wait(10)
                GoTo Err_SendEOT
            End If
        Loop
        '-------------------------------------------------------------------------------
        If VBasic_StopAll Then

            StoppAllTransfers()

            Exit Sub
        End If
        Call VBasic_CloseFile(VBasic_SendHandle)
        RaiseEvent FinishFile(VBasic_FileNameNr(VBasic_DoSend_FileNameNr))
        '-------------------------------------------------------------------------------

        If VBasic_StopAll Then

            StoppAllTransfers()


            Exit Sub
        End If
        '-------------------------------------------------------------------------------
        VBasic_DoSend_FileNameNr += 1
        ' The next file starts at once at WechselNachYModemG, keeping the current protocol and
        ' block size.
        If VBasic_DoSend_FileNameNr < VBasic_NrOfXFileNames Then
            GoTo WechselNachYModemG
            '-------------------------------------------------------------------------------
        End If
        '-------------------------------------------------------------------------------
        If (VBasic_Protocol = enumProtocol.pYModem Or VBasic_Protocol = enumProtocol.pYModemG) Then
            VBasic_SendYModemG_End()

        End If

        VBasic_MayTerminate = False
        VBasic_Busy = False
        VBasic_SendThread = Nothing

        RaiseEvent FinishTransfer()

    End Sub

End Class
