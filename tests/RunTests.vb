Imports System.IO

''' <summary>GarneRio's run as a whole: the rebuild request and a database it can't reach.</summary>
Public Class RunTests

    <Fact> Public Sub RebuildRequestedEmptiesTheIndexFolderOnlyWhenSet()
        Using oWorld As New Harness
            ' Index is joined with & and no separator, so it must already end with one.
            File.WriteAllText(oWorld.Index & "segments.gen", "x")
            Directory.CreateDirectory(oWorld.Index & "HomeDir")
            File.WriteAllText(oWorld.Index & "HomeDir/old.txt", "x")

            ' Without RebuildRequested the run leaves the index folder's files and subfolders
            ' alone.
            Assert.Equal(0, oWorld.RunGarneRio())
            Assert.True(File.Exists(oWorld.Index & "segments.gen"))
            Assert.True(File.Exists(oWorld.Index & "HomeDir/old.txt"))

            oWorld.Exec("UPDATE ky_Settings SET RebuildRequested = 1")
            Assert.Equal(0, oWorld.RunGarneRio())
            Assert.Contains("GarneRio: Rebuild Requested", oWorld.Log())
            ' After a requested rebuild the top-level files are gone. HomeDir itself survives but
            ' is emptied.
            Assert.Empty(Directory.GetFiles(oWorld.Index))
            Assert.Empty(Directory.GetFileSystemEntries(oWorld.Index & "HomeDir"))
        End Using
    End Sub

    <Fact> Public Sub EachStepGivesUpWhenTheDatabaseCantBeReached()
        Using oWorld As New Harness
            ' Nothing listens on port 1, so every connection attempt fails quickly.
            oWorld.Connection = "Server=127.0.0.1;Port=1;User ID=kh;Password=kh;Database=" & oWorld.Database
            Assert.Equal(0, oWorld.RunGarneRio())
            Dim oLog As List(Of String) = oWorld.Log()
            Assert.Contains(oLog, Function(s) s.StartsWith("GarneRio: Error Connecting to Evlavel."))
            Assert.Contains("GarneRio: No Evlavel Index Defined!", oLog)
            Assert.Contains("GarneRio couldn't connect to database:", oLog)
            Assert.Contains("GarneRio: Updating Message Hashes failed, see previous messages", oLog)
            ' Even with every database step failing, the run reaches its last step, logs it as the
            ' final line and exits with 0.
            Assert.Equal("GarneRio: Updating Message Hashes - end", oLog.Last())
            Assert.DoesNotContain(oLog, Function(s) s.Contains("Unhandled Exception"))
        End Using
    End Sub

End Class
