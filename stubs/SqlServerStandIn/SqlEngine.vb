' Part of the stand-in for Microsoft SQL Server (see TdsServer.vb).
Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>
''' One session's SQL work on its own SQLite connection: the T-SQL the library sends, turned into
''' what SQLite runs, and the answers written as TDS tokens.
''' </summary>
Partial Friend Class SqlEngine
    Implements IDisposable

    Private Const CMD_SELECT As Integer = &HC1
    Private Const CMD_INSERT As Integer = &HC3
    Private Const CMD_DELETE As Integer = &HC4
    Private Const CMD_UPDATE As Integer = &HC5

    Private Shared s_lastTransactionId As Long

    Private ReadOnly m_settings As StandInSettings
    Private ReadOnly m_db As SqliteConnection
    Private m_tranCount As Integer
    Private m_transactionId As Long
    Private m_cancelled As Boolean

    ''' <summary>
    ''' An error with the SQL Server number it is reported under.
    ''' </summary>
    Friend Class SqlError
        Inherits Exception
        Friend ReadOnly Number As Integer

        Friend Sub New(ByVal number As Integer, ByVal message As String)
            MyBase.New(message)
            Me.Number = number
        End Sub
    End Class

    Friend Class RpcParam
        Public Name As String
        Public IsOutput As Boolean
        Public Value As Object
    End Class

    Friend Sub New(ByVal settings As StandInSettings)
        m_settings = settings
        m_db = Open(settings)
        Run("PRAGMA foreign_keys = ON")
    End Sub

    Private Shared Function Open(ByVal settings As StandInSettings) As SqliteConnection
        Dim db As New SqliteConnection("Data Source=" & settings.DatabaseFile)
        db.Open()
        Return db
    End Function

    ''' <summary>
    ''' Write-ahead logging lets readers on other connections go on while one connection holds a
    ''' write transaction, as they would on SQL Server.
    ''' </summary>
    Friend Shared Sub PrepareDatabase(ByVal settings As StandInSettings)
        Using db As SqliteConnection = Open(settings), cmd As New SqliteCommand("PRAGMA journal_mode = WAL; " & ProceduresTable, db)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub Run(ByVal sql As String)
        Using cmd As New SqliteCommand(sql, m_db)
            cmd.CommandTimeout = m_settings.LockWaitSeconds
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Stops the statement that runs (the client's ATTENTION) and the rest of its request, through
    ''' sqlite3_interrupt, which Mono.Data.Sqlite keeps behind its connection's internal handle.
    ''' </summary>
    Friend Sub Cancel()
        m_cancelled = True
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public
        Dim handle As Object = GetType(SqliteConnection).GetField("_sql", flags).GetValue(m_db)
        handle.GetType().GetMethod("Cancel", flags).Invoke(handle, Nothing)
    End Sub

    ''' <summary>
    ''' The pool's reset: an open transaction is rolled back.
    ''' </summary>
    Friend Sub ResetSession()
        ' Only an open transaction is undone here. SQL Server's connection reset also drops the
        ' session's temporary tables and restores its SET options.
        If m_tranCount > 0 Then Run("ROLLBACK")
        m_tranCount = 0
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_db.Dispose()
    End Sub

#Region "Requests"

    Friend Sub ExecuteBatch(ByVal sql As String, ByVal response As TdsWriter)
        m_cancelled = False
        m_returnStatus = Nothing
        ' RollbackOpenTransaction's batch, evaluated on this connection's state.
        If Regex.IsMatch(sql.Trim(), "^IF\s+@@TRANCOUNT\s*>\s*0\s+BEGIN\s+ROLLBACK\s+TRAN(SACTION)?\s+SELECT\s+1\s+END\s+ELSE\s+BEGIN\s+SELECT\s+0\s+END$", RegexOptions.IgnoreCase) Then
            Dim rolledBack As Integer = 0
            If m_tranCount > 0 Then
                RollbackTransaction(response)
                rolledBack = 1
            End If
            WriteResult(New List(Of ResultColumn) From {New ResultColumn With {.Name = "", .Type = GetType(Integer)}},
                        New List(Of Object()) From {New Object() {rolledBack}}, response, TdsWriter.TOKEN_DONE, False)
            Return
        End If
        If CreateProcedurePattern.IsMatch(sql) Then
            RunStatements(New List(Of String) From {sql}, Nothing, response, TdsWriter.TOKEN_DONE)
        Else
            RunStatements(SplitStatements(sql), New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), response, TdsWriter.TOKEN_DONE)
        End If
    End Sub

    Friend Sub ExecuteRpc(ByVal reader As TdsReader, ByVal response As TdsWriter)
        m_cancelled = False
        m_returnStatus = Nothing
        Do
            Dim nameLength As Integer = reader.UInt16()
            Dim procName As String = ""
            Dim procId As Integer = 0
            ' Only procedure ID 10, sp_executesql, is run by ID. Any other ID leaves procName
            ' empty and ends in error 2812, while SQL Server runs each of its well-known procedure
            ' IDs, such as sp_prepare and sp_execute.
            If nameLength = &HFFFF Then procId = reader.UInt16() Else procName = reader.Unicode(nameLength)
            reader.UInt16()
            Dim parameters As New List(Of RpcParam)
            While Not reader.AtEnd
                If reader.Peek() = &H80 OrElse reader.Peek() = &HFF Then
                    reader.Byte()
                    Exit While
                End If
                Dim p As New RpcParam
                p.Name = reader.Unicode(reader.Byte())
                p.IsOutput = (reader.Byte() And 1) <> 0
                p.Value = reader.TypedValue()
                parameters.Add(p)
            End While
            Dim ok As Boolean
            If procId = 10 OrElse procName.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                Dim named As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                For i As Integer = 2 To parameters.Count - 1
                    named(parameters(i).Name) = parameters(i).Value
                Next
                ok = RunStatements(SplitStatements(CStr(parameters(0).Value)), named, response, TdsWriter.TOKEN_DONEINPROC)
                ' Output parameters of sp_executesql get no RETURNVALUE token here, though SQL
                ' Server sends one for each.
                response.Byte(&H79)
                response.Int(0)
            Else
                ok = ExecuteProcedure(procName, parameters, response)
            End If
            response.Done(TdsWriter.TOKEN_DONEPROC, If(ok, 0, TdsWriter.DONE_ERROR) Or If(reader.AtEnd, 0, TdsWriter.DONE_MORE), 0, 0)
        Loop Until reader.AtEnd
    End Sub

    ''' <summary>
    ''' Transaction manager requests: begin (5), commit (7) and rollback (8).
    ''' </summary>
    Friend Sub ExecuteTransactionRequest(ByVal reader As TdsReader, ByVal response As TdsWriter)
        Try
            Select Case reader.UInt16()
                Case 5 : BeginTransaction(response)
                Case 7 : CommitTransaction(response)
                Case 8 : RollbackTransaction(response)
                Case Else : Throw New SqlError(50000, "The stand-in supports only begin, commit and rollback requests.")
            End Select
            response.Done(TdsWriter.TOKEN_DONE, 0, 0, 0)
        Catch ex As Exception
            WriteError(ex, response, "")
            response.Done(TdsWriter.TOKEN_DONE, TdsWriter.DONE_ERROR, 0, 0)
        End Try
    End Sub

#End Region

#Region "Transactions"

    Private Sub BeginTransaction(ByVal response As TdsWriter)
        If m_tranCount = 0 Then
            Run("BEGIN")
            m_transactionId = Interlocked.Increment(s_lastTransactionId)
            response.EnvChange(8, BitConverter.GetBytes(m_transactionId), New Byte() {})
        End If
        m_tranCount += 1
    End Sub

    Private Sub CommitTransaction(ByVal response As TdsWriter)
        If m_tranCount = 0 Then Throw New SqlError(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        If m_tranCount = 1 Then
            Run("COMMIT")
            response.EnvChange(9, New Byte() {}, BitConverter.GetBytes(m_transactionId))
        End If
        m_tranCount -= 1
    End Sub

    Private Sub RollbackTransaction(ByVal response As TdsWriter)
        If m_tranCount = 0 Then Throw New SqlError(3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        Run("ROLLBACK")
        m_tranCount = 0
        response.EnvChange(10, New Byte() {}, BitConverter.GetBytes(m_transactionId))
    End Sub

#End Region

#Region "Statements"

    ''' <summary>
    ''' Runs the statements in order; the first error ends the request. Each statement ends with
    ''' doneToken: DONE in a batch (the last one final), DONEINPROC inside an RPC.
    ''' </summary>
    Private Function RunStatements(ByVal statements As List(Of String), ByVal parameters As Dictionary(Of String, Object), ByVal response As TdsWriter, ByVal doneToken As Byte) As Boolean
        If statements.Count = 0 AndAlso doneToken = TdsWriter.TOKEN_DONE Then response.Done(doneToken, 0, 0, 0)
        For i As Integer = 0 To statements.Count - 1
            If m_cancelled Then Return False
            If m_returnStatus.HasValue Then Exit For
            Dim more As Boolean = i < statements.Count - 1 OrElse doneToken <> TdsWriter.TOKEN_DONE
            If Not RunStatement(statements(i), parameters, response, doneToken, more) Then Return False
        Next
        Return True
    End Function

    Private Function RunStatement(ByVal statement As String, ByVal parameters As Dictionary(Of String, Object), ByVal response As TdsWriter, ByVal doneToken As Byte, ByVal more As Boolean) As Boolean
        Dim moreFlag As Integer = If(more, TdsWriter.DONE_MORE, 0)
        Try
            Dim sql As String = Translate(statement.Trim())
            Dim words As String = Regex.Replace(sql.ToUpperInvariant(), "\s+", " ") & " "
            If Regex.IsMatch(words, "^CREATE PROC(EDURE)? ") Then
                CreateProcedure(statement.Trim())
                response.Done(doneToken, moreFlag, 0, 0)
            ElseIf Regex.IsMatch(words, "^DROP PROC(EDURE)? ") Then
                DropProcedure(sql)
                response.Done(doneToken, moreFlag, 0, 0)
            ElseIf Regex.IsMatch(words, "^(DECLARE|SET|SELECT|RETURN)\b") AndAlso AssignVariable(sql, parameters) Then
                response.Done(doneToken, moreFlag, 0, 0)
            ElseIf Regex.IsMatch(words, "^SET (?!@)") Then
                ' A SET of an option such as NOCOUNT or XACT_ABORT is acknowledged and has no
                ' effect. SQL Server applies it, so under SET NOCOUNT ON the DONE tokens here
                ' still carry their row counts.
                response.Done(doneToken, moreFlag, 0, 0)
            ElseIf Regex.IsMatch(words, "^BEGIN TRAN(SACTION)? ") Then
                BeginTransaction(response)
                response.Done(doneToken, moreFlag, 0, 0)
            ElseIf Regex.IsMatch(words, "^COMMIT( TRAN(SACTION)?| WORK)? ") Then
                CommitTransaction(response)
                response.Done(doneToken, moreFlag, 0, 0)
            ElseIf Regex.IsMatch(words, "^ROLLBACK( TRAN(SACTION)?| WORK)? ") Then
                ' ROLLBACK TRAN with a savepoint name also matches and undoes the whole
                ' transaction. SQL Server rolls back only to the savepoint and leaves @@TRANCOUNT
                ' as it was.
                RollbackTransaction(response)
                response.Done(doneToken, moreFlag, 0, 0)
            Else
                RunOnSqlite(sql, words, parameters, response, doneToken, more)
            End If
            Return True
        Catch ex As Exception
            WriteError(ex, response, m_procName)
            response.Done(doneToken, TdsWriter.DONE_ERROR Or If(doneToken = TdsWriter.TOKEN_DONE, 0, TdsWriter.DONE_MORE), 0, 0)
            ' An error here stops the rest of the request. SQL Server goes on with the next
            ' statement after most errors, such as a constraint violation, unless XACT_ABORT is
            ' on.
            Return False
        End Try
    End Function

    Private Sub RunOnSqlite(ByVal sql As String, ByVal words As String, ByVal parameters As Dictionary(Of String, Object), ByVal response As TdsWriter, ByVal doneToken As Byte, ByVal more As Boolean)
        Using cmd As SqliteCommand = NewCommand(sql, parameters)
            Using reader As SqliteDataReader = cmd.ExecuteReader()
                If reader.FieldCount > 0 Then
                    Dim rows As New List(Of Object())
                    While reader.Read()
                        Dim values(reader.FieldCount - 1) As Object
                        reader.GetValues(values)
                        rows.Add(values)
                    End While
                    Dim columns As New List(Of ResultColumn)
                    For i As Integer = 0 To reader.FieldCount - 1
                        columns.Add(MakeColumn(reader.GetName(i), reader.GetDataTypeName(i), rows, i))
                    Next
                    WriteResult(columns, rows, response, doneToken, more)
                Else
                    Dim curCmd As Integer = 0
                    If words.StartsWith("INSERT ") Then curCmd = CMD_INSERT
                    If words.StartsWith("UPDATE ") Then curCmd = CMD_UPDATE
                    If words.StartsWith("DELETE ") Then curCmd = CMD_DELETE
                    If curCmd = 0 Then
                        response.Done(doneToken, If(more, TdsWriter.DONE_MORE, 0), 0, 0)
                    Else
                        response.Done(doneToken, If(more, TdsWriter.DONE_MORE, 0) Or TdsWriter.DONE_COUNT, curCmd, reader.RecordsAffected)
                    End If
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A command on this session's connection with the variables bound as its parameters.
    ''' </summary>
    Private Function NewCommand(ByVal sql As String, ByVal variables As Dictionary(Of String, Object)) As SqliteCommand
        Dim cmd As New SqliteCommand(sql, m_db) With {.CommandTimeout = m_settings.LockWaitSeconds}
        For Each p As KeyValuePair(Of String, Object) In If(variables, New Dictionary(Of String, Object))
            cmd.Parameters.Add(New SqliteParameter(p.Key, If(TypeOf p.Value Is Guid, p.Value.ToString(), p.Value)))
        Next
        Return cmd
    End Function

    ''' <summary>
    ''' COLMETADATA, a ROW for each row with its values in the column's type, and the statement's
    ''' DONE with the row count.
    ''' </summary>
    Private Sub WriteResult(ByVal columns As List(Of ResultColumn), ByVal rows As List(Of Object()), ByVal response As TdsWriter, ByVal doneToken As Byte, ByVal more As Boolean)
        response.ColMetadata(columns)
        For Each values As Object() In rows
            For i As Integer = 0 To columns.Count - 1
                values(i) = ConvertValue(values(i), columns(i).Type)
            Next
            response.Row(columns, values)
        Next
        response.Done(doneToken, If(more, TdsWriter.DONE_MORE, 0) Or TdsWriter.DONE_COUNT, CMD_SELECT, rows.Count)
    End Sub

    ''' <summary>
    ''' The column's type from its declared type, as SQL Server would have it; an expression has
    ''' none, so its values decide.
    ''' </summary>
    Private Shared Function MakeColumn(ByVal name As String, ByVal declared As String, ByVal rows As List(Of Object()), ByVal index As Integer) As ResultColumn
        Dim column As New ResultColumn With {.Name = name}
        Dim decl As String = If(declared, "").ToUpperInvariant()
        Dim baseName As String = Regex.Replace(decl, "\(.*", "").Trim()
        Dim facets As Match = Regex.Match(decl, "\(\s*\d+\s*,\s*(\d+)\s*\)")
        If baseName.Contains("BIGINT") Then
            column.Type = GetType(Long)
        ElseIf baseName.Contains("INT") Then
            column.Type = GetType(Integer)
        ElseIf baseName = "BIT" OrElse baseName = "BOOLEAN" Then
            column.Type = GetType(Boolean)
        ElseIf baseName.Contains("DEC") OrElse baseName.Contains("NUMERIC") OrElse baseName.Contains("MONEY") Then
            column.Type = GetType(Decimal)
            column.Scale = CByte(If(facets.Success, CInt(facets.Groups(1).Value), If(baseName.Contains("MONEY"), 4, 0)))
        ElseIf baseName.Contains("FLOA") OrElse baseName.Contains("REAL") OrElse baseName.Contains("DOUB") Then
            column.Type = GetType(Double)
        ElseIf baseName.Contains("DATE") OrElse baseName.Contains("TIME") Then
            column.Type = GetType(DateTime)
        ElseIf baseName.Contains("CHAR") OrElse baseName.Contains("TEXT") OrElse baseName.Contains("CLOB") Then
            column.Type = GetType(String)
        ElseIf baseName.Contains("BINARY") OrElse baseName.Contains("BLOB") OrElse baseName.Contains("IMAGE") Then
            column.Type = GetType(Byte())
        ElseIf baseName.Contains("UNIQUEIDENTIFIER") OrElse baseName.Contains("GUID") Then
            column.Type = GetType(Guid)
        Else
            column.Type = GetType(Integer)
            For Each values As Object() In If(rows, New List(Of Object()))
                Dim v As Object = values(index)
                If v Is Nothing OrElse IsDBNull(v) Then Continue For
                If TypeOf v Is Long AndAlso (CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue) Then
                    column.Type = GetType(Long)
                ElseIf Not (TypeOf v Is Long OrElse TypeOf v Is Integer) Then
                    column.Type = v.GetType()
                    Exit For
                End If
            Next
        End If
        Return column
    End Function

    Private Shared Function ConvertValue(ByVal value As Object, ByVal type As Type) As Object
        If value Is Nothing OrElse IsDBNull(value) OrElse value.GetType() Is type Then Return value
        If type Is GetType(Guid) Then
            If TypeOf value Is Byte() Then Return New Guid(DirectCast(value, Byte()))
            Return New Guid(value.ToString())
        End If
        If type Is GetType(Byte()) Then Return Encoding.UTF8.GetBytes(Convert.ToString(value, CultureInfo.InvariantCulture))
        If type Is GetType(DateTime) AndAlso TypeOf value Is String Then
            Return DateTime.Parse(CStr(value), CultureInfo.InvariantCulture)
        End If
        Return Convert.ChangeType(value, type, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' An ERROR token with the number SQL Server gives the cause SQLite reports. A write that
    ''' waited in vain for another connection's lock is a deadlock victim, whose transaction SQL
    ''' Server rolls back.
    ''' </summary>
    Private Sub WriteError(ByVal ex As Exception, ByVal response As TdsWriter, ByVal procName As String)
        Dim number As Integer = 50000
        Dim text As String = ex.Message.ToLowerInvariant()
        If TypeOf ex Is SqlError Then
            number = DirectCast(ex, SqlError).Number
        ElseIf text.Contains("foreign key constraint") OrElse text.Contains("check constraint") Then
            number = 547
        ElseIf text.Contains("unique constraint") OrElse text.Contains("primary key") Then
            number = 2627
        ElseIf text.Contains("not null constraint") Then
            number = 515
        ElseIf text.Contains("no such table") Then
            number = 208
        ElseIf text.Contains("no such column") Then
            number = 207
        ElseIf text.Contains("syntax error") OrElse text.Contains("incomplete input") Then
            number = 102
        ElseIf text.Contains("locked") OrElse text.Contains("busy") Then
            number = 1205
            If m_tranCount > 0 Then RollbackTransaction(response)
        End If
        ' Every error goes out with severity 16. SQL Server gives some numbers other severities,
        ' such as 13 for the deadlock victim error 1205.
        response.Error(number, 16, ex.Message.Replace(vbCrLf, " ").Replace(vbLf, " "), m_settings.ServerName, procName)
    End Sub

#End Region

#Region "T-SQL text"

    ''' <summary>
    ''' Where a quoted name, a string literal or a comment that starts at i ends, or i itself when
    ''' none starts there.
    ''' </summary>
    Private Shared Function SkipQuoted(ByVal sql As String, ByVal i As Integer) As Integer
        Dim c As Char = sql(i)
        Dim close As String = Nothing
        If c = "'"c OrElse c = """"c Then
            close = c
        ElseIf c = "["c Then
            close = "]"
        ElseIf c = "-"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "-"c Then
            close = vbLf
        ElseIf c = "/"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "*"c Then
            close = "*/"
        Else
            Return i
        End If
        Dim j As Integer = sql.IndexOf(close, i + 1, StringComparison.Ordinal)
        ' A doubled quote inside a literal is part of it.
        While j >= 0 AndAlso close.Length = 1 AndAlso close <> vbLf AndAlso j + 1 < sql.Length AndAlso sql(j + 1) = close(0)
            j = sql.IndexOf(close, j + 2, StringComparison.Ordinal)
        End While
        Return If(j < 0, sql.Length, j + close.Length)
    End Function

    ''' <summary>
    ''' The batch's statements, split at each ";" outside quotes and comments.
    ''' </summary>
    Friend Shared Function SplitStatements(ByVal sql As String) As List(Of String)
        Dim statements As New List(Of String)
        Dim start As Integer = 0
        Dim i As Integer = 0
        While i < sql.Length
            Dim j As Integer = SkipQuoted(sql, i)
            If j > i Then
                i = j
            ElseIf sql(i) = ";"c Then
                statements.Add(sql.Substring(start, i - start))
                i += 1
                start = i
            Else
                i += 1
            End If
        End While
        statements.Add(sql.Substring(start))
        statements.RemoveAll(Function(s) s.Trim() = "")
        Return statements
    End Function

    ''' <summary>
    ''' T-SQL that SQLite reads otherwise: N'…' and 0x… literals, 'MM/dd/yyyy HH:mm:ss' dates
    ''' (stored as ISO dates so that they sort and compare), @@SERVERNAME and @@TRANCOUNT.
    ''' </summary>
    Private Function Translate(ByVal sql As String) As String
        Dim out As New StringBuilder
        Dim i As Integer = 0
        While i < sql.Length
            Dim c As Char = sql(i)
            Dim afterWord As Boolean = i > 0 AndAlso (Char.IsLetterOrDigit(sql(i - 1)) OrElse sql(i - 1) = "_"c OrElse sql(i - 1) = "@"c)
            Dim j As Integer = SkipQuoted(sql, i)
            If c = "'"c Then
                Dim literal As String = sql.Substring(i, j - i)
                Dim d As DateTime
                ' Any literal of this exact shape is rewritten, even one stored in a text column,
                ' which SQL Server keeps as typed. Other date formats that SQL Server accepts are
                ' left as they are.
                If DateTime.TryParseExact(literal.Trim("'"c), "MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
                    literal = "'" & d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
                End If
                out.Append(literal)
                i = j
            ElseIf j > i Then
                out.Append(sql, i, j - i)
                i = j
            ElseIf (c = "N"c OrElse c = "n"c) AndAlso Not afterWord AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "'"c Then
                i += 1
            ElseIf c = "0"c AndAlso Not afterWord AndAlso i + 1 < sql.Length AndAlso (sql(i + 1) = "x"c OrElse sql(i + 1) = "X"c) Then
                Dim hex As Match = Regex.Match(sql.Substring(i + 2), "^[0-9A-Fa-f]*")
                ' An odd count of hex digits makes a blob literal that SQLite rejects. SQL Server
                ' pads such a constant with a leading zero.
                out.Append("X'").Append(hex.Value).Append("'")
                i += 2 + hex.Length
            ElseIf c = "@"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "@"c Then
                Dim name As String = Regex.Match(sql.Substring(i + 2), "^\w*").Value
                Select Case name.ToUpperInvariant()
                    Case "SERVERNAME" : out.Append("'").Append(m_settings.ServerName.Replace("'", "''")).Append("'")
                    Case "TRANCOUNT" : out.Append(m_tranCount)
                    Case Else : out.Append("@@").Append(name)
                End Select
                i += 2 + name.Length
            Else
                out.Append(c)
                i += 1
            End If
        End While
        Return out.ToString()
    End Function

#End Region

End Class
