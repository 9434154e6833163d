Imports System.Threading

Partial Public Class WindowsCE

    Private isServer As Boolean
    Private LoopThread As Thread
    Private isWaiting As Boolean
    Private WaitForSync As Boolean


    ''' <summary>
    ''' Runs the whole send as a state machine. A jump to NextState re-enters the Select with the
    ''' new State, and any runtime error jumps to StopAll, which tears everything down.
    ''' </summary>
    Private Sub ConnectionLoop()
        On Error GoTo StopAll
        ' Only the server side drives the transfer; in any other mode the loop returns at once.
        If isServer = False Then Exit Sub
        If stopnow = True Then GoTo StopAll
        CurrentFileNumber = 0
        NumbersOfBlocks = 0
        ' Every transfer starts in state 83, and the first file index is 0.
        State = 83
        CheckBlockNumber = 0
        RaiseEvent DoInit()
NextState:
        If stopnow = True Then
            CloseAllAndStopAll()
            Exit Sub
        End If
        ' These counters and flags are reset on every state change, so a slow earlier state cannot
        ' count toward the timeout of the next.
        CheckTimeOut = 0
        StillConnected = 0
        WaitForSync = False
        isWaiting = True
        Select Case State
            Case 83
                Do
                    If stopnow = True Then
                        CloseAllAndStopAll()
                        Exit Sub
                    End If
                    ' Each retry of the opening handshake starts again from block number 0 with
                    ' both buffers emptied, so no stale bytes survive a failed attempt.
                    CheckBlockNumber = 0
                    SendReceive.ClearSendBuffer()
                    SendReceive.ClearReceiveBuffer()
                    ResetTimeOut()
                    SendReceive.SendCommand(83, CheckBlockNumber, 10)
                    Do
                        If stopnow = True Then
                            CloseAllAndStopAll()
                            Exit Sub
                        End If
                        SendReceive.DoReceive()
                        If stopnow = True Then GoTo StopAll
                        If LastCommand = 89 Then
                            CheckTimeOut = 0
                            StillConnected = 0
                            isWaiting = False
                            SendReceive.PrepareFileList()
                            SendReceive.PrepareTransfer()
                            ' Block numbers wrap at 64, so 63 is followed by 0. The receiver's
                            ' MyBlockNumber must match this counter for a reply of 89 to count as
                            ' an acknowledgement.
                            CheckBlockNumber = (CheckBlockNumber + 1) Mod 64
                            State = 70
                            If SendReceive.FileNameExists(CurrentFileNumber) = False Then
                                RaiseEvent HasError("Error ID:Could not find File ID in list: " & FileName(CurrentFileNumber))
                                GoTo StopAll
                            Else
                                RaiseEvent StartFile(FileName(CurrentFileNumber))
                            End If
                            GoTo NextState
                        End If
                        If LastCommand = 69 Or LastCommand = 78 Then
                            isWaiting = True
                            Exit Do
                        End If
                        If LastCommand = 66 Then GoTo StopAll
                        If WaitForSync = True Then
                            ' Gives up once CheckTimeOut reaches 300, because 300 / 50 = 6. Below
                            ' that, the command is resent.
                            If CheckTimeOut / 50 >= 6 Then GoTo StopAll
                            WaitForSync = False
                            isWaiting = True
                            Exit Do
                        End If
                        Sleep(100)
                    Loop
                Loop
            Case 70
                CheckTimeOut = 0
                StillConnected = 0
                WaitForSync = False
                isWaiting = True
                Do
                    If stopnow = True Then GoTo StopAll
                    ResetTimeOut()
                    SendReceive.SendCommand(70, CheckBlockNumber, FileHeaderLength)
                    Do
                        If stopnow = True Then GoTo StopAll
                        SendReceive.DoReceive()
                        If stopnow = True Then GoTo StopAll
                        If LastCommand = 89 Then
                            ' A reply of 89 carrying a different block number is taken as out of
                            ' date. The file name is checked and the same command is sent again
                            ' without advancing.
                            If CheckBlockNumber <> MyBlockNumber Then
                                If ValidateFileName() = False Then GoTo StopAll
                                isWaiting = True
                                Exit Do
                            End If
                            CheckTimeOut = 0
                            StillConnected = 0
                            isWaiting = False
                            ' A new file starts its block data from position 0 with no final block
                            ' seen.
                            LastBlock = 0
                            BlockCount = 0
                            FilePosition = 0
                            State = 68
                            CheckBlockNumber = (CheckBlockNumber + 1) Mod 64
                            RaiseEvent StartFile(FileName(CurrentFileNumber))
                            GoTo NextState
                        End If
                        If LastCommand = 69 Or LastCommand = 78 Then
                            If ValidateFileName() = False Then GoTo StopAll
                            CheckTimeOut = 0
                            StillConnected = 0
                            isWaiting = True
                            Exit Do
                        End If
                        If LastCommand = 66 Then GoTo StopAll
                        If WaitForSync = True Then
                            If CheckTimeOut / 50 >= 6 Then GoTo StopAll
                            WaitForSync = False
                            isWaiting = True
                            Exit Do
                        End If
                    Loop
                Loop
            Case 68
                CheckTimeOut = 0
                StillConnected = 0
                WaitForSync = False
                isWaiting = True
                Do
                    If stopnow = True Then GoTo StopAll
                    ' The next block is read before it is sent. Every path that resends in this
                    ' state first calls StepBackFileBlock, so the same block is read again rather
                    ' than the following one.
                    SendReceive.ReadFileBlock()
                    ResetTimeOut()
                    SendReceive.SendCommand(68, CheckBlockNumber, DataLength)
                    ' This total grows each time a block is sent, including resends of the same
                    ' block.
                    TotalBytesSent = TotalBytesSent + BlockBytes
                    RaiseEvent OneBlockDone()
                    Do
                        If stopnow = True Then GoTo StopAll
                        SendReceive.DoReceive()
                        If stopnow = True Then GoTo StopAll
                        If LastCommand = 89 Then
                            If CheckBlockNumber <> MyBlockNumber Then
                                If ValidateFileName() = False Then GoTo StopAll
                                CheckTimeOut = 0
                                StillConnected = 0
                                isWaiting = True
                                Exit Do
                            End If
                            CheckTimeOut = 0
                            isWaiting = False
                            CheckBlockNumber = (CheckBlockNumber + 1) Mod 64
                            ' LastBlock becomes nonzero only through ReadFileBlock. The file
                            ' handle is closed only after the final block has been acknowledged,
                            ' and then state 90 announces the end of the file.
                            If LastBlock <> 0 Then
                                State = 90
                                CloseHandle(FileHandle)
                                RaiseEvent FinishFile(FileName(CurrentFileNumber))
                            End If
                            GoTo NextState
                        End If
                        If LastCommand = 69 Or LastCommand = 78 Then
                            If ValidateFileName() = False Then GoTo StopAll
                            SendReceive.StepBackFileBlock()
                            CheckTimeOut = 0
                            StillConnected = 0
                            isWaiting = True
                        Else
                            If LastCommand = 66 Then GoTo StopAll
                            If WaitForSync = True Then
                                If CheckTimeOut / 50 >= 6 Then GoTo StopAll
                                SendReceive.StepBackFileBlock()
                                WaitForSync = False
                                isWaiting = True
                                Sleep(100)
                            End If
                        End If
                    Loop
                Loop
            Case 90
                CheckTimeOut = 0
                StillConnected = 0
                WaitForSync = False
                isWaiting = True
                Do
                    If stopnow = True Then
                        CloseAllAndStopAll()
                        Exit Sub
                    End If
                    ResetTimeOut()
                    SendReceive.SendCommand(90, CheckBlockNumber, 0)
                    Do
                        If stopnow = True Then
                            CloseAllAndStopAll()
                            Exit Sub
                        End If
                        SendReceive.DoReceive()
                        If stopnow = True Then GoTo StopAll
                        If LastCommand = 89 Then
                            If CheckBlockNumber <> MyBlockNumber Then
                                If ValidateFileName() = False Then GoTo StopAll
                                CheckTimeOut = 0
                                StillConnected = 0
                                isWaiting = True
                                Exit Do
                            End If
                            CheckTimeOut = 0
                            isWaiting = False
                            CheckBlockNumber = (CheckBlockNumber + 1) Mod 64
                            ' The next file is taken only after state 90 has been acknowledged.
                            ' CurrentFileNumber is valid only while it is below
                            ' NumbersOfFileNames.
                            CurrentFileNumber = CurrentFileNumber + 1
                            If CurrentFileNumber < NumbersOfFileNames Then
                                State = 70
                                CheckTimeOut = 0
                                FileBytesSent = 0
                                If SendReceive.FileNameExists(CurrentFileNumber) = False Then
                                    RaiseEvent HasError("Error ID:Could not find File ID in list: " & LastFileName & ", New =" & FileName(CurrentFileNumber))
                                    GoTo StopAll
                                Else
                                    RaiseEvent StartFile(FileName(CurrentFileNumber))
                                End If
                            Else
                                ' After the last file, 66 is sent once without waiting for a
                                ' reply. The thread then ends normally through FinishTransfer
                                ' instead of CloseAllAndStopAll.
                                SendReceive.SendCommand(66, CheckBlockNumber, 0)
                                isWaiting = False
                                keepRunning = False
                                LoopThread = Nothing
                                RaiseEvent FinishTransfer()
                                Exit Sub
                            End If
                            GoTo NextState
                        End If
                        If LastCommand = 69 Or LastCommand = 78 Then
                            If ValidateFileName() = False Then GoTo StopAll
                            CheckTimeOut = 0
                            StillConnected = 0
                            isWaiting = True
                            Exit Do
                        End If
                        ' A 66 from the partner at this point stops the transfer, just as it does
                        ' in the other states.
                        If LastCommand = 66 Then
                            CloseAllAndStopAll()
                            Exit Sub
                        End If
                        If WaitForSync = True Then
                            If CheckTimeOut / 50 >= 6 Then GoTo StopAll
                            WaitForSync = False
                            isWaiting = True
                            Exit Do
                        End If
                    Loop
                Loop
        End Select
        Exit Sub
StopAll:
        CloseAllAndStopAll()
    End Sub

End Class
