' Uploads a list of files to a serial device from one long method whose sections are joined by
' labels and GoTo. ZModemSend repeats a handshake until the device accepts, and takes a pause size
' and mode flags from the reply. Then, for the files in order, it announces each one, waits for a
' starting offset and streams 1024-byte blocks. It pauses when the device's buffer is full and
' restarts if the device sends a new offset. The fields below carry the offsets and pause count
' between the labelled sections. The waits read m_bTimedOut and TimeoutTicks, which this method
' only resets, and m_bCountTimeout is True while a reply is awaited.
Imports System.Threading

Partial Public Class WindowsCE



    ''' <summary>
    ''' Read only in the closing wait after the last block, where it adds a 500 ms sleep per poll if
    ''' PacketSize is 0.
    ''' </summary>
    Dim SlowMode As Boolean
    ''' <summary>
    ''' Offset from the device's latest command-9 reply, where each restart of the block loop begins
    ''' reading and seeking.
    ''' </summary>
    Dim StartOffset As Integer
    'Offset pointer relativo al file'
    Dim OffsetPointer As Integer
    ''' <summary>
    ''' Offset of the first command-9 reply for the current file, the base that progress is measured
    ''' from when the device asks for a new offset.
    ''' </summary>
    Dim FirstOffset As Integer
    ''' <summary>
    ''' Bytes streamed since the last pause. It is counted only when PacketSize is above 0 and is
    ''' cleared on each restart and each resume.
    ''' </summary>
    Dim BytesSincePause As Integer


    ''' <summary>
    ''' Runs one session over every file from FileIndex 0 to FileCount - 1. Each exit either raises
    ''' FinishTransfer or goes through TrThread_Close, and runtime errors go to ERRFINE.
    ''' </summary>
    Private Sub ZModemSend()

        On Error GoTo ERRFINE

        ' A stop requested before any handshake closes the thread without raising DoInit.
        If SerialNative.StopRequested Then
            TrThread_Close()
            Exit Sub
        End If

        ' TimeoutTicks is reset only here and not on the GoTo MYDOTRANSFER retry, so ticks add up
        ' across retries until the limit below is reached.
        SerialNative.TimeoutTicks = 0
        m_bTimedOut = False
        m_bCountTimeout = True

        ' ptr holds the value echoed back on a command-14 reply, letti the count returned by each
        ' block read and n each ReceiveFrame result.
        Dim ptr, letti, PacketSize, n As Integer

        RaiseEvent DoInit()

        'SE NON RISPONDE CI RIPROVA
MYDOTRANSFER:
        ' The handshake is sent again on each pass until ReceivedCommand is 1. A ReceivedCommand of 14 moves the
        ' pointer and repeats, and 16 aborts.
        While True
            ' Three raw bytes are written through WriteChunks before the framed handshake is sent.
            SerialNative.ReceiveBuffer(0) = 114
            SerialNative.ReceiveBuffer(1) = 122
            SerialNative.ReceiveBuffer(2) = 13
            SerialNative.WriteChunks(0, 3)
            SerialNative.TransmitCommand = 0
            ' SplitWord sets the argument for the next frame: 0 here, an offset in the sends
            ' further down.
            SerialPortDriver.SplitWord(0)
            ' The queue is cleared before the frame goes out, so older input is not taken as the
            ' reply.
            SerialNative.ClearReceiveQueue()
            SerialPortDriver.SendHexEncodedFrame()

            While True
                If SerialNative.StopRequested Then GoTo ERRFINE
                ' A result of -1 means no frame yet, and the loop polls again every 10 ms.
                n = SerialPortDriver.ReceiveFrame()
                If n <> -1 Then
                    Exit While
                End If

                If m_bTimedOut Then
                    'BLOCCO
                    If SerialNative.TimeoutTicks / 50 >= 6 Then
                        GoTo ERRFINE
                    End If
                    m_bTimedOut = False
                    m_bCountTimeout = True
                    Sleep(10)
                    GoTo MYDOTRANSFER
                End If
                Sleep(10)
            End While

            ' A frame result of 272 ends the session through TrThread_Close.
            If n = 272 Then
                TrThread_Close()
                Exit Sub
            End If

            If SerialNative.ReceivedCommand = 14 Then
                ' The value from the reply is sent back unchanged with command 3. The outer loop
                ' then sends the handshake again.
                ptr = SerialPortDriver.ComposeWord()
                SerialPortDriver.SplitWord(ptr)
                SerialNative.TransmitCommand = 3
                SerialPortDriver.SendHexEncodedFrame()
                SerialNative.TimeoutTicks = 0
                m_bTimedOut = False
                m_bCountTimeout = True
            Else
                If SerialNative.ReceivedCommand = 1 Then
                    ' The pause size is little-endian from the reply. HeaderBytes(0) = 0 and
                    ' HeaderBytes(1) = 4 give 4 * 256 + 0 = 1024. A value of 0 means the transfer
                    ' never pauses.
                    PacketSize = SerialNative.ShiftLeft(SerialNative.HeaderBytes(1), 8) + SerialNative.HeaderBytes(0)
                    ' Flag bits of HeaderBytes(3). For example, 96 sets bits 32 and 64 but not
                    ' 128, so IsCompressed and TransparentMode are True and IsLastCompressMode is
                    ' False.
                    SerialNative.IsCompressed = (SerialNative.HeaderBytes(3) And 32) <> 0
                    SerialNative.TransparentMode = (SerialNative.HeaderBytes(3) And 64) <> 0
                    SerialNative.IsLastCompressMode = (SerialNative.HeaderBytes(3) And 128) <> 0
                    SerialNative.TimeoutTicks = 0
                    m_bTimedOut = False
                    ' Counting stops once a valid reply is in hand, and the next wait turns it
                    ' back on.
                    m_bCountTimeout = False
                    Exit While
                End If
                If SerialNative.ReceivedCommand = 16 Then
                    SerialNative.TimeoutTicks = 0
                    TrThread_Close()
                    Exit Sub
                End If
            End If
        End While

        If SerialNative.StopRequested Then
            TrThread_Close()
            Exit Sub
        End If

        'Necessariamente deve essere 1024
        SerialNative.BlockSize = 1024
        SerialNative.FileIndex = 0

