Imports System.IO
Imports System.Reflection
Imports System.Threading

''' <summary>
''' A null-modem cable made by socat between two pseudo-terminals. The component opens end A as
''' COM1 (through the coredll stand-in); the test, or a peer program, uses end B.
''' </summary>
Public Class Cable
    Implements IDisposable

    Public ReadOnly Folder As String
    Public ReadOnly PeerEnd As String
    Public ReadOnly LinesFile As String
    Private ReadOnly _socat As Process
    Private _peer As FileStream
    Private _peerOut As FileStream

    Public Sub New()
        Folder = Path.Combine(Path.GetTempPath(), "cable" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        Dim portEnd = Path.Combine(Folder, "A")
        PeerEnd = Path.Combine(Folder, "B")
        LinesFile = Path.Combine(Folder, "lines")
        File.WriteAllText(LinesFile, "0")
        _socat = Process.Start(New ProcessStartInfo("socat", $"PTY,link={portEnd},raw,echo=0 PTY,link={PeerEnd},raw,echo=0") With {.UseShellExecute = False})
        Dim deadline = DateTime.Now.AddSeconds(5)
        While Not (File.Exists(portEnd) AndAlso File.Exists(PeerEnd)) AndAlso DateTime.Now < deadline
            Thread.Sleep(20)
        End While
        Environment.SetEnvironmentVariable("COREDLL_COM1", portEnd)
        Environment.SetEnvironmentVariable("COREDLL_COM1_LINES", LinesFile)
    End Sub

    Private ReadOnly Property Peer As FileStream
        Get
            If _peer Is Nothing Then _peer = New FileStream(PeerEnd, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1)
            Return _peer
        End Get
    End Property

    ''' <summary>Writes through a stream of its own: under Mono a write on the reading stream first sends back its read-ahead.</summary>
    Public Sub PeerWrite(data As Byte())
        If _peerOut Is Nothing Then _peerOut = New FileStream(PeerEnd, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
        _peerOut.Write(data, 0, data.Length) : _peerOut.Flush()
    End Sub

    ''' <summary>Reads count bytes from end B, or what came within the time.</summary>
    Public Function PeerRead(count As Integer, Optional ms As Integer = 3000) As Byte()
        Dim got As New List(Of Byte)
        Dim reader = Task.Run(Sub()
                                  Dim b(count - 1) As Byte
                                  While got.Count < count
                                      Dim n = Peer.Read(b, 0, count - got.Count)
                                      SyncLock got : got.AddRange(b.Take(n)) : End SyncLock
                                  End While
                              End Sub)
        reader.Wait(ms)
        SyncLock got : Return got.ToArray() : End SyncLock
    End Function

    Public Property Lines As Integer
        Get
            Return CInt(File.ReadAllText(LinesFile).Trim())
        End Get
        Set(value As Integer)
            File.WriteAllText(LinesFile, value.ToString())
        End Set
    End Property

    ''' <summary>Runs a peer program in the folder with end B as its standard input and output.</summary>
    Public Function StartPeer(command As String, folder As String) As Process
        Return Process.Start(New ProcessStartInfo("sh", $"-c ""cd '{folder}' && exec {command} < '{PeerEnd}' > '{PeerEnd}' 2>/dev/null""") With {.UseShellExecute = False})
    End Function

    ''' <summary>Writes a file of random bytes and returns them.</summary>
    Public Function MakeFile(folder As String, name As String, length As Integer) As Byte()
        Dim data(length - 1) As Byte
        Call New Random(length).NextBytes(data)
        File.WriteAllBytes(Path.Combine(folder, name), data)
        Return data
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A test that failed half-way still leaves no component running into the next one.
        For Each p In Part.Live
            p.C.CleanUp()
        Next
        Part.Live.Clear()
        If _peer IsNot Nothing Then _peer.Dispose()
        If _peerOut IsNot Nothing Then _peerOut.Dispose()
        If Not _socat.HasExited Then _socat.Kill()
        _socat.WaitForExit(2000)
        Directory.Delete(Folder, True)
    End Sub
End Class

''' <summary>
''' One of the two components, driven late-bound through its public surface, with every event it
''' raises written to a log ("Name" or "Name:argument").
''' </summary>
Public Class Part
    Public ReadOnly C As Object
    Public ReadOnly Log As New List(Of String)
    Public Shared ReadOnly Live As New List(Of Part)

    Public Sub New(part As String)
        Dim t = If(part = "002", GetType(WelleDex.PocketPC), Type.GetType("LorroRelNetCE.WindowsCE, LorroRelNetCE", True))
        C = Activator.CreateInstance(t)
        Live.Add(Me)
        For Each ev In t.GetEvents()
            ev.AddEventHandler(C, New Recorder(ev.Name, Log).For(ev.EventHandlerType))
        Next
    End Sub

    ''' <summary>Sets the private field that SetKey sets for an accepted key (no valid key exists here).</summary>
    Public Sub AcceptKey()
        Dim f = C.GetType().GetField(If(TypeOf C Is WelleDex.PocketPC, "_isKeyAccepted", "blnKeyVerified"), BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static)
        f.SetValue(C, True)
    End Sub

    ''' <summary>Accepts the key, sets COM1 and opens it.</summary>
    Public Sub Open()
        AcceptKey()
        C.Port = "COM1"
        C.PortOpen = True
    End Sub

    Public Function Saw(entry As String, Optional ms As Integer = 3000) As Boolean
        Dim deadline = DateTime.Now.AddMilliseconds(ms)
        Do
            SyncLock Log
                If Log.Contains(entry) Then Return True
            End SyncLock
            If DateTime.Now > deadline Then Return False
            Thread.Sleep(20)
        Loop
    End Function

    Public Function Count(prefix As String) As Integer
        SyncLock Log
            Return Log.Where(Function(e) e.StartsWith(prefix)).Count()
        End SyncLock
    End Function

    ''' <summary>Opens COM1 and sets a transfer up: work folder with two separators (the setter strips one), direction, protocol, empty file list.</summary>
    Public Sub Ready(work As String, mode As Integer, protocol As Integer)
        Open()
        C.XferWorkDir = work & "//"
        C.XferMode = mode
        C.XferProtocol = protocol
        C.XferClearAllFiles()
    End Sub

    Private Class Recorder
        Private ReadOnly _name As String
        Private ReadOnly _log As List(Of String)

        Public Sub New(name As String, log As List(Of String))
            _name = name : _log = log
        End Sub

        Public Function [For](handlerType As Type) As [Delegate]
            Dim n = handlerType.GetMethod("Invoke").GetParameters().Length
            Return [Delegate].CreateDelegate(handlerType, Me, If(n = 0, "Raised", "RaisedWith"))
        End Function

        Public Sub Raised()
            SyncLock _log : _log.Add(_name) : End SyncLock
        End Sub

        Public Sub RaisedWith(arg As String)
            SyncLock _log : _log.Add(_name & ":" & arg) : End SyncLock
        End Sub

        Public Sub RaisedWith(arg As Integer)
            RaisedWith(arg.ToString())
        End Sub
    End Class
End Class
