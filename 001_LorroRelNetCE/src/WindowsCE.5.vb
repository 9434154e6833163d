Imports System.Threading

Partial Public Class WindowsCE



    Dim SlowMode As Boolean
    Dim StartOffset As Integer
    'Offset pointer relativo al file'
    Dim OffsetPointer As Integer
    Dim FirstOffset As Integer
    Dim BytesSincePause As Integer
    Dim TransferThread As Thread
    Dim GoTotimeout As Boolean
    Dim PortOccupied As Boolean

    Private Declare Function CloseHandle Lib "coredll.dll" (ByVal hObject As Int32) As Boolean
    Private Declare Sub Sleep Lib "coredll.dll" (ByVal dwMiliseconds As Int32)
    Private Declare Function SetFilePointer Lib "coredll.dll" (ByVal hFile As Int32, ByVal lDistance As Int32, ByVal lpDistanceHigh As Int32, ByVal dwMoveMethod As Int32) As Int32

    ''' <summary>
    ''' Runs one session over every file from FileIndex 0 to FileCount - 1. Each exit either raises
    ''' FinishTransfer or goes through FatalDied, and runtime errors go to ERRFINE.
    ''' </summary>
    Private Sub DoTransfer()

        On Error GoTo ERRFINE

        If DoIt.MustDie Then
            FatalDied()
            Exit Sub
        End If

        DoIt.Thr08AbandonTime = 0
        PortOccupied = False
        GoTotimeout = True

        ' PacketSize stays 0 until the handshake reply sets it.
        Dim ptr, letti, PacketSize, n As Integer

        RaiseEvent DoInit()

        'SE NON RISPONDE CI RIPROVA
MYDOTRANSFER:
        ' The handshake is sent again on each pass until MaxCount is 1. A MaxCount of 14 moves the
        ' pointer and repeats, and 16 aborts.
        While True
            DoIt.Samples(0) = 114
            DoIt.Samples(1) = 122
            DoIt.Samples(2) = 13
            DoIt.ComandoExt(0, 3)
            DoIt.Count = 0
            SerCommander.SetPointer(0)
            DoIt.SendFrame()
            SerCommander.StartReading()

            While True
                n = SerCommander.WaitingFor()
                If n <> -1 Then
                    Exit While
                End If

                If PortOccupied Then
                    'BLOCCO
                    If DoIt.Thr08AbandonTime / 50 >= 6 Then
                        GoTo ERRFINE
                    End If
                    PortOccupied = False
                    GoTotimeout = True
                    Sleep(10)
                    GoTo MYDOTRANSFER
                End If
                Sleep(10)
            End While

            ' A wait result of 272 aborts the session.
            If n = 272 Then
                FatalDied()
                Exit Sub
            End If

            If DoIt.MaxCount = 14 Then
                ptr = SerCommander.ReadValue()
                SerCommander.SetPointer(ptr)
                DoIt.Count = 3
                SerCommander.StartReading()
                DoIt.Thr08AbandonTime = 0
                PortOccupied = False
                GoTotimeout = True
            Else
                If DoIt.MaxCount = 1 Then
                    ' The pause size is little-endian from the reply. RxBuffer(0) = 0 and
                    ' RxBuffer(1) = 4 give 4 * 256 + 0 = 1024. A value of 0 means the transfer
                    ' never pauses.
                    PacketSize = DoIt.ShiftLeft(DoIt.RxBuffer(1), 8) + DoIt.RxBuffer(0)
                    DoIt.Bit5Flag = (DoIt.RxBuffer(3) And 32) <> 0
                    DoIt.Bit6Flag = (DoIt.RxBuffer(3) And 64) <> 0
                    DoIt.Bit7Flag = (DoIt.RxBuffer(3) And 128) <> 0
                    DoIt.Thr08AbandonTime = 0
                    PortOccupied = False
                    GoTotimeout = False
                    Exit While
                End If
                If DoIt.MaxCount = 16 Then
                    DoIt.Thr08AbandonTime = 0
                    FatalDied()
                    Exit Sub
                End If
            End If
        End While

        If DoIt.MustDie Then
            FatalDied()
            Exit Sub
        End If

        'Necessariamente deve essere 1024
        DoIt.NBytes = 1024
        DoIt.FileIndex = 0

