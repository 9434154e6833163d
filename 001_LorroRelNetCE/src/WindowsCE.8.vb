Imports System.Threading

Partial Public Class WindowsCE
    Dim _DataReady As Boolean

    Dim _Action As enumAction
    Dim _Protocol As enumProtocol
    Dim _HasFile As Boolean
    Dim TrThread As Thread
    Dim IsStart As Boolean
    Dim _ForceXmodemG As Boolean

    Private Declare Auto Function CreateFile Lib "coredll.dll" (ByVal _
    lpFileName As String, ByVal dwDesiredAccess As Int32, ByVal _
    dwShareMode As Int32, ByVal lpSecurityAttributes As Int32, _
    ByVal dwCreationDisposition As Int32, ByVal dwFlagsAndAttributes _
    As Int32, ByVal hTemplateFile As Int32) As Int32
    Private Declare Function CloseHandle Lib "coredll.dll" (ByVal _
    hObject As Int32) As Boolean
    Private Declare Sub Sleep Lib "coredll.dll" (ByVal _
    dwMilliseconds As Int32)


    Private Sub RealTransfer()
        Dim kt As Integer
        Dim sZipFilename As String

        ' Returns with no event when no data is ready.
        If Not _DataReady Then Exit Sub
        If Stopping Then GoTo TransExit
        WaitingTimes = 0
        RaiseEvent DoInit()

        KState = 82 'R
        KSeq = 0
        modKermit.ResetReceive()

