' Drives the sending side of a block-based file upload over a serial link as a state machine held
' in SerialNative.State, moving from 83 to 70 to 68 to 90 and back to 70 for each further file.
' SerialNative holds the shared transfer state (sequence counter, file list and index, timeout and
' retry counters, last received packet), while SerialTransfer builds, sends and reads packets.
' Each state sends one packet and then polls ReceivePacket until a reply of 89 carries the
' expected sequence number, which advances the state through NextState. Stop requests, replies of
' 66, exhausted timeouts, failed CheckErrors and file-open failures all end in TrThread_Close,
' while a completed upload ends through FinishTransfer.
Imports System.Threading

Partial Public Class WindowsCE



    Private Sub KermitSend()
        ' Any runtime error inside the transfer jumps to StopAll, so the thread is always closed
        ' through TrThread_Close instead of leaving with an unhandled exception.
        On Error GoTo StopAll
        ' Runs only while the port is wanted open (PortOpen); otherwise the loop returns at once.
        If m_PortOpen = False Then Exit Sub
        If SerialNative.StopRequested = True Then GoTo StopAll
        ' Per-run counters are reset before state 83, and BytesTransferred is left alone here; it
        ' is cleared only when a later file is opened in state 90.
        SerialNative.FileIndex = 0
        SerialNative.DoneBlocks = 0
        SerialNative.State = 83
        SerialNative.SequenceNumber = 0
        ' DoInit is raised once per run, before anything is sent.
        RaiseEvent DoInit()
