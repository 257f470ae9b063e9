''' <summary>
''' Runs a prepared command the way the engine's text-SQL paths run their statements. DCEngine
''' uses these for parameterised queries.
''' </summary>
Friend Module SqlCommandExtensions

    ''' <summary>
    ''' Fills a DataSet from the command and wraps it in a new list.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Friend Function GetDcList(ByVal command As SqlClient.SqlCommand) As DCList
        Dim ds As New DataSet
        Using da As New SqlClient.SqlDataAdapter(command)
            da.Fill(ds)
        End Using
        Return New DCList With {.BaseSet = ds}
    End Function

    ''' <summary>
    ''' The first column of the first row, or valueIfNull when there is no row or the value is
    ''' null.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Friend Function GetValueNoNull(ByVal command As SqlClient.SqlCommand, ByVal valueIfNull As Object) As Object
        Dim result As Object = command.ExecuteScalar()
        If result Is Nothing OrElse IsDBNull(result) Then Return valueIfNull
        Return result
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Friend Function OpenReader(ByVal command As SqlClient.SqlCommand) As IDCDataReader
        Return New DCDataReader(command.ExecuteReader(), command.CommandText)
    End Function

End Module
