Imports Microsoft.VisualBasic

Friend Class SQLiteConnection
    Private connString As String
    Public Sub New(ByVal connString As String)
        ' Nothing or an empty string is accepted.
        Me.connString = connString
    End Sub
End Class
