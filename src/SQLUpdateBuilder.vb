''' <summary>
''' Builds an UPDATE statement assigning each stored field its value, followed by the accumulated
''' WHERE clause.
''' </summary>
Public Class SQLUpdateBuilder
    Inherits SQLBaseBuilder
    Public Sub New(ByVal strTableName As String)
        MyBase.New(strTableName)
    End Sub

    Public Overrides Function ToString() As String
        Return "UPDATE " & Me.m_TableName & " SET " & Me.ValuePairList & " " & Me.WhereStatement
    End Function
End Class
