' Stand-in for the maker's data library (EvlavelData.KHData), which can't be had: a small
' replacement on MariaDB through MySqlConnector, with only the members the programs call.
' The connection string comes from the environment variable KHDATA_CONNECTION.
Imports MySqlConnector

Namespace Global.EvlavelData
    Public Class KHData
        Implements IDisposable

        Private moConnection As MySqlConnection
        Private msConnection As String = ""
        Private mnErrorCode As Integer = 0
        Private msError As String = ""

        Public Sub New()
            Try
                msConnection = Environment.GetEnvironmentVariable("KHDATA_CONNECTION")
                moConnection = New MySqlConnection(msConnection)
                moConnection.Open()
            Catch ex As Exception
                SetError(ex)
            End Try
        End Sub

        Public ReadOnly Property KHErrorCode As Integer
            Get
                Return mnErrorCode
            End Get
        End Property

        Public Function KHError() As String
            Return msError
        End Function

        Public Function KeyhouseServer() As String
            Return ConnectionPart("Server")
        End Function

        Public Function KeyhouseDatabase() As String
            Return ConnectionPart("Database")
        End Function

        Public Function KeyhouseConsole() As String
            Return Environment.MachineName
        End Function

        Public Function KeyhouseExePath() As String
            Return Reflection.Assembly.GetEntryAssembly().Location
        End Function

        Public Function FillDataSet(ByVal sSQL As String, ByVal bStayConnected As Boolean) As DataSet
            Return FillDataSet(sSQL, Nothing, bStayConnected)
        End Function

        ''' <summary>
        ''' Runs sSQL with the parameters' values bound by position to its ? markers. An error sets
        ''' KHErrorCode and KHError and returns Nothing.
        ''' </summary>
        Public Function FillDataSet(ByVal sSQL As String, ByVal aParams() As System.Data.OleDb.OleDbParameter, ByVal bStayConnected As Boolean) As DataSet
            mnErrorCode = 0
            msError = ""
            Try
                Using oCommand As New MySqlCommand(sSQL, moConnection)
                    If aParams IsNot Nothing Then
                        For Each oParam As System.Data.OleDb.OleDbParameter In aParams
                            oCommand.Parameters.Add(New MySqlParameter With {.Value = oParam.Value})
                        Next
                    End If
                    Dim oDS As New DataSet
                    Using oAdapter As New MySqlDataAdapter(oCommand)
                        oAdapter.Fill(oDS)
                    End Using
                    Return oDS
                End Using
            Catch ex As Exception
                SetError(ex)
                Return Nothing
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If moConnection IsNot Nothing Then moConnection.Dispose()
            moConnection = Nothing
        End Sub

        Private Sub SetError(ByVal ex As Exception)
            Dim oMySqlEx As MySqlException = TryCast(ex, MySqlException)
            mnErrorCode = If(oMySqlEx IsNot Nothing AndAlso oMySqlEx.Number <> 0, oMySqlEx.Number, -1)
            msError = ex.Message
        End Sub

        Private Function ConnectionPart(ByVal sKey As String) As String
            Try
                Dim oBuilder As New MySqlConnectionStringBuilder(msConnection)
                Return oBuilder(sKey).ToString
            Catch
                Return ""
            End Try
        End Function
    End Class
End Namespace
