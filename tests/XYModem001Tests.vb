Imports System.IO
Imports System.Text
Imports System.Threading
Imports Xunit

''' <summary>The XModem, YModem and YModem-G jobs of part 001 (issue 4), against lrzsz on the other end of the cable.</summary>
Public Class XYModem001Tests

    ' lrzsz flushes its terminal right after its last write, which can drop those bytes on a pty, so it talks
    ' through pipes; the cat in front is ended with it, or it would take the next bytes on the line.
    Private Const Piped As String = "sh -c 'exec 3<&0; f=.pipe$$; mkfifo $f; cat <&3 >$f & c=$!; {0} <$f | cat; kill $c; rm $f'"

    Private Shared Function MakeFile(folder As String, name As String, length As Integer) As Byte()
        Dim data(length - 1) As Byte
        Call New Random(length).NextBytes(data)
        data(length - 1) = &H55 ' XModem cannot tell a trailing 0x1A from padding
        File.WriteAllBytes(Path.Combine(folder, name), data)
        Return data
    End Function

    ''' <summary>The received bytes are the data followed by nothing but 0x1A padding.</summary>
    Private Shared Sub SameBytes(data As Byte(), received As Byte())
        Assert.Equal(data, received.Take(data.Length))
        Assert.All(received.Skip(data.Length), Sub(b) Assert.Equal(&H1A, CInt(b)))
    End Sub

    Private Shared Function Dirs(cable As Cable) As String()
        Return {Directory.CreateDirectory(Path.Combine(cable.Folder, "src")).FullName, Directory.CreateDirectory(Path.Combine(cable.Folder, "dst")).FullName}
    End Function

    Private Shared Sub Setup(p As Part, mode As Integer, protocol As Integer, work As String)
        p.C.XferClearAllFiles()
        p.C.XferSetDstFile("")
        p.C.XferProtocol = protocol
        p.C.XferMode = mode
        p.C.XferWorkDir = work & "//"
    End Sub

    Private Shared Function Events(p As Part, ParamArray names As String()) As String()
        SyncLock p.Log
            Return p.Log.Where(Function(e) names.Any(Function(n) e.StartsWith(n))).ToArray()
        End SyncLock
    End Function

    ''' <summary>The event names of the log, without their messages.</summary>
    Private Shared Function Names(p As Part) As String()
        SyncLock p.Log
            Return p.Log.Select(Function(e) e.Split(":"c)(0)).ToArray()
        End SyncLock
    End Function

    ''' <summary>Writes to end B through a stream of its own: under Mono a write on the reading stream first sends back its read-ahead.</summary>
    Private Shared Sub Send(cable As Cable, ParamArray data As Byte())
        Using s As New FileStream(cable.PeerEnd, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
            s.Write(data, 0, data.Length)
        End Using
    End Sub

    ' 1. Upload with XModem checksum, CRC and 1K to rx; XModem takes one file only.
    <Theory, InlineData("001")>
    Public Sub XModemUploadToRx(part As String)
        Using cable As New Cable(), p As New Part(part)
            Dim d = Dirs(cable)
            p.Open()
            Setup(p, 0, 0, d(0))
            For protocol = 0 To 2
                Dim data = MakeFile(d(0), "a.bin", 2000 + protocol)
                p.C.XferClearAllFiles() : p.C.XferProtocol = protocol : p.C.XferAddFile("a.bin")
                cable.StartPeer(String.Format(Piped, If(protocol = 0, "rx a.bin", "rx -c a.bin")), d(1))
                p.C.XferStart = True
                Assert.True(p.Saw("FinishTransfer", 30000), String.Join(" ", p.Log))
                SameBytes(data, File.ReadAllBytes(Path.Combine(d(1), "a.bin")))
                File.Delete(Path.Combine(d(1), "a.bin"))
                p.Log.Clear()
            Next
            p.C.XferAddFile("b.bin")
            Assert.Equal({"HasError"}, Names(p))
        End Using
    End Sub

    ' 2. Download with XModem checksum, CRC and 1K from sx (sx -k); without XferSetDstFile the start is refused.
    <Theory, InlineData("001")>
    Public Sub XModemDownloadFromSx(part As String)
        Using cable As New Cable(), p As New Part(part)
            Dim d = Dirs(cable)
            p.Open()
            Setup(p, 1, 0, d(1))
            p.C.XferStart = True
            Assert.Equal({"HasError", "AbortTransfer"}, Names(p))
            For protocol = 0 To 2
                Dim data = MakeFile(d(0), "a.bin", 3000 + protocol)
                p.Log.Clear()
                p.C.XferProtocol = protocol : p.C.XferSetDstFile("got" & protocol & ".bin")
                cable.StartPeer(String.Format(Piped, If(protocol = 2, "sx -k a.bin", "sx a.bin")), d(0))
                Thread.Sleep(500)
                p.C.XferStart = True
                Assert.True(p.Saw("FinishTransfer", 30000), String.Join(" ", p.Log))
                SameBytes(data, File.ReadAllBytes(Path.Combine(d(1), "got" & protocol & ".bin")))
            Next
        End Using
    End Sub

    ' 3. YModem upload of two files to rb and download of two files from sb.
    <Theory, InlineData("001")>
    Public Sub YModemBatchBothWays(part As String)
        Using cable As New Cable(), p As New Part(part)
            Dim d = Dirs(cable)
            Dim a = MakeFile(d(0), "a.bin", 3000), b = MakeFile(d(0), "b.bin", 5555)
            p.Open()
            Setup(p, 0, 3, d(0))
            p.C.XferAddFile("a.bin") : p.C.XferAddFile("b.bin")
            cable.StartPeer(String.Format(Piped, "rb"), d(1))
            p.C.XferStart = True
            Assert.True(p.Saw("FinishTransfer", 30000), String.Join(" ", p.Log))
            SameBytes(a, File.ReadAllBytes(Path.Combine(d(1), "a.bin")))
            SameBytes(b, File.ReadAllBytes(Path.Combine(d(1), "b.bin")))
            Assert.Equal({"FinishFile:a.bin", "FinishFile:b.bin", "FinishTransfer"}, Events(p, "FinishFile", "FinishTransfer", "Abort", "HasError"))
            Directory.Delete(d(1), True) : Directory.CreateDirectory(d(1))
            p.Log.Clear()
            Setup(p, 1, 3, d(1))
            cable.StartPeer(String.Format(Piped, "sb a.bin b.bin"), d(0))
            Thread.Sleep(500)
            p.C.XferStart = True
            Assert.True(p.Saw("FinishTransfer", 30000), String.Join(" ", p.Log))
            Assert.Equal(a, File.ReadAllBytes(Path.Combine(d(1), "a.bin")))
            Assert.Equal(b, File.ReadAllBytes(Path.Combine(d(1), "b.bin")))
            Assert.Equal({"FinishFile:a.bin", "FinishFile:b.bin", "FinishTransfer"}, Events(p, "FinishFile", "FinishTransfer", "Abort", "HasError"))
        End Using
    End Sub

    ' 4. YModem-G upload of two files to a G receiver played here, and download from sb.
    <Theory, InlineData("001")>
    Public Sub YModemGBothWays(part As String)
        Using cable As New Cable(), p As New Part(part)
            Dim d = Dirs(cable)
            Dim a = MakeFile(d(0), "a.bin", 5000), b = MakeFile(d(0), "b.bin", 2000)
            p.Open()
            Setup(p, 0, 4, d(0))
            p.C.XferAddFile("a.bin") : p.C.XferAddFile("b.bin")
            p.C.XferStart = True
            ' The receiver asks with 'G' for each header and takes the blocks unacknowledged; EOT gets ACK and 'G'.
            Dim got As New Dictionary(Of String, List(Of Byte)), name = ""
            Send(cable, 71)
            Do
                Dim lead = cable.PeerRead(1)
                Assert.True(lead.Length = 1 AndAlso lead(0) <> 24, String.Join(" ", p.Log))
                If lead(0) = 4 Then Send(cable, 6, 71) : Continue Do
                Dim block = cable.PeerRead(If(lead(0) = 1, 132, 1028))
                Dim data = block.Skip(2).Take(block.Length - 4).ToArray()
                If block(0) <> 0 Then got(name).AddRange(data) : Continue Do
                If data(0) = 0 Then Exit Do
                name = Encoding.ASCII.GetString(data, 0, Array.IndexOf(data, CByte(0)))
                got(name) = New List(Of Byte)
            Loop
            Assert.True(p.Saw("FinishTransfer"), String.Join(" ", p.Log))
            Assert.Equal({"a.bin", "b.bin"}, got.Keys)
            SameBytes(a, got("a.bin").ToArray())
            SameBytes(b, got("b.bin").ToArray())
            p.Log.Clear()
            Setup(p, 1, 4, d(1))
            cable.StartPeer(String.Format(Piped, "sb a.bin"), d(0))
            Thread.Sleep(500)
            p.C.XferStart = True
            Assert.True(p.Saw("FinishTransfer", 30000), String.Join(" ", p.Log))
            Assert.Equal(a, File.ReadAllBytes(Path.Combine(d(1), "a.bin")))
        End Using
    End Sub

    ''' <summary>Samples XferCurr* until FinishTransfer: each sample names the file with its size and the bytes so far; then checks the events.</summary>
    Private Shared Sub Progress(p As Part, name As String, size As Integer, length As Integer)
        Dim last = 0
        Dim deadline = DateTime.Now.AddSeconds(30)
        Do While p.Count("FinishTransfer") = 0
            Assert.True(DateTime.Now < deadline, String.Join(" ", p.Log))
            Dim n As String = p.C.XferCurrFileName, bytes As Integer = p.C.XferCurrBytes
            If p.Count("OneBlockDone") > 0 Then ' StartFile has set them
                Assert.Equal(name, n)
                Assert.Equal(size, CInt(p.C.XferCurrFileSize))
                Assert.InRange(bytes, last, length)
                last = bytes
            End If
            Thread.Sleep(5)
        Loop
        Assert.Equal({name, size, length}, {p.C.XferCurrFileName, p.C.XferCurrFileSize, p.C.XferCurrBytes})
        Dim blocks = Enumerable.Repeat("OneBlockDone", p.Count("OneBlockDone"))
        Assert.Equal({"DoInit", "StartFile:" & name}.Concat(blocks).Concat({"FinishFile:" & name, "FinishTransfer"}), p.Log)
    End Sub

    ' 5. The events in order, and XferCurrFileName/FileSize/Bytes during and after an upload and a download.
    <Theory, InlineData("001")>
    Public Sub EventsAndProgress(part As String)
        Using cable As New Cable(), p As New Part(part)
            Dim d = Dirs(cable)
            MakeFile(d(0), "a.bin", 3000)
            p.Open()
            Setup(p, 0, 1, d(0))
            p.C.XferAddFile("a.bin")
            cable.StartPeer(String.Format(Piped, "rx -c a.bin"), d(1))
            p.C.XferStart = True
            Progress(p, "a.bin", 3000, 3000)
            p.Log.Clear()
            Setup(p, 1, 3, d(1))
            File.Delete(Path.Combine(d(1), "a.bin"))
            cable.StartPeer(String.Format(Piped, "sb a.bin"), d(0))
            Thread.Sleep(500)
            p.C.XferStart = True
            Progress(p, "a.bin", 3000, 3000)
        End Using
    End Sub

    ' 6. XferStart refuses a closed port, a missing work folder, a missing upload file and a second start; a refused start leaves it free.
    <Theory, InlineData("001")>
    Public Sub XferStartChecks(part As String)
        Using cable As New Cable(), p As New Part(part)
            Dim d = Dirs(cable)
            MakeFile(d(0), "a.bin", 3000)
            p.AcceptKey() : p.C.Port = "COM1"
            Setup(p, 0, 3, d(0) & "/none")
            p.C.XferAddFile("a.bin") : p.C.XferAddFile("gone.bin")
            p.C.XferStart = True ' port closed
            p.C.PortOpen = True
            p.C.XferStart = True ' no work folder
            p.C.XferWorkDir = d(0) & "//"
            p.C.XferStart = True ' gone.bin missing
            Assert.Equal({"HasError", "AbortTransfer", "HasError", "AbortTransfer", "HasError", "AbortTransfer"}, Names(p))
            p.Log.Clear()
            Setup(p, 1, 3, d(1))
            p.C.XferStart = True
            Assert.Equal({67}, cable.PeerRead(1).Select(Function(x) CInt(x))) ' the first byte on the line
            p.C.XferStart = True ' busy
            Assert.Equal({"DoInit", "HasError", "AbortTransfer"}, Names(p))
            p.C.XferStop = True
        End Using
    End Sub

    ' 7. XferStop during an upload: the peer sees CAN, no event follows, and the next transfer runs.
    <Theory, InlineData("001")>
    Public Sub XferStopEndsTransfer(part As String)
        Using cable As New Cable(), p As New Part(part)
            Dim d = Dirs(cable)
            Dim a = MakeFile(d(0), "a.bin", 3000)
            p.Open()
            Setup(p, 0, 1, d(0))
            p.C.XferAddFile("a.bin")
            p.C.XferStart = True
            Send(cable, 67)
            Assert.Equal(133, cable.PeerRead(133).Length)
            Thread.Sleep(300) ' it waits for the ACK
            p.C.XferStop = True
            Assert.Equal({24, 24, 24, 8, 8, 8}, cable.PeerRead(6).Select(Function(x) CInt(x)))
            Thread.Sleep(8000) ' longer than one timeout period: the stopped transfer must not go on counting
            Assert.Equal({"DoInit", "StartFile:a.bin", "OneBlockDone"}, p.Log)
            cable.StartPeer(String.Format(Piped, "rx -c a.bin"), d(1))
            p.C.XferStart = True
            Assert.True(p.Saw("FinishTransfer", 30000), String.Join(" ", p.Log))
            SameBytes(a, File.ReadAllBytes(Path.Combine(d(1), "a.bin")))
        End Using
    End Sub

    ' 8. A silent peer: a warning per 7.5 s period, then HasError, and the download gives up.
    <Theory, InlineData("001")>
    Public Sub SilentPeerGivesUp(part As String)
        Using cable As New Cable(), p As New Part(part)
            Dim d = Dirs(cable)
            p.Open()
            Setup(p, 1, 1, d(1))
            p.C.XferSetDstFile("a.bin")
            p.C.XferStart = True
            Assert.True(p.Saw("AbortTransfer", 60000), String.Join(" ", p.Log))
            Thread.Sleep(200) ' the timer's HasError and the worker's AbortTransfer come from two threads
            Assert.Equal({"HasWarning:1", "HasWarning:2", "HasWarning:3", "HasWarning:4", "HasWarning:5", "HasError"}, Events(p, "HasWarning", "HasError").Select(Function(e) e.TrimEnd(":"c)))
            Assert.Equal(6, cable.PeerRead(6).Where(Function(x) x = 67).Count())
        End Using
    End Sub

End Class
