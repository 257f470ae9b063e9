' Holds a SQL statement and the parameters meant for it, and can build a literal version of the
' statement for cases where parameters cannot be bound. AsNonParameterised copies the parameters
' and sorts them longest name first with the nested comparer. It then replaces each "@name"
' placeholder with text from a caller-supplied escape delegate, so a name that is a prefix of
' another cannot consume part of the longer placeholder. ToString lists the statement and its raw
' values for reading. The statement and the parameter sequence are fixed at construction and only
' read afterwards.
Imports System.Text

Public Class DCParameterisedQuery

    Private Class DcProcedureParamDescendingNameLengthComparer
        Implements IComparer(Of DCProcedureParam)

        ''' <summary>
        ''' Sorts by descending name length. For "Gp_IEN" (6) against "Gp_IEN_AA60" (11),
        ''' 6.CompareTo(11) is -1, negated to 1, so the longer name sorts first. Equal lengths give
        ''' 0.
        ''' </summary>
        Public Function Compare(ByVal lhs As DCProcedureParam, ByVal rhs As DCProcedureParam) As Integer Implements IComparer(Of DCProcedureParam).Compare
            ' A null or empty name sorts after every named parameter, and two such parameters
            ' compare equal.
            If String.IsNullOrEmpty(lhs.Name) Then
                Return If(String.IsNullOrEmpty(rhs.Name), 0, 1)
            ElseIf String.IsNullOrEmpty(rhs.Name) Then
                Return -1
            End If
            ' Longest names first
            Return -1 * lhs.Name.Length.CompareTo(rhs.Name.Length)
        End Function
    End Class

    ''' <summary>
    ''' Receives Nothing for a parameter flagged as null and the parameter's value otherwise.
    ''' Whatever string it returns is spliced into the SQL exactly as given.
    ''' </summary>
    Public Delegate Function EscapeFunctionDelegate(ByVal valueToEscape As Object) As String
    Private ReadOnly _sqlStatement As String
    Private ReadOnly _parameters As IEnumerable(Of DCProcedureParam)

    ''' <summary>
    ''' Both arguments are stored as given, with no check. The sequence is enumerated again by each
    ''' AsNonParameterised and ToString call, so later changes to the underlying collection show up
    ''' there.
    ''' </summary>
    Sub New(ByVal sqlStatement As String, ByVal parameters As IEnumerable(Of DCProcedureParam))
        _sqlStatement = sqlStatement
        _parameters = parameters
    End Sub

    Public ReadOnly Property SqlStatement() As String
        Get
            Return _sqlStatement
        End Get
    End Property

    Public ReadOnly Property Parameters() As IEnumerable(Of DCProcedureParam)
        Get
            Return _parameters
        End Get
    End Property

    Public Function AsNonParameterised(ByVal escapeFunction As EscapeFunctionDelegate) As String
        Dim nonParamSql = _sqlStatement
        ' Always sort the params, because we might have something called "@Gp_IEN" and something else called "@Gp_IEN_AA60"
        Dim sortedParams As List(Of DCProcedureParam) = New List(Of DCProcedureParam)(_parameters)
        sortedParams.Sort(New DcProcedureParamDescendingNameLengthComparer)
        For Each param As DCProcedureParam In sortedParams
            Dim paramPlaceholder As String = String.Format("@{0}", param.Name)
            ' Names that already start with "@" would otherwise get a doubled prefix.
            paramPlaceholder = paramPlaceholder.Replace("@@", "@")
            If param.ValueIsDBNull Then
                ' String.Replace is ordinal and case-sensitive and replaces every occurrence, so
                ' "@gp_ien" in the SQL is left as it is for a parameter named Gp_IEN.
                nonParamSql = nonParamSql.Replace(paramPlaceholder, escapeFunction(Nothing))
            Else
                nonParamSql = nonParamSql.Replace(paramPlaceholder, escapeFunction(param.Value))
            End If
        Next
        Return nonParamSql
    End Function

    Public Overrides Function ToString() As String
        Dim builder As StringBuilder = New StringBuilder()
        builder.AppendLine(_sqlStatement)
        For Each param As DCProcedureParam In _parameters
            ' Values are written with ToString, unescaped and unquoted; a value never assigned is
            ' written as NULL too.
            builder.AppendFormat("Param {0} = {1}", param.Name, If(param.ValueIsDBNull OrElse param.Value Is Nothing, "NULL", param.Value.ToString())).AppendLine()
        Next
        Return builder.ToString()
    End Function
End Class
