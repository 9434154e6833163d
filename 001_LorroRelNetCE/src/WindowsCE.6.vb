Imports System.Threading

Partial Public Class WindowsCE

#Region " Events "

#End Region

#Region " Single Instance Declarations "

    Private ReceiverThread As Thread

#End Region

#Region " Single Instance Variables "

    Private FirstByteReceived As Boolean
    Private TimedOut As Boolean

#End Region

#Region " Single Instance Subroutines and Functions "

    Private Sub LorroRelReceiverStart()
        Dim BytesReceived As Integer
        Dim BlockResult, Size, ReadResult, Checksum As Integer
        On Error GoTo GOTO_QUIT
        If AbortRequested Then GoTo GOTO_QUIT
        LastProgress = 0
        TimedOut = False
        FirstByteReceived = True
        RaiseEvent DoInit()
        Do
            If AbortRequested Then GoTo GOTO_QUIT
            ReadResult = MainPort.Read()
            Select Case ReceivedCommand
                Case 0
                    FirstByteReceived = False
                    BlockStartFrame(3) = 0
                    BlockStartFrame(2) = 0
                    BlockStartFrame(1) = 0
                    BlockStartFrame(0) = 0
                    MainPort.cleanTheByteStreamWithZeros(1024)
                    BlockStartFrame(3) = 71
                    State = 1
                    MainPort.SendData()
                    Exit Do
                Case 2
                    FirstByteReceived = False
                    MainPort.cleanTheByteStreamWithZeros(0)
                    State = 3
                    MainPort.SendData()
                    LastProgress = 0
                    TimedOut = False
                    FirstByteReceived = True
                    Sleep(10)
                Case 16
                    GoTo GOTO_QUIT
                Case Else
                    If TimedOut Then
                        If (LastProgress / 50) >= 6 Then GoTo GOTO_QUIT
                        TimedOut = False
                        FirstByteReceived = True
                        Sleep(10)
                    Else
                        Sleep(10)
                    End If
            End Select
        Loop
        Do
            LastProgress = 0
            TimedOut = False
            FirstByteReceived = True
            Do
                If AbortRequested Then GoTo GOTO_QUIT
                ReadResult = MainPort.Read()
                If ReadResult = -1 Or ReadResult = -2 Then
                    If TimedOut Then
                        If (LastProgress / 50) >= 6 Then GoTo GOTO_QUIT
                        TimedOut = False
                        FirstByteReceived = True
                        Sleep(100)
                    End If
                Else
                    Select Case ReceivedCommand
                        Case 4
                            LastProgress = 0
                            TimedOut = False
                            FirstByteReceived = False
                            If PlayMode Then
                                BlockResult = MainPort.ReadBlockStartWithPlayMode()
                            Else
                                BlockResult = MainPort.ReadBlockStart()
                            End If
                            If BlockResult = 363 Then
                                MainPort.ConvertStrToBS()
                                ReceivedFileName = FileToReceive
                                If Not StaysInsideDataFolder(FileToReceive) Then
                                    RaiseEvent HasError(CE_ERROR_CREATING_FILE & ReceivedFileName)
                                    GoTo GOTO_QUIT
                                End If
                                FileToReceive = AppStartPath & CE_DATA_DIR_NAME & FileToReceive
                                TheFileHandle = CreateFile(FileToReceive, &H40000000, 0, 0, 2, 128, 0)
                                If TheFileHandle = -1 Then
                                    RaiseEvent HasError(CE_ERROR_CREATING_FILE & ReceivedFileName)
                                    CloseHandle(TheFileHandle)
                                    GoTo GOTO_QUIT
                                End If
                                RaiseEvent StartFile(ReceivedFileName)
                                Size = CInt(FileSize / 1024)
                                If (FileSize Mod 1024) <> 0 Then Size = Size + 1
                                State = 9
                                BytesReceived = 0
                                MainPort.cleanTheByteStreamWithZeros(BytesReceived)
                                MainPort.SendData()
                                Receiveendblock = 0
                                Exit Do
                            End If
                            Exit Sub
                        Case 10
                            LastProgress = 0
                            TimedOut = False
                            FirstByteReceived = True
                            Do
                                If AbortRequested Then GoTo GOTO_QUIT
                                If PlayMode Then
                                    BlockResult = MainPort.ReadBlockStartWithPlayMode()
                                Else
                                    BlockResult = MainPort.ReadBlockStart()
                                End If
                                If AbortRequested Then GoTo GOTO_QUIT
                                If BlockResult = 361 Then
                                    FirstByteReceived = False
                                    BlockReceiverCurrentPos = BlockReceiverEndPos
                                    MainPort.ShiftBytesBlock()
                                    BytesReceived = BytesReceived + BlockReceiverCurrentSize
                                    BlockReceiverEndPos = BlockReceiverEndPos + BlockReceiverCurrentSize
                                    RaiseEvent OneBlockDone()
                                    LastProgress = 0
                                    FirstByteReceived = True
                                ElseIf BlockResult = 363 Then
                                    FirstByteReceived = False
                                    BlockReceiverCurrentPos = BlockReceiverEndPos
                                    MainPort.ShiftBytesBlock()
                                    BytesReceived = BytesReceived + BlockReceiverCurrentSize
                                    BlockReceiverEndPos = BlockReceiverEndPos + BlockReceiverCurrentSize
                                    RaiseEvent OneBlockDone()
                                    State = 3
                                    MainPort.cleanTheByteStreamWithZeros(BytesReceived)
                                    MainPort.SendData()
                                    Exit Do
                                ElseIf BlockResult = 360 Then
                                    FirstByteReceived = False
                                    BlockReceiverCurrentPos = BlockReceiverEndPos
                                    MainPort.ShiftBytesBlock()
                                    BytesReceived = BytesReceived + BlockReceiverCurrentSize
                                    BlockReceiverEndPos = BlockReceiverEndPos + BlockReceiverCurrentSize
                                    RaiseEvent OneBlockDone()
                                    BlockResult = MainPort.Read()
                                    If ReceivedCommand = 11 Then
                                        Checksum = MainPort.GetChecksumBlock()
                                        CloseHandle(TheFileHandle)
                                        RaiseEvent FinishFile(AllFileNames(CurrentFile))
                                        MainPort.cleanTheByteStreamWithZeros(0)
                                        State = 1
                                        MainPort.SendData()
                                        LastProgress = 0
                                        FirstByteReceived = True
                                        Exit Do
                                    End If
                                    LastProgress = 0
                                    FirstByteReceived = True
                                Else
                                    If ReceivedCommand = 16 Then
                                        AbortRequested = False
                                        GoTo GOTO_QUIT
                                    End If
                                    If TimedOut Then
                                        If (LastProgress / 50) >= 6 Then GoTo GOTO_QUIT
                                        TimedOut = False
                                        FirstByteReceived = True
                                    End If
                                End If
                            Loop
                            Exit Do
                        Case 8
                            LastProgress = 0
                            TimedOut = False
                            FirstByteReceived = False
                            Sleep(10)
                            State = 8
                            MainPort.cleanTheByteStreamWithZeros(0)
                            MainPort.SendData()
                            ReadResult = MainPort.ReadWithoutCounter()
                            If ReadResult <> 79 Then Exit Sub
                            ReadResult = MainPort.ReadWithoutCounter()
                            If ReadResult <> 79 Then Exit Sub
                            FirstByteReceived = False
                            IsTransferringFile = False
                            ReceiverThread = Nothing
                            RaiseEvent FinishTransfer()
                            Exit Sub
                        Case 16
                            AbortRequested = False
                            GoTo GOTO_QUIT
                        Case 2
                            FirstByteReceived = False
                            MainPort.cleanTheByteStreamWithZeros(0)
                            State = 3
                            MainPort.SendData()
                            LastProgress = 0
                            TimedOut = False
                            FirstByteReceived = True
                            Sleep(10)
                            Exit Do
                        Case Else
                            If TimedOut Then
                                If (LastProgress / 50) >= 6 Then GoTo GOTO_QUIT
                                TimedOut = False
                                FirstByteReceived = True
                            End If
                    End Select
                End If
            Loop
        Loop
GOTO_QUIT:
        StopReceiver()
        Exit Sub
    End Sub

    Private Shared Function StaysInsideDataFolder(ByVal name As String) As Boolean
        If name Is Nothing Then Return False
        For Each part As String In name.Split(New Char() {"\"c, "/"c})
            If part.IndexOf("..") >= 0 AndAlso part.Trim(New Char() {" "c, "."c}).Length = 0 Then Return False
        Next
        Return True
    End Function

#End Region

End Class
