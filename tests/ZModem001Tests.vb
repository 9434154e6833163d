Imports System.IO
Imports System.Threading
Imports Xunit

''' <summary>The ZModem jobs of part 001 against lrzsz (rz, sz) on the other end of the cable.</summary>
Public Class ZModem001Tests

    ' At its exit sz flushes its terminal, which on a pty can drop the closing "OO" before socat has
    ' passed it on; so when sz sends a whole batch it talks through pipes.
    Private Const Sz As String = "sh -c 'cat | sz {0} | cat'"

    ''' <summary>Writes length random bytes to folder\name and returns them.</summary>
    Private Shared Function MakeFile(folder As String, name As String, length As Integer) As Byte()
        Dim data(length - 1) As Byte
        Call New Random(length).NextBytes(data)
        File.WriteAllBytes(Path.Combine(folder, name), data)
        Return data
    End Function

    ''' <summary>Opens the part, chooses ZModem and the direction, makes the folders src and dst and
    ''' sets the work folder (src for an upload, dst for a download); returns the component.</summary>
    Private Shared Function Prepare(cable As Cable, p As Part, mode As Integer, ByRef src As String, ByRef dst As String) As Object
        src = Directory.CreateDirectory(Path.Combine(cable.Folder, "src")).FullName
        dst = Directory.CreateDirectory(Path.Combine(cable.Folder, "dst")).FullName
        p.Open()
        p.C.XferClearAllFiles()
        p.C.XferProtocol = 5
        p.C.XferMode = mode
        p.C.XferWorkDir = If(mode = 0, src, dst) & "//"
        Return p.C
    End Function

    Private Shared Function Events(p As Part) As String
        SyncLock p.Log
            Return String.Join(" ", p.Log)
        End SyncLock
    End Function

    <Theory, InlineData("001")>
    Public Sub UploadTwoFilesToRz(part As String)
        Using cable As New Cable(), p As New Part(part)
            Dim src As String = Nothing, dst As String = Nothing
            Dim c = Prepare(cable, p, 0, src, dst)
            Dim a = MakeFile(src, "a.bin", 3000), b = MakeFile(src, "b.bin", 5555)
            c.XferAddFile("a.bin") : c.XferAddFile("b.bin")
            Dim peer = cable.StartPeer("rz", dst)
            c.XferStart = True
            Assert.True(p.Saw("FinishTransfer", 60000), Events(p))
            Assert.True(peer.WaitForExit(10000))
            Assert.Equal(a, File.ReadAllBytes(Path.Combine(dst, "a.bin")))
            Assert.Equal(b, File.ReadAllBytes(Path.Combine(dst, "b.bin")))
            Assert.Equal("DoInit StartFile:a.bin OneBlockDone OneBlockDone OneBlockDone FinishFile:a.bin " &
                         "StartFile:b.bin OneBlockDone OneBlockDone OneBlockDone OneBlockDone OneBlockDone OneBlockDone FinishFile:b.bin FinishTransfer", Events(p))
        End Using
    End Sub

    <Theory, InlineData("001")>
    Public Sub DownloadTwoFilesFromSz(part As String)
        Using cable As New Cable(), p As New Part(part)
            Dim src As String = Nothing, dst As String = Nothing
            Dim c = Prepare(cable, p, 1, src, dst)
            Dim a = MakeFile(src, "a.bin", 3000), b = MakeFile(src, "b.bin", 5555)
            c.XferStart = True
            cable.StartPeer(String.Format(Sz, "a.bin b.bin"), src)
            Assert.True(p.Saw("FinishTransfer", 60000), Events(p))
            Assert.Equal(a, File.ReadAllBytes(Path.Combine(dst, "a.bin")))
            Assert.Equal(b, File.ReadAllBytes(Path.Combine(dst, "b.bin")))
            Assert.Equal({"StartFile:a.bin", "FinishFile:a.bin", "StartFile:b.bin", "FinishFile:b.bin"}, p.Log.Where(Function(e) e.StartsWith("StartFile") OrElse e.StartsWith("FinishFile")))
        End Using
    End Sub

    <Theory, InlineData("001")>
    Public Sub NameLeavingWorkFolderIsRefused(part As String)
        Using cable As New Cable(), p As New Part(part)
            Dim src As String = Nothing, dst As String = Nothing
            Dim c = Prepare(cable, p, 1, src, dst)
            MakeFile(src, "up.bin", 700)
            c.XferStart = True
            ' sz sends the name as given, so dst & "/../up.bin" would land beside dst.
            Dim peer = cable.StartPeer("sz -f ../up.bin", Directory.CreateDirectory(Path.Combine(src, "sub")).FullName)
            Assert.True(p.Saw("AbortTransfer", 60000), Events(p))
            Assert.Equal({"HasError:../up.bin"}, p.Log.Where(Function(e) e.StartsWith("HasError")))
            Assert.False(File.Exists(Path.Combine(cable.Folder, "up.bin")))
            Assert.Empty(Directory.GetFiles(dst))
            If Not peer.HasExited Then peer.Kill()
        End Using
    End Sub

    <Theory, InlineData("001")>
    Public Sub StopEndsTransferAndFreesComponent(part As String)
        Using cable As New Cable(), p As New Part(part)
            Dim src As String = Nothing, dst As String = Nothing
            Dim c = Prepare(cable, p, 0, src, dst)
            Dim a = MakeFile(src, "a.bin", 1500)
            c.XferAddFile("a.bin")
            ' The far end swallows everything: the upload is stopped while it waits for a receiver.
            Dim sink = cable.StartPeer("dd of=/dev/null", dst)
            c.XferStart = True
            Thread.Sleep(1000)
            c.XferStop = True
            ' Free for a download once the pending receive wait (10 s) is over; the handshake's own give-up takes 45 s.
            c.XferMode = 1 : c.XferWorkDir = dst & "//"
            Dim deadline = DateTime.Now.AddSeconds(15)
            Do
                Dim aborts = p.Count("AbortTransfer")
                c.XferStart = True
                If p.Count("AbortTransfer") = aborts Then Exit Do
                Assert.True(DateTime.Now < deadline, Events(p))
                Thread.Sleep(500)
            Loop
            sink.Kill() : sink.WaitForExit()
            cable.StartPeer(String.Format(Sz, "a.bin"), src)
            Assert.True(p.Saw("FinishTransfer", 60000), Events(p))
            Assert.Equal(a, File.ReadAllBytes(Path.Combine(dst, "a.bin")))
            Assert.EndsWith("DoInit StartFile:a.bin OneBlockDone OneBlockDone FinishFile:a.bin FinishTransfer", Events(p))
        End Using
    End Sub

    ''' <summary>A ZModem hex header of the given type with all four header bytes 0.</summary>
    Private Shared Function HexHeader(type As Byte) As Byte()
        Dim crc = 0
        For Each b As Byte In {type, 0, 0, 0, 0}
            crc = crc Xor (CInt(b) << 8)
            For i = 1 To 8
                crc = If((crc And &H8000) <> 0, (crc << 1) Xor &H1021, crc << 1) And &HFFFF
            Next
        Next
        Return System.Text.Encoding.ASCII.GetBytes($"**{ChrW(24)}B{type:x2}00000000{crc:x4}{vbCr}").Concat({CByte(&H8A), CByte(&H11)}).ToArray()
    End Function

    <Theory, InlineData("001")>
    Public Sub DownloadEndingWithoutOverAndOutIsReleased(part As String)
        Using cable As New Cable(), p As New Part(part)
            Dim src As String = Nothing, dst As String = Nothing
            Dim c = Prepare(cable, p, 1, src, dst)
            c.XferStart = True
            cable.PeerWrite(HexHeader(0))                    ' ZRQINIT
            Assert.Equal(21, cable.PeerRead(21).Length)      ' ZRINIT
            cable.PeerWrite(HexHeader(8))                    ' ZFIN
            Assert.Equal(20, cable.PeerRead(20).Length)      ' ZFIN
            cable.PeerWrite({CByte(88), CByte(88)})          ' "XX" instead of "OO"
            Assert.True(p.Saw("AbortTransfer", 30000), Events(p))
            Assert.Equal("DoInit AbortTransfer", Events(p))
        End Using
    End Sub

End Class
