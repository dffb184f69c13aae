''' <summary>
''' The stand-ins on 127.0.0.1 for the whole run, the settings pointed at them, and a message pump.
''' </summary>
<CollectionDefinition("station")>
Public Class StationCollection
    Implements ICollectionFixture(Of StandIns)
End Class

Public Class StandIns
    Implements IDisposable

    Public Const SapPort As Integer = 14231
    Public Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    Public Shared Reader, Sap As Process
    Public Shared ReadOnly ReaderLog As New List(Of String), SapLog As New List(Of String)

    Public Sub New()
        Sap = Start("SapServer", SapPort.ToString, SapLog)
        Reader = Start("Reader", "", ReaderLog)
    End Sub

    Public Shared Function Start(name As String, args As String, log As List(Of String)) As Process
        Dim exe As String = Path.Combine(Root, "stubs", name, "bin", "Debug", "net48", name & ".exe")
        ' Standard input is redirected so that Field can type commands, and standard output is
        ' redirected so that each line feeds the log.
        Dim p As New Process With {.StartInfo = New ProcessStartInfo("mono", """" & exe & """ " & args) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}}
        AddHandler p.OutputDataReceived, Sub(s, e)
                                             ' A Nothing line marks the end of the stream and is
                                             ' skipped; the lock is needed because this handler
                                             ' runs off the test thread while Lines reads the log.
                                             If e.Data IsNot Nothing Then SyncLock log : log.Add(e.Data) : End SyncLock
                                         End Sub
        ' The line count is taken before starting, so the first new output line counts as started,
        ' e.g. 3 lines before means waiting until there are 4.
        Dim before As Integer = Lines(log)
        p.Start()
        p.BeginOutputReadLine()
        Assert.True(WaitUntil(Function() Lines(log) > before), name & " did not start")
        Return p
    End Function

    Public Shared Function Lines(log As List(Of String), Optional part As String = "") As Integer
        SyncLock log
            Return log.Where(Function(l) l.Contains(part)).Count()
        End SyncLock
    End Function

    ''' <summary>Types a command on the reader stand-in's console.</summary>
    Public Shared Sub Field(command As String)
        Reader.StandardInput.WriteLine(command)
    End Sub

    Public Shared Sub PointSettingsHere()
        App.Configuration.HostServerIPAdrs = "127.0.0.1"
        App.Configuration.HostServerPort = SapPort
        App.Configuration.Impinj_Reader_Address = "127.0.0.1"
    End Sub

    ''' <summary>Pumps the window messages until the condition holds or the time is up.</summary>
    Public Shared Function WaitUntil(condition As Func(Of Boolean), Optional timeout_ms As Integer = 15000) As Boolean
        Dim sw As Stopwatch = Stopwatch.StartNew()
        ' The condition is checked before the timeout, so a condition that already holds returns
        ' True without pumping.
        Do Until condition()
            If sw.ElapsedMilliseconds > timeout_ms Then Return False
            ' Pumping lets form handlers and Windows Forms timers, such as the one from
            ' CloseBoxes, run on this thread while waiting.
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function

    ''' <summary>Closes every message box that opens from now on and collects their captions.</summary>
    Public Shared Function CloseBoxes(captions As List(Of String)) As Timer
        ' A Windows Forms timer ticks only while messages are pumped, for example inside
        ' WaitUntil.
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               ' Every open form except frmMain is treated as a box, and ToList
                               ' takes a snapshot because Close changes OpenForms during the loop.
                               For Each f As Form In Application.OpenForms.Cast(Of Form).Where(Function(x) Not TypeOf x Is frmMain).ToList()
                                   captions.Add(f.Text)
                                   f.Close()
                               Next
                           End Sub
        ' The timer keeps closing boxes until the caller stops it.
        t.Start()
        Return t
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p As Process In {Reader, Sap}
            If Not p.HasExited Then p.Kill()
        Next
    End Sub
End Class
