Imports System.IO
Imports MySqlConnector

''' <summary>
''' One test's world: a database of its own loaded from database/schema.sql, and HOME (Mono's HKCU
''' registry), TMPDIR, the event log and the client documents and index folders in a temp folder
''' of its own. Runs the programs of the build output folder under Mono.
''' </summary>
Public Class Harness
    Implements IDisposable

    ''' <summary>
    ''' The repository root is found by walking up from the test binary's folder until one contains
    ''' database/schema.sql. If no ancestor has it, GetDirectoryName eventually gives Nothing and
    ''' Path.Combine throws, so the type cannot initialise.
    ''' </summary>
    Public Shared ReadOnly RepoRoot As String = FindRoot(AppContext.BaseDirectory)
    Public Shared ReadOnly BinFolder As String = Path.Combine(RepoRoot, "bin")
    ''' <summary>
    ''' This has no Database part, so it can connect before this test's database exists and is used
    ''' to create it. Rows, Exec and Connection append the database name.
    ''' </summary>
    Public Shared ReadOnly Server As String = "Server=127.0.0.1;User ID=kh;Password=kh"
    ''' <summary>
    ''' Each Harness gets new GUIDs, so parallel tests never share a folder or a database. The "N"
    ''' format is 32 hex digits with no hyphens, which keeps the database name a plain unquoted
    ''' identifier.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "khtest_" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Database As String = "kht_" & Guid.NewGuid().ToString("N")
    Public ReadOnly Docs As String = Path.Combine(Folder, "docs")
    Public ReadOnly Index As String = Path.Combine(Folder, "index") & "/"
    Public ReadOnly Home As String = Path.Combine(Folder, "home")
    Public ReadOnly LogFolder As String = Path.Combine(Folder, "log")
    ''' <summary>
    ''' This is the folder Mono uses for the HKCU key software\evlavel computing ltd\reindexer once
    ''' HOME is redirected to Home; the Registry property reads and writes values.xml in it.
    ''' </summary>
    Public ReadOnly ReindexerKey As String = Path.Combine(Home, ".mono/registry/CurrentUser/software/evlavel computing ltd/reindexer")
    ''' <summary>
    ''' StartInfo passes this to the programs as KHDATA_CONNECTION, so a test can point them at a
    ''' different server or database by changing it before a run.
    ''' </summary>
    Public Property Connection As String = Server & ";Database=" & Database
    Public ReadOnly LockFile As String = Path.Combine(Folder, "service.lock")

    Public Sub New()
        ' The registry software folder is made ahead of time, so Mono finds an HKCU root under the
        ' new HOME.
        For Each sFolder As String In {Docs, Index, LogFolder, Path.Combine(Folder, "tmp"), Path.Combine(Home, ".mono/registry/CurrentUser/software")}
            Directory.CreateDirectory(sFolder)
        Next
        Using oConnection As New MySqlConnection(Server)
            oConnection.Open()
            ' A database name cannot be bound as a parameter, so it is joined into the text.
            Using oCommand As New MySqlCommand("CREATE DATABASE " & Database, oConnection)
                oCommand.ExecuteNonQuery()
            End Using
        End Using
        ' The schema is piped in by the mariadb client through sh, because the < redirection needs
        ' a shell. The user and password match the Server string.
        Dim oLoad As Process = Process.Start("sh", {"-c", "mariadb -h127.0.0.1 -ukh -pkh " & Database & " < '" & Path.Combine(RepoRoot, "database/schema.sql") & "'"})
        oLoad.WaitForExit()
        Assert.Equal(0, oLoad.ExitCode)
        ' This points the programs' settings at this test's own document and index folders.
        Exec("UPDATE ky_Settings SET SCWPFolder = @p0, INDEXPATH = @p1", Docs, Index)
    End Sub

    Private Shared Function FindRoot(ByVal sFolder As String) As String
        Do Until File.Exists(Path.Combine(sFolder, "database/schema.sql"))
            sFolder = Path.GetDirectoryName(sFolder.TrimEnd("/"c))
        Loop
        Return sFolder
    End Function

    Public Function Rows(ByVal sSQL As String, ParamArray aValues() As Object) As DataTable
        Dim oTable As New DataTable
        Using oConnection As New MySqlConnection(Server & ";Database=" & Database)
            Using oCommand As New MySqlCommand(sSQL, oConnection)
                For nValue As Integer = 0 To aValues.Length - 1
                    oCommand.Parameters.AddWithValue("@p" & nValue, aValues(nValue))
                Next
                Using oAdapter As New MySqlDataAdapter(oCommand)
                    oAdapter.Fill(oTable)
                End Using
            End Using
        End Using
        Return oTable
    End Function

    Public Sub Exec(ByVal sSQL As String, ParamArray aValues() As Object)
        Rows(sSQL, aValues)
    End Sub

    ''' <summary>A diary row of a file under Docs, in matter ABC/0012.</summary>
    Public Function AddDiary(ByVal nTrackReference As Integer, ByVal sFile As String, Optional ByVal sText As String = Nothing) As String
        Dim sPath As String = Path.Combine(Docs, sFile)
        ' Without sText no file is written. The row can then name a file that never exists, or one
        ' the test writes afterwards.
        If sText IsNot Nothing Then
            Directory.CreateDirectory(Path.GetDirectoryName(sPath))
            File.WriteAllText(sPath, sText)
        End If
        ' INSERT IGNORE lets every diary row share one matter row without a duplicate-key failure.
        Exec("INSERT IGNORE INTO ky_Matters (Matter, ClientName, Description, User1) VALUES ('ABC/0012', 'Acme Ltd', 'Acme v Smith', 'U1')")
        ' The type is the upper-cased extension without its dot, so "42.txt" gives "TXT". Document
        ' starts as the bare file name and DocumentSource as 'Document'.
        Exec("INSERT INTO ky_Diary (TrackReference, Matter, FilePath, DocumentSource, Type, Subject, Document, ShortText) VALUES (@p0, 'ABC/0012', @p1, 'Document', @p2, '', @p3, '')",
             nTrackReference, sPath, Path.GetExtension(sFile).TrimStart("."c).ToUpper, sFile)
        Return sPath
    End Function

    Public Function StartInfo(ByVal sProgram As String, ParamArray aArgs() As String) As ProcessStartInfo
        ' The working directory is the build output, so "GarneRio.exe" and
        ' "KHClientDocumentMonitor.exe" are found by relative name.
        Dim oInfo As New ProcessStartInfo(sProgram) With {.WorkingDirectory = BinFolder}
        For Each sArg As String In aArgs
            oInfo.ArgumentList.Add(sArg)
        Next
        oInfo.Environment("KHDATA_CONNECTION") = Connection
        oInfo.Environment("MONO_IOMAP") = "all"
        ' Mono's local event log writes each entry as a file under this folder, which is where Log
        ' reads them. HOME moves Mono's HKCU registry and TMPDIR moves the temp path into this
        ' test's folder. With TZ set to UTC, the programs' local times equal the UTC times the
        ' tests compare against.
        oInfo.Environment("MONO_EVENTLOG_TYPE") = "local:" & LogFolder
        oInfo.Environment("HOME") = Home
        oInfo.Environment("TMPDIR") = Path.Combine(Folder, "tmp")
        oInfo.Environment("TZ") = "UTC"
        Return oInfo
    End Function

    ''' <summary>Runs GarneRio.exe to its end and returns its exit code.</summary>
    Public Function RunGarneRio(ParamArray aArgs() As String) As Integer
        Dim oProcess As Process = Process.Start(StartInfo("mono", {"GarneRio.exe"}.Concat(aArgs).ToArray))
        ' After two minutes the test fails, and the process is left running.
        Assert.True(oProcess.WaitForExit(120000), "GarneRio did not end")
        Return oProcess.ExitCode
    End Function

    ''' <summary>The event log's entries, oldest first.</summary>
    Public Function Log() As List(Of String)
        Dim sFolder As String = Path.Combine(LogFolder, "ClientDocumentMonitorLog")
        If Not Directory.Exists(sFolder) Then Return New List(Of String)
        ' The files are numbered, so they are sorted as integers, placing 10.log after 9.log
        ' rather than after 1.log. The first six lines of each are dropped. The rest are joined,
        ' then trailing NULs, spaces and line feeds are trimmed.
        Return Directory.GetFiles(sFolder, "*.log").OrderBy(Function(s) CInt(Path.GetFileNameWithoutExtension(s))) _
            .Select(Function(s) String.Join(vbLf, File.ReadAllLines(s).Skip(6)).Trim(ChrW(0), " "c, ChrW(10))).ToList()
    End Function

    Public Function WaitForLog(ByVal sText As String, Optional ByVal nSeconds As Integer = 60) As Boolean
        Return WaitFor(Function() Log().Any(Function(s) s.Contains(sText)), nSeconds)
    End Function

    Public Shared Function WaitFor(ByVal fDone As Func(Of Boolean), ByVal nSeconds As Integer) As Boolean
        Dim dEnd As Date = Date.Now.AddSeconds(nSeconds)
        ' The condition is checked before the deadline is, so one already met returns True even
        ' with nSeconds 0. False comes only after a failed check made past the deadline.
        Do Until fDone()
            If Date.Now > dEnd Then Return False
            Threading.Thread.Sleep(250)
        Loop
        Return True
    End Function

    ''' <summary>The Reindexer key's values in Mono's HKCU registry.</summary>
    Public Property Registry(ByVal sName As String) As String
        Get
            ' First throws when the value is absent.
            Return XDocument.Load(Path.Combine(ReindexerKey, "values.xml")).Root.Elements("value") _
                .First(Function(e) e.Attribute("name").Value = sName).Value
        End Get
        Set(ByVal sValue As String)
            Directory.CreateDirectory(ReindexerKey)
            ' The whole file is replaced with this one value, so setting a second name drops the
            ' first. The name and value are written without XML escaping.
            File.WriteAllText(Path.Combine(ReindexerKey, "values.xml"),
                "<values><value name=""" & sName & """ type=""string"">" & sValue & "</value></values>")
        End Set
    End Property

    ''' <summary>Starts the service under mono-service; it runs in the background.</summary>
    Public Sub StartService()
        Dim oProcess As Process = Process.Start(StartInfo("mono-service", "-l:" & LockFile, "-d:" & BinFolder, "KHClientDocumentMonitor.exe"))
        ' This waits only for mono-service, which leaves the service running. The service's
        ' process id is then read from LockFile.
        oProcess.WaitForExit()
    End Sub

    ''' <summary>The service's process id from mono-service's lock file, "" when there is none.</summary>
    Private Function ServicePid() As String
        Try
            Return File.ReadAllText(LockFile).Trim()
        Catch ex As IOException
            Return ""
        End Try
    End Function

    ''' <summary>Sends a signal to the service, a second after the previous one's handler wrote its entry.</summary>
    Public Sub Signal(ByVal sSignal As String)
        Threading.Thread.Sleep(1000)
        Process.Start("kill", {"-" & sSignal, ServicePid()}).WaitForExit()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The service is killed first, since it uses the database and the folder removed below.
        ' KILL cannot be caught, so no handler runs.
        Dim sPid As String = ServicePid()
        If sPid <> "" Then Process.Start("kill", {"-KILL", sPid}).WaitForExit()
        Exec("DROP DATABASE " & Database)
        Directory.Delete(Folder, True)
    End Sub
End Class
