Namespace Provider

    ''' <summary>
    ''' A named procedure parameter as it travels to and from the data service.
    ''' </summary>
    <Serializable()>
    Public Class Param
        Public Property Name As String = ""
        Public Property Value As Object
        Public Property ValueIsDBNull As Boolean
    End Class

End Namespace
