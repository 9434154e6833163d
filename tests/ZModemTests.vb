Imports System.IO
Imports System.Text
Imports System.Threading
Imports Xunit

''' <summary>The ZModem jobs of both parts, against lrzsz (rz, sz) on the other end of the cable.</summary>
Public Class ZModemTests

    ' sz flushes its terminal right after writing the closing "OO"; on a pty that can drop them before
    ' socat passes them on, so sz talks through pipes here.
    Private Const Sz As String = "sh -c 'cat | sz {0} | cat'"

    Private Shared Function Component(part As String, mode As Integer, work As String) As Part
        Dim p As New Part(part)
        p.Ready(work, mode, 5)
        Return p
    End Function

    <Theory, InlineData("002"), InlineData("001")>
    Public Sub UploadTwoFilesToRz(part As String)
        Using cable As New Cable()
            Dim src = Directory.CreateDirectory(Path.Combine(cable.Folder, "src")).FullName
            Dim dst = Directory.CreateDirectory(Path.Combine(cable.Folder, "dst")).FullName
            Dim a = cable.MakeFile(src, "a.bin", 3000), b = cable.MakeFile(src, "b.bin", 5555)
            Dim p = Component(part, 0, src)
            p.C.XferAddFile("a.bin") : p.C.XferAddFile("b.bin")
            Dim peer = cable.StartPeer("rz", dst)
            p.C.XferStart = True
            Assert.True(p.Saw("FinishTransfer", 60000))
            Assert.True(peer.WaitForExit(10000))
            Assert.Equal(a, File.ReadAllBytes(Path.Combine(dst, "a.bin")))
            Assert.Equal(b, File.ReadAllBytes(Path.Combine(dst, "b.bin")))
            Assert.Equal({"DoInit", "StartFile:a.bin", "OneBlockDone", "OneBlockDone", "OneBlockDone", "FinishFile:a.bin", "StartFile:b.bin"}, p.Log.Take(7))
            Assert.Equal({"OneBlockDone", "FinishFile:b.bin", "FinishTransfer"}, p.Log.Skip(p.Log.Count - 3))
        End Using
    End Sub

    <Theory, InlineData("002"), InlineData("001")>
    Public Sub DownloadTwoFilesFromSz(part As String)
        Using cable As New Cable()
            Dim src = Directory.CreateDirectory(Path.Combine(cable.Folder, "src")).FullName
            Dim dst = Directory.CreateDirectory(Path.Combine(cable.Folder, "dst")).FullName
            Dim a = cable.MakeFile(src, "a.bin", 3000), b = cable.MakeFile(src, "b.bin", 5555)
            Dim p = Component(part, 1, dst)
            p.C.XferStart = True
            cable.StartPeer(String.Format(Sz, "a.bin b.bin"), src)
            Assert.True(p.Saw("FinishTransfer", 60000))
            Assert.Equal(a, File.ReadAllBytes(Path.Combine(dst, "a.bin")))
            Assert.Equal(b, File.ReadAllBytes(Path.Combine(dst, "b.bin")))
            Assert.Equal({"FinishFile:a.bin", "FinishFile:b.bin"}, p.Log.Where(Function(e) e.StartsWith("FinishFile")))
        End Using
    End Sub

    <Theory, InlineData("002"), InlineData("001")>
    Public Sub NameLeavingWorkDirIsRefused(part As String)
        Using cable As New Cable()
            Dim src = Directory.CreateDirectory(Path.Combine(cable.Folder, "src", "sub")).FullName
            Dim dst = Directory.CreateDirectory(Path.Combine(cable.Folder, "dst", "work")).FullName
            cable.MakeFile(Path.Combine(cable.Folder, "src"), "up.bin", 700)
            Dim p = Component(part, 1, dst)
            p.C.XferStart = True
            Dim peer = cable.StartPeer("sz -f ../up.bin", src)
            Assert.True(p.Saw("AbortTransfer", 60000))
            Assert.EndsWith("../up.bin", Assert.Single(p.Log.Where(Function(e) e.StartsWith("HasError"))))
            Assert.False(File.Exists(Path.Combine(cable.Folder, "dst", "up.bin")))
            peer.Kill()
        End Using
    End Sub

    <Theory, InlineData("002"), InlineData("001")>
    Public Sub StopEndsTransferAndFreesComponent(part As String)
        Using cable As New Cable()
            Dim src = Directory.CreateDirectory(Path.Combine(cable.Folder, "src")).FullName
            Dim dst = Directory.CreateDirectory(Path.Combine(cable.Folder, "dst")).FullName
            Dim a = cable.MakeFile(src, "a.bin", 1500)
            Dim p = Component(part, 0, src)
            p.C.XferAddFile("a.bin")
            ' Upload to a far end that swallows everything: stopped while waiting for the receiver.
            Dim sink = cable.StartPeer("dd of=/dev/null", dst)
            p.C.XferStart = True
            Thread.Sleep(1000)
            p.C.XferStop = True
            Thread.Sleep(8000) ' a stop ends without an event, and its timer stops (001: 7.5 s a period)
            Assert.Empty(p.Log.Where(Function(e) e.StartsWith("Has")))
            ' Then free for a download within one receive wait (the handshake's own give-up takes 30 s).
            p.C.XferMode = 1 : p.C.XferWorkDir = dst & "//"
            Dim deadline = DateTime.Now.AddSeconds(20)
            Do
                Dim aborts = p.Count("AbortTransfer")
                p.C.XferStart = True
                If p.Count("AbortTransfer") = aborts Then Exit Do
                Assert.True(DateTime.Now < deadline, "still busy")
                Thread.Sleep(500)
            Loop
            Thread.Sleep(500) : sink.Kill() : sink.WaitForExit()
            cable.StartPeer(String.Format(Sz, "a.bin"), src)
            Assert.True(p.Saw("FinishTransfer", 60000))
            Assert.Equal(a, File.ReadAllBytes(Path.Combine(dst, "a.bin")))
        End Using
    End Sub

    ''' <summary>A ZModem hex header of the given type and four header bytes (zero when none are given).</summary>
    Private Shared Function HexHeader(type As Byte, ParamArray header As Byte()) As Byte()
        If header.Length = 0 Then header = {0, 0, 0, 0}
        Dim crc = 0
        For Each b In {type}.Concat(header)
            crc = crc Xor (CInt(b) << 8)
            For i = 1 To 8
                crc = If((crc And &H8000) <> 0, (crc << 1) Xor &H1021, crc << 1) And &HFFFF
            Next
        Next
        Dim hex = String.Concat({type}.Concat(header).Select(Function(b) b.ToString("x2")))
        Return Encoding.ASCII.GetBytes($"**{ChrW(24)}B{hex}{crc:x4}" & vbCr).Concat({CByte(&H8A), CByte(&H11)}).ToArray()
    End Function

    ''' <summary>A ZModem binary header with a CRC-32 (ZBIN32) of the given type and a zero position, control characters escaped.</summary>
    Private Shared Function Bin32Header(type As Byte) As Byte()
        Dim raw As New List(Of Byte) From {type, 0, 0, 0, 0}
        Dim crc = &HFFFFFFFFUI
        For Each b In raw
            crc = crc Xor b
            For i = 1 To 8
                crc = If((crc And 1UI) <> 0, (crc >> 1) Xor &HEDB88320UI, crc >> 1)
            Next
        Next
        raw.AddRange(BitConverter.GetBytes(Not crc))   ' least significant byte first
        Return {CByte(42), CByte(24), CByte(67)}.Concat(raw.SelectMany(Function(b) If((b And &H60) = 0, {CByte(24), CByte(b Xor &H40)}, {b}))).ToArray()
    End Function

    <Theory, InlineData("002"), InlineData("001")>
    Public Sub DownloadWithoutOverAndOutIsReleased(part As String)
        Using cable As New Cable()
            Dim p = Component(part, 1, cable.Folder)
            p.C.XferStart = True
            cable.PeerWrite(HexHeader(0))       ' ZRQINIT
            Assert.Equal(21, cable.PeerRead(21).Length)   ' ZRINIT
            cable.PeerWrite(HexHeader(8))       ' ZFIN
            Assert.Equal(20, cable.PeerRead(20).Length)   ' ZFIN
            cable.PeerWrite(Encoding.ASCII.GetBytes("XX"))
            Assert.True(p.Saw("AbortTransfer", 30000))
            Assert.Equal(0, p.Count("FinishTransfer"))
        End Using
    End Sub

    <Theory, InlineData("002"), InlineData("001")>
    Public Sub DownloadWithBadFileHeaderIsReleased(part As String)
        Using cable As New Cable()
            Dim p = Component(part, 1, cable.Folder)
            p.C.XferStart = True
            cable.PeerWrite(HexHeader(0))       ' ZRQINIT
            Assert.Equal(21, cable.PeerRead(21).Length)   ' ZRINIT
            cable.PeerWrite(HexHeader(4))       ' ZFILE
            cable.PeerWrite(Encoding.ASCII.GetBytes("a.bin" & vbNullChar & "3" & vbNullChar).Concat({CByte(24), CByte(&H6B), CByte(0), CByte(0)}).ToArray())   ' its file information with a wrong CRC
            Assert.True(p.Saw("AbortTransfer", 30000))
            Assert.Equal(0, p.Count("StartFile"))
        End Using
    End Sub

    <Theory, InlineData("002"), InlineData("001")>
    Public Sub DownloadReadsBinaryHeaders(part As String)
        Using cable As New Cable()
            Dim p = Component(part, 1, cable.Folder)
            p.C.XferStart = True
            cable.PeerWrite(HexHeader(0))       ' ZRQINIT
            Assert.Equal(21, cable.PeerRead(21).Length)   ' ZRINIT
            ' Two binary headers (CRC-16, CRC-32) cut short: a frame end where the type should be.
            cable.PeerWrite({42, 24, 65, 24, 104})
            cable.PeerWrite({42, 24, 67, 24, 104})
            cable.PeerWrite(Bin32Header(8))     ' ZFIN with a CRC-32
            Assert.Equal(20, cable.PeerRead(20).Length)   ' ZFIN
            cable.PeerWrite(Encoding.ASCII.GetBytes("OO"))
            Assert.True(p.Saw("FinishTransfer", 30000))
            Assert.Equal(0, p.Count("AbortTransfer"))
        End Using
    End Sub

    <Theory, InlineData("002"), InlineData("001")>
    Public Sub UploadWaitsForAckWithinReceiverBuffer(part As String)
        Using cable As New Cable()
            cable.MakeFile(cable.Folder, "w.bin", 8192)
            Dim p = Component(part, 0, cable.Folder)
            p.C.XferAddFile("w.bin")
            p.C.XferStart = True
            Assert.Equal(24, cable.PeerRead(24).Length)   ' "rz" CR and ZRQINIT
            cable.PeerWrite(HexHeader(1, 0, &H10, 0, 0))  ' ZRINIT: a 4096-byte buffer
            Dim last As Byte = 0
            Do                                            ' ZFILE and the file information, up to its ZCRCW
                Dim b = cable.PeerRead(1).Single()
                If last = 24 AndAlso b = &H6B Then Exit Do
                last = If(last = 24, CByte(0), b)
            Loop
            cable.PeerWrite(HexHeader(9))                 ' ZRPOS 0
            Dim sent = cable.PeerRead(16384, 5000)        ' ZDATA and the blocks up to the next ZCRCW
            Dim ends As New List(Of Byte)
            Dim i = 0
            While i < sent.Length - 1
                If sent(i) = 24 Then
                    If sent(i + 1) >= &H68 AndAlso sent(i + 1) <= &H6B Then ends.Add(sent(i + 1))
                    i += 1
                End If
                i += 1
            End While
            ' 1024-byte blocks: the fourth fills the buffer and asks for an acknowledgement (ZCRCW), the others go on (ZCRCG).
            Assert.Equal(New Byte() {&H69, &H69, &H69, &H6B}, ends)
        End Using
    End Sub
End Class
