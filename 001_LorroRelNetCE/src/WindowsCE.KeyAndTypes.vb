' Validates a product key and records whether it passed, and declares the delegates, native
' serial-port structures and option enums the rest of the class uses. SetKey passes the key to a
' private checksum routine and keeps the outcome in a field, so the last verification can be
' consulted later. The structures are laid out sequentially to match native communication
' structures field for field. The public enums give zero-based codes for port settings and
' transfer protocols.
Imports Microsoft.VisualBasic.ControlChars
Imports System.Runtime.InteropServices

Partial Public Class WindowsCE

    ''' <summary>
    ''' Accepts only the form of six digits, a hyphen, then four digits. Each of the first six
    ''' digits is multiplied by its weight (1111, 2222, 3333, 444, 555, 666), reduced modulo 10000
    ''' and added to a running total that is also kept below 10000. The key passes only if the last
    ''' four digits, read as a decimal number, equal that total. For example, a leading 7
    ''' contributes 7777, and a second digit 9 adds 19998 Mod 10000 = 9998, giving 17775 Mod 10000 =
    ''' 7775.
    ''' </summary>
    Private Function VerifyKeyBeliveMechanism(ByVal Key As String) As Boolean

        Dim nLen As Integer, z As Integer, dKeyContent As Double
        Dim sTemp As String

        ' The length check runs first so the Mid calls below never read past the end of the
        ' string.
        If Len(Key) <> 11 Then
            Return False
        End If
        ' Code 45 is the hyphen separating the two digit groups.
        If Asc(Mid(Key, 7, 1)) <> 45 Then
            Return False
        End If
        ' Codes 48 to 57 are the characters '0' to '9', so (code - 48) below yields the digit's
        ' value.
        For z = 1 To 6
            If (Asc(Mid(Key, z, 1)) < 48) Or (Asc(Mid(Key, z, 1)) > 57) Then
                Return False
            End If
        Next
        For z = 8 To 11
            If (Asc(Mid(Key, z, 1)) < 48) Or (Asc(Mid(Key, z, 1)) > 57) Then
                Return False
            End If
        Next

        sTemp = Mid(Key, 1, 6)
        nLen = Len(sTemp)
        dKeyContent = 0
        For z = 1 To nLen
            If z = 1 Then
                ' Mod binds tighter than +, so only the product is reduced before it is added; the
                ' next line then reduces the sum.
                dKeyContent = dKeyContent + ((Asc(Mid(sTemp, z, 1)) - 48) * 1111) Mod 10000
                dKeyContent = dKeyContent Mod 10000
            ElseIf z = 2 Then
                dKeyContent = dKeyContent + ((Asc(Mid(sTemp, z, 1)) - 48) * 2222) Mod 10000
                dKeyContent = dKeyContent Mod 10000
            ElseIf z = 3 Then
                dKeyContent = dKeyContent + ((Asc(Mid(sTemp, z, 1)) - 48) * 3333) Mod 10000
                dKeyContent = dKeyContent Mod 10000
            ElseIf z = 4 Then
                dKeyContent = dKeyContent + ((Asc(Mid(sTemp, z, 1)) - 48) * 444) Mod 10000
                dKeyContent = dKeyContent Mod 10000
            ElseIf z = 5 Then
                dKeyContent = dKeyContent + ((Asc(Mid(sTemp, z, 1)) - 48) * 555) Mod 10000
                dKeyContent = dKeyContent Mod 10000
            ElseIf z = 6 Then
                ' The sixth step has no reduction of its own; the Mod after the loop covers it.
                dKeyContent = dKeyContent + ((Asc(Mid(sTemp, z, 1)) - 48) * 666) Mod 10000
            End If
        Next

        dKeyContent = dKeyContent Mod 10000

        sTemp = Mid(Key, 8, 4)
        nLen = Len(sTemp)

        ' Subtracts the suffix digit by digit with place values 1000, 100, 10 and 1. Both the
        ' total and the suffix lie in 0 to 9999, so a result of zero means they are exactly equal.
        For z = 1 To nLen
            If z = 1 Then
                dKeyContent = dKeyContent - ((Asc(Mid(sTemp, z, 1)) - 48) * 1000)
            ElseIf z = 2 Then
                dKeyContent = dKeyContent - ((Asc(Mid(sTemp, z, 1)) - 48) * 100)
            ElseIf z = 3 Then
                dKeyContent = dKeyContent - ((Asc(Mid(sTemp, z, 1)) - 48) * 10)
            ElseIf z = 4 Then
                dKeyContent = dKeyContent - ((Asc(Mid(sTemp, z, 1)) - 48) * 1)
            End If
        Next

        If dKeyContent = 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Holds the result of the latest SetKey call, so a failed key clears an earlier success.
    ''' </summary>
    Private blnKeyVerified As Boolean

    ''' <summary>
    ''' Returns the same value it stores, so callers can check the result directly or rely on the
    ''' field.
    ''' </summary>
    Public Function SetKey(ByVal Key As String) As Boolean

        If VerifyKeyBeliveMechanism(Key) Then
            blnKeyVerified = True
            Return True
        Else
            blnKeyVerified = False
            Return False
        End If

    End Function

#Region " IDisposable Support "

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Signatures for the class's notifications: file events and messages carry a string, and
    ''' OnComm carries an Integer count.
    ''' </summary>
    Public Delegate Sub AbortTransferEventHandler()
    Public Delegate Sub CDChangedEventHandler()
    Public Delegate Sub CTSChangedEventHandler()
    Public Delegate Sub DSRChangedEventHandler()
    Public Delegate Sub DoInitEventHandler()
    Public Delegate Sub FinishFileEventHandler(ByVal FileName As String)
    Public Delegate Sub FinishTransferEventHandler()
    Public Delegate Sub HasErrorEventHandler(ByVal ErrorMsg As String)
    Public Delegate Sub HasWarningEventHandler(ByVal WarningMsg As String)
    Public Delegate Sub OnCommEventHandler(ByVal Count As Integer)
    Public Delegate Sub OneBlockDoneEventHandler()
    Public Delegate Sub RingChangedEventHandler()
    Public Delegate Sub StartFileEventHandler(ByVal FileName As String)

    ''' <summary>
    ''' Sequential layout maps these fields in order onto the native device-control block, so their
    ''' order and sizes must not change. flags and fdummy2 together occupy four bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure DCB
        Dim dcblength As Integer
        Dim baudrate As Integer
        Dim flags As Int16
        Dim fdummy2 As Int16
        Dim wreserved As Int16
        Dim xonlim As Int16
        Dim xofflim As Int16
        Dim bytesize As Byte
        Dim parity As Byte
        Dim stopbits As Byte
        Dim xonchar As Byte
        Dim xoffchar As Byte
        Dim errorchar As Byte
        Dim eofchar As Byte
        Dim evtchar As Byte
        Dim wreserved2 As Int16
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Private Structure COMMTIMEOUTS
        Dim readintervaltimeout As Integer
        Dim readtotaltimeoutmultiplier As Integer
        Dim readtotaltimeoutconstant As Integer
        Dim writetotaltimeoutmultiplier As Integer
        Dim writetotaltimeoutconstant As Integer
    End Structure

    ''' <summary>
    ''' The Flags attribute lets values be combined bitwise, e.g. RxChar Or Ring gives &amp;H101.
    ''' </summary>
    <Flags()> _
    Private Enum EventMask As Integer
        RxChar = &H1    ' Any Character received 
        RXFlag = &H2    ' Received certain character 
        TxBufferEmpty = &H4 ' Transmit Buffer is empty 
        ClearToSend = &H8 ' CTS (Clear-to-Send) changed state
        DataSetReady = &H10 ' DSR (Data-Set-Ready) changed state
        CarrierDetect = &H20    ' RLSD (Receive-Line-Signal-Detect) changed state 
        Break = &H40    ' BREAK received 
        StatusError = &H80  ' Line status error occurred 
        Ring = &H100    ' Ring signal detected 
    End Enum

    <StructLayout(LayoutKind.Sequential)> _
    Private Structure OVERLAPPED
        Dim Internal As Integer
        Dim InternalHigh As Integer
        Dim Offset As Integer
        Dim OffsetHigh As Integer
        ''' <summary>
        ''' The event handle is held as an Integer, so this layout assumes 32-bit handles.
        ''' </summary>
        Dim hEvent As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Private Structure COMSTAT
        Dim fbitfields As Integer   ' See Comment in Win32API.txt 
        Dim cbinque As Integer      ' bytes in input buffer 
        Dim cboutque As Integer     ' bytes in output buffer 
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Private Structure COMMCONFIG
        Dim dwsize As Integer
        Dim wversion As Short
        Dim wreserved As Short
        ''' <summary>
        ''' DCB is embedded by value, so any change to DCB shifts every later field of this
        ''' structure.
        ''' </summary>
        Dim dcbx As DCB
        Dim dwprovidersubtype As Integer
        Dim dwprovideroffset As Integer
        Dim dwprovidersize As Integer
        Dim wcproviderdata As Short
    End Structure

