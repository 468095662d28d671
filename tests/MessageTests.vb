Imports System.IO
Imports OpenMcdf

''' <summary>GarneRio's Outlook message jobs: message hashes and message text in the diary.</summary>
Public Class MessageTests

    ''' <summary>Writes an Outlook message: a compound file with the class, subject, body and submit time.</summary>
    Private Shared Sub WriteMessage(ByVal sPath As String, ByVal sSubject As String, ByVal sBody As String, ByVal dSent As Date)
        ' The array is 48 bytes. Bytes 0 to 31 stay zero. A single property entry follows: its tag
        ' at 32, a four-byte value at 36 and the eight-byte submit time at 40.
        Dim aProperties(47) As Byte
        BitConverter.GetBytes(&H390040).CopyTo(aProperties, 32)
        BitConverter.GetBytes(6).CopyTo(aProperties, 36)
        ' The sent time is stored as a UTC file time, so the Kind of dSent decides what is
        ' written.
        BitConverter.GetBytes(dSent.ToFileTimeUtc()).CopyTo(aProperties, 40)
        Using oRoot As RootStorage = RootStorage.Create(sPath)
            ' Each string is written as UTF-16, one stream per property, into the root storage of
            ' the compound file.
            For Each oStream As KeyValuePair(Of String, Byte()) In {
                    New KeyValuePair(Of String, Byte())("__substg1.0_001A001F", Text.Encoding.Unicode.GetBytes("IPM.Note")),
                    New KeyValuePair(Of String, Byte())("__substg1.0_0037001F", Text.Encoding.Unicode.GetBytes(sSubject)),
                    New KeyValuePair(Of String, Byte())("__substg1.0_1000001F", Text.Encoding.Unicode.GetBytes(sBody)),
                    New KeyValuePair(Of String, Byte())("__properties_version1.0", aProperties)}
                Using oWriter As CfbStream = oRoot.CreateStream(oStream.Key)
                    oWriter.Write(oStream.Value, 0, oStream.Value.Length)
                End Using
            Next
        End Using
    End Sub

    <Fact> Public Sub MessagesGetTheHashOfTheirNormalisedTextAndMissingOnesAreFlaggedDeleted()
        Using oWorld As New Harness
            ' The body mixes line breaks, bracketed mailto and web links and an inline image tag.
            ' The fixed hash below therefore depends on how GarneRio normalises all of them.
            WriteMessage(oWorld.AddDiary(50, "50.msg"), "Meeting notes",
                         "Hello Team," & vbCrLf & "See <mailto:ann@example.com> and <http://example.com/a?b=1>." & vbCrLf & "<img src=""cid:image001.png@01D9""> end!",
                         New Date(2026, 3, 4, 5, 6, 7, DateTimeKind.Utc))
            ' No content is given here, and the test expects this row to end up flagged Deleted as
            ' a missing file.
            oWorld.AddDiary(51, "51.msg")
            ' Plain text under a .msg name cannot be read as a compound file. It should log a read
            ' error and leave DATHash null.
            oWorld.AddDiary(52, "52.msg", "not a message")

            Assert.Equal(0, oWorld.RunGarneRio())
            Dim oHashed As DataRow = oWorld.Rows("SELECT DATHash, SentDate FROM ky_Diary WHERE TrackReference = 50").Rows(0)
            Assert.Equal("4e05ad7fff25d9be48e7b8e2cf6dd7f1", oHashed("DATHash").ToString())
            ' The expected value has no Kind but the same clock fields as the UTC time written, so
            ' SentDate holds the UTC wall-clock time unconverted.
            Assert.Equal(New Date(2026, 3, 4, 5, 6, 7), CDate(oHashed("SentDate")))
            Assert.Equal(1, CInt(oWorld.Rows("SELECT Deleted FROM ky_Diary WHERE TrackReference = 51").Rows(0)(0)))
            Assert.True(IsDBNull(oWorld.Rows("SELECT DATHash FROM ky_Diary WHERE TrackReference = 52").Rows(0)(0)))
            Assert.Contains(oWorld.Log(), Function(s) s.StartsWith("GarneRio Error reading message file") AndAlso s.Contains("52.msg"))

            Assert.Equal(0, oWorld.RunGarneRio())
            ' After the second run the log holds exactly one missing-file line. If the log keeps
            ' both runs, the row flagged Deleted was not reported again.
            Assert.Single(oWorld.Log(), Function(s) s.StartsWith("GarneRio File does not exist, cannot be hashed"))
        End Using
    End Sub

    <Fact> Public Sub AChangedMessageGetsItsBodyAsDiaryText()
        Using oWorld As New Harness
            WriteMessage(oWorld.AddDiary(60, "60.msg"), "Subject", "The body of the message", Date.UtcNow)
            Assert.Equal(0, oWorld.RunGarneRio())
            ' TrimEnd drops any trailing whitespace the stored text may carry, so only the body
            ' words are compared.
            Assert.Equal("The body of the message", oWorld.Rows("SELECT DocumentText FROM ky_Diary WHERE TrackReference = 60").Rows(0)(0).ToString().TrimEnd())
        End Using
    End Sub

End Class
