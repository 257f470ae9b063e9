''' <summary>
''' A single field from a Dc List.
''' </summary>
Public Class DCField
    Private msName As String = ""
    Private mvValue As Object = Nothing
    Private msColumnTypeName As String = ""

    ''' <summary>
    ''' The name of the field.
    ''' </summary>
    Public Property Name() As String
        Get
            Return msName
        End Get
        Friend Set(ByVal Value As String)
            msName = Value
        End Set
    End Property

    ''' <summary>
    ''' The current value of the field.
    ''' </summary>
    Public Property Value() As Object
        Get
            Return mvValue
        End Get
        Friend Set(ByVal Value As Object)
            mvValue = Value
        End Set
    End Property

    ''' <summary>
    ''' The current value of the field. If the value is null, null or an empty string is returned
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ValueNoNull() As Object
        If mvValue Is Nothing Then
            ' The default comes from ColumnTypeName, which DCFields fills from the column's
            ' DataType.Name.
            Return DCEngine.DefaultCLRValue(msColumnTypeName)
        End If
        If IsDBNull(mvValue) Then
            Return DCEngine.DefaultCLRValue(msColumnTypeName)
        End If
        Return mvValue
    End Function

    ''' <summary>
    ''' The current value of the field. If the value is null, then the specified replacement value is returned instead.
    ''' </summary>
    ''' <param name="ValueIfNull">Value to return if value is null.</param>
    ''' <returns>The current value is returned unless the value is null. If the value is null, then the value passed as a parameter is returned.</returns>
    ''' <remarks></remarks>
    Public Function ValueNoNull(ByVal ValueIfNull As Object) As Object
        If mvValue Is Nothing Then
            Return ValueIfNull
        ElseIf IsDBNull(mvValue) Then
            Return ValueIfNull
        Else
            Return mvValue
        End If
    End Function

    ''' <summary>
    ''' The .NET type of the current value of the field.
    ''' </summary>
    ''' <remarks>This is the CLR type of the value, not the column type</remarks>
    Public ReadOnly Property DataTypeName() As String
        Get
            ' This is the type of the current value, so it can change row to row. A null database
            ' value gives DBNULL, and Nothing gives NOTHING.
            Return TypeName(mvValue).ToUpper()
        End Get
    End Property

    ''' <summary>
    ''' SQL column type of column (Only applies to DCLists of type ADO_RowSet)
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ColumnTypeName() As String
        Get
            Return msColumnTypeName
        End Get
        Friend Set(ByVal value As String)
            msColumnTypeName = value
        End Set
    End Property

End Class

Public Class DCFields

    Private moParentList As DCList
    Private moParentRow As DCRow
    Private mbParentIsList As Boolean
    Private mbParentIsRow As Boolean
    Private moDataTable As DataTable
    Private maFields() As DCField

    ''' <summary>
    ''' Clearing moDataTable makes SetDataSource re-read the table and re-size the field array on
    ''' next access. NextTable relies on this when it moves to another table.
    ''' </summary>
    Public WriteOnly Property ParentList() As DCList
        Set(ByVal Value As DCList)
            moParentList = Value
            moParentRow = Nothing
            mbParentIsList = True
            mbParentIsRow = False
            moDataTable = Nothing
        End Set
    End Property

    Friend WriteOnly Property ParentRow() As DCRow
        Set(ByVal Value As DCRow)
            moParentList = Nothing
            moParentRow = Value
            mbParentIsList = False
            mbParentIsRow = True
        End Set
    End Property

    ''' <summary>
    ''' Get a field by index.
    ''' </summary>
    ''' <value>A Field Index Number</value>
    ''' <returns>The field requested</returns>
    Default Public ReadOnly Property Field(ByVal index As Integer) As DCField
        Get
            ' Each column's DCField object is created once and reused for every row, and its Value
            ' is overwritten on each access. A DCField a caller kept from an earlier row therefore
            ' shows the row most recently read through this collection.
            SetDataSource()

            Dim oField As New DCField
            Dim nRow As Integer

            Try
                If Not moParentList Is Nothing Then
                    ' A list supplies its current row. A row parent always reads row 0 of its own
                    ' DataTable.
                    nRow = moParentList.CurrentRow
                Else
                    nRow = 0
                End If

                If Not maFields(index) Is Nothing Then
                    'We've already created this field object, so don't recreate it.
                    oField = maFields(index)
                Else
                    'Else need to create new field object
                    With oField
                        .Name = moDataTable.Columns.Item(index).ColumnName
                        .ColumnTypeName = moDataTable.Columns.Item(index).DataType.Name
                    End With
                    'Save field object for future use, so we can retrieve value from saved
                    'object rather than going back to the database each time.
                    maFields(index) = oField
                End If
                oField.Value = moDataTable.Rows.Item(nRow).Item(index)
                Return oField
            Catch
                ' Any failure, such as a bad index or an empty table with no row 0, is rethrown as
                ' this general exception.
                Throw New Exception("Requested Field '" & index & "' or Current Record does not exist")
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Get a field by name.
    ''' </summary>
    ''' <value>A Field Name</value>
    ''' <returns>The field requested.</returns>
    Default Public ReadOnly Property Field(ByVal name As String) As DCField
        Get
            SetDataSource()
            Dim intColIndex As Integer

            intColIndex = moDataTable.Columns.IndexOf(name)
            ' IndexOf returns -1 for an unknown name. The name form is not accepted for missing
            ' columns.
            If intColIndex = -1 Then
                Throw New Exception("Requested Field '" & name & "' does not exist")
            End If

            Return Field(intColIndex)
        End Get
    End Property

    ''' <summary>
    ''' Get a field by field index or field name.
    ''' </summary>
    ''' <value>field index or name.</value>
    ''' <returns>The field requested</returns>
    Default Public ReadOnly Property Field(ByVal index As Object) As DCField
        Get
            SetDataSource()
            ' A numeric string such as "2" is taken as column index 2, so a column whose name is
            ' numeric cannot be reached by name through this overload.
            If IsNumeric(index) Then
                'Get by column index
                Return Field(CInt(index))

            Else
                'Get by column name
                Return Field(index.ToString())
            End If
        End Get
    End Property

    Public ReadOnly Property ContainsField(ByVal Name As String) As Boolean
        Get
            SetDataSource()
            Return moDataTable.Columns.Contains(Name)
        End Get
    End Property

    Private Sub SetDataSource()
        If moDataTable Is Nothing Then
            If Not moParentList Is Nothing Then
                moDataTable = moParentList.DataTable
            Else
                moDataTable = moParentRow.DataTable
            End If
            ' Sized to the current table's column count. Fields cached from a previous table are
            ' discarded.
            ReDim maFields(moDataTable.Columns.Count - 1)
        End If
    End Sub

