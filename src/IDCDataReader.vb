Public Interface IDCDataReader
    Inherits System.Data.IDataReader

    ''' <summary>
    ''' Gets the value of the specified column base on the field name.
    ''' </summary>
    Overloads Function GetValue(ByVal name As String) As Object

    ''' <summary>
    ''' Gets the value of the specified column as a System.Object, replaces DBNull with nullValue.
    ''' </summary>
    Overloads Function GetValue(ByVal i As Integer, ByVal nullValue As Object) As Object

    ''' <summary>
    ''' Gets the value of the specified column base on the field name as a System.Object, replaces DBNull with nullValue.
    ''' </summary>
    Overloads Function GetValue(ByVal name As String, ByVal nullValue As Object) As Object


    ''' <summary>
    ''' Gets the value of a boo in the column base on the field name.
    ''' </summary>
    Overloads Function GetBoolean(ByVal name As String) As Boolean

    ''' <summary>
    ''' Gets the value of a boo in the column, replaces DBNull with nullValue.
    ''' </summary>
    Overloads Function GetBoolean(ByVal i As Integer, ByVal nullValue As Boolean) As Boolean

    ''' <summary>
    ''' Gets the value of a boo in the column base on the field name, replaces DBNull with nullValue.
    ''' </summary>
    Overloads Function GetBoolean(ByVal name As String, ByVal nullValue As Boolean) As Boolean


    ''' <summary>
    ''' Gets the value off a byte in the column base on the field name.
    ''' </summary>
    Overloads Function GetByte(ByVal name As String) As Byte

    ''' <summary>
    ''' Gets the value off a byte in the column, replaces DBNull with nullValue.
    ''' </summary>
    Overloads Function GetByte(ByVal i As Integer, ByVal nullValue As Byte) As Byte

    ''' <summary>
    ''' Gets the value off a byte in the column base on the field name, replaces DBNull with nullValue.
    ''' </summary>
    Overloads Function GetByte(ByVal name As String, ByVal nullValue As Byte) As Byte


    ''' <summary>
    ''' Gets the value of a 16-bit signed integer in the column base on the field name.
    ''' </summary>
    Overloads Function GetInt16(ByVal name As String) As Int16

    ''' <summary>
    ''' Gets the value of a 16-bit signed integer in the column, replaces DBNull with nullValue.
    ''' </summary>
    Overloads Function GetInt16(ByVal i As Integer, ByVal nullValue As Int16) As Int16

    ''' <summary>
    ''' Gets the value of a 16-bit signed integer in the column base on the field name, replaces DBNull with nullValue.
    ''' </summary>
    Overloads Function GetInt16(ByVal name As String, ByVal nullValue As Int16) As Int16


    ''' <summary>
    ''' Gets the value of a 32-bit signed integer in the column base on the name.
    ''' </summary>
    Overloads Function GetInt32(ByVal name As String) As Int32

    ''' <summary>
    ''' Gets the value of a 32-bit signed integer in the column, replaces DBNull with nullValue.
    ''' </summary>
    Overloads Function GetInt32(ByVal i As Integer, ByVal nullValue As Int32) As Int32

    ''' <summary>
    ''' Gets the value of a 32-bit signed integer in the column base on the name, replaces DBNull with nullValue.
    ''' </summary>
    Overloads Function GetInt32(ByVal name As String, ByVal nullValue As Int32) As Int32


    ''' <summary>
    ''' Gets the value of a 64-bit signed integer in the column base on the field name.
    ''' </summary>
    Overloads Function GetInt64(ByVal name As String) As Int64

    ''' <summary>
    ''' Gets the value of a 64-bit signed integer in the column, replaces DBNull with nullValue.
    ''' </summary>
    Overloads Function GetInt64(ByVal i As Integer, ByVal nullValue As Int64) As Int64

    ''' <summary>
    ''' Gets the value of a 64-bit signed integer in the column base on the field name, replaces DBNull with nullValue.
    ''' </summary>
    Overloads Function GetInt64(ByVal name As String, ByVal nullValue As Int64) As Int64


    ''' <summary>
    '''  Gets the value of a float_ in the column base on the field name.
    ''' </summary>
    Overloads Function GetFloat(ByVal name As String) As Single

    ''' <summary>
    ''' Gets the value of a float_ in the column, replaces DBNull with nullValue.
    ''' </summary>
    Overloads Function GetFloat(ByVal i As Integer, ByVal nullValue As Single) As Single

    ''' <summary>
    ''' Gets the value of a float_ in the column base on the field name, replaces DBNull with nullValue.
    ''' </summary>
    Overloads Function GetFloat(ByVal name As String, ByVal nullValue As Single) As Single


    ''' <summary>
    ''' Gets the value of a double in the column base on the field name.
    ''' </summary>
    Overloads Function GetDouble(ByVal name As String) As Double

    ''' <summary>
    ''' Gets the value of a double in the column, replaces DBNull with nullValue.
    ''' </summary>
    Overloads Function GetDouble(ByVal i As Integer, ByVal nullValue As Double) As Double

    ''' <summary>
    ''' Gets the value of a double in the column base on the field name, replaces DBNull with nullValue.
    ''' </summary>
    Overloads Function GetDouble(ByVal name As String, ByVal nullValue As Double) As Double


    ''' <summary>
    ''' Gets the value of a decimal in the column base on the field name.
    ''' </summary>
    Overloads Function GetDecimal(ByVal name As String) As Decimal

    ''' <summary>
    ''' Gets the value of a decimal in the column, replaces DBNull with nullValue.
    ''' </summary>
    Overloads Function GetDecimal(ByVal i As Integer, ByVal nullValue As Decimal) As Decimal

    ''' <summary>
    ''' Gets the value of a decimal in the column base on the field name, replaces DBNull with nullValue.
    ''' </summary>
    Overloads Function GetDecimal(ByVal name As String, ByVal nullValue As Decimal) As Decimal


    ''' <summary>
    ''' Gets the value of a char in the column base on the field name.
    ''' </summary>
    Overloads Function GetChar(ByVal name As String) As Char

    ''' <summary>
    ''' Gets the value of a char in the column, replaces DBNull with nullValue.
    ''' </summary>
    Overloads Function GetChar(ByVal i As Integer, ByVal nullValue As Char) As Char

    ''' <summary>
    ''' Gets the value of a char in the column base on the field name, replaces DBNull with nullValue.
    ''' </summary>
    Overloads Function GetChar(ByVal name As String, ByVal nullValue As Char) As Char


    ''' <summary>
    ''' Gets the value of a string in the column base on the field name.
    ''' </summary>
    Overloads Function GetString(ByVal name As String) As String

    ''' <summary>
    ''' Gets the value of a string in the column, replaces DBNull with nullValue.
    ''' </summary>
    Overloads Function GetString(ByVal i As Integer, ByVal nullValue As String) As String

    ''' <summary>
    ''' Gets the value of a string in the column base on the field name, replaces DBNull with nullValue.
    ''' </summary>
    Overloads Function GetString(ByVal name As String, ByVal nullValue As String) As String


    ''' <summary>
    ''' Gets the value of aa DateTime in the column base on the field name.
    ''' </summary>
    Overloads Function GetDateTime(ByVal name As String) As DateTime

    ''' <summary>
    ''' Gets the value of aa DateTime in the column, replaces DBNull with nullValue.
    ''' </summary>
    Overloads Function GetDateTime(ByVal i As Integer, ByVal nullValue As DateTime) As DateTime

    ''' <summary>
    ''' Gets the value of aa DateTime in the column base on the field name, replaces DBNull with nullValue.
    ''' </summary>
    Overloads Function GetDateTime(ByVal name As String, ByVal nullValue As DateTime) As DateTime


    ''' <summary>
    ''' Gets the value of a Guid in the column base on the field name.
    ''' </summary>
    Overloads Function GetGuid(ByVal name As String) As Guid

    ''' <summary>
    ''' Gets the value of a Guid in the column, replaces DBNull with nullValue.
    ''' </summary>
    Overloads Function GetGuid(ByVal i As Integer, ByVal nullValue As Guid) As Guid

    ''' <summary>
    ''' Gets the value of a Guid in the column base on the field name, replaces DBNull with nullValue.
    ''' </summary>
    Overloads Function GetGuid(ByVal name As String, ByVal nullValue As Guid) As Guid


    ''' <summary>
    ''' Gets the bytes in the column base on the field name.
    ''' </summary>
    Overloads Function GetBytes(ByVal name As String, ByVal fieldOffset As Long, ByVal buffer() As Byte, ByVal bufferOffset As Integer, ByVal length As Integer) As Long

    ''' <summary>
    ''' Gets the chars in the column base on the field name.
    ''' </summary>
    Overloads Function GetChars(ByVal name As String, ByVal fieldOffset As Long, ByVal buffer() As Char, ByVal bufferOffset As Integer, ByVal length As Integer) As Long


    ''' <summary>
    ''' Gets the System.Data.IDataReader in the column base on the field name.
    ''' </summary>
    Overloads Function GetData(ByVal name As String) As IDataReader


    ''' <summary>
    ''' Gets whether the column is set to System.DBNull.
    ''' </summary>
    Overloads Function IsDBNull(ByVal name As String) As Boolean

    ''' <summary>
    ''' Gets the SQL Server DataType name for the specified column.
    ''' </summary>
    Overloads Function GetDataTypeName(ByVal name As String) As String

    ''' <summary>
    ''' Gets the System.Type that is the data type of the object.
    ''' </summary>
    Overloads Function GetFieldType(ByVal name As String) As Type

    Function MoveNext() As Boolean

    ''' <summary>
    ''' Returns the field value.
    ''' </summary>
    ''' <param name="index">The index or name of the field.</param>
    ''' <returns>An object representing the field value.</returns>
    Function FieldValue(ByVal index As Object) As Object

    ''' <summary>
    ''' Returns the field value.
    ''' </summary>
    ''' <param name="index">The index or name of the field.</param>
    ''' <returns>An object representing the field value.</returns>
    Function FieldValueNoNull(ByVal index As Object) As Object

    ''' <summary>
    ''' Returns the value of the specified field without DBnull
    ''' </summary>
    ''' <param name="index">The name or the index location of the field.</param>
    ''' <param name="valueIfNull">An optional value to be returned in case it's a NULL
    ''' value for the specified field.</param>
    ''' <returns>An object of the value specified.</returns>
    Function FieldValueNoNull(ByVal index As Object, ByVal valueIfNull As Object) As Object
End Interface
