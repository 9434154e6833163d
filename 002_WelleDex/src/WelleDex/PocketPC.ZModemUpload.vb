' Uploads a list of files over the serial link: a handshake, then for each file a header, the
' receiver's answer, 1024-byte data blocks and an end frame, and after the last file a closing
' exchange. Control moves between labels with GoTo, and every step polls
' SerialPortDriver.ReceiveFrame and then reads SerialNative.ReceivedCommand, HeaderBytes and
' ComposeWord. The fields TimeoutTicks, _retryOnTimeout and _awaitingAck are reset before each
' wait and checked after each poll. Each abort or error goes through ReleaseTransfer, while a
' normal finish clears TransferInProgress and raises FinishTransfer.
Option Strict Off
Option Explicit On

Imports System.Threading
Imports App.Encoding

Namespace WelleDex
Partial Public Class PocketPC

    Private Sub ZModemSend()
        ' Any runtime error jumps to XErr, so the sub releases the transfer instead of throwing.
        On Error GoTo XErr
        ' ackWindow stays 0 unless the receiver's reply to the handshake sets it, and 0 means
        ' blocks are sent without waiting for acknowledgements.
        Dim word, readCount, ackWindow, reply As Integer
        If SerialNative.StopRequested Then GoTo XErr
        SerialNative.TimeoutTicks = 0
        _retryOnTimeout = False
        _awaitingAck = True
        RaiseEvent DoInit()
Handshake:
        Do
            ' The first three bytes of ReceiveBuffer are reused as scratch for an opening sequence
            ' ending in a carriage return, which WriteChunks(0, 3) sends.
            SerialNative.ReceiveBuffer(0) = 114
            SerialNative.ReceiveBuffer(1) = 122
            SerialNative.ReceiveBuffer(2) = SerialNative.CarriageReturn
            SerialNative.WriteChunks(0, 3)
            SerialNative.TransmitCommand = 0
            SerialPortDriver.SplitWord(0)
            ' The receive queue is emptied before the command 0 header goes out, so only a frame
            ' that arrives afterwards answers it.
            SerialNative.ClearReceiveQueue()
            SerialPortDriver.SendHexEncodedFrame()
            Do
                If SerialNative.StopRequested Then GoTo XErr
                ' A return of -1 means no complete frame yet, so the loop keeps polling every 10
                ' ms.
                reply = SerialPortDriver.ReceiveFrame()
                If reply <> -1 Then
                    Exit Do
                End If
                ' On a timeout the whole handshake, including the opening bytes, is sent again
                ' rather than just polled again.
                If _retryOnTimeout Then
                    ' Gives up once the timeout count reaches six times _timeoutTenths, e.g. with
                    ' _timeoutTenths = 2 the transfer aborts at 12 ticks.
                    If SerialNative.TimeoutTicks / _timeoutTenths >= 6 Then
                        GoTo XErr
                    End If
                    _retryOnTimeout = False
                    _awaitingAck = True
                    Sleep(10)
                    GoTo Handshake
                End If
                Sleep(10)
            Loop
            If reply = 272 Then
                ReleaseTransfer()
                Exit Sub
            End If
            ' Command 14 carries a header word that is composed and sent back under command 3, and
            ' then the loop waits for another reply.
            If SerialNative.ReceivedCommand = 14 Then
                word = SerialPortDriver.ComposeWord()
                SerialPortDriver.SplitWord(word)
                SerialNative.TransmitCommand = 3
                SerialPortDriver.SendHexEncodedFrame()
                SerialNative.TimeoutTicks = 0
                _retryOnTimeout = False
                _awaitingAck = True
            ElseIf SerialNative.ReceivedCommand = 1 Then
                ' Header bytes 0 and 1 form a low-byte-first window size: HeaderBytes(1) = 16 and
                ' HeaderBytes(0) = 0 give 16 * 256 + 0 = 4096.
                ackWindow = SerialNative.ShiftLeft(SerialNative.HeaderBytes(1), 8) + SerialNative.HeaderBytes(0)
                ' Bits 32, 64 and 128 of header byte 3 each set one independent mode flag.
                SerialNative.IsCompressed = (SerialNative.HeaderBytes(3) And 32) <> 0
                SerialNative.TransparentMode = (SerialNative.HeaderBytes(3) And 64) <> 0
                SerialNative.IsLastCompressMode = (SerialNative.HeaderBytes(3) And 128) <> 0
                SerialNative.TimeoutTicks = 0
                _retryOnTimeout = False
                _awaitingAck = False
                Exit Do
            ElseIf SerialNative.ReceivedCommand = 16 Then
                SerialNative.TimeoutTicks = 0
                ReleaseTransfer()
                Exit Sub
            End If
        Loop
        If SerialNative.StopRequested Then
            ReleaseTransfer()
            Exit Sub
        End If
        SerialNative.BlockSize = 1024
        SerialNative.FileIndex = 0