' Each file starts here, with the FileIndex left by the previous file.
LOOPTOSENDTHEWHOLEFILE:
        If SerialNative.StopRequested Then
            TrThread_Close()
            Exit Sub
        End If

        SerialNative.TransmitCommand = 4
        SerialPortDriver.SplitWord(0)
        ' Set after SplitWord(0), so this byte goes out as 1 in the command-4 frame.
        SerialNative.HeaderBytes(3) = 1
        SerialPortDriver.SendBinaryFrame()

        ' A file that cannot be opened raises HasError with its name and ends the whole session,
        ' not just that file.
        If Not SerialPortDriver.OpenFileToSend(SerialNative.FileIndex) Then
            RaiseEvent HasError("Non riesco a leggere il file passato dal doit " & SerialNative.FileList(SerialNative.FileIndex))
            GoTo ERRFINE
        End If

        RaiseEvent StartFile(SerialNative.FileList(SerialNative.FileIndex))

        ' The opening payload frame of each file goes out with ConfirmCode 107, so the device
        ' replies before any block is streamed.
        SerialNative.ConfirmCode = 107
        SerialNative.ClearReceiveQueue()
        SerialPortDriver.SendPayloadFrame()
        SerialNative.TimeoutTicks = 0
        m_bTimedOut = False
        m_bCountTimeout = True

        While True
            n = SerialPortDriver.ReceiveFrame()
            ' A ReceivedCommand of 5 treats the file as done without streaming it, and 9 brings the
            ' offset to start from. 16, 8 and 7 abort. -1 keeps polling, and any other value goes
            ' to the closing exchange.
            Select Case SerialNative.ReceivedCommand
                Case 5
                    GoTo FATTO
                Case 9
                    GoTo L_RECEIVEOFFSET
                Case 16
                    TrThread_Close()
                    Exit Sub
                Case 8
                    TrThread_Close()
                    Exit Sub
                Case 7
                    TrThread_Close()
                    Exit Sub
                Case -1
                Case Else
                    ' Any unlisted reply closes the current file and skips every file after it.
                    CloseHandle(SerialNative.FileHandle)
                    GoTo L_DICHIARAFATTO
            End Select

            If m_bTimedOut Then
                'BLOCCO
                If SerialNative.TimeoutTicks / 50 >= 6 Then
                    GoTo ERRFINE
                End If
                m_bTimedOut = False
                m_bCountTimeout = True
            End If
        End While

L_RECEIVEOFFSET:
        SerialNative.TimeoutTicks = 0
        m_bTimedOut = False
        m_bCountTimeout = False
        ' The offset in the reply becomes both the read start and the base for progress.
        StartOffset = SerialPortDriver.ComposeWord()
        FirstOffset = StartOffset