End Class

''' <summary>
''' A DC List object.
''' </summary>
''' <remarks>This should be created only by the engine - never by consuming code.</remarks>
Public Class DCList
    Implements IDcList
    Implements IDisposable

    Private moDS As DataSet
    Private moFields As DCFields
    Private mbInit As Boolean = False
    ''' <summary>
    ''' Starts at -1 so the first NextTable, run from BaseSet, lands on table 0.
    ''' </summary>
    Private mnTableIndex As Integer = -1
    Private mnRowCount As Integer = 0
    Private mnFieldCount As Integer = 0
    Private mnCurrentRow As Integer = -1
    Private m_blnIsDisposed As Boolean

    Protected Friend Sub New()
        moFields = New DCFields
        moFields.ParentList = Me
    End Sub

    ''' <summary>
    ''' Returns the underlying data as XML
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetXML() As String
        Return moDS.GetXml
    End Function

    ''' <summary>
    ''' Returns the schema of the underlying data as XML Schema
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetXMLSchema() As String
        Return moDS.GetXmlSchema
    End Function

    Protected Friend Property BaseSet() As DataSet
        Get
            Return moDS
        End Get
        Set(ByVal Value As DataSet)
            moDS = Value
            NextTable()
        End Set
    End Property

    ''' <summary>
    ''' Moves to the following table and resets the row to 0 with mbInit set. It throws when no
    ''' table exists at the new index, including a DataSet with no tables.
    ''' </summary>
    Friend Sub NextTable()
        mnTableIndex += 1
        mnRowCount = moDS.Tables.Item(mnTableIndex).Rows.Count
        mnFieldCount = moDS.Tables.Item(mnTableIndex).Columns.Count
        ' Reassigning ParentList drops the DCFields cached table and field objects from the
        ' previous table.
        moFields.ParentList = Me
        mbInit = True
        mnCurrentRow = 0
    End Sub

    ''' <summary>
    ''' Returns the underlying datatable for more functionality/expansion.
    ''' </summary>
    ''' <remarks>In general, this should not be used.</remarks>
    Public ReadOnly Property DataTable() As System.Data.DataTable Implements IDcList.DataTable
        Get
            Return moDS.Tables.Item(mnTableIndex)
        End Get
    End Property

    ''' <summary>
    ''' Returns the current row number in the table. (This is not particularly useful to consuming code.)
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property CurrentRow() As Integer Implements IDcList.CurrentRow
        Get
            Return mnCurrentRow
        End Get
    End Property

    ''' <summary>
    ''' Returns the field collection for the list.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property Fields() As DCFields
        Get
            Return moFields
        End Get
    End Property

    ''' <summary>
    ''' Returns the number of rows in the list.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property RowCount() As Integer Implements IDcList.RowCount
        Get
            Return mnRowCount
        End Get
    End Property

    ''' <summary>
    ''' Returns the number of fields per row in the list.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property FieldCount() As Integer Implements IDcList.FieldCount
        Get
            Return mnFieldCount
        End Get
    End Property

    ''' <summary>
    ''' Move to a specific row in the list, or reset the pointer to the beginning of the list.
    ''' </summary>
    ''' <param name="RowIndex">The row to move to.  0 is a valid value.</param>
    ''' <returns>Returns True if successful, false otherwise (Not enough rows, the query returned nothing)</returns>
    ''' <remarks></remarks>
    Public Function MoveTo(ByVal RowIndex As Integer) As Boolean Implements IDcList.MoveTo
        ' Returns False for an empty list or an index past the last row, leaving the position
        ' unchanged.
        If mnRowCount < 1 Then
            Return False
        End If
        If RowIndex >= mnRowCount Then
            Return False
        End If

        ' MoveTo(0) sets mbInit so the next MoveNext stays on row 0. For any other row, the next
        ' MoveNext advances past it.
        If RowIndex = 0 Then
            mbInit = True
        Else
            mbInit = False
        End If
        mnCurrentRow = RowIndex
        MoveTo = True
    End Function

    ''' <summary>
    ''' Move to the next row in the list
    ''' </summary>
    ''' <returns>Returns True if a row exists to move to, </returns>
    ''' <remarks></remarks>
    Public Function MoveNext() As Boolean Implements IDcList.MoveNext
        ' mbInit means the cursor is already on row 0 but the first MoveNext must not advance.
        ' With 3 rows, MoveNext returns True (row 0), True (row 1), True (row 2), then False.
        If mbInit Then
            If mnRowCount < 1 Then
                Return False
            End If
            mbInit = False
            Return True
        Else
            ' At the end of the list MoveNext returns False and the current row stays on the last
            ' row.
            If mnCurrentRow + 1 > (mnRowCount - 1) Then
                Return False
            Else
                mnCurrentRow = mnCurrentRow + 1
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Resets the pointer to the start of the list.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ResetPointer()
        ' On an empty list this does nothing.
        If mnRowCount > 0 Then
            mnCurrentRow = 0
            mbInit = True
        End If
    End Sub

    Public Function FieldValue(ByVal Index As Object) As Object
        Return Fields(Index).Value
    End Function
    ''' <summary>
    ''' The Integer is passed as Object. Field(Object) then sees it as numeric and looks it up by
    ''' index.
    ''' </summary>
    Private Function IDcList_FieldValue(index As Integer) As Object Implements IDcList.FieldValue
        Return FieldValue(index)
    End Function

    Private Function IDcList_FieldValue(name As String) As Object Implements IDcList.FieldValue
        Return FieldValue(name)
    End Function

    Public Function FieldValueNoNull(ByVal Index As Object) As Object
        Return Fields(Index).ValueNoNull()
    End Function

    Public Function FieldValueNoNull(ByVal Index As Object, ByVal ValueIfNull As Object) As Object
        Return Fields(Index).ValueNoNull(ValueIfNull)
    End Function
    Private Function IDcList_FieldValueNoNull(index As Integer, valueIfNull As Object) As Object Implements IDcList.FieldValueNoNull
        Return FieldValueNoNull(index, valueIfNull)
    End Function

    Private Function IDcList_FieldValueNoNull(name As String, valueIfNull As Object) As Object Implements IDcList.FieldValueNoNull
        Return FieldValueNoNull(name, valueIfNull)
    End Function
    ''' <summary>
    ''' Creates a DCList from a generic IEnumerable. Similar to using ToList().
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="backingData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CreateFromEnumerable(Of T)(backingData As System.Collections.Generic.IEnumerable(Of T)) As DCList
        ' Columns come from T's public instance properties, and the table is named after T.
        ' DataTable does not accept Nullable(Of ...) column types, so such a property gets a
        ' column of its underlying type, where a null value is DBNull.
        Dim dt As New System.Data.DataTable(GetType(T).Name)
        Dim props As Reflection.PropertyInfo() = GetType(T).GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
        For Each prop As Reflection.PropertyInfo In props
            dt.Columns.Add(prop.Name, If(Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType))
        Next

        For Each item In backingData
            Dim values(props.Length - 1) As Object

            For i As Integer = 0 To props.Length - 1
                ' Column and value order both come from the same props array, so they line up
                ' whatever order GetProperties returns.
                values(i) = props(i).GetValue(item, Nothing)
            Next

            Dim row As System.Data.DataRow = dt.NewRow
            row.ItemArray = values

            dt.Rows.Add(row)
        Next

        Dim ds As New System.Data.DataSet
        ds.Tables.Add(dt)

        Dim newList As New DCList
        ' Positions the new list on its single table at row 0.
        newList.BaseSet = ds

        Return newList
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True) 'Call our Overload
        GC.SuppressFinalize(Me) 'Tell GC to remove us from the finalization queue
    End Sub

    ''' <summary>
    ''' The disposed flag is set even when Disposing is False, but resources are released only on
    ''' the True path. A later call does nothing either way.
    ''' </summary>
    Public Sub Dispose(ByVal Disposing As Boolean)
        If Not m_blnIsDisposed Then
            If Disposing Then
                DisposeResources()
            End If
        End If
        m_blnIsDisposed = True
    End Sub

    Protected Overridable Sub DisposeResources()
        If moDS IsNot Nothing Then
            moDS.Dispose()
        End If
    End Sub
End Class