NextState:
        If SerialNative.StopRequested = True Then
            TrThread_Close()
            Exit Sub
        End If
        ' Every entry through NextState clears the timeout and retry counters, so a limit applies
        ' to one state at a time and not to the whole upload.
        SerialNative.TimeoutTicks = 0
        SerialNative.RetryCount = 0
        m_bTimedOut = False
        m_bCountTimeout = True
        Select Case SerialNative.State
            Case 83
                Do
                    If SerialNative.StopRequested = True Then
                        TrThread_Close()
                        Exit Sub
                    End If
                    ' The sequence counter goes back to 0 on every attempt in state 83, so each
                    ' resend of the opening packet carries block number 0.
                    SerialNative.SequenceNumber = 0
                    SerialTransfer.InitializeDefaults()
                    SerialTransfer.WriteHeaderBytes()
                    SerialNative.ClearReceiveQueue()
                    ' Only in this state is the packet built from scratch by InitializeDefaults
                    ' and WriteHeaderBytes on each attempt; the later states send data that was
                    ' prepared once and restored for retries.
                    SerialTransfer.SendPacket(83, SerialNative.SequenceNumber, 10)
                    Do
                        If SerialNative.StopRequested = True Then
                            TrThread_Close()
                            Exit Sub
                        End If
                        SerialTransfer.ReceivePacket()
                        If SerialNative.StopRequested = True Then GoTo StopAll
                        If SerialNative.PacketType = 89 Then
                            SerialNative.TimeoutTicks = 0
                            SerialNative.RetryCount = 0
                            m_bCountTimeout = False
                            ' The 89 reply is passed through ReadHeaderBytes and NormalizeFlags
                            ' before the first file is opened, so these run while the reply is
                            ' still the current packet.
                            SerialTransfer.ReadHeaderBytes()
                            SerialTransfer.NormalizeFlags()
                            ' Block numbers wrap at 64, so 63 is followed by 0. The receiver's
                            ' PacketSequence must match this counter for a reply of 89 to count as
                            ' an acknowledgement.
                            SerialNative.SequenceNumber = (SerialNative.SequenceNumber + 1) Mod 64
                            SerialNative.State = 70
                            ' The first file is always FileList(0), because FileIndex was set to 0
                            ' above; a failed open raises HasError with that name and stops the
                            ' transfer.
                            If SerialTransfer.OpenFileForTransfer(SerialNative.FileIndex) = False Then
                                RaiseEvent HasError("Error ID:Could not find File ID in list: " & SerialNative.FileList(SerialNative.FileIndex))
                                GoTo StopAll
                            Else
                                RaiseEvent StartFile(SerialNative.FileList(SerialNative.FileIndex))
                            End If
                            GoTo NextState
                        End If
                        ' In state 83 a reply of 69 or 78 resends at once without consulting
                        ' CheckErrors, unlike states 70, 68 and 90.
                        If SerialNative.PacketType = 69 Or SerialNative.PacketType = 78 Then
                            m_bCountTimeout = True
                            Exit Do
                        End If
                        ' A received 66 ends the transfer at once in every state.
                        If SerialNative.PacketType = 66 Then GoTo StopAll
                        If m_bTimedOut = True Then
                            ' Gives up once TimeoutTicks reaches 300, because 300 / 50 = 6. Below
                            ' that, the command is resent.
                            If SerialNative.TimeoutTicks / 50 >= 6 Then GoTo StopAll
                            m_bTimedOut = False
                            m_bCountTimeout = True
                            Exit Do
                        End If
                        ' Sleep(100) paces the polling between reads, and in state 83 it runs
                        ' after each read that brings no decision.
                        Sleep(100)
                    Loop
                Loop
            Case 70
                SerialNative.TimeoutTicks = 0
                SerialNative.RetryCount = 0
                m_bTimedOut = False
                m_bCountTimeout = True
                Do
                    If SerialNative.StopRequested = True Then GoTo StopAll
                    SerialNative.ClearReceiveQueue()
                    SerialTransfer.SendPacket(70, SerialNative.SequenceNumber, SerialNative.EncodedLength)
                    ' Resends below go through RestoreSavedBuffer: ReceivePacket reuses TransmitBuffer, so
                    ' encoding the header again would send the reply just read in place of the name.
                    Do
                        If SerialNative.StopRequested = True Then GoTo StopAll
                        SerialTransfer.ReceivePacket()
                        If SerialNative.StopRequested = True Then GoTo StopAll
                        If SerialNative.PacketType = 89 Then
                            ' A reply of 89 with the wrong block number counts as a failed
                            ' attempt: with SequenceNumber 5 and PacketSequence 4, CheckErrors
                            ' decides whether to go on or stop.
                            If SerialNative.SequenceNumber <> SerialNative.PacketSequence Then
                                If CheckErrors() = False Then GoTo StopAll
                                m_bCountTimeout = True
                                SerialTransfer.RestoreSavedBuffer()
                                ' Continue Do returns to the inner receive loop, not to the outer
                                ' loop that calls SendPacket.
                                Continue Do
                            End If
                            SerialNative.TimeoutTicks = 0
                            SerialNative.RetryCount = 0
                            m_bCountTimeout = False
                            ' FileComplete, PageLength and PagePointer are reset before state 68,
                            ' so EncodeBuffer starts at the beginning of the newly opened file.
                            SerialNative.FileComplete = 0
                            SerialNative.PageLength = 0
                            SerialNative.PagePointer = 0
                            SerialNative.State = 68
                            SerialNative.SequenceNumber = (SerialNative.SequenceNumber + 1) Mod 64
                            GoTo NextState
                        End If
                        If SerialNative.PacketType = 69 Or SerialNative.PacketType = 78 Then
                            If CheckErrors() = False Then GoTo StopAll
                            SerialNative.TimeoutTicks = 0
                            m_bCountTimeout = True
                            SerialTransfer.RestoreSavedBuffer()
                            Continue Do
                        End If
                        If SerialNative.PacketType = 66 Then GoTo StopAll
                        If m_bTimedOut = True Then
                            If SerialNative.TimeoutTicks / 50 >= 6 Then GoTo StopAll
                            m_bTimedOut = False
                            m_bCountTimeout = True
                            SerialTransfer.RestoreSavedBuffer()
                            Continue Do
                        End If
                    Loop
                Loop
            Case 68
                SerialNative.TimeoutTicks = 0
                SerialNative.RetryCount = 0
                m_bTimedOut = False
                m_bCountTimeout = True
                Do
                    If SerialNative.StopRequested = True Then GoTo StopAll
                    ' The next block is read before it is sent. Every path that resends in this
                    ' state first calls RestoreSavedBuffer, so the same block is read again rather
                    ' than the following one.
                    SerialTransfer.EncodeBuffer()
                    SerialNative.ClearReceiveQueue()
                    SerialTransfer.SendPacket(68, SerialNative.SequenceNumber, SerialNative.EncodeIndex)
                    ' BytesTransferred grows, and OneBlockDone is raised, as soon as a block is
                    ' sent, before its acknowledgement arrives.
                    SerialNative.BytesTransferred = SerialNative.BytesTransferred + SerialNative.BytesConsumed
                    RaiseEvent OneBlockDone()
                    ' The inner loop is never left with Exit Do, so the outer loop runs once per
                    ' block and EncodeBuffer is not called again until NextState is reached.
                    Do
                        If SerialNative.StopRequested = True Then GoTo StopAll
                        SerialTransfer.ReceivePacket()
                        If SerialNative.StopRequested = True Then GoTo StopAll
                        If SerialNative.PacketType = 89 Then
                            If SerialNative.SequenceNumber <> SerialNative.PacketSequence Then
                                If CheckErrors() = False Then GoTo StopAll
                                ' The same block goes out again; leaving this loop would read the
                                ' next one under this block number.
                                SerialTransfer.RestoreSavedBuffer()
                                SerialNative.TimeoutTicks = 0
                                m_bCountTimeout = True
                                Continue Do
                            End If
                            SerialNative.TimeoutTicks = 0
                            m_bCountTimeout = False
                            SerialNative.SequenceNumber = (SerialNative.SequenceNumber + 1) Mod 64
                            ' FileComplete becomes nonzero only through EncodeBuffer. The file
                            ' handle is closed only after the final block has been acknowledged,
                            ' and then state 90 announces the end of the file.
                            If SerialNative.FileComplete <> 0 Then
                                SerialNative.State = 90
                                CloseHandle(SerialNative.FileHandle)
                                RaiseEvent FinishFile(SerialNative.FileList(SerialNative.FileIndex))
                            End If
                            GoTo NextState
                        End If
                        ' In state 68 a reply of 69 or 78 restores the saved buffer and then keeps
                        ' polling in this same inner loop.
                        If SerialNative.PacketType = 69 Or SerialNative.PacketType = 78 Then
                            If CheckErrors() = False Then GoTo StopAll
                            SerialTransfer.RestoreSavedBuffer()
                            SerialNative.TimeoutTicks = 0
                            m_bCountTimeout = True
                        Else
                            If SerialNative.PacketType = 66 Then GoTo StopAll
                            If m_bTimedOut = True Then
                                ' The timeout limit is the same as in the other states: at 300
                                ' ticks or more the transfer is stopped, below that the buffer is
                                ' restored and polling resumes.
                                If SerialNative.TimeoutTicks / 50 >= 6 Then GoTo StopAll
                                SerialTransfer.RestoreSavedBuffer()
                                m_bTimedOut = False
                                m_bCountTimeout = True
                                ' This is the only pause in state 68, and it runs only after a
                                ' timeout.
                                Sleep(100)
                            End If
                        End If
                    Loop
                Loop
            Case 90
                SerialNative.TimeoutTicks = 0
                SerialNative.RetryCount = 0
                m_bTimedOut = False
                m_bCountTimeout = True
                Do
                    If SerialNative.StopRequested = True Then
                        TrThread_Close()
                        Exit Sub
                    End If
                    SerialNative.ClearReceiveQueue()
                    ' State 90 sends no data bytes, and its packet is built afresh by SendPacket
                    ' on every attempt.
                    SerialTransfer.SendPacket(90, SerialNative.SequenceNumber, 0)
                    Do
                        If SerialNative.StopRequested = True Then
                            TrThread_Close()
                            Exit Sub
                        End If
                        SerialTransfer.ReceivePacket()
                        If SerialNative.StopRequested = True Then GoTo StopAll
                        If SerialNative.PacketType = 89 Then
                            ' With a wrong block number, Exit Do leaves the receive loop so that
                            ' the outer loop sends packet 90 again after CheckErrors allows it.
                            If SerialNative.SequenceNumber <> SerialNative.PacketSequence Then
                                If CheckErrors() = False Then GoTo StopAll
                                SerialNative.TimeoutTicks = 0
                                m_bCountTimeout = True
                                Exit Do
                            End If
                            SerialNative.TimeoutTicks = 0
                            m_bCountTimeout = False
                            SerialNative.SequenceNumber = (SerialNative.SequenceNumber + 1) Mod 64
                            ' The next file is taken only after state 90 has been acknowledged.
                            ' FileIndex is valid only while it is below
                            ' FileCount.
                            SerialNative.FileIndex = SerialNative.FileIndex + 1
                            If SerialNative.FileIndex < SerialNative.FileCount Then
                                SerialNative.State = 70
                                SerialNative.TimeoutTicks = 0
                                ' Each further file starts its byte count from zero, and the
                                ' sequence counter keeps running across files instead of
                                ' restarting.
                                SerialNative.BytesTransferred = 0
                                If SerialTransfer.OpenFileForTransfer(SerialNative.FileIndex) = False Then
                                    ' This message also includes WorkDir, unlike the one for the
                                    ' first file.
                                    RaiseEvent HasError("Error ID:Could not find File ID in list: " & SerialNative.WorkDir & ", New =" & SerialNative.FileList(SerialNative.FileIndex))
                                    GoTo StopAll
                                Else
                                    RaiseEvent StartFile(SerialNative.FileList(SerialNative.FileIndex))
                                End If
                            Else
                                ' After the last file, 66 is sent once without waiting for a
                                ' reply. The thread then ends normally through FinishTransfer
                                ' instead of TrThread_Close.
                                SerialTransfer.SendPacket(66, SerialNative.SequenceNumber, 0)
                                m_bCountTimeout = False
                                SerialNative.TransferInProgress = False
                                ' Clearing m_XferThread and TransferInProgress before
                                ' FinishTransfer is raised means handlers of that event already
                                ' see that no transfer is running.
                                m_XferThread = Nothing
                                RaiseEvent FinishTransfer()
                                Exit Sub
                            End If
                            GoTo NextState
                        End If
                        If SerialNative.PacketType = 69 Or SerialNative.PacketType = 78 Then
                            If CheckErrors() = False Then GoTo StopAll
                            SerialNative.TimeoutTicks = 0
                            m_bCountTimeout = True
                            Exit Do
                        End If
                        ' A 66 received in state 90 closes the thread directly instead of going
                        ' through StopAll, and the result is the same.
                        If SerialNative.PacketType = 66 Then
                            TrThread_Close()
                            Exit Sub
                        End If
                        If m_bTimedOut = True Then
                            If SerialNative.TimeoutTicks / 50 >= 6 Then GoTo StopAll
                            m_bTimedOut = False
                            m_bCountTimeout = True
                            Exit Do
                        End If
                    Loop
                Loop
        End Select
        ' A State outside the four handled values leaves the Select without any action and returns
        ' here without calling TrThread_Close.
        Exit Sub
StopAll:
        ' Every failure path and every raised runtime error ends here, and TrThread_Close is the
        ' only cleanup run for them.
        TrThread_Close()
    End Sub

End Class