' Every accepted packet jumps back here, so ErrorCount only counts consecutive bad packets since
' the last good one.
KReceiveAgain:
        If Stopping Then GoTo TransExit
        TotalWaitingTimes = 0
        ErrorCount = 0
        IsStart = True
        While True
            If Stopping Then GoTo TransExit
            Select Case KState
                Case 82 'R
                    KSeq = 0
                    modKermit.ReceivePacket()
                    If Stopping Then GoTo TransExit
                    ' Packet types are ASCII codes: 83 'S', 69 'E', 78 'N', 66 'B', 70 'F', 68
                    ' 'D', 90 'Z', 65 'A', and 89 'Y' is the ACK sent back.
                    If (KType = 83) Then
                        modKermit.ParseSendInit()
                        modKermit.SetParameters()
                        modKermit.MakeSendInitReply()
                        modKermit.SendPacket(89, ZKsum, ByteOrWordLen)
                        IsStart = False
                        KState = 70 'F
                        GoTo KReceiveAgain
                    ElseIf ((KType = 69) Or (KType = 78)) Then
                        TotalWaitingTimes = 0
                        ErrorCount = 0
                        IsStart = True
                    ElseIf (KType = 66) Then
                        GoTo TransExit
                    Else
                        If (_ForceXmodemG) Then
                            ' Floating division, so this gives up once TotalWaitingTimes reaches
                            ' 300.
                            If TotalWaitingTimes / 50 >= 6 Then GoTo TransExit
                            _ForceXmodemG = False
                            IsStart = True
                            Sleep(10)
                        Else
                            Sleep(10)
                        End If
                    End If
                Case 70 'F
                    modKermit.ReceivePacket()
                    If Stopping Then GoTo TransExit
                    If (KType = 70) Then
                        IsStart = False
                        ' Any handle still open from an earlier file is closed before fp is
                        ' overwritten.
                        CloseHandle(fp)
                        modKermit.DecodeFilename()
                        FilenameOnRemote = ReceivedFilename
                        sZipFilename = ReceivedFilename
                        ' Filename is a prefix joined with a dot, e.g. "\Temp\rx" and remote
                        ' "a.txt" give "\Temp\rx.a.txt".
                        ReceivedFilename = Filename & "." & ReceivedFilename
                        ' A remote name holding a backslash or slash is refused, so every file is
                        ' created beside Filename; the refusal takes the same path as a failed
                        ' CreateFile.
                        If IsPlainFileName(FilenameOnRemote) Then
                            ' Win32 values: GENERIC_WRITE, no sharing, CREATE_ALWAYS (an existing
                            ' file is overwritten) and FILE_ATTRIBUTE_NORMAL; -1 is
                            ' INVALID_HANDLE_VALUE.
                            fp = CreateFile(ReceivedFilename, &H40000000, 0, 0, 2, 128, 0)
                        Else
                            fp = -1
                        End If
                        If fp = -1 Then
                            RaiseEvent HasError("Can not create file: " & FilenameOnRemote)
                            GoTo TransExit
                        End If
                        RaiseEvent StartFile(FilenameOnRemote)
                        ' The ACK for the first file header echoes the remote name as its data,
                        ' one byte per character.
                        For kt = 1 To Len(FilenameOnRemote)
                            SendData(kt - 1) = CByte(Asc(Mid(FilenameOnRemote, kt, 1)))
                        Next
                        ProcessPending()
                        modKermit.SendPacket(89, ZKsum, Len(FilenameOnRemote))
                        KState = 68 'D
                        GoTo KReceiveAgain
                    ElseIf ((KType = 69) Or (KType = 78)) Then
                        If Not CheckErrors() Then GoTo TransExit
                        TotalWaitingTimes = 0
                        ErrorCount = 0
                        IsStart = True
                    ElseIf (KType = 66) Then
                        GoTo TransExit
                    ElseIf (_ForceXmodemG) Then
                        If TotalWaitingTimes / 50 >= 6 Then GoTo TransExit
                        _ForceXmodemG = False
                        IsStart = True
                    End If
                Case 68 'D
                    modKermit.ReceivePacket()
                    If Stopping Then GoTo TransExit
                    If (KType = 68) Then
                        IsStart = False
                        modKermit.WriteDataPacket()
                        modKermit.SendPacket(89, ZKsum, 0)
                        RaiseEvent OneBlockDone()
                        GoTo KReceiveAgain
                    ElseIf (KType = 90) Then
                        IsStart = False
                        modKermit.SendPacket(89, ZKsum, 0)
                        CloseHandle(fp)
                        RaiseEvent FinishFile(FilenameOnRemote)
                        KState = 90 'Z
                        GoTo KReceiveAgain
                    ElseIf (KType = 65) Then
                        modKermit.SendPacket(89, ZKsum, 0)
                        GoTo KReceiveAgain
                    ElseIf ((KType = 69) Or (KType = 78)) Then
                        If Not CheckErrors() Then GoTo TransExit
                        TotalWaitingTimes = 0
                        ErrorCount = 0
                        IsStart = True
                    ElseIf (KType = 66) Then
                        GoTo TransExit
                    ElseIf (_ForceXmodemG) Then
                        If TotalWaitingTimes / 50 >= 6 Then GoTo TransExit
                        _ForceXmodemG = False
                        IsStart = True
                    End If
                Case 90 'Z
                    modKermit.ReceivePacket()
                    If Stopping Then GoTo TransExit
                    If (KType = 70) Then
                        IsStart = False
                        CloseHandle(fp)
                        modKermit.DecodeFilename()
                        FilenameOnRemote = ReceivedFilename
                        ReceivedFilename = Filename & "." & ReceivedFilename
                        If IsPlainFileName(FilenameOnRemote) Then
                            fp = CreateFile(ReceivedFilename, &H40000000, 0, 0, 2, 128, 0)
                        Else
                            fp = -1
                        End If
                        If fp = -1 Then
                            RaiseEvent HasError("Can not create file: " & FilenameOnRemote)
                            ' Unlike the F state, a file that cannot be created here sends a type
                            ' 66 packet to the sender before leaving.
                            modKermit.SendPacket(66, KSeq, 0)
                            GoTo TransExit
                        End If
                        RaiseEvent StartFile(FilenameOnRemote)
                        modKermit.SendPacket(89, ZKsum, 0)
                        KState = 68 'D
                        GoTo KReceiveAgain
                    ElseIf ((KType = 69) Or (KType = 78)) Then
                        If Not CheckErrors() Then GoTo TransExit
                        TotalWaitingTimes = 0
                        ErrorCount = 0
                        IsStart = True
                    ElseIf (KType = 66) Then
                        ' Type 66 ('B') after end of file is the only normal finish; it returns
                        ' directly, so TrThread_Close and AbortTransfer never run here.
                        modKermit.SendPacket(89, ZKsum, 0)
                        IsStart = False
                        Sleep(100)
                        ProcessPending()
                        AbortFile = False
                        RaiseEvent FinishTransfer()
                        Exit Sub
                    ElseIf (_ForceXmodemG) Then
                        If TotalWaitingTimes / 50 >= 6 Then GoTo TransExit
                        _ForceXmodemG = False
                        IsStart = True
                    End If
                Case Else
                    Exit Sub
            End Select
        End While