LOOPTOSENDTHEWHOLEFILE:
        If DoIt.MustDie Then
            FatalDied()
            Exit Sub
        End If

        DoIt.Count = 4
        SerCommander.SetPointer(0)
        DoIt.RxBuffer(3) = 1
        SerCommander.Writemany()

        If Not SerCommander.OpenFile(DoIt.FileIndex) Then
            RaiseEvent HasError("Non riesco a leggere il file passato dal doit " & DoIt.ByFileName(DoIt.FileIndex))
            GoTo ERRFINE
        End If

        RaiseEvent StartFile(DoIt.ByFileName(DoIt.FileIndex))

        DoIt.FrameType = 107
        DoIt.SendFrame()
        SerCommander.WriteBlock()
        DoIt.Thr08AbandonTime = 0
        PortOccupied = False
        GoTotimeout = True

        While True
            n = SerCommander.WaitingFor()
            ' A MaxCount of 5 treats the file as done without streaming it, and 9 brings the
            ' offset to start from. 16, 8 and 7 abort. -1 keeps polling, and any other value goes
            ' to the closing exchange.
            Select Case DoIt.MaxCount
                Case 5
                    GoTo FATTO
                Case 9
                    GoTo L_RECEIVEOFFSET
                Case 16
                    FatalDied()
                    Exit Sub
                Case 8
                    FatalDied()
                    Exit Sub
                Case 7
                    FatalDied()
                    Exit Sub
                Case -1
                Case Else
                    GoTo L_DICHIARAFATTO
            End Select

            If PortOccupied Then
                'BLOCCO
                If DoIt.Thr08AbandonTime / 50 >= 6 Then
                    GoTo ERRFINE
                End If
                PortOccupied = False
                GoTotimeout = True
            End If
        End While

L_RECEIVEOFFSET:
        DoIt.Thr08AbandonTime = 0
        PortOccupied = False
        GoTotimeout = False
        StartOffset = SerCommander.ReadValue()
        FirstOffset = StartOffset

L_RESTARTOFFSET:
        While True
            OffsetPointer = StartOffset
            DoIt.Count = 10
            SerCommander.SetPointer(OffsetPointer)
            SerCommander.Writemany()
            DoIt.BlockCount = 0
            BytesSincePause = 0
            ' Move method 0 seeks from the start of the file. Only the low 32 bits of the offset
            ' are passed.
            SetFilePointer(DoIt.FileHandle, StartOffset, 0, 0)
            If PacketSize = 0 Then
                DoIt.SendFrame()
            End If