L_RESTARTOFFSET:
        While True
            OffsetPointer = StartOffset
            SerialNative.TransmitCommand = 10
            SerialPortDriver.SplitWord(OffsetPointer)
            SerialPortDriver.SendBinaryFrame()
            SerialNative.BlockCount = 0
            BytesSincePause = 0
            ' Move method 0 seeks from the start of the file, and the high part is 0, so the
            ' offset is a 32-bit value.
            SetFilePointer(SerialNative.FileHandle, StartOffset, 0, 0)
            ' With no pause size, input left over from before the restart is dropped here.
            If PacketSize = 0 Then
                SerialNative.ClearReceiveQueue()
            End If

LOOPTOSENDTHEWHOLEFILE2:
            While True
                SerialNative.ReadOffset = OffsetPointer
                ' If each read returns the bytes it got, a 2500-byte file sent from 0 gives
                ' OffsetPointer 1024, 2048 and then 2500, so the third block is marked 104.
                letti = SerialNative.ReadBlocks(0, 1024, True)
                SerialNative.BytesTransferred = SerialNative.BytesTransferred + letti
                SerialNative.BytesInTransmitBuffer = letti
                OffsetPointer = OffsetPointer + SerialNative.BytesInTransmitBuffer
                SerialNative.BlockCount = SerialNative.BlockCount + 1

                If PacketSize > 0 Then
                    BytesSincePause = BytesSincePause + letti
                End If

                ' ConfirmCode 105 is a normal block, 107 asks the device to pause and 104 marks the
                ' last block. The pause comes once the device's buffer is full: with PacketSize 1024
                ' and full 1024-byte reads, after the first block, at 1024 bytes.
                If OffsetPointer = SerialNative.FileSize Then
                    SerialNative.ConfirmCode = 104
                ElseIf PacketSize > 0 And BytesSincePause >= PacketSize Then
                    SerialNative.ConfirmCode = 107
                Else
                    SerialNative.ConfirmCode = 105
                End If

                If SerialNative.BytesInTransmitBuffer >= 0 Then
                    SerialPortDriver.SendPayloadFrame()
                    ' For slow devices with no pause size, each block is followed by a 200 ms
                    ' wait.
                    If PacketSize = 0 And SerialNative.SlowDevice Then
                        Sleep(200)
                    End If
                    RaiseEvent OneBlockDone()
                End If

                ' After the last block, the method waits for a ReceivedCommand of 1 before closing the
                ' file. SlowMode adds 500 ms per poll only when there is no pause size.
                If SerialNative.ConfirmCode = 104 And SerialNative.BytesInTransmitBuffer >= 0 Then
                    SerialNative.TransmitCommand = 11
                    ' The final offset, equal to FileSize, goes with command 11.
                    SerialPortDriver.SplitWord(OffsetPointer)
                    SerialPortDriver.SendHexEncodedFrame()
                    SerialNative.TimeoutTicks = 0
                    m_bTimedOut = False
                    m_bCountTimeout = True

                    While True
                        If SerialNative.StopRequested Then
                            TrThread_Close()
                            Exit Sub
                        End If
                        Sleep(2)
                        If PacketSize = 0 And SlowMode Then
                            Sleep(500)
                        End If

                        n = SerialPortDriver.ReceiveFrame()

                        ' A timeout is checked before the reply, so a command 1 is acted on only
                        ' when no timeout is flagged in that poll.
                        If m_bTimedOut Then
                            'BLOCCO
                            If SerialNative.TimeoutTicks / 50 >= 6 Then
                                GoTo ERRFINE
                            End If
                            m_bTimedOut = False
                            m_bCountTimeout = True
                        Else
                            If SerialNative.ReceivedCommand = 1 Then
                                Exit While
                            End If
                            Sleep(100)
                        End If
                    End While

                    SerialNative.TimeoutTicks = 0
                    m_bTimedOut = False
                    m_bCountTimeout = False
                    ' Leaves the block loop, and the Exit While after it leaves the restart loop,
                    ' so control reaches the ConfirmCode 104 check.
                    Exit While
                End If

                If SerialNative.ConfirmCode = 107 And SerialNative.BytesInTransmitBuffer >= 0 Then
                    SerialNative.TimeoutTicks = 0
                    m_bTimedOut = False
                    m_bCountTimeout = True

                    While True
                        If SerialNative.StopRequested Then
                            TrThread_Close()
                            Exit Sub
                        End If

                        n = SerialPortDriver.ReceiveFrame()

                        If m_bTimedOut Then
                            'BLOCCO
                            If SerialNative.TimeoutTicks / 50 >= 6 Then
                                GoTo ERRFINE
                            End If
                            m_bTimedOut = False
                            m_bCountTimeout = True
                        Else
                            ' ReceivedCommand 3 ends the pause. The byte count since the last pause is
                            ' cleared and the current offset is sent again before streaming goes
                            ' on.
                            If SerialNative.ReceivedCommand = 3 Then
                                BytesSincePause = 0
                                m_bCountTimeout = False
                                SerialNative.TransmitCommand = 10
                                SerialPortDriver.SplitWord(OffsetPointer)
                                SerialPortDriver.SendBinaryFrame()
                                ' The jump resumes reading at OffsetPointer through ReadOffset
                                ' without a new seek, and BlockCount is not reset.
                                GoTo LOOPTOSENDTHEWHOLEFILE2
                            End If
                            Sleep(100)
                        End If
                    End While
                End If

                ' A negative read count leaves both loops, and ConfirmCode is then not 104, so the
                ' session goes to the closing exchange.
                If SerialNative.BytesInTransmitBuffer < 0 Then
                    Exit While
                End If

                ' Between blocks, if the device has sent something, a ReceivedCommand of 9 carries a new
                ' offset and the whole block loop restarts from it.
                If SerialNative.GetInputQueueLength() > 0 Then
                    Sleep(10)
                    n = SerialPortDriver.ReceiveFrame()
                    If SerialNative.ReceivedCommand = 9 Then
                        StartOffset = SerialPortDriver.ComposeWord()
                        ' Progress restarts from the new offset. With FirstOffset 0 and a new
                        ' offset of 4096 it becomes 4096, and with FirstOffset 2048 and a new
                        ' offset of 1024 it is -1024, clamped to 0.
                        SerialNative.BytesTransferred = StartOffset - FirstOffset
                        If SerialNative.BytesTransferred < 0 Then
                            SerialNative.BytesTransferred = 0
                        End If
                        GoTo L_RESTARTOFFSET
                    End If
                End If
            End While
            Exit While
        End While

        ' Only a file whose last block was confirmed is closed and counted here, and the session
        ' moves on to the next file if any are left.
        If SerialNative.ConfirmCode = 104 Then
            CloseHandle(SerialNative.FileHandle)
            RaiseEvent FinishFile(SerialNative.FileList(SerialNative.FileIndex))

            SerialNative.FileIndex = SerialNative.FileIndex + 1
            If SerialNative.FileIndex < SerialNative.FileCount Then
                GoTo LOOPTOSENDTHEWHOLEFILE
            End If
            GoTo L_DICHIARAFATTO
        End If
        GoTo L_DICHIARAFATTO

