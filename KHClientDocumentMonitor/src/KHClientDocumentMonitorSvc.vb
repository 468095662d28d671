Imports System.ComponentModel
Imports System.Configuration
Imports System.Configuration.Install
Imports System.Text
Imports System.Timers
Imports System.ServiceProcess
Imports EvlavelData

''' <summary>
''' Main monitor code
''' </summary>
''' <remarks></remarks>
Public Class Monitor

    ''' <summary>
    ''' Write to the event log
    ''' </summary>
    ''' <param name="sEntry">Text to log</param>
    ''' <param name="nType">Type of entry</param>
    ''' <remarks></remarks>
    Public Shared Sub WriteEventLogEntry(ByVal sEntry As String, ByVal nType As EventLogEntryType)
        Dim khEvent As EventLog
        Dim oEventLogSourceCreation As System.Diagnostics.EventSourceCreationData
        ' remove source if is not set to default log
        If System.Diagnostics.EventLog.SourceExists("ClientDocumentMonitor") = True Then
            ' Check which log the source is registered to, if it is not ClientDocumentMonitorLog delete the source so it can be recreated against ClientDocumentMonitorLog
            Dim sLogName As String = ""
            Try
                ' If the lookup fails, sLogName stays "" and the source is treated as
                ' misregistered and deleted.
                sLogName = System.Diagnostics.EventLog.LogNameFromSourceName("ClientDocumentMonitor", System.Environment.MachineName)
            Catch
            End Try
            If sLogName <> "ClientDocumentMonitorLog" Then
                System.Diagnostics.EventLog.DeleteEventSource("ClientDocumentMonitor")
            End If
        End If
        ' create source for service
        oEventLogSourceCreation = New System.Diagnostics.EventSourceCreationData("ClientDocumentMonitor", "ClientDocumentMonitorLog")
        ' Only the write below is guarded. Exceptions from SourceExists, DeleteEventSource or
        ' CreateEventSource reach the caller. These calls need rights to the event log
        ' registry, which the LocalSystem account set by the installer has.
        If System.Diagnostics.EventLog.SourceExists("ClientDocumentMonitor") = False Then
            System.Diagnostics.EventLog.CreateEventSource(oEventLogSourceCreation)
        End If
        ' write the event
        khEvent = Nothing
        ' Write failures are swallowed so that logging never interrupts the caller.
        Try
            khEvent = New EventLog("ClientDocumentMonitorLog", System.Environment.MachineName, "ClientDocumentMonitor")
            khEvent.WriteEntry(sEntry, nType)
        Catch ex As Exception
        End Try
        If Not (khEvent Is Nothing) Then
            Try
                khEvent.Dispose()
            Catch
            End Try
        End If
        khEvent = Nothing
        System.GC.Collect()
    End Sub

    ''' <summary>
    ''' Get a Keyhouse connection
    ''' </summary>
    ''' <returns>Keyhouse connection, null if error</returns>
    ''' <remarks></remarks>
    Public Shared Function GetConnection() As KHData
        Dim oKHD As KHData
        Try
            oKHD = New KHData()
        Catch ex As Exception
            WriteEventLogEntry("Error creating Keyhouse connection." & System.Environment.NewLine & System.Environment.NewLine & ex.ToString() & System.Environment.NewLine & ex.Message, EventLogEntryType.Error)
            Return Nothing
        End Try
        ' The constructor can succeed while the connection fails. That case is reported
        ' through KHErrorCode, and the object is disposed here because the caller only gets
        ' Nothing.
        If (oKHD.KHErrorCode <> 0) Then
            WriteEventLogEntry("Error Connecting to Keyhouse." & System.Environment.NewLine & System.Environment.NewLine & oKHD.KHErrorCode.ToString() & " - " & oKHD.KHError() & System.Environment.NewLine & System.Environment.NewLine & "Console: " & oKHD.KeyhouseConsole().ToString() & System.Environment.NewLine & "SAM: " & oKHD.KeyhouseExePath().ToString() & System.Environment.NewLine & "Server: " & oKHD.KeyhouseServer().ToString() & System.Environment.NewLine & "Database: " & oKHD.KeyhouseDatabase().ToString(), EventLogEntryType.Error)
            oKHD.Dispose()
            oKHD = Nothing
            Return Nothing
        End If
        ' The caller owns the returned connection and must Dispose it.
        Return oKHD
    End Function

    ''' <summary>
    ''' Fill data set whilst leaving database connection open
    ''' </summary>
    ''' <param name="oKHD">Keyhouse connection</param>
    ''' <param name="sSQLID">ID of SQL in Resx</param>
    ''' <param name="sCommand">Command</param>
    ''' <param name="sValues">Values to pass on to SQL</param>
    ''' <returns>Data set, null if error</returns>
    ''' <remarks></remarks>
    Public Shared Function FillDataSetStayConnected(ByVal oKHD As EvlavelData.KHData, ByVal sSQLID As String, ByRef sCommand As String, ByVal ParamArray sValues() As String) As DataSet
        sCommand = ""
        Try
            Try
                ' sCommand is only a log and diagnostic string, built for the caller. For
                ' example, ID GetSCWPFolder with values "1" and "2" gives "SQL ID:
                ' GetSCWPFolder 1, 2".
                sCommand = "SQL ID: " & sSQLID
                Dim aryParams As System.Data.OleDb.OleDbParameter() = Nothing
                Dim nLenValues As Integer = sValues.Length
                If (nLenValues > 0) Then
                    ReDim aryParams(nLenValues - 1)
                    For nParamPass As Integer = 0 To (nLenValues - 1)
                        aryParams(nParamPass) = New System.Data.OleDb.OleDbParameter
                        ' The parameters are unnamed, so OLE DB binds them by position.
                        ' sValues must therefore be in the same order as the placeholders in
                        ' the stored SQL.
                        aryParams(nParamPass).ParameterName = ""
                        aryParams(nParamPass).Value = sValues(nParamPass)
                        If (nParamPass > 0) Then
                            sCommand += ","
                        End If
                        sCommand += " "
                        sCommand += sValues(nParamPass)
                    Next
                End If
                Dim ds As DataSet
                If (nLenValues = 0) Then
                    ' The statement is fetched without fill-in values, so any % markers in it
                    ' are left untouched. The values travel only as OLE DB parameters.
                    ds = oKHD.FillDataSet(ResCode.GetSQLStatement(sSQLID), True)
                Else
                    ds = oKHD.FillDataSet(ResCode.GetSQLStatement(sSQLID), aryParams, True)
                End If
                ' A non-zero KHErrorCode is logged, but ds is still returned. Callers must
                ' check for an empty or Nothing result themselves.
                If (oKHD.KHErrorCode <> 0) Then
                    WriteEventLogEntry("Error in FillDataSetStayConnected" & System.Environment.NewLine & System.Environment.NewLine & sCommand & System.Environment.NewLine & System.Environment.NewLine & oKHD.KHErrorCode.ToString() & System.Environment.NewLine & oKHD.KHError(), EventLogEntryType.Error)
                End If
                Return ds
            Catch ex As Exception
                WriteEventLogEntry("Error in FillDataSetStayConnected" & System.Environment.NewLine & System.Environment.NewLine & sCommand & System.Environment.NewLine & System.Environment.NewLine & ex.ToString() & System.Environment.NewLine & ex.Message, EventLogEntryType.Error)
                Return Nothing
            End Try
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Get SCWPFolder
    ''' </summary>
    ''' <returns>SCWPFolder from db, empty string on error</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSCWPFolder() As String
        Dim oKHD As EvlavelData.KHData = GetConnection()
        If oKHD Is Nothing Then
            Return ""
        End If
        Dim ds As DataTable = Nothing
        Dim sCommand As String = ""
        Try
            ' If FillDataSetStayConnected returns Nothing, Tables(0) throws. That case is
            ' handled by the Catch below, which disposes the connection and logs.
            ds = FillDataSetStayConnected(oKHD, "GetSCWPFolder", sCommand).Tables(0)
        Catch ex As Exception
            Try
                oKHD.Dispose()
            Catch
            End Try
            oKHD = Nothing
            WriteEventLogEntry("Error retrieving SCWPFolder" & System.Environment.NewLine & System.Environment.NewLine & sCommand & System.Environment.NewLine & System.Environment.NewLine & ex.ToString() & System.Environment.NewLine & ex.Message, EventLogEntryType.Error)
            Return ""
        End Try
        If ds Is Nothing Then
            Try
                oKHD.Dispose()
            Catch
            End Try
            oKHD = Nothing
            WriteEventLogEntry("No Data Set Returned for SCWPFolder", EventLogEntryType.Error)
            Return ""
        End If
        ' No row is logged as Information rather than Error, but it returns "" just like a
        ' failure.
        If (ds.Rows.Count() = 0) Then
            Try
                ds.Dispose()
            Catch
            End Try
            ds = Nothing
            Try
                oKHD.Dispose()
            Catch
            End Try
            oKHD = Nothing
            WriteEventLogEntry("No Data Returned for SCWPFolder", EventLogEntryType.Information)
            Return ""
        End If
        ' Callers cannot tell an error from an empty SCWPFolder value; both return "".
        Dim sSCWPFolder As String = ""
        Try
            sSCWPFolder = ds.Rows(0)("SCWPFolder").ToString
        Catch ex As Exception
            ' A read failure is logged, then the same cleanup runs and "" is returned.
            WriteEventLogEntry("Error reading SCWPFolder" & vbCrLf & vbCrLf & ex.ToString & vbCrLf & ex.Message, EventLogEntryType.Error)
        End Try
        Try
            ds.Dispose()
        Catch
        End Try
        ds = Nothing
        Try
            oKHD.Dispose()
        Catch
        End Try
        oKHD = Nothing
        Return sSCWPFolder
    End Function

