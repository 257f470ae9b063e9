''' <summary>
''' Lists and rows built from data the caller hands in, read the way callers read them.
''' </summary>
Public Class DCListTests

    ''' <summary>
    ''' Row 2 holds DBNull in Title and Opened, so the tests can check null handling.
    ''' </summary>
    Private Shared Function FilmTable() As DataTable
        Dim dt As New DataTable("Film")
        dt.Columns.Add("Id", GetType(Integer))
        dt.Columns.Add("Title", GetType(String))
        dt.Columns.Add("Opened", GetType(DateTime))
        dt.Rows.Add(1, "Up", New DateTime(2009, 5, 29))
        dt.Rows.Add(2, DBNull.Value, DBNull.Value)
        dt.Rows.Add(3, "Cars", New DateTime(2006, 6, 9))
        Return dt
    End Function

    Private Shared Function FilmList() As DCList
        Dim list As DCList = Nothing
        ' GetList returns True and fills the list through its ByRef argument.
        Assert.True(New DCEngine().GetList(FilmTable(), list))
        Return list
    End Function

    <Fact>
    Public Sub GetListFromDataTable_MovesThroughEveryRow()
        Dim list As DCList = FilmList()
        Assert.Equal(3, list.RowCount)
        Assert.Equal(3, list.FieldCount)

        Dim ids As New List(Of Object)
        ' The cursor starts before the first row, so the first MoveNext lands on row 0 and the
        ' loop visits all three rows.
        While list.MoveNext()
            ids.Add(list.FieldValue(0))
        End While
        Assert.Equal(New Object() {1, 2, 3}, ids.ToArray())
        ' After MoveNext returns False, the cursor stays on the last row, which has the zero-based
        ' index 2.
        Assert.Equal(2, list.CurrentRow)
    End Sub

    <Fact>
    Public Sub MoveTo_PositionsTheCursor()
        Dim list As DCList = FilmList()
        ' An index equal to RowCount is out of range, so MoveTo refuses it.
        Assert.False(list.MoveTo(3))
        Assert.True(list.MoveTo(2))
        Assert.Equal("Cars", list.FieldValue("Title"))
        ' The cursor is on the last row, so there is nowhere to move.
        Assert.False(list.MoveNext())

        ' After MoveTo(0) the next MoveNext stays on the first row.
        Assert.True(list.MoveTo(0))
        Assert.True(list.MoveNext())
        Assert.Equal(1, list.FieldValue("Id"))
    End Sub

    <Fact>
    Public Sub FieldValueNoNull_GivesTheColumnDefaultOrTheCallersValue()
        Dim list As DCList = FilmList()
        list.MoveTo(1)
        Assert.Equal(DBNull.Value, list.FieldValue("Title"))
        ' With no fallback, a null gives the column type's default: an empty string for String,
        ' and DateTime(100, 1, 1) for DateTime.
        Assert.Equal("", list.FieldValueNoNull("Title"))
        Assert.Equal(New DateTime(100, 1, 1), list.FieldValueNoNull(2))
        Assert.Equal("none", list.FieldValueNoNull("Title", "none"))
        ' The fallback is used only for null; Id 2 is not null, so 2 comes back rather than 0.
        Assert.Equal(2, list.FieldValueNoNull("Id", 0))

        Dim asInterface As IDcList = list
        Assert.Equal("none", asInterface.FieldValueNoNull(1, "none"))
        ' An unknown column name throws rather than returning DBNull.
        Assert.Throws(Of Exception)(Function() list.FieldValue("Missing"))
    End Sub

    <Fact>
    Public Sub GetListFromXml_ReadsWhatGetXmlWrote()
        Dim source As DCList = FilmList()
        Dim list As DCList = Nothing
        ' The schema and the data are passed as separate XML, and the schema keeps the column
        ' types, so Opened comes back as a DateTime and Id as an Integer.
        Assert.True(New DCEngine().GetList(source.GetXMLSchema(), source.GetXML(), list))

        Assert.Equal(3, list.RowCount)
        list.MoveTo(2)
        Assert.Equal(New DateTime(2006, 6, 9), list.FieldValue("Opened"))
        Assert.Equal(3, list.FieldValue("Id"))
    End Sub

    <Fact>
    Public Sub GetListFromDataSet_StartsOnTheFirstTable()
        Dim ds As New DataSet
        ds.Tables.Add(FilmTable())
        Dim list As DCList = Nothing
        Assert.True(New DCEngine().GetList(ds, list))
        ' The list wraps the DataSet's first table itself, not a copy of it.
        Assert.Same(ds.Tables(0), list.DataTable)
        Assert.True(list.MoveNext())
        Assert.Equal("Up", list.FieldValue(1))
    End Sub

    Public Class Seat
        Public Property Row As String
        Public Property Number As Integer
        ''' <summary>
        ''' A Decimal? left unset becomes DBNull in its column.
        ''' </summary>
        Public Property Price As Decimal?
    End Class

    <Fact>
    Public Sub CreateFromEnumerable_MakesAColumnPerProperty()
        ' The table takes its name from the element type, with one column per property and one row
        ' per item.
        Dim list As DCList = DCList.CreateFromEnumerable({New Seat With {.Row = "A", .Number = 1}, New Seat With {.Row = "B", .Number = 7, .Price = 9.5D}})
        Assert.Equal("Seat", list.DataTable.TableName)
        Assert.Equal(2, list.RowCount)
        Assert.Equal(DBNull.Value, list.FieldValue("Price"))
        list.MoveTo(1)
        Assert.Equal("B", list.FieldValue("Row"))
        Assert.Equal(7, list.FieldValue("Number"))
        Assert.Equal(9.5D, list.FieldValue("Price"))
    End Sub

    ''' <summary>
    ''' The reader that provider mode hands out over a list.
    ''' </summary>
    <Fact>
    Public Sub DCListReader_CopiesNoMoreThanAskedAndFallsBackOnABadValue()
        Dim dt As New DataTable("Ticket")
        dt.Columns.Add("Code", GetType(Byte()))
        dt.Columns.Add("Letters", GetType(Char()))
        dt.Columns.Add("Key", GetType(Object))
        dt.Rows.Add(New Byte() {1, 2, 3, 4, 5, 6}, "abcdef".ToCharArray(), "not a guid")
        Dim list As DCList = Nothing
        Assert.True(New DCEngine().GetList(dt, list))
        Using reader As New DCListReader(list)
            Assert.True(reader.Read())
            Dim bytes(7) As Byte
            ' This copies 2 bytes from field offset 1, which are 2 and 3, into buffer positions 0
            ' and 1, and returns the count copied.
            Assert.Equal(2L, reader.GetBytes(0, 1, bytes, 0, 2))
            ' This copies 1 byte from field offset 0, which is 1, into buffer position 6;
            ' untouched positions stay 0, giving {2,3,0,0,0,0,1,0}.
            Assert.Equal(1L, reader.GetBytes("Code", 0, bytes, 6, 1))
            Assert.Equal(New Byte() {2, 3, 0, 0, 0, 0, 1, 0}, bytes)
            Dim letters(7) As Char
            Assert.Equal(2L, reader.GetChars(1, 0, letters, 0, 2))
            ' One character from field offset 2, c, goes to buffer position 2, after a and b from
            ' the first call; position 3 is never written.
            Assert.Equal(1L, reader.GetChars("Letters", 2, letters, 2, 1))
            Assert.Equal("abc", New String(letters, 0, 3))
            Assert.Equal(ChrW(0), letters(3))
            ' "not a guid" cannot be read as a Guid, so the caller's fallback is returned instead
            ' of an exception.
            Assert.Equal(Guid.Empty, reader.GetGuid("Key", Guid.Empty))
        End Using
    End Sub

    <Fact>
    Public Sub DCRow_ReadsItsFirstRow()
        Dim row As New DCRow
        ' A DCRow reads the first row of the table it is given, with no move needed.
        row.DataTable = FilmTable()
        Assert.Equal(3, row.FieldCount)
        Assert.Equal("Up", row.FieldValue("Title"))
        ' The fallback of -1 goes unused because Id holds 1.
        Assert.Equal(1, row.FieldValueNoNull(0, -1))
    End Sub

End Class