NextFile:
        If SerialNative.StopRequested Then
            ReleaseTransfer()
            Exit Sub
        End If
        ' Each file begins with a command 4 header whose byte 3 is 1. If the file cannot be
        ' opened, HasError gets message 813 plus the file name and the transfer aborts.
        SerialNative.TransmitCommand = 4
        SerialPortDriver.SplitWord(0)
        SerialNative.HeaderBytes(3) = 1
        SerialPortDriver.SendBinaryFrame()
        If Not SerialPortDriver.OpenFileToSend(SerialNative.FileIndex) Then
            RaiseEvent HasError(Messages.GetString(813) & SerialNative.FileList(SerialNative.FileIndex))
            GoTo XErr
        End If
        RaiseEvent StartFile(SerialNative.FileList(SerialNative.FileIndex))
        ' The file's header payload goes out with confirm code 107, so data waits for the
        ' receiver's answer.
        SerialNative.ConfirmCode = 107
        SerialNative.ClearReceiveQueue()
        SerialPortDriver.SendPayloadFrame()
        SerialNative.TimeoutTicks = 0
        _retryOnTimeout = False
        _awaitingAck = True
        Do
            reply = SerialPortDriver.ReceiveFrame()
            ' Command 5 skips the file, 9 supplies a start offset, 16, 8 and 7 end the transfer,
            ' -1 keeps polling, and any other command closes the file and jumps to Finish,
            ' skipping the remaining files.
            Select Case SerialNative.ReceivedCommand
                Case 5
                    GoTo FileAccepted
                Case 9
                    GoTo FileResume
                Case 16
                    ReleaseTransfer()
                    Exit Sub
                Case 8
                    ReleaseTransfer()
                    Exit Sub
                Case 7
                    ReleaseTransfer()
                    Exit Sub
                Case -1
                Case Else
                    CloseHandle(SerialNative.FileHandle)
                    GoTo Finish
            End Select
            If _retryOnTimeout Then
                If SerialNative.TimeoutTicks / _timeoutTenths >= 6 Then
                    GoTo XErr
                End If
                _retryOnTimeout = False
                _awaitingAck = True
            End If
        Loop
FileResume:
        SerialNative.TimeoutTicks = 0
        _retryOnTimeout = False
        _awaitingAck = False
        ' The requested offset is kept twice: _startOffset moves with later repositions, while
        ' _firstOffset stays fixed as the base for progress.
        _startOffset = SerialPortDriver.ComposeWord()
        _firstOffset = _startOffset
ResumeAt:
        Do
            ' Every pass from ResumeAt resends command 10 with the offset, resets the block and
            ' window counters and seeks the file there.
            _currentOffset = _startOffset
            SerialNative.TransmitCommand = 10
            SerialPortDriver.SplitWord(_currentOffset)
            SerialPortDriver.SendBinaryFrame()
            SerialNative.BlockCount = 0
            _bytesSent = 0
            SetFilePointer(SerialNative.FileHandle, _startOffset, 0, 0)
            If ackWindow = 0 Then
                SerialNative.ClearReceiveQueue()
            End If