End Class

''' <summary>
''' The installer registers the service to run as LocalSystem and places its event source in
''' ClientDocumentMonitorLog.
''' </summary>
<RunInstaller(True)> _
Public Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        ' This must run after InitializeComponent, which creates the ServiceInstaller that
        ' carries the nested EventLogInstaller.
        Dim objLogInstaller As EventLogInstaller = Nothing
        objLogInstaller = FindInstaller(Installers)

        If Not objLogInstaller Is Nothing Then
            ' The log name matches the one WriteEventLogEntry expects. Otherwise the source
            ' created at install time would sit in another log and be deleted and recreated on
            ' the first write.
            objLogInstaller.Log = "ClientDocumentMonitorLog"
        End If
    End Sub

    'Installer overrides Dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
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

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ServiceProcessInstaller1 = New System.ServiceProcess.ServiceProcessInstaller()
        Me.InstallKHDocumentMonitor = New System.ServiceProcess.ServiceInstaller()
        '
        'ServiceProcessInstaller1
        '
        Me.ServiceProcessInstaller1.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.ServiceProcessInstaller1.Password = Nothing
        Me.ServiceProcessInstaller1.Username = Nothing
        '
        'InstallKHDocumentMonitor
        '
        Me.InstallKHDocumentMonitor.Description = "Monitor Keyhouse Client Documents Folder"
        Me.InstallKHDocumentMonitor.DisplayName = "Client Documents Monitor"
        Me.InstallKHDocumentMonitor.ServiceName = "ClientDocumentMonitor"

        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.ServiceProcessInstaller1, Me.InstallKHDocumentMonitor})

    End Sub

    Friend WithEvents ServiceProcessInstaller1 As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents InstallKHDocumentMonitor As System.ServiceProcess.ServiceInstaller

    ''' <summary>
    ''' This performs a depth-first search through nested installers and returns the first
    ''' EventLogInstaller found, or Nothing.
    ''' </summary>
    Private Function FindInstaller(ByRef installers As InstallerCollection) As EventLogInstaller

        ' Quick exit
        If installers Is Nothing Then
            Return Nothing
        End If

        ' Find EventLogInstaller in the given collection
        Dim objInstaller As Installer
        Dim objResult As EventLogInstaller

        For Each objInstaller In installers

            ' Try to cast
            objResult = Nothing
            Try
                objResult = TryCast(objInstaller, System.Diagnostics.EventLogInstaller)
            Catch ex As Exception
            End Try

            ' Cast OK?
            If (objResult Is Nothing) = False Then
                Return objResult
            Else

                ' Recurse
                objResult = FindInstaller(objInstaller.Installers)
                If Not objResult Is Nothing Then
                    Return objResult
                End If

            End If
        Next

        ' Not found
        Return Nothing
    End Function

