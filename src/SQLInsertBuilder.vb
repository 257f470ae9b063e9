''' <summary>
''' Builds an INSERT statement listing the set field names and their stored values in matching
''' order.
''' </summary>
Public Class SQLInsertBuilder
    Inherits SQLBaseBuilder
    Public Sub New(ByVal strTableName As String)
        MyBase.New(strTableName)
    End Sub

    Public Overrides Function ToString() As String
        Return "INSERT INTO " & Me.m_TableName & " (" & Me.FieldList & ") VALUES (" & Me.ValueList & ")"
    End Function

End Class
