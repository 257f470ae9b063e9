''' <summary>
''' Builds a DELETE statement for the table, followed by the base WHERE clause, or none without
''' filters.
''' </summary>
Public Class SQLDeleteBuilder
    Inherits SQLBaseBuilder
    Public Sub New(ByVal strTableName As String)
        MyBase.New(strTableName)
    End Sub

    Public Overrides Function ToString() As String
        Return "DELETE FROM " & Me.m_TableName & " " & Me.WhereStatement
    End Function
End Class