End Class


Friend Class ResCode

    ''' <summary>
    ''' Get current sql statement
    ''' </summary>
    ''' <param name="sIdentifier">Identifer in resource file to return</param>
    ''' <param name="sValues">Custom fill in values</param>
    ''' <returns>The SQL statement, or an empty string</returns>
    ''' <remarks>
    ''' Used to convert a none parameter sql statement stored in the
    ''' resource file to a SQL command for current culture, replace numbered parameter
    ''' markers with values passed
    ''' </remarks>
    Friend Shared Function GetSQLStatement(ByVal sIdentifier As String, ByVal ParamArray sValues() As String) As String
        ' An empty identifier, an unresolved assembly name, or a missing resource set all
        ' return "".
        If String.IsNullOrEmpty(sIdentifier) Then
            Return ""
        End If
        Dim asmExecuting As String = ""
        Try
            ' The full name looks like "Name, Version=..., Culture=..., PublicKeyToken=...".
            ' The text before the first comma is the simple name used as the resource base
            ' name prefix. If there is no comma, Substring throws, the name stays empty, and
            ' "" is returned.
            asmExecuting = System.Reflection.Assembly.GetExecutingAssembly.GetName.ToString
            asmExecuting = asmExecuting.Substring(0, asmExecuting.IndexOf(","))
        Catch ex As Exception
        End Try
        If String.IsNullOrEmpty(asmExecuting) Then
            Return ""
        End If
        Dim rm As System.Resources.ResourceManager
        Try
            rm = New System.Resources.ResourceManager(asmExecuting & ".SQL", System.Reflection.Assembly.GetExecutingAssembly)
        Catch ex As Exception
            Return ""
        End Try
        Dim sReturn As String
        Try
            sReturn = rm.GetString(sIdentifier)
        Catch ex As Exception
            Return ""
        End Try
        If sReturn Is Nothing Then Return ""
        ' We are getting a sql command statement, replace %01 input parameter markers with values passed where available
        Dim nLoop As Integer
        Dim nLen As Integer
        nLen = sValues.Length
        ' Markers are replaced from the highest index down. With three values the passes
        ' replace %03, %02, then %01, and a value inserted earlier can still be rewritten by a
        ' later, lower-numbered pass.
        For nLoop = nLen To 1 Step -1
            Dim sParam As String
            Dim sValue As String
            sValue = sValues(nLoop - 1)
            If String.IsNullOrEmpty(sValue) Then
                sValue = ""
            End If
            ' Almost all inetrnal parameter markers should be numeric but do this for future use
            sValue = sValue.Replace("'", "''")
            ' This pads the index to two digits, so 7 becomes "%07" and 12 becomes "%12".
            ' Right keeps only the last two characters, so index 100 would yield "%00".
            sParam = Right("00" & nLoop.ToString, 2)
            sReturn = sReturn.Replace("%" & sParam, sValue)
        Next
        Return sReturn
    End Function

    ''' <summary>
    ''' Get current error
    ''' </summary>
    ''' <param name="sIdentifier">Identifer in resource file to return</param>
    ''' <param name="sValues">Custom fill in values</param>
    ''' <returns>The error text, or an empty string</returns>
    ''' <remarks>
    ''' Used to convert a parameter error message stored in the
    ''' resource file to a errot text for current culture, replace numbered parameter
    ''' markers with values passed
    ''' </remarks>
    Friend Shared Function GetError(ByVal sIdentifier As String, ByVal ParamArray sValues() As String) As String
        If String.IsNullOrEmpty(sIdentifier) Then
            Return ""
        End If
        Dim asmExecuting As String = ""
        Try
            asmExecuting = System.Reflection.Assembly.GetExecutingAssembly.GetName.ToString
            asmExecuting = asmExecuting.Substring(0, asmExecuting.IndexOf(","))
        Catch ex As Exception
        End Try
        If String.IsNullOrEmpty(asmExecuting) Then
            Return ""
        End If
        Dim rm As System.Resources.ResourceManager
        Try
            rm = New System.Resources.ResourceManager(asmExecuting & ".Errors", System.Reflection.Assembly.GetExecutingAssembly)
        Catch ex As Exception
            Return ""
        End Try
        Dim sReturn As String
        Try
            sReturn = rm.GetString(sIdentifier)
        Catch ex As Exception
            Return ""
        End Try
        If sReturn Is Nothing Then Return ""
        ' We are getting an error text, replace %01 input parameter markers with values passed where available
        Dim nLoop As Integer
        Dim nLen As Integer
        nLen = sValues.Length
        ' Markers are replaced in descending order, the same as in GetSQLStatement.
        For nLoop = nLen To 1 Step -1
            Dim sParam As String
            Dim sValue As String
            sValue = sValues(nLoop - 1)
            If String.IsNullOrEmpty(sValue) Then
                sValue = ""
            End If
            ' Almost all inetrnal parameter markers should be numeric but do this for future use
            sValue = sValue.Replace("'", "''")
            sParam = Right("00" & nLoop.ToString, 2)
            sReturn = sReturn.Replace("%" & sParam, sValue)
        Next
        Return sReturn
    End Function

    ''' <summary>
    ''' Get current resource string
    ''' </summary>
    ''' <param name="sIdentifier">Identifer in resource file to return</param>
    ''' <param name="sValues">Custom fill in values</param>
    ''' <returns>The resource string, or an empty string</returns>
    ''' <remarks>
    ''' Used to convert a parameter string stored in the
    ''' resource file to a text for current culture, replace numbered parameter
    ''' markers with values passed
    ''' </remarks>
    Public Shared Function GetResourceString(ByVal sIdentifier As String, ByVal ParamArray sValues() As String) As String
        If String.IsNullOrEmpty(sIdentifier) Then
            Return ""
        End If
        Dim asmExecuting As String = ""
        Try
            asmExecuting = System.Reflection.Assembly.GetExecutingAssembly.GetName.ToString
            asmExecuting = asmExecuting.Substring(0, asmExecuting.IndexOf(","))
        Catch ex As Exception
        End Try
        If String.IsNullOrEmpty(asmExecuting) Then
            Return ""
        End If
        Dim rm As System.Resources.ResourceManager
        Try
            ' The base name is the assembly name plus the current culture name, for example
            ' "Name.en-IE". The en-IE resources are used when this lookup fails.
            rm = New System.Resources.ResourceManager(asmExecuting & "." & System.Globalization.CultureInfo.CurrentCulture.Name, System.Reflection.Assembly.GetExecutingAssembly)
        Catch ex As Exception
            Try
                rm = New System.Resources.ResourceManager(asmExecuting & ".en-IE", System.Reflection.Assembly.GetExecutingAssembly) ' Default culture
            Catch ex2 As Exception
                Return ""
            End Try
        End Try
        Dim sReturn As String
        Try
            ' Resource lookup failures usually surface from GetString rather than from the
            ' ResourceManager constructor, so the en-IE fallback is repeated here, also for an
            ' identifier that the culture's resources lack.
            sReturn = rm.GetString(sIdentifier)
            If sReturn Is Nothing Then Throw New System.Resources.MissingManifestResourceException(sIdentifier)
        Catch ex As Exception
            Try
                rm = New System.Resources.ResourceManager(asmExecuting & ".en-IE", System.Reflection.Assembly.GetExecutingAssembly) ' Default culture
                Try
                    sReturn = rm.GetString(sIdentifier)
                Catch
                    Return "" ' Give up
                End Try
            Catch
                Return "" ' Give up
            End Try
        End Try
        If sReturn Is Nothing Then Return ""
        ' Replace %01 input parameter markers with values passed where available
        Dim nLoop As Integer
        Dim nLen As Integer
        nLen = sValues.Length
        For nLoop = nLen To 1 Step -1
            Dim sParam As String
            Dim sValue As String
            sValue = sValues(nLoop - 1)
            If String.IsNullOrEmpty(sValue) Then
                sValue = ""
            End If
            ' Unlike GetSQLStatement and GetError, quotes are not doubled here, so values are
            ' inserted exactly as passed.
            sParam = Right("00" & nLoop.ToString, 2)
            sReturn = sReturn.Replace("%" & sParam, sValue)
        Next
        Return sReturn
    End Function

End Class
