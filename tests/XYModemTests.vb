Imports System.IO
Imports System.Text
Imports Xunit

''' <summary>
''' XModem (checksum, CRC, 1K), YModem and YModem-G in both directions against lrzsz (or a few lines
''' playing the far end), and the rules every transfer rests on: XferStart's checks, XferStop,
''' progress, event order, timeouts.
''' </summary>
Public Class XYModemTests
    Private Const WaitMs As Integer = 60000

    ''' <summary>Makes a folder under the cable's holding a.bin, b.bin, … of the given sizes.</summary>
    Private Shared Function Folder(cable As Cable, name As String, ParamArray sizes As Integer()) As String
        Dim dir = Path.Combine(cable.Folder, name)
        Directory.CreateDirectory(dir)
        Dim rnd As New Random(sizes.Sum())
        For i = 0 To sizes.Length - 1
            Dim data(sizes(i) - 1) As Byte
            rnd.NextBytes(data)
            data(data.Length - 1) = 65 ' not the 0x1A padding
            File.WriteAllBytes(Path.Combine(dir, ChrW(97 + i) & ".bin"), data)
        Next
        Return dir
    End Function

    Private Shared Function Ready(part As String, dir As String, mode As Integer, protocol As Integer) As Part
        Dim p As New Part(part)
        p.Ready(dir, mode, protocol)
        Return p
    End Function

    ''' <summary>
    ''' lrzsz flushes its terminal as it exits, and on a pty that drops what it wrote last (rx's ACK of EOT,
    ''' sb's closing block in G mode): such a peer talks through a socket instead.
    ''' </summary>
    Private Shared Function Piped(command As String) As String
        Return "socat - EXEC:'" & command & "'"
    End Function

    ''' <summary>Waits for FinishTransfer, then for the peer program to end.</summary>
    Private Shared Sub Finished(p As Part, peer As Process)
        Assert.True(p.Saw("FinishTransfer", WaitMs), String.Join(",", p.Log))
        If peer IsNot Nothing AndAlso Not peer.WaitForExit(WaitMs) Then peer.Kill()
    End Sub

    ''' <summary>The copy equals the original, apart from 0x1A padding of the last block.</summary>
    Private Shared Sub SameBytes(original As String, copy As String)
        Dim a = File.ReadAllBytes(original), b = File.ReadAllBytes(copy)
        Assert.Equal(a, b.Take(a.Length).ToArray())
        Assert.All(b.Skip(a.Length), Sub(x) Assert.Equal(26, CInt(x)))
    End Sub

    ''' <summary>Checksum to rx (NAK), CRC and 1K to rx -c, and a checksum sender that rx -c moves to 1K with 'C'.</summary>
    <Theory, InlineData("002"), InlineData("001")>
    Public Sub XModemUpload(part As String)
        For Each t In {Tuple.Create(0, "rx"), Tuple.Create(1, "rx -c"), Tuple.Create(2, "rx -c"), Tuple.Create(0, "rx -c")}
            Using cable As New Cable()
                Dim src = Folder(cable, "src", 3000, 100), dst = Folder(cable, "dst")
                Dim p = Ready(part, src, 0, t.Item1)
                p.C.XferAddFile("a.bin")
                p.C.XferAddFile("b.bin")
                Assert.Equal(1, p.Count("HasError"))
                Dim peer = cable.StartPeer(Piped(t.Item2 & " out.bin"), dst)
                p.C.XferStart = True
                Finished(p, peer)
                SameBytes(Path.Combine(src, "a.bin"), Path.Combine(dst, "out.bin"))
            End Using
        Next
    End Sub

    <Theory, InlineData("002"), InlineData("001")>
    Public Sub XModemDownload(part As String)
        For Each t In {Tuple.Create(0, "sx"), Tuple.Create(1, "sx"), Tuple.Create(2, "sx -k")}
            Using cable As New Cable()
                Dim src = Folder(cable, "src", 3000), dst = Folder(cable, "dst")
                Dim p = Ready(part, dst, 1, t.Item1)
                p.C.XferSetDstFile("")
                p.C.XferStart = True
                Assert.True(p.Count("HasError") = 1 And p.Count("AbortTransfer") = 1)
                p.C.XferSetDstFile("in.bin")
                Dim peer = cable.StartPeer(t.Item2 & " a.bin", src)
                p.C.XferStart = True
                Finished(p, peer)
                SameBytes(Path.Combine(src, "a.bin"), Path.Combine(dst, "in.bin"))
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Two files to rb, which purges its input before it asks for each header with 'C'; as YModem, and as
    ''' YModem-G, which rb's 'C' moves to YModem.
    ''' </summary>
    <Theory, InlineData("002"), InlineData("001")>
    Public Sub YModemUpload(part As String)
        For Each protocol In {3, 4}
            Using cable As New Cable()
                Dim src = Folder(cable, "src", 3000, 1500), dst = Folder(cable, "dst")
                Dim p = Ready(part, src, 0, protocol)
                p.C.XferAddFile("a.bin")
                p.C.XferAddFile("b.bin")
                Dim peer = cable.StartPeer("rb", dst)
                p.C.XferStart = True
                Finished(p, Nothing)
                SameBytes(Path.Combine(src, "a.bin"), Path.Combine(dst, "a.bin"))
                SameBytes(Path.Combine(src, "b.bin"), Path.Combine(dst, "b.bin"))
                If Not peer.HasExited Then peer.Kill()
            End Using
        Next
    End Sub

    ''' <summary>The test, as receiver, answers the header with ACK 'C' a moment later and NAKs block 1 once: block 1 follows that reply and comes again.</summary>
    <Theory, InlineData("002"), InlineData("001")>
    Public Sub YModemUploadWaitsForHeaderReply(part As String)
        Using cable As New Cable()
            Dim src = Folder(cable, "src", 1000)
            Dim p = Ready(part, src, 0, 3)
            p.C.XferAddFile("a.bin")
            p.C.XferStart = True
            cable.PeerWrite({67})
            Assert.Equal(0, CInt(cable.PeerRead(1029, 10000)(1)))
            Threading.Thread.Sleep(300) ' the receiver opens its file
            cable.PeerWrite({6, 67})
            Assert.Equal(1, CInt(cable.PeerRead(1029, 10000)(1)))
            cable.PeerWrite({21})
            Assert.Equal(1, CInt(cable.PeerRead(1029, 10000)(1)))
            cable.PeerWrite({6})
            Assert.Equal(4, CInt(cable.PeerRead(1, 10000)(0)))
            cable.PeerWrite({6, 67})
            Finished(p, Nothing)
        End Using
    End Sub

    ''' <summary>Two files from sb; also the order of the events and what XferCurr* says during and after.</summary>
    <Theory, InlineData("002"), InlineData("001")>
    Public Sub YModemDownloadTwoFiles(part As String)
        Using cable As New Cable()
            Dim src = Folder(cable, "src", 3000, 1500), dst = Folder(cable, "dst")
            Dim p = Ready(part, dst, 1, 3)
            Dim peer = cable.StartPeer("sb a.bin b.bin", src)
            p.C.XferStart = True
            Assert.True(p.Saw("OneBlockDone", WaitMs))
            Dim sizes As New Dictionary(Of String, Integer) From {{"a.bin", 3000}, {"b.bin", 1500}}
            Dim name As String = p.C.XferCurrFileName
            Assert.Equal(sizes(name), CInt(p.C.XferCurrFileSize))
            Assert.InRange(CInt(p.C.XferCurrBytes), 1, sizes(name))
            Finished(p, peer)
            SameBytes(Path.Combine(src, "a.bin"), Path.Combine(dst, "a.bin"))
            SameBytes(Path.Combine(src, "b.bin"), Path.Combine(dst, "b.bin"))
            Assert.Equal({"DoInit", "StartFile:a.bin", "FinishFile:a.bin", "StartFile:b.bin", "FinishFile:b.bin", "FinishTransfer"},
                         p.Log.Where(Function(e) e <> "OneBlockDone"))
            Assert.Equal("OneBlockDone", p.Log(p.Log.IndexOf("StartFile:b.bin") + 1))
            Assert.Equal("OneBlockDone", p.Log(p.Log.IndexOf("FinishFile:b.bin") - 1))
            Assert.Equal("b.bin", CStr(p.C.XferCurrFileName))
            Assert.Equal(1500, CInt(p.C.XferCurrFileSize))
            Assert.Equal(1500, CInt(p.C.XferCurrBytes))
        End Using
    End Sub

    ''' <summary>The test, as sender, loses the ACK of the last block and sends that block again before EOT: the file holds it once.</summary>
    <Theory, InlineData("002"), InlineData("001")>
    Public Sub XModemDownloadRepeatedLastBlock(part As String)
        Using cable As New Cable()
            Dim dst = Folder(cable, "dst")
            Dim p = Ready(part, dst, 1, 0)
            p.C.XferSetDstFile("in.bin")
            p.C.XferStart = True
            Assert.Equal(21, CInt(cable.PeerRead(1, 10000)(0)))
            Dim data = Enumerable.Range(0, 128).Select(Function(i) CByte(i)).ToArray()
            Dim block = {CByte(1), CByte(1), CByte(254)}.Concat(data).Concat({CByte(data.Sum(Function(b) CInt(b)) Mod 256)}).ToArray()
            For i = 1 To 2
                cable.PeerWrite(block)
                Assert.Equal(6, CInt(cable.PeerRead(1, 10000)(0)))
            Next
            cable.PeerWrite({4})
            Assert.True(p.Saw("FinishTransfer", WaitMs), String.Join(",", p.Log))
            Assert.Equal(data, File.ReadAllBytes(Path.Combine(dst, "in.bin")))
        End Using
    End Sub

    ''' <summary>sb streams 1K blocks and then 128-byte ones without waiting.</summary>
    <Theory, InlineData("002"), InlineData("001")>
    Public Sub YModemGDownload(part As String)
        Using cable As New Cable()
            Dim src = Folder(cable, "src", 1500), dst = Folder(cable, "dst")
            Dim p = Ready(part, dst, 1, 4)
            Dim peer = cable.StartPeer(Piped("sb a.bin"), src)
            p.C.XferStart = True
            Finished(p, peer)
            SameBytes(Path.Combine(src, "a.bin"), Path.Combine(dst, "a.bin"))
        End Using
    End Sub

    ''' <summary>lrzsz has no YModem-G receiver: the test asks with 'G' and takes a two-file batch itself.</summary>
    <Theory, InlineData("002"), InlineData("001")>
    Public Sub YModemGUpload(part As String)
        Using cable As New Cable()
            Dim src = Folder(cable, "src", 3000, 1500)
            Dim p = Ready(part, src, 0, 4)
            p.C.XferAddFile("a.bin")
            p.C.XferAddFile("b.bin")
            p.C.XferStart = True
            cable.PeerWrite({71})
            Dim got As New Dictionary(Of String, List(Of Byte)), name = ""
            Do
                Dim lead = cable.PeerRead(1, 10000)
                Assert.True(lead.Length = 1 AndAlso lead(0) <> 24, "stream ended")
                If lead(0) = 4 Then cable.PeerWrite({6, 71}) : Continue Do
                Dim block = cable.PeerRead(If(lead(0) = 1, 132, 1028), 10000)
                Dim data = block.Skip(2).Take(block.Length - 4).ToArray()
                If block(0) = 0 AndAlso data(0) = 0 Then cable.PeerWrite({6}) : Exit Do
                If block(0) = 0 Then
                    name = Encoding.ASCII.GetString(data, 0, Array.IndexOf(data, CByte(0)))
                    got(name) = New List(Of Byte)
                    cable.PeerWrite({71})
                Else
                    got(name).AddRange(data)
                End If
            Loop
            Finished(p, Nothing)
            Assert.Equal({"a.bin", "b.bin"}, got.Keys)
            Assert.Equal(File.ReadAllBytes(Path.Combine(src, "a.bin")), got("a.bin").Take(3000))
            Assert.Equal(File.ReadAllBytes(Path.Combine(src, "b.bin")), got("b.bin").Take(1500))
        End Using
    End Sub

    ''' <summary>Port closed, busy, missing work folder, missing upload file: HasError and AbortTransfer, nothing sent.</summary>
    <Theory, InlineData("002"), InlineData("001")>
    Public Sub XferStartRefuses(part As String)
        Using cable As New Cable()
            Dim src = Folder(cable, "src", 300)
            Dim p As New Part(part)
            p.C.XferStart = True
            Assert.True(p.Count("HasError") = 1 And p.Count("AbortTransfer") = 1)
            p = Ready(part, src, 0, 1)
            p.C.XferAddFile("a.bin")
            p.C.XferStart = True
            p.C.XferStart = True
            Assert.True(p.Count("HasError") = 1 And p.Count("AbortTransfer") = 1, "busy")
            Assert.True(p.Saw("DoInit")) : Threading.Thread.Sleep(500) ' the worker clears the stop flag as it starts
            p.C.XferStop = True
            Assert.Equal({24, 24, 24, 8, 8, 8}, cable.PeerRead(6).Select(Function(b) CInt(b)))
            Threading.Thread.Sleep(1000) ' a stop ends without an event
            p.C.XferWorkDir = Path.Combine(src, "none") & "//"
            p.C.XferStart = True
            Assert.Contains(p.Log, Function(e) e.StartsWith("HasError:") AndAlso e.Contains(Path.Combine(src, "none/")))
            p.C.XferWorkDir = src & "//"
            p.C.XferClearAllFiles()
            p.C.XferAddFile("none.bin")
            p.C.XferStart = True
            Assert.Contains(p.Log, Function(e) e.StartsWith("HasError:") AndAlso e.Contains(Path.Combine(src, "none.bin")))
            Assert.Equal(3, p.Count("AbortTransfer"))
            Assert.Equal(1, p.Count("DoInit"))
            Assert.Empty(cable.PeerRead(1, 500))
        End Using
    End Sub

    ''' <summary>XferStop while it waits for an ACK: the peer sees the cancel, nothing follows, and the next transfer runs.</summary>
    <Theory, InlineData("002"), InlineData("001")>
    Public Sub XferStopCancelsTransfer(part As String)
        Using cable As New Cable()
            Dim src = Folder(cable, "src", 20000), dst = Folder(cable, "dst")
            Dim p = Ready(part, src, 0, 1)
            p.C.XferAddFile("a.bin")
            p.C.XferStart = True
            cable.PeerWrite({67}) ' the test asks for CRC blocks and takes the first one
            Assert.Equal(133, cable.PeerRead(133).Length)
            Threading.Thread.Sleep(300)
            p.C.XferStop = True
            Assert.Equal({24, 24, 24, 8, 8, 8}, cable.PeerRead(6).Select(Function(b) CInt(b)))
            Threading.Thread.Sleep(8000) ' a stop ends without an event, and its timer stops (001: 7.5 s a period)
            Assert.Empty(p.Log.Where(Function(e) e.StartsWith("Has") OrElse e.EndsWith("Transfer")))
            Dim peer = cable.StartPeer(Piped("rx -c out.bin"), dst)
            p.C.XferStart = True
            Finished(p, peer)
            SameBytes(Path.Combine(src, "a.bin"), Path.Combine(dst, "out.bin"))
        End Using
    End Sub

    ''' <summary>Nobody answers: the start byte is repeated and HasWarning raised per period, then HasError and the end.</summary>
    <Theory, InlineData("002"), InlineData("001")>
    Public Sub SilentPeerTimesOut(part As String)
        Using cable As New Cable()
            Dim dst = Folder(cable, "dst")
            Dim p = Ready(part, dst, 1, 1)
            If part = "002" Then p.C.TimeOutInterval = 1
            p.C.XferSetDstFile("in.bin")
            p.C.XferStart = True
            Assert.True(p.Saw("AbortTransfer", WaitMs), String.Join(",", p.Log))
            Threading.Thread.Sleep(2500)
            Assert.Equal({"DoInit", "HasWarning:1", "HasWarning:2", "HasWarning:3", "HasWarning:4", "HasWarning:5"}, p.Log.Take(6))
            Assert.Equal({"AbortTransfer", "HasError:"}, p.Log.Skip(6).OrderBy(Function(e) e))
            Assert.Equal(6, cable.PeerRead(6).Count(Function(b) b = 67))
        End Using
    End Sub
End Class
