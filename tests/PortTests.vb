Imports System.Text
Imports System.Threading
Imports Xunit

''' <summary>The port jobs of both parts: key gate, open/close, raw I/O, OnComm, modem lines, CleanUp.</summary>
Public Class PortTests

    <Theory, InlineData("002"), InlineData("001")>
    Public Sub KeyGateKeepsPortClosed(part As String)
        Using cable As New Cable()
            Dim p As New Part(part)
            ' SetKey refuses this key, so the later PortOpen = True must leave the port
            ' unconnected even with a port name set.
            Assert.False(p.C.SetKey("12345-678"))
            p.C.Port = "COM1"
            p.C.PortOpen = True
            Assert.False(p.C.Connected)
        End Using
    End Sub

    <Theory, InlineData("002"), InlineData("001")>
    Public Sub SettingsOpenAndClose(part As String)
        Using cable As New Cable()
            Dim p As New Part(part)
            ' The settings are set before the port is opened; the test checks only that opening
            ' still succeeds with them.
            p.C.BaudRate = 19200 : p.C.DataBits = 3 : p.C.Parity = 2 : p.C.StopBits = 2 : p.C.FlowControl = 0
            p.C.InputQ = 4096 : p.C.OutputQ = 4096
            p.Open()
            Assert.True(p.C.Connected)
            Assert.True(p.C.IsConnected)
            ' Opening a port that is already open must raise exactly one HasError.
            p.C.PortOpen = True
            Assert.Equal(1, p.Count("HasError"))
            p.C.PortOpen = False
            Assert.False(p.C.Connected)
            ' After a close, COM7 is expected not to open on this cable: a second HasError, and
            ' IsConnected stays false.
            p.C.Port = "COM7"
            p.C.PortOpen = True
            Assert.Equal(2, p.Count("HasError"))
            Assert.False(p.C.IsConnected)
        End Using
    End Sub

    <Theory, InlineData("002"), InlineData("001")>
    Public Sub FailedOpenLetsGoOfTheDevice(part As String)
        Using cable As New Cable()
            Dim p As New Part(part)
            ' An empty regular file stands in as a device that can be opened but has no serial
            ' port state.
            Dim notAPort As String = IO.Path.Combine(cable.Folder, "notaport")
            IO.File.WriteAllText(notAPort, "")
            p.AcceptKey()
            p.C.Port = notAPort ' opens, but has no port state to read or set
            p.C.PortOpen = True
            Assert.Equal(1, p.Count("HasError"))
            Assert.False(p.C.Connected)
            ' The failed open must not leave any descriptor of this process pointing at the file.
            Assert.Equal(0, HeldOpen(notAPort))
        End Using
    End Sub

    ''' <summary>How many open descriptors of this process lead to the file.</summary>
    Private Shared Function HeldOpen(file As String) As Integer
        ' readlink -f prints the resolved path of the file first, then the target of each fd link
        ' of this process, one per line.
        Dim sh = Process.Start(New ProcessStartInfo("sh", $"-c ""readlink -f '{file}' /proc/{Process.GetCurrentProcess().Id}/fd/*""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim lines = sh.StandardOutput.ReadToEnd().Split({ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)
        ' lines(0) is the file itself, so it is skipped and the rest are compared with it; with
        ' lines /tmp/c/notaport, /dev/null, /tmp/c/notaport the result is 1.
        Return lines.Skip(1).Count(Function(l) l = lines(0))
    End Function

    <Theory, InlineData("002"), InlineData("001")>
    Public Sub OutputArrivesAtOtherEnd(part As String)
        Using cable As New Cable()
            Dim p As New Part(part)
            p.Open()
            ' All 256 byte values are sent, so any byte that is dropped or changed on the way
            ' makes the comparison fail.
            Dim data As Byte() = Enumerable.Range(0, 256).Select(Function(i) CByte(i)).ToArray()
            p.C.OutputData = data
            Assert.Equal(data, cable.PeerRead(256))
            p.C.OutputStringData = "hello, world"
            Assert.Equal("hello, world", Encoding.ASCII.GetString(cable.PeerRead(12)))
        End Using
    End Sub

    <Theory, InlineData("002"), InlineData("001")>
    Public Sub OutputOfAnyLengthAndCharacterArrives(part As String)
        Using cable As New Cable()
            Dim p As New Part(part)
            p.Open()
            Dim data As Byte() = Enumerable.Range(0, 5000).Select(Function(i) CByte(i Mod 256)).ToArray()
            ' The read runs on its own task from before the write, so the 5000 bytes are taken
            ' while OutputData is still writing them.
            Dim got = Task.Run(Function() cable.PeerRead(data.Length))
            p.C.OutputData = data
            Assert.Equal(data, got.Result)
            ' Code page 28591 turns each character into one byte, so characters above 255 are
            ' checked against that same encoding, and the 33000 x's take the string past 32 KiB.
            Dim text As String = "Grüße € 你好 " & New String("x"c, 33000)
            Dim bytes As Byte() = Encoding.GetEncoding(28591).GetBytes(text)
            got = Task.Run(Function() cable.PeerRead(bytes.Length))
            p.C.OutputStringData = text
            Assert.Equal(bytes, got.Result)
        End Using
    End Sub

    <Theory, InlineData("002"), InlineData("001")>
    Public Sub InputFromOtherEnd(part As String)
        Using cable As New Cable()
            Dim p As New Part(part)
            p.Open()
            cable.PeerWrite(Encoding.ASCII.GetBytes("abcdef"))
            ' The pause lets the six bytes reach the component before AvailDataCount is read.
            Thread.Sleep(300)
            Assert.Equal(6, p.C.AvailDataCount)
            ' Read(4) takes "abcd", InputData takes the remaining "ef", and the count then falls
            ' to 0.
            Assert.Equal("abcd", Encoding.ASCII.GetString(p.C.Read(4), 0, 4))
            Dim rest As Byte() = p.C.InputData
            Assert.Equal("ef", Encoding.ASCII.GetString(rest, 0, 2))
            Assert.Equal(0, p.C.AvailDataCount)
            ' A read of more than has arrived gives just what arrived.
            cable.PeerWrite(Encoding.ASCII.GetBytes("abc"))
            Thread.Sleep(300)
            ' Comparing whole arrays also proves the result is three bytes long, not ten.
            Assert.Equal(Encoding.ASCII.GetBytes("abc"), CType(p.C.Read(10), Byte()))
        End Using
    End Sub

    <Theory, InlineData("002"), InlineData("001")>
    Public Sub OnCommFiresAtThreshold(part As String)
        Using cable As New Cable()
            Dim p As New Part(part)
            ' RThreshold is set before Open; three bytes stay below 5 and raise no OnComm, and the
            ' two more bytes make five, which must raise OnComm:5.
            p.C.RThreshold = 5
            p.Open()
            cable.PeerWrite(Encoding.ASCII.GetBytes("abc"))
            Thread.Sleep(500)
            Assert.Equal(0, p.Count("OnComm"))
            cable.PeerWrite(Encoding.ASCII.GetBytes("de"))
            Assert.True(p.Saw("OnComm:5"))
        End Using
    End Sub

    <Theory, InlineData("002"), InlineData("001")>
    Public Sub ModemLinesAndTheirEvents(part As String)
        Using cable As New Cable()
            Dim p As New Part(part)
            p.C.RThreshold = 1 ' part 001 watches the lines only with a threshold set
            p.Open()
            ' Each pair links a bit of cable.Lines to a property name: raising the line alone and
            ' then dropping it must raise two Changed events, and Status must read 1 and then 0.
            For Each line In {New With {.Bit = 16, .Name = "CTS"}, New With {.Bit = 32, .Name = "DSR"},
                              New With {.Bit = 64, .Name = "Ring"}, New With {.Bit = 128, .Name = "CD"}}
                cable.Lines = line.Bit
                Assert.True(p.Saw(line.Name & "Changed"), line.Name)
                Assert.Equal(1, CInt(CallByName(p.C, line.Name & "Status", CallType.Get)))
                cable.Lines = 0
                Thread.Sleep(400)
                Assert.Equal(2, p.Count(line.Name & "Changed"))
                Assert.Equal(0, CInt(CallByName(p.C, line.Name & "Status", CallType.Get)))
            Next
            ' With all four bits set at once, each Status must read 1, not only the most recent
            ' one.
            cable.Lines = 16 Or 32 Or 64 Or 128 ' a modem has several lines on together
            For Each name In {"CTS", "DSR", "Ring", "CD"}
                Assert.Equal(1, CInt(CallByName(p.C, name & "Status", CallType.Get)))
            Next
        End Using
    End Sub

    <Theory, InlineData("002"), InlineData("001")>
    Public Sub EscapeCommFuncSetsOutputLines(part As String)
        Using cable As New Cable()
            Dim p As New Part(part)
            p.Open()
            ' After codes 5, 3 and 8 the cable's lines read 7 (bits 1, 2 and 4), codes 6 and 9
            ' leave only bit 2, and code 4 then leaves none.
            p.C.EscapeCommFunc(5) : p.C.EscapeCommFunc(3) : p.C.EscapeCommFunc(8)
            Assert.Equal(1 Or 2 Or 4, cable.Lines)
            p.C.EscapeCommFunc(6) : p.C.EscapeCommFunc(9)
            Assert.Equal(2, cable.Lines)
            p.C.EscapeCommFunc(4)
            Assert.Equal(0, cable.Lines)
        End Using
    End Sub

    <Theory, InlineData("002"), InlineData("001")>
    Public Sub CleanUpEndsThreadsAndClosesPort(part As String)
        Using cable As New Cable()
            Dim p As New Part(part)
            p.Open()
            p.C.CleanUp()
            Assert.False(p.C.Connected)
            ' Reflection collects every non-public instance field of type Thread, and skips the
            ' ones that are Nothing.
            Dim pollers = p.C.GetType().GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                Where(Function(f) f.FieldType Is GetType(Thread)).Select(Function(f) CType(f.GetValue(p.C), Thread)).Where(Function(t) t IsNot Nothing)
            ' Each thread found must end within one second after CleanUp, so no poller outlives
            ' the closed port.
            Assert.All(pollers, Sub(t) Assert.True(t.Join(1000)))
        End Using
    End Sub
End Class
