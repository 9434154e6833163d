' Receives files over the serial link as a state machine that runs until the transfer ends or
' fails. SerialNative.State holds the current phase, 82, 70, 68 or 90. Each pass reads one packet
' with SerialTransfer.ReceivePacket and branches on SerialNative.PacketType. A 70 header opens the
' target file under WorkDir, 68 packets are written out, a 90 closes the file, and in state 90
' either another header starts a new file or a 66 ends the session. All progress and counters live
' in shared SerialNative fields, and every failure or stop leaves through ReleaseTransfer.
' IsRelativeFileName guards received names, TryRetry limits repeated error packets, and
' ValidateTransfer checks settings before a transfer.
Imports System.IO
Imports System.Threading
Imports App.Encoding

Namespace WelleDex
Partial Public Class PocketPC

#Region " Events "
    '#####################################################################################################################
    '# Events
    '#####################################################################################################################
#End Region

    '#####################################################################################################################
    '# Class-related things
    '#####################################################################################################################
#Region " Class-related things "

    ''' <summary>
    ''' Runs the whole receive session on the calling thread and returns only once the session is
    ''' finished, stopped or failed, so callers are expected to run it on a worker.
    ''' </summary>
    Private Sub KermitReceive()
        ' Nothing is touched, and no event is raised, when the port is closed.
        If Not _portOpenValue Then Exit Sub
        If SerialNative.StopRequested Then
            ReleaseTransfer()
            Exit Sub
        End If
        ' Counters and state are reset before the loop so a previous transfer leaves nothing
        ' behind. The machine always starts in state 82, waiting for the sender's init packet.
        SerialNative.CancelSteps = 0
        RaiseEvent DoInit()
        SerialNative.State = 82
        SerialNative.ReceiveAStep = 0
        SerialTransfer.InitializeDefaults()

        Dim i As Integer

        ' Every Continue Do lands here, resetting TimeoutTicks, RetryCount and the ack flag before the
        ' next header is read.
        Do
            If SerialNative.StopRequested Then
                ReleaseTransfer()
                Exit Sub
            End If
            SerialNative.TimeoutTicks = 0
            SerialNative.RetryCount = 0
            _awaitingAck = True

            While True
                If SerialNative.StopRequested Then
                    ReleaseTransfer()
                    Exit Sub
                End If

                Select Case SerialNative.State
                    Case 82 ' = "R"
                        ' ReceiveAStep is zeroed here and never changed in this method, so the 66
                        ' sent on a failed create in state 90 carries zero as its sequence.
                        SerialNative.ReceiveAStep = 0
                        SerialTransfer.ReceivePacket()
                        ' StopRequested is read again after every decode, so a stop requested during the
                        ' decode ends the transfer before the decoded header is acted on.
                        If SerialNative.StopRequested Then
                            ReleaseTransfer()
                            Exit Sub
                        End If
                        Select Case SerialNative.PacketType
                            Case 83 'begin progress
                                ' The init header is read, its flags normalised, and the result
                                ' written back before the reply of type 89, so the acknowledgement
                                ' carries this side's adjusted parameters with the packet's own
                                ' sequence and length.
                                SerialTransfer.ReadHeaderBytes()
                                SerialTransfer.NormalizeFlags()
                                SerialTransfer.WriteHeaderBytes()
                                SerialTransfer.SendPacket(89, SerialNative.PacketSequence, SerialNative.DataLength)
                                _awaitingAck = False
                                SerialNative.State = 70
                                Continue Do
                            Case 69, 78 'E or N
                                ' In the init state an E or N does not call TryRetry, so it never
                                ' counts toward the retry limit; the counters are reset and the
                                ' wait goes on.
                                SerialNative.TimeoutTicks = 0
                                SerialNative.RetryCount = 0
                                _awaitingAck = True
                            Case 66
                                ReleaseTransfer()
                                Exit Sub
                            Case Else
                                If _retryOnTimeout Then
                                    ' This is floating division: with _timeoutTenths at 10 the
                                    ' transfer gives up once TimeoutTicks reaches 60. Retrying on
                                    ' timeout is one-shot, because the flag is cleared below and
                                    ' must be set again before the next retry.
                                    If SerialNative.TimeoutTicks / _timeoutTenths >= 6 Then
                                        ReleaseTransfer()
                                        Exit Sub
                                    End If
                                    _retryOnTimeout = False
                                    _awaitingAck = True
                                    ' Both branches pause 10 ms before polling again, so an idle
                                    ' wait here does not spin; the F, D and Z states have no such
                                    ' pause.
                                    Sleep(10)
                                Else
                                    Sleep(10)
                                End If
                        End Select
                    Case 70 ' = "F"
                        SerialTransfer.ReceivePacket()
                        If SerialNative.StopRequested Then
                            ReleaseTransfer()
                            Exit Sub
                        End If
                        Select Case SerialNative.PacketType
                            Case 70
                                _awaitingAck = False
                                ' Any handle left from earlier is closed before a new file is
                                ' opened; on the first file it still holds whatever value it had
                                ' before.
                                CloseHandle(SerialNative.FileHandle)
                                ' ParseHeader leaves the received name in FilePath. The bare name
                                ' is kept in binaryReceiveFile for events and messages, and
                                ' FilePath becomes the full target, for example WorkDir "W" and
                                ' name "a.txt" give "W" & Messages.GetString(1) & "a.txt".
                                SerialTransfer.ParseHeader()
                                SerialNative.binaryReceiveFile = SerialNative.FilePath
                                SerialNative.FilePath = SerialNative.WorkDir & Messages.GetString(1) & SerialNative.FilePath

                                ' The name is taken from the header and joined under WorkDir, so
                                ' only relative names without dot segments are let through.
                                ' Anything else takes the same path as a failed create.
                                If IsRelativeFileName(SerialNative.binaryReceiveFile) Then
                                    ' The file is opened for writing with share mode 0, so no
                                    ' other handle can share it while the transfer holds it.
                                    SerialNative.FileHandle = CreateFile(SerialNative.FilePath, SerialNative.GenericWrite, 0, 0, SerialNative.CreateAlways, SerialNative.FileAttributeNormal, 0)
                                Else
                                    SerialNative.FileHandle = SerialNative.InvalidHandleValue
                                End If
                                If SerialNative.FileHandle = SerialNative.InvalidHandleValue Then
                                    'we cannot open the file!
                                    RaiseEvent HasError(Messages.GetString(873) & SerialNative.binaryReceiveFile)
                                    ReleaseTransfer()
                                    Exit Sub
                                End If

                                RaiseEvent StartFile(SerialNative.binaryReceiveFile)
                                ' The name's characters are copied byte by byte into
                                ' TransmitBuffer, and the acknowledgement below sends them back
                                ' with the name's length as its data length.
                                For i = 1 To Len(SerialNative.binaryReceiveFile)
                                    SerialNative.TransmitBuffer(i - 1) = CByte(Asc(Mid(SerialNative.binaryReceiveFile, i, 1)))
                                Next

                                ' The receive queue is cleared before acknowledging, so stale
                                ' bytes are not read as the first data packet.
                                SerialNative.ClearReceiveQueue()
                                SerialTransfer.SendPacket(89, SerialNative.PacketSequence, Len(SerialNative.binaryReceiveFile))
                                SerialNative.State = 68
                                Continue Do
                            Case 69, 78 'E or N
                                ' RetryCount is reset only when a packet moves the machine on
                                ' (Continue Do), so consecutive E or N packets in this state
                                ' accumulate toward TryRetry's limit.
                                If Not TryRetry() Then
                                    ReleaseTransfer()
                                    Exit Sub
                                End If
                                ' TimeoutTicks restarts after each accepted retry, but the loop
                                ' stays in the inner While and keeps the same state.
                                SerialNative.TimeoutTicks = 0
                                _awaitingAck = True
                            Case 66
                                ReleaseTransfer()
                                Exit Sub
                            Case Else
                                If _retryOnTimeout Then
                                    If SerialNative.TimeoutTicks / _timeoutTenths >= 6 Then
                                        ReleaseTransfer()
                                        Exit Sub
                                    End If
                                    _retryOnTimeout = False
                                    _awaitingAck = True
                                End If
                        End Select
                    Case 68 ' = "D"
                        SerialTransfer.ReceivePacket()
                        If SerialNative.StopRequested Then
                            ReleaseTransfer()
                            Exit Sub
                        End If
                        Select Case SerialNative.PacketType
                            Case 68
                                _awaitingAck = False
                                ' Each data packet is handed to WriteEncodedOutput before it is
                                ' acknowledged, so the sender sees type 89 only after the block
                                ' has been written.
                                SerialTransfer.WriteEncodedOutput()
                                SerialTransfer.SendPacket(89, SerialNative.PacketSequence, 0)
                                RaiseEvent OneBlockDone()
                                Continue Do
                            ' A 90 closes out the current file: acknowledge, close, then move to
                            ' state 90, where either a new header or the end of the session is
                            ' expected.
                            Case 90
                                _awaitingAck = False
                                SerialTransfer.SendPacket(89, SerialNative.PacketSequence, 0)
                                CloseHandle(SerialNative.FileHandle)
                                ' Marked closed, so a later close does not hit a reused handle.
                                SerialNative.FileHandle = SerialNative.InvalidHandleValue
                                RaiseEvent FinishFile(SerialNative.binaryReceiveFile)
                                SerialNative.State = 90
                                Continue Do
                            ' A 65 is acknowledged with no state change and no file work.
                            Case 65
                                SerialTransfer.SendPacket(89, SerialNative.PacketSequence, 0)
                                Continue Do
                            Case 69, 78 'E or N
                                If Not TryRetry() Then
                                    ReleaseTransfer()
                                    Exit Sub
                                End If
                                SerialNative.TimeoutTicks = 0
                                _awaitingAck = True
                            Case 66
                                ReleaseTransfer()
                                Exit Sub
                            Case Else
                                If _retryOnTimeout Then
                                    If SerialNative.TimeoutTicks / _timeoutTenths >= 6 Then
                                        ReleaseTransfer()
                                        Exit Sub
                                    End If
                                    _retryOnTimeout = False
                                    _awaitingAck = True
                                End If
                        End Select
                    Case 90 ' = "Z"
                        SerialTransfer.ReceivePacket()
                        If SerialNative.StopRequested Then
                            ReleaseTransfer()
                            Exit Sub
                        End If
                        Select Case SerialNative.PacketType
                            Case 70
                                _awaitingAck = False
                                CloseHandle(SerialNative.FileHandle)
                                SerialTransfer.ParseHeader()
                                SerialNative.binaryReceiveFile = SerialNative.FilePath
                                SerialNative.FilePath = SerialNative.WorkDir & Messages.GetString(1) & SerialNative.FilePath

                                ' The same name check and open as in state 70 are repeated here
                                ' for each further file in the session.
                                If IsRelativeFileName(SerialNative.binaryReceiveFile) Then
                                    SerialNative.FileHandle = CreateFile(SerialNative.FilePath, SerialNative.GenericWrite, 0, 0, SerialNative.CreateAlways, SerialNative.FileAttributeNormal, 0)
                                Else
                                    SerialNative.FileHandle = SerialNative.InvalidHandleValue
                                End If
                                If SerialNative.FileHandle = SerialNative.InvalidHandleValue Then
                                    'we cannot open the file!
                                    RaiseEvent HasError(Messages.GetString(873) & SerialNative.binaryReceiveFile)
                                    ' Unlike the first-file path, a failed create here sends a 66
                                    ' to the sender before the transfer is released.
                                    SerialTransfer.SendPacket(66, SerialNative.ReceiveAStep, 0)
                                    ReleaseTransfer()
                                    Exit Sub
                                End If

                                RaiseEvent StartFile(SerialNative.binaryReceiveFile)
                                ' This acknowledgement has zero data length, while the first
                                ' file's acknowledgement in state 70 echoes the name.
                                SerialTransfer.SendPacket(89, SerialNative.PacketSequence, 0)
                                SerialNative.State = 68
                                Continue Do
                            Case 69, 78 'E or N
                                If Not TryRetry() Then
                                    ReleaseTransfer()
                                    Exit Sub
                                End If
                                SerialNative.TimeoutTicks = 0
                                _awaitingAck = True
                            Case 66 ' = "B"
                                SerialTransfer.SendPacket(89, SerialNative.PacketSequence, 0)
                                _awaitingAck = False
                                ' After the final acknowledgement the code waits 100 ms and then
                                ' clears the queue, so trailing bytes from the sender are dropped
                                ' before FinishTransfer is raised.
                                Sleep(100)
                                SerialNative.ClearReceiveQueue()
                                SerialNative.TransferInProgress = False
                                RaiseEvent FinishTransfer()
                                ' Returns without ReleaseTransfer, so no AbortTransfer is raised.
                                ' State 90 is only entered after the D state has closed the file
                                ' handle, and TransferInProgress is cleared just above.
                                Exit Sub
                            Case Else
                                If _retryOnTimeout Then
                                    If SerialNative.TimeoutTicks / _timeoutTenths >= 6 Then
                                        ReleaseTransfer()
                                        Exit Sub
                                    End If
                                    _retryOnTimeout = False
                                    _awaitingAck = True
                                End If
                        End Select
                    ' Any state value other than the four handled returns at once, without
                    ' ReleaseTransfer and without any event.
                    Case Else
                        Exit Sub
                End Select
            End While
        Loop
    End Sub

    ''' <summary>
    ''' Accepts only names that stay under WorkDir once joined to it. It rejects Nothing, any
    ''' colon, rooted paths, and any segment made only of spaces and dots. For example "sub\a.txt"
    ''' passes, while "..\a.txt", "C:a.txt" and "\a.txt" fail. Empty segments from doubled
    ''' separators are skipped, so "a\\b" passes.
    ''' </summary>
    Private Shared Function IsRelativeFileName(ByVal name As String) As Boolean
        If name Is Nothing OrElse name.IndexOf(":"c) >= 0 Then Return False
        Try
            ' IsPathRooted can throw ArgumentException for some malformed names; the catch turns
            ' that into a rejection rather than an error.
            If Path.IsPathRooted(name) Then Return False
        Catch ex As ArgumentException
            Return False
        End Try
        ' Both separator kinds are split on, so "a/../b" is rejected just like "a\..\b".
        For Each part As String In name.Split("\"c, "/"c)
            ' A segment is rejected when trimming spaces and dots leaves nothing, so "..", "." and
            ' " . " all fail, while "a.b" and ".x" pass.
            If part.Length > 0 AndAlso part.Trim(" "c, "."c).Length = 0 Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Raises an error event on every call. The counter is bumped first, so calls 1 to 5 return
    ''' True with the retry message, and the sixth returns False with the give-up message.
    ''' </summary>
    Private Function TryRetry() As Boolean
        SerialNative.RetryCount += 1
        If SerialNative.RetryCount < 6 Then
            RaiseEvent HasError(Messages.GetString(914))
            TryRetry = True
        Else
            RaiseEvent HasError(Messages.GetString(963))
            TryRetry = False
        End If
    End Function

    ''' <summary>
    ''' Cancel messages for the active protocol go out only when StopRequested is set, and AbortTransfer is
    ''' raised only when it is not. A requested stop and a failure are therefore reported
    ''' differently.
    ''' </summary>
    Private Sub ReleaseTransfer()
        ' Any runtime error while sending cancel messages jumps to Release, so the cleanup below
        ' still runs.
        On Error GoTo Release
        If SerialNative.StopRequested Then
            ' The cancel sequence is chosen by protocol family. The XModem and YModem variants
            ' share TableBuilder, ZModem uses SerialPortDriver, and Kermit sends SerialTransfer's
            ' cancel message. Any other protocol sends nothing.
            If _activeProtocol = enumProtocol.pXModemChecksum Or _activeProtocol = enumProtocol.pXModemCRC Or _activeProtocol = enumProtocol.pXModem1K Or _activeProtocol = enumProtocol.pYModem Or _activeProtocol = enumProtocol.pYModemG Then
                TableBuilder.SendCancelSequence()
            ElseIf _activeProtocol = enumProtocol.pZModem Then
                SerialPortDriver.SendCancelSequence()
            ElseIf _activeProtocol = enumProtocol.pKermit Then
                SerialTransfer.SendCancelMessage()
            End If
        End If
Release:
        If Not SerialNative.StopRequested Then
            RaiseEvent AbortTransfer()
        End If
        ' The timer stops counting, as on the finish paths; a stop seen in a reply wait left it on.
        _awaitingAck = False
        ' Clearing TransferInProgress and closing the file handle happen on every release, whether
        ' stopped or failed.
        SerialNative.TransferInProgress = False
        CloseHandle(SerialNative.FileHandle)
        ' Only the reference to the worker thread is dropped here; the thread itself is not
        ' stopped or joined.
        If Not _workerThread Is Nothing Then
            _workerThread = Nothing
        End If
        _workerThread = Nothing
    End Sub

    ''' <summary>
    ''' An empty WorkDir stops the checks at once. Upload files are all checked, so every missing
    ''' or empty one raises its own error.
    ''' </summary>
    Private Function ValidateTransfer() As Boolean
        ' Any runtime error during the checks lands at Invalid and makes the result False.
        On Error GoTo Invalid
        Dim fiTemp As FileInfo
        Dim i As Integer
        ' The result starts True and is only ever lowered. The upload and name checks below keep
        ' going after a failure, so one call can raise several errors.
        ValidateTransfer = True
        ' A WorkDir of only spaces counts as empty, and the message differs for downloads and
        ' other actions.
        If Len(Trim(SerialNative.WorkDir)) = 0 Then
            If Me._currentAction = enumAction.aDownload Then
                RaiseEvent HasError(Messages.GetString(1028))
            Else
                RaiseEvent HasError(Messages.GetString(1139))
            End If
            Return False
        End If
        ' _workDirExists is read as set elsewhere; this method does not look at the disk for the
        ' folder itself.
        If Not _workDirExists Then
            ValidateTransfer = False
            RaiseEvent HasError(Messages.GetString(1246) & _
                SerialNative.WorkDir & Messages.GetString(1271))
            Return False
        End If

        Dim strTempPath As String
        ' One trailing Messages.GetString(1) is stripped so the join below does not repeat it.
        If SerialNative.WorkDir.EndsWith(Messages.GetString(1)) Then
            ' Only one trailing copy of the separator string is removed, for example "W" &
            ' Messages.GetString(1) becomes "W", and a doubled one leaves one copy behind.
            strTempPath = SerialNative.WorkDir.Substring(0, SerialNative.WorkDir.Length - Messages.GetString(1).Length)
        Else
            strTempPath = SerialNative.WorkDir
        End If
        If _currentAction = enumAction.aUpload Then
            ' Each of the first FileCount entries of FileList is joined to the trimmed WorkDir,
            ' and each is checked for existence and then for zero length.
            For i = 0 To SerialNative.FileCount - 1
                Dim strFilePath As String = strTempPath & Messages.GetString(1) & SerialNative.FileList(i)
                If Not File.Exists(strFilePath) Then
                    ValidateTransfer = False
                    RaiseEvent HasError(Messages.GetString(1306) & strFilePath & Messages.GetString(1271))
                Else
                    fiTemp = New FileInfo(strFilePath)
                    If fiTemp.Length = 0 Then
                        ValidateTransfer = False
                        RaiseEvent HasError(Messages.GetString(1306) & strFilePath & Messages.GetString(1327))
                    End If
                    ' A missing file raises only the not-found message, never the empty-file one.
                    fiTemp = Nothing
                End If
            Next
        End If
        ' For the XModem variants a download needs binaryReceiveFile set in advance; a blank or
        ' space-only name fails validation.
        If (_activeProtocol = enumProtocol.pXModemChecksum _
                Or _activeProtocol = enumProtocol.pXModemCRC _
                Or _activeProtocol = enumProtocol.pXModem1K) _
                AndAlso (Len(Trim(SerialNative.binaryReceiveFile)) = 0 And Me._currentAction = enumAction.aDownload) Then
            'ask for a name
            RaiseEvent HasError(Messages.GetString(1350))
            ValidateTransfer = False
        End If
        ' Returns the value built up above; only the early exits return before all checks have
        ' run.
        Exit Function
Invalid:
        Return False
    End Function
#End Region

End Class
End Namespace
