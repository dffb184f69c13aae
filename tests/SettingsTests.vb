''' <summary>
''' The settings file: written when missing, read when present, moved aside when broken.
''' </summary>
<Collection("station")>
Public Class SettingsTests
    ''' <summary>
    ''' Invoking the type initializer reruns App's Shared constructor, which the runtime would
    ''' otherwise run only once, so App reads or rewrites its settings file again.
    ''' </summary>
    Private Shared Sub LoadSettingsAgain()
        GetType(App).TypeInitializer.Invoke(Nothing, Nothing)
    End Sub

    <Fact>
    Public Sub TheSettingsFileIsWrittenReadAndRecoveredWhenBroken()
        Dim folder As String = App.CommonAppDataPath
        Dim file As String = Path.Combine(folder, "RemoteFunctionCalls.settings.config")
        ' Nothing means no settings file existed, and the finally block then deletes the file the
        ' test created instead of restoring content.
        Dim kept As String = If(IO.File.Exists(file), IO.File.ReadAllText(file), Nothing)
        Dim console0 As TextWriter = Console.Out
        Dim log As New StringWriter
        ' Broken-file copies left from earlier are excluded both from the single-file check and
        ' from the cleanup.
        Dim earlier As String() = Directory.GetFiles(folder, "RemoteFunctionCalls-bad-*.config")
        Try
            IO.File.Delete(file)
            LoadSettingsAgain()
            Assert.Contains("<add key=""HostServerPort"" value=""14221"" />", IO.File.ReadAllText(file))

            IO.File.WriteAllText(file, IO.File.ReadAllText(file).Replace("value=""14221""", "value=""14299"""))
            LoadSettingsAgain()
            Assert.Equal(14299, App.Configuration.HostServerPort)

            IO.File.WriteAllText(file, IO.File.ReadAllText(file).Replace("value=""14299""", "value=""x"""))
            Console.SetOut(log)
            LoadSettingsAgain()
            Console.SetOut(console0)
            ' An unparsable port moves the file aside under a bad- name with fourteen characters
            ' in its middle, writes a fresh file with the default 14221, and logs the exception to
            ' the console.
            Dim bad As String = Assert.Single(Directory.GetFiles(folder, "RemoteFunctionCalls-bad-??????????????.config").Except(earlier))
            Assert.Contains("value=""x""", IO.File.ReadAllText(bad))
            Assert.Equal(14221, App.Configuration.HostServerPort)
            Assert.Contains("value=""14221""", IO.File.ReadAllText(file))
            Assert.Contains("Exception init configuration file", log.ToString())
        Finally
            Console.SetOut(console0)
            For Each bad As String In Directory.GetFiles(folder, "RemoteFunctionCalls-bad-*.config").Except(earlier)
                IO.File.Delete(bad)
            Next
            If kept Is Nothing Then IO.File.Delete(file) Else IO.File.WriteAllText(file, kept)
            ' This reload makes App's configuration match the restored file for the tests that
            ' follow.
            LoadSettingsAgain()
        End Try
    End Sub
End Class
