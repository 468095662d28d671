Imports System.IO
Imports Lucene.Net.Index
Imports Lucene.Net.Search

''' <summary>GarneRio's two index jobs: the reindexing queue and the diary text.</summary>
Public Class IndexTests

    ''' <summary>
    ''' TermQuery matches one exact term without analysis. DocName values are whole paths, and
    ''' Content tokens are lower-cased words, so "bravo" matches the letter's text. At most ten hits
    ''' are returned.
    ''' </summary>
    Private Shared Function Find(ByVal oWorld As Harness, ByVal sField As String, ByVal sValue As String) As List(Of Lucene.Net.Documents.Document)
        Using oReader As DirectoryReader = DirectoryReader.Open(Lucene.Net.Store.FSDirectory.Open(oWorld.Index))
            Dim oSearcher As New IndexSearcher(oReader)
            Return oSearcher.Search(New TermQuery(New Term(sField, sValue)), 10).ScoreDocs.Select(Function(h) oSearcher.Doc(h.Doc)).ToList()
        End Using
    End Function

    <Fact> Public Sub QueuedDocumentsAreIndexedWithTheirFieldsAndGoneOnesRemoved()
        Using oWorld As New Harness
            Dim sLetter As String = oWorld.AddDiary(42, "42.txt", "alpha bravo charlie")
            oWorld.Exec("UPDATE ky_Diary SET Document = 'Letter 42', ShortText = @p0 WHERE TrackReference = 42", String.Concat(Enumerable.Repeat("abcd ", 26)))
            ' The .msg file holds plain text, not an Outlook message. Its display name is expected
            ' from the Subject column rather than from the file.
            Dim sMessage As String = oWorld.AddDiary(43, "43.msg", "not converted")
            oWorld.Exec("UPDATE ky_Diary SET DocumentSource = 'E-mail', Subject = 'Hello subject' WHERE TrackReference = 43")
            Dim sGone As String = oWorld.AddDiary(44, "44.txt", "delta echo")
            For Each sPath As String In {sLetter, sMessage, sGone}
                oWorld.Exec("CALL ky_NETSPSetReindexingFlag(@p0, '1')", sPath)
            Next

            Assert.Equal(0, oWorld.RunGarneRio())
            ' Without ORDER BY the row order is not fixed, but all three expected values are
            ' equal.
            Assert.Equal({"INDEXED", "INDEXED", "INDEXED"}, oWorld.Rows("SELECT Status FROM ky_ReindexQueue").AsEnumerable().Select(Function(r) r(0).ToString()))
            Dim oLetter As Lucene.Net.Documents.Document = Assert.Single(Find(oWorld, "Content", "bravo"))
            Assert.Equal(sLetter, oLetter.Get("DocName"))
            ' The client code is expected to be the matter "ABC/0012" up to its slash.
            Assert.Equal("ABC", oLetter.Get("ClientCode"))
            Assert.Equal(String.Join(" ", Enumerable.Repeat("abcd", 21)), oLetter.Get("EmailSubject"))
            Assert.Equal("Letter 42", oLetter.Get("DocumentDisplayName"))
            Assert.Equal("TXT", oLetter.Get("DocumentType"))
            Assert.Equal(File.GetLastWriteTimeUtc(sLetter).ToString("yyyy-MM-dd HH:mm:ss"), oLetter.Get("DocumentModifyDate"))
            Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d$", oLetter.Get("DocumentCreateDate"))
            Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d$", oLetter.Get("DocumentAccessDate"))
            Dim oMessage As Lucene.Net.Documents.Document = Assert.Single(Find(oWorld, "DocName", sMessage))
            Assert.Equal("Hello subject", oMessage.Get("DocumentDisplayName"))
            Assert.Single(Find(oWorld, "DocName", sGone))

            File.Delete(sGone)
            oWorld.Exec("CALL ky_NETSPSetReindexingFlag(@p0, '1')", sGone)
            Assert.Equal(0, oWorld.RunGarneRio())
            ' The three earlier flags made queue rows 1 to 3, so this re-flag is row 4.
            Assert.Equal("DELETED", oWorld.Rows("SELECT Status FROM ky_ReindexQueue WHERE id = 4").Rows(0)(0).ToString())
            Assert.Empty(Find(oWorld, "DocName", sGone))
            Assert.Single(Find(oWorld, "DocName", sLetter))
            ' Exactly one indexing entry across both runs means the second run, which only removed
            ' a document, logged none.
            Assert.Single(oWorld.Log(), Function(s) s.StartsWith("GarneRio: Indexing succeeded"))
            Assert.Contains(oWorld.Log(), Function(s) s.StartsWith("GarneRio: Deletion succeeded") AndAlso s.EndsWith(sGone))

            ' A failed detail lookup leaves the queued documents pending and in the index.
            oWorld.Exec("DROP PROCEDURE ky_NETSPGetAllDocumentsIM")
            oWorld.Exec("CALL ky_NETSPSetReindexingFlag(@p0, '1')", sLetter)
            Assert.Equal(0, oWorld.RunGarneRio())
            ' Row 5 is the queue entry made by the re-flag just above.
            Assert.Equal("PENDING", oWorld.Rows("SELECT Status FROM ky_ReindexQueue WHERE id = 5").Rows(0)(0).ToString())
            Assert.Single(Find(oWorld, "DocName", sLetter))
        End Using
    End Sub

    Private Shared Function Diary(ByVal oWorld As Harness, ByVal nTrackReference As Integer) As DataRow
        ' ToString on a DBNull gives "", so the tests' text checks accept either NULL or an empty
        ' string.
        Return oWorld.Rows("SELECT DocumentText, CreatedDate, AccessDate, ModifyDate FROM ky_Diary WHERE TrackReference = @p0", nTrackReference).Rows(0)
    End Function

    <Fact> Public Sub ChangedDiaryFilesGetTheirTextAndDatesOnce()
        Using oWorld As New Harness
            Dim sText As String = oWorld.AddDiary(1, "1.txt", "plain words")
            ' No text is given, so no file is written here; the zip made below becomes the file.
            ' Its one entry ends in .xml, so the Converter reads its text.
            Dim sDocx As String = oWorld.AddDiary(2, "2.docx")
            Using oZip As Compression.ZipArchive = Compression.ZipFile.Open(sDocx, Compression.ZipArchiveMode.Create)
                Using oWriter As New StreamWriter(oZip.CreateEntry("word/document.xml").Open())
                    oWriter.Write("<w:document xmlns:w=""urn:w""><w:body><w:p><w:r><w:t>docx words</w:t></w:r></w:p></w:body></w:document>")
                End Using
            End Using
            ' 3.txt is never written, so its row is expected to get empty text and 1900-01-01 for
            ' every date.
            oWorld.AddDiary(3, "3.txt")

            Assert.Equal(0, oWorld.RunGarneRio())
            Assert.Equal("plain words", Diary(oWorld, 1)("DocumentText").ToString())
            Assert.Equal(File.GetLastWriteTimeUtc(sText).ToString("yyyy-MM-dd HH:mm:ss"), CDate(Diary(oWorld, 1)("ModifyDate")).ToString("yyyy-MM-dd HH:mm:ss"))
            Assert.Contains("docx words", Diary(oWorld, 2)("DocumentText").ToString())
            Assert.Equal({"", "1900-01-01", "1900-01-01", "1900-01-01"}, Diary(oWorld, 3).ItemArray.Select(Function(o) If(TypeOf o Is Date, CDate(o).ToString("yyyy-MM-dd"), o.ToString())))
            ' After a run that finished all three rows, the stored track reference is "0". The
            ' long-batch test instead expects "2".
            Assert.Equal("0", oWorld.Registry("CurrentTrackReference"))

            ' Every row gets marker text and the files are left unchanged, so the second run must
            ' not read them again.
            oWorld.Exec("UPDATE ky_Diary SET DocumentText = 'kept'")
            Assert.Equal(0, oWorld.RunGarneRio())
            Assert.Equal({"kept", "kept", "kept"}, oWorld.Rows("SELECT DocumentText FROM ky_Diary").AsEnumerable().Select(Function(r) r(0).ToString()))
        End Using
    End Sub

    <Fact> Public Sub WithoutTheFullTextIndexOnlyDatesAreStoredAndALongBatchKeepsItsPlace()
        Using oWorld As New Harness
            Dim sFirst As String = oWorld.AddDiary(1, "1.txt", "one")
            oWorld.AddDiary(2, "2.txt", "two")
            oWorld.AddDiary(3, "3.txt", "three")
            ' Only the full-text index is dropped. The DocumentText column is kept, so the program
            ' can still update the rows' dates.
            oWorld.Exec("ALTER TABLE ky_Diary DROP INDEX ftDocumentText")
            ' The setter replaces values.xml, so FulltextRead is the only value under the key
            ' before the run.
            oWorld.Registry("FulltextRead") = "1"

            Assert.Equal(0, oWorld.RunGarneRio())
            Assert.Contains("GarneRio: There is no Fulltext Index on this database", oWorld.Log())
            Assert.Equal("", Diary(oWorld, 1)("DocumentText").ToString())
            Assert.Equal(File.GetLastWriteTimeUtc(sFirst).ToString("yyyy-MM-dd HH:mm:ss"), CDate(Diary(oWorld, 1)("ModifyDate")).ToString("yyyy-MM-dd HH:mm:ss"))
            Assert.Equal("", Diary(oWorld, 2)("DocumentText").ToString())
            ' Row 3 was not reached in this run. Its date stays NULL, and CurrentTrackReference
            ' holds "2".
            Assert.True(IsDBNull(Diary(oWorld, 3)("ModifyDate")))
            Assert.Equal("2", oWorld.Registry("CurrentTrackReference"))
        End Using
    End Sub

End Class
