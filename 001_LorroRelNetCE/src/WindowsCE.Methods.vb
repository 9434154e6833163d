' Wraps a Windows CE serial port for a component that raises events for errors, modem-line changes
' and received data, and runs file transfers over several protocols. OpenCommPort configures the
' port from the component's settings and may start StatusMonitor on its own thread, which polls
' the port while m_bPortIdle is True. DoTransfer resets the counters in SerialNative,
' SerialPortDriver and SerialTransfer that the transfer routines share, then dispatches by
' direction and protocol. Timeout counts ticks on another loop while m_bCountTimeout is set.
' CleanUp and CloseCommPort stop these loops and any transfer through shared flags.
Imports System.Threading

Partial Public Class WindowsCE

    Public Property XferWorkDir() As String
        Get
            Return SerialNative.WorkDir
        End Get
        Set(ByVal value As String)
            ' Any exception while checking the path leaves _WorkDirExists False instead of
            ' propagating.
            On Error GoTo WorkDirErr
            SerialNative.WorkDir = value
            _WorkDirExists = True
            ' At most one trailing character is removed, because the length is cut by one only
            ' when the directory ends with that message text.
            If SerialNative.WorkDir.EndsWith(Messages.GetString(110)) Then
                SerialNative.WorkDir = SerialNative.WorkDir.Substring(0, SerialNative.WorkDir.Length - 1)
            End If
            If System.IO.Directory.Exists(SerialNative.WorkDir) Then
                _WorkDirExists = True
            Else
                _WorkDirExists = False
            End If
            Exit Property