TransExit:
        TrThread_Close()
    End Sub
    Private Function IsPlainFileName(ByVal name As String) As Boolean
        If name Is Nothing Then Return False
        Return name.IndexOfAny(New Char() {"\"c, "/"c}) < 0
    End Function
    Private Function CheckErrors() As Boolean
        ' Five bad packets in a row are tolerated; the sixth returns False and the caller leaves
        ' through TransExit.
        ErrorCount = ErrorCount + 1

        If ErrorCount < 6 Then
            RaiseEvent HasError("Wrong checksum or crc, Send <NAK> for retry...")
            CheckErrors = True
        Else
            RaiseEvent HasError("Has Wrong checksum or crc! Send <CAN> for stop...")
            CheckErrors = False
        End If
    End Function
    Private Sub TrThread_Close()
        ' If sending CAN fails, cleanup below still runs.
        On Error GoTo TransExit
        If Stopping Then
            Select Case _Protocol
                Case enumProtocol.pXModemChecksum, enumProtocol.pXModemCRC, enumProtocol.pXModem1K, enumProtocol.pYModem, enumProtocol.pYModemG
                    modCRC.Send2CCom(CAN)
                Case enumProtocol.pZModem
                    modMZ80.Send2ZCom(CAN)
                Case enumProtocol.pKermit
                    modKermit.Send2KCom(CAN)
            End Select

        End If
TransExit:
        ' A user stop sends CAN instead; AbortTransfer is raised only when the loop ended on its
        ' own, such as from an error or an unexpected 'B'.
        If Not Stopping Then RaiseEvent AbortTransfer()
        AbortFile = False
        CloseHandle(fp)
        If (Not TrThread Is Nothing) Then TrThread = Nothing
        TrThread = Nothing
    End Sub
    Private Function GetFilenames() As Boolean
        On Error GoTo FNError
        GetFilenames = True
        If (Len(Trim(Filename)) = 0) Then
            If _Action = enumAction.aDownload Then
                ShowError("Please input a known Filename")
            Else
                ShowError("Please input a known Filename")
            End If
            ' Return 0 converts to False.
            Return 0
        End If
        If (Not _HasFile) Then
            GetFilenames = False
            ShowError("Filename: '" & Filename & "' missing!")
            Return 0
        End If
        Dim FNTrim As String
        If (Filename.EndsWith(".")) Then
            FNTrim = Filename.Substring(Filename.Length - 2, 1)
        Else
            FNTrim = Filename
        End If

        If _Action = enumAction.aUpload Then
            ' Every upload file is checked even after one fails, so the user sees each missing or
            ' empty file.
            For i As Integer = 0 To FileCounts - 1
                Dim f As String = FNTrim & "." & FilePath(i)
                If (Not System.IO.File.Exists(f)) Then
                    GetFilenames = False
                    ShowError("File:" & f & " can not found!")

                Else
                    Dim FileSize As New System.IO.FileInfo(f)
                    If FileSize.Length = 0 Then
                        GetFilenames = False
                        ShowError("File:" & f & "is an Empty File!")
                    End If
                    FileSize = Nothing

                End If
            Next
        End If
        ' A remote save name is required only for XModem downloads.
        If (_Protocol = enumProtocol.pXModemChecksum) Or (_Protocol = enumProtocol.pXModemCRC) Or (_Protocol = enumProtocol.pXModem1K) Then
            If (Len(Trim(FilenameOnRemote)) = 0) And (_Action = enumAction.aDownload) Then
                ShowError("Please input the Filename for saving on the remote computer!")
                GetFilenames = False
            End If
        End If
        Return GetFilenames
FNError:
        Return False
    End Function

End Class