SendBlock:
            Do
                SerialNative.ReadOffset = _currentOffset
                ' Each read is capped at 1024 bytes from ReadOffset, and the count advances both
                ' the progress total and _currentOffset.
                readCount = SerialNative.ReadBlocks(0, 1024, True)
                SerialNative.BytesTransferred += readCount
                SerialNative.BytesInTransmitBuffer = readCount
                _currentOffset += SerialNative.BytesInTransmitBuffer
                SerialNative.BlockCount += 1
                If ackWindow > 0 Then
                    _bytesSent += readCount
                End If
                ' Reaching the file size marks the final block (104). With a 4096-byte window and
                ' full 1024-byte reads, _bytesSent fills the window on the fourth block (4096),
                ' which is marked 107 and must be acknowledged before more is sent.
                If _currentOffset = SerialNative.FileSize Then
                    SerialNative.ConfirmCode = 104
                ElseIf ackWindow > 0 And _bytesSent >= ackWindow Then
                    SerialNative.ConfirmCode = 107
                Else
                    SerialNative.ConfirmCode = 105
                End If
                ' A negative read count sends nothing and ends the block loop at the check further
                ' down.
                If SerialNative.BytesInTransmitBuffer >= 0 Then
                    SerialPortDriver.SendPayloadFrame()
                    ' Every block is followed by a 10 ms pause, plus 200 ms for a SlowDevice when
                    ' no window is set.
                    Sleep(10)
                    If ackWindow = 0 And SerialNative.SlowDevice Then
                        Sleep(200)
                    End If
                    RaiseEvent OneBlockDone()
                End If
                If SerialNative.ConfirmCode = 104 And SerialNative.BytesInTransmitBuffer >= 0 Then
                    ' After the final block, command 11 carries the end offset. The wait that
                    ' follows has no exit except command 1, a stop request or the timeout limit,
                    ' and other replies only cause a 100 ms pause.
                    SerialNative.TransmitCommand = 11
                    SerialPortDriver.SplitWord(_currentOffset)
                    SerialPortDriver.SendHexEncodedFrame()
                    SerialNative.TimeoutTicks = 0
                    _retryOnTimeout = False
                    _awaitingAck = True
                    Do
                        If SerialNative.StopRequested Then
                            ReleaseTransfer()
                            Exit Sub
                        End If
                        Sleep(10)
                        ' With no window, _slowMode adds 500 ms to each poll.
                        If ackWindow = 0 And _slowMode Then
                            Sleep(500)
                        End If
                        reply = SerialPortDriver.ReceiveFrame()
                        If _retryOnTimeout Then
                            If SerialNative.TimeoutTicks / _timeoutTenths >= 6 Then
                                GoTo XErr
                            End If
                            _retryOnTimeout = False
                            _awaitingAck = True
                        Else
                            If SerialNative.ReceivedCommand = 1 Then
                                Exit Do
                            End If
                            Sleep(100)
                        End If
                    Loop
                    SerialNative.TimeoutTicks = 0
                    _retryOnTimeout = False
                    _awaitingAck = False
                    Exit Do
                End If
                ' When the window is full, sending stops until command 3 arrives. Then the window
                ' count restarts and a fresh command 10 at _currentOffset resumes the loop without
                ' seeking.
                If SerialNative.ConfirmCode = 107 And SerialNative.BytesInTransmitBuffer >= 0 Then
                    SerialNative.TimeoutTicks = 0
                    _retryOnTimeout = False
                    _awaitingAck = True
                    Do
                        If SerialNative.StopRequested Then
                            ReleaseTransfer()
                            Exit Sub
                        End If
                        reply = SerialPortDriver.ReceiveFrame()
                        If _retryOnTimeout Then
                            If SerialNative.TimeoutTicks / _timeoutTenths >= 6 Then
                                GoTo XErr
                            End If
                            _retryOnTimeout = False
                            _awaitingAck = True
                        Else
                            If SerialNative.ReceivedCommand = 3 Then
                                _bytesSent = 0
                                _awaitingAck = False
                                SerialNative.TransmitCommand = 10
                                SerialPortDriver.SplitWord(_currentOffset)
                                SerialPortDriver.SendBinaryFrame()
                                GoTo SendBlock
                            End If
                            Sleep(100)
                        End If
                    Loop
                End If
                If SerialNative.BytesInTransmitBuffer < 0 Then
                    Exit Do
                End If
                ' Input waiting between blocks is read, and command 9 restarts sending from the
                ' offset it gives. With _firstOffset = 1024 and a request for 3072, progress
                ' becomes 2048, and a request below 1024 is clamped to 0.
                If SerialNative.GetInputQueueLength() > 0 Then
                    Sleep(10)
                    reply = SerialPortDriver.ReceiveFrame()
                    If SerialNative.ReceivedCommand = 9 Then
                        _startOffset = SerialPortDriver.ComposeWord()
                        SerialNative.BytesTransferred = _startOffset - _firstOffset
                        If SerialNative.BytesTransferred < 0 Then
                            SerialNative.BytesTransferred = 0
                        End If
                        GoTo ResumeAt
                    End If
                End If
            Loop
            ' The outer Do only ever runs once, because repositioning re-enters it through
            ' ResumeAt.
            Exit Do
        Loop
        ' Only a file whose last block reached FileSize is closed and counted, and otherwise
        ' control falls through to Finish on the same file.
        If SerialNative.ConfirmCode = 104 Then
            CloseHandle(SerialNative.FileHandle)
            RaiseEvent FinishFile(SerialNative.FileList(SerialNative.FileIndex))
            SerialNative.FileIndex += 1
            If SerialNative.FileIndex < SerialNative.FileCount Then
                GoTo NextFile
            End If
        End If
        GoTo Finish
