' Part of the stand-in for Microsoft SQL Server (see TdsServer.vb).
Imports System.Text.RegularExpressions

''' <summary>
''' Stored procedures: CREATE and DROP PROCEDURE kept in the database file, the metadata procedure
''' that SqlCommandBuilder.DeriveParameters asks, and RPC calls of a procedure with its parameters
''' bound as variables (SET and SELECT assign them, RETURN ends the call with a status).
''' </summary>
Partial Friend Class SqlEngine

    Friend Const ProceduresTable As String = "CREATE TABLE IF NOT EXISTS standin_procedures (Name TEXT PRIMARY KEY COLLATE NOCASE, Parameters TEXT NOT NULL, Body TEXT NOT NULL)"

    Private Shared ReadOnly CreateProcedurePattern As New Regex("^\s*CREATE\s+PROC(?:EDURE)?\s+(?<name>[^\s(]+)\s*(?<params>.*?)\s*\bAS\b(?<body>.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    Private Shared ReadOnly ParameterPattern As New Regex("^\s*(?<name>@\w+)\s+(?<type>\w+(?:\s*\([^)]*\))?)\s*(?:=\s*(?<default>.*?))?\s*(?<output>\bOUT(?:PUT)?\b)?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

    Private m_returnStatus As Integer?
    Private m_procName As String = ""

    Private Class ProcedureParameter
        Public Name As String
        Public TypeName As String
        Public DefaultSql As String
        Public IsOutput As Boolean
    End Class

    ''' <summary>
    ''' The last part of a name such as [db].[dbo].[name], without its brackets.
    ''' </summary>
    Private Shared Function PlainName(ByVal name As String) As String
        Return name.Split("."c).Last().Trim("["c, "]"c, """"c, " "c)
    End Function

    Private Sub CreateProcedure(ByVal sql As String)
        Dim m As Match = CreateProcedurePattern.Match(sql)
        ' Only the last part of the name is kept, so procedures in different schemas share one
        ' name and collide. SQL Server keeps a separate procedure per schema.
        Dim name As String = PlainName(m.Groups("name").Value)
        Dim parameters As String = m.Groups("params").Value.Trim()
        If parameters.StartsWith("(") AndAlso parameters.EndsWith(")") Then parameters = parameters.Substring(1, parameters.Length - 2)
        Dim body As String = m.Groups("body").Value.Trim()
        Dim block As Match = Regex.Match(body, "^BEGIN\b(?<inner>.*)\bEND;?$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If block.Success Then body = block.Groups("inner").Value
        ParseParameters(parameters)
        Using cmd As New SqliteCommand("INSERT INTO standin_procedures (Name, Parameters, Body) VALUES (@Name, @Parameters, @Body)", m_db)
            cmd.Parameters.Add(New SqliteParameter("@Name", name))
            cmd.Parameters.Add(New SqliteParameter("@Parameters", parameters))
            cmd.Parameters.Add(New SqliteParameter("@Body", body))
            Try
                cmd.ExecuteNonQuery()
            Catch ex As SqliteException
                ' Any SQLite failure of this insert is reported as 2714. SQL Server gives 2714
                ' only when the name is already taken.
                Throw New SqlError(2714, "There is already an object named '" & name & "' in the database.")
            End Try
        End Using
    End Sub

    Private Sub DropProcedure(ByVal sql As String)
        ' Only one name is taken. SQL Server's DROP PROCEDURE also accepts a comma-separated list
        ' of names.
        Dim m As Match = Regex.Match(sql, "^\s*DROP\s+PROC(?:EDURE)?\s+(?<exists>IF\s+EXISTS\s+)?(?<name>\S+)\s*$", RegexOptions.IgnoreCase)
        Dim name As String = PlainName(m.Groups("name").Value)
        Using cmd As New SqliteCommand("DELETE FROM standin_procedures WHERE Name = @Name", m_db)
            cmd.Parameters.Add(New SqliteParameter("@Name", name))
            If cmd.ExecuteNonQuery() = 0 AndAlso Not m.Groups("exists").Success Then
                Throw New SqlError(3701, "Cannot drop the procedure '" & name & "', because it does not exist or you do not have permission.")
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The declared parameters, split at the commas that are not inside a type's parentheses.
    ''' </summary>
    Private Shared Function ParseParameters(ByVal text As String) As List(Of ProcedureParameter)
        Dim result As New List(Of ProcedureParameter)
        For Each part As String In Regex.Split(text, ",(?![^(]*\))")
            If part.Trim() = "" Then Continue For
            Dim m As Match = ParameterPattern.Match(part)
            If Not m.Success Then Throw New SqlError(102, "Incorrect syntax near '" & part.Trim() & "'.")
            result.Add(New ProcedureParameter With {
                .Name = m.Groups("name").Value,
                .TypeName = m.Groups("type").Value,
                .DefaultSql = If(m.Groups("default").Success AndAlso m.Groups("default").Value <> "", m.Groups("default").Value, Nothing),
                .IsOutput = m.Groups("output").Success})
        Next
        Return result
    End Function

    ''' <summary>
    ''' The procedure's parameters and body, or Nothing when there is no such procedure.
    ''' </summary>
    Private Function LoadProcedure(ByVal name As String, ByRef body As String) As List(Of ProcedureParameter)
        Using cmd As New SqliteCommand("SELECT Parameters, Body FROM standin_procedures WHERE Name = @Name", m_db)
            cmd.Parameters.Add(New SqliteParameter("@Name", name))
            Using reader As SqliteDataReader = cmd.ExecuteReader()
                If Not reader.Read() Then Return Nothing
                body = reader.GetString(1)
                Return ParseParameters(reader.GetString(0))
            End Using
        End Using
    End Function

    ''' <summary>
    ''' An RPC of a procedure by name: its result sets, RETURNSTATUS and a RETURNVALUE for each
    ''' output parameter. An unknown procedure is error 2812.
    ''' </summary>
    Private Function ExecuteProcedure(ByVal procName As String, ByVal rpcParams As List(Of RpcParam), ByVal response As TdsWriter) As Boolean
        Dim name As String = PlainName(procName)
        Dim body As String = Nothing
        Try
            If name.Equals("sp_procedure_params_100_managed", StringComparison.OrdinalIgnoreCase) Then
                WriteProcedureParameters(CStr(rpcParams.Find(Function(p) p.Name.Equals("@procedure_name", StringComparison.OrdinalIgnoreCase)).Value), response)
                response.Byte(&H79)
                response.Int(0)
                Return True
            End If
            Dim declared As List(Of ProcedureParameter) = LoadProcedure(name, body)
            If declared Is Nothing Then Throw New SqlError(2812, "Could not find stored procedure '" & name & "'.")

            Dim variables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For i As Integer = 0 To declared.Count - 1
                Dim p As ProcedureParameter = declared(i)
                Dim supplied As RpcParam = rpcParams.Find(Function(r) r.Name.Equals(p.Name, StringComparison.OrdinalIgnoreCase))
                If supplied Is Nothing AndAlso i < rpcParams.Count AndAlso rpcParams(i).Name = "" Then supplied = rpcParams(i)
                If supplied IsNot Nothing Then
                    variables(p.Name) = supplied.Value
                ElseIf p.DefaultSql IsNot Nothing Then
                    variables(p.Name) = Evaluate(Translate(p.DefaultSql), variables)
                Else
                    ' A parameter that is neither supplied nor defaulted becomes NULL here. SQL
                    ' Server fails the call with error 201 instead.
                    variables(p.Name) = DBNull.Value
                End If
            Next

            m_returnStatus = Nothing
            m_procName = name
            If Not RunStatements(SplitStatements(body), variables, response, TdsWriter.TOKEN_DONEINPROC) Then Return False
            response.Byte(&H79)
            response.Int(m_returnStatus.GetValueOrDefault())
            For ordinal As Integer = 0 To rpcParams.Count - 1
                Dim rp As RpcParam = rpcParams(ordinal)
                If Not rp.IsOutput Then Continue For
                Dim p As ProcedureParameter = declared.Find(Function(d) d.Name.Equals(rp.Name, StringComparison.OrdinalIgnoreCase))
                Dim column As ResultColumn = MakeColumn(rp.Name, If(p Is Nothing, "", p.TypeName), Nothing, 0)
                Dim value As Object = Nothing
                variables.TryGetValue(rp.Name, value)
                response.ReturnValue(ordinal, rp.Name, column, ConvertValue(value, column.Type))
            Next
            Return True
        Catch ex As Exception
            WriteError(ex, response, name)
            Return False
        Finally
            m_returnStatus = Nothing
            m_procName = ""
        End Try
    End Function

    ''' <summary>
    ''' DECLARE @x type [= value], SET @x = value, SELECT @x = value [FROM …] and RETURN [status].
    ''' False when the statement is none of these, so that it runs as usual.
    ''' </summary>
    Private Function AssignVariable(ByVal sql As String, ByVal variables As Dictionary(Of String, Object)) As Boolean
        Dim options As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
        Dim m As Match = Regex.Match(sql, "^\s*DECLARE\s+(?<name>@\w+)\s+\w+(?:\s*\([^)]*\))?\s*(?:=\s*(?<value>.+))?$", options)
        If m.Success Then
            variables(m.Groups("name").Value) = If(m.Groups("value").Success, Evaluate(m.Groups("value").Value, variables), DBNull.Value)
            Return True
        End If
        m = Regex.Match(sql, "^\s*SET\s+(?<name>@\w+)\s*=\s*(?<value>.+)$", options)
        If m.Success Then
            variables(m.Groups("name").Value) = Evaluate(m.Groups("value").Value, variables)
            Return True
        End If
        m = Regex.Match(sql, "^\s*SELECT\s+(?<name>@\w+)\s*=\s*(?<value>.+)$", options)
        If m.Success Then
            Using cmd As SqliteCommand = NewCommand("SELECT " & m.Groups("value").Value, variables), reader As SqliteDataReader = cmd.ExecuteReader()
                If reader.Read() Then variables(m.Groups("name").Value) = reader.GetValue(0)
            End Using
            Return True
        End If
        m = Regex.Match(sql, "^\s*RETURN(?:\s+(?<value>.+))?$", options)
        If m.Success Then
            m_returnStatus = If(m.Groups("value").Success, Convert.ToInt32(Evaluate(m.Groups("value").Value, variables)), 0)
            Return True
        End If
        Return False
    End Function

    Private Function Evaluate(ByVal expression As String, ByVal variables As Dictionary(Of String, Object)) As Object
        Using cmd As SqliteCommand = NewCommand("SELECT " & expression, variables)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' What sp_procedure_params_100_managed gives SqlCommandBuilder.DeriveParameters: the return
    ''' value first, then each parameter with its direction, SqlDbType, length, precision and scale.
    ''' </summary>
    Private Sub WriteProcedureParameters(ByVal procedureName As String, ByVal response As TdsWriter)
        Dim columns As New List(Of ResultColumn)
        For Each column As String() In {({"PARAMETER_NAME", "String"}), ({"PARAMETER_TYPE", "Int16"}), ({"MANAGED_DATA_TYPE", "Int16"}),
                                        ({"CHARACTER_MAXIMUM_LENGTH", "Int32"}), ({"NUMERIC_PRECISION", "Int16"}), ({"NUMERIC_SCALE", "Int16"})}
            columns.Add(New ResultColumn With {.Name = column(0), .Type = Type.GetType("System." & column(1))})
        Next
        Dim rows As New List(Of Object())
        Dim body As String = Nothing
        Dim declared As List(Of ProcedureParameter) = LoadProcedure(PlainName(procedureName), body)
        If declared IsNot Nothing Then
            rows.Add(New Object() {"@RETURN_VALUE", 4S, CShort(SqlDbType.Int), DBNull.Value, 10S, 0S})
            For Each p As ProcedureParameter In declared
                Dim typeName As String = Regex.Replace(p.TypeName.ToUpperInvariant(), "\s*\(.*", "")
                Dim facets As String() = Regex.Match(p.TypeName, "\((.*)\)").Groups(1).Value.Split(","c)
                Dim dbType As SqlDbType
                Select Case typeName
                    Case "INTEGER" : dbType = SqlDbType.Int
                    Case "NUMERIC" : dbType = SqlDbType.Decimal
                    ' DATE and DATETIME2 are reported as DateTime here. SQL Server's
                    ' sp_procedure_params_100_managed reports them as SqlDbType.Date and
                    ' SqlDbType.DateTime2.
                    Case "DATE", "DATETIME2" : dbType = SqlDbType.DateTime
                    Case "NTEXT" : dbType = SqlDbType.NVarChar
                    Case "TEXT" : dbType = SqlDbType.VarChar
                    Case "IMAGE" : dbType = SqlDbType.VarBinary
                    Case Else : dbType = DirectCast([Enum].Parse(GetType(SqlDbType), typeName, True), SqlDbType)
                End Select
                Dim length As Object = DBNull.Value
                Select Case dbType
                    Case SqlDbType.NVarChar, SqlDbType.VarChar, SqlDbType.VarBinary, SqlDbType.NChar, SqlDbType.Char, SqlDbType.Binary
                        ' MAX is 0, which SqlClient takes as -1; a type without a length holds 1.
                        length = If(facets(0).Trim() = "", 1, If(facets(0).Trim().ToUpperInvariant() = "MAX", 0, CInt(facets(0))))
                End Select
                Dim precision As Short = If(dbType = SqlDbType.Decimal, If(facets(0).Trim() = "", 18S, CShort(facets(0))), 0S)
                Dim scale As Short = If(dbType = SqlDbType.Decimal AndAlso facets.Length > 1, CShort(facets(1)), 0S)
                rows.Add(New Object() {p.Name, If(p.IsOutput, 2S, 1S), CShort(dbType), length, precision, scale})
            Next
        End If
        WriteResult(columns, rows, response, TdsWriter.TOKEN_DONEINPROC, True)
    End Sub

End Class
