' Runs one pass of a document reindexing job and then exits. Main reads a starting track reference
' and a row limit from the current user's registry, then refreshes stored text and file dates for
' tracked files through ProcessDiaryAttachments. Next it looks up the index folder, optionally
' wipes it for a rebuild, and walks an XML list of documents, queuing deletions into msDeleteList
' and additions into the shared m_oDS before applying both through a cServer. Last it computes
' hash keys of message subject and body text for unhashed messages. Each database call opens a
' KHData through GetConnection and runs a named statement through FillDataSetStayConnected, and
' logging goes through WriteEventLogEntry.
Imports EvlavelData
Imports System.Xml
Imports KHDTSearch

Module MainModule

	''' <summary>
	''' Created in Main only after the document list loads and no other GarneRio process is found;
	''' CheckIndex, DeleteList and StoreDS are called on it, then it is released at the end of the
	''' index phase.
	''' </summary>
	Private moEngine As cServer
	''' <summary>
	''' Index folder read from the database. "HomeDir" is appended to it by plain concatenation, so
	''' the stored path must end with a separator for the rebuild step to target a subfolder; an
	''' empty value means no index phase runs.
	''' </summary>
	Private msEvlavelIndex As String
	''' <summary>
	''' Shared collection of documents to add. IndexDocument creates it on first use, and Main
	''' stores it through StoreDS, then calls TerminateClass and clears it; it stays Nothing when
	''' the list holds no additions.
	''' </summary>
	Private m_oDS As clsDS = Nothing
	''' <summary>
	''' Set by DeleteIndexedDocument and IndexDocument on any read or flag failure. ProcessDocuments
	''' checks it before each item and stops the loop, and nothing resets it during a run.
	''' </summary>
	Private mbGeneralFailure As Boolean = False
	''' <summary>
	''' Paths of documents to remove from the index, joined with vbNewLine; Main writes it to a temp
	''' file for DeleteList only when it is non-empty.
	''' </summary>
	Private msDeleteList As String = ""
	''' <summary>
	''' Row limit handed to GetNextTracksForReindex and converted with CInt after that loop to
	''' decide which reference to store; the registry value, when present, replaces this default.
	''' </summary>
	Private msFulltextRead As String = "5000"
#If DEBUG Then
	Public Const mbDebugVersion As Boolean = True
#Else
	Public Const mbDebugVersion As Boolean = False
#End If
	''' <summary>
	''' Holds a path relative to the temp folder, set once in Main and passed as TempGuid to each
	''' MsgReader.
	''' </summary>
	Private msTempGuid As String	'This process's temp GUID

	''' <summary>
	''' Order matters: the diary attachment pass runs first and the hash pass runs last, even when
	''' no index folder is configured or the index check fails. Each early Return in the index phase
	''' skips the hash pass as well.
	''' </summary>
	Public Sub Main()

		' The whole KHReindexer temp folder is cleared at the start of a run when no other
		' reindexer is running, so files left by an earlier run, including its timestamped working
		' folder, are removed.
		If Process.GetProcessesByName("GarneRio").Length <= 1 Then ClearTempSubfolder("KHReindexer")

		' Recreates the folder tree after the clean-up above; GetTempPath ends with a separator,
		' so plain concatenation gives a subfolder of the temp folder.
		Dim sTempPath As String = IO.Path.GetTempPath()
		sTempPath &= "KHReindexer"
		If IO.Directory.Exists(sTempPath) = False Then
			IO.Directory.CreateDirectory(sTempPath)
		End If

		sTempPath &= "\TEMP"
		If IO.Directory.Exists(sTempPath) = False Then
			IO.Directory.CreateDirectory(sTempPath)
		End If

		' The timestamp has second resolution, so two runs started within the same second share
		' one working folder; CreateDirectory on an existing folder does not fail.
		msTempGuid = "KHReindexer\TEMP\" & DateTime.Now.ToString("yyyyMMddHHmmss")

		'-		Get our working directory
		Dim sMsgDir As String = IO.Path.GetTempPath() & msTempGuid

		IO.Directory.CreateDirectory(sMsgDir)

		'-		Seeing as we want to run this application ALL THE TIME just now
		'-		we will simply initiate and end automatically
		'-		when there is nothing to do, quit this application

		Dim asArgs() As String = Environment.GetCommandLineArgs()

		' GetCommandLineArgs includes the executable path as its first element. The match ignores
		' case, so /INSTALL also works, and the working folder has already been created when the
		' install path returns.
		For Each sArg As String In asArgs
			If sArg.ToLower = "/install" Then
				InstallThis()
				Return
			End If
		Next

		' Receives the first RebuildRequested result; the rebuild branch below queries the
		' database again rather than reading this value.
		Dim bIsCurrentlyIndexing As Boolean = False


		' Both handlers log the exception and end the process; SetUnhandledExceptionMode routes
		' Windows Forms thread exceptions to the ThreadException handler.
		AddHandler Application.ThreadException, AddressOf Application_ThreadException
		AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf CurrentDomain_UnhandledException
		Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)

		'		Get the track reference of the last track processed
		'		question is, could this be different for all index
		'		Ans: No, it's not, if there is something else in net reindex
		'		Currently set to after the SQL date, as all tracks after this can be processed

		Dim sTrackref As String = ""
		Dim oReg As Microsoft.Win32.RegistryKey = Nothing
		Dim oThisKey As Microsoft.Win32.RegistryKey = Nothing
		Try
			' Each open or create step below is wrapped so that missing rights leave the key
			' reference Nothing rather than throwing. A Nothing at any level stops the chain, and
			' no track reference is read.
			oReg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
		Catch
			'-		Permissions may not be right
		End Try
		If Not oReg Is Nothing Then
			'		Open or create the Evlavel key
			Try
				oThisKey = oReg.OpenSubKey("Evlavel Computing Ltd", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
				If oThisKey Is Nothing Then
					Try
						oThisKey = oReg.CreateSubKey("Evlavel Computing Ltd", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
					Catch
						'		Maybe exists, maybe not, but we can't write to it
					End Try
				End If
			Catch
				'-		Permissions
			End Try
			' Moves down one level; if the subkey could not be opened or created this becomes
			' Nothing and the Reindexer step is skipped.
			oReg = oThisKey

			'		Open or create the Reindexer key
			If Not oReg Is Nothing Then
				Try
					oThisKey = oReg.OpenSubKey("Reindexer", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
					If oThisKey Is Nothing Then
						Try
							oThisKey = oReg.CreateSubKey("Reindexer", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
						Catch
							'		Maybe exists, maybe not, but we can't write to it
						End Try
					End If
				Catch
					'-		Permissions
				End Try
				oReg = oThisKey
			End If

		End If

		' sTrackref only gets a value inside this block. An empty sTrackref below therefore means
		' the registry key was unavailable, and ProcessDiaryAttachments is only ever called with a
		' non-null key.
		If Not oReg Is Nothing Then
			' "-" marks a missing value; a first run stores and uses "0".
			sTrackref = oReg.GetValue("CurrentTrackReference", "-")
			If sTrackref = "-" Then
				oReg.SetValue("CurrentTrackReference", "0", Microsoft.Win32.RegistryValueKind.String)
				sTrackref = "0"
			End If

			'		Subsequent Fulltext search updates
			msFulltextRead = oReg.GetValue("FulltextRead", "5000")
			' Writes the value back so it exists in the key even on a first run; a value edited
			' there becomes the row limit on the next run.
			oReg.SetValue("FulltextRead", msFulltextRead, Microsoft.Win32.RegistryValueKind.String)
		End If
		If sTrackref = "" Then
			WriteEventLogEntry("GarneRio: Cannot establish starting Track Reference", EventLogEntryType.[Error])
		Else
			'-------------------------------------------------
			'		Process Diary Attachment Fulltext extend
			'-------------------------------------------------
			WriteEventLogEntry("GarneRio: Checking Diary Attachments, starting at Track Reference " & sTrackref, EventLogEntryType.Information)
			' ProcessDiaryAttachments writes the next CurrentTrackReference back to oReg after its
			' loop; its early returns leave the stored value unchanged.
			ProcessDiaryAttachments(oReg, sTrackref)
		End If

		'-------------------------------------------------
		'		Process Main Indexing Log
		'-------------------------------------------------

		'-		Get the registry settings again for everything
		Try
			' An exception here overwrites the fixed error file on drive C and ends the run, so
			' the hash pass is skipped too.
			msEvlavelIndex = EvlavelIndex()
		Catch expEvlavelIndex As Exception
			IO.File.WriteAllText("C:\Error.txt", "Error retrieving Evlavel Index" & vbNewLine & vbNewLine & expEvlavelIndex.ToString() & vbNewLine & expEvlavelIndex.Message)
			Return
		End Try

		If String.IsNullOrEmpty(msEvlavelIndex) = True Then
			Try
				WriteEventLogEntry("GarneRio: No Evlavel Index Defined!", EventLogEntryType.[Error])
			Catch expEventLogWrite As Exception
				IO.File.WriteAllText("C:\Error.txt", "GarneRio: No Evlavel Index Defined!" & vbNewLine & vbNewLine & expEventLogWrite.ToString() & vbNewLine & expEventLogWrite.Message)
			End Try
			' Normalises Nothing to an empty string so the single test below decides whether the
			' index phase runs.
			msEvlavelIndex = ""
		End If
		If msEvlavelIndex <> "" Then

			'-------------------------------------------------
			'		Check to see if we are being asked to reindex everything
			'-------------------------------------------------
			Try
				bIsCurrentlyIndexing = RebuildRequested()
			Catch expRebuild As Exception
				IO.File.WriteAllText("C:\Error.txt", "Error retrieving ""Rebuild Requested""" & vbNewLine & vbNewLine & expRebuild.ToString() & vbNewLine & expRebuild.Message)
				Return
			End Try

			' This queries the database again. A true result deletes the HomeDir subtree and every
			' file directly in the index folder, leaving any other subfolders in place, then
			' recreates an empty HomeDir.
			If RebuildRequested() = True Then
				WriteEventLogEntry("GarneRio: Rebuild Requested", EventLogEntryType.Information)
				'-------------------------------------------------
				'		Delete all files in the evlavel index to redo the entire thing
				'-------------------------------------------------

				Try
					'		Remove Directory Tree
					If IO.Directory.Exists(msEvlavelIndex & "HomeDir") Then
						' Example: an index path of D:\Idx\ gives D:\Idx\HomeDir; without the
						' trailing separator the name would become D:\IdxHomeDir.
						IO.Directory.Delete(msEvlavelIndex & "HomeDir", True)
					End If

					'		Delete Individual files
					For Each sPath As String In IO.Directory.GetFiles(msEvlavelIndex)
						IO.File.Delete(sPath)
					Next

					'		Recreate the HomeDir
					IO.Directory.CreateDirectory(msEvlavelIndex & "HomeDir")

				Catch expDeleteExisting As Exception
					' Any failure while clearing ends the run here, before documents are fetched,
					' and the hash pass is skipped.
					WriteEventLogEntry("GarneRio: Unable to clear HomeDir." & vbNewLine & vbNewLine & expDeleteExisting.ToString() & vbNewLine & expDeleteExisting.Message, EventLogEntryType.[Error])
					Return
				End Try
			End If

			'-------------------------------------------------
			'		Get all documents to index
			'-------------------------------------------------

			Dim oDocuments As XmlDocument = Nothing
			Try
				' ProcessDocuments only finds items under dtSearchResults/Item in this document. A
				' Nothing result skips engine creation and indexing, but the hash pass still runs.
				oDocuments = DocumentListItem.GetDocumentsToProcess()
			Catch expReadDocs As Exception
				WriteEventLogEntry("GarneRio: Error getting documents to process:" & vbNewLine & vbNewLine & expReadDocs.ToString() & vbNewLine & expReadDocs.Message, EventLogEntryType.[Error])
				Return
			End Try
			If Not oDocuments Is Nothing Then

				'		Check whether there isn't another reindexer already
				'		processing documents
				Try
					' Processes are compared by Id so this run does not count itself. Any other
					' GarneRio process aborts the run before the engine is created, which also
					' skips the hash pass.
					Dim oCurrentProc As Process = Process.GetCurrentProcess()
					For Each oProc As Process In Process.GetProcessesByName("GarneRio")
						If oProc.Id <> oCurrentProc.Id Then
							WriteEventLogEntry("Aborting Reindexer: another reindexer is already running", EventLogEntryType.[Error])
							Return
						End If
					Next
				Catch expProcess As Exception
					WriteEventLogEntry("GarneRio: Unable to check whether Reindexer is already running:" & vbNewLine & vbNewLine & expProcess.ToString() & vbNewLine & expProcess.Message, EventLogEntryType.[Error])
					Return
				End Try

				'-------------------------------------------------
				'		Create Indexer
				'-------------------------------------------------

				Try
					' The engine is built for the index folder path and is released only by
					' setting moEngine to Nothing at the end of this block.
					moEngine = New cServer(msEvlavelIndex)
				Catch expEngine As Exception
					WriteEventLogEntry("GarneRio: Cannot Create DTSearch Engine Server: " & vbNewLine & vbNewLine & expEngine.ToString() & vbNewLine & expEngine.Message, EventLogEntryType.[Error])
					Return
				End Try

				'-------------------------------------------------
				'		Check the Index (repair if necessary)
				'-------------------------------------------------
				Dim bValid As Boolean = False

				Try
					' An exception here is logged and leaves bValid False, so no documents are
					' processed but the run continues to the hash pass.
					bValid = moEngine.CheckIndex(msEvlavelIndex)
				Catch expValid As Exception
					WriteEventLogEntry("GarneRio: Index Check error. Index: " & msEvlavelIndex & vbNewLine & vbNewLine & expValid.ToString() & vbNewLine & expValid.Message, EventLogEntryType.[Error])
				End Try

				' Only a valid index gets processing. ProcessDocuments fills msDeleteList and
				' m_oDS, the deletions are applied first, and the collected additions are stored
				' after them.
				If bValid Then
					WriteEventLogEntry("GarneRio: Index Ok " & msEvlavelIndex, EventLogEntryType.Information)

					'-------------------------------------------------
					'		Test for Errors
					' 		Process Each Document
					'-------------------------------------------------

					ProcessDocuments(oDocuments)

					'-------------------------------------------------
					'		Delete all files going that should have been deleted
					'-------------------------------------------------

					If msDeleteList <> "" Then
						WriteEventLogEntry("GarneRio: removing deleted documents ", EventLogEntryType.Information)
						' DeleteList reads its paths from a file, one per line as built by
						' DeleteIndexedDocument.
						Dim sTempFile As String = IO.Path.GetTempFileName()
						IO.File.WriteAllText(sTempFile, msDeleteList)

						' The Boolean result only decides which message is logged; the temp file
						' is removed either way.
						If moEngine.DeleteList(msEvlavelIndex, sTempFile) Then
							WriteEventLogEntry("GarneRio: Deletion succeeded: " & vbNewLine & msDeleteList, EventLogEntryType.Information)
						Else
							WriteEventLogEntry("GarneRio: Deletion failed: " & vbNewLine & msDeleteList, EventLogEntryType.[Error])
						End If
						IO.File.Delete(sTempFile)
					End If

					'-------------------------------------------------
					'		Index our data set
					'-------------------------------------------------
					If Not m_oDS Is Nothing Then
						' ElmCount reflects the elements added by IndexDocument; an empty
						' collection skips StoreDS and goes straight to tidy-up.
						If m_oDS.ElmCount() > 0 Then
							Try
								' The rows in this set were already flagged as indexed by
								' FlagRowIndexed before they were added, so a False or an
								' exception here is only logged.
								If moEngine.StoreDS(msEvlavelIndex, m_oDS) = False Then
									WriteEventLogEntry("GarneRio: Indexing failed: " & vbNewLine & m_oDS.ElmCount().ToString() & " documents not indexed", EventLogEntryType.[Error])
									'		Don't return False, or the files won't be deleted next time
								Else
									WriteEventLogEntry("GarneRio: Indexing succeeded: " & vbNewLine & m_oDS.ElmCount().ToString() & " documents indexed", EventLogEntryType.Information)
								End If
							Catch expIndexing As Exception
								WriteEventLogEntry("GarneRio: Indexing failed: " & vbNewLine & vbNewLine & expIndexing.ToString() & vbNewLine & expIndexing.Message, EventLogEntryType.[Error])
							End Try
						End If
					End If

					'-------------------------------------------------
					'		Tidy Up
					'-------------------------------------------------

					Try
						' TerminateClass runs even if storing failed. m_oDS is then cleared, so a
						' later IndexDocument call would start a new collection.
						If Not m_oDS Is Nothing Then m_oDS.TerminateClass()
					Catch expTerm As Exception
						WriteEventLogEntry("GarneRio: Error finalising indexer: " & vbNewLine & vbNewLine & expTerm.ToString() & vbNewLine & expTerm.Message, EventLogEntryType.[Error])
					End Try
					m_oDS = Nothing

				End If
				Try
					moEngine = Nothing
				Catch expEngineEnd As Exception
					WriteEventLogEntry("GarneRio: Error removing Engine: " & vbNewLine & vbNewLine & expEngineEnd.ToString() & vbNewLine & expEngineEnd.Message, EventLogEntryType.[Error])
				End Try
			End If

			'-------------------------------------------------
			'		Free Up Memory
			'-------------------------------------------------
			Try
				' Runs whenever an index folder is configured, including after a failed index
				' check.
				GC.Collect()
			Catch expGCEnd As Exception
				WriteEventLogEntry("GarneRio: Error during Garbage Collection: " & vbNewLine & vbNewLine & expGCEnd.ToString() & vbNewLine & expGCEnd.Message, EventLogEntryType.[Error])
			End Try
		End If

		'-------------------------------------------------
		'		Suitably End the Application
		'-------------------------------------------------

		WriteEventLogEntry("GarneRio: Updating Message Hashes - start", EventLogEntryType.Information)
		' Drops this thread to the lowest priority for the hash pass, which opens and reads every
		' unhashed message file.
		Threading.Thread.CurrentThread.Priority = Threading.ThreadPriority.Lowest

		' ProcessMessageHashes returns True only when it cannot connect or cannot read the list of
		' unhashed messages. Per-message failures are logged inside it and do not change the
		' result.
		If ProcessMessageHashes() = True Then
			WriteEventLogEntry("GarneRio: Updating Message Hashes failed, see previous messages", EventLogEntryType.[Error])
		End If
		WriteEventLogEntry("GarneRio: Updating Message Hashes - end", EventLogEntryType.Information)

	End Sub
	''' <summary>
	''' Returns the INDEXPATH column of the first row of the GetEvlavelIndex result. It returns an
	''' empty string when the connection, query, table or row is missing, or when the value is
	''' DBNull, and it disposes the connection on every path before returning.
	''' </summary>
	Private Function EvlavelIndex() As String
		Dim oKHD As KHData
		Dim oData As DataTable

		oKHD = GetConnection()

		If oKHD Is Nothing Then
			Return ""
		End If

		'-------------------------------------------------
		'		Loaddocs
		'-------------------------------------------------

		oData = Nothing

		Dim sCommand As String = ""
		Try
			' A Nothing result from FillDataSetStayConnected, or a data set without tables, makes
			' .Tables(0) throw, so query failures arrive in this Catch; sCommand then holds the
			' text FillDataSetStayConnected built for the log.
			oData = FillDataSetStayConnected(oKHD, "GetEvlavelIndex", sCommand).Tables(0)
		Catch ex As Exception
			Try
				oKHD.Dispose()
			Catch
			End Try
			oKHD = Nothing

			WriteEventLogEntry("GarneRio: Error Reading EvlavelIndex" & vbNewLine & vbNewLine & sCommand & vbNewLine & vbNewLine & ex.ToString() & vbNewLine & ex.Message, EventLogEntryType.[Error])
			Return ""
		End Try

		If oData Is Nothing Then
			Try
				oKHD.Dispose()
			Catch
			End Try
			oKHD = Nothing

			WriteEventLogEntry("GarneRio: No Data Set Returned for EvlavelIndex", EventLogEntryType.[Error])
			Return ""
		End If

		If oData.Rows.Count = 0 Then
			Try
				oData.Dispose()
			Catch
			End Try
			oData = Nothing

			Try
				oKHD.Dispose()
			Catch
			End Try
			oKHD = Nothing

			WriteEventLogEntry("GarneRio: No Data Returned for EvlavelIndex", EventLogEntryType.Information)
			Return ""
		End If

		Dim strOut As String = ""
		' Only the first row is read; any further rows are ignored.
		If IsDBNull(oData.Rows(0)("INDEXPATH")) = False Then
			strOut = oData.Rows(0)("INDEXPATH").ToString()
		End If

		Try
			oData.Dispose()
		Catch
		End Try
		oData = Nothing

		Try
			oKHD.Dispose()
		Catch
		End Try
		oKHD = Nothing

		Return strOut

	End Function

	''' <summary>
	''' Reads the RebuildRequested column of the first row; a non-zero value gives True. DBNull,
	''' zero, no row or any failure gives False, so an error never triggers a rebuild.
	''' </summary>
	Private Function RebuildRequested() As Boolean
		Dim oKHD As KHData
		Dim oData As DataTable

		oKHD = GetConnection()

		If oKHD Is Nothing Then
			Return False
		End If

		'-------------------------------------------------
		'		Loaddocs
		'-------------------------------------------------

		oData = Nothing

		Dim sCommand As String
		Dim bOut As Boolean
		sCommand = ""
		Try
			oData = FillDataSetStayConnected(oKHD, "RebuildRequested", sCommand).Tables(0)
		Catch ex As Exception
			Try
				oKHD.Dispose()
			Catch
			End Try
			oKHD = Nothing

			WriteEventLogEntry("GarneRio: Error Reading RebuildRequested" & vbNewLine & vbNewLine & sCommand & vbNewLine & vbNewLine & ex.ToString() & vbNewLine & ex.Message, EventLogEntryType.[Error])
			Return False
		End Try

		If oData Is Nothing Then
			Try
				oKHD.Dispose()
			Catch
			End Try
			oKHD = Nothing

			WriteEventLogEntry("GarneRio: No Data Set Returned for RebuildRequested", EventLogEntryType.[Error])
			Return False
		End If

		If oData.Rows.Count = 0 Then
			Try
				oData.Dispose()
			Catch
			End Try
			oData = Nothing

			Try
				oKHD.Dispose()
			Catch
			End Try
			oKHD = Nothing

			WriteEventLogEntry("GarneRio: No Data Returned for RebuildRequested", EventLogEntryType.Information)
			Return False
		End If

		bOut = False
		If IsDBNull(oData.Rows(0)("RebuildRequested")) = False Then
			' The column value is compared with 0 through late binding, so any non-zero number,
			' such as 1 or -1, gives True.
			If oData.Rows(0)("RebuildRequested") <> 0 Then
				bOut = True
			End If
		End If

		Try
			oData.Dispose()
		Catch
		End Try
		oData = Nothing

		Try
			oKHD.Dispose()
		Catch
		End Try
		oKHD = Nothing

		Return bOut

	End Function


	''' <summary>
	''' Runs the statement that GetSQLStatement returns for sSQLID on the caller's open connection,
	''' passing each extra string as an unnamed OleDb parameter, and leaves the connection open for
	''' the caller to dispose. sCommand is returned ByRef for error logs: SaveDATHash with values 12
	''' and ab gives "SQL ID: SaveDATHash 12, ab". A non-zero KHErrorCode is logged but the data set
	''' is still returned; an exception is logged and yields Nothing.
	''' </summary>
	Function FillDataSetStayConnected(ByVal oKHD As KHData, ByVal sSQLID As String, ByRef sCommand As String, ByVal ParamArray sValues() As String) As DataSet

		sCommand = ""
		Try
			sCommand = "SQL ID: " & sSQLID
			Dim oParams() As System.Data.OleDb.OleDbParameter = Nothing

			Dim nParamCount As Int32 = sValues.Length
			If nParamCount > 0 Then
				ReDim oParams(nParamCount - 1)
				Dim i As Int32
				For i = 0 To nParamCount - 1
					oParams(i) = New System.Data.OleDb.OleDbParameter
					' The names are left empty, so OleDb binds the values by position and the
					' order of sValues must match the statement's placeholders.
					oParams(i).ParameterName = ""
					oParams(i).Value = sValues(i)
					If i > 0 Then sCommand &= ","
					sCommand &= " "
					sCommand &= sValues(i)
				Next
			End If

			Dim oData As DataSet

			If nParamCount = 0 Then
				oData = oKHD.FillDataSet(GetSQLStatement(sSQLID), True)
			Else
				oData = oKHD.FillDataSet(GetSQLStatement(sSQLID), oParams, True)
			End If

			' The error code is only logged here; callers still receive whatever data set came
			' back.
			If oKHD.KHErrorCode() <> 0 Then
				WriteEventLogEntry("Error in FillDataSetStayConnected" & vbNewLine & vbNewLine & sCommand & vbNewLine & vbNewLine & oKHD.KHErrorCode.ToString() & vbNewLine & oKHD.KHError(), EventLogEntryType.[Error])
			End If

			Return oData

		Catch ex As Exception
			WriteEventLogEntry("Error in FillDataSetStayConnected" & vbNewLine & vbNewLine & sCommand & vbNewLine & vbNewLine & ex.ToString() & vbNewLine & ex.Message, EventLogEntryType.[Error])
			Return Nothing
		Finally
		End Try

	End Function

	''' <summary>
	''' Returns an open KHData, or Nothing when construction throws or the new object reports a
	''' non-zero KHErrorCode, in which case it is disposed first. Every caller checks for Nothing
	''' and disposes a returned connection itself.
	''' </summary>
	Function GetConnection() As KHData
		Dim oOut As KHData
		Try
			oOut = New KHData
		Catch ex As Exception
			WriteEventLogEntry("GarneRio: Error creating Evlavel connection." & vbNewLine & vbNewLine & ex.ToString() & vbNewLine & ex.Message, EventLogEntryType.[Error])
			Return Nothing
		End Try

		If oOut.KHErrorCode() <> 0 Then
			WriteEventLogEntry("GarneRio: Error Connecting to Evlavel." & vbNewLine & vbNewLine & oOut.KHErrorCode().ToString() & " - " & oOut.KHError(), EventLogEntryType.[Error])
			oOut.Dispose() 'don't think the connection will have been made in this case
			oOut = Nothing
			Return Nothing
		End If

		Return oOut

	End Function

	''' <summary>
	''' Ensures the ClientDocumentMonitor source is registered to ClientDocumentMonitorLog before
	''' writing; a source registered to any other log is deleted and recreated. Entries longer than
	''' 30000 characters are split, so 65000 characters become entries of 30000, 30000 and 5000, and
	''' a null or empty entry writes nothing. Exceptions from registration or writing are not caught
	''' here.
	''' </summary>
	Sub WriteEventLogEntry(ByVal sEntry As String, ByVal nType As EventLogEntryType)

		If EventLog.SourceExists("ClientDocumentMonitor") Then
			Dim sLogName As String = ""
			Try
				' If the log name cannot be read, sLogName stays empty and the source is deleted
				' and registered again.
				sLogName = EventLog.LogNameFromSourceName("ClientDocumentMonitor", Environment.MachineName)
			Catch
			End Try
			If sLogName <> "ClientDocumentMonitorLog" Then
				EventLog.DeleteEventSource("ClientDocumentMonitor")
			End If
		End If

		Dim oSCD As EventSourceCreationData = New EventSourceCreationData("ClientDocumentMonitor", "ClientDocumentMonitorLog")
		If EventLog.SourceExists("ClientDocumentMonitor") = False Then
			EventLog.CreateEventSource(oSCD)
		End If

		Dim oEventLog As New EventLog("ClientDocumentMonitorLog", Environment.MachineName, "ClientDocumentMonitor")
		If Not (String.IsNullOrEmpty(sEntry)) Then
			While (sEntry.Length > 30000)
				'Write the first 30000 characters of information to the event log.
				oEventLog.WriteEntry(sEntry.Substring(0, 30000), nType)
				'Trim the logged characters from the entry.
				sEntry = sEntry.Substring(30000)
			End While
			'Write the remaining string to the event log.
			oEventLog.WriteEntry(sEntry, nType)
		End If

		oEventLog.Dispose()
		oEventLog = Nothing

		' A full garbage collection follows every log call.
		GC.Collect()
	End Sub
	''' <summary>
	''' Runs the FlagTrackReferenceDeleted statement for the track reference on its own connection.
	''' It returns True only when the statement returns at least one row, and no column of that row
	''' is read. Any failure is logged and returns False.
	''' </summary>
	Function FlagTrackReferenceDeleted(ByVal nTR As Integer) As Boolean
		'-------------------------------------------------
		'		Mark Deleted
		'-------------------------------------------------

		Dim oKHD As KHData
		Dim oData As DataTable = Nothing
		Dim sCommand As String = ""

		oKHD = GetConnection()

		If oKHD Is Nothing Then
			Return False
		End If
		oData = Nothing

		Try
			oData = FillDataSetStayConnected(oKHD, "FlagTrackReferenceDeleted", sCommand, nTR.ToString()).Tables(0)
		Catch ex As Exception
			WriteEventLogEntry("GarneRio: Error Flagging Trackreference as deleted: Please check that procedure ky_NETSPFlagTrackReferenceDeleted exists." & nTR.ToString() & vbNewLine & vbNewLine & sCommand & vbNewLine & vbNewLine & ex.ToString() & vbNewLine & ex.Message, EventLogEntryType.[Error])
			oKHD.Dispose()
			oKHD = Nothing
			Return False
		End Try

		If oData Is Nothing Then
			WriteEventLogEntry("GarneRio: No Data Set Returned for Flagging Trackreference as deleted: " & nTR.ToString(), EventLogEntryType.[Error])
			oKHD.Dispose()
			oKHD = Nothing
			Return False
		End If

		If oData.Rows.Count = 0 Then
			Try
				oData.Dispose()
			Catch
			End Try
			oData = Nothing
			WriteEventLogEntry("GarneRio: No Data Returned for Flagging Trackreference as deleted: " & nTR.ToString(), EventLogEntryType.Information)
			oKHD.Dispose()
			oKHD = Nothing
			Return False
		End If

		Try
			oData.Dispose()
		Catch
		End Try
		oData = Nothing

		oKHD.Dispose()
		oKHD = Nothing

		Return True

	End Function
	''' <summary>
	''' Same pattern as FlagTrackReferenceDeleted, running SetReindexingRowDeleted for the id; True
	''' requires at least one returned row.
	''' </summary>
	Function FlagRowDeleted(ByVal nID As Integer) As Boolean
		'-------------------------------------------------
		'		Mark Deleted
		'-------------------------------------------------

		Dim oKHD As KHData
		Dim oData As DataTable = Nothing
		Dim sCommand As String = ""

		oKHD = GetConnection()

		If oKHD Is Nothing Then
			Return False
		End If
		oData = Nothing

		Try
			oData = FillDataSetStayConnected(oKHD, "SetReindexingRowDeleted", sCommand, nID.ToString()).Tables(0)
		Catch ex As Exception
			WriteEventLogEntry("GarneRio: Error Deleting ReindexStatus: " & nID.ToString() & vbNewLine & vbNewLine & sCommand & vbNewLine & vbNewLine & ex.ToString() & vbNewLine & ex.Message, EventLogEntryType.[Error])
			oKHD.Dispose()
			oKHD = Nothing
			Return False
		End Try

		If oData Is Nothing Then
			WriteEventLogEntry("GarneRio: No Data Set Returned for Deleting ReindexStatus: " & nID.ToString(), EventLogEntryType.[Error])
			oKHD.Dispose()
			oKHD = Nothing
			Return False
		End If

		If oData.Rows.Count = 0 Then
			Try
				oData.Dispose()
			Catch
			End Try
			oData = Nothing
			WriteEventLogEntry("GarneRio: No Data Returned for Deleting ReindexStatus: " & nID.ToString(), EventLogEntryType.Information)
			oKHD.Dispose()
			oKHD = Nothing
			Return False
		End If

		Try
			oData.Dispose()
		Catch
		End Try
		oData = Nothing

		oKHD.Dispose()
		oKHD = Nothing

		Return True
	End Function


	''' <summary>
	''' Runs SetReindexingRowIndexed for the id on a fresh connection. IndexDocument treats False as
	''' a general failure that stops the document loop, whereas a False from FlagRowDeleted is only
	''' logged.
	''' </summary>
	Function FlagRowIndexed(ByVal nID As Integer) As Boolean
		'-------------------------------------------------
		'		Mark Indexed
		'-------------------------------------------------

		Dim oKHD As KHData
		Dim oData As DataTable = Nothing
		Dim sCommand As String = ""

		oKHD = GetConnection()

		If oKHD Is Nothing Then
			Return False
		End If
		oData = Nothing

		Try
			oData = FillDataSetStayConnected(oKHD, "SetReindexingRowIndexed", sCommand, nID.ToString()).Tables(0)
		Catch ex As Exception
			WriteEventLogEntry("GarneRio: Error Indexing ReindexStatus: " & nID.ToString() & vbNewLine & vbNewLine & sCommand & vbNewLine & vbNewLine & ex.ToString() & vbNewLine & ex.Message, EventLogEntryType.[Error])
			oKHD.Dispose()
			oKHD = Nothing
			Return False
		End Try

		If oData Is Nothing Then
			WriteEventLogEntry("GarneRio: No Data Set Returned for Indexing ReindexStatus: " & nID.ToString(), EventLogEntryType.[Error])
			oKHD.Dispose()
			oKHD = Nothing
			Return False
		End If

		If oData.Rows.Count = 0 Then
			Try
				oData.Dispose()
			Catch
			End Try
			oData = Nothing
			WriteEventLogEntry("GarneRio: No Data Returned for Indexing ReindexStatus: " & nID.ToString(), EventLogEntryType.Information)
			oKHD.Dispose()
			oKHD = Nothing
			Return False
		End If

		Try
			oData.Dispose()
		Catch
		End Try
		oData = Nothing

		oKHD.Dispose()
		oKHD = Nothing

		Return True

	End Function


	''' <summary>
	''' Walks the dtSearchResults/Item elements in document order. An item goes to
	''' DeleteIndexedDocument when UserFields/ACTION is exactly DELETE, and to IndexDocument for any
	''' other ACTION text; items without UserFields or ACTION are skipped silently. Because
	''' mbGeneralFailure is tested at the top of each item, a failure ends the loop before the next
	''' item is handled.
	''' </summary>
	Sub ProcessDocuments(ByVal oDocs As XmlDocument)
		'-------------------------------------------------
		'		For each document
		'-------------------------------------------------
		Dim oUserFields As XmlElement = Nothing

		For Each oDoc As XmlElement In oDocs.SelectNodes("dtSearchResults/Item")

			'		Clear all temp files
			Dim sTempDir As String = IO.Path.GetTempPath()
			' Each pass removes tmp*.tmp files from the temp root, the naming GetTempFileName
			' uses, and skips files that cannot be deleted. This runs even on the pass that then
			' returns because of a general failure.
			Dim asFiles() As String = IO.Directory.GetFiles(sTempDir, "tmp*.tmp")
			For Each sTempFile As String In asFiles
				Try
					IO.File.Delete(sTempFile)
				Catch
				End Try
			Next

			If mbGeneralFailure = True Then
				Return
			End If

			oUserFields = Nothing
			Try
				oUserFields = oDoc.SelectSingleNode("UserFields")
			Catch
			End Try
			If oUserFields Is Nothing = False Then
				Dim oAction As XmlElement = Nothing
				oAction = oUserFields.SelectSingleNode("ACTION")

				If oAction Is Nothing = False Then
					' The match is case-sensitive, so an ACTION of "delete" is indexed rather than
					' deleted.
					If oAction.InnerText = "DELETE" Then
						DeleteIndexedDocument(oDoc)
					Else
						IndexDocument(oDoc)
					End If
				End If
			End If
		Next


	End Sub
	''' <summary>
	''' Flags the row named by UserFields/id as deleted in the database and appends
	''' UserFields/FilePath to msDeleteList, joined with vbNewLine: deleting a.doc then b.doc gives
	''' "a.doc" + vbNewLine + "b.doc". A False from FlagRowDeleted is only logged, and the path is
	''' still queued. A missing id or FilePath node throws, sets mbGeneralFailure and returns.
	''' </summary>
	Sub DeleteIndexedDocument(ByVal oDoc As XmlElement)
		'-------------------------------------------------
		'		For each document
		'-------------------------------------------------

		'-		Check the User Fields
		Dim oUserFields As XmlElement = Nothing
		Try
			oUserFields = oDoc.SelectSingleNode("UserFields")
		Catch expNoUserFields As Exception
			WriteEventLogEntry("GarneRio: IndexDocument: Cannot retrieve User Fields" & vbNewLine & vbNewLine & expNoUserFields.ToString() & vbNewLine & expNoUserFields.Message, EventLogEntryType.[Error])
			mbGeneralFailure = True
			Return
		End Try
		If oUserFields Is Nothing = False Then
			Dim oInnerElement As XmlElement
			Try
				oInnerElement = oUserFields.SelectSingleNode("id")
				' InnerText is converted to Integer implicitly, so a non-numeric id throws and is
				' handled as a general failure.
				If FlagRowDeleted(oInnerElement.InnerText) = False Then
					WriteEventLogEntry("GarneRio: IndexDocument: Cannot flag for delete, id=" & oInnerElement.InnerText, EventLogEntryType.[Error])
				End If
			Catch exErr As Exception
				WriteEventLogEntry("GarneRio: IndexDocument: Failed to read FILEPATH" & vbNewLine & vbNewLine & exErr.ToString() & vbNewLine & exErr.Message, EventLogEntryType.[Error])
				mbGeneralFailure = True
				Return
			End Try
			Try
				oInnerElement = oUserFields.SelectSingleNode("FilePath")
				If msDeleteList <> "" Then
					msDeleteList &= vbNewLine
				End If
				msDeleteList &= oInnerElement.InnerText
			Catch exErr As Exception
				WriteEventLogEntry("GarneRio: IndexDocument: Failed to read FILEPATH" & vbNewLine & vbNewLine & exErr.ToString() & vbNewLine & exErr.Message, EventLogEntryType.[Error])
				mbGeneralFailure = True
				Return
			End Try
		End If
	End Sub
	''' <summary>
	''' Builds one clsDSElement from the item's UserFields. FilePath becomes DocName, each listed
	''' field is added as a document field, and DocumentName, DocumentCreateDate and
	''' DocumentModifyDate also fill DocDisplayName, DocCreatedDate and DocModifiedDate. Every node
	''' is required: a missing one makes InnerText throw, which sets mbGeneralFailure and ends the
	''' document loop. The row is flagged as indexed before the element joins m_oDS, and an item
	''' without UserFields adds nothing.
	''' </summary>
	Sub IndexDocument(ByVal oDoc As XmlElement)

		'-------------------------------------------------
		'		Add Document
		'-------------------------------------------------

		Dim nId As Integer

		' The shared data source is created only when the first document to add arrives, so a run
		' with only deletions leaves m_oDS Nothing.
		If m_oDS Is Nothing Then
			Try
				m_oDS = New clsDS
			Catch expDSCreate As Exception
				WriteEventLogEntry("GarneRio: IndexDocument: Cannot create indexing Data Source" & vbNewLine & vbNewLine & expDSCreate.ToString() & vbNewLine & expDSCreate.Message, EventLogEntryType.[Error])
				mbGeneralFailure = True
				Return
			End Try
		End If

		Dim oElement As clsDSElement
		Try
			oElement = New clsDSElement
		Catch expDSCreate As Exception
			WriteEventLogEntry("GarneRio: IndexDocument: Cannot create indexing Element" & vbNewLine & vbNewLine & expDSCreate.ToString() & vbNewLine & expDSCreate.Message, EventLogEntryType.[Error])
			mbGeneralFailure = True
			Return
		End Try

		'-		Check the User Fields
		Dim oUserFields As XmlElement = Nothing
		Try
			oUserFields = oDoc.SelectSingleNode("UserFields")
		Catch expNoUserFields As Exception
			WriteEventLogEntry("GarneRio: IndexDocument: Cannot retrieve User Fields" & vbNewLine & vbNewLine & expNoUserFields.ToString() & vbNewLine & expNoUserFields.Message, EventLogEntryType.[Error])
			mbGeneralFailure = True
			Return
		End Try
		If oUserFields Is Nothing = False Then

			'-		Get the document name
			Dim oInnerElement As XmlElement
			Dim sFullName As String = ""

			Try
				oInnerElement = oUserFields.SelectSingleNode("FilePath")

				Try
					' sFullName is captured only so the log message can show the path; if FilePath
					' is missing it stays empty and the next line throws into the Catch.
					sFullName = oInnerElement.InnerText

				Catch
				End Try

				oElement.DocName = oInnerElement.InnerText
			Catch exErr As Exception
				WriteEventLogEntry("GarneRio: IndexDocument: Failed to read FILEPATH: " & sFullName & vbNewLine & vbNewLine & exErr.ToString() & vbNewLine & exErr.Message, EventLogEntryType.[Error])
				mbGeneralFailure = True
				Return
			End Try

			Try
				oInnerElement = oUserFields.SelectSingleNode("DocumentName")
				oElement.AddDocField("DocumentDisplayName", oInnerElement.InnerText)
				oElement.DocDisplayName = oInnerElement.InnerText
			Catch exErr As Exception
				WriteEventLogEntry("GarneRio: IndexDocument: Failed to add Doc Field for FILEPATH" & vbNewLine & vbNewLine & exErr.ToString() & vbNewLine & exErr.Message, EventLogEntryType.[Error])
				mbGeneralFailure = True
				Return
			End Try

			Try
				oInnerElement = oUserFields.SelectSingleNode("DocumentCreateDate")
				oElement.AddDocField("DocumentCreateDate", oInnerElement.InnerText)
				oElement.DocCreatedDate = oInnerElement.InnerText
			Catch exErr As Exception
				WriteEventLogEntry("GarneRio: IndexDocument: Failed to read Document Create Date" & vbNewLine & vbNewLine & exErr.ToString() & vbNewLine & exErr.Message, EventLogEntryType.[Error])
				mbGeneralFailure = True
				Return
			End Try

			Try
				oInnerElement = oUserFields.SelectSingleNode("DocumentModifyDate")
				oElement.AddDocField("DocumentModifyDate", oInnerElement.InnerText)
				oElement.DocModifiedDate = oInnerElement.InnerText
			Catch exErr As Exception
				WriteEventLogEntry("GarneRio: IndexDocument: Failed to read Document Modify Date" & vbNewLine & vbNewLine & exErr.ToString() & vbNewLine & exErr.Message, EventLogEntryType.[Error])
				mbGeneralFailure = True
				Return
			End Try

			Try
				oInnerElement = oUserFields.SelectSingleNode("DocumentAccessDate")
				oElement.AddDocField("DocumentAccessDate", oInnerElement.InnerText)
			Catch exErr As Exception
				WriteEventLogEntry("GarneRio: IndexDocument: Failed to read Document Access Date" & vbNewLine & vbNewLine & exErr.ToString() & vbNewLine & exErr.Message, EventLogEntryType.[Error])
				mbGeneralFailure = True
				Return
			End Try

			Try
				oInnerElement = oUserFields.SelectSingleNode("ClientCode")
				oElement.AddDocField("ClientCode", oInnerElement.InnerText)
			Catch exErr As Exception
				WriteEventLogEntry("GarneRio: IndexDocument: Failed to read ClientCode" & vbNewLine & vbNewLine & exErr.ToString() & vbNewLine & exErr.Message, EventLogEntryType.[Error])
				mbGeneralFailure = True
				Return
			End Try

			Try
				oInnerElement = oUserFields.SelectSingleNode("ClientDescription")
				oElement.AddDocField("ClientDescription", oInnerElement.InnerText)
			Catch exErr As Exception
				WriteEventLogEntry("GarneRio: IndexDocument: Failed to read ClientDescription" & vbNewLine & vbNewLine & exErr.ToString() & vbNewLine & exErr.Message, EventLogEntryType.[Error])
				mbGeneralFailure = True
				Return
			End Try

			Try
				oInnerElement = oUserFields.SelectSingleNode("MatterCode")
				oElement.AddDocField("MatterCode", oInnerElement.InnerText)
			Catch exErr As Exception
				WriteEventLogEntry("GarneRio: IndexDocument: Failed to read MatterCode" & vbNewLine & vbNewLine & exErr.ToString() & vbNewLine & exErr.Message, EventLogEntryType.[Error])
				mbGeneralFailure = True
				Return
			End Try

			Try
				oInnerElement = oUserFields.SelectSingleNode("MatterDescription")
				oElement.AddDocField("MatterDescription", oInnerElement.InnerText)
			Catch exErr As Exception
				WriteEventLogEntry("GarneRio: IndexDocument: Failed to read MatterDescription" & vbNewLine & vbNewLine & exErr.ToString() & vbNewLine & exErr.Message, EventLogEntryType.[Error])
				mbGeneralFailure = True
				Return
			End Try

			Try
				oInnerElement = oUserFields.SelectSingleNode("DocumentClass")
				oElement.AddDocField("DocumentClass", oInnerElement.InnerText)
			Catch exErr As Exception
				WriteEventLogEntry("GarneRio: IndexDocument: Failed to read DocumentClass" & vbNewLine & vbNewLine & exErr.ToString() & vbNewLine & exErr.Message, EventLogEntryType.[Error])
				mbGeneralFailure = True
				Return
			End Try

			Try
				oInnerElement = oUserFields.SelectSingleNode("DocumentClassDescription")
				oElement.AddDocField("DocumentClassDescription", oInnerElement.InnerText)
			Catch exErr As Exception
				WriteEventLogEntry("GarneRio: IndexDocument: Failed to read DocumentClassDescription" & vbNewLine & vbNewLine & exErr.ToString() & vbNewLine & exErr.Message, EventLogEntryType.[Error])
				mbGeneralFailure = True
				Return
			End Try

			Try
				oInnerElement = oUserFields.SelectSingleNode("DocumentType")
				oElement.AddDocField("DocumentType", oInnerElement.InnerText)
			Catch exErr As Exception
				WriteEventLogEntry("GarneRio: IndexDocument: Failed to read DocumentType" & vbNewLine & vbNewLine & exErr.ToString() & vbNewLine & exErr.Message, EventLogEntryType.[Error])
				mbGeneralFailure = True
				Return
			End Try

			Try
				oInnerElement = oUserFields.SelectSingleNode("OldRef")
				oElement.AddDocField("OldRef", oInnerElement.InnerText)
			Catch exErr As Exception
				WriteEventLogEntry("GarneRio: IndexDocument: Failed to read OldRef" & vbNewLine & vbNewLine & exErr.ToString() & vbNewLine & exErr.Message, EventLogEntryType.[Error])
				mbGeneralFailure = True
				Return
			End Try

			Try
				oInnerElement = oUserFields.SelectSingleNode("YourRef")
				oElement.AddDocField("YourRef", oInnerElement.InnerText)
			Catch exErr As Exception
				WriteEventLogEntry("GarneRio: IndexDocument: Failed to read YourRef" & vbNewLine & vbNewLine & exErr.ToString() & vbNewLine & exErr.Message, EventLogEntryType.[Error])
				mbGeneralFailure = True
				Return
			End Try

			Try
				oInnerElement = oUserFields.SelectSingleNode("EmailFrom")
				oElement.AddDocField("EmailFrom", oInnerElement.InnerText)
			Catch exErr As Exception
				WriteEventLogEntry("GarneRio: IndexDocument: Failed to read EmailFrom" & vbNewLine & vbNewLine & exErr.ToString() & vbNewLine & exErr.Message, EventLogEntryType.[Error])
				mbGeneralFailure = True
				Return
			End Try

			Try
				oInnerElement = oUserFields.SelectSingleNode("EmailTo")
				oElement.AddDocField("EmailTo", oInnerElement.InnerText)
			Catch exErr As Exception
				WriteEventLogEntry("GarneRio: IndexDocument: Failed to read EmailTo" & vbNewLine & vbNewLine & exErr.ToString() & vbNewLine & exErr.Message, EventLogEntryType.[Error])
				mbGeneralFailure = True
				Return
			End Try

			Try
				oInnerElement = oUserFields.SelectSingleNode("EmailSource")
				oElement.AddDocField("EmailSource", oInnerElement.InnerText)
			Catch exErr As Exception
				WriteEventLogEntry("GarneRio: IndexDocument: Failed to read EmailSource" & vbNewLine & vbNewLine & exErr.ToString() & vbNewLine & exErr.Message, EventLogEntryType.[Error])
				mbGeneralFailure = True
				Return
			End Try

			Try
				oInnerElement = oUserFields.SelectSingleNode("EmailSubject")
				oElement.AddDocField("EmailSubject", oInnerElement.InnerText)
			Catch exErr As Exception
				WriteEventLogEntry("GarneRio: IndexDocument: Failed to read EmailSubject" & vbNewLine & vbNewLine & exErr.ToString() & vbNewLine & exErr.Message, EventLogEntryType.[Error])
				mbGeneralFailure = True
				Return
			End Try

			Try
				oInnerElement = oUserFields.SelectSingleNode("User1")
				oElement.AddDocField("User1", oInnerElement.InnerText)
			Catch exErr As Exception
				WriteEventLogEntry("GarneRio: IndexDocument: Failed to read User1" & vbNewLine & vbNewLine & exErr.ToString() & vbNewLine & exErr.Message, EventLogEntryType.[Error])
				mbGeneralFailure = True
				Return
			End Try

			Try
				oInnerElement = oUserFields.SelectSingleNode("User2")
				oElement.AddDocField("User2", oInnerElement.InnerText)
			Catch exErr As Exception
				WriteEventLogEntry("GarneRio: IndexDocument: Failed to read User2" & vbNewLine & vbNewLine & exErr.ToString() & vbNewLine & exErr.Message, EventLogEntryType.[Error])
				mbGeneralFailure = True
				Return
			End Try

			Try
				oInnerElement = oUserFields.SelectSingleNode("User3")
				oElement.AddDocField("User3", oInnerElement.InnerText)
			Catch exErr As Exception
				WriteEventLogEntry("GarneRio: IndexDocument: Failed to read User3" & vbNewLine & vbNewLine & exErr.ToString() & vbNewLine & exErr.Message, EventLogEntryType.[Error])
				mbGeneralFailure = True
				Return
			End Try

			Try
				oInnerElement = oUserFields.SelectSingleNode("TrackReference")
				oElement.AddDocField("TrackReference", oInnerElement.InnerText)
			Catch exErr As Exception
				WriteEventLogEntry("GarneRio: IndexDocument: Failed to read TrackReference" & vbNewLine & vbNewLine & exErr.ToString() & vbNewLine & exErr.Message, EventLogEntryType.[Error])
				mbGeneralFailure = True
				Return
			End Try

			Try
				oInnerElement = oUserFields.SelectSingleNode("id")
				' Implicit conversion of InnerText to Integer; a non-numeric id throws and becomes
				' a general failure.
				nId = oInnerElement.InnerText
			Catch exErr As Exception
				WriteEventLogEntry("GarneRio: IndexDocument: Failed to read id" & vbNewLine & vbNewLine & exErr.ToString() & vbNewLine & exErr.Message, EventLogEntryType.[Error])
				mbGeneralFailure = True
				Return
			End Try

			' The database row is marked here, before the element is added and before StoreDS runs
			' in Main.
			If FlagRowIndexed(nId) = False Then
				WriteEventLogEntry("GarneRio: IndexDocument: Failed to index id " & nId.ToString(), EventLogEntryType.[Error])
				mbGeneralFailure = True
				Return
			End If

			'-		Add the element to the collection
			m_oDS.AddElement(oElement)
		End If

	End Sub


	''' <summary>
	''' Logs the exception and ends the process with End; the empty Catch keeps a failing event log
	''' write from raising a second exception inside the handler.
	''' </summary>
	Private Sub CurrentDomain_UnhandledException(ByVal sender As Object, ByVal e As System.UnhandledExceptionEventArgs)
		'Global error catch
		Try
			WriteEventLogEntry("Unhandled Exception in GarneRio:" & vbNewLine & vbNewLine & e.ExceptionObject.ToString(), EventLogEntryType.[Error])
			WriteEventLogEntry("GarneRio was terminated", EventLogEntryType.Information)
		Catch
		End Try
		End
	End Sub
	''' <summary>
	''' Same handling for exceptions on a Windows Forms thread, routed here by the
	''' SetUnhandledExceptionMode call in Main.
	''' </summary>
	Private Sub Application_ThreadException(ByVal sender As Object, ByVal e As System.Threading.ThreadExceptionEventArgs)
		'Global error catch
		Try
			WriteEventLogEntry("ThreadException in GarneRio:" & vbNewLine & vbNewLine & e.Exception.ToString(), EventLogEntryType.[Error])
			WriteEventLogEntry("GarneRio was terminated", EventLogEntryType.Information)
		Catch
		End Try
		End
	End Sub

	''' <summary>
	''' Writes two batch files and starts one of them. InstallReindexer.bat in the temp folder runs
	''' InstallUtil from the .NET Framework InstallRoot against KHClientDocumentMonitor.exe in this
	''' assembly's folder, and Uninstall.bat beside that exe runs the same tool with /u. Nothing is
	''' written when the framework key cannot be opened or the target path cannot be built.
	''' </summary>
	Private Sub InstallThis()
		Dim nPos As Integer
		Dim oNETKey As Microsoft.Win32.RegistryKey = Nothing
		Dim sInstallRootDir As String
		Dim sThisFullTarget As String
		Dim sUninstallFullPath As String

		'-------------------------------------------------	
		'-	Find out where the .Net Framework resides on this machine
		'-------------------------------------------------	
		Try
			oNETKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Microsoft\.NetFramework", Microsoft.Win32.RegistryKeyPermissionCheck.ReadSubTree)
		Catch ex As Exception
		End Try
		If oNETKey Is Nothing Then Return
		sInstallRootDir = ""
		Try
			' The tool path is appended directly to InstallRoot, so that value must end with a
			' separator.
			sInstallRootDir = oNETKey.GetValue("InstallRoot") + "v4.0.30319\InstallUtil.exe"
		Catch ex2 As Exception
		End Try

		'-------------------------------------------------	
		'-	Find out where our installation assembly resides
		'-------------------------------------------------	
		sThisFullTarget = ""
		sUninstallFullPath = ""
		Dim sName As String = ""
		Try
			sName = Reflection.Assembly.GetExecutingAssembly.GetName.ToString()
			If String.IsNullOrEmpty(sName) = True Then
				sName = ""
			End If
			If sName.IndexOf(",") >= 0 Then
				sName = sName.Substring(0, sName.IndexOf(","))
			End If
			Dim pth As New System.Uri(System.Reflection.Assembly.GetExecutingAssembly.CodeBase)
			sThisFullTarget = pth.LocalPath
			nPos = sThisFullTarget.LastIndexOf(IO.Path.DirectorySeparatorChar)
			If nPos >= 0 Then
				sUninstallFullPath = sThisFullTarget.Substring(0, nPos + 1) + "Uninstall.bat"
				sThisFullTarget = sThisFullTarget.Substring(0, nPos + 1) + "KHClientDocumentMonitor.exe"
			End If
		Catch ex3 As Exception
		End Try

		If String.IsNullOrEmpty(sThisFullTarget) = True Then Return

		'Delete the previous, if any exist
		Try
			IO.File.Delete(IO.Path.GetTempPath() + "InstallReindexer.bat")
		Catch
		End Try

		'-------------------------------------------------	
		'-	Create an installation batch file
		'-------------------------------------------------	
		Dim sFileText As String = "ECHO OFF" + vbCrLf + sInstallRootDir + " """ + sThisFullTarget + """" + vbCrLf
		sFileText += "ECHO -" + vbCrLf
		sFileText += "ECHO -" + vbCrLf
		sFileText += "ECHO PLEASE TAKE NOTE OF THE FOLLOWING INSTRUCTION:" + vbCrLf
		sFileText += "ECHO To uninstall, run " + sUninstallFullPath + " using ""Run As Administrator""" + vbCrLf
		sFileText += "ECHO -" + vbCrLf
		sFileText += "ECHO -" + vbCrLf
		sFileText += "ECHO Do this BEFORE uninstalling the software through the Control Panel" + vbCrLf
		sFileText += "pause" + vbCrLf
		sFileText += "exit"
		IO.File.WriteAllText(IO.Path.GetTempPath() + "InstallReindexer.bat", sFileText)

		'-------------------------------------------------	
		'-	Create an uninstallation batch file
		'-------------------------------------------------	
		sFileText = "ECHO OFF" + vbCrLf + sInstallRootDir + " /u """ + sThisFullTarget + """" + vbCrLf
		sFileText += "pause" + vbCrLf
		sFileText += "exit"
		IO.File.WriteAllText(sUninstallFullPath, sFileText)

		'-------------------------------------------------	
		'-	Give out installation instructions
		'-------------------------------------------------	
		System.Diagnostics.Process.Start(IO.Path.GetTempPath() + "InstallReindexer.bat")

	End Sub


	'-------------------------------------------------
	'	Hash file encoding, used here
	'	to create a unique, standardised hash of the text part of an email
	'	
	'	1.	Remove any links which aren't in the body of the text 
	'			(these are replaced with base 64 png.  This creates a huge amount of data
	'			being included in a search hash and is next to meaningless)
	'	2.	Remove spaces and carriage returns
	'	5	Strip all characters aside from a-z, A-Z and 0-9
	'	6.	Convert to hex key of that: this is what is returned
	'		If this varies by text, then the email has changed
	'-------------------------------------------------

	Function GetHashKey(ByVal sOriginal As String) As String

		' Null input is treated as empty, so a key is always returned.
		If String.IsNullOrEmpty(sOriginal) Then
			sOriginal = ""
		End If

		Dim nPos As Integer

		'-------------------------------------------------
		'-	1.	Remove any images inserted into the message using Mime Encoding
		'-		For example: <img src="cid:...">
		'-------------------------------------------------
		nPos = sOriginal.IndexOf("cid:")
		' Cuts from each cid: up to, but not including, the next space or CRLF; with no terminator
		' the rest of the text is dropped. Example: "see cid:img1 here" becomes "see  here", and
		' "x cid:abc" becomes "x ". The search restarts from the start after each cut.
		Do While nPos > -1
			Dim sStart As String = sOriginal.Substring(0, nPos)
			For iAlter As Integer = nPos To sOriginal.Length - 1
				If sOriginal.Substring(iAlter, 1) = " " Then
					sStart += sOriginal.Substring(iAlter)
					Exit For
				End If
				' The bounds test keeps the two-character Substring from running past the end at
				' the last character.
				If iAlter < sOriginal.Length - 1 AndAlso sOriginal.Substring(iAlter, 2) = vbCrLf Then
					sStart += sOriginal.Substring(iAlter)
					Exit For
				End If
			Next iAlter
			sOriginal = sStart
			nPos = sOriginal.IndexOf("cid:")
		Loop

		'-------------------------------------------------
		'-		Remove any true email links
		'-		Examples are:
		'-		<mailto:...>,
		'-			<http://...>,
		'-			<ftp://...>,
		'-------------------------------------------------
		nPos = sOriginal.IndexOf("<mailto:", 0, StringComparison.CurrentCultureIgnoreCase)
		' Removes from "<mailto:" through the next ">", ignoring case, so "a<mailto:x>b" becomes
		' "ab". An opening tag with no later ">" ends the loop and that tail is kept.
		Do While nPos > -1
			Dim sStart As String = sOriginal.Substring(0, nPos)
			'Seek end or return if end is not found
			nPos = sOriginal.IndexOf(">", nPos)
			If nPos < 0 Then Exit Do
			sOriginal = sStart + sOriginal.Substring(nPos + 1)
			nPos = sOriginal.IndexOf("<mailto:", 0, StringComparison.CurrentCultureIgnoreCase)
		Loop

		' Same removal for "<http" and "<ftp"; only the prefix is matched, so https tags are
		' removed as well.
		nPos = sOriginal.IndexOf("<http", 0, StringComparison.CurrentCultureIgnoreCase)
		Do While nPos > -1
			Dim sStart As String = sOriginal.Substring(0, nPos)
			'Seek end or return if end is not found
			nPos = sOriginal.IndexOf(">", nPos)
			If nPos < 0 Then Exit Do
			sOriginal = sStart + sOriginal.Substring(nPos + 1)
			nPos = sOriginal.IndexOf("<http", 0, StringComparison.CurrentCultureIgnoreCase)
		Loop

		nPos = sOriginal.IndexOf("<ftp", 0, StringComparison.CurrentCultureIgnoreCase)
		Do While nPos > -1
			Dim sStart As String = sOriginal.Substring(0, nPos)
			'Seek end or return if end is not found
			nPos = sOriginal.IndexOf(">", nPos)
			If nPos < 0 Then Exit Do
			sOriginal = sStart + sOriginal.Substring(nPos + 1)
			nPos = sOriginal.IndexOf("<ftp", 0, StringComparison.CurrentCultureIgnoreCase)
		Loop

		'-------------------------------------------------
		'-		2	Remove spaces and carriage returns
		'-------------------------------------------------
		sOriginal = sOriginal.Replace(vbCrLf, "")
		sOriginal = sOriginal.Replace(" ", "")

		'-------------------------------------------------
		'-		5	Strip all characters aside from a-z, A-Z and 0-9
		'-------------------------------------------------
		Dim oOut As New Text.StringBuilder()
		Dim sRead As String
		' Keeps only characters in the a-z, A-Z and 0-9 ranges, so punctuation and any other
		' characters drop out; "Hi, Bob!" becomes "HiBob".
		For nPos = 0 To sOriginal.Length - 1
			sRead = sOriginal.Substring(nPos, 1)
			If sRead >= "a" And sRead <= "z" Then
				oOut.Append(sRead)
			ElseIf sRead >= "A" And sRead <= "Z" Then
				oOut.Append(sRead)
			ElseIf sRead >= "0" And sRead <= "9" Then
				oOut.Append(sRead)
			End If
		Next

		sOriginal = oOut.ToString()

		'-------------------------------------------------
		'-		6.	Convert to hex key of that: this is what is returned
		'-------------------------------------------------
		' Convert the input string to a byte array and compute the hash.
		Dim data As Byte() = System.Text.Encoding.[Default].GetBytes(sOriginal)
		data = System.Security.Cryptography.MD5.Create().ComputeHash(data)

		' Create a new Stringbuilder to collect the bytes
		' and create a string.
		Dim sBuilder As New System.Text.StringBuilder()

		' Loop through each byte of the hashed data 
		' and format each one as a hexadecimal string.
		Dim i As Byte
		For Each i In data
			' "x2" gives two lowercase hex digits per byte, so the 16 MD5 bytes yield a
			' 32-character key.
			sBuilder.Append(i.ToString("x2"))
		Next i

		' Return the hexadecimal Out.
		Return sBuilder.ToString()

	End Function


	''' <summary>
	''' Returns the GetHashKey of a message file's subject followed by its body. It returns an empty
	''' string when the row has no TrackReference or FilePath, the file is missing, or MsgReader
	''' cannot load it. On success sSent receives SentOn formatted as yyyyMMdd HH:mm:ss, and a
	''' SentOn that CDate cannot convert throws to the caller.
	''' </summary>
	Private Function ProcessMessageHashRow(ByRef oRow As DataRow, ByRef sSent As String) As String

		If IsDBNull(oRow("TrackReference")) = True Then
			'-		Delete the file
			Try
				WriteEventLogEntry("GarneRio cannot process message, blank Track Reference, file path: " & oRow("FilePath").ToString(), EventLogEntryType.Information)
			Catch
				WriteEventLogEntry("GarneRio cannot process message, blank Track Reference and file path.", EventLogEntryType.Information)
			End Try
			Return ""
		End If

		If IsDBNull(oRow("FilePath")) = True Then
			WriteEventLogEntry("GarneRio cannot process message, blank File Path, Track reference: " & oRow("TrackReference").ToString(), EventLogEntryType.Information)
			Return ""
		End If

		Dim nTR As Integer = oRow("TrackReference")

		Dim oMsg As MsgReader.MsgReader
		Dim sInput As String
		Dim sFilePath As String = oRow("FilePath").ToString()

		Dim bExists As Boolean = False
		Try
			bExists = IO.File.Exists(sFilePath)
		Catch

		End Try

		If bExists = False Then
			'-		Delete the file
			WriteEventLogEntry("GarneRio cannot process message, file does not exist. Track Reference/File Path: " & oRow("TrackReference").ToString() & " / " & oRow("FilePath").ToString(), EventLogEntryType.Information)
			Return ""
		End If

		oMsg = New MsgReader.MsgReader
		' Points the reader at this run's working folder path set in Main; ClearTempFiles is
		' called once the text has been read.
		oMsg.TempGuid = msTempGuid
		Try
			oMsg.NoLDAP(True)
			oMsg.LoadFile(sFilePath)
		Catch exIO As Exception
			WriteEventLogEntry("GarneRio Error reading message file. Track Reference/File Path: " & oRow("TrackReference").ToString() & " / " & oRow("FilePath").ToString() & vbNewLine & vbNewLine & exIO.ToString() & vbNewLine & exIO.Message, EventLogEntryType.Information)
			Return ""
		End Try

		sInput = ""
		Try
			' Subject and body are read in separate Try blocks, so a failure on one still lets the
			' other contribute to the hash.
			sInput &= oMsg.Subject
		Catch ex2 As Exception
		End Try
		Try
			sInput &= oMsg.Body
		Catch ex As Exception
		End Try


		sInput = GetHashKey(sInput)

		Try
			oMsg.ClearTempFiles()
		Catch
		End Try

		'		Sent
		sSent = Format(CDate(oMsg.SentOn), "yyyyMMdd HH:mm:ss")

		Return sInput
	End Function

	''' <summary>
	''' Empties and then removes a named subfolder of the temp folder, ignoring each file or folder
	''' that cannot be deleted; a missing subfolder is a no-op. Each listing is copied into a list
	''' before any deletion starts.
	''' </summary>
	Sub ClearTempSubfolder(ByVal sFolderName As String)
		Dim sTempFolder As String = IO.Path.GetTempPath()

		If IO.Directory.Exists(sTempFolder & sFolderName) = False Then Return

		'-		Clear all files
		Dim oFiles As IEnumerable(Of String) = IO.Directory.EnumerateFiles(sTempFolder & sFolderName)
		Dim aFiles As New List(Of String)
		Dim iCount As Integer = 0
		Do While iCount < oFiles.Count()
			aFiles.Add(oFiles(iCount))
			iCount += 1
		Loop
		iCount = 0
		Do While iCount < aFiles.Count
			Try
				IO.File.Delete(aFiles(iCount))
			Catch ex As Exception
				'-		Ignore
			End Try
			iCount += 1
		Loop

		'-		Clear all directories		
		Dim oDirs As IEnumerable(Of String) = IO.Directory.EnumerateDirectories(sTempFolder & sFolderName)
		Dim aDirs As New List(Of String)
		Dim iFolders As Integer = 0
		Do While iFolders < oDirs.Count()
			aDirs.Add(oDirs(iFolders))
			iFolders += 1
		Loop
		iFolders = 0

		Do While iFolders < aDirs.Count
			Try
				IO.Directory.Delete(aDirs(iFolders), True)
			Catch ex As Exception
				'		Ignore
			End Try
			iFolders += 1
		Loop

		Try
			' The final recursive delete also fails silently if something inside is locked,
			' leaving the folder in place.
			IO.Directory.Delete(sTempFolder & sFolderName, True)
		Catch

		End Try

	End Sub

	''' <summary>
	''' Recursively empties sPath, deleting its files first and then clearing each subfolder through
	''' a call to itself with True. The folder itself is removed only when bDeleteFolderItself is
	''' True, every delete failure is ignored, and a missing path returns at once.
	''' </summary>
	Public Sub ClearFolder(ByVal sPath As String, ByVal bDeleteFolderItself As Boolean)

		If IO.Directory.Exists(sPath) = False Then Return

		'-		Clear all files
		Dim oFiles As IEnumerable(Of String) = IO.Directory.EnumerateFiles(sPath)
		Dim aFiles As New List(Of String)
		Dim iCount As Integer = 0
		Do While iCount < oFiles.Count()
			aFiles.Add(oFiles(iCount))
			iCount += 1
		Loop
		iCount = 0
		Do While iCount < aFiles.Count
			Try
				IO.File.Delete(aFiles(iCount))
			Catch ex As Exception
				'-		Ignore
			End Try
			iCount += 1
		Loop

		'-		Clear all directories		
		Dim oDirs As IEnumerable(Of String) = IO.Directory.EnumerateDirectories(sPath)
		Dim aDirs As New List(Of String)
		Dim iFolders As Integer = 0
		Do While iFolders < oDirs.Count()
			aDirs.Add(oDirs(iFolders))
			iFolders += 1
		Loop
		iFolders = 0

		Do While iFolders < aDirs.Count
			Try
				ClearFolder(aDirs(iFolders), True)
			Catch ex As Exception
				'		Ignore
			End Try
			iFolders += 1
		Loop

		Try
			If bDeleteFolderItself = True Then
				IO.Directory.Delete(sPath, True)
			End If
		Catch

		End Try

	End Sub


	''' <summary>
	''' Reads the GetUnhashedMessages rows on one connection kept open for the whole loop. For each
	''' message file that exists it computes a hash and saves it with SaveDATHash, together with the
	''' track reference and sent time; files that do not exist are flagged through
	''' FlagTrackReferenceDeleted. Returns True only for a connection or query failure; an empty
	''' list and a completed loop both return False.
	''' </summary>
	Private Function ProcessMessageHashes() As Boolean

		Dim bOK As Boolean = True

		'		Open the Database staying connected throughout the session
		'		Raise an error if there's an error but don't save anything
		Dim oKHD As KHData
		oKHD = GetConnection()

		'return an error (true) if there is an issue
		If oKHD Is Nothing Then
			WriteEventLogEntry("GarneRio couldn't connect to database:", EventLogEntryType.[Error])
			Return True
		End If

		'-------------------------------------------------
		'		Loaddocs
		'-------------------------------------------------

		Dim oData As DataTable = Nothing
		Dim sCommand As String = ""

		Try
			oData = FillDataSetStayConnected(oKHD, "GetUnhashedMessages", sCommand).Tables(0)
		Catch ex As Exception
			oKHD.Dispose()
			oKHD = Nothing
			WriteEventLogEntry("GarneRio couldn't read Unhashed messages:" & vbNewLine & vbNewLine & ex.ToString(), EventLogEntryType.[Error])
			Return True
		End Try

		If oData Is Nothing Then
			oKHD.Dispose()
			oKHD = Nothing
			WriteEventLogEntry("GarneRio couldn't read Unhashed messages, no Table returned", EventLogEntryType.[Error])
			Return True
		End If

		If oData.Rows.Count = 0 Then
			Try
				oData.Dispose()
			Catch

			End Try

			oData = Nothing
			oKHD.Dispose()
			oKHD = Nothing
			WriteEventLogEntry("GarneRio didn't find any Unhashed messages. All Ok.", EventLogEntryType.Information)
			Return False
		End If

		Dim oRow As DataRow
		Dim sMessageHash As String
		Dim sSent As String

		For Each oRow In oData.Rows

			sMessageHash = ""
			Dim sMessage As String
			sSent = ""
			sMessage = ""

			' sMessage only describes the row for log entries and plays no part in the hash.
			If IsDBNull(oRow("TrackReference")) Then
				sMessage &= "No Trackreference specified"
			Else
				sMessage &= "Track Reference: " & oRow("TrackReference").ToString()
			End If

			If IsDBNull(oRow("FilePath")) Then
				sMessage &= ", No File Path specified"
			Else
				sMessage = sMessage + ", File Path: " + oRow("FilePath")
			End If

			Dim bExists As Boolean = False
			Try
				' File.Exists is given the raw column value; a DBNull path makes the conversion
				' throw into the empty Catch, leaving bExists False.
				bExists = IO.File.Exists(oRow("FilePath"))
			Catch

			End Try

			sMessageHash = ""
			If bExists Then
				Try
					sMessageHash = ProcessMessageHashRow(oRow, sSent)
				Catch ex2 As Exception
					WriteEventLogEntry("GarneRio couldn't determine Hash for Message:" & vbNewLine & sMessage & vbNewLine & vbNewLine & ex2.ToString(), EventLogEntryType.[Error])
				End Try

				If sMessageHash Is Nothing Then
					WriteEventLogEntry("GarneRio returned No Hash for Message. Message won't be hashed:" & vbNewLine & sMessage, EventLogEntryType.Information)
				ElseIf String.IsNullOrEmpty(sMessageHash) Then
					WriteEventLogEntry("GarneRio returned blank Hash for Message. Message won't be hashed:" & vbNewLine & sMessage, EventLogEntryType.Information)
				End If

			Else
				WriteEventLogEntry("GarneRio File does not exist, cannot be hashed: " & vbNewLine & sMessage, EventLogEntryType.Information)
				' FlagTrackReferenceDeleted opens its own connection while this loop's oKHD stays
				' open.
				FlagTrackReferenceDeleted(oRow("TrackReference"))
			End If

			'		Process Message Hash

			If sMessageHash <> "" Then
				Dim oSaveHashData As DataSet = Nothing
				Try
					oSaveHashData = FillDataSetStayConnected(oKHD, "SaveDATHash", sCommand, oRow("TrackReference").ToString(), sMessageHash, sSent)
					WriteEventLogEntry("GarneRio Hash " & sMessageHash & " saved successfully for Message " & vbNewLine & sMessage, EventLogEntryType.Information)
				Catch ex As Exception
					WriteEventLogEntry("GarneRio couldn't Set Hash for Message:" & vbNewLine & sMessage & vbNewLine & vbNewLine & ex.ToString(), EventLogEntryType.[Error])
				End Try
				If oSaveHashData Is Nothing = False Then
					Try
						oSaveHashData.Dispose()
					Catch
					End Try
					oSaveHashData = Nothing
				End If
				bOK = False
			End If


		Next oRow

		Try
			oData.Dispose()
		Catch
		End Try
		oData = Nothing

		oKHD.Dispose()
		oKHD = Nothing

		Return False

	End Function

	''' <summary>
	''' Refreshes the stored text and file dates for a batch of tracked files, passing
	''' sStartTrackReference as the starting reference and msFulltextRead as the row limit, then
	''' writes the next starting reference back to oReg. A file is re-read only when its last-write
	''' time differs from the stored ModifyDate. Text is extracted only when the database reports a
	''' full text index; otherwise only the dates are sent, with empty text. Early returns before
	''' the loop leave the registry value unchanged.
	''' </summary>
	Private Sub ProcessDiaryAttachments(ByVal oReg As Microsoft.Win32.RegistryKey, ByVal sStartTrackReference As String)
		Dim nTheLastTrackReference As Integer = 0
		Dim bDiaryHasFullTextIndex As Boolean = False
		'-------------------------------------------------
		'		Open the Database staying connected throughout the session
		'		Raise an error if there's an error but don't save anything
		'-------------------------------------------------
		Dim oKHD As KHData
		oKHD = GetConnection()
		If oKHD Is Nothing Then Return
		Dim oData As DataTable = Nothing
		Dim sCommand As String = ""
		'-------------------------------------------------
		'		Check whether the Diary has a Full Text Index
		'-------------------------------------------------
		Try
			oData = FillDataSetStayConnected(oKHD, "HasDiaryFullTextIndex", sCommand).Tables(0)
		Catch ex As Exception
			Try
				oKHD.Dispose()
			Catch
			End Try
			oKHD = Nothing

			WriteEventLogEntry("GarneRio: Error Checking Fulltext Index" & vbNewLine & vbNewLine & sCommand & vbNewLine & vbNewLine & ex.ToString() & vbNewLine & ex.Message, EventLogEntryType.[Error])
			Return
		End Try

		If oData Is Nothing Then
			Try
				oKHD.Dispose()
			Catch
			End Try
			oKHD = Nothing

			WriteEventLogEntry("GarneRio: No Data Set Returned for Checking Fulltext Index", EventLogEntryType.[Error])
			Return
		End If

		If oData.Rows.Count = 0 Then
			Try
				oData.Dispose()
			Catch
			End Try
			oData = Nothing

			Try
				oKHD.Dispose()
			Catch
			End Try
			oKHD = Nothing

			WriteEventLogEntry("GarneRio: No Data Returned for Checking Fulltext Index    ", EventLogEntryType.Information)
			Return
		End If

		Try
			' A missing column, or a value that CBool cannot convert, is treated as no full text
			' index.
			If CBool(oData.Rows(0)("DiaryHasFullTextIndex")) = True Then bDiaryHasFullTextIndex = True
		Catch ex As Exception

		End Try
		If oData Is Nothing = False Then
			Try
				oData.Dispose()
			Catch
			End Try
			oData = Nothing
		End If
		If bDiaryHasFullTextIndex = False Then
			WriteEventLogEntry("GarneRio: There is no Fulltext Index on this database", EventLogEntryType.Information)
		Else
			WriteEventLogEntry("GarneRio: Fulltext Index is present on this database", EventLogEntryType.Information)
		End If

		'-------------------------------------------------
		'		Loaddocs
		'-------------------------------------------------

		Try
			' Both values are passed as strings: the last stored track reference and the row
			' limit.
			oData = FillDataSetStayConnected(oKHD, "GetNextTracksForReindex", sCommand, sStartTrackReference, msFulltextRead).Tables(0)
		Catch ex As Exception
			Try
				oKHD.Dispose()
			Catch
			End Try
			oKHD = Nothing

			WriteEventLogEntry("GarneRio: Error Reading EvlavelIndex" & vbNewLine & vbNewLine & sCommand & vbNewLine & vbNewLine & ex.ToString() & vbNewLine & ex.Message, EventLogEntryType.[Error])
			Return
		End Try

		If oData Is Nothing Then
			Try
				oKHD.Dispose()
			Catch
			End Try
			oKHD = Nothing

			WriteEventLogEntry("GarneRio: No Data Set Returned for EvlavelIndex", EventLogEntryType.[Error])
			Return
		End If

		If oData.Rows.Count = 0 Then
			Try
				oData.Dispose()
			Catch
			End Try
			oData = Nothing

			Try
				oKHD.Dispose()
			Catch
			End Try
			oKHD = Nothing

			WriteEventLogEntry("GarneRio: No Data Returned for EvlavelIndex", EventLogEntryType.Information)
			Return
		End If

		'-------------------------------------------------
		'		Read each track of new row in this 'table'
		' 		Process with DTSearch
		'-------------------------------------------------

		Dim oRow As DataRow
		Dim nTR As Integer
		Dim sFilePath As String
		Dim dCreated, dAccess, dModify As Date
		Dim bExists As Boolean

		For Each oRow In oData.Rows
			' nTheLastTrackReference is set from this value for every row before any checks, so
			' after the loop it holds the final row's reference whether or not that file was
			' processed.
			nTR = oRow("TrackReference")
			sFilePath = oRow("FILEPATH").ToString()

			'		Start of loop is the first track
			dCreated = CDate("1900-01-01")
			dAccess = CDate("1900-01-01")
			dModify = CDate("1900-01-01")

			'-------------------------------------------------
			'		Check to ensure that this file hasn't already been
			' 		re-indexed since the last track reference was it (due to
			' 		the sort on Track Reference combined with some missed ones)
			'-------------------------------------------------
			nTheLastTrackReference = nTR

			' Null database dates stay at 1900-01-01, so a row with no ModifyDate always differs
			' from an existing file's write time and is re-read.
			If IsDBNull(oRow("CreatedDate")) = False Then
				dCreated = CDate(oRow("CreatedDate"))
			End If
			If IsDBNull(oRow("AccessDate")) = False Then
				dAccess = CDate(oRow("AccessDate"))
			End If
			If IsDBNull(oRow("ModifyDate")) = False Then
				dModify = CDate(oRow("ModifyDate"))
			End If

			Try
				bExists = IO.File.Exists(sFilePath)
			Catch
				bExists = False
			End Try

			If bExists Then
				Dim oFile As IO.FileInfo
				Dim dCreate As Date
				Dim dAce As Date
				Dim dMod As Date
				oFile = New IO.FileInfo(sFilePath)

				' File times are taken in UTC; these are the values passed to
				' UpdateTrackForReindex, formatted to whole seconds.
				dCreate = oFile.CreationTimeUtc()
				dAce = oFile.LastAccessTimeUtc()
				dMod = oFile.LastWriteTimeUtc()

				' Only the difference in seconds between the stored ModifyDate and the file's UTC
				' write time is tested; created and access dates are not compared. Example: if
				' both fall in the same second the result is 0 and the row is skipped.
				If DateDiff(DateInterval.Second, dModify, dMod) <> 0 Then
					'		If this is the case, then the date has changed and we need to reindex
					'		this is a new document returned by two indexing runs (hopefully sorted)
					'		whose file date came in the many months of this files existence
					Dim oDTS As Converter = Nothing
					Dim oMsg As MsgReader.MsgReader = Nothing
					Dim sInput As String = ""
					Dim bOK As Boolean = False


					Dim sExtension As String = ""
					Dim nDotPos As Integer = sFilePath.LastIndexOf(".")
					If nDotPos < 0 Then
						sExtension = ""
					Else
						' The extension is the text after the last dot in the whole path, trimmed
						' and upper-cased. For example, report.final.msg gives MSG and is read
						' with MsgReader; any other value, including an empty one, goes through
						' Converter.
						sExtension = sFilePath.Substring(sFilePath.LastIndexOf(".") + 1).Trim().ToUpper()
					End If

					'If the diary has no Full Text index then don't
					'attempt to extract any text whatsoever
					'just update the track record for the new dates
					If bDiaryHasFullTextIndex = False Then
						sInput = ""
						bOK = True
					Else

						If sExtension = "MSG" Then
							WriteEventLogEntry("Fulltext Reindex Message: " & sFilePath, EventLogEntryType.Information)
							oMsg = New MsgReader.MsgReader
							oMsg.TempGuid = msTempGuid
							Try
								oMsg.NoLDAP(True)
								oMsg.LoadFile(sFilePath)
							Catch exIO As Exception
								WriteEventLogEntry("GarneRio FullText Reindex Error reading message file. File Path: " & sFilePath & vbNewLine & vbNewLine & exIO.ToString() & vbNewLine & exIO.Message, EventLogEntryType.Information)
							End Try
							If oMsg Is Nothing = False Then
								Try
									' A failed LoadFile is only logged, and oMsg is still set, so
									' the body is then read from the same reader; an exception
									' here leaves bOK False.
									sInput = oMsg.Body
									bOK = True
								Catch exIO As Exception
									WriteEventLogEntry("GarneRio FullText Reindex Error retrieving message body. File Path: " & sFilePath & vbNewLine & vbNewLine & exIO.ToString() & vbNewLine & exIO.Message, EventLogEntryType.Information)
								End Try
								oMsg = Nothing
							End If
						Else
							WriteEventLogEntry("Fulltext Reindex Document: " & sFilePath, EventLogEntryType.Information)

							Try
								oDTS = New Converter
								oDTS.InputFile = sFilePath
								oDTS.OutputFormat = 202
								oDTS.OutputToString = True
								oDTS.Execute()
								sInput = oDTS.OutputString
								bOK = True
							Catch exIO As Exception
								WriteEventLogEntry("GarneRio FullText Reindex Error converting document. File Path: " & sFilePath & vbNewLine & vbNewLine & exIO.ToString() & vbNewLine & exIO.Message, EventLogEntryType.Information)
							End Try
							If oDTS Is Nothing = False Then
								oDTS.Dispose()
							End If
							oDTS = Nothing
						End If
					End If
					' Both branches send UpdateTrackForReindex with the file's dates; a failed
					' extraction sends an empty string as the text. Errors from either call are
					' swallowed without logging.
					If bOK = True Then

						Try
							sCommand = ""
							FillDataSetStayConnected(oKHD, "UpdateTrackForReindex", sCommand, nTR.ToString(), sInput, Format(dCreate, "yyyyMMdd HH:mm:ss"), Format(dAce, "yyyyMMdd HH:mm:ss"), Format(dMod, "yyyyMMdd HH:mm:ss"))
						Catch ex As Exception
						End Try

					Else

						'-		Remove all text content
						Try
							sCommand = ""
							sInput = ""
							FillDataSetStayConnected(oKHD, "UpdateTrackForReindex", sCommand, nTR.ToString(), sInput, Format(dCreate, "yyyyMMdd HH:mm:ss"), Format(dAce, "yyyyMMdd HH:mm:ss"), Format(dMod, "yyyyMMdd HH:mm:ss"))
						Catch

						End Try

					End If
				End If
			Else
				Try
					' A missing file is only updated when its CreatedDate is null, with 1900-01-01
					' for all three dates and empty text; missing files that already have a
					' CreatedDate are left as they are.
					If IsDBNull(oRow("CreatedDate")) Then
						Dim dCreate As Date = CDate("1900-01-01")
						Dim dAce As Date = CDate("1900-01-01")
						Dim dMod As Date = CDate("1900-01-01")
						sCommand = ""
						Dim sInput As String = ""	'-		Empty body
						'-		In this scenario, reindex the record to flag that there is a problem accessing it
						FillDataSetStayConnected(oKHD, "UpdateTrackForReindex", sCommand, nTR.ToString(), sInput, Format(dCreate, "yyyyMMdd HH:mm:ss"), Format(dAce, "yyyyMMdd HH:mm:ss"), Format(dMod, "yyyyMMdd HH:mm:ss"))
					End If
				Catch
				End Try
			End If
		Next oRow

		Try
			' When no more rows came back than the limit, 0 is stored, so the next run passes 0 as
			' its starting reference; only a count above the limit keeps the last row's reference.
			' Example: a limit of 5000 with 3200 or 5000 rows stores 0. A non-numeric
			' msFulltextRead makes CInt throw, and the last reference is kept.
			If oData.Rows.Count <= CInt(msFulltextRead) Then
				nTheLastTrackReference = 0
			End If
		Catch ex4 As Exception

		End Try

		Try
			oData.Dispose()
		Catch
		End Try
		oData = Nothing

		Try
			oKHD.Dispose()
		Catch
		End Try
		oKHD = Nothing

		' The value is stored as a string, matching how Main reads it back with GetValue.
		oReg.SetValue("CurrentTrackReference", nTheLastTrackReference.ToString(), Microsoft.Win32.RegistryValueKind.String)
	End Sub

End Module
