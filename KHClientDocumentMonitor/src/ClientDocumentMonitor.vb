' Runs as a Windows service that periodically scans a folder tree for recently written document
' files, passes each one to a database call that flags it, and then starts a GarneRio process if
' none is running. OnStart resolves the root folder and starts a timer. Each Elapsed event pauses
' the timer, walks the tree through CheckChanges and CheckDirectory, sends every matching file to
' FlagFile, and then calls StartReindexer. The timer, the GarneRio process handle and the scan
' timestamp are fields shared by these handlers and by OnShutdown, which waits for that process
' before the service ends. Unhandled exceptions are logged and stop the service with a nonzero
' exit code.
Imports EvlavelData
Imports System.IO
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.ServiceProcess
Imports Microsoft.VisualBasic

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class ClientDocumentMonitor
    Inherits System.ServiceProcess.ServiceBase

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally makes sure the base class is disposed even if disposing the component list
        ' throws.
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New ClientDocumentMonitor}

        ' Run blocks until every service in the array has stopped, so Main returns only when the
        ' service ends.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim EventLog1 As System.Diagnostics.EventLog = New System.Diagnostics.EventLog()
        CType(EventLog1, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'EventLog1
        '
        EventLog1.Log = "ClientDocumentMonitorLog"
        EventLog1.Source = "ClientDocumentMonitor"
        '
        'ClientDocumentMonitor
        '
        Me.ServiceName = "ClientDocumentMonitor"
        CType(EventLog1, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    ''' <summary>
    ''' When set, many steps write extra progress entries to the event log; normal operation writes
    ''' only the main entries.
    ''' </summary>
    Public Shared mbDebugMode As Boolean = False
    ''' <summary>
    ''' Root of the scanned tree, set once in OnStart. An empty value keeps the service from
    ''' starting.
    ''' </summary>
    Dim msMonitorFolder As String = ""
    ''' <summary>
    ''' WithEvents lets moTimer_Elapsed be bound with a Handles clause.
    ''' </summary>
    Private WithEvents moTimer As Timers.Timer
    ''' <summary>
    ''' Handle to the GarneRio process this service launched, or Nothing. The timer handler and
    ''' OnShutdown both read it to decide whether that process is still running.
    ''' </summary>
    Private moReindexer As System.Diagnostics.Process
    ''' <summary>
    ''' Captured once per scan so every file in the tree is compared against the same instant,
    ''' however long the walk takes.
    ''' </summary>
    Dim mdNow As DateTime
    ''' <summary>
    ''' Age window in hours. A file qualifies when its last write time is at most this many hours
    ''' before mdNow.
    ''' </summary>
    Private Shared mnHoursToCheck As Integer = 1

    ''' <summary>
    ''' The values follow the Win32 service state codes, so they can go straight into the native
    ''' status structure.
    ''' </summary>
    Public Enum ServiceState As Integer
        SERVICE_STOPPED = &H1
        SERVICE_START_PENDING = &H2
        SERVICE_STOP_PENDING = &H3
        SERVICE_RUNNING = &H4
        SERVICE_CONTINUE_PENDING = &H5
        SERVICE_PAUSE_PENDING = &H6
        SERVICE_PAUSED = &H7
    End Enum

    ''' <summary>
    ''' Sequential layout keeps the fields in the same order and size as the native service status
    ''' record passed to SetServiceStatus.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Public Structure ServiceStatus
        Public dwServiceType As Integer
        Public dwCurrentState As ClientDocumentMonitor.ServiceState
        Public dwControlsAccepted As Integer
        Public dwWin32ExitCode As Integer
        Public dwServiceSpecificExitCode As Integer
        Public dwCheckPoint As Integer
        Public dwWaitHint As Integer
    End Structure

    ''' <summary>
    ''' P/Invoke into the Windows service control API. OnStart uses it to report a pending start
    ''' with a wait hint.
    ''' </summary>
    <DllImport("advapi32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function SetServiceStatus(ByVal handle As IntPtr, ByRef serviceStatus As ClientDocumentMonitor.ServiceStatus) As Boolean
    End Function


    Protected Overrides Sub OnStart(ByVal args() As String)
        ' A service should not use a long running procedure in the OnStart routine. 
        ' Use a Timer or other method if your service runs for a long period of time. 

        Try
            WriteEventLogEntry("Client Document Monitor Starting", EventLogEntryType.Information)
        Catch ex As Exception
            'best effort
        End Try

        ' Only the state and wait hint are filled in; the other fields stay zero.
        Dim st As New ServiceStatus
        st.dwCurrentState = ClientDocumentMonitor.ServiceState.SERVICE_START_PENDING
        ' 100000 ms, so the service control manager allows 100 seconds before it treats the start
        ' as hung.
        st.dwWaitHint = 100000
        SetServiceStatus(ServiceHandle, st)

        ' If the folder lookup fails, it returns an empty value. The service then stops without
        ' starting the timer.
        msMonitorFolder = GetSCWPFolder()

        If String.IsNullOrEmpty(msMonitorFolder) Then
            WriteEventLogEntry("Client Document Monitor Can't Start. See preceding errors.", EventLogEntryType.Information)
            Me.Stop()
            Return
        End If

        Try
            ' The first scan runs 10 seconds after start. The Elapsed handler then lengthens the
            ' interval.
            moTimer = New Timers.Timer(10000) ' Set for 10 sec - only affects this instance
            moTimer.Start()

        Catch ex As Exception
            WriteEventLogEntry("Failed to set Reindexer timer: " & vbCrLf & vbCrLf & ex.ToString & vbCrLf & ex.Message, EventLogEntryType.Error)
            Me.Stop()
            Return
        End Try


        WriteEventLogEntry("Client Document Monitor Started", EventLogEntryType.Information)
        ' MyBase.OnStart is reached only when the folder and the timer are both set up; the early
        ' Returns above skip it.
        MyBase.OnStart(args)
    End Sub

    Protected Overrides Sub OnStop()
        WriteEventLogEntry("Client Document Monitor Stopped", EventLogEntryType.Information)
        MyBase.OnStop()
    End Sub

    ''' <summary>
    ''' Pausing writes log entries only. The timer is left as it is, so scans keep running while the
    ''' service is paused.
    ''' </summary>
    Protected Overrides Sub OnPause()
        If mbDebugMode Then
            WriteEventLogEntry("Client Document Monitor Paused - before disposing FSW", EventLogEntryType.Information)
        End If
        WriteEventLogEntry("Client Document Monitor Paused", EventLogEntryType.Information)
        MyBase.OnPause()

        If mbDebugMode Then
            WriteEventLogEntry("Client Document Monitor Paused - after MyBase.OnPause", EventLogEntryType.Information)
        End If
    End Sub

    ''' <summary>
    ''' The Try block is empty, so continuing does nothing beyond writing log entries.
    ''' </summary>
    Protected Overrides Sub OnContinue()

        If mbDebugMode Then
            WriteEventLogEntry("Client Document Monitor OnContinue (START)", EventLogEntryType.Information)
        End If
        Try


        Catch ex As Exception
            If mbDebugMode Then
                WriteEventLogEntry("Client Document Monitor OnContinue - Error Restarting FSW" & vbCrLf & vbCrLf & ex.ToString & vbCrLf & ex.Message, EventLogEntryType.Error)
            End If
        End Try


        WriteEventLogEntry("Client Document Monitor Restarted", EventLogEntryType.Information)
        MyBase.OnContinue()

        If mbDebugMode Then
            WriteEventLogEntry("Client Document Monitor OnContinue - After MyBase.OnContinue", EventLogEntryType.Information)
        End If
    End Sub

    ''' <summary>
    ''' Called when Windows shuts down, because CanShutdown is set in the constructor.
    ''' </summary>
    Protected Overrides Sub OnShutdown()
        'Wait for Reindexer to stop
        If mbDebugMode Then
            WriteEventLogEntry("Client Document Monitor OnShutDown (START)", EventLogEntryType.Information)
        End If

        ' If this service launched GarneRio, the loop polls once a second until that process
        ' exits. If it did not, the loop looks for any GarneRio process by name and waits one
        ' second at most.
        Do
            If Not moReindexer Is Nothing Then
                If moReindexer.HasExited Then
                    moReindexer.Dispose()
                    moReindexer = Nothing
                    Exit Do
                Else
                    Thread.Sleep(TimeSpan.FromSeconds(1))
                End If
            Else
                Dim oProcs() As Process = Process.GetProcessesByName("GarneRio")
                If oProcs.Length = 0 Then
                    Exit Do

                Else
                    Thread.Sleep(TimeSpan.FromSeconds(1))
                    Exit Do
                End If
            End If
        Loop

        WriteEventLogEntry("Client Document Monitor Shutdown", EventLogEntryType.Information)
        MyBase.OnShutdown()
        If mbDebugMode Then
            WriteEventLogEntry("Client Document Monitor OnShutDown After MyBase.OnShutDown()", EventLogEntryType.Information)
        End If
    End Sub

    ''' <summary>
    ''' The service is built here and registers process-wide exception handlers before Main hands it
    ''' to ServiceBase.Run.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        InitializeComponent()

        ' With AutoLog off, the base class writes no start or stop entries of its own; every entry
        ' comes from WriteEventLogEntry.
        AutoLog = False
        ' These two flags let the service control manager deliver pause, continue and shutdown
        ' requests to the overrides above.
        CanPauseAndContinue = True
        CanShutdown = True

        AddHandler Application.ThreadException, AddressOf Application_ThreadException
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf CurrentDomain_UnhandledException
        ' CatchException sends Windows Forms thread exceptions to Application_ThreadException
        ' instead of ending the process.
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
    End Sub

    ''' <summary>
    ''' Takes a full path, drops files that don't fit the expected naming, extracts a numeric
    ''' reference, and calls SetReindexingFlag with the full path. Failures are logged or silently
    ''' skipped, and nothing is raised to the caller.
    ''' </summary>
    Private Sub FlagFile(ByVal sFile As String)

        Dim oDBA As KHData = Nothing
        Dim dtDocs As DataTable
        Dim sErrText As String
        Dim sFileOnly As String = ""
        Dim sExt As String = ""
        If String.IsNullOrEmpty(sFile) Then
            Exit Sub
        End If

        Try
            ' Only the name after the last path separator is used. A path with no separator leaves
            ' it empty, and the file is skipped.
            If sFile.LastIndexOf(IO.Path.DirectorySeparatorChar) > -1 Then
                sFileOnly = sFile.Substring(sFile.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1)
            End If
        Catch
        End Try

        If String.IsNullOrEmpty(sFileOnly) Then
            Exit Sub
        End If

        If sFileOnly.Length >= 2 Then
            ' Names starting with "~$" are Office owner or lock files, not documents.
            If sFileOnly.Substring(0, 2) = "~$" Then
                Exit Sub
            End If
        End If
        Try
            If sFileOnly.LastIndexOf(".") > -1 Then
                sExt = sFileOnly.Substring(sFileOnly.LastIndexOf(".") + 1).ToUpper
            End If
        Catch
        End Try


        If String.IsNullOrEmpty(sExt) Then
            Exit Sub
        End If

        ' Files with the MIR extension are excluded by name, even though none of CheckDirectory's
        ' patterns seem to produce them.
        If sExt = "MIR" Then
            Exit Sub
        End If

        ' The extension check above ensures a dot exists here, so LastIndexOf is never -1. For
        ' example, "15_4.doc" becomes "15_4".
        sFileOnly = sFileOnly.Substring(0, sFileOnly.LastIndexOf("."))

        Dim sOurTrackRef As String = ""
        Dim nOurTrack As Integer
        ' With no underscore, the whole base name must convert to an Integer. For example, "0042"
        ' gives 42 and the reference "42", while "report" fails to convert and the file is
        ' skipped.
        If sFileOnly.IndexOf("_") < 0 Then
            Try
                nOurTrack = sFileOnly
                sOurTrackRef = nOurTrack.ToString
            Catch
                Exit Sub
            End Try

        Else
            'we may have a file format like 15_4.doc, etc.
            Try
                ' Only the text after the last underscore is used. For example, "15_4" gives "4"
                ' and "a_b_17" gives "17". Text that doesn't convert to a number ends the method.
                sOurTrackRef = sFileOnly.Substring(sFileOnly.LastIndexOf("_") + 1)
                nOurTrack = sOurTrackRef
                sOurTrackRef = nOurTrack.ToString
            Catch
                Exit Sub
            End Try
        End If

        If String.IsNullOrEmpty(sOurTrackRef) Then
            Exit Sub
        End If

        ' The connection is opened only for a file that is flagged.
        Try
            ' Any failure to connect is swallowed, and a Nothing connection simply skips the file.
            oDBA = GetConnection()
        Catch
        End Try
        If oDBA Is Nothing Then
            Exit Sub
        End If

        WriteEventLogEntry("Flag File: " & sFile & vbCrLf & "Track Reference: " & sOurTrackRef, EventLogEntryType.Information)

        dtDocs = Nothing
        sErrText = ""

        Try
            Dim oDS As DataSet = Nothing
            Try
                ' The full path, not the parsed reference, is sent with the argument "1". The
                ' reference only gates the call and appears in the log entry.
                oDS = FillDataSetStayConnected(oDBA, "SetReindexingFlag", sErrText, sFile, "1")
            Catch
            End Try

            If oDS Is Nothing Then
                WriteEventLogEntry("No data set returned by SetReindexingFlag" & vbCrLf & vbCrLf & sErrText, EventLogEntryType.Error)
                ' Exit Try leaves dtDocs as Nothing, so the check after the block disposes the
                ' connection and logs a second error.
                Exit Try
            End If


            If oDS.Tables Is Nothing Then
                WriteEventLogEntry("No Tables in data set returned by SetReindexingFlag (1)" & vbCrLf & vbCrLf & sErrText, EventLogEntryType.Error)
            ElseIf oDS.Tables.Count = 0 Then
                WriteEventLogEntry("No Tables in data set returned by SetReindexingFlag (2)" & vbCrLf & vbCrLf & sErrText, EventLogEntryType.Error)
            Else
                Try
                    dtDocs = oDS.Tables(0)

                Catch
                End Try
                If dtDocs Is Nothing Then
                    WriteEventLogEntry("Failed to retrieve Table from Dataset in SetReindexingFlag" & vbCrLf & vbCrLf & sErrText, EventLogEntryType.Error)
                End If
            End If
        Catch ex As Exception

            ' On an exception, the connection is disposed here and the method returns, so the
            ' cleanup further down does not run twice.
            Try
                oDBA.Dispose()
            Catch
            End Try
            oDBA = Nothing

            WriteEventLogEntry("Error Flagging file: " & sFile & vbCrLf & vbCrLf & sErrText & vbCrLf & vbCrLf & ex.ToString & vbCrLf & ex.Message, EventLogEntryType.Error)
            Exit Sub
        End Try

        If dtDocs Is Nothing Then
            Try
                oDBA.Dispose()
            Catch
            End Try
            oDBA = Nothing

            WriteEventLogEntry("No Data Set Returned for Flagging file: " & sFile, EventLogEntryType.Error)
            Exit Sub
        End If

        ' The rows of the returned table are never read. Both the empty and non-empty cases only
        ' dispose the table and the connection.
        If dtDocs.Rows.Count = 0 Then
            Try
                dtDocs.Dispose()
            Catch
            End Try
            dtDocs = Nothing

            Try
                oDBA.Dispose()
            Catch
            End Try
            oDBA = Nothing
            Exit Sub
        End If


        Try
            dtDocs.Dispose()
        Catch
        End Try
        dtDocs = Nothing

        Try
            oDBA.Dispose()
        Catch
        End Try
        oDBA = Nothing

    End Sub

    ''' <summary>
    ''' The interval is lengthened first, so every scan after the initial one runs about ten minutes
    ''' after the previous handler started.
    ''' </summary>
    Private Sub moTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles moTimer.Elapsed
        'Set the frequency farther out
        moTimer.Interval = 10 * 60 * 1000

        If mbDebugMode Then
            WriteEventLogEntry("moTimer_Elapsed", EventLogEntryType.Information)
        End If

        ' System.Timers.Timer raises Elapsed on a pool thread. Disabling it for the scan stops a
        ' second scan from starting while one is still running. The Catch below makes sure
        ' the timer is always enabled again.
        moTimer.Enabled = False
        Try
            CheckChanges()
        Catch ex As Exception
            'Whatever goes wrong here, restart the timer
            WriteEventLogEntry("Error checking for changes" & vbCrLf & vbCrLf & ex.ToString & vbCrLf & ex.Message, EventLogEntryType.Error)
        End Try
        ' The timer is enabled again before GarneRio is checked, so launching it falls outside the
        ' no-overlap window.
        moTimer.Enabled = True
        If mbDebugMode Then
            WriteEventLogEntry("moTimer re-enabled", EventLogEntryType.Information)
        End If

        ' A Process object whose process has exited is released here, so a new copy can be
        ' launched. If it is still running, the handler stops here.
        If Not moReindexer Is Nothing Then
            If moReindexer.HasExited Then
                moReindexer.Dispose()
                moReindexer = Nothing
            Else
                WriteEventLogEntry("Reindexer is already running (From Process Object)", EventLogEntryType.Information)
                Exit Sub
            End If
        End If
        If mbDebugMode Then
            WriteEventLogEntry("Reindexer Process Checked OK", EventLogEntryType.Information)
        End If


        ' The name check also finds GarneRio copies this service did not start, so only one copy
        ' is launched.
        Dim oProcs() As Process = Process.GetProcessesByName("GarneRio")
        If oProcs.Length = 0 Then
            'Start the Re-Indexer
            If mbDebugMode Then
                WriteEventLogEntry("Starting Reindexer", EventLogEntryType.Information)
            End If

            Try
                StartReindexer()
            Catch ex As Exception
                ' A failed launch is logged as Information, and the handler still finishes
                ' normally.
                WriteEventLogEntry("Starting Reindexer Error" & vbCrLf & vbCrLf & ex.ToString & vbCrLf & ex.Message, EventLogEntryType.Information)
            End Try

            If mbDebugMode Then
                WriteEventLogEntry("Reindexer started OK", EventLogEntryType.Information)
            End If

        Else
            WriteEventLogEntry("Reindexer is already running (From checking processes)", EventLogEntryType.Information)
        End If

    End Sub

    ''' <summary>
    ''' Clears matching temp files and then launches GarneRio.exe from this assembly's own folder at
    ''' below-normal priority. The Process object is kept in moReindexer for later checks.
    ''' </summary>
    Private Sub StartReindexer()
        Dim sTempPath As String = System.IO.Path.GetTempPath
        ' Every file matching tmp*.tmp in the user temp folder is deleted. Files that are locked
        ' or protected are skipped without error.
        Dim oTempFiles() As String = System.IO.Directory.GetFiles(sTempPath, "tmp*.tmp")
        For Each sFile As String In oTempFiles
            Try
                System.IO.File.Delete(sFile)
            Catch
            End Try
        Next
        Dim sReindexor As String = ""
        Dim sSelfPath As String = ""
        Try

            sSelfPath = System.Reflection.Assembly.GetExecutingAssembly.GetName().ToString
            If String.IsNullOrEmpty(sSelfPath) Then
                sSelfPath = ""
            End If

            If sSelfPath.IndexOf(",") >= 0 Then
                sSelfPath = sSelfPath.Substring(0, sSelfPath.IndexOf(","))
            End If

            ' CodeBase is a URI, so LocalPath turns it into a file-system path. Replacing the part
            ' after the last separator gives the executable's folder with GarneRio.exe appended.
            Dim oURI As New System.Uri(System.Reflection.Assembly.GetExecutingAssembly.CodeBase)
            sReindexor = oURI.LocalPath
            Dim nSlash As Integer = sReindexor.LastIndexOf(IO.Path.DirectorySeparatorChar)
            If nSlash >= 0 Then
                sReindexor = sReindexor.Substring(0, nSlash + 1) & "GarneRio.exe"
            End If
        Catch ex As Exception

        End Try

        ' If the path could not be built, nothing is launched and moReindexer stays Nothing.
        If String.IsNullOrEmpty(sReindexor) Then
            If mbDebugMode Then
                WriteEventLogEntry("No path found for GarneRio.exe", EventLogEntryType.Information)
            End If

        Else
            If mbDebugMode Then
                WriteEventLogEntry("Reindexer Path: " & sReindexor, EventLogEntryType.Information)
            End If
            moReindexer = Process.Start(sReindexor)
            moReindexer.PriorityClass = ProcessPriorityClass.BelowNormal
        End If

    End Sub
    ''' <summary>
    ''' Records the scan instant before starting the recursive walk from the root folder.
    ''' </summary>
    Private Sub CheckChanges()
        Dim oTopDir As New DirectoryInfo(msMonitorFolder)
        mdNow = Date.Now
        CheckDirectory(oTopDir)

    End Sub
    ''' <summary>
    ''' Flags recent files in one directory and then recurses into each subdirectory that isn't
    ''' excluded by name. Errors in one file or one subfolder are contained so the rest of the walk
    ''' continues.
    ''' </summary>
    Private Sub CheckDirectory(ByVal oD As DirectoryInfo)
        Dim oSubDirs As IOrderedEnumerable(Of DirectoryInfo)
        Dim oSubFiles As IEnumerable(Of System.IO.FileInfo)

        Dim nFileCount As Integer
        Dim nEachFile As Integer

        Dim nEachDir As Integer

        ' DateDiff with DateInterval.Hour counts whole hours. A file written 1 h 40 min before
        ' mdNow gives 1 and is kept; at 2 h 5 min it gives 2 and is dropped. A "*.doc*" pattern
        ' matches doc, docx and docm alike.
        oSubFiles = (From oSubFile In oD.GetFiles("*.doc*") Where DateDiff(DateInterval.Hour, oSubFile.LastWriteTime, mdNow) <= mnHoursToCheck Order By oSubFile.LastWriteTime Descending)
        ' Each file type is sorted newest first on its own, and the types are then appended in a
        ' fixed order. The result is not sorted across types.
        oSubFiles = oSubFiles.Concat(From oSubFile In oD.GetFiles("*.xls*") Where DateDiff(DateInterval.Hour, oSubFile.LastWriteTime, mdNow) <= mnHoursToCheck Order By oSubFile.LastWriteTime Descending)
        oSubFiles = oSubFiles.Concat(From oSubFile In oD.GetFiles("*.od*") Where DateDiff(DateInterval.Hour, oSubFile.LastWriteTime, mdNow) <= mnHoursToCheck Order By oSubFile.LastWriteTime Descending)
        oSubFiles = oSubFiles.Concat(From oSubFile In oD.GetFiles("*.ppt*") Where DateDiff(DateInterval.Hour, oSubFile.LastWriteTime, mdNow) <= mnHoursToCheck Order By oSubFile.LastWriteTime Descending)
        oSubFiles = oSubFiles.Concat(From oSubFile In oD.GetFiles("*.pdf") Where DateDiff(DateInterval.Hour, oSubFile.LastWriteTime, mdNow) <= mnHoursToCheck Order By oSubFile.LastWriteTime Descending)
        oSubFiles = oSubFiles.Concat(From oSubFile In oD.GetFiles("*.rtf") Where DateDiff(DateInterval.Hour, oSubFile.LastWriteTime, mdNow) <= mnHoursToCheck Order By oSubFile.LastWriteTime Descending)
        oSubFiles = oSubFiles.Concat(From oSubFile In oD.GetFiles("*.txt") Where DateDiff(DateInterval.Hour, oSubFile.LastWriteTime, mdNow) <= mnHoursToCheck Order By oSubFile.LastWriteTime Descending)

        nFileCount = oSubFiles.Count - 1
        ' Each file is flagged inside its own Try, so one failing file does not stop the rest of
        ' the directory.
        For nEachFile = 0 To nFileCount
            Dim oSubFile As FileInfo = oSubFiles.ElementAt(nEachFile)
            Try
                FlagFile(oSubFile.FullName)
            Catch
            End Try
        Next

        ' Every subdirectory is descended into, whatever its own write time, since writing a file
        ' two levels down leaves the directories above it unchanged.
        oSubDirs = From oSub In oD.GetDirectories Order By oSub.LastWriteTime Descending

        For nEachDir = 0 To oSubDirs.Count - 1
            Dim oSub As DirectoryInfo = oSubDirs.ElementAt(nEachDir)
            Dim bIsOK As Boolean = True
            ' With Select Case True the first matching case wins. Any match marks the subdirectory
            ' to be skipped.
            Select Case True
                ' The "brief_" prefix is compared case-insensitively. The KHWDPRV and KHPRV
                ' prefixes below are case-sensitive.
                Case oSub.Name.ToLower.IndexOf("brief_") = 0
                    bIsOK = False

                ' A 34-character name is skipped when its last 32 characters parse as a GUID, such
                ' as two prefix characters followed by 32 hex digits. If parsing fails, sUID stays
                ' empty and the folder is kept.
                Case oSub.Name.Length = 34
                    Dim sUID As String = ""
                    Try
                        sUID = Guid.Parse(oSub.Name.Substring(2)).ToString
                    Catch
                    End Try

                    If sUID <> "" Then
                        bIsOK = False
                    End If

                Case oSub.Name.IndexOf("KHWDPRV") = 0
                    bIsOK = False

                Case oSub.Name.IndexOf("KHPRV") = 0
                    bIsOK = False

            End Select
            If bIsOK Then
                ' Skips a subdirectory whose full name matches the current one, so the walk can't
                ' recurse into itself.
                If oD.FullName <> oSub.FullName Then
                    Try
                        CheckDirectory(oSub)
                    Catch ex As Exception
                        WriteEventLogEntry("Error checking folder: " & oSub.FullName & vbCrLf & vbCrLf & ex.ToString & vbCrLf & ex.Message, EventLogEntryType.Error)
                    End Try
                End If

            End If
        Next
    End Sub

    ''' <summary>
    ''' Logs the exception and stops the service with exit code 1. If stopping throws, End
    ''' terminates the process at once.
    ''' </summary>
    Private Sub CurrentDomain_UnhandledException(ByVal sender As Object, ByVal e As System.UnhandledExceptionEventArgs)
        Try
            WriteEventLogEntry("Unhandled Exception in Client Document Monitor:" & vbCrLf & vbCrLf & e.ExceptionObject.ToString, EventLogEntryType.Error)
            WriteEventLogEntry("Client Document Monitor was terminated", EventLogEntryType.Information)
        Catch
        End Try

        Try
            ExitCode = 1
            Me.Stop()
        Catch ex As Exception
            End
        End Try

    End Sub

    ''' <summary>
    ''' Handles Windows Forms thread exceptions the same way, but with exit code 2 so the two
    ''' sources can be told apart.
    ''' </summary>
    Private Sub Application_ThreadException(ByVal sender As Object, ByVal e As System.Threading.ThreadExceptionEventArgs)
        Try
            WriteEventLogEntry("ThreadException in Client Document Monitor:" & vbCrLf & vbCrLf & e.Exception.ToString, EventLogEntryType.Error)
            WriteEventLogEntry("Client Document Monitor was terminated", EventLogEntryType.Information)
        Catch
        End Try


        Try
            ExitCode = 2
            Me.Stop()
        Catch ex As Exception
            End
        End Try

    End Sub

End Class
