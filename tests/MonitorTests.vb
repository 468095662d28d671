Imports System.IO

''' <summary>The document monitor service under mono-service, with the real GarneRio.exe beside it.</summary>
Public Class MonitorTests

    Private Shared Function QueuedFiles(ByVal oWorld As Harness) As IEnumerable(Of String)
        ' Rows are sorted by full path but only file names are returned. A file in a subfolder
        ' therefore sorts by its folder name, not by its own name.
        Return oWorld.Rows("SELECT FilePath FROM ky_ReindexQueue ORDER BY FilePath").AsEnumerable().Select(Function(r) Path.GetFileName(r(0).ToString()))
    End Function

    <Fact> Public Sub WithoutAClientDocumentsFolderItDoesNotStart()
        Using oWorld As New Harness
            ' With an empty documents folder the service must report it can't start and stop,
            ' without ever logging Started.
            oWorld.Exec("UPDATE ky_Settings SET SCWPFolder = ''")
            oWorld.StartService()
            Assert.True(oWorld.WaitForLog("Client Document Monitor Can't Start"))
            Assert.True(oWorld.WaitForLog("Client Document Monitor Stopped"))
            Assert.DoesNotContain("Client Document Monitor Started", oWorld.Log())
        End Using
    End Sub

    <Fact> Public Sub PauseContinueAndStopAreLogged()
        Using oWorld As New Harness
            oWorld.StartService()
            Assert.True(oWorld.WaitForLog("Client Document Monitor Started"))
            ' Under mono-service, SIGUSR1 pauses the service, SIGUSR2 continues it and SIGTERM
            ' stops it. Each step is checked through its log line.
            oWorld.Signal("USR1")
            Assert.True(oWorld.WaitForLog("Client Document Monitor Paused"))
            oWorld.Signal("USR2")
            Assert.True(oWorld.WaitForLog("Client Document Monitor Restarted"))
            oWorld.Signal("TERM")
            Assert.True(oWorld.WaitForLog("Client Document Monitor Stopped"))
        End Using
    End Sub

    <Fact> Public Sub TheFirstScanQueuesOnlyRecentWatchedFilesWithATrackReference()
        Using oWorld As New Harness
            Dim nTrackReference As Integer = 100
            ' Thirteen files get track references 100 to 112 in this order. The test expects only
            ' four of them in the queue: the other names, extensions and folders here, and the old
            ' file below, are all left out.
            For Each sFile As String In {"42.docx", "Letter_17.pdf", "0042.txt", "~$42.docx", "43.doc.MIR", "Notes.docx", "44.exe", "45.docx",
                                         "brief_a/46.docx", "KHWDPRV1/47.docx", "KHPRV1/48.docx", "AB" & Guid.NewGuid().ToString("N") & "/49.docx", "Client/Matter/50.docx"}
                oWorld.AddDiary(nTrackReference, sFile, "words")
                nTrackReference += 1
            Next
            ' Five hours old is outside the first scan's window, so 45.docx is not queued.
            File.SetLastWriteTime(Path.Combine(oWorld.Docs, "45.docx"), Date.Now.AddHours(-5))
            ' The Client folder gets an old date, yet Client/Matter/50.docx is still queued. A
            ' stale folder date does not hide a recent file below it.
            Directory.SetLastWriteTime(Path.Combine(oWorld.Docs, "Client"), Date.Now.AddHours(-5))

            oWorld.StartService()
            Assert.True(oWorld.WaitForLog("Client Document Monitor Started"))
            ' At the moment Started is logged the scan has not queued anything yet.
            Assert.Empty(QueuedFiles(oWorld))
            Assert.True(oWorld.WaitForLog("GarneRio: Updating Message Hashes - end"))
            ' The sort is by full path, so Client/Matter/50.docx lands between 42.docx and
            ' Letter_17.pdf.
            Assert.Equal({"0042.txt", "42.docx", "50.docx", "Letter_17.pdf"}, QueuedFiles(oWorld))
            ' The skipped files left no connection open: only this query's and the service's idle one remain.
            Dim fConnections As Func(Of Integer) = Function() CInt(oWorld.Rows("SELECT COUNT(*) FROM information_schema.PROCESSLIST WHERE DB = @p0", oWorld.Database).Rows(0)(0))
            ' The count is polled up to a limit of 10 until it drops to two or fewer. It is then
            ' asserted to be exactly two.
            Harness.WaitFor(Function() fConnections() <= 2, 10)
            Assert.Equal(2, fConnections())
        End Using
    End Sub

    <Fact> Public Sub TheReindexerStartedAfterTheScanIndexesTheQueuedFiles()
        Using oWorld As New Harness
            oWorld.AddDiary(42, "42.txt", "alpha bravo")
            oWorld.StartService()
            Assert.True(oWorld.WaitForLog("GarneRio: Updating Message Hashes - end"))
            ' The single queued row is also the one whose Status is read next.
            Assert.Equal({"42.txt"}, QueuedFiles(oWorld))
            Assert.Equal("INDEXED", oWorld.Rows("SELECT Status FROM ky_ReindexQueue").Rows(0)(0).ToString())
            Assert.Contains(oWorld.Log(), Function(s) s.StartsWith("GarneRio: Indexing succeeded"))
        End Using
    End Sub

    <Fact> Public Sub InstallersRun()
        Using oWorld As New Harness
            ' installutil must run against the monitor executable and exit with code 0.
            Dim oInstallUtil As Process = Process.Start(oWorld.StartInfo("mono", "/usr/lib/mono/4.5/installutil.exe", "KHClientDocumentMonitor.exe"))
            oInstallUtil.WaitForExit()
            Assert.Equal(0, oInstallUtil.ExitCode)

            Dim sRegistry As String = Path.Combine(oWorld.Folder, "registry")
            ' A Mono registry under the test folder supplies InstallRoot, which GarneRio /install
            ' reads to build its batch files.
            Directory.CreateDirectory(Path.Combine(sRegistry, "LocalMachine/software/microsoft/.netframework"))
            File.WriteAllText(Path.Combine(sRegistry, "LocalMachine/software/microsoft/.netframework/values.xml"),
                              "<values><value name=""InstallRoot"" type=""string"">C:\Framework\</value></values>")
            Dim oInfo As ProcessStartInfo = oWorld.StartInfo("mono", "GarneRio.exe", "/install")
            oInfo.Environment("MONO_REGISTRY_PATH") = sRegistry
            Process.Start(oInfo).WaitForExit()
            Dim sMonitor As String = """" & Path.Combine(Harness.BinFolder, "KHClientDocumentMonitor.exe") & """"
            Dim sUninstall As String = Path.Combine(Harness.BinFolder, "Uninstall.bat")
            ' The command is InstallRoot C:\Framework\ followed by v4.0.30319\InstallUtil.exe and
            ' the quoted monitor path, with /u added for uninstall.
            Assert.Contains("C:\Framework\v4.0.30319\InstallUtil.exe " & sMonitor, File.ReadAllText(Path.Combine(oWorld.Folder, "tmp/InstallReindexer.bat")))
            Assert.Contains("C:\Framework\v4.0.30319\InstallUtil.exe /u " & sMonitor, File.ReadAllText(sUninstall))
            ' Uninstall.bat lands in the shared bin folder rather than the test's own folder, so
            ' the test removes it.
            File.Delete(sUninstall)
        End Using
    End Sub

End Class
