' Receives files over the serial link as a loop over four states (R, F, D, Z).
' SerialTransfer.ReceivePacket fills the shared SerialNative fields (PacketType, PacketSequence,
' FilePath, FileHandle), and each branch answers with SendPacket, moves State on and reports
' progress through the class's events. Every abnormal end goes through TrThread_Close, which sends
' a cancel for the current protocol when a stop was requested, raises AbortTransfer otherwise, and
' closes the file handle. m_bCountTimeout switches tick counting on and off, while m_bTimedOut and
' TimeoutTicks are only read and reset here to decide when to give up. GetFilenames is a separate
' check of the working directory and file list that returns False on any problem.
Imports System.Threading

Partial Public Class WindowsCE

    ''' <summary>
    ''' Precondition for GetFilenames: while it is False, GetFilenames raises a "missing" error
    ''' naming WorkDir and returns False.
    ''' </summary>
    Dim _WorkDirExists As Boolean



    ''' <summary>
    ''' Receives one or more files by looping over State. A packet that moves the transfer forward
    ''' jumps to KReceiveAgain, a bad or missing packet stays in the loop, and any fatal case goes
    ''' to TransExit. Only a type 66 packet in state Z ends normally, raising FinishTransfer without
    ''' calling TrThread_Close.
    ''' </summary>
    Private Sub KermitReceive()
        Dim kt As Integer
        Dim sRemoteFilename As String

        ' Returns with no event when the port is not wanted open (PortOpen).
        If Not m_PortOpen Then Exit Sub
        ' A stop requested before the start skips DoInit but still goes through TrThread_Close, so
        ' the cancel is sent and the handle closed.
        If SerialNative.StopRequested Then GoTo TransExit
        SerialNative.CancelSteps = 0
        RaiseEvent DoInit()

        ' Every transfer begins in state R, waiting for packet type 83, and the defaults are
        ' loaded before the first packet is read.
        SerialNative.State = 82 'R
        SerialNative.ReceiveAStep = 0
        SerialTransfer.InitializeDefaults()

