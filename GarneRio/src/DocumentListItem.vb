' Turns search-result XML that carries TrackReference user fields into diary document records, and
' turns flagged rows back into an indexing work list. GetDocumentList collects the track
' references and queries GetAllDocumentsIM. It maps each returned row into a DocumentListItem,
' deriving the client code, verbose type, name and subject as it goes. GetDocument wraps one
' reference in the same XML shape and expects exactly one match. GetDocumentsToProcess opens its
' own connection, fetches flagged rows through SetReindexingFlag and looks them up through
' GetDocumentList. It returns a new dtSearchResults document in which each flagged row is marked
' DELETE, or INDEX with extra metadata when a matching diary file exists on disk.
Imports System.Xml
Public Class DocumentListItem
    Private msDocumentVerboseType As String
    Public Property DocumentVerboseType() As String
        Get
            ' Reading an empty or Nothing value stores "Unknown" in the backing field, so the
            ' getter never returns an empty string.
            If String.IsNullOrEmpty(msDocumentVerboseType) Then msDocumentVerboseType = "Unknown"
            Return msDocumentVerboseType
        End Get
        Set(value As String)
            msDocumentVerboseType = value
        End Set
    End Property
    Public Property DocumentName As String
    Public Property DiaryDate As DateTime
    Public Property DocumentDate As DateTime
    Public Property DocumentClassDescription As String
    Public Property Source As String
    Public Property EmailFrom As String
    Public Property EmailTo As String
    Public Property Subject As String
    Public Property DTSearchMatch As String = ""
    Public Property DocumentClass As String
    Public Property RowIMDocID As String
    Public Property TrackReference As Integer
    Public Property FilePath As String
    Public Property DocumentType As String
    Public Property RowSubject As String
    Public Property RowDocument As String
    Public Property RowShortText As String
    Public Property ClientCode As String
    Public Property ClientDescription As String
    Public Property MatterDescription As String
    Public Property MatterCode As String
    Public Property ActionID As Integer
    Public Property CurrentVersion As Integer

    ''' <summary>
    ''' Sends only the TrackReference user fields, as
    ''' &lt;Docs&gt;&lt;TR&gt;n&lt;/TR&gt;...&lt;/Docs&gt;, to GetAllDocumentsIM. Items without a
    ''' TrackReference are skipped. A failed query yields Nothing; an empty table yields an empty
    ''' list.
    ''' </summary>
    Public Shared Function GetDocumentList(ByVal oKHD As EvlavelData.KHData, ByVal oResults As System.Xml.XmlDocument) As List(Of DocumentListItem)
        Dim oDocument As DocumentListItem
        Dim oResDat As System.Data.DataTable
        Dim sSQLErrorMessage As String = ""
        Dim oD As New XmlDocument
        Dim oItems As System.Xml.XmlElement = oD.CreateElement("Docs")
        oD.AppendChild(oItems)
        ' The path is relative to the document node, so the input's root element must be
        ' dtSearchResults or no items are found.
        For Each oItem As XmlElement In oResults.SelectNodes("dtSearchResults/Item")
            ' The Docs root is already appended to oD, so reusing oItems here only holds each
            ' item's TrackReference node; new TR elements are appended through
            ' SelectSingleNode("Docs").
            oItems = oItem.SelectSingleNode("UserFields/TrackReference")
            If oItems IsNot Nothing Then
                Dim oUF As XmlElement = oD.CreateElement("TR")
                oUF.InnerText = oItems.InnerText
                oD.SelectSingleNode("Docs").AppendChild(oUF)
            End If
        Next

        oResDat = Nothing
        Try
            ' Only the first table of the returned data set is read. Any exception while filling
            ' it or taking Tables(0) ends the method with Nothing rather than an empty list.
            oResDat = FillDataSetStayConnected(oKHD, "GetAllDocumentsIM", sSQLErrorMessage, "<IMDocs/>", oD.InnerXml).Tables(0)
        Catch
            Return Nothing
        End Try
        ' An empty table means none of the flagged documents is in the diary.
        If oResDat IsNot Nothing AndAlso oResDat.Rows.Count = 0 Then
            oResDat.Dispose()
            oResDat = Nothing
        End If
        Dim oDocuments As New List(Of DocumentListItem)
        If oResDat IsNot Nothing Then
            For Each oRow As DataRow In oResDat.Rows
                oDocument = New DocumentListItem
                oDocument.ClientDescription = oRow("ClientName").ToString
                oDocument.MatterDescription = oRow("MatterDescription").ToString
                oDocument.MatterCode = oRow("MATTER").ToString
                ' ClientCode starts as the full matter code and is narrowed to the text before the
                ' first slash. For example, "ABC / 001" gives "ABC". With no slash, IndexOf
                ' returns -1, Substring throws, and the full matter code is kept.
                oDocument.ClientCode = oDocument.MatterCode
                Try
                    oDocument.ClientCode = oDocument.ClientCode.Substring(0, oDocument.ClientCode.IndexOf("/")).Trim
                Catch
                End Try
                oDocument.DocumentClass = oRow("DocClass").ToString
                oDocument.RowIMDocID = oRow("IMDocID").ToString
                ' A null TrackReference becomes 0. A non-numeric value throws out of this method,
                ' which both callers in this class catch and treat as a failed lookup.
                If Not IsDBNull(oRow("TrackReference")) Then
                    oDocument.TrackReference = CType(oRow("TrackReference"), Integer)
                Else
                    oDocument.TrackReference = 0
                End If
                oDocument.FilePath = oRow("FilePath").ToString
                oDocument.Source = oRow("DocumentSource").ToString
                oDocument.DocumentType = oRow("TYPE").ToString
                oDocument.RowSubject = oRow("Subject").ToString
                oDocument.RowDocument = oRow("Document").ToString
                oDocument.RowShortText = oRow("ShortText").ToString
                If Not IsDBNull(oRow("ACTIONID")) Then
                    oDocument.ActionID = CType(oRow("ACTIONID"), Integer)
                Else
                    oDocument.ActionID = 0
                End If
                ' DocumentType must be set before this line, because the verbose type is derived
                ' from it.
                oDocument.DocumentVerboseType = GetDocumentTypeFromFileType(oDocument.DocumentType)
                ' SetDocumentName reads Source, DocumentType, RowSubject and RowDocument, so it
                ' has to run after all four are assigned above.
                oDocument.SetDocumentName()
                Try
                    ' Formatting to "dd MMM yyyy" and converting back keeps only the day and drops
                    ' the time of day. If either step fails, for example on a null, the property
                    ' keeps its default value.
                    oDocument.DiaryDate = CType(Format(oRow("DiaryDate"), "dd MMM yyyy"), Date)
                Catch
                End Try
                Try
                    oDocument.DocumentDate = CType(Format(oRow("DocumentDate"), "dd MMM yyyy"), Date)
                Catch
                End Try
                oDocument.DocumentClassDescription = oRow("DocumentClassDescription").ToString
                oDocument.EmailFrom = oRow("EMAILADDRESS").ToString
                oDocument.EmailTo = oRow("ADDRESSTO").ToString
                If Not IsDBNull(oRow("CurrentVersion")) Then
                    oDocument.CurrentVersion = CType(oRow("CurrentVersion"), Integer)
                Else
                    ' A null CurrentVersion defaults to 1, unlike the integer fields above, which
                    ' default to 0.
                    oDocument.CurrentVersion = 1
                End If
                ' SetSubject needs RowSubject and RowShortText, both assigned above.
                oDocument.SetSubject()
                oDocuments.Add(oDocument)
            Next

            oResDat.Dispose()
            oResDat = Nothing
        End If

        Return oDocuments
    End Function

    ''' <summary>
    ''' Builds a one-item dtSearchResults document for the given reference and reuses
    ''' GetDocumentList. A failed query, no match or more than one match all return Nothing, so
    ''' callers can't tell these cases apart.
    ''' </summary>
    Public Shared Function GetDocument(ByVal oKHD As EvlavelData.KHData, ByVal nTrackReference As Integer) As GarneRio.DocumentListItem

        '<dtSearchResults><Item><UserFields><TrackReference>46683</TrackReference></UserFields></Item></dtSearchResults>
        Dim oD As New XmlDocument
        Dim [oR] As System.Xml.XmlElement = oD.CreateElement("dtSearchResults")
        oD.AppendChild([oR])
        Dim oI As System.Xml.XmlElement = oD.CreateElement("Item")
        [oR].AppendChild(oI)
        Dim oU As System.Xml.XmlElement = oD.CreateElement("UserFields")
        oI.AppendChild(oU)
        Dim oT As System.Xml.XmlElement = oD.CreateElement("TrackReference")
        oU.AppendChild(oT)
        oT.InnerText = nTrackReference.ToString

        Dim oDocList As List(Of DocumentListItem) = Nothing
        Try
            oDocList = GetDocumentList(oKHD, oD)
        Catch
        End Try
        If oDocList Is Nothing Then Return Nothing
        If oDocList.Count <> 1 Then Return Nothing

        Return oDocList(0)

    End Function

    ''' <summary>
    ''' Returns a dtSearchResults document with one Item per flagged row, or Nothing when the
    ''' connection, the flag query, the XML setup or the diary lookup fails, or when no rows are
    ''' flagged. The flag rows must supply the columns TRACKREFERENCE, FILEPATH, id, User1, User2,
    ''' User3, OldRef and YourRef, which are read below.
    ''' </summary>
    Public Shared Function GetDocumentsToProcess() As System.Xml.XmlDocument

        Dim oDocumentsToProcess As New List(Of DocumentListItem)
        Dim oKHD As EvlavelData.KHData
        oKHD = GetConnection()
        If oKHD Is Nothing Then
            Return Nothing
        End If

        Dim oDocList As List(Of DocumentListItem)


        Dim oDT As System.Data.DataTable = Nothing
        Dim sSQLErrorMessage As String = ""
        Try
            ' The error text gathered in sSQLErrorMessage is written to the event log along with
            ' the exception.
            oDT = FillDataSetStayConnected(oKHD, "SetReindexingFlag", sSQLErrorMessage, "", "5000").Tables(0)

        Catch ex As Exception
            Try
                oKHD.Dispose()
            Catch
            End Try
            oKHD = Nothing
            WriteEventLogEntry("GarneRio: Error Reading Documents to Process" & vbNewLine & vbNewLine & sSQLErrorMessage & vbNewLine & vbNewLine & ex.ToString() & vbNewLine & ex.Message, EventLogEntryType.Error)
            Return Nothing
        End Try
        If oDT Is Nothing Then
            Try
                oKHD.Dispose()
            Catch
            End Try
            oKHD = Nothing
            WriteEventLogEntry("GarneRio: No Data Set Returned for Documents to Process", EventLogEntryType.Error)
            Return Nothing
        End If
        ' No flagged rows is logged as Information, not as an error, but the caller still receives
        ' Nothing, the same as on failure.
        If oDT.Rows.Count = 0 Then
            Try
                oDT.Dispose()
            Catch
            End Try
            oDT = Nothing
            Try
                oKHD.Dispose()
            Catch
            End Try
            oKHD = Nothing
            WriteEventLogEntry("GarneRio: No Data Returned for Documents to Process", EventLogEntryType.Information)
            Return Nothing
        End If
        Dim oD As XmlDocument = Nothing
        Dim oI As XmlElement = Nothing
        Try
            oD = New XmlDocument
            oI = oD.CreateElement("dtSearchResults")
            oD.AppendChild(oI)
        Catch ex As Exception
            WriteEventLogEntry("GarneRio: GetDocumentsToProcess Could not create XML Document" & vbNewLine & vbNewLine & ex.ToString() & vbNewLine & ex.Message, EventLogEntryType.Error)
            Return Nothing
        End Try


        Dim oIt As XmlElement
        Dim oU As XmlElement
        Dim oT As XmlElement

        ' The first pass builds only the TrackReference shape that GetDocumentList reads, so that
        ' it can fetch the diary details.
        For Each oRow As System.Data.DataRow In oDT.Rows
            oIt = oD.CreateElement("Item")
            oI.AppendChild(oIt)
            oU = oD.CreateElement("UserFields")
            oIt.AppendChild(oU)
            oT = oD.CreateElement("TrackReference")
            oU.AppendChild(oT)
            oT.InnerText = oRow("TRACKREFERENCE").ToString
        Next

        oDocList = Nothing
        Try
            oDocList = GetDocumentList(oKHD, oD)
        Catch
        End Try
        ' If the lookup fails, nothing is processed and the flagged rows stay queued for the next run.
        If oDocList Is Nothing Then
            oKHD.Dispose()
            Return Nothing
        End If
        oDocumentsToProcess = oDocList


        ' The second document is rebuilt from the same oDT rows, so each flagged row gets an Item
        ' even when the diary lookup returned nothing for it.
        oD = New XmlDocument
        oI = oD.CreateElement("dtSearchResults")
        oD.AppendChild(oI)

        Dim oP As XmlElement

        For Each oRow As System.Data.DataRow In oDT.Rows
            oIt = oD.CreateElement("Item")
            oI.AppendChild(oIt)
            oU = oD.CreateElement("UserFields")
            oIt.AppendChild(oU)
            oT = oD.CreateElement("TrackReference")
            oU.AppendChild(oT)
            oT.InnerText = oRow("TRACKREFERENCE").ToString
            oP = oD.CreateElement("FilePath")
            oU.AppendChild(oP)
            oP.InnerText = oRow("FILEPATH").ToString
            oP = oD.CreateElement("id")
            oU.AppendChild(oP)
            ' A null id, or an empty user or reference value, still produces its element, left
            ' empty, so every Item has the same set of children.
            If Not IsDBNull(oRow("id")) Then oP.InnerText = oRow("id").ToString
            oP = oD.CreateElement("User1")
            oU.AppendChild(oP)
            If Not String.IsNullOrEmpty(oRow("User1").ToString) Then oP.InnerText = oRow("User1").ToString
            oP = oD.CreateElement("User2")
            oU.AppendChild(oP)
            If Not String.IsNullOrEmpty(oRow("User2").ToString) Then oP.InnerText = oRow("User2").ToString
            oP = oD.CreateElement("User3")
            oU.AppendChild(oP)
            If Not String.IsNullOrEmpty(oRow("User3").ToString) Then oP.InnerText = oRow("User3").ToString
            oP = oD.CreateElement("OldRef")
            oU.AppendChild(oP)
            If Not String.IsNullOrEmpty(oRow("OldRef").ToString) Then oP.InnerText = oRow("OldRef").ToString
            oP = oD.CreateElement("YourRef")
            oU.AppendChild(oP)
            If Not String.IsNullOrEmpty(oRow("YourRef").ToString) Then oP.InnerText = oRow("YourRef").ToString
            oP = oD.CreateElement("ACTION")
            oU.AppendChild(oP)
            ' Every item starts as DELETE. Only the loop below can change it to INDEX.
            oP.InnerText = "DELETE"
        Next

        ' Diary records drive the upgrade to INDEX. Flagged rows with no diary record, or whose
        ' file is gone, remain DELETE.
        For Each oD1 As DocumentListItem In oDocumentsToProcess
            Dim bExists As Boolean = False
            Try
                ' A missing, empty or inaccessible path counts as absent.
                bExists = IO.File.Exists(oD1.FilePath)
            Catch

            End Try
            If bExists Then
                ' Both the reference and the path must equal the flagged row's values as exact
                ' strings, since XPath comparison is case-sensitive. For example, reference 46683
                ' with "C:\a.doc" does not match a row holding "c:\A.doc", and that row stays
                ' DELETE. If several items match, the first in document order is used.
                Dim oUItmSearch As XmlElement = oI.SelectSingleNode("Item[UserFields/TrackReference=""" & oD1.TrackReference.ToString & """][UserFields/FilePath=""" & oD1.FilePath & """]")
                If oUItmSearch IsNot Nothing Then
                    Dim oFi As New System.IO.FileInfo(oD1.FilePath)
                    oU = oUItmSearch.SelectSingleNode("UserFields")
                    oP = oU.SelectSingleNode("ACTION")
                    oP.InnerText = "INDEX"
                    oP = oD.CreateElement("ClientCode")
                    oU.AppendChild(oP)
                    If Not String.IsNullOrEmpty(oD1.ClientCode) Then oP.InnerText = oD1.ClientCode
                    oP = oD.CreateElement("ClientDescription")
                    oU.AppendChild(oP)
                    If Not String.IsNullOrEmpty(oD1.ClientDescription) Then oP.InnerText = oD1.ClientDescription
                    oP = oD.CreateElement("MatterCode")
                    oU.AppendChild(oP)
                    If Not String.IsNullOrEmpty(oD1.MatterCode) Then oP.InnerText = oD1.MatterCode
                    oP = oD.CreateElement("MatterDescription")
                    oU.AppendChild(oP)
                    If Not String.IsNullOrEmpty(oD1.MatterDescription) Then oP.InnerText = oD1.MatterDescription
                    oP = oD.CreateElement("DocumentClass")
                    oU.AppendChild(oP)
                    If Not String.IsNullOrEmpty(oD1.DocumentClass) Then oP.InnerText = oD1.DocumentClass
                    oP = oD.CreateElement("DocumentClassDescription")
                    oU.AppendChild(oP)
                    If Not String.IsNullOrEmpty(oD1.DocumentClassDescription) Then oP.InnerText = oD1.DocumentClassDescription
                    oP = oD.CreateElement("DocumentType")
                    oU.AppendChild(oP)
                    If Not String.IsNullOrEmpty(oD1.DocumentType) Then oP.InnerText = oD1.DocumentType
                    oP = oD.CreateElement("EmailFrom")
                    oU.AppendChild(oP)
                    If Not String.IsNullOrEmpty(oD1.EmailFrom) Then oP.InnerText = oD1.EmailFrom
                    oP = oD.CreateElement("EmailTo")
                    oU.AppendChild(oP)
                    If Not String.IsNullOrEmpty(oD1.EmailTo) Then oP.InnerText = oD1.EmailTo
                    oP = oD.CreateElement("EmailSource")
                    oU.AppendChild(oP)
                    If Not String.IsNullOrEmpty(oD1.Source) Then oP.InnerText = oD1.Source
                    oP = oD.CreateElement("EmailSubject")
                    oU.AppendChild(oP)
                    If Not String.IsNullOrEmpty(oD1.Subject) Then oP.InnerText = oD1.Subject
                    oP = oD.CreateElement("DocumentName")
                    oU.AppendChild(oP)
                    If Not String.IsNullOrEmpty(oD1.DocumentName) Then oP.InnerText = oD1.DocumentName
                    oP = oD.CreateElement("DocumentCreateDate")
                    oU.AppendChild(oP)
                    ' FileInfo times are local times. This format contains no markup characters,
                    ' so assigning it as InnerXml yields plain text.
                    oP.InnerXml = oFi.CreationTime.ToString("yyyy-MM-dd HH:mm:ss")
                    oP = oD.CreateElement("DocumentModifyDate")
                    oU.AppendChild(oP)
                    oP.InnerXml = oFi.LastWriteTime.ToString("yyyy-MM-dd HH:mm:ss")
                    oP = oD.CreateElement("DocumentAccessDate")
                    oU.AppendChild(oP)
                    oP.InnerXml = oFi.LastAccessTime.ToString("yyyy-MM-dd HH:mm:ss")
                End If
            End If
        Next

        Try
            oDT.Dispose()
        Catch
        End Try
        oDT = Nothing
        Try
            oKHD.Dispose()
        Catch
        End Try
        oKHD = Nothing
        ' The returned document is the second one, which carries the ACTION values, not the lookup
        ' document built first.
        Return oD
    End Function


    ''' <summary>
    ''' The lookup is case-insensitive through ToUpper, so "docx" and "DOCX" both give "Document". A
    ''' Nothing input, an empty string or an unlisted extension gives "Unknown".
    ''' </summary>
    Public Shared Function GetDocumentTypeFromFileType(ByVal sFileType As String) As String
        If sFileType Is Nothing Then Return "Unknown"

        Select Case sFileType.ToUpper()
            Case "BMP", "GIF", "G3N", "JPG", "JPEG", "JPE", "PNG", "TIF", "TIFF"
                Return "Image"
            Case "MOV", "MP4", "MPG", "MPEG", "AVI", "WMV", "SWF"
                Return "Multimedia"
            Case "MP3", "3GP", "WAV", "WMA", "OGG", "FLAC"
                Return "Audio"
            Case "HTML", "HTM", "XML"
                Return "Web Page"
            Case "XLS", "XLSX", "CSV", "ODS"
                Return "Spreadsheet"
            Case "MSG", "EML"
                Return "E-Mail"
            Case "DOC", "DOCX", "RTF", "INI", "TXT", "ODT"
                Return "Document"
            Case "PDF"
                Return "PDF"
            Case "PPT", "PPTX", "ODP"
                Return "Presentation"
            Case Else
                Return "Unknown"
        End Select

    End Function

    Private Sub SetDocumentName()
        ' Only a source containing "e-mail" in any case, combined with the MSG type, uses the
        ' subject as the name. Both operands of And are evaluated, so Source and DocumentType must
        ' be non-Nothing, which GetDocumentList ensures through ToString.
        If Me.Source.ToLower.IndexOf("e-mail") > -1 And Me.DocumentType.ToUpper = "MSG" Then
            If Me.RowSubject = "" Then
                Me.DocumentName = Me.RowDocument
            Else
                Me.DocumentName = Me.RowSubject
            End If
        Else
            Me.DocumentName = Me.RowDocument
        End If

    End Sub

    Private Sub SetSubject()
        ' The subject falls back to the short text only when RowSubject is empty.
        If Me.RowSubject = "" Then
            Me.Subject = Me.RowShortText
            Try
                ' Text is first capped at 120 characters. The loop then cuts at the last space
                ' while that space sits beyond index 99, which ends at the earliest space past
                ' index 99. For example, with spaces at 90, 105 and 110, it cuts to 110 and then
                ' to 105, giving 105 characters. If there is no space past index 99, up to 120
                ' characters remain. A Nothing short text throws, and the exception is swallowed,
                ' leaving Subject as Nothing.
                If Me.Subject.Length > 120 Then
                    Me.Subject = Me.Subject.Substring(0, 120)
                End If
                Do While Me.Subject.LastIndexOf(" ") > 99
                    Me.Subject = Me.Subject.Substring(0, Me.Subject.LastIndexOf(" "))
                Loop
            Catch
            End Try
        Else
            Me.Subject = Me.RowSubject
        End If
    End Sub

End Class