LOOPTOSENDTHEWHOLEFILE2:
            While True
                DoIt.Offset = OffsetPointer
                letti = DoIt.ReadBlock(0, 1024, True)
                DoIt.TotalRead = DoIt.TotalRead + letti
                DoIt.LastRead = letti
                OffsetPointer = OffsetPointer + DoIt.LastRead
                DoIt.BlockCount = DoIt.BlockCount + 1

                If PacketSize > 0 Then
                    BytesSincePause = BytesSincePause + letti
                End If

                ' FrameType 105 is a normal block, 107 asks the device to pause and 104 marks the
                ' last block. The pause test is strict: with PacketSize 1024 and full 1024-byte
                ' reads, the pause comes after the second block, at 2048 bytes.
                If OffsetPointer = DoIt.FileLength Then
                    DoIt.FrameType = 104
                ElseIf PacketSize > 0 And BytesSincePause > PacketSize Then
                    DoIt.FrameType = 107
                Else
                    DoIt.FrameType = 105
                End If

                If DoIt.LastRead >= 0 Then
                    SerCommander.WriteBlock()
                    If PacketSize = 0 And DoIt.CheckForBadSector Then
                        Sleep(200)
                    End If
                    RaiseEvent OneBlockDone()
                End If

                ' After the last block, the method waits for a MaxCount of 1 before closing the
                ' file. SlowMode adds 500 ms per poll only when there is no pause size.
                If DoIt.FrameType = 104 And DoIt.LastRead >= 0 Then
                    DoIt.Count = 11
                    SerCommander.SetPointer(OffsetPointer)
                    SerCommander.StartReading()
                    DoIt.Thr08AbandonTime = 0
                    PortOccupied = False
                    GoTotimeout = True

                    While True
                        If DoIt.MustDie Then
                            FatalDied()
                            Exit Sub
                        End If
                        Sleep(2)
                        If PacketSize = 0 And SlowMode Then
                            Sleep(500)
                        End If

                        n = SerCommander.WaitingFor()

                        If PortOccupied Then
                            'BLOCCO
                            If DoIt.Thr08AbandonTime / 50 >= 6 Then
                                GoTo ERRFINE
                            End If
                            PortOccupied = False
                            GoTotimeout = True
                        Else
                            If DoIt.MaxCount = 1 Then
                                Exit While
                            End If
                            Sleep(100)
                        End If
                    End While

                    DoIt.Thr08AbandonTime = 0
                    PortOccupied = False
                    GoTotimeout = False
                    Exit While
                End If

                If DoIt.FrameType = 107 And DoIt.LastRead >= 0 Then
                    DoIt.Thr08AbandonTime = 0
                    PortOccupied = False
                    GoTotimeout = True

                    While True
                        If DoIt.MustDie Then
                            FatalDied()
                            Exit Sub
                        End If

                        n = SerCommander.WaitingFor()

                        If PortOccupied Then
                            'BLOCCO
                            If DoIt.Thr08AbandonTime / 50 >= 6 Then
                                GoTo ERRFINE
                            End If
                            PortOccupied = False
                            GoTotimeout = True
                        Else
                            ' MaxCount 3 ends the pause. The byte count since the last pause is
                            ' cleared and the current offset is sent again before streaming goes
                            ' on.
                            If DoIt.MaxCount = 3 Then
                                BytesSincePause = 0
                                GoTotimeout = False
                                DoIt.Count = 10
                                SerCommander.SetPointer(OffsetPointer)
                                SerCommander.Writemany()
                                GoTo LOOPTOSENDTHEWHOLEFILE2
                            End If
                            Sleep(100)
                        End If
                    End While
                End If

                ' A negative read ends streaming for this file. Such a block is never written.
                If DoIt.LastRead < 0 Then
                    Exit While
                End If

                ' Between blocks, if the device has sent something, a MaxCount of 9 carries a new
                ' offset and the whole block loop restarts from it.
                If DoIt.BytesAvailable() > 0 Then
                    Sleep(10)
                    n = SerCommander.WaitingFor()
                    If DoIt.MaxCount = 9 Then
                        StartOffset = SerCommander.ReadValue()
                        ' Progress is rebuilt from the resume point. With FirstOffset 4096 and a
                        ' reported 2048, the result is -2048, which is clamped to 0.
                        DoIt.TotalRead = StartOffset - FirstOffset
                        If DoIt.TotalRead < 0 Then
                            DoIt.TotalRead = 0
                        End If
                        GoTo L_RESTARTOFFSET
                    End If
                End If
            End While
            Exit While
        End While

        ' Only a last block sent as 104 closes the file and raises FinishFile. A negative read
        ' goes straight to the closing exchange.
        If DoIt.FrameType = 104 Then
            CloseHandle(DoIt.FileHandle)
            RaiseEvent FinishFile(DoIt.ByFileName(DoIt.FileIndex))

            DoIt.FileIndex = DoIt.FileIndex + 1
            If DoIt.FileIndex < DoIt.FileCount Then
                GoTo LOOPTOSENDTHEWHOLEFILE
            End If
            GoTo L_DICHIARAFATTO
        End If
        GoTo L_DICHIARAFATTO

FATTO:
        DoIt.Thr08AbandonTime = 0
        PortOccupied = False
        GoTotimeout = False

        CloseHandle(DoIt.FileHandle)
        RaiseEvent FinishFile(DoIt.ByFileName(DoIt.FileIndex))

        DoIt.FileIndex = DoIt.FileIndex + 1
        If DoIt.FileIndex < DoIt.FileCount Then
            GoTo LOOPTOSENDTHEWHOLEFILE
        End If

' The closing request repeats until the device answers with a MaxCount of 8. MustDie is checked on
' each pass.
L_DICHIARAFATTO:
L_ATTENDICHIUSURA:
        If DoIt.MustDie Then
            FatalDied()
            Exit Sub
        End If

        Sleep(10)
        DoIt.Count = 8
        SerCommander.SetPointer(0)
        SerCommander.StartReading()

        If DoIt.MustDie Then
            FatalDied()
            Exit Sub
        End If

        n = SerCommander.WaitingFor()
        If DoIt.MaxCount <> 8 Then
            GoTo L_ATTENDICHIUSURA
        End If

        Sleep(10)
        'Che si è terminato in maniera perfetta, una volta scritto il file con successo
        DoIt.Samples(0) = 79
        DoIt.Samples(1) = 79
        DoIt.ComandoExt(0, 2)
        GoTotimeout = False
        DoIt.IAmReady = False

        ' The thread reference is cleared before FinishTransfer, so handlers see no transfer
        ' running.
        TransferThread = Nothing

        RaiseEvent FinishTransfer()

        Exit Sub

ERRFINE:
        FatalDied()
        Exit Sub

    End Sub


End Class
