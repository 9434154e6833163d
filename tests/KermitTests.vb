Imports System.IO
Imports System.Threading
Imports Xunit

''' <summary>Kermit in both directions against C-Kermit on the other end of the cable.</summary>
Public Class KermitTests

    ''' <summary>Runs C-Kermit in the folder on the cable's end B with one command (receive, send …), then exits.</summary>
    Private Shared Function Kermit(cable As Cable, folder As String, command As String) As Process
        Dim k = Process.Start(New ProcessStartInfo("sh", $"-c ""cd '{folder}' && exec kermit -Y -B -C 'set line {cable.PeerEnd}, set carrier-watch off, set flow none, set file names literal, {command}, exit' >/dev/null 2>&1""") With {.UseShellExecute = False})
        Thread.Sleep(1000) ' lets it open the line before the component speaks
        Return k
    End Function

    ''' <summary>A component with COM1 open, Kermit chosen, the direction set and the work folder "work" under the cable's folder.</summary>
    Private Shared Function Start(cable As Cable, part As String, mode As Integer, ByRef work As String, ByRef peer As String) As Part
        work = Path.Combine(cable.Folder, "work") : peer = Path.Combine(cable.Folder, "peer")
        Directory.CreateDirectory(work) : Directory.CreateDirectory(peer)
        Dim p As New Part(part)
        p.Ready(work, mode, 6)
        Return p
    End Function

    Private Shared Function Files(p As Part) As String
        SyncLock p.Log
            Return String.Join(" ", p.Log.Where(Function(e) e.StartsWith("StartFile") OrElse e.StartsWith("FinishFile") OrElse e = "FinishTransfer"))
        End SyncLock
    End Function

    <Theory, InlineData("002"), InlineData("001")>
    Public Sub UploadTwoFiles(part As String)
        Using cable As New Cable()
            Dim work As String = Nothing, peer As String = Nothing
            Dim p = Start(cable, part, 0, work, peer)
            cable.MakeFile(work, "one.bin", 3001)
            cable.MakeFile(work, "two.txt", 1234)
            p.C.XferAddFile("one.bin") : p.C.XferAddFile("two.txt")
            Dim k = Kermit(cable, peer, "receive")
            p.C.XferStart = True
            Assert.True(p.Saw("FinishTransfer", 60000), String.Join(" ", p.Log))
            Assert.True(k.WaitForExit(20000))
            Assert.Equal(0, k.ExitCode)
            Assert.Equal(File.ReadAllBytes(Path.Combine(work, "one.bin")), File.ReadAllBytes(Path.Combine(peer, "one.bin")))
            Assert.Equal(File.ReadAllBytes(Path.Combine(work, "two.txt")), File.ReadAllBytes(Path.Combine(peer, "two.txt")))
            Assert.Equal("StartFile:one.bin FinishFile:one.bin StartFile:two.txt FinishFile:two.txt FinishTransfer", Files(p))
            Assert.True(p.Count("OneBlockDone") >= 2)
        End Using
    End Sub

    <Theory, InlineData("002"), InlineData("001")>
    Public Sub DownloadTwoFiles(part As String)
        Using cable As New Cable()
            Dim work As String = Nothing, peer As String = Nothing
            Dim p = Start(cable, part, 1, work, peer)
            cable.MakeFile(peer, "one.bin", 3001)
            cable.MakeFile(peer, "two#0000.txt", 1234)
            p.C.XferStart = True
            Dim k = Kermit(cable, peer, "msend one.bin two?0000.txt")
            Assert.True(p.Saw("FinishTransfer", 60000), String.Join(" ", p.Log))
            Assert.True(k.WaitForExit(20000))
            Assert.Equal(0, k.ExitCode)
            Assert.Equal(File.ReadAllBytes(Path.Combine(peer, "one.bin")), File.ReadAllBytes(Path.Combine(work, "one.bin")))
            Assert.Equal(File.ReadAllBytes(Path.Combine(peer, "two#0000.txt")), File.ReadAllBytes(Path.Combine(work, "two#0000.txt")))
            Assert.Equal("StartFile:one.bin FinishFile:one.bin StartFile:two#0000.txt FinishFile:two#0000.txt FinishTransfer", Files(p))
        End Using
    End Sub

    <Theory, InlineData("002"), InlineData("001")>
    Public Sub DownloadRefusesNameOutsideWorkFolder(part As String)
        Using cable As New Cable()
            Dim work As String = Nothing, peer As String = Nothing
            Dim p = Start(cable, part, 1, work, peer)
            cable.MakeFile(peer, "one.bin", 1500)
            p.C.XferStart = True
            Dim k = Kermit(cable, peer, "send /as-name:../evil.bin one.bin")
            Assert.True(p.Saw("AbortTransfer", 60000), String.Join(" ", p.Log))
            Assert.Contains(p.Log.ToArray(), Function(e) e.StartsWith("HasError") AndAlso e.EndsWith("../evil.bin"))
            Assert.False(File.Exists(Path.Combine(cable.Folder, "evil.bin")))
            If Not k.HasExited Then k.Kill()
        End Using
    End Sub

    <Theory, InlineData("002"), InlineData("001")>
    Public Sub StopEndsTransferAndFreesComponent(part As String)
        Using cable As New Cable()
            Dim work As String = Nothing, peer As String = Nothing
            Dim p = Start(cable, part, 0, work, peer)
            cable.MakeFile(work, "one.bin", 9001)
            p.C.XferAddFile("one.bin")
            ' Stopped while it waits for a silent far end's reply: the cancel goes out, and nothing follows.
            p.C.XferStart = True
            Thread.Sleep(1500)
            p.C.XferStop = True
            Thread.Sleep(8000) ' its timer stops too (001: 7.5 s a period)
            Assert.Empty(p.Log.Where(Function(e) e.StartsWith("Has")))
            Dim seen As New Text.StringBuilder() ' read byte by byte, so no read is left to take C-Kermit's bytes
            While Not seen.ToString().Contains("Cancelled") : seen.Append(ChrW(cable.PeerRead(1).Single())) : End While
            Dim k = Kermit(cable, peer, "receive")
            p.C.XferStart = True
            Assert.True(p.Saw("OneBlockDone", 30000), String.Join(" ", p.Log))
            p.C.XferStop = True
            Assert.True(k.WaitForExit(10000), "the peer saw no error packet")
            Assert.NotEqual(0, k.ExitCode)
            Assert.Equal(0, p.Count("FinishTransfer"))
            p.C.XferClearAllFiles()
            cable.MakeFile(work, "two.txt", 1234)
            p.C.XferAddFile("two.txt")
            k = Kermit(cable, peer, "receive")
            p.C.XferStart = True
            Assert.True(p.Saw("FinishTransfer", 60000), String.Join(" ", p.Log))
            Assert.True(k.WaitForExit(20000))
            Assert.Equal(File.ReadAllBytes(Path.Combine(work, "two.txt")), File.ReadAllBytes(Path.Combine(peer, "two.txt")))
        End Using
    End Sub

    ''' <summary>A name too long for a short packet goes out in an extended-length file header.</summary>
    <Theory, InlineData("002"), InlineData("001")>
    Public Sub UploadLongName(part As String)
        Using cable As New Cable()
            Dim work As String = Nothing, peer As String = Nothing
            Dim p = Start(cable, part, 0, work, peer)
            Dim name = New String("n"c, 100) & ".bin"
            cable.MakeFile(work, name, 1500)
            p.C.XferAddFile(name)
            Dim k = Kermit(cable, peer, "receive")
            p.C.XferStart = True
            Assert.True(p.Saw("FinishTransfer", 30000), String.Join(" ", p.Log))
            Assert.True(k.WaitForExit(20000))
            Assert.Equal(File.ReadAllBytes(Path.Combine(work, name)), File.ReadAllBytes(Path.Combine(peer, name)))
        End Using
    End Sub

    ''' <summary>One Kermit packet with a type-1 check: MARK LEN SEQ TYPE DATA CHECK, then CR.</summary>
    Private Shared Function Packet(type As Char, seq As Integer, data As String) As Byte()
        Dim b As New List(Of Byte) From {1, CByte(35 + data.Length), CByte(32 + seq), CByte(AscW(type))}
        b.AddRange(Text.Encoding.ASCII.GetBytes(data))
        Dim s = b.Skip(1).Sum(Function(x) CInt(x))
        b.Add(CByte(32 + ((s + ((s And 192) \ 64)) And 63)))
        b.Add(13)
        Return b.ToArray()
    End Function

    ''' <summary>Reads the component's next short packet as its type, sequence and data chars, or Nothing.</summary>
    Private Shared Function NextPacket(cable As Cable, Optional ms As Integer = 5000) As String
        Dim m As Byte()
        Do
            m = cable.PeerRead(1, ms)
            If m.Length = 0 Then Return Nothing
        Loop Until m(0) = 1
        Dim rest = Text.Encoding.GetEncoding(28591).GetString(cable.PeerRead(cable.PeerRead(1).Single() - 32 + 1))
        Return rest.Substring(1, 1) & rest.Substring(0, 1) & rest.Substring(2, rest.Length - 4)
    End Function

    ''' <summary>Plays the receiver up to the file header of an upload of one.bin and returns that header.</summary>
    Private Shared Function FileHeader(cable As Cable, p As Part, work As String) As String
        cable.MakeFile(work, "one.bin", 3001)
        p.C.XferAddFile("one.bin")
        p.C.XferStart = True
        Assert.StartsWith("S ", NextPacket(cable))
        cable.PeerWrite(Packet("Y"c, 0, "p% @-#Y1~ "))
        Dim header = NextPacket(cable)
        Assert.StartsWith("F!one.bin", header)
        Return header
    End Function

    ''' <summary>Plays the receiver up to the first data block of an upload and returns that block.</summary>
    Private Shared Function FirstBlock(cable As Cable, p As Part, work As String) As String
        FileHeader(cable, p, work)
        cable.PeerWrite(Packet("Y"c, 1, ""))
        Dim block = NextPacket(cable)
        Assert.StartsWith("D""", block)
        Return block
    End Function

    ''' <summary>A NAK of the file header brings the same header again.</summary>
    <Theory, InlineData("002"), InlineData("001")>
    Public Sub UploadResendsFileHeaderOnNak(part As String)
        Using cable As New Cable()
            Dim work As String = Nothing, peer As String = Nothing
            Dim p = Start(cable, part, 0, work, peer)
            Dim header = FileHeader(cable, p, work)
            cable.PeerWrite(Packet("N"c, 1, ""))
            Assert.Equal(header, NextPacket(cable))
        End Using
    End Sub

    ''' <summary>An acknowledgement of the block before (a late duplicate) brings the same block again, not the next one under its number.</summary>
    <Theory, InlineData("002"), InlineData("001")>
    Public Sub UploadResendsBlockOnStaleAck(part As String)
        Using cable As New Cable()
            Dim work As String = Nothing, peer As String = Nothing
            Dim p = Start(cable, part, 0, work, peer)
            Dim block = FirstBlock(cable, p, work)
            cable.PeerWrite(Packet("Y"c, 1, ""))
            Assert.Equal(block, NextPacket(cable, 3000))
        End Using
    End Sub

    ''' <summary>A sender that answers with NAKs only: the sixth in a row ends the download.</summary>
    <Theory, InlineData("002"), InlineData("001")>
    Public Sub DownloadGivesUpAfterSixNaks(part As String)
        Using cable As New Cable()
            Dim work As String = Nothing, peer As String = Nothing
            Dim p = Start(cable, part, 1, work, peer)
            p.C.XferStart = True
            Thread.Sleep(500)
            cable.PeerWrite(Packet("S"c, 0, "p% @-#Y1~ "))
            Assert.StartsWith("Y ", NextPacket(cable))
            For i = 1 To 6
                cable.PeerWrite(Packet("N"c, 1, ""))
                Thread.Sleep(300)
            Next
            Assert.True(p.Saw("AbortTransfer", 3000), String.Join(" ", p.Log))
        End Using
    End Sub

    ''' <summary>A receiver that NAKs a block again and again: each NAK brings the block back, and the sixth in a row ends the upload.</summary>
    <Theory, InlineData("002"), InlineData("001")>
    Public Sub UploadGivesUpAfterSixNaks(part As String)
        Using cable As New Cable()
            Dim work As String = Nothing, peer As String = Nothing
            Dim p = Start(cable, part, 0, work, peer)
            Dim block = FirstBlock(cable, p, work)
            For i = 1 To 5
                cable.PeerWrite(Packet("N"c, 2, ""))
                Assert.Equal(block, NextPacket(cable))
            Next
            cable.PeerWrite(Packet("N"c, 2, ""))
            Assert.True(p.Saw("AbortTransfer", 3000), String.Join(" ", p.Log))
        End Using
    End Sub

End Class