' Every accepted packet jumps back here, so RetryCount only counts consecutive bad packets since
' the last good one.
KReceiveAgain:
        If SerialNative.StopRequested Then GoTo TransExit
        SerialNative.TimeoutTicks = 0
        SerialNative.RetryCount = 0
        m_bCountTimeout = True
        While True
            If SerialNative.StopRequested Then GoTo TransExit
            Select Case SerialNative.State
                Case 82 'R
                    SerialNative.ReceiveAStep = 0
                    SerialTransfer.ReceivePacket()
                    If SerialNative.StopRequested Then GoTo TransExit
                    ' Type 83 carries the sender's header. It is read, normalized and written back
                    ' into the buffer, so the type 89 acknowledgement returns DataLength bytes of
                    ' the adjusted header before the state moves to F.
                    If (SerialNative.PacketType = 83) Then
                        SerialTransfer.ReadHeaderBytes()
                        SerialTransfer.NormalizeFlags()
                        SerialTransfer.WriteHeaderBytes()
                        SerialTransfer.SendPacket(89, SerialNative.PacketSequence, SerialNative.DataLength)
                        m_bCountTimeout = False
                        SerialNative.State = 70 'F
                        GoTo KReceiveAgain
                    ElseIf ((SerialNative.PacketType = 69) Or (SerialNative.PacketType = 78)) Then
                        ' In state R these packet types only restart the timeout. Unlike in states
                        ' F, D and Z, they do not go through CheckErrors, so they never count
                        ' toward the retry limit.
                        SerialNative.TimeoutTicks = 0
                        SerialNative.RetryCount = 0
                        m_bCountTimeout = True
                    ElseIf (SerialNative.PacketType = 66) Then
                        GoTo TransExit
                    Else
                        ' With no packet and no timeout flagged, the loop simply polls every 10
                        ' ms. When a timeout is flagged, the flag is cleared and counting resumes
                        ' until the limit is reached.
                        If (m_bTimedOut) Then
                            ' Floating division, so this gives up once TimeoutTicks reaches
                            ' 300.
                            If SerialNative.TimeoutTicks / 50 >= 6 Then GoTo TransExit
                            m_bTimedOut = False
                            m_bCountTimeout = True
                            Sleep(10)
                        Else
                            Sleep(10)
                        End If
                    End If
                Case 70 'F
                    SerialTransfer.ReceivePacket()
                    If SerialNative.StopRequested Then GoTo TransExit
                    If (SerialNative.PacketType = 70) Then
                        m_bCountTimeout = False
                        ' Any handle still open from an earlier file is closed before FileHandle is
                        ' overwritten.
                        CloseHandle(SerialNative.FileHandle)
                        ' ParseHeader leaves the remote name in FilePath. It is kept in
                        ' binaryReceiveFile for the events and the echo below before FilePath
                        ' becomes the local path.
                        SerialTransfer.ParseHeader()
                        SerialNative.binaryReceiveFile = SerialNative.FilePath
                        sRemoteFilename = SerialNative.FilePath
                        ' The name is joined to WorkDir with the separator slot, the one XferWorkDir
                        ' strips.
                        SerialNative.FilePath = SerialNative.WorkDir & Messages.GetString(110) & SerialNative.FilePath
                        ' A remote name holding a backslash or slash is refused, so every file is
                        ' created in WorkDir; the refusal takes the same path as a failed
                        ' CreateFile.
                        If IsPlainFileName(SerialNative.binaryReceiveFile) Then
                            SerialNative.FileHandle = CreateFile(SerialNative.FilePath, &H40000000, 0, 0, 2, 128, 0)
                        Else
                            SerialNative.FileHandle = -1
                        End If
                        ' Unlike the same failure in state Z, nothing is sent to the remote here
                        ' before stopping.
                        If SerialNative.FileHandle = -1 Then
                            RaiseEvent HasError("Can not create file: " & SerialNative.binaryReceiveFile)
                            GoTo TransExit
                        End If
                        RaiseEvent StartFile(SerialNative.binaryReceiveFile)
                        ' The remote name is copied one byte per character into TransmitBuffer
                        ' from index 0, so the acknowledgement echoes it. For a 5-character name,
                        ' indexes 0 to 4 are filled and SendPacket is given length 5.
                        For kt = 1 To Len(SerialNative.binaryReceiveFile)
                            SerialNative.TransmitBuffer(kt - 1) = CByte(Asc(Mid(SerialNative.binaryReceiveFile, kt, 1)))
                        Next
                        ' Pending input is discarded before the reply, so bytes that arrived
                        ' before this acknowledgement are not read as data in state D.
                        SerialNative.ClearReceiveQueue()
                        SerialTransfer.SendPacket(89, SerialNative.PacketSequence, Len(SerialNative.binaryReceiveFile))
                        SerialNative.State = 68 'D
                        GoTo KReceiveAgain
                    ElseIf ((SerialNative.PacketType = 69) Or (SerialNative.PacketType = 78)) Then
                        ' CheckErrors counts this as one more bad packet. RetryCount is not reset
                        ' here, so the sixth consecutive bad packet since the last accepted one
                        ' ends the transfer.
                        If Not CheckErrors() Then GoTo TransExit
                        SerialNative.TimeoutTicks = 0
                        m_bCountTimeout = True
                    ElseIf (SerialNative.PacketType = 66) Then
                        GoTo TransExit
                    ElseIf (m_bTimedOut) Then
                        If SerialNative.TimeoutTicks / 50 >= 6 Then GoTo TransExit
                        m_bTimedOut = False
                        m_bCountTimeout = True
                    End If
                Case 68 'D
                    SerialTransfer.ReceivePacket()
                    If SerialNative.StopRequested Then GoTo TransExit
                    ' Each data packet is written to the open file before it is acknowledged, and
                    ' the state stays D. The jump only resets the retry and timeout counters.
                    If (SerialNative.PacketType = 68) Then
                        m_bCountTimeout = False
                        SerialTransfer.WriteEncodedOutput()
                        SerialTransfer.SendPacket(89, SerialNative.PacketSequence, 0)
                        RaiseEvent OneBlockDone()
                        GoTo KReceiveAgain
                    ElseIf (SerialNative.PacketType = 90) Then
                        m_bCountTimeout = False
                        SerialTransfer.SendPacket(89, SerialNative.PacketSequence, 0)
                        CloseHandle(SerialNative.FileHandle)
                        ' Marked closed, so a later close does not hit a reused handle.
                        SerialNative.FileHandle = -1
                        RaiseEvent FinishFile(SerialNative.binaryReceiveFile)
                        SerialNative.State = 90 'Z
                        GoTo KReceiveAgain
                    ElseIf (SerialNative.PacketType = 65) Then
                        SerialTransfer.SendPacket(89, SerialNative.PacketSequence, 0)
                        GoTo KReceiveAgain
                    ElseIf ((SerialNative.PacketType = 69) Or (SerialNative.PacketType = 78)) Then
                        If Not CheckErrors() Then GoTo TransExit
                        SerialNative.TimeoutTicks = 0
                        m_bCountTimeout = True
                    ElseIf (SerialNative.PacketType = 66) Then
                        GoTo TransExit
                    ElseIf (m_bTimedOut) Then
                        If SerialNative.TimeoutTicks / 50 >= 6 Then GoTo TransExit
                        m_bTimedOut = False
                        m_bCountTimeout = True
                    End If
                Case 90 'Z
                    SerialTransfer.ReceivePacket()
                    If SerialNative.StopRequested Then GoTo TransExit
                    ' A further file header is handled as in state F, except that the
                    ' acknowledgement carries no data and the receive queue is not cleared.
                    If (SerialNative.PacketType = 70) Then
                        m_bCountTimeout = False
                        CloseHandle(SerialNative.FileHandle)
                        SerialTransfer.ParseHeader()
                        SerialNative.binaryReceiveFile = SerialNative.FilePath
                        SerialNative.FilePath = SerialNative.WorkDir & Messages.GetString(110) & SerialNative.FilePath
                        If IsPlainFileName(SerialNative.binaryReceiveFile) Then
                            SerialNative.FileHandle = CreateFile(SerialNative.FilePath, &H40000000, 0, 0, 2, 128, 0)
                        Else
                            SerialNative.FileHandle = -1
                        End If
                        If SerialNative.FileHandle = -1 Then
                            RaiseEvent HasError("Can not create file: " & SerialNative.binaryReceiveFile)
                            ' Here a failure also sends type 66 to the remote, with ReceiveAStep
                            ' as the sequence, before stopping.
                            SerialTransfer.SendPacket(66, SerialNative.ReceiveAStep, 0)
                            GoTo TransExit
                        End If
                        RaiseEvent StartFile(SerialNative.binaryReceiveFile)
                        SerialTransfer.SendPacket(89, SerialNative.PacketSequence, 0)
                        SerialNative.State = 68 'D
                        GoTo KReceiveAgain
                    ElseIf ((SerialNative.PacketType = 69) Or (SerialNative.PacketType = 78)) Then
                        If Not CheckErrors() Then GoTo TransExit
                        SerialNative.TimeoutTicks = 0
                        m_bCountTimeout = True
                    ElseIf (SerialNative.PacketType = 66) Then
                        SerialTransfer.SendPacket(89, SerialNative.PacketSequence, 0)
                        m_bCountTimeout = False
                        Sleep(100)
                        SerialNative.ClearReceiveQueue()
                        SerialNative.TransferInProgress = False
                        RaiseEvent FinishTransfer()
                        Exit Sub
                    ElseIf (m_bTimedOut) Then
                        If SerialNative.TimeoutTicks / 50 >= 6 Then GoTo TransExit
                        m_bTimedOut = False
                        m_bCountTimeout = True
                    End If
                ' A State outside the four above returns with no event and no cleanup.
                Case Else
                    Exit Sub
            End Select
        End While
