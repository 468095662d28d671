' Stand-in for the maker's wrapper (KHDTSearch) of a commercial full-text engine and document
' converter, which can't be had: the index is kept by Lucene.Net, in the index folder itself,
' and Converter reads plain text and the XML parts of zip-based Office and OpenDocument files.
Imports Lucene.Net.Analysis.Standard
Imports Lucene.Net.Documents
Imports Lucene.Net.Index
Imports Lucene.Net.Store
Imports Lucene.Net.Util

Namespace Global.KHDTSearch

    Public Class cServer
        ''' <summary>Each call names the index folder it works on.</summary>
        Public Sub New(ByVal sIndexPath As String)
        End Sub

        ''' <summary>
        ''' Opens the index in sIndexPath, making an empty one when there is none. False when it
        ''' can't be opened.
        ''' </summary>
        Public Function CheckIndex(ByVal sIndexPath As String) As Boolean
            Return Write(sIndexPath, Nothing)
        End Function

        ''' <summary>
        ''' Adds each element as one document keyed by DocName, replacing an earlier one of the
        ''' same DocName. The file's text is the searchable content; a file the Converter can't
        ''' read is indexed by its fields alone.
        ''' </summary>
        Public Function StoreDS(ByVal sIndexPath As String, ByVal oDS As clsDS) As Boolean
            Return Write(sIndexPath,
                Sub(oWriter)
                    For Each oElement As clsDSElement In oDS.Elements
                        Dim oDoc As New Document()
                        oDoc.Add(New StringField("DocName", oElement.DocName, Field.Store.YES))
                        oDoc.Add(New StoredField("DocDisplayName", If(oElement.DocDisplayName, "")))
                        oDoc.Add(New StoredField("DocCreatedDate", If(oElement.DocCreatedDate, "")))
                        oDoc.Add(New StoredField("DocModifiedDate", If(oElement.DocModifiedDate, "")))
                        For Each oField As KeyValuePair(Of String, String) In oElement.DocFields
                            oDoc.Add(New StoredField(oField.Key, oField.Value))
                        Next
                        Try
                            Using oConverter As New Converter
                                oConverter.InputFile = oElement.DocName
                                oConverter.OutputFormat = 202
                                oConverter.OutputToString = True
                                oConverter.Execute()
                                oDoc.Add(New TextField("Content", oConverter.OutputString, Field.Store.NO))
                            End Using
                        Catch ex As Exception
                        End Try
                        oWriter.UpdateDocument(New Term("DocName", oElement.DocName), oDoc)
                    Next
                End Sub)
        End Function

        ''' <summary>
        ''' Removes the documents whose DocName is a line of the file sListFile.
        ''' </summary>
        Public Function DeleteList(ByVal sIndexPath As String, ByVal sListFile As String) As Boolean
            Return Write(sIndexPath,
                Sub(oWriter)
                    For Each sDocName As String In IO.File.ReadAllLines(sListFile)
                        If sDocName <> "" Then oWriter.DeleteDocuments(New Term("DocName", sDocName))
                    Next
                End Sub)
        End Function

        ''' <summary>
        ''' Opens the index in sIndexPath (an empty one when there is none), lets oWork change it,
        ''' then commits. False when any of it fails.
        ''' </summary>
        Private Function Write(ByVal sIndexPath As String, ByVal oWork As Action(Of IndexWriter)) As Boolean
            Try
                Dim oConfig As New IndexWriterConfig(LuceneVersion.LUCENE_48, New StandardAnalyzer(LuceneVersion.LUCENE_48))
                oConfig.OpenMode = OpenMode.CREATE_OR_APPEND
                Using oWriter As New IndexWriter(FSDirectory.Open(sIndexPath), oConfig)
                    If oWork IsNot Nothing Then oWork(oWriter)
                    oWriter.Commit()
                End Using
                Return True
            Catch
                Return False
            End Try
        End Function
    End Class

    Public Class clsDS
        Friend ReadOnly Elements As New List(Of clsDSElement)

        Public Sub AddElement(ByVal oElement As clsDSElement)
            Elements.Add(oElement)
        End Sub

        Public Function ElmCount() As Integer
            Return Elements.Count
        End Function

        Public Sub TerminateClass()
            Elements.Clear()
        End Sub
    End Class

    Public Class clsDSElement
        Public Property DocName As String
        Public Property DocDisplayName As String
        Public Property DocCreatedDate As String
        Public Property DocModifiedDate As String
        Friend ReadOnly DocFields As New List(Of KeyValuePair(Of String, String))

        Public Sub AddDocField(ByVal sName As String, ByVal sValue As String)
            DocFields.Add(New KeyValuePair(Of String, String)(sName, sValue))
        End Sub
    End Class

    ''' <summary>
    ''' Reads the text of InputFile into OutputString: a .txt file as it is, a zip-based Office Open
    ''' XML or OpenDocument file as the text of its XML parts. Any other format throws
    ''' NotSupportedException.
    ''' </summary>
    Public Class Converter
        Implements IDisposable

        Public Property InputFile As String
        Public Property OutputFormat As Integer
        Public Property OutputToString As Boolean
        Public Property OutputString As String

        Public Sub Execute()
            Dim aHead(3) As Byte
            Using oStream As IO.FileStream = IO.File.OpenRead(InputFile)
                oStream.Read(aHead, 0, 4)
            End Using
            If aHead(0) = &H50 AndAlso aHead(1) = &H4B AndAlso aHead(2) = 3 AndAlso aHead(3) = 4 Then
                Dim oText As New Text.StringBuilder
                Using oZip As IO.Compression.ZipArchive = IO.Compression.ZipFile.OpenRead(InputFile)
                    For Each oEntry As IO.Compression.ZipArchiveEntry In oZip.Entries
                        If oEntry.FullName.EndsWith(".xml", StringComparison.OrdinalIgnoreCase) Then
                            Using oReader As Xml.XmlReader = Xml.XmlReader.Create(oEntry.Open())
                                While oReader.Read()
                                    If oReader.NodeType = Xml.XmlNodeType.Text Then oText.Append(oReader.Value).Append(" ")
                                End While
                            End Using
                        End If
                    Next
                End Using
                OutputString = oText.ToString
            ElseIf IO.Path.GetExtension(InputFile).ToUpper = ".TXT" Then
                OutputString = IO.File.ReadAllText(InputFile)
            Else
                Throw New NotSupportedException("Cannot convert " & InputFile)
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