WorkDirErr:
            _WorkDirExists = False
        End Set
    End Property

    ''' <summary>
    ''' Setting the stop flags ends the Timeout and StatusMonitor loops on their next pass. The 300
    ''' ms sleep is longer than either loop's interval of 150 or 50 ms, so both can see the flags
    ''' before the caller continues.
    ''' </summary>
    Public Sub CleanUp()
        m_bStopMonitor = True
        m_bStopTimeout = True
        If SerialNative.TransferInProgress Then
            SerialNative.StopRequested = True
            ' TransferInProgress is cleared before TrThread_Close, and StopRequested is set for
            ' the transfer code to check.
            SerialNative.TransferInProgress = False
            TrThread_Close()
        End If
        CloseCommPort()
        Sleep(300)
    End Sub

    Public Function Read(ByVal Count As Integer) As Byte()
        ' VB bounds are upper indices, so a closed port returns Count zero bytes.
        Dim buffer(Count - 1) As Byte
        If SerialNative.IsPortOpen Then
            ' The monitor is paused so its GetInputQueueLength poll does not run during this read.
            m_bPortIdle = False
            buffer = SerialNative.ReadBytes(Count)
            m_bPortIdle = True
        End If
        Return buffer
    End Function

    Public Sub XferClearAllFiles()
        ' Only the count is reset, so old FileList entries stay in place and are overwritten by
        ' later XferAddFile calls.
        SerialNative.FileCount = 0
    End Sub

    Public Sub XferAddFile(ByVal FileName As String)
        ' The XModem variants carry one file per transfer, so a second file is refused with
        ' HasError. YModem, ZModem and Kermit accept further files into FileList at the index
        ' FileCount.
        If (m_enumProtocol = enumProtocol.pXModemChecksum Or m_enumProtocol = enumProtocol.pXModemCRC Or m_enumProtocol = enumProtocol.pXModem1K) And SerialNative.FileCount >= 1 Then
            RaiseEvent HasError(Messages.GetString(361))
        Else
            SerialNative.FileList(SerialNative.FileCount) = FileName
            SerialNative.FileCount = SerialNative.FileCount + 1
        End If
    End Sub

    Public Sub XferSetDstFile(ByVal FileName As String)
        SerialNative.binaryReceiveFile = FileName
    End Sub

    Public Function EscapeCommFunc(ByVal dwFunc As Integer) As Boolean
        ' The API result is returned, so False when the port is closed or the call fails.
        Return EscapeCommFunction(SerialNative.PortHandle, dwFunc)
    End Function

    ''' <summary>
    ''' Each tick is 150 ms, so a report is due every 50 ticks, or 7.5 s. Example: at 100 ticks u is
    ''' 2 and a warning is raised, and at 300 ticks (45 s) u is 6 and HasError is raised instead.
    ''' CInt is exact here because reports occur only at multiples of 50.
    ''' </summary>
    Private Sub Timeout()
        Dim u As Integer
        Do While Not m_bStopTimeout
            Thread.Sleep(150)
            If m_bCountTimeout = True Then
                SerialNative.TimeoutTicks = SerialNative.TimeoutTicks + 1
                If SerialNative.TimeoutTicks Mod 50 = 0 Then
                    ' Counting stops after each report until m_bCountTimeout is set again.
                    ' TimeoutTicks is not reset here, so later reports continue the numbering.
                    m_bCountTimeout = False
                    m_bTimedOut = True
                    u = CInt(SerialNative.TimeoutTicks / 50)
                    If u < 6 Then
                        RaiseEvent HasWarning(Messages.GetString(440) & u & Messages.GetString(513))
                    Else
                        RaiseEvent HasError(Messages.GetString(524))
                    End If
                End If
            Else
                u = 0
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Runs on StatusThread, so every event it raises runs its handlers on that thread. It polls
    ''' every 50 ms, but only when the port is idle, no transfer is running and the handle is valid.
    ''' Closing the port sets the handle to -1, which stops polling without ending the loop.
    ''' </summary>
    Private Sub StatusMonitor()
        Dim q, dwRetVal As Long
        Do While Not m_bStopMonitor
            Thread.Sleep(50)
            If m_bPortIdle = False Then
                q = 0
            ElseIf Not SerialNative.TransferInProgress And SerialNative.PortHandle > 0 Then
                GetCommModemStatus(SerialNative.PortHandle, dwRetVal)
                ' Each modem line raises its event only on a change against the cached Statusbar
                ' flag, not on every poll.
                If (dwRetVal And SerialNative.ModemRlsdOn) = SerialNative.ModemRlsdOn Then
                    If StatusbarDCD = False Then
                        StatusbarDCD = True
                        RaiseEvent CDChanged()
                    End If
                ElseIf (dwRetVal And SerialNative.ModemRlsdOn) = 0 Then
                    If StatusbarDCD = True Then
                        StatusbarDCD = False
                        RaiseEvent CDChanged()
                    End If
                End If

                If (dwRetVal And SerialNative.ModemCtsOn) = SerialNative.ModemCtsOn Then
                    If StatusbarCTS = False Then
                        StatusbarCTS = True
                        RaiseEvent CTSChanged()
                    End If
                ElseIf (dwRetVal And SerialNative.ModemCtsOn) = 0 Then
                    If StatusbarCTS = True Then
                        StatusbarCTS = False
                        RaiseEvent CTSChanged()
                    End If
                End If

                If (dwRetVal And SerialNative.ModemDsrOn) = SerialNative.ModemDsrOn Then
                    If StatusbarDSR = False Then
                        StatusbarDSR = True
                        RaiseEvent DSRChanged()
                    End If
                ElseIf (dwRetVal And SerialNative.ModemDsrOn) = 0 Then
                    If StatusbarDSR = True Then
                        StatusbarDSR = False
                        RaiseEvent DSRChanged()
                    End If
                End If

                If (dwRetVal And SerialNative.ModemRingOn) = SerialNative.ModemRingOn Then
                    If StatusbarRI = False Then
                        StatusbarRI = True
                        RaiseEvent RingChanged()
                    End If
                ElseIf (dwRetVal And SerialNative.ModemRingOn) = 0 Then
                    If StatusbarRI = True Then
                        StatusbarRI = False
                        RaiseEvent RingChanged()
                    End If
                End If

                q = SerialNative.GetInputQueueLength()
                ' OnComm fires on every poll while the queue holds at least m_RThreshold bytes, so
                ' the same data can be reported again until it is read. A threshold of 0 turns
                ' this off.
                If q >= m_RThreshold And q > 0 And m_RThreshold > 0 Then
                    RaiseEvent OnComm(q)
                End If
            End If
        Loop
    End Sub

    ''' <summary>
    ''' These counters are shared with the transfer routines and must be cleared before each run so
    ''' progress and buffering start from zero.
    ''' </summary>
    Private Sub DoTransfer()
        SerialPortDriver.BufferLength = 0
        SerialPortDriver.BufferIndex = 0
        SerialTransfer.BufferedCount = 0
        SerialTransfer.ReadPosition = 0
        SerialNative.CurrentFileSize = 0
        SerialNative.CurrentFileName = ""
        SerialNative.BytesTransferred = 0
        SerialNative.OldBytesTransferred = 0
        SerialNative.StopRequested = False
        ' Any state other than aDownload is treated as a send.
        If m_enumState = enumAction.aDownload Then
            If m_enumProtocol = enumProtocol.pXModemChecksum Or m_enumProtocol = enumProtocol.pXModemCRC Or m_enumProtocol = enumProtocol.pXModem1K Or m_enumProtocol = enumProtocol.pYModem Or m_enumProtocol = enumProtocol.pYModemG Then
                p_receive_xmodem()
            ElseIf m_enumProtocol = enumProtocol.pZModem Then
                LorroRelReceiverStart()
            Else
                ' Any protocol other than the XModem/YModem family and ZModem goes to Kermit, in
                ' both directions.
                KermitReceive()
            End If
        ElseIf m_enumProtocol = enumProtocol.pXModemChecksum Or m_enumProtocol = enumProtocol.pXModemCRC Or m_enumProtocol = enumProtocol.pXModem1K Or m_enumProtocol = enumProtocol.pYModem Or m_enumProtocol = enumProtocol.pYModemG Then
            XModemSend()
        ElseIf m_enumProtocol = enumProtocol.pZModem Then
            ZModemSend()
        Else
            KermitSend()
        End If
    End Sub

    Private Sub OpenCommPort()
        Dim tf As Double
        Dim dcbFull As DCB = New DCB
        Dim lpDCB As DCB = New DCB
        ' IsPortOpen is cleared first, so every early exit below leaves the port reported as
        ' closed.
        SerialNative.IsPortOpen = False
        ' Without a key accepted by SetKey (blnKeyVerified), the method returns with IsPortOpen
        ' False.
        If m_bFirstOpen And Not blnKeyVerified Then
            Exit Sub
        End If
        On Error GoTo CommErr
        ' m_bFirstOpen is only read here, so whether the message box appears depends on code that
        ' sets the field.
        If Not m_bFirstOpen Then
            MsgBox(Messages.GetString(599))
        End If
        SerialNative.PortHandle = CreateFile(m_Port & Messages.GetString(706), &HC0000000, 0, 0, 3, 128, 0)
        ' A result of -1 means CreateFile failed to open the port, and the method reports HasError
        ' and returns.
        If SerialNative.PortHandle = -1 Then
            RaiseEvent HasError(Messages.GetString(709) & m_Port & Messages.GetString(746))
            Exit Sub
        Else
            SetupComm(SerialNative.PortHandle, m_InputQ, m_OutputQ)

            ' The current DCB is read first, so fields not set below keep the driver's values.
            If GetCommState(SerialNative.PortHandle, lpDCB) = 0 Then
                CloseCommPort()
                RaiseEvent HasError(Messages.GetString(749))
                Exit Sub
            End If

            lpDCB.baudrate = m_BaudRate
            lpDCB.parity = m_Parity
            ' The DCB byte size is m_DataBits plus 4. For example, a setting of 4 gives 8 data
            ' bits.
            lpDCB.bytesize = m_DataBits + 4
            lpDCB.stopbits = m_StopBits

            tf = 0.1
            ' tf is used only in the XonXoff branch. Example: with m_InputQ 4096 and m_OutputQ
            ' 1024, xonlim becomes 1024 and xofflim 256.
            If m_FlowControl = enumFlowControl.fcXonXoff Then
                lpDCB.flags = lpDCB.flags Or 256 Or 512
                tf = 0.25
                lpDCB.xonchar = m_XonChar
                lpDCB.xoffchar = m_XoffChar
                lpDCB.xonlim = tf * m_InputQ
                lpDCB.xofflim = tf * m_OutputQ
            ElseIf m_FlowControl = enumFlowControl.fcHardware Then
                lpDCB.flags = lpDCB.flags Or 4 Or 8192 Or 16
            ElseIf m_FlowControl = enumFlowControl.fcDTR Then
                lpDCB.flags = lpDCB.flags Or 16
            ElseIf m_FlowControl = enumFlowControl.fcRTS Then
                lpDCB.flags = lpDCB.flags Or 4096
            ElseIf m_FlowControl = enumFlowControl.fcDTR_RTS Then
                lpDCB.flags = lpDCB.flags Or 16 Or 4096
            End If
            If SetCommState(SerialNative.PortHandle, lpDCB) = 0 Then
                CloseCommPort()
                RaiseEvent HasError(Messages.GetString(812))
                Exit Sub
            End If
            SerialNative.IsPortOpen = True

            StatusbarDCD = False
            StatusbarCTS = False
            StatusbarDSR = False
            StatusbarRI = False

            ' The monitor starts only when a receive threshold is set and no monitor is running.
            ' m_bStopMonitor is cleared before Start so the loop does not exit at once after an
            ' earlier CleanUp.
            If m_RThreshold > 0 And Not StatusThreadRunning Then
                StatusThread = New Thread(AddressOf StatusMonitor)
                StatusThreadRunning = True
                m_bStopMonitor = False
                m_bPortIdle = True
                StatusThread.Start()
            End If

            Exit Sub
        End If

' Any runtime error after On Error closes the handle and reports the same message as a failed
' CreateFile.
CommErr:
        CloseCommPort()
        RaiseEvent HasError(Messages.GetString(709) & m_Port & Messages.GetString(746))
        Exit Sub
    End Sub

    Private Sub CloseCommPort()
        CloseHandle(SerialNative.PortHandle)
        SerialNative.IsPortOpen = False
        ' The handle is set to -1 so StatusMonitor's PortHandle > 0 check stops polling a closed
        ' handle.
        SerialNative.PortHandle = -1
        If SerialNative.TransferInProgress Then
            ' Transfer loops see StopRequested and end, because their port is gone.
            SerialNative.StopRequested = True
        End If
    End Sub

End Class