#Region " Enumeration used in GSM SMS Module "

    Public Enum enumAction As Integer
        aUpload = 0
        aDownload = 1
    End Enum

    Public Enum enumStopBits As Integer
        sb1Bit = 0
        ''' <summary>
        ''' sb1x5Bits stands for one and a half stop bits.
        ''' </summary>
        sb1x5Bits = 1
        sb2Bits = 2
    End Enum

    Public Enum enumParity As Integer
        pNone = 0
        pOdd = 1
        pEven = 2
        pMark = 3
        pSpace = 4
    End Enum

    Public Enum enumFlowControl As Integer
        fcNone = 0
        fcXonXoff = 1
        fcHardware = 2
        fcDTR = 3
        fcRTS = 4
        fcDTR_RTS = 5
    End Enum

    ''' <summary>
    ''' These values are indexes, not bit counts: db8Bits is 4, not 8.
    ''' </summary>
    Public Enum enumDataBits As Integer
        db4Bits = 0
        db5Bits = 1
        db6Bits = 2
        db7Bits = 3
        db8Bits = 4
    End Enum

    Public Enum enumProtocol As Integer
        pXModemChecksum = 0
        pXModemCRC = 1
        pXModem1K = 2
        pYModem = 3
        pYModemG = 4
        pZModem = 5
        pKermit = 6
    End Enum

#End Region

End Class
