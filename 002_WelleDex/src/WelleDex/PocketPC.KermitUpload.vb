' Runs the sending side of a packet-based file upload over the serial port as a state machine on
' SerialNative.State. It starts with an init exchange. Then, for each name in
' SerialNative.FileList, it sends a header packet, data packets until the file is complete, and an
' end-of-file packet, and it finishes with a closing packet. SerialNative holds the shared state:
' sequence number, counters, received packet type and sequence, and the stop flag. SerialTransfer
' builds, sends, receives and restores packets. Each state sends, then polls for a reply,
' advancing on a matching acknowledgement and resending on a negative reply or timeout, while
' events report progress and errors.
Imports App.Encoding

Namespace WelleDex
Partial Public Class PocketPC

#Region "Public イベント"
#End Region

#Region "Private 定数&メンバー"
#End Region

#Region "ステートマシン関連"
    ''' <summary>
    ''' Labels SendInit, SendFileHeader, SendData and SendEndOfFile are re-entered with GoTo to send
    ''' again. GoTo NextState jumps out of every inner loop so the outer loop can dispatch the new
    ''' state.
    ''' </summary>
    Private Sub KermitSend()
        ' Any runtime error jumps to EndSub inside the stop check below, so errors and stop
        ' requests end the same way: ReleaseTransfer, then exit.
        On Error GoTo EndSub
        ' A closed port returns at once, without calling ReleaseTransfer.
        If _portOpenValue = False Then Exit Sub
        If SerialNative.StopRequested Then
' EndSub is the common abort exit, and every GoTo EndSub below lands here whatever the state.
EndSub:
            ReleaseTransfer()
            Exit Sub
        End If

        ' Starts from the first file with no blocks done. State 83 is the init exchange, which
        ' must be acknowledged before any file is opened.
        SerialNative.FileIndex = 0
        SerialNative.DoneBlocks = 0
        SerialNative.State = 83
        SerialNative.SequenceNumber = 0
        RaiseEvent DoInit()
NextState:
        While True
            If SerialNative.StopRequested Then
                ReleaseTransfer()
                Exit Sub
            End If

            ' Each pass through NextState clears the timeout count, retry count and timeout flag,
            ' including after every acknowledged data block, so the counts start fresh for each
            ' packet sent from the top of a state.
            SerialNative.TimeoutTicks = 0
            SerialNative.RetryCount = 0
            _retryOnTimeout = False
            _awaitingAck = True

            Select Case SerialNative.State
                Case 83
SendInit:
                    While True
                        If SerialNative.StopRequested Then
                            ReleaseTransfer()
                            Exit Sub
                        End If
                        ' The init packet always uses sequence 0, and each resend rebuilds it from
                        ' defaults before sending it with length 10.
                        SerialNative.SequenceNumber = 0
                        SerialTransfer.InitializeDefaults()
                        SerialTransfer.WriteHeaderBytes()
                        SerialNative.ClearReceiveQueue()
                        SerialTransfer.SendPacket(83, SerialNative.SequenceNumber, 10)
                        While True
                            If SerialNative.StopRequested Then
                                ReleaseTransfer()
                                Exit Sub
                            End If
                            SerialTransfer.ReceivePacket()
                            If SerialNative.StopRequested Then GoTo EndSub
                            ' Type 89 is handled as the acknowledgement. The reply's parameters
                            ' are read back and normalized, the sequence advances to 1, and the
                            ' first file (FileIndex 0) is opened before the header state runs.
                            If SerialNative.PacketType = 89 Then
                                SerialNative.TimeoutTicks = 0
                                SerialNative.RetryCount = 0
                                _awaitingAck = False
                                SerialTransfer.ReadHeaderBytes()
                                SerialTransfer.NormalizeFlags()
                                SerialNative.SequenceNumber = (SerialNative.SequenceNumber + 1) Mod 64
                                SerialNative.State = 70

                                ' If the file cannot be opened, HasError is raised with message
                                ' 813 plus the file name, and the transfer aborts through EndSub.
                                If Not SerialTransfer.OpenFileForTransfer(SerialNative.FileIndex) Then
                                    RaiseEvent HasError(Messages.GetString(813) & SerialNative.FileList(SerialNative.FileIndex))
                                    GoTo EndSub
                                End If
                                RaiseEvent StartFile(SerialNative.FileList(SerialNative.FileIndex))
                                GoTo NextState
                            End If
                            ' Types 69 and 78 restart SendInit, which rebuilds and resends the
                            ' init packet. This state does not call TryRetry, so these replies
                            ' alone never end the loop.
                            If SerialNative.PacketType = 69 Or SerialNative.PacketType = 78 Then
                                _awaitingAck = True
                                GoTo SendInit
                            End If
                            ' A type 66 reply from the other side aborts the transfer.
                            If SerialNative.PacketType = 66 Then GoTo EndSub
                            If _retryOnTimeout Then

                                ' Gives up once TimeoutTicks reaches six times _timeoutTenths.
                                ' For example, with _timeoutTenths = 4 it stops at 24.
                                If SerialNative.TimeoutTicks / _timeoutTenths >= 6 Then
                                    GoTo EndSub
                                End If

                                _retryOnTimeout = False
                                _awaitingAck = True
                                GoTo SendInit
                            End If
                            ' Pauses with Sleep(100) before polling again when the reply gave no
                            ' outcome.
                            Sleep(100)
                        End While
                    End While
                ' Header state: it sends the file header, and only a matching acknowledgement
                ' moves on to the data blocks.
                Case 70
                    SerialNative.TimeoutTicks = 0
                    SerialNative.RetryCount = 0
                    _retryOnTimeout = False
                    _awaitingAck = True

SendFileHeader:
                    While True
                        If SerialNative.StopRequested Then GoTo EndSub
                        SerialNative.ClearReceiveQueue()
                        ' The header length is SerialNative.EncodedLength as it stands when this
                        ' state is entered.
                        SerialTransfer.SendPacket(70, SerialNative.SequenceNumber, SerialNative.EncodedLength)
                        ' Resends below go through RestoreSavedBuffer: ReceivePacket reuses TransmitBuffer, so
                        ' encoding the header again would send the reply just read in place of the name.
                        While True
                            If SerialNative.StopRequested Then GoTo EndSub
                            SerialTransfer.ReceivePacket()
                            If SerialNative.StopRequested Then GoTo EndSub

                            If SerialNative.PacketType = 89 Then
                                ' An acknowledgement carrying another sequence number counts as a
                                ' retry. Continue While goes back to ReceivePacket in the inner
                                ' loop, so SendPacket is not called again from here.
                                If SerialNative.SequenceNumber <> SerialNative.PacketSequence Then
                                    If Not TryRetry() Then GoTo EndSub
                                    _awaitingAck = True
                                    SerialTransfer.RestoreSavedBuffer()
                                    Continue While
                                End If
                                SerialNative.TimeoutTicks = 0
                                SerialNative.RetryCount = 0
                                _awaitingAck = False
                                ' Resets the completion flag and page position before the file's
                                ' first data block. The sequence advances mod 64, so 63 becomes 0.
                                SerialNative.FileComplete = 0
                                SerialNative.PageLength = 0
                                SerialNative.PagePointer = 0
                                SerialNative.State = 68
                                SerialNative.SequenceNumber = (SerialNative.SequenceNumber + 1) Mod 64
                                GoTo NextState
                            End If
                            If SerialNative.PacketType = 69 Or SerialNative.PacketType = 78 Then
                                If Not TryRetry() Then GoTo EndSub
                                SerialNative.TimeoutTicks = 0
                                _awaitingAck = True
                                SerialTransfer.RestoreSavedBuffer()
                                Continue While
                            End If
                            If SerialNative.PacketType = 66 Then GoTo EndSub
                            If _retryOnTimeout Then

                                ' Same limit as the init state: give up at six times
                                ' _timeoutTenths ticks.
                                If SerialNative.TimeoutTicks / _timeoutTenths >= 6 Then
                                    GoTo EndSub
                                End If

                                _retryOnTimeout = False
                                _awaitingAck = True
                                SerialTransfer.RestoreSavedBuffer()
                                Continue While
                            End If
                        End While
                    End While

                Case 68
                    SerialNative.TimeoutTicks = 0
                    SerialNative.RetryCount = 0
                    _retryOnTimeout = False
                    _awaitingAck = True

SendData:
                    While True
                        If SerialNative.StopRequested Then GoTo EndSub
                        ' Each pass encodes the next block and sends EncodeIndex bytes.
                        ' BytesTransferred and OneBlockDone are updated when the block is sent,
                        ' before any acknowledgement arrives.
                        SerialTransfer.EncodeBuffer()
                        SerialNative.ClearReceiveQueue()
                        SerialTransfer.SendPacket(68, SerialNative.SequenceNumber, SerialNative.EncodeIndex)
                        SerialNative.BytesTransferred = SerialNative.BytesTransferred + SerialNative.BytesConsumed
                        RaiseEvent OneBlockDone()
                        While True
                            If SerialNative.StopRequested Then GoTo EndSub
                            SerialTransfer.ReceivePacket()
                            If SerialNative.StopRequested Then GoTo EndSub

                            If SerialNative.PacketType = 89 Then
                                ' A resend after a mismatched acknowledgement stays in the inner
                                ' loop, so BytesTransferred is not increased and OneBlockDone is
                                ' not raised a second time for the same block.
                                If SerialNative.SequenceNumber <> SerialNative.PacketSequence Then
                                    If Not TryRetry() Then GoTo EndSub
                                    ' The same block goes out again; SendData would encode the
                                    ' next one under this sequence number.
                                    SerialTransfer.RestoreSavedBuffer()
                                    SerialNative.TimeoutTicks = 0
                                    _awaitingAck = True
                                    Continue While
                                End If
                                ' On a matching acknowledgement the sequence advances. While
                                ' FileComplete is 0 the state stays 68, and NextState encodes and
                                ' sends the next block.
                                SerialNative.TimeoutTicks = 0
                                _awaitingAck = False
                                SerialNative.SequenceNumber = (SerialNative.SequenceNumber + 1) Mod 64
                                ' Once the file is marked complete, its handle is closed before
                                ' FinishFile is raised and the end-of-file state runs.
                                If SerialNative.FileComplete <> 0 Then
                                    SerialNative.State = 90
                                    CloseHandle(SerialNative.FileHandle)
                                    RaiseEvent FinishFile(SerialNative.FileList(SerialNative.FileIndex))
                                End If
                                GoTo NextState
                            End If
                            ' Negative replies restore the saved block and keep waiting in the
                            ' inner loop, without encoding a new one.
                            If SerialNative.PacketType = 69 Or SerialNative.PacketType = 78 Then
                                If Not TryRetry() Then GoTo EndSub
                                SerialTransfer.RestoreSavedBuffer()
                                SerialNative.TimeoutTicks = 0
                                _awaitingAck = True
                            Else
                                If SerialNative.PacketType = 66 Then GoTo EndSub
                                If _retryOnTimeout Then

                                    If SerialNative.TimeoutTicks / _timeoutTenths >= 6 Then
                                        GoTo EndSub
                                    End If

                                    ' A timeout retry restores the same block and sleeps 100 ms
                                    ' before polling again.
                                    SerialTransfer.RestoreSavedBuffer()
                                    _retryOnTimeout = False
                                    _awaitingAck = True
                                    Sleep(100)
                                End If
                            End If
                        End While
                    End While

                Case 90
                    SerialNative.TimeoutTicks = 0
                    SerialNative.RetryCount = 0
                    _retryOnTimeout = False
                    _awaitingAck = True

SendEndOfFile:
                    While True
                        If SerialNative.StopRequested Then
                            ReleaseTransfer()
                            Exit Sub
                        End If
                        SerialNative.ClearReceiveQueue()
                        ' The end-of-file packet carries no data, so its length is 0.
                        SerialTransfer.SendPacket(90, SerialNative.SequenceNumber, 0)
                        While True
                            If SerialNative.StopRequested Then
                                ReleaseTransfer()
                                Exit Sub
                            End If
                            SerialTransfer.ReceivePacket()
                            If SerialNative.StopRequested Then GoTo EndSub

                            If SerialNative.PacketType = 89 Then
                                ' Retries here jump back to SendEndOfFile, which calls SendPacket
                                ' again directly instead of using RestoreSavedBuffer.
                                If SerialNative.SequenceNumber <> SerialNative.PacketSequence Then
                                    If Not TryRetry() Then GoTo EndSub
                                    SerialNative.TimeoutTicks = 0
                                    _awaitingAck = True
                                    GoTo SendEndOfFile
                                End If
                                SerialNative.TimeoutTicks = 0
                                _awaitingAck = False
                                SerialNative.SequenceNumber = (SerialNative.SequenceNumber + 1) Mod 64
                                ' Moves to the next file. With FileCount 3, FileIndex runs 0, 1
                                ' and 2, and reaching 3 ends the transfer.
                                SerialNative.FileIndex = (SerialNative.FileIndex + 1)
                                If SerialNative.FileIndex < SerialNative.FileCount Then
                                    SerialNative.State = 70
                                    SerialNative.TimeoutTicks = 0
                                    SerialNative.BytesTransferred = 0
                                    ' For files after the first, the failure message adds WorkDir
                                    ' and message 1 before the file name.
                                    If Not SerialTransfer.OpenFileForTransfer(SerialNative.FileIndex) Then
                                        RaiseEvent HasError(Messages.GetString(813) & SerialNative.WorkDir & Messages.GetString(1) & SerialNative.FileList(SerialNative.FileIndex))
                                        GoTo EndSub
                                    End If
                                    RaiseEvent StartFile(SerialNative.FileList(SerialNative.FileIndex))
                                Else
                                    ' After the last file a type 66 packet is sent without waiting
                                    ' for a reply. The transfer then ends normally:
                                    ' TransferInProgress is cleared and the worker reference is
                                    ' dropped, without calling ReleaseTransfer.
                                    SerialTransfer.SendPacket(66, SerialNative.SequenceNumber, 0)
                                    _awaitingAck = False
                                    SerialNative.TransferInProgress = False
                                    _workerThread = Nothing
                                    RaiseEvent FinishTransfer()
                                    Exit Sub

                                End If
                                GoTo NextState
                            End If
                            If SerialNative.PacketType = 69 Or SerialNative.PacketType = 78 Then
                                If Not TryRetry() Then GoTo EndSub
                                SerialNative.TimeoutTicks = 0
                                _awaitingAck = True
                                GoTo SendEndOfFile
                            End If
                            ' A type 66 reply here ends the same way as EndSub.
                            If SerialNative.PacketType = 66 Then
                                ReleaseTransfer()
                                Exit Sub
                            End If
                            If _retryOnTimeout Then

                                If SerialNative.TimeoutTicks / _timeoutTenths >= 6 Then
                                    GoTo EndSub
                                End If

                                _retryOnTimeout = False
                                _awaitingAck = True
                                GoTo SendEndOfFile
                            End If
                        End While
                    End While
                ' An unrecognized state leaves the loop, and the Sub ends without ReleaseTransfer
                ' or any event.
                Case Else
                    Exit While
            End Select
        End While

    End Sub
#End Region

End Class


End Namespace