' Command 5 lands here: the file is closed and reported finished without any block being streamed.
FATTO:
        SerialNative.TimeoutTicks = 0
        m_bTimedOut = False
        m_bCountTimeout = False

        CloseHandle(SerialNative.FileHandle)
        RaiseEvent FinishFile(SerialNative.FileList(SerialNative.FileIndex))

        SerialNative.FileIndex = SerialNative.FileIndex + 1
        If SerialNative.FileIndex < SerialNative.FileCount Then
            GoTo LOOPTOSENDTHEWHOLEFILE
        End If

' The closing request repeats until the device answers with a ReceivedCommand of 8. StopRequested is checked on
' each pass.
L_DICHIARAFATTO:
L_ATTENDICHIUSURA:
        If SerialNative.StopRequested Then
            TrThread_Close()
            Exit Sub
        End If

        Sleep(10)
        SerialNative.TransmitCommand = 8
        SerialPortDriver.SplitWord(0)
        SerialPortDriver.SendHexEncodedFrame()

        If SerialNative.StopRequested Then
            TrThread_Close()
            Exit Sub
        End If

        n = SerialPortDriver.ReceiveFrame()
        ' This exchange has no timeout, so only a reply of 8 or a stop request ends it.
        If SerialNative.ReceivedCommand <> 8 Then
            GoTo L_ATTENDICHIUSURA
        End If

        Sleep(10)
        'Che si è terminato in maniera perfetta, una volta scritto il file con successo
        SerialNative.ReceiveBuffer(0) = 79
        SerialNative.ReceiveBuffer(1) = 79
        SerialNative.WriteChunks(0, 2)
        m_bCountTimeout = False
        ' Both are cleared before FinishTransfer is raised, so its handlers see no transfer in
        ' progress.
        SerialNative.TransferInProgress = False

        m_XferThread = Nothing

        RaiseEvent FinishTransfer()

        Exit Sub

' Every GoTo ERRFINE and every runtime error caught by On Error ends here and closes the thread.
ERRFINE:
        TrThread_Close()
        Exit Sub

    End Sub


End Class
