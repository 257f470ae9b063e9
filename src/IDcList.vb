''' <summary>
''' Represents an instance of a calrevel data record list after a Select statement.
''' </summary>
''' <version>1.0.0</version>
Public Interface IDcList
    Inherits IDisposable

#Region "Public Properties"

    ''' <summary>
    ''' Specifies the DataTable for the DCList.
    ''' </summary>
    ReadOnly Property DataTable() As DataTable

    ''' <summary>
    ''' The index of the current record within the list.
    ''' </summary>
    ReadOnly Property CurrentRow() As Integer

    ''' <summary>
    ''' The number of records loaded in a list.  To use, call ReadSelectStmt
    ''' first.
    ''' </summary>
    ReadOnly Property RowCount() As Integer

    ''' <summary>
    ''' The number of fields in the record (column).
    ''' </summary>
    ''' <remarks>Before using this method, attempt to get a record first
    ''' by calling ReadSelectStmt.  Errors will be returned if no record
    ''' was read.</remarks>
    ReadOnly Property FieldCount() As Integer

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Moves the current row to a given index.
    ''' </summary>
    ''' <param name="rowIndex">Specifies the row index.</param>
    ''' <returns>A boolean value indicating if the method is successful.</returns>
    Function MoveTo(ByVal rowIndex As Integer) As Boolean

    ''' <summary>
    ''' Moves to the next row in the DataTable.
    ''' </summary>
    ''' <returns>True if there are more rows, otherwise if the end of the
    ''' table was reached, False is returned indicating there are no more 
    ''' rows to read.</returns>
    Function MoveNext() As Boolean

    ''' <summary>
    ''' Returns the field value.
    ''' </summary>
    ''' <param name="index">The index of the field.</param>
    ''' <returns>An object representing the field value.</returns>
    Function FieldValue(ByVal index As Integer) As Object


    ''' <summary>
    ''' Returns the field value.
    ''' </summary>
    ''' <param name="name">The name of the field.</param>
    ''' <returns>An object representing the field value.</returns>
    Function FieldValue(ByVal name As String) As Object


    ''' <summary>
    ''' Returns a value without getting a DBNULL
    ''' </summary>
    ''' <param name="index">The index of the field</param>
    ''' <param name="valueIfNull">An optional value to be returned in
    ''' case it's a NULL value or for a field that does not exist.</param>
    Function FieldValueNoNull(ByVal index As Integer, ByVal valueIfNull As Object) As Object
    
    ''' <summary>
    ''' Returns a value without getting a DBNULL
    ''' </summary>
    ''' <param name="name">The name of the field</param>
    ''' <param name="valueIfNull">An optional value to be returned in
    ''' case it's a NULL value or for a field that does not exist.</param>
    Function FieldValueNoNull(ByVal name As String, ByVal valueIfNull As Object) As Object

#End Region

End Interface
