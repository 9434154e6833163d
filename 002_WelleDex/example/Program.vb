#If PART001 Then
Imports Component = LorroRelNetCE.WindowsCE
#Else
Imports Component = WelleDex.PocketPC
#End If

''' <summary>
''' Moves files over a serial port with PocketPC (built by 001_LorroRelNetCE/example: WindowsCE)
''' and prints each event.
''' Usage: Example key port upload|download protocol workdir file...
''' (protocol: an enumProtocol name or number; a download takes the XModem destination name)
''' </summary>
Module Program
    ''' <summary>
    ''' WithEvents lets the Handles clauses below bind to this instance's events, which report the
    ''' transfer's progress.
    ''' </summary>
    Private WithEvents Com As New Component()
    Private ReadOnly Done As New Threading.ManualResetEvent(False)
    ''' <summary>
    ''' Only the FinishTransfer handler sets this, so the exit code is 0 only for a completed
    ''' transfer and 1 after an abort.
    ''' </summary>
    Private Finished As Boolean

    Function Main(args As String()) As Integer
        ' The first five arguments are required, and any after them are file names; fewer than
        ' five exits with code 2.
        If args.Length < 5 Then
            Console.WriteLine("usage: Example key port upload|download protocol workdir file...")
            Return 2
        End If
        Console.WriteLine("SetKey: " & Com.SetKey(args(0)))
        Com.Port = args(1)
        Com.PortOpen = True
        ' Only the exact, case-sensitive word "download" picks a download, and any other value
        ' uploads.
        Com.XferMode = If(args(2) = "download", Component.enumAction.aDownload, Component.enumAction.aUpload)
        ' Parsing ignores case and accepts a member name or its number. An unknown name throws,
        ' which ends the program.
        Com.XferProtocol = CType([Enum].Parse(GetType(Component.enumProtocol), args(3), True), Component.enumProtocol)
        Com.XferWorkDir = args(4)
        For Each name In args.Skip(5)
            If Com.XferMode = Component.enumAction.aDownload Then Com.XferSetDstFile(name) Else Com.XferAddFile(name)
        Next
        Com.XferStart = True
        ' The main thread blocks here until FinishTransfer or AbortTransfer sets the event.
        Done.WaitOne()
        Com.CleanUp()
        Return If(Finished, 0, 1)
    End Function

    Private Sub Show(text As String)
        Console.WriteLine(text & If(Com.XferCurrFileName = "", "", $"  [{Com.XferCurrFileName} {Com.XferCurrBytes}/{Com.XferCurrFileSize}]"))
    End Sub

    Private Sub OnDoInit() Handles Com.DoInit
        Show("DoInit")
    End Sub

    Private Sub OnStartFile(name As String) Handles Com.StartFile
        Show("StartFile " & name)
    End Sub

    Private Sub OnOneBlockDone() Handles Com.OneBlockDone
        Show("OneBlockDone")
    End Sub

    Private Sub OnFinishFile(name As String) Handles Com.FinishFile
        Show("FinishFile " & name)
    End Sub

    Private Sub OnHasWarning(message As String) Handles Com.HasWarning
        Show("HasWarning " & message)
    End Sub

    Private Sub OnHasError(message As String) Handles Com.HasError
        Show("HasError " & message)
    End Sub

    Private Sub OnFinishTransfer() Handles Com.FinishTransfer
        Show("FinishTransfer")
        ' Finished is set before Done is signalled, so Main already sees True when it wakes.
        Finished = True
        Done.Set()
    End Sub

    Private Sub OnAbortTransfer() Handles Com.AbortTransfer
        Show("AbortTransfer")
        ' Finished stays False here, so Main returns 1.
        Done.Set()
    End Sub
End Module
