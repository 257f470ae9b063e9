Namespace Provider

    Public Enum ReturnCodes As Integer
        NoError = 0
        [Error] = 1
    End Enum

    ''' <summary>
    ''' The answer to one data provider call.
    ''' </summary>
    <Serializable()>
    Public Class Response
        Public Property ReturnCode As ReturnCodes
        Public Property RowsAffected As Integer
        Public Property ReturnData As DataSet
        Public Property ScalarValue As Object
        ''' <summary>
        ''' Every parameter of a named procedure call, with its value after the call.
        ''' </summary>
        Public Property NamedParams As Param()
        ''' <summary>
        ''' The output values of a positional procedure call, in parameter order.
        ''' </summary>
        Public Property ReturnParams As Object()
        Public Property SPReturnCode As Integer
        Public Property Errors As ErrorInfo() = New ErrorInfo() {}
        Public Property LogEntries As String()
    End Class

End Namespace