FileAccepted:
        ' Command 5 lands here, closing the file and moving on without sending any of its data.
        SerialNative.TimeoutTicks = 0
        _retryOnTimeout = False
        _awaitingAck = False
        CloseHandle(SerialNative.FileHandle)
        RaiseEvent FinishFile(SerialNative.FileList(SerialNative.FileIndex))
        SerialNative.FileIndex += 1
        If SerialNative.FileIndex < SerialNative.FileCount Then
            GoTo NextFile
        End If
Finish:
        If SerialNative.StopRequested Then
            ReleaseTransfer()
            Exit Sub
        End If
        ' The closing command 8 is sent, and polling continues with no timeout until command 8
        ' comes back or a stop is requested.
        SerialNative.TransmitCommand = 8
        SerialPortDriver.SplitWord(0)
        SerialPortDriver.SendHexEncodedFrame()
        Do
            If SerialNative.StopRequested Then
                ReleaseTransfer()
                Exit Sub
            End If
            reply = SerialPortDriver.ReceiveFrame()
        Loop While SerialNative.ReceivedCommand <> 8
        Sleep(10)
        ' Two final bytes go out through the same scratch buffer before the transfer state is
        ' cleared.
        SerialNative.ReceiveBuffer(0) = 79
        SerialNative.ReceiveBuffer(1) = 79
        SerialNative.WriteChunks(0, 2)
        _awaitingAck = False
        SerialNative.TransferInProgress = False
        _workerThread = Nothing
        RaiseEvent FinishTransfer()
        Exit Sub
' Timeouts past the limit, failed opens, stop requests before the handshake and runtime errors all
' end here.
XErr:
        ReleaseTransfer()
    End Sub

End Class
End Namespace