TransExit:
        TrThread_Close()
    End Sub
    ''' <summary>
    ''' Refuses Nothing and any name holding a backslash or forward slash. It checks the remote
    ''' name, not the joined local path.
    ''' </summary>
    Private Function IsPlainFileName(ByVal name As String) As Boolean
        If name Is Nothing Then Return False
        Return name.IndexOfAny(New Char() {"\"c, "/"c}) < 0
    End Function
    ''' <summary>
    ''' Only counts and reports: it increments RetryCount, raises HasError and sends nothing itself.
    ''' It returns True for counts 1 to 5 and False from 6 on, and the caller stops on False.
    ''' </summary>
    Private Function CheckErrors() As Boolean
        SerialNative.RetryCount = SerialNative.RetryCount + 1

        If SerialNative.RetryCount < 6 Then
            RaiseEvent HasError("Wrong checksum or crc, Send <NAK> for retry...")
            CheckErrors = True
        Else
            RaiseEvent HasError("Has Wrong checksum or crc! Send <CAN> for stop...")
            CheckErrors = False
        End If
    End Function
    ''' <summary>
    ''' Common exit for KermitReceive. On a requested stop it calls the cancel helper matching
    ''' m_enumProtocol, and any error there jumps straight to the cleanup, so the flags and handle
    ''' are still reset. AbortTransfer is raised only when no stop was requested, as for refusals,
    ''' retry limits and timeouts.
    ''' </summary>
    Private Sub TrThread_Close()
        On Error GoTo TransExit
        If SerialNative.StopRequested Then
            Select Case m_enumProtocol
                Case enumProtocol.pXModemChecksum, enumProtocol.pXModemCRC, enumProtocol.pXModem1K, enumProtocol.pYModem, enumProtocol.pYModemG
                    TableBuilder.SendCancelSequence()
                Case enumProtocol.pZModem
                    SerialPortDriver.SendCancelSequence()
                Case enumProtocol.pKermit
                    SerialTransfer.SendCancelMessage()
            End Select

        End If
TransExit:
        If Not SerialNative.StopRequested Then RaiseEvent AbortTransfer()
        ' The timer stops counting, as on the finish paths; a stop seen in a reply wait left it on.
        m_bCountTimeout = False
        SerialNative.TransferInProgress = False
        ' FileHandle may already be -1 if the last file finished before the exit.
        CloseHandle(SerialNative.FileHandle)
        If (Not m_XferThread Is Nothing) Then m_XferThread = Nothing
        m_XferThread = Nothing
    End Sub
    ''' <summary>
    ''' Checks the settings before a transfer, raising HasError for each problem and returning
    ''' False. The On Error handler also turns any exception into False.
    ''' </summary>
    Private Function GetFilenames() As Boolean
        On Error GoTo FNError
        GetFilenames = True
        ' A blank WorkDir returns 0, which converts to False; both branches raise the same
        ' message.
        If (Len(Trim(SerialNative.WorkDir)) = 0) Then
            If m_enumState = enumAction.aDownload Then
                RaiseEvent HasError("Please input a known Filename")
            Else
                RaiseEvent HasError("Please input a known Filename")
            End If
            Return 0
        End If
        If (Not _WorkDirExists) Then
            GetFilenames = False
            RaiseEvent HasError("Filename: '" & SerialNative.WorkDir & "' missing!")
            Return 0
        End If
        Dim FNTrim As String
        ' One trailing separator (slot 110, as in the join below) is dropped.
        If (SerialNative.WorkDir.EndsWith(Messages.GetString(110))) Then
            ' Example: when WorkDir ends with the separator, that many characters are cut off, so
            ' the join below adds exactly one separator.
            FNTrim = SerialNative.WorkDir.Substring(0, SerialNative.WorkDir.Length - Messages.GetString(110).Length)
        Else
            FNTrim = SerialNative.WorkDir
        End If

        If m_enumState = enumAction.aUpload Then
            ' Each listed file from index 0 to FileCount - 1 is checked, and the loop does not
            ' stop at the first problem, so every missing or empty file gets its own error before
            ' False is returned.
            For i As Integer = 0 To SerialNative.FileCount - 1
                Dim f As String = FNTrim & Messages.GetString(110) & SerialNative.FileList(i)
                If (Not System.IO.File.Exists(f)) Then
                    GetFilenames = False
                    RaiseEvent HasError("File:" & f & " can not found!")

                Else
                    Dim FInfo As New System.IO.FileInfo(f)
                    If FInfo.Length = 0 Then
                        GetFilenames = False
                        RaiseEvent HasError("File:" & f & "is an Empty File!")
                    End If
                    FInfo = Nothing

                End If
            Next
        End If
        ' For the three XModem variants, a download also needs binaryReceiveFile to be non-blank.
        If (m_enumProtocol = enumProtocol.pXModemChecksum) Or (m_enumProtocol = enumProtocol.pXModemCRC) Or (m_enumProtocol = enumProtocol.pXModem1K) Then
            If (Len(Trim(SerialNative.binaryReceiveFile)) = 0) And (m_enumState = enumAction.aDownload) Then
                RaiseEvent HasError("Please input the Filename for saving on the remote computer!")
                GetFilenames = False
            End If
        End If
        Return GetFilenames
FNError:
        Return False
    End Function

End Class
