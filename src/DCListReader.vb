' DCListReader wraps a DCList so that it can be given to any class
' that requires an object implementing the IDataReader interface.

''' <summary>
''' A data reader over a DCList that implements <see cref="System.Data.IDataReader" />.
''' </summary>
''' <remarks>
''' <p>
''' Although DCList is convenient, it is impractical for some applications with a large number
''' of records and/or a large number of fields per record. In such cases, an implementation of
''' System.Data.IDataReader is needed.
''' </p>
''' </remarks>
Friend Class DCListReader
    Implements IDCDataReader
    Implements System.Data.IDataReader

    '--------------------------------------------------------------------------------
    '   member variables
    '--------------------------------------------------------------------------------
    Private m_DCList As DCList
    ''' <summary>
    ''' Each reader creates its own ErrorLog in the constructor. LogException is the only shown
    ''' writer, recording the exceptions that the name-based overloads taking a default swallow.
    ''' </summary>
    Private m_ErrorLog As ErrorLog
    Private Const ERROR_SOURCE As String = "DCListReader"  ' For the ErrorLog

    '--------------------------------------------------------------------------------
    '   (de)constructor
    '--------------------------------------------------------------------------------
    Friend Sub New(ByVal list As DCList)
        ' Rejecting Nothing means every member can use m_DCList without a check until Close or
        ' Dispose clears it. After that, members that touch it raise NullReferenceException,
        ' except the name-based overloads taking a default, which log it and return the default.
        If (list Is Nothing) Then Throw New ArgumentNullException("list")
        m_DCList = list
        m_ErrorLog = New ErrorLog
    End Sub

    '--------------------------------------------------------------------------------
    '   class functions
    '--------------------------------------------------------------------------------
    'Implements IDataRecord.GetValue

    Public Function GetValue(ByVal columnIndex As Integer) As Object Implements IDataRecord.GetValue
        ' Passes only the index, with no value-if-null argument, and returns the result
        ' unconverted. Unlike the name overloads that take a default, the index-based overloads
        ' have no Try, so any failure reaches the caller.
        Return m_DCList.FieldValueNoNull(columnIndex)
    End Function


    ''' <summary>
    ''' This one-argument name overload has no Try, unlike the two-argument one below, so a failed
    ''' lookup in the list reaches the caller.
    ''' </summary>
    Public Function GetValue(ByVal columnName As String) As Object Implements IDCDataReader.GetValue
        Return m_DCList.FieldValueNoNull(columnName)
    End Function

    Public Function GetValue(ByVal columnIndex As Integer, ByVal valueIfNull As Object) As Object Implements IDCDataReader.GetValue
        Return m_DCList.FieldValueNoNull(columnIndex, valueIfNull)
    End Function

    ''' <summary>
    ''' Shared by every name-based overload that takes a default: any exception from the lookup or
    ''' the conversion is logged through LogException and valueIfNull is returned, so a failure
    ''' reads as the default instead of surfacing.
    ''' </summary>
    Public Function GetValue(ByVal columnName As String, ByVal valueIfNull As Object) As Object Implements IDCDataReader.GetValue
        Try
            Return m_DCList.FieldValueNoNull(columnName, valueIfNull)
        Catch ex As Exception
            LogException(ex)
        End Try
        ' If any exceptions occur, just return the value passed to this function
        Return valueIfNull
    End Function

    ''' <summary>
    ''' Copies the raw stored field values, not FieldValueNoNull results, so nulls come through
    ''' exactly as the list holds them.
    ''' </summary>
    Public Function GetValues(ByVal values() As Object) As Integer Implements IDataRecord.GetValues
        Dim index As Integer
        Dim numValuesToGet As Integer
        ' The count is the smaller of the array size and FieldCount. A 5-slot array against 3
        ' fields fills slots 0 to 2, leaves slots 3 and 4 untouched and returns 3. An empty array
        ' gives Min 0, the loop runs from 0 to -1 zero times, and 0 is returned.
        numValuesToGet = Math.Min(values.Length, m_DCList.FieldCount) - 1
        For index = 0 To numValuesToGet
            values(index) = m_DCList.Fields(index).Value
        Next index
        Return numValuesToGet + 1
    End Function

    ''' <summary>
    ''' The indexers use the same lookups as the one-argument GetValue overloads, so reader(i) and
    ''' GetValue(i) give identical results.
    ''' </summary>
    Public ReadOnly Property Item(ByVal columnIndex As Int32) As Object Implements IDataRecord.Item
        Get
            Return m_DCList.FieldValueNoNull(columnIndex)
        End Get
    End Property

    Public ReadOnly Property Item(ByVal columnName As String) As Object Implements IDataRecord.Item
        Get
            Return m_DCList.FieldValueNoNull(columnName)
        End Get
    End Property

    'Implements IDataRecord.GetBoolean
    Public Function GetBoolean(ByVal columnIndex As Int32) As Boolean Implements IDataRecord.GetBoolean
        ' Each typed index overload passes a zero-like default of its target type as the
        ' value-if-null argument, then converts with the VB conversion functions. A stored number
        ' converts by VB rules, so any nonzero value gives True. A value that cannot convert
        ' throws InvalidCastException to the caller.
        Return CBool(m_DCList.FieldValueNoNull(columnIndex, False))
    End Function
    Public Function GetBoolean(ByVal columnName As String) As Boolean Implements IDCDataReader.GetBoolean
        ' Every one-argument name overload forwards to its two-argument form, so it inherits the
        ' catch-and-return-default behaviour, here with False as the default.
        Return GetBoolean(columnName, False)
    End Function
    Public Function GetBoolean(ByVal columnIndex As Int32, ByVal valueIfNull As Boolean) As Boolean Implements IDCDataReader.GetBoolean
        Return CBool(m_DCList.FieldValueNoNull(columnIndex, valueIfNull))
    End Function
    Public Function GetBoolean(ByVal columnName As String, ByVal valueIfNull As Boolean) As Boolean Implements IDCDataReader.GetBoolean
        Try
            Return CBool(m_DCList.FieldValueNoNull(columnName, valueIfNull))
        Catch ex As Exception
            LogException(ex)
            Return valueIfNull
        End Try
    End Function


    'Implements IDataRecord.GetByte
    Public Function GetByte(ByVal columnIndex As Integer) As Byte Implements IDataRecord.GetByte
        ' CByte throws OverflowException for values outside 0 to 255, for example a stored 300,
        ' and this index overload lets that propagate.
        Return CByte(m_DCList.FieldValueNoNull(columnIndex, 0))

    End Function
    Public Function GetByte(ByVal columnName As String) As Byte Implements IDCDataReader.GetByte
        Return GetByte(columnName, CByte(0))
    End Function
    Public Function GetByte(ByVal columnIndex As Integer, ByVal valueIfNull As Byte) As Byte Implements IDCDataReader.GetByte
        Return CByte(m_DCList.FieldValueNoNull(columnIndex, valueIfNull))
    End Function

    Public Function GetByte(ByVal columnName As String, ByVal valueIfNull As Byte) As Byte Implements IDCDataReader.GetByte
        Try
            ' A stored 300 raises OverflowException inside the Try, so this overload logs it and
            ' returns valueIfNull instead.
            Return CByte(m_DCList.FieldValueNoNull(columnName, valueIfNull))
        Catch ex As Exception
            LogException(ex)
            Return valueIfNull
        End Try
    End Function

    'Implements IDataRecord.GetInt16
    Public Function GetInt16(ByVal columnIndex As Integer) As Short Implements IDataRecord.GetInt16
        Return CShort(m_DCList.FieldValueNoNull(columnIndex, CShort(0)))
    End Function
    Public Function GetInt16(ByVal columnName As String) As Short Implements IDCDataReader.GetInt16
        Return GetInt16(columnName, CShort(0))
    End Function
    Public Function GetInt16(ByVal columnIndex As Integer, ByVal valueIfNull As Short) As Short Implements IDCDataReader.GetInt16
        Return CShort(m_DCList.FieldValueNoNull(columnIndex, valueIfNull))
    End Function
    Public Function GetInt16(ByVal columnName As String, ByVal valueIfNull As Short) As Short Implements IDCDataReader.GetInt16
        Try
            Return CShort(m_DCList.FieldValueNoNull(columnName, valueIfNull))
        Catch ex As Exception
            LogException(ex)
            Return valueIfNull
        End Try
    End Function

    'Implements IDataRecord.GetInt32
    Public Function GetInt32(ByVal columnIndex As Integer) As Integer Implements IDataRecord.GetInt32
        ' CInt rounds fractional values to the nearest even integer, so a stored 2.5 gives 2 and
        ' 3.5 gives 4. It does not truncate.
        Return CInt(m_DCList.FieldValueNoNull(columnIndex, CInt(0)))
    End Function
    Public Function GetInt32(ByVal columnName As String) As Integer Implements IDCDataReader.GetInt32
        Return GetInt32(columnName, CInt(0))
    End Function
    Public Function GetInt32(ByVal columnIndex As Integer, ByVal valueIfNull As Integer) As Integer Implements IDCDataReader.GetInt32
        Return CInt(m_DCList.FieldValueNoNull(columnIndex, valueIfNull))
    End Function
    Public Function GetInt32(ByVal columnName As String, ByVal valueIfNull As Integer) As Integer Implements IDCDataReader.GetInt32
        Try
            Return CInt(m_DCList.FieldValueNoNull(columnName, valueIfNull))
        Catch ex As Exception
            LogException(ex)
            Return valueIfNull
        End Try

    End Function
    'Implements IDataRecord.GetInt64
    Public Function GetInt64(ByVal columnIndex As Integer) As Long Implements IDataRecord.GetInt64

        ' CLng rounds in the same way as CInt and throws OverflowException for values beyond the
        ' Long range.
        Return CLng(m_DCList.FieldValueNoNull(columnIndex, CLng(0)))
    End Function
    Public Function GetInt64(ByVal columnName As String) As Long Implements IDCDataReader.GetInt64
        Return GetInt64(columnName, CLng(0))
    End Function
    Public Function GetInt64(ByVal columnIndex As Integer, ByVal valueIfNull As Long) As Long Implements IDCDataReader.GetInt64
        Return CLng(m_DCList.FieldValueNoNull(columnIndex, valueIfNull))
    End Function
    Public Function GetInt64(ByVal columnName As String, ByVal valueIfNull As Long) As Long Implements IDCDataReader.GetInt64
        Try
            Return CLng(m_DCList.FieldValueNoNull(columnName, valueIfNull))
        Catch ex As Exception
            LogException(ex)
            Return valueIfNull
        End Try
    End Function
    'Implements IDataRecord.GetFloat
    Public Function GetFloat(ByVal columnIndex As Integer) As Single Implements IDataRecord.GetFloat
        ' CSng narrows a stored Double to single precision, about seven significant digits, so
        ' large or very precise values come back approximated.
        Return CSng(m_DCList.FieldValueNoNull(columnIndex, CSng(0)))
    End Function
    Public Function GetFloat(ByVal columnName As String) As Single Implements IDCDataReader.GetFloat
        Return GetFloat(columnName, CSng(0))
    End Function
    Public Function GetFloat(ByVal columnIndex As Integer, ByVal valueIfNull As Single) As Single Implements IDCDataReader.GetFloat
        Return CSng(m_DCList.FieldValueNoNull(columnIndex, valueIfNull))
    End Function
    Public Function GetFloat(ByVal columnName As String, ByVal valueIfNull As Single) As Single Implements IDCDataReader.GetFloat
        Try
            Return CSng(m_DCList.FieldValueNoNull(columnName, valueIfNull))
        Catch ex As Exception
            LogException(ex)
            Return valueIfNull
        End Try
    End Function
    'Implements IDataRecord.GetDouble
    Public Function GetDouble(ByVal columnIndex As Integer) As Double Implements IDataRecord.GetDouble
        Return CDbl(m_DCList.FieldValueNoNull(columnIndex, CDbl(0)))
    End Function
    Public Function GetDouble(ByVal columnName As String) As Double Implements IDCDataReader.GetDouble
        Return GetDouble(columnName, CDbl(0))
    End Function
    Public Function GetDouble(ByVal columnIndex As Integer, ByVal valueIfNull As Double) As Double Implements IDCDataReader.GetDouble
        Return CDbl(m_DCList.FieldValueNoNull(columnIndex, valueIfNull))
    End Function
    Public Function GetDouble(ByVal columnName As String, ByVal valueIfNull As Double) As Double Implements IDCDataReader.GetDouble
        Try
            Return CDbl(m_DCList.FieldValueNoNull(columnName, valueIfNull))
        Catch ex As Exception
            LogException(ex)
            Return valueIfNull
        End Try
    End Function
    'Implements IDataRecord.GetDecimal
    Public Function GetDecimal(ByVal columnIndex As Integer) As Decimal Implements IDataRecord.GetDecimal
        Return CDec(m_DCList.FieldValueNoNull(columnIndex, CDec(0)))
    End Function
    Public Function GetDecimal(ByVal columnName As String) As Decimal Implements IDCDataReader.GetDecimal
        Return GetDecimal(columnName, CDec(0))
    End Function
    Public Function GetDecimal(ByVal columnIndex As Integer, ByVal valueIfNull As Decimal) As Decimal Implements IDCDataReader.GetDecimal
        Return CDec(m_DCList.FieldValueNoNull(columnIndex, valueIfNull))
    End Function
    Public Function GetDecimal(ByVal columnName As String, ByVal valueIfNull As Decimal) As Decimal Implements IDCDataReader.GetDecimal
        Try
            Return CDec(m_DCList.FieldValueNoNull(columnName, valueIfNull))
        Catch ex As Exception
            LogException(ex)
            Return valueIfNull
        End Try
    End Function

    'Implements IDataRecord.GetChar
    Public Function GetChar(ByVal columnIndex As Integer) As Char Implements IDataRecord.GetChar
        ' The character with code 0 is the null default.
        Return CChar(m_DCList.FieldValueNoNull(columnIndex, ControlChars.NullChar))
    End Function
    Public Function GetChar(ByVal columnName As String) As Char Implements IDCDataReader.GetChar
        Return GetChar(columnName, ControlChars.NullChar)
    End Function
    Public Function GetChar(ByVal columnIndex As Integer, ByVal valueIfNull As Char) As Char Implements IDCDataReader.GetChar
        Return CChar(m_DCList.FieldValueNoNull(columnIndex, valueIfNull))
    End Function
    Public Function GetChar(ByVal columnName As String, ByVal valueIfNull As Char) As Char Implements IDCDataReader.GetChar
        Try
            Return CChar(m_DCList.FieldValueNoNull(columnName, valueIfNull))
        Catch ex As Exception
            LogException(ex)
            Return valueIfNull
        End Try
    End Function
    'Implements IDataRecord.GetString
    Public Function GetString(ByVal columnIndex As Integer) As String Implements IDataRecord.GetString
        ' CStr turns a non-string value into text by VB rules, so a stored 42 comes back as "42".
        Return CStr(m_DCList.FieldValueNoNull(columnIndex, ""))
    End Function
    Public Function GetString(ByVal columnName As String) As String Implements IDCDataReader.GetString
        Return GetString(columnName, "")
    End Function
    Public Function GetString(ByVal columnIndex As Integer, ByVal valueIfNull As String) As String Implements IDCDataReader.GetString
        Return CStr(m_DCList.FieldValueNoNull(columnIndex, valueIfNull))
    End Function
    Public Function GetString(ByVal columnName As String, ByVal valueIfNull As String) As String Implements IDCDataReader.GetString
        Try
            Return CStr(m_DCList.FieldValueNoNull(columnName, valueIfNull))
        Catch ex As Exception
            LogException(ex)
            Return valueIfNull
        End Try
    End Function
    'Implements IDataRecord.GetDateTime
    Public Function GetDateTime(ByVal columnIndex As Integer) As DateTime Implements IDataRecord.GetDateTime
        Return CDate(m_DCList.FieldValueNoNull(columnIndex, System.DateTime.MinValue))
    End Function
    Public Function GetDateTime(ByVal columnName As String) As DateTime Implements IDCDataReader.GetDateTime
        Return GetDateTime(columnName, System.DateTime.MinValue)
    End Function
    Public Function GetDateTime(ByVal columnIndex As Integer, ByVal valueIfNull As DateTime) As DateTime Implements IDCDataReader.GetDateTime
        ' CDate also parses a stored string as a date in the current culture. An unparsable string
        ' throws InvalidCastException.
        Return CDate(m_DCList.FieldValueNoNull(columnIndex, valueIfNull))
    End Function
    Public Function GetDateTime(ByVal columnName As String, ByVal valueIfNull As DateTime) As DateTime Implements IDCDataReader.GetDateTime
        Try
            Return CDate(m_DCList.FieldValueNoNull(columnName, valueIfNull))
        Catch ex As Exception
            LogException(ex)
            Return valueIfNull
        End Try
    End Function
    'Implements IDataRecord.GetGuid
    Public Function GetGuid(ByVal columnIndex As Integer) As System.Guid Implements IDataRecord.GetGuid
        ' Uses the one-argument lookup and unboxes with CType, so a stored value of any type other
        ' than Guid throws InvalidCastException.
        Return CType(m_DCList.FieldValueNoNull(columnIndex), System.Guid)
    End Function
    Public Function GetGuid(ByVal columnName As String) As System.Guid Implements IDCDataReader.GetGuid
        Return GetGuid(columnName, System.Guid.Empty)
    End Function
    Public Function GetGuid(ByVal columnIndex As Integer, ByVal valueIfNull As System.Guid) As System.Guid Implements IDCDataReader.GetGuid
        Return CType(m_DCList.FieldValueNoNull(columnIndex, valueIfNull), System.Guid)
    End Function
    Public Function GetGuid(ByVal columnName As String, ByVal valueIfNull As System.Guid) As System.Guid Implements IDCDataReader.GetGuid
        Try
            Return CType(m_DCList.FieldValueNoNull(columnName, valueIfNull), System.Guid)
        Catch ex As Exception
            LogException(ex)
            Return valueIfNull
        End Try
    End Function
    'Implements IDataRecord.GetBytes
    Public Function GetBytes(ByVal columnIndex As Integer, ByVal fieldOffset As Long, ByVal buffer() As Byte, ByVal bufferOffset As Integer, ByVal length As Integer) As Long Implements IDataRecord.GetBytes
        Dim readFrom As Byte()
        Dim fromStart As Integer
        Dim bytesToCopy As Integer
        Dim byteIndex As Integer

        ' A value of any type other than a byte array raises InvalidCastException at this cast.
        ' When the result is Nothing, nothing is copied and 0 is returned.
        readFrom = CType(m_DCList.FieldValueNoNull(columnIndex, Nothing), Byte())
        If Not readFrom Is Nothing Then
            fromStart = CType(fieldOffset, Integer)
            ' No more than length bytes are copied, and only what fits in both the remaining
            ' source and the remaining buffer room. For example, a 10-byte field read from offset
            ' 4 into an 8-byte buffer at offset 5 with a length of 8 copies Min(6, 3, 8) = 3 bytes.
            bytesToCopy = Math.Min(Math.Min(readFrom.Length - fromStart, buffer.Length - bufferOffset), length)
            ' The loop is bounded by the computed count, so when that count is zero nothing is
            ' written to the buffer.
            For byteIndex = 0 To bytesToCopy - 1
                buffer(bufferOffset + byteIndex) = readFrom(fromStart + byteIndex)
            Next byteIndex
            Return bytesToCopy
        Else
            Return (0)
        End If
    End Function

    ''' <summary>
    ''' Follows the same copy rule as the index version, but with everything inside the Try. A cast
    ''' failure, a failed lookup or an out-of-range buffer index is logged and reported as 0 bytes
    ''' read.
    ''' </summary>
    Public Function GetBytes(ByVal columnName As String, ByVal fieldOffset As Long, ByVal buffer() As Byte, ByVal bufferOffset As Integer, ByVal length As Integer) As Long Implements IDCDataReader.GetBytes
        Try
            Dim readFrom As Byte()
            Dim fromStart As Integer
            Dim bytesToCopy As Integer
            Dim byteIndex As Integer

            readFrom = CType(m_DCList.FieldValueNoNull(columnName, Nothing), Byte())
            If Not readFrom Is Nothing Then
                fromStart = CType(fieldOffset, Integer)
                bytesToCopy = Math.Min(Math.Min(readFrom.Length - fromStart, buffer.Length - bufferOffset), length)
                For byteIndex = 0 To bytesToCopy - 1
                    buffer(bufferOffset + byteIndex) = readFrom(fromStart + byteIndex)
                Next byteIndex
                Return bytesToCopy
            Else
                Return (0)
            End If
        Catch ex As Exception
            LogException(ex)
            Return 0
        End Try
    End Function

    'Implements IDataRecord.GetChars
    Public Function GetChars(ByVal columnIndex As Integer, ByVal fieldOffset As Long, ByVal buffer() As Char, ByVal bufferOffset As Integer, ByVal length As Integer) As Long Implements IDataRecord.GetChars
        Dim readFrom As Char()
        Dim fromStart As Integer
        Dim charsToCopy As Integer
        Dim charIndex As Integer

        ' Uses the same calculation as GetBytes over a char array. For example, a 4-char field
        ' read from offset 1 into a 10-char buffer at offset 0 with length 2 copies Min(3, 10, 2)
        ' = 2 chars.
        readFrom = CType(m_DCList.FieldValueNoNull(columnIndex, Nothing), Char())
        If Not readFrom Is Nothing Then
            fromStart = CType(fieldOffset, Integer)
            charsToCopy = Math.Min(Math.Min(readFrom.Length - fromStart, buffer.Length - bufferOffset), length)
            For charIndex = 0 To charsToCopy - 1
                buffer(bufferOffset + charIndex) = readFrom(fromStart + charIndex)
            Next charIndex
            Return charsToCopy
        Else
            Return (0)
        End If

    End Function

    ''' <summary>
    ''' Catches and logs like GetBytes by name, reporting 0 on any exception.
    ''' </summary>
    Public Function GetChars(ByVal columnName As String, ByVal fieldOffset As Long, ByVal buffer() As Char, ByVal bufferOffset As Integer, ByVal length As Integer) As Long Implements IDCDataReader.GetChars
        Try
            Dim readFrom As Char()
            Dim fromStart As Integer
            Dim charsToCopy As Integer
            Dim charIndex As Integer

            readFrom = CType(m_DCList.FieldValueNoNull(columnName, Nothing), Char())
            If Not readFrom Is Nothing Then
                fromStart = CType(fieldOffset, Integer)
                charsToCopy = Math.Min(Math.Min(readFrom.Length - fromStart, buffer.Length - bufferOffset), length)
                For charIndex = 0 To charsToCopy - 1
                    buffer(bufferOffset + charIndex) = readFrom(fromStart + charIndex)
                Next charIndex
                Return charsToCopy
            Else
                Return (0)
            End If
        Catch ex As Exception
            LogException(ex)
            Return 0
        End Try
    End Function

    'Implements IDataRecord.GetData
    Private Function GetData(ByVal columnIndex As Integer) As IDataReader Implements IDataRecord.GetData
        ' Both GetData overloads are private, so they are reachable only through the interfaces,
        ' and each throws on every call.
        Throw New System.NotSupportedException()
    End Function
    Private Function GetData(ByVal columnName As String) As IDataReader Implements IDCDataReader.GetData
        ' Not supported
        Throw New NotSupportedException()
    End Function

    'Implements IDataRecord.IsDBNull
    Public Function IsDBNull(ByVal columnIndex As Integer) As Boolean Implements IDataRecord.IsDBNull
        ' Checks the raw stored value, so it returns True only for DBNull.Value itself. A field
        ' holding Nothing gives False.
        Return Convert.IsDBNull(m_DCList.Fields(columnIndex).Value)
    End Function

    Public Function IsDBNull(ByVal columnName As String) As Boolean Implements IDCDataReader.IsDBNull
        Return Convert.IsDBNull(m_DCList.Fields(columnName).Value)
    End Function

    'Implements IDataReader.Close()
    Public Sub Close() Implements IDataReader.Close
        ' Close is the same as Dispose, and after either one IsClosed returns True.
        Dispose()
    End Sub

    'Implements IDataReader.Depth

    Public ReadOnly Property Depth() As Integer Implements IDataReader.Depth
        Get
            ' Always 0, as there is no nesting.
            Return 0
        End Get
    End Property

    'Implements IDisposable.Dispose
    Public Sub Dispose() Implements IDisposable.Dispose
        ' The Nothing check makes repeated Close or Dispose calls do nothing. The reader disposes
        ' the list it was given, so the caller should not use that list afterwards.
        If Not m_DCList Is Nothing Then
            m_DCList.Dispose()
            m_DCList = Nothing
        End If
    End Sub

    'Implements IDataRecord.GetDataTypeName
    Public Function GetDataTypeName(ByVal columnIndex As Integer) As String Implements IDataRecord.GetDataTypeName
        ' The type name comes from the field, while GetFieldType reads the DataTable column, so
        ' the two come from different sources.
        Return (m_DCList.Fields(columnIndex).DataTypeName)
    End Function

    Public Function GetDataTypeName(ByVal columnName As String) As String Implements IDCDataReader.GetDataTypeName
        Return (m_DCList.Fields(columnName).DataTypeName)
    End Function

    'Implements IDataRecord.GetFieldType
    Public Function GetFieldType(ByVal columnIndex As Integer) As Type Implements IDataRecord.GetFieldType
        ' Reads the schema from the list's DataTable rather than from the current field.
        Return (m_DCList.DataTable.Columns(columnIndex).DataType)
    End Function

    Public Function GetFieldType(ByVal columnName As String) As Type Implements IDCDataReader.GetFieldType
        Dim index As Integer
        ' IndexOf returns -1 for an unknown name, and Columns(-1) then throws, so an unknown name
        ' fails here rather than returning Nothing.
        index = m_DCList.DataTable.Columns.IndexOf(columnName)
        Return (m_DCList.DataTable.Columns(index).DataType)
    End Function

    'Implements IDataRecord.GetOrdinal
    Public Function GetOrdinal(ByVal columnName As String) As Integer Implements IDataRecord.GetOrdinal
        ' Returns -1 for an unknown name instead of throwing.
        Return (m_DCList.DataTable.Columns.IndexOf(columnName))
    End Function

    'Implements IDataRecord.GetName
    Public Function GetName(ByVal columnIndex As Integer) As String Implements IDataRecord.GetName
        Return (m_DCList.Fields(columnIndex).Name)
    End Function

    Private Function GetSchemaTable() As DataTable Implements IDataReader.GetSchemaTable
        ' Not supported
        Throw New NotSupportedException
    End Function

    'Implements IDataReader.IsClosed
    Public ReadOnly Property IsClosed() As Boolean Implements IDataReader.IsClosed
        Get
            ' No separate flag; closed simply means Dispose has cleared the list reference.
            Return m_DCList Is Nothing
        End Get
    End Property

    'Implements IDataRecord.FieldCount
    Public ReadOnly Property FieldCount() As Integer Implements IDataRecord.FieldCount
        Get
            Return (m_DCList.FieldCount)
        End Get
    End Property

    'Implements IDataReader.NextResult
    Public Function NextResult() As Boolean Implements IDataReader.NextResult
        ' Returns False only when NextTable raises IndexOutOfRangeException. A call that completes
        ' returns True, and any other exception propagates.
        Try
            m_DCList.NextTable()
            Return True
        Catch ex As IndexOutOfRangeException
            Return False
        End Try
    End Function

    'Implements IDataReader.Read
    Public Function Read() As Boolean Implements IDataReader.Read
        ' Cursor position and end-of-data are kept by the list; the result of MoveNext is passed
        ' back unchanged.
        Return m_DCList.MoveNext()
    End Function

    'Implements IDataReader.RecordsAffected
    Public ReadOnly Property RecordsAffected() As Integer Implements IDataReader.RecordsAffected
        Get
            ' -1 is the IDataReader value meaning no rows were changed, since this reader only
            ' reads.
            Return -1
        End Get
    End Property

#Region " Obsolete interface implementations "
    <Obsolete("MoveNext() is obsolete. Use Read() instead."), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Function MoveNext() As Boolean Implements IDCDataReader.MoveNext
        ' These members are private, so they can be called only through IDCDataReader, and each
        ' one simply forwards to the list.
        Return m_DCList.MoveNext()
    End Function

    <Obsolete("FieldValue() is obsolete. Use the GetString()/GetInt32()/GetDateTime/etc. methods instead."), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Function FieldValue(ByVal index As Object) As Object Implements IDCDataReader.FieldValue
        ' Forwards to the list's FieldValueNoNull as well, so it returns the same as the
        ' one-argument FieldValueNoNull below.
        Return (m_DCList.FieldValueNoNull(index))
    End Function

    <Obsolete("FieldValueNoNull() is obsolete. Use the GetString()/GetInt32()/GetDateTime/etc. methods instead."), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Function FieldValueNoNull(ByVal index As Object) As Object Implements IDCDataReader.FieldValueNoNull
        Return (m_DCList.FieldValueNoNull(index))
    End Function

    <Obsolete("FieldValueNoNull() is obsolete. Use the GetString()/GetInt32()/GetDateTime/etc. methods instead."), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Function FieldValueNoNull(ByVal index As Object, ByVal valueIfNull As Object) As Object Implements IDCDataReader.FieldValueNoNull
        Return (m_DCList.FieldValueNoNull(index, valueIfNull))
    End Function
#End Region

#Region " Error handling "
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Private Sub LogException(ByVal ex As Exception)
        ' The logged method name comes from the exception's own stack trace, one frame above
        ' where the exception was raised, or that frame itself when the method that caught it
        ' raised it, not from the caller of this method.
        Dim StackTrace As StackTrace = New StackTrace(ex)
        ' Only the message text is recorded, not the exception type or the full trace.
        m_ErrorLog.Add(ERROR_SOURCE, If(StackTrace.GetFrame(1), StackTrace.GetFrame(0)).GetMethod().Name, "0", ex.Message)
        StackTrace = Nothing
    End Sub
#End Region

End Class
