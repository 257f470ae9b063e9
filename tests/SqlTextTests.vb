''' <summary>
''' SQL literals and statements built without a server.
''' </summary>
Public Class SqlTextTests

    <Fact>
    Public Sub SQLServerStr_FormatsEachSupportedType()
        ' Both Nothing and DBNull.Value become the bare keyword NULL.
        Assert.Equal("NULL", DCEngine.SQLServerStr(Nothing))
        Assert.Equal("NULL", DCEngine.SQLServerStr(DBNull.Value))
        ' Strings become Unicode N literals, with each apostrophe doubled.
        Assert.Equal("N'O''Brien'", DCEngine.SQLServerStr("O'Brien"))
        ' True is written as -1 and False as 0.
        Assert.Equal("-1", DCEngine.SQLServerStr(True))
        Assert.Equal("0", DCEngine.SQLServerStr(False))
        Assert.Equal("42", DCEngine.SQLServerStr(42))
        Assert.Equal("1234.5", DCEngine.SQLServerStr(1234.5D))
        ' Dates are written quoted, as month/day/year with a 24-hour time.
        Assert.Equal("'03/04/2021 05:06:07'", DCEngine.SQLServerStr(New DateTime(2021, 3, 4, 5, 6, 7)))
        ' Byte arrays become 0x followed by two hex digits per byte: 1 gives 01 and 171 gives AB.
        Assert.Equal("0x01AB", DCEngine.SQLServerStr(New Byte() {1, 171}))
    End Sub

    <Fact>
    Public Sub SQLServerStr_MovesDatesBefore1900To1900()
        ' Year 1 becomes year 1900, keeping the month, day and time: 12/25 at 10:30.
        Assert.Equal("'12/25/1900 10:30:00'", DCEngine.SQLServerStr(New DateTime(1, 12, 25, 10, 30, 0)))
    End Sub

    <Fact>
    Public Sub SQLServerStr_RejectsAnUnsupportedType()
        ' A Guid has no format here, so SQLServerStr throws ArgumentOutOfRangeException.
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() DCEngine.SQLServerStr(Guid.NewGuid()))
    End Sub

    <Fact>
    Public Sub SqlKeyStr_GivesAPlainStringLiteral()
        ' SqlKeyStr doubles apostrophes but adds no N prefix, and Nothing gives an empty literal.
        Assert.Equal("'O''Brien'", DCEngine.SqlKeyStr("O'Brien"))
        Assert.Equal("''", DCEngine.SqlKeyStr(Nothing))
    End Sub

    <Fact>
    Public Sub AsNonParameterised_ReplacesLongerNamesFirst()
        ' @Id is a prefix of @IdLong. Replacing Id first would turn "@IdLong" into "1Long", which
        ' is why longer names go first. Names are accepted with or without the @.
        Dim query As New DCParameterisedQuery("SELECT * FROM T WHERE A = @Id AND B = @IdLong AND C = @Name",
            New DCProcedureParam() {New DCProcedureParam("Id", 1), New DCProcedureParam("@IdLong", 22), New DCProcedureParam("Name", Nothing)})

        ' AsNonParameterised takes the formatting function, and a Nothing value comes out as NULL.
        Assert.Equal("SELECT * FROM T WHERE A = 1 AND B = 22 AND C = NULL",
                     query.AsNonParameterised(AddressOf DCEngine.SQLServerStr))
    End Sub

    <Fact>
    Public Sub ParameterisedQueryToString_WritesAParameterWithNoValueAsNull()
        Dim query As New DCParameterisedQuery("SELECT @Id", New DCProcedureParam() {New DCProcedureParam With {.Name = "Id"}})
        ' ToString writes the SQL, then one "Param" line per parameter, each ending in a newline.
        Assert.Equal("SELECT @Id" & Environment.NewLine & "Param Id = NULL" & Environment.NewLine, query.ToString())
    End Sub

    <Fact>
    Public Sub Builders_WriteTheirStatements()
        Dim insert As New SQLInsertBuilder("Film")
        insert.SetFieldValue("Id", 1)
        insert.SetFieldValue("Title", "Up")
        insert.SetFieldRawSQLValue("Added", "GETDATE()")
        Assert.Equal("INSERT INTO Film (Id,Title,Added) VALUES (1,N'Up',GETDATE())", insert.ToString())

        Dim update As New SQLUpdateBuilder("Film")
        update.SetFieldValue("Title", "Old")
        ' A second SetFieldValue for the same field replaces the first, so only N'New' is written.
        update.SetFieldValue("Title", "New")
        update.AddWhereFilter("Id", SQLBaseBuilder.ComparisonOperator.EqualTo, 1)
        update.AddWhereFilter("Title", SQLBaseBuilder.ComparisonOperator.LikeString, "N%")
        ' Filters are joined with AND, and a double space comes before WHERE.
        Assert.Equal("UPDATE Film SET Title = N'New'  WHERE Id = 1 AND Title LIKE N'N%'", update.ToString())

        Dim delete As New SQLDeleteBuilder("Film")
        ' AddWhereAsSQLString puts the text in as written, with no formatting.
        delete.AddWhereAsSQLString("Id > 5")
        Assert.Equal("DELETE FROM Film  WHERE Id > 5", delete.ToString())
    End Sub

End Class
