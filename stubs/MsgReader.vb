' Stand-in for the maker's message reader wrapper (MsgReader.MsgReader), which can't be had: it
' hands the reading of an Outlook .msg file on to the MsgReader package. The file is read from a
' copy in the TempGuid folder under the temp path, which ClearTempFiles removes.
Namespace Global.MsgReader
    Public Class MsgReader
        Private msCopy As String

        ''' <summary>The folder, relative to the temp path, for the files this reader writes.</summary>
        Public Property TempGuid As String
        Public ReadOnly Property Subject As String
        ''' <summary>The plain-text body.</summary>
        Public ReadOnly Property Body As String
        Public ReadOnly Property SentOn As Date?

        ''' <summary>Turns off directory look-ups of addresses; this reader makes none.</summary>
        Public Sub NoLDAP(ByVal bNoLDAP As Boolean)
        End Sub

        ''' <summary>Reads the message; throws when sPath is not an Outlook message.</summary>
        Public Sub LoadFile(ByVal sPath As String)
            Dim sFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), TempGuid)
            IO.Directory.CreateDirectory(sFolder)
            msCopy = IO.Path.Combine(sFolder, Guid.NewGuid().ToString("N") & ".msg")
            IO.File.Copy(sPath, msCopy)
            Using oMessage As New Global.MsgReader.Outlook.Storage.Message(msCopy)
                _Subject = oMessage.Subject
                _Body = oMessage.BodyText
                _SentOn = oMessage.SentOn?.LocalDateTime
            End Using
        End Sub

        Public Sub ClearTempFiles()
            If msCopy IsNot Nothing Then IO.File.Delete(msCopy)
        End Sub
    End Class
End Namespace
