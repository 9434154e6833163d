Imports System.Threading

Partial Public Class WindowsCE

    Public Property XferWorkDir() As String
        Get
            Return WorkDirectory
        End Get
        Set(ByVal value As String)
            ' Any exception while checking the path leaves WorkDirValid False instead of
            ' propagating.
            On Error GoTo WorkDirErr
            WorkDirectory = value
            WorkDirValid = True
            ' Only one trailing character is removed, so the stored path never ends with that
            ' separator.
            If WorkDirectory.EndsWith(StringTable.GetString(110)) Then
                WorkDirectory = WorkDirectory.Substring(0, WorkDirectory.Length - 1)
            End If
            If System.IO.Directory.Exists(WorkDirectory) Then
                WorkDirValid = True
            Else
                WorkDirValid = False
            End If
            Exit Property
WorkDirErr:
            WorkDirValid = False
        End Set
    End Property

    Public Sub CleanUp()
        ' Both polling loops are signalled first; the 300 ms delay at the end covers their 150 ms
        ' and 50 ms sleeps before they exit.
        DoExitStatusThread = True
        DoExitTimeout = True
        If TransferRunning Then
            CancelTransfer = True
            TransferRunning = False
            ' The transfer must stop before the handle is closed underneath it.
            WaitForTransferEnd()
        End If
        CloseCommPort()
        Delay(300)
    End Sub

    Public Function Read(ByVal Count As Integer) As Byte()
        ' VB bounds are upper indices, so a closed port returns Count + 1 zero bytes.
        Dim buffer(Count) As Byte
        If PortOpen Then
            ' The monitor is paused so its DoStatusBytes poll does not run during this read.
            MonitorEnabled = False
            buffer = ReadBytes(Count)
            MonitorEnabled = True
        End If
        Return buffer
    End Function

    Public Sub XferClearAllFiles()
        FileCount = 0
    End Sub

    Public Sub XferAddFile(ByVal FileName As String)
        ' XModem carries a single file, so a second file is rejected with an error.
        If (mProtocol = enumProtocol.pXModemChecksum Or mProtocol = enumProtocol.pXModemCRC Or mProtocol = enumProtocol.pXModem1K) And FileCount >= 1 Then
            RaiseEvent HasError(StringTable.GetString(361))
        Else
            FileList(FileCount) = FileName
            FileCount = FileCount + 1
        End If
    End Sub

    Public Sub XferSetDstFile(ByVal FileName As String)
        DstFileName = FileName
    End Sub

    Public Function EscapeCommFunc(ByVal dwFunc As Integer) As Boolean
        ' The API result is not checked; True is always returned.
        EscapeCommFunction(hPort, dwFunc)
        Return True
    End Function

    Private Sub Timeout()
        Dim u As Integer
        ' One tick is 150 ms, so each 50 ticks is 7.5 s. A count of 50 gives warning 1 and a count
        ' of 300 gives the error after five warnings.
        Do While Not DoExitTimeout
            Thread.Sleep(150)
            If DoTimeoutCount = True Then
                TimeoutCount = TimeoutCount + 1
                If TimeoutCount Mod 50 = 0 Then
                    ' Counting stops after each report until DoTimeoutCount is set again.
                    ' TimeoutCount is not reset here, so later reports continue the numbering.
                    DoTimeoutCount = False
                    TimeoutOccurred = True
                    u = CInt(TimeoutCount / 50)
                    If u < 6 Then
                        RaiseEvent HasWarning(StringTable.GetString(440) & u & StringTable.GetString(513))
                    Else
                        RaiseEvent HasError(StringTable.GetString(524))
                    End If
                End If
            Else
                u = 0
            End If
        Loop
    End Sub

    Private Sub StatusMonitor()
        Dim q, dwRetVal As Long
        Do While Not DoExitStatusThread
            Thread.Sleep(50)
            If MonitorEnabled = False Then
                q = 0
            ElseIf Not TransferRunning And hPort > 0 Then
                GetCommModemStatus(hPort, dwRetVal)
                ' The masks 128, 16, 32 and 64 are the Win32 RLSD, CTS, DSR and RING status bits.
                ' Events fire only when a bit changes from the cached value.
                If (dwRetVal And 128) = 128 Then
                    If StatusbarDCD = False Then
                        StatusbarDCD = True
                        RaiseEvent CDChanged()
                    End If
                ElseIf (dwRetVal And 128) = 0 Then
                    If StatusbarDCD = True Then
                        StatusbarDCD = False
                        RaiseEvent CDChanged()
                    End If
                End If

                If (dwRetVal And 16) = 16 Then
                    If StatusbarCTS = False Then
                        StatusbarCTS = True
                        RaiseEvent CTSChanged()
                    End If
                ElseIf (dwRetVal And 16) = 0 Then
                    If StatusbarCTS = True Then
                        StatusbarCTS = False
                        RaiseEvent CTSChanged()
                    End If
                End If

                If (dwRetVal And 32) = 32 Then
                    If StatusbarDSR = False Then
                        StatusbarDSR = True
                        RaiseEvent DSRChanged()
                    End If
                ElseIf (dwRetVal And 32) = 0 Then
                    If StatusbarDSR = True Then
                        StatusbarDSR = False
                        RaiseEvent DSRChanged()
                    End If
                End If

                If (dwRetVal And 64) = 64 Then
                    If StatusbarRI = False Then
                        StatusbarRI = True
                        RaiseEvent RingChanged()
                    End If
                ElseIf (dwRetVal And 64) = 0 Then
                    If StatusbarRI = True Then
                        StatusbarRI = False
                        RaiseEvent RingChanged()
                    End If
                End If

                q = DoStatusBytes()
                ' OnComm needs a positive threshold and at least that many buffered bytes.
                If q >= mRecBytesEvent And q > 0 And mRecBytesEvent > 0 Then
                    RaiseEvent OnComm(q)
                End If
            End If
        Loop
    End Sub

    Private Sub DoTransfer()
        ' The ring buffers are emptied so a transfer never sees bytes left from an earlier
        ' session.
        RxBuffer.Head = 0
        RxBuffer.Tail = 0
        TxBuffer.Head = 0
        TxBuffer.Tail = 0
        XferBlock = 0
        XferFileName = ""
        XferBytes = 0
        XferLength = 0
        CancelTransfer = False
        If mAction = enumAction.aDownload Then
            If mProtocol = enumProtocol.pXModemChecksum Or mProtocol = enumProtocol.pXModemCRC Or mProtocol = enumProtocol.pXModem1K Or mProtocol = enumProtocol.pYModem Or mProtocol = enumProtocol.pYModemG Then
                XYModemReceive()
            ElseIf mProtocol = enumProtocol.pZModem Then
                ZModemReceive()
            Else
                RawReceive()
            End If
        ElseIf mProtocol = enumProtocol.pXModemChecksum Or mProtocol = enumProtocol.pXModemCRC Or mProtocol = enumProtocol.pXModem1K Or mProtocol = enumProtocol.pYModem Or mProtocol = enumProtocol.pYModemG Then
            XYModemSend()
        ElseIf mProtocol = enumProtocol.pZModem Then
            ZModemSend()
        Else
            RawSend()
        End If
    End Sub

    Private Sub OpenCommPort()
        Dim tf As Double
        Dim dcbFull As DCB = New DCB
        Dim lpDCB As DCB_lean = New DCB_lean
        PortOpen = False
        ' With valid settings and the port not managed here, the method returns with PortOpen
        ' False.
        If SettingsOK And Not ManageCommPort Then
            Exit Sub
        End If
        On Error GoTo CommErr
        If Not SettingsOK Then
            MsgBox(StringTable.GetString(599))
        End If
        ' The flags request read and write access, no sharing, open existing and normal
        ' attributes.
        hPort = CreateFile(mPortName & StringTable.GetString(706), &HC0000000, 0, 0, 3, 128, 0)
        If hPort = -1 Then
            RaiseEvent HasError(StringTable.GetString(709) & mPortName & StringTable.GetString(746))
            Exit Sub
        Else
            SetupComm(hPort, mQueueRec, mQueueSend)

            If GetCommState(hPort, lpDCB) = 0 Then
                RaiseEvent HasError(StringTable.GetString(749))
                Exit Sub
            End If

            lpDCB.baudrate = mBaudrate
            lpDCB.parity = mParity
            ' The stored data-bits value is 4 less than the byte size written to the DCB.
            lpDCB.bytesize = mDataBits + 4
            lpDCB.stopbits = mStopBits

            tf = 0.1
            If mFlowControl = enumFlowControl.fcXonXoff Then
                ' The flag bits are only ORed in, so bits already set in the DCB read from the
                ' driver stay set.
                lpDCB.flags = lpDCB.flags Or 256 Or 512
                tf = 0.25
                lpDCB.xonchar = mXonChar
                lpDCB.xoffchar = mXoffChar
                ' With a 4096-byte receive queue, XonLim becomes 1024.
                lpDCB.xonlim = tf * mQueueRec
                lpDCB.xofflim = tf * mQueueSend
            ElseIf mFlowControl = enumFlowControl.fcHardware Then
                ' These bits set CTS output flow, RTS handshaking and DTR enabled.
                lpDCB.flags = lpDCB.flags Or 4 Or 8192 Or 16
            ElseIf mFlowControl = enumFlowControl.fcDTR Then
                lpDCB.flags = lpDCB.flags Or 16
            ElseIf mFlowControl = enumFlowControl.fcRTS Then
                lpDCB.flags = lpDCB.flags Or 4096
            ElseIf mFlowControl = enumFlowControl.fcDTR_RTS Then
                lpDCB.flags = lpDCB.flags Or 16 Or 4096
            End If
            If SetCommState(hPort, lpDCB) = 0 Then
                RaiseEvent HasError(StringTable.GetString(812))
                Exit Sub
            End If
            PortOpen = True

            StatusbarDCD = False
            StatusbarCTS = False
            StatusbarDSR = False
            StatusbarRI = False

            ' The monitor thread, and so every line-change event, starts only when a
            ' received-bytes threshold is set.
            If mRecBytesEvent > 0 And Not StatusThreadRunning Then
                StatusThread = New Thread(AddressOf StatusMonitor)
                StatusThreadRunning = True
                DoExitStatusThread = False
                StatusThread.Start()
            End If

            Exit Sub
        End If

CommErr:
        RaiseEvent HasError(StringTable.GetString(709) & mPortName & StringTable.GetString(746))
        Exit Sub
    End Sub

    Private Sub CloseCommPort()
        CloseHandle(hPort)
        PortOpen = False
        hPort = -1
        If TransferRunning Then
            CancelTransfer = True
        End If
    End Sub

End Class
