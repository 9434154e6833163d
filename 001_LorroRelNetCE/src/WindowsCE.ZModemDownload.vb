Imports System.Threading

Partial Public Class WindowsCE

#Region " Events "

#End Region

#Region " Single Instance Declarations "


#End Region

#Region " Single Instance Variables "


#End Region

#Region " Single Instance Subroutines and Functions "

    ''' <summary>
    ''' Receives files over the serial link by branching on SerialNative.ReceivedCommand: a first
    ''' loop waits for the sender's opening frame and answers it, then a second loop handles file
    ''' headers, data blocks, end of file and the closing exchange until the sender finishes, or an
    ''' error, a stop request or a timeout sends control to GOTO_QUIT.
    ''' </summary>
    Private Sub LorroRelReceiverStart()
        Dim BytesReceived As Integer
        Dim BlockResult, Size, ReadResult, EndOffset As Integer
        ' Every runtime error jumps to GOTO_QUIT, which calls TrThread_Close; the normal end after
        ' command 8 is the only path that leaves without it.
        On Error GoTo GOTO_QUIT
        If SerialNative.StopRequested Then GoTo GOTO_QUIT
        SerialNative.TimeoutTicks = 0
        m_bTimedOut = False
        ' Each wait below gives up once TimeoutTicks reaches 300 (300 / 50 = 6) while m_bTimedOut
        ' is set; below that it clears m_bTimedOut and keeps waiting.
        m_bCountTimeout = True
        RaiseEvent DoInit()
        Do
            If SerialNative.StopRequested Then GoTo GOTO_QUIT
            ReadResult = SerialPortDriver.ReceiveFrame()
            Select Case SerialNative.ReceivedCommand
                ' Command 0 is answered with command 1. The header is zeroed first,
                ' SplitWord(1024) runs, and byte 3 is set to 71 last, so it holds 71 whatever
                ' SplitWord left there; then the first loop ends.
                Case 0
                    m_bCountTimeout = False
                    SerialNative.HeaderBytes(3) = 0
                    SerialNative.HeaderBytes(2) = 0
                    SerialNative.HeaderBytes(1) = 0
                    SerialNative.HeaderBytes(0) = 0
                    SerialPortDriver.SplitWord(1024)
                    SerialNative.HeaderBytes(3) = 71
                    SerialNative.TransmitCommand = 1
                    SerialPortDriver.SendHexEncodedFrame()
                    Exit Do
                ' Command 2 gets a command 3 reply built with SplitWord(0), the timeout restarts,
                ' and the loop keeps waiting for command 0.
                Case 2
                    m_bCountTimeout = False
                    SerialPortDriver.SplitWord(0)
                    SerialNative.TransmitCommand = 3
                    SerialPortDriver.SendHexEncodedFrame()
                    SerialNative.TimeoutTicks = 0
                    m_bTimedOut = False
                    m_bCountTimeout = True
                    Sleep(10)
                ' Command 16 quits here without clearing StopRequested, unlike the command 16
                ' branches further down.
                Case 16
                    GoTo GOTO_QUIT
                ' Any other command only checks the timeout and waits 10 ms.
                Case Else
                    If m_bTimedOut Then
                        If (SerialNative.TimeoutTicks / 50) >= 6 Then GoTo GOTO_QUIT
                        m_bTimedOut = False
                        m_bCountTimeout = True
                        Sleep(10)
                    Else
                        Sleep(10)
                    End If
            End Select
        Loop
        ' Each pass restarts the timeout and waits for the next frame; the inner loop is left by
        ' Exit Do after a file header, after a data run, or after command 2, and the outer loop
        ' then waits again.
        Do
            SerialNative.TimeoutTicks = 0
            m_bTimedOut = False
            m_bCountTimeout = True
            Do
                If SerialNative.StopRequested Then GoTo GOTO_QUIT
                ReadResult = SerialPortDriver.ReceiveFrame()
                ' Results -1 and -2 from ReceiveFrame are treated as no frame, so only the timeout
                ' is checked; without a timeout the loop tries again at once.
                If ReadResult = -1 Or ReadResult = -2 Then
                    If m_bTimedOut Then
                        If (SerialNative.TimeoutTicks / 50) >= 6 Then GoTo GOTO_QUIT
                        m_bTimedOut = False
                        m_bCountTimeout = True
                        Sleep(100)
                    End If
                Else
                    Select Case SerialNative.ReceivedCommand
                        Case 4
                            SerialNative.TimeoutTicks = 0
                            m_bTimedOut = False
                            m_bCountTimeout = False
                            ' UseChecksum chooses which reader parses the block that follows the
                            ' command 4 frame.
                            If SerialNative.UseChecksum Then
                                BlockResult = SerialPortDriver.ReadFrameWithChecksum()
                            Else
                                BlockResult = SerialPortDriver.ReadPayloadFrame()
                            End If
                            ' Only a header block ending with result 363 is accepted; any other
                            ' result ends the transfer through the GoTo below.
                            If BlockResult = 363 Then
                                SerialPortDriver.ParseFileHeader()
                                SerialNative.binaryReceiveFile = SerialNative.FilePath
                                ' The received name is checked before WorkDir is prefixed, so a
                                ' name with a segment such as ".." is refused before any file is
                                ' created; binaryReceiveFile keeps the bare name for the events.
                                If Not StaysInsideDataFolder(SerialNative.FilePath) Then
                                    RaiseEvent HasError(Messages.GetString(873) & SerialNative.binaryReceiveFile)
                                    GoTo GOTO_QUIT
                                End If
                                SerialNative.FilePath = SerialNative.WorkDir & Messages.GetString(1) & SerialNative.FilePath
                                ' GENERIC_WRITE (&H40000000) with creation disposition 2
                                ' (CREATE_ALWAYS) creates the file or truncates an existing one.
                                SerialNative.FileHandle = CreateFile(SerialNative.FilePath, &H40000000, 0, 0, 2, 128, 0)
                                If SerialNative.FileHandle = -1 Then
                                    RaiseEvent HasError(Messages.GetString(873) & SerialNative.binaryReceiveFile)
                                    CloseHandle(SerialNative.FileHandle)
                                    GoTo GOTO_QUIT
                                End If
                                RaiseEvent StartFile(SerialNative.binaryReceiveFile)
                                Size = CInt(SerialNative.FileSize / 1024)
                                If (SerialNative.FileSize Mod 1024) <> 0 Then Size = Size + 1
                                ' Command 9 is sent with the value 0; from here BytesReceived
                                ' counts the bytes written to this file and is sent back after
                                ' each 363 block.
                                SerialNative.TransmitCommand = 9
                                BytesReceived = 0
                                SerialPortDriver.SplitWord(BytesReceived)
                                SerialPortDriver.SendHexEncodedFrame()
                                SerialNative.Checksum = 0
                                Exit Do
                            End If
                            GoTo GOTO_QUIT
                        Case 10
                            SerialNative.TimeoutTicks = 0
                            m_bTimedOut = False
                            m_bCountTimeout = True
                            ' Reads blocks until one closes the run: 361 is written with no reply,
                            ' 363 is written and answered with command 3 and the byte count, 360
                            ' is written and followed by a frame read; any other result only
                            ' checks for command 16 and the timeout.
                            Do
                                If SerialNative.StopRequested Then GoTo GOTO_QUIT
                                If SerialNative.UseChecksum Then
                                    BlockResult = SerialPortDriver.ReadFrameWithChecksum()
                                Else
                                    BlockResult = SerialPortDriver.ReadPayloadFrame()
                                End If
                                If SerialNative.StopRequested Then GoTo GOTO_QUIT
                                If BlockResult = 361 Then
                                    m_bCountTimeout = False
                                    SerialNative.OldBytesTransferred = SerialNative.BytesTransferred
                                    SerialPortDriver.WriteReceivedBlock()
                                    ' BytesReceived counts this file only and is reset at each
                                    ' header, while BytesTransferred is not reset anywhere in this
                                    ' method, so it keeps growing across the files of one session.
                                    BytesReceived = BytesReceived + SerialNative.ReceivedByteCount
                                    SerialNative.BytesTransferred = SerialNative.BytesTransferred + SerialNative.ReceivedByteCount
                                    RaiseEvent OneBlockDone()
                                    SerialNative.TimeoutTicks = 0
                                    m_bCountTimeout = True
                                ElseIf BlockResult = 363 Then
                                    m_bCountTimeout = False
                                    SerialNative.OldBytesTransferred = SerialNative.BytesTransferred
                                    SerialPortDriver.WriteReceivedBlock()
                                    BytesReceived = BytesReceived + SerialNative.ReceivedByteCount
                                    SerialNative.BytesTransferred = SerialNative.BytesTransferred + SerialNative.ReceivedByteCount
                                    RaiseEvent OneBlockDone()
                                    ' E.g. after blocks of 1024 and 476 bytes, the command 3 reply
                                    ' carries 1500.
                                    SerialNative.TransmitCommand = 3
                                    SerialPortDriver.SplitWord(BytesReceived)
                                    SerialPortDriver.SendHexEncodedFrame()
                                    Exit Do
                                ElseIf BlockResult = 360 Then
                                    m_bCountTimeout = False
                                    SerialNative.OldBytesTransferred = SerialNative.BytesTransferred
                                    SerialPortDriver.WriteReceivedBlock()
                                    BytesReceived = BytesReceived + SerialNative.ReceivedByteCount
                                    SerialNative.BytesTransferred = SerialNative.BytesTransferred + SerialNative.ReceivedByteCount
                                    RaiseEvent OneBlockDone()
                                    ' Command 11 after a 360 block ends the file: the handle is
                                    ' closed, FinishFile is raised and command 1 is sent with
                                    ' value 0, then control returns to the outer loop for the next
                                    ' header or the closing frame; any other frame keeps the data
                                    ' loop reading.
                                    BlockResult = SerialPortDriver.ReceiveFrame()
                                    If SerialNative.ReceivedCommand = 11 Then
                                        EndOffset = SerialPortDriver.ComposeWord()
                                        CloseHandle(SerialNative.FileHandle)
                                        RaiseEvent FinishFile(SerialNative.binaryReceiveFile)
                                        SerialPortDriver.SplitWord(0)
                                        SerialNative.TransmitCommand = 1
                                        SerialPortDriver.SendHexEncodedFrame()
                                        SerialNative.TimeoutTicks = 0
                                        m_bCountTimeout = True
                                        Exit Do
                                    End If
                                    SerialNative.TimeoutTicks = 0
                                    m_bCountTimeout = True
                                Else
                                    ' Command 16 clears StopRequested before quitting.
                                    If SerialNative.ReceivedCommand = 16 Then
                                        SerialNative.StopRequested = False
                                        GoTo GOTO_QUIT
                                    End If
                                    If m_bTimedOut Then
                                        If (SerialNative.TimeoutTicks / 50) >= 6 Then GoTo GOTO_QUIT
                                        m_bTimedOut = False
                                        m_bCountTimeout = True
                                    End If
                                End If
                            Loop
                            ' Leaving the data loop also leaves the frame loop, so the outer loop
                            ' restarts the timeout before the next frame.
                            Exit Do
                        ' Command 8 is echoed with value 0, and the transfer counts as finished
                        ' only when the next two filtered bytes are both 79 ('O'); anything else
                        ' quits through GOTO_QUIT.
                        Case 8
                            SerialNative.TimeoutTicks = 0
                            m_bTimedOut = False
                            m_bCountTimeout = False
                            Sleep(10)
                            SerialNative.TransmitCommand = 8
                            SerialPortDriver.SplitWord(0)
                            SerialPortDriver.SendHexEncodedFrame()
                            ReadResult = SerialPortDriver.ReadFilteredByte()
                            If ReadResult <> 79 Then GoTo GOTO_QUIT
                            ReadResult = SerialPortDriver.ReadFilteredByte()
                            If ReadResult <> 79 Then GoTo GOTO_QUIT
                            m_bCountTimeout = False
                            ' This successful end clears TransferInProgress and m_XferThread
                            ' itself instead of calling TrThread_Close.
                            SerialNative.TransferInProgress = False
                            m_XferThread = Nothing
                            RaiseEvent FinishTransfer()
                            Exit Sub
                        Case 16
                            SerialNative.StopRequested = False
                            GoTo GOTO_QUIT
                        ' Command 2 is answered as in the first loop, then the frame loop is left.
                        Case 2
                            m_bCountTimeout = False
                            SerialPortDriver.SplitWord(0)
                            SerialNative.TransmitCommand = 3
                            SerialPortDriver.SendHexEncodedFrame()
                            SerialNative.TimeoutTicks = 0
                            m_bTimedOut = False
                            m_bCountTimeout = True
                            Sleep(10)
                            Exit Do
                        Case Else
                            If m_bTimedOut Then
                                If (SerialNative.TimeoutTicks / 50) >= 6 Then GoTo GOTO_QUIT
                                m_bTimedOut = False
                                m_bCountTimeout = True
                            End If
                    End Select
                End If
            Loop
        Loop
GOTO_QUIT:
        TrThread_Close()
        Exit Sub
    End Sub

    ''' <summary>
    ''' Returns False for Nothing and for any name with a segment, split at both slash kinds, that
    ''' contains ".." and consists only of dots and spaces, such as "..", "..." or ". ..". "a..b"
    ''' passes, and an empty name gives one empty segment and passes.
    ''' </summary>
    Private Shared Function StaysInsideDataFolder(ByVal name As String) As Boolean
        If name Is Nothing Then Return False
        For Each part As String In name.Split(New Char() {"\"c, "/"c})
            If part.IndexOf("..") >= 0 AndAlso part.Trim(New Char() {" "c, "."c}).Length = 0 Then Return False
        Next
        Return True
    End Function

#End Region

End Class
