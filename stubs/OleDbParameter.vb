' Stand-in for System.Data.OleDb.OleDbParameter, whose ParameterName and Value do nothing under
' Mono. Compiled into each program's own source, it is used instead of the framework's class.
Namespace Global.System.Data.OleDb
    Public Class OleDbParameter
        Public Property ParameterName As String
        Public Property Value As Object
    End Class
End Namespace
