''' <summary>
''' Accumulates a table name, field-value pairs and WHERE conditions, and renders them as SQL
''' fragments that the Delete, Insert and Update builders join into full statements. Values given as
''' objects are formatted through DCEngine.SQLServerStr when they are stored, while the raw-SQL
''' methods store text as given. Conditions keep insertion order and are combined with AND. Fields
''' keep insertion order, so FieldList and ValueList line up position by position. Both lists
''' persist until they are cleared explicitly, so one builder can be reused with new values.
''' </summary>
Public Class SQLBaseBuilder
    Public Structure FieldValues
        Public strFieldName As String
        Public strValue As String
    End Structure
    Public Enum ComparisonOperator
        EqualTo
        NotEqualTo
        LessThan
        GreaterThan
        LessThanOrEqualTo
        GreaterThanOrEqualTo
        LikeString
    End Enum
    Friend m_TableName As String = ""
    ''' <summary>
    ''' Each field name appears at most once when it is set through SetFieldValue or
    ''' SetFieldRawSQLValue.
    ''' </summary>
    Friend m_FieldList As New List(Of FieldValues)
    Friend m_WhereList As New List(Of String)

    Public Sub ClearWhereList()
        Me.m_WhereList.Clear()
    End Sub
    Public Sub ClearFieldList()
        Me.m_FieldList.Clear()
    End Sub
    Public Sub New(ByVal strTableName As String)
        Me.m_TableName = strTableName
    End Sub
    Public Sub SetTable(ByVal strTableName As String)
        Me.m_TableName = strTableName
    End Sub
    Public Sub AddWhereAsSQLString(ByVal strSQL As String)
        Me.m_WhereList.Add(strSQL)
    End Sub
    Public Sub AddWhereFilter(ByVal strField As String, ByVal comparison As ComparisonOperator, ByVal objValue As Object)
        ' Maps each operator to its SQL text, with surrounding spaces, and defers to the string
        ' overload; for example, EqualTo with field "Id" adds "Id = " followed by the formatted
        ' value.
        Select Case comparison
            Case ComparisonOperator.EqualTo
                Me.AddWhereFilter(strField, " = ", objValue)
            Case ComparisonOperator.NotEqualTo
                Me.AddWhereFilter(strField, " <> ", objValue)
            Case ComparisonOperator.GreaterThan
                Me.AddWhereFilter(strField, " > ", objValue)
            Case ComparisonOperator.LessThan
                Me.AddWhereFilter(strField, " < ", objValue)
            Case ComparisonOperator.GreaterThanOrEqualTo
                Me.AddWhereFilter(strField, " >= ", objValue)
            Case ComparisonOperator.LessThanOrEqualTo
                Me.AddWhereFilter(strField, " <= ", objValue)
            Case ComparisonOperator.LikeString
                Me.AddWhereFilter(strField, " LIKE ", objValue)
        End Select
    End Sub
    ''' <summary>
    ''' The operator string is inserted unchecked between the field and the formatted value, so
    ''' callers may pass any operator text.
    ''' </summary>
    Public Sub AddWhereFilter(ByVal strField As String, ByVal strComparisonOperator As String, ByVal objValue As Object)
        Dim strNewWhereItem As String

        strNewWhereItem = strField & strComparisonOperator & DCEngine.SQLServerStr(objValue)
        Me.m_WhereList.Add(strNewWhereItem)
    End Sub
    Public Sub SetFieldValue(ByVal strField As String, ByVal objValue As Object)
        Dim newField As FieldValues
        Dim intIndex As Integer = 0
        ' An existing entry with the same name is removed; leaving the loop right after RemoveAt
        ' keeps the enumerator from failing on the changed list.
        For Each obj As FieldValues In m_FieldList
            If obj.strFieldName = strField Then
                Me.m_FieldList.RemoveAt(intIndex)
                Exit For
            End If
            intIndex += 1
        Next
        newField = New FieldValues
        newField.strFieldName = strField
        newField.strValue = DCEngine.SQLServerStr(objValue)
        ' The new entry goes to the end, so setting a field again moves its column: setting a,
        ' then b, then a again gives the order b, a.
        Me.m_FieldList.Add(newField)
    End Sub
    Public Sub SetFieldRawSQLValue(ByVal strField As String, ByVal strSQLValue As String)
        Dim newField As FieldValues
        Dim intIndex As Integer = 0
        For Each obj As FieldValues In m_FieldList
            If obj.strFieldName = strField Then
                Me.m_FieldList.RemoveAt(intIndex)
                Exit For
            End If
            intIndex += 1
        Next
        newField = New FieldValues
        newField.strFieldName = strField
        ' Stored verbatim without formatting, so the text becomes part of the SQL exactly as
        ' written; replacement works as in SetFieldValue.
        newField.strValue = strSQLValue
        Me.m_FieldList.Add(newField)
    End Sub
    Public Function WhereStatement() As String
        Dim blnFirstStatement As Boolean = True
        Dim strWhereList As String = ""

        ' An empty list yields "", so the statement gets no WHERE; the conditions "a = 1" and "b >
        ' 2" give " WHERE a = 1 AND b > 2".
        For Each obj As String In Me.m_WhereList
            If blnFirstStatement Then
                strWhereList = strWhereList & " WHERE"
            Else
                strWhereList = strWhereList & " AND"
            End If
            strWhereList = strWhereList & " " & obj
            blnFirstStatement = False
        Next
        Return (strWhereList)
    End Function

    Public Function FieldList() As String
        Dim blnFirstStatement As Boolean = True
        Dim strFieldList As String = ""

        ' Names are joined with commas and no spaces, giving for example "a,b"; ValueList walks
        ' the same list, so each value matches its column position.
        For Each objField As FieldValues In Me.m_FieldList
            If blnFirstStatement = False Then
                strFieldList = strFieldList & ","
            End If
            strFieldList = strFieldList & objField.strFieldName
            blnFirstStatement = False
        Next
        Return (strFieldList)
    End Function
    Public Function ValueList() As String
        Dim blnFirstStatement As Boolean = True
        Dim strValueList As String = ""

        For Each objField As FieldValues In Me.m_FieldList
            If blnFirstStatement = False Then
                strValueList = strValueList & ","
            End If
            strValueList = strValueList & objField.strValue
            blnFirstStatement = False
        Next
        Return (strValueList)
    End Function
    Public Function ValuePairList() As String
        Dim blnFirstStatement As Boolean = True
        Dim strValuePairList As String = ""

        For Each objField As FieldValues In Me.m_FieldList
            If blnFirstStatement = False Then
                strValuePairList = strValuePairList & ","
            End If
            ' Produces the SET body, for example "a = 1,b = 2" for two fields holding raw values 1
            ' and 2; an empty field list gives "".
            strValuePairList = strValuePairList & objField.strFieldName & " = " & objField.strValue
            blnFirstStatement = False
        Next
        Return (strValuePairList)
    End Function
End Class
