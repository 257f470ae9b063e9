' Wraps an IDataReader and forwards each record and reader call to it. It adds overloads that take
' a column name, and overloads that return a caller-supplied value when a field is DBNull. Every
' by-name overload resolves through GetOrdinal, which logs a failed lookup and returns -1. The
' guarded typed getters treat a negative ordinal as an absent column and return their fallback.
' They rethrow cast errors, and they log and swallow other exceptions. Read logs the SQL text on
' failure before rethrowing, nested readers from GetData are wrapped again with the same SQL, and
' all logging goes through one ErrorLog per instance.
Imports System.ComponentModel

''' <summary>
''' The <see cref="DCDataReader">DCDataReader</see> class provides an interface for reading data from a result set.
''' </summary>
Friend Class DCDataReader
  Implements IDCDataReader

  ''' <summary>
  ''' The wrapped reader; every data access forwards to it, and Close and Dispose act on it, so this
  ''' wrapper holds no row data of its own.
  ''' </summary>
  Private m_DataReader As IDataReader
  ''' <summary>
  ''' SQL text kept only for the log entry written when Read fails and for nested readers created by
  ''' GetData; it is not checked for Nothing.
  ''' </summary>
  Private m_strSqlStatement As String

  ''' <summary>
  ''' Per-instance log created in the constructor; LogMessage and LogException are its only writers
  ''' in this class.
  ''' </summary>
  Private m_ErrorLog As ErrorLog
  ''' <summary>
  ''' Fixed source tag passed with every log entry so entries from this class can be told apart from
  ''' other sources.
  ''' </summary>
  Private Const ERROR_SOURCE As String = "DCDataReader"

  ''' <summary>
  ''' The reader must be positioned with Read before field getters are used, as with any
  ''' IDataReader; this constructor does not advance it.
  ''' </summary>
  Friend Sub New(ByVal reader As IDataReader, ByVal sqlStatement As String)
    ' Rejected here so that no later forwarding call can meet a null m_DataReader.
    If reader Is Nothing Then
      Throw New ArgumentNullException("reader")
    End If

    ' Set the internal Data Reader to point to the newly instantiated Data Reader
    m_DataReader = reader
    m_strSqlStatement = sqlStatement

    ' Create the Error Log object
    m_ErrorLog = New ErrorLog
  End Sub

#Region "IDataRecord Implementation"

#Region "GetValue() implementations"
  ''' <summary>
  ''' Plain pass-through; unlike the guarded typed getters, no null substitution or logging happens.
  ''' </summary>
  Public Function GetValue(ByVal columnIndex As Integer) As Object Implements IDataRecord.GetValue
    Return m_DataReader.GetValue(columnIndex)
  End Function

  ''' <summary>
  ''' An unknown name makes GetOrdinal log and return -1, and that -1 is handed straight to the
  ''' inner reader.
  ''' </summary>
  Public Function GetValue(ByVal columnName As String) As Object Implements IDCDataReader.GetValue
    Dim index As Integer = GetOrdinal(columnName)
    Return m_DataReader.GetValue(index)
  End Function

  ''' <summary>
  ''' Checks for DBNull first so the fallback replaces DBNull.Value; e.g. a null column with
  ''' valueIfNull "n/a" returns "n/a", while a non-null column returns its boxed value unchanged.
  ''' </summary>
  Public Function GetValue(ByVal columnIndex As Integer, ByVal valueIfNull As Object) As Object Implements IDCDataReader.GetValue
    If m_DataReader.IsDBNull(columnIndex) Then
      Return valueIfNull
    Else
      Return m_DataReader.GetValue(columnIndex)
    End If
  End Function

  ''' <summary>
  ''' Same null substitution as the ordinal overload, after resolving the name through GetOrdinal.
  ''' </summary>
  Public Function GetValue(ByVal columnName As String, ByVal valueIfNull As Object) As Object Implements IDCDataReader.GetValue
    Dim index As Integer = GetOrdinal(columnName)

    If m_DataReader.IsDBNull(index) Then
      Return valueIfNull
    Else
      Return m_DataReader.GetValue(index)
    End If
  End Function
#End Region

  ''' <summary>
  ''' Fills the caller's array from the current row and returns the count the inner reader reports.
  ''' </summary>
  Public Function GetValues(ByVal values() As Object) As Integer Implements IDataRecord.GetValues
    Return m_DataReader.GetValues(values)
  End Function

  ''' <summary>
  ''' Forwards directly, so a null field comes back as DBNull.Value rather than a fallback.
  ''' </summary>
  Default Public ReadOnly Property Item(ByVal columnIndex As Integer) As Object Implements IDataRecord.Item
    Get
      Return m_DataReader.Item(columnIndex)
    End Get
  End Property

  ''' <summary>
  ''' Looks the name up on the inner reader itself rather than through GetOrdinal, so a bad name is
  ''' not logged by this class.
  ''' </summary>
  Default Public ReadOnly Property Item(ByVal columnName As String) As Object Implements IDataRecord.Item
    Get
      Return m_DataReader.Item(columnName)
    End Get
  End Property

#Region "Get methods"

#Region "Boolean"
  ''' <summary>
  ''' Routes through the guarded overload with False as the fallback, so a null boolean field reads
  ''' as False instead of raising.
  ''' </summary>
  Public Function GetBoolean(ByVal columnIndex As Integer) As Boolean Implements IDataRecord.GetBoolean
    Return GetBoolean(columnIndex, False)
  End Function

  ''' <summary>
  ''' For a missing column, GetOrdinal logs and returns -1, and the guarded overload then returns
  ''' False without touching the inner reader.
  ''' </summary>
  Public Function GetBoolean(ByVal columnName As String) As Boolean Implements IDCDataReader.GetBoolean
    Dim index As Integer = GetOrdinal(columnName)
    Return GetBoolean(index, False)
  End Function

  ''' <summary>
  ''' Pattern shared by the guarded typed getters: a negative ordinal skips the read, DBNull returns
  ''' the fallback, an InvalidCastException propagates so type mismatches stay visible, and any
  ''' other exception is logged and swallowed before falling through to the fallback return.
  ''' </summary>
  Public Function GetBoolean(ByVal columnIndex As Integer, ByVal valueIfNull As Boolean) As Boolean Implements IDCDataReader.GetBoolean
    If columnIndex >= 0 Then
      Try
        If m_DataReader.IsDBNull(columnIndex) Then
          Return valueIfNull
        Else
          Return m_DataReader.GetBoolean(columnIndex)
        End If
      Catch IvEx As InvalidCastException
        ' Bare Throw keeps the original stack; this catch must stay ahead of the general Exception
        ' catch, which would otherwise absorb cast errors.
        Throw
      Catch Ex As Exception
        ' Logged with a method name taken from the exception's own stack trace; execution then
        ' falls through to return the fallback.
        LogException(Ex)
      End Try
    End If

    ' Reached for a negative ordinal or after a logged exception.
    Return valueIfNull
  End Function

  Public Function GetBoolean(ByVal columnName As String, ByVal valueIfNull As Boolean) As Boolean Implements IDCDataReader.GetBoolean
    Dim index As Integer = GetOrdinal(columnName)
    Return GetBoolean(index, valueIfNull)
  End Function
#End Region

#Region "Byte"
  ''' <summary>
  ''' A zero default means a null field and a stored 0 read the same; use the two-argument overload
  ''' to tell them apart.
  ''' </summary>
  Public Function GetByte(ByVal columnIndex As Integer) As Byte Implements IDataRecord.GetByte
    Return GetByte(columnIndex, CByte(0))
  End Function

  Public Function GetByte(ByVal columnName As String) As Byte Implements IDCDataReader.GetByte
    Dim index As Integer = GetOrdinal(columnName)
    Return GetByte(index, CByte(0))
  End Function

  ''' <summary>
  ''' Same guard pattern as GetBoolean; e.g. GetByte(-1, 255) returns 255 without calling the inner
  ''' reader.
  ''' </summary>
  Public Function GetByte(ByVal columnIndex As Integer, ByVal valueIfNull As Byte) As Byte Implements IDCDataReader.GetByte
    If columnIndex >= 0 Then
      Try
        If m_DataReader.IsDBNull(columnIndex) Then
          Return valueIfNull
        Else
          Return m_DataReader.GetByte(columnIndex)
        End If
      Catch IvEx As InvalidCastException
        Throw
      Catch Ex As Exception
        LogException(Ex)
      End Try
    End If

    Return valueIfNull
  End Function

  Public Function GetByte(ByVal columnName As String, ByVal valueIfNull As Byte) As Byte Implements IDCDataReader.GetByte
    Dim index As Integer = GetOrdinal(columnName)

    Return GetByte(index, valueIfNull)
  End Function
#End Region

#Region "Int16"
  ''' <summary>
  ''' The fallback is zero, so a null smallint field and a stored 0 are indistinguishable through
  ''' this overload.
  ''' </summary>
  Public Function GetInt16(ByVal columnIndex As Integer) As Int16 Implements IDataRecord.GetInt16
    Return GetInt16(columnIndex, CShort(0))
  End Function

  Public Function GetInt16(ByVal columnName As String) As Int16 Implements IDCDataReader.GetInt16
    Dim index As Integer = GetOrdinal(columnName)
    Return GetInt16(index, CShort(0))
  End Function

  ''' <summary>
  ''' Guarded like GetBoolean; only InvalidCastException escapes, and any other exception from the
  ''' inner reader ends in the fallback.
  ''' </summary>
  Public Function GetInt16(ByVal columnIndex As Integer, ByVal valueIfNull As Int16) As Int16 Implements IDCDataReader.GetInt16
    If columnIndex >= 0 Then
      Try
        If m_DataReader.IsDBNull(columnIndex) Then
          Return valueIfNull
        Else
          Return m_DataReader.GetInt16(columnIndex)
        End If
      Catch IvEx As InvalidCastException
        Throw
      Catch Ex As Exception
        LogException(Ex)
      End Try
    End If

    Return valueIfNull
  End Function

  Public Function GetInt16(ByVal columnName As String, ByVal valueIfNull As Int16) As Int16 Implements IDCDataReader.GetInt16
    Dim index As Integer = GetOrdinal(columnName)

    Return GetInt16(index, valueIfNull)
  End Function
#End Region

#Region "Int32"
  ''' <summary>
  ''' Defaults a null or missing integer to 0.
  ''' </summary>
  Public Function GetInt32(ByVal columnIndex As Integer) As Int32 Implements IDataRecord.GetInt32
    Return GetInt32(columnIndex, 0)
  End Function

  Public Function GetInt32(ByVal columnName As String) As Int32 Implements IDCDataReader.GetInt32
    Dim index As Integer = GetOrdinal(columnName)
    Return GetInt32(index, 0)
  End Function

  ''' <summary>
  ''' Worked example: GetInt32("Qty", -1) returns -1 after logging when Qty is absent, returns -1
  ''' without logging when Qty is NULL, and returns 7 when Qty holds 7.
  ''' </summary>
  Public Function GetInt32(ByVal columnIndex As Integer, ByVal valueIfNull As Int32) As Int32 Implements IDCDataReader.GetInt32
    If columnIndex >= 0 Then
      Try
        If m_DataReader.IsDBNull(columnIndex) Then
          Return valueIfNull
        Else
          Return m_DataReader.GetInt32(columnIndex)
        End If
      Catch IvEx As InvalidCastException
        Throw
      Catch Ex As Exception
        LogException(Ex)
      End Try
    End If

    Return valueIfNull
  End Function

  Public Function GetInt32(ByVal columnName As String, ByVal valueIfNull As Int32) As Int32 Implements IDCDataReader.GetInt32
    Dim index As Integer = GetOrdinal(columnName)

    Return GetInt32(index, valueIfNull)
  End Function
#End Region

#Region "Int64"
  ''' <summary>
  ''' The 0L literal matches the Int64 fallback parameter.
  ''' </summary>
  Public Function GetInt64(ByVal columnIndex As Integer) As Int64 Implements IDataRecord.GetInt64
    Return GetInt64(columnIndex, 0L)
  End Function

  Public Function GetInt64(ByVal columnName As String) As Int64 Implements IDCDataReader.GetInt64
    Dim index As Integer = GetOrdinal(columnName)
    Return GetInt64(index, 0L)
  End Function

  ''' <summary>
  ''' Same guard order as the other typed getters: ordinal check, DBNull check, then the typed read.
  ''' </summary>
  Public Function GetInt64(ByVal columnIndex As Integer, ByVal valueIfNull As Int64) As Int64 Implements IDCDataReader.GetInt64
    If columnIndex >= 0 Then
      Try
        If m_DataReader.IsDBNull(columnIndex) Then
          Return valueIfNull
        Else
          Return m_DataReader.GetInt64(columnIndex)
        End If
      Catch IvEx As InvalidCastException
        Throw
      Catch Ex As Exception
        LogException(Ex)
      End Try
    End If

    Return valueIfNull
  End Function

  Public Function GetInt64(ByVal columnName As String, ByVal valueIfNull As Int64) As Int64 Implements IDCDataReader.GetInt64
    Dim index As Integer = GetOrdinal(columnName)

    Return GetInt64(index, valueIfNull)
  End Function
#End Region

#Region "Single"
  ''' <summary>
  ''' 0.0! is a Single literal matching the Single fallback parameter.
  ''' </summary>
  Public Function GetFloat(ByVal columnIndex As Integer) As Single Implements IDataRecord.GetFloat
    Return GetFloat(columnIndex, 0.0!)
  End Function

  Public Function GetFloat(ByVal columnName As String) As Single Implements IDCDataReader.GetFloat
    Dim index As Integer = GetOrdinal(columnName)
    Return GetFloat(index, 0.0!)
  End Function

  ''' <summary>
  ''' Guarded read; a null real field returns valueIfNull, and a cast mismatch is rethrown.
  ''' </summary>
  Public Function GetFloat(ByVal columnIndex As Integer, ByVal valueIfNull As Single) As Single Implements IDCDataReader.GetFloat
    If columnIndex >= 0 Then
      Try
        If m_DataReader.IsDBNull(columnIndex) Then
          Return valueIfNull
        Else
          Return m_DataReader.GetFloat(columnIndex)
        End If
      Catch IvEx As InvalidCastException
        Throw
      Catch Ex As Exception
        LogException(Ex)
      End Try
    End If

    Return valueIfNull
  End Function

  Public Function GetFloat(ByVal columnName As String, ByVal valueIfNull As Single) As Single Implements IDCDataReader.GetFloat
    Dim index As Integer = GetOrdinal(columnName)
    Return GetFloat(index, valueIfNull)
  End Function
#End Region

#Region "Double"
  ''' <summary>
  ''' Defaults a null or missing field to 0.0.
  ''' </summary>
  Public Function GetDouble(ByVal columnIndex As Integer) As Double Implements IDataRecord.GetDouble
    Return GetDouble(columnIndex, 0.0)
  End Function

  Public Function GetDouble(ByVal columnName As String) As Double Implements IDCDataReader.GetDouble
    Dim index As Integer = GetOrdinal(columnName)
    Return GetDouble(index, 0.0)
  End Function

  ''' <summary>
  ''' Guarded read following the same pattern as GetBoolean.
  ''' </summary>
  Public Function GetDouble(ByVal columnIndex As Integer, ByVal valueIfNull As Double) As Double Implements IDCDataReader.GetDouble
    If columnIndex >= 0 Then
      Try
        If m_DataReader.IsDBNull(columnIndex) Then
          Return valueIfNull
        Else
          Return m_DataReader.GetDouble(columnIndex)
        End If
      Catch IvEx As InvalidCastException
        Throw
      Catch Ex As Exception
        LogException(Ex)
      End Try
    End If

    Return valueIfNull
  End Function

  Public Function GetDouble(ByVal columnName As String, ByVal valueIfNull As Double) As Double Implements IDCDataReader.GetDouble
    Dim index As Integer = GetOrdinal(columnName)
    Return GetDouble(index, valueIfNull)
  End Function
#End Region

#Region "Decimal"
  ''' <summary>
  ''' 0.0D is a Decimal literal, so no floating-point value is involved in the fallback.
  ''' </summary>
  Public Function GetDecimal(ByVal columnIndex As Integer) As Decimal Implements IDataRecord.GetDecimal
    Return GetDecimal(columnIndex, 0.0D)
  End Function

  Public Function GetDecimal(ByVal columnName As String) As Decimal Implements IDCDataReader.GetDecimal
    Dim index As Integer = GetOrdinal(columnName)
    Return GetDecimal(index, 0.0D)
  End Function

  ''' <summary>
  ''' Guarded read; a missing column reached by name arrives here as -1 and returns valueIfNull.
  ''' </summary>
  Public Function GetDecimal(ByVal columnIndex As Integer, ByVal valueIfNull As Decimal) As Decimal Implements IDCDataReader.GetDecimal
    If columnIndex >= 0 Then
      Try
        If m_DataReader.IsDBNull(columnIndex) Then
          Return valueIfNull
        Else
          Return m_DataReader.GetDecimal(columnIndex)
        End If
      Catch IvEx As InvalidCastException
        Throw
      Catch Ex As Exception
        LogException(Ex)
      End Try
    End If

    Return valueIfNull
  End Function

  Public Function GetDecimal(ByVal columnName As String, ByVal valueIfNull As Decimal) As Decimal Implements IDCDataReader.GetDecimal
    Dim index As Integer = GetOrdinal(columnName)
    Return GetDecimal(index, valueIfNull)
  End Function
#End Region

#Region "Char"
  ''' <summary>
  ''' Forwards directly without the ordinal guard or null substitution, unlike the other
  ''' single-argument getters, so a DBNull field is left to the inner reader.
  ''' </summary>
  Public Function GetChar(ByVal columnIndex As Integer) As Char Implements IDataRecord.GetChar
    Return m_DataReader.GetChar(columnIndex)
  End Function

  ''' <summary>
  ''' Same direct forwarding after the name lookup.
  ''' </summary>
  Public Function GetChar(ByVal columnName As String) As Char Implements IDCDataReader.GetChar
    Dim index As Integer = GetOrdinal(columnName)
    Return m_DataReader.GetChar(index)
  End Function

  ''' <summary>
  ''' Guarded like the other typed getters.
  ''' </summary>
  Public Function GetChar(ByVal columnIndex As Integer, ByVal valueIfNull As Char) As Char Implements IDCDataReader.GetChar
    If columnIndex >= 0 Then
      Try
        If m_DataReader.IsDBNull(columnIndex) Then
          Return valueIfNull
        Else
          Return m_DataReader.GetChar(columnIndex)
        End If
      Catch IvEx As InvalidCastException
        Throw
      Catch Ex As Exception
        LogException(Ex)
      End Try
    End If

    Return valueIfNull
  End Function

  ''' <summary>
  ''' Checks DBNull itself instead of delegating to the ordinal overload, so it has neither the
  ''' negative-ordinal guard nor the exception logging.
  ''' </summary>
  Public Function GetChar(ByVal columnName As String, ByVal valueIfNull As Char) As Char Implements IDCDataReader.GetChar
    Dim index As Integer = GetOrdinal(columnName)

    If m_DataReader.IsDBNull(index) Then
      Return valueIfNull
    Else
      Return m_DataReader.GetChar(index)
    End If
  End Function
#End Region

#Region "String"
  ''' <summary>
  ''' A null text field reads as an empty string.
  ''' </summary>
  Public Function GetString(ByVal columnIndex As Integer) As String Implements IDataRecord.GetString
    Return GetString(columnIndex, "")
  End Function

  Public Function GetString(ByVal columnName As String) As String Implements IDCDataReader.GetString
    Dim index As Integer = GetOrdinal(columnName)
    Return GetString(index, "")
  End Function

  ''' <summary>
  ''' Passing Nothing as valueIfNull lets callers keep Nothing for a null field instead of "".
  ''' </summary>
  Public Function GetString(ByVal columnIndex As Integer, ByVal valueIfNull As String) As String Implements IDCDataReader.GetString
    If columnIndex >= 0 Then
      Try
        If m_DataReader.IsDBNull(columnIndex) Then
          Return valueIfNull
        Else
          Return m_DataReader.GetString(columnIndex)
        End If
      Catch IvEx As InvalidCastException
        Throw
      Catch Ex As Exception
        LogException(Ex)
      End Try
    End If

    Return valueIfNull
  End Function

  Public Function GetString(ByVal columnName As String, ByVal valueIfNull As String) As String Implements IDCDataReader.GetString
    Dim index As Integer = GetOrdinal(columnName)

    Return GetString(index, valueIfNull)
  End Function
#End Region

#Region "DateTime"
  ''' <summary>
  ''' DateTime.MinValue stands in for a null date; callers compare against it to detect one.
  ''' </summary>
  Public Function GetDateTime(ByVal columnIndex As Integer) As DateTime Implements IDataRecord.GetDateTime
    Return GetDateTime(columnIndex, DateTime.MinValue)
  End Function

  Public Function GetDateTime(ByVal columnName As String) As DateTime Implements IDCDataReader.GetDateTime
    Dim index As Integer = GetOrdinal(columnName)
    Return GetDateTime(index, DateTime.MinValue)
  End Function

  ''' <summary>
  ''' Guarded read; a null date returns valueIfNull.
  ''' </summary>
  Public Function GetDateTime(ByVal columnIndex As Integer, ByVal valueIfNull As DateTime) As DateTime Implements IDCDataReader.GetDateTime
    If columnIndex >= 0 Then
      Try
        If m_DataReader.IsDBNull(columnIndex) Then
          Return valueIfNull
        Else
          Return m_DataReader.GetDateTime(columnIndex)
        End If
      Catch IvEx As InvalidCastException
        Throw
      Catch Ex As Exception
        LogException(Ex)
      End Try
    End If

    Return valueIfNull
  End Function

  Public Function GetDateTime(ByVal columnName As String, ByVal valueIfNull As DateTime) As DateTime Implements IDCDataReader.GetDateTime
    Dim index As Integer = GetOrdinal(columnName)
    Return GetDateTime(index, valueIfNull)
  End Function
#End Region

#Region "GUID"
  ''' <summary>
  ''' Guid.Empty is returned for a null or missing column.
  ''' </summary>
  Public Function GetGuid(ByVal columnIndex As Integer) As System.Guid Implements IDataRecord.GetGuid
    Return GetGuid(columnIndex, System.Guid.Empty)
  End Function

  Public Function GetGuid(ByVal columnName As String) As System.Guid Implements IDCDataReader.GetGuid
    Dim index As Integer = GetOrdinal(columnName)
    Return GetGuid(index, System.Guid.Empty)
  End Function

  ''' <summary>
  ''' Guarded read following the GetBoolean pattern.
  ''' </summary>
  Public Function GetGuid(ByVal columnIndex As Integer, ByVal valueIfNull As System.Guid) As System.Guid Implements IDCDataReader.GetGuid
    If columnIndex >= 0 Then
      Try
        If m_DataReader.IsDBNull(columnIndex) Then
          Return valueIfNull
        Else
          Return m_DataReader.GetGuid(columnIndex)
        End If
      Catch IvEx As InvalidCastException
        Throw
      Catch Ex As Exception
        LogException(Ex)
      End Try
    End If

    Return valueIfNull
  End Function

  Public Function GetGuid(ByVal columnName As String, ByVal valueIfNull As System.Guid) As System.Guid Implements IDCDataReader.GetGuid
    Dim index As Integer = GetOrdinal(columnName)
    Return GetGuid(index, valueIfNull)
  End Function
#End Region

#Region "Binary Data"
  ''' <summary>
  ''' Has no DBNull check and no cast rethrow: a negative ordinal or any exception yields 0 after
  ''' logging, the same count an empty read gives.
  ''' </summary>
  Public Function GetBytes(ByVal columnIndex As Integer, ByVal fieldOffset As Long, ByVal buffer() As Byte, ByVal bufferOffset As Integer, ByVal length As Integer) As Long Implements IDataRecord.GetBytes
    If columnIndex >= 0 Then
      Try
        Return m_DataReader.GetBytes(columnIndex, fieldOffset, buffer, bufferOffset, length)
      Catch Ex As Exception
        LogException(Ex)
      End Try
    End If

    Return 0
  End Function

  ''' <summary>
  ''' An unknown name reaches the ordinal overload as -1 and returns 0.
  ''' </summary>
  Public Function GetBytes(ByVal columnName As String, ByVal fieldOffset As Long, ByVal buffer() As Byte, ByVal bufferOffset As Integer, ByVal length As Integer) As Long Implements IDCDataReader.GetBytes
    Dim index As Integer = GetOrdinal(columnName)

    Return GetBytes(index, fieldOffset, buffer, bufferOffset, length)
  End Function

  ''' <summary>
  ''' Same zero-on-failure behaviour as GetBytes, for character data.
  ''' </summary>
  Public Function GetChars(ByVal columnIndex As Integer, ByVal fieldOffset As Long, ByVal buffer() As Char, ByVal bufferOffset As Integer, ByVal length As Integer) As Long Implements IDataRecord.GetChars
    If columnIndex >= 0 Then
      Try
        Return m_DataReader.GetChars(columnIndex, fieldOffset, buffer, bufferOffset, length)
      Catch Ex As Exception
        LogException(Ex)
      End Try
    End If

    Return 0
  End Function

  Public Function GetChars(ByVal columnName As String, ByVal fieldOffset As Long, ByVal buffer() As Char, ByVal bufferOffset As Integer, ByVal length As Integer) As Long Implements IDCDataReader.GetChars
    Dim index As Integer = GetOrdinal(columnName)

    Return GetChars(index, fieldOffset, buffer, bufferOffset, length)
  End Function
#End Region

#End Region

#Region "GetData() & IsDBNull() implementations"
  ''' <summary>
  ''' Private, but still reachable through IDataRecord; the nested reader is wrapped in a new
  ''' DCDataReader carrying the same SQL, and the constructor throws if the inner GetData returns
  ''' Nothing.
  ''' </summary>
  Private Function GetData(ByVal columnIndex As Integer) As System.Data.IDataReader Implements IDataRecord.GetData
    Return (New DCDataReader(m_DataReader.GetData(columnIndex), m_strSqlStatement))
  End Function

  ''' <summary>
  ''' Resolves the name first, then wraps the nested reader the same way.
  ''' </summary>
  Private Function GetData(ByVal columnName As String) As System.Data.IDataReader Implements IDCDataReader.GetData
    Dim index As Integer = GetOrdinal(columnName)
    Return (New DCDataReader(m_DataReader.GetData(index), m_strSqlStatement))
  End Function

  ''' <summary>
  ''' Direct pass-through with no negative-ordinal guard.
  ''' </summary>
  Function IsDBNull(ByVal columnIndex As Integer) As Boolean Implements IDataRecord.IsDBNull
    Return m_DataReader.IsDBNull(columnIndex)
  End Function

  ''' <summary>
  ''' An unknown name reaches the ordinal overload as -1.
  ''' </summary>
  Function IsDBNull(ByVal columnName As String) As Boolean Implements IDCDataReader.IsDBNull
    Dim index As Integer = GetOrdinal(columnName)
    Return IsDBNull(index)
  End Function
#End Region

#End Region

#Region "IDataReader Implementation"
  ''' <summary>
  ''' Closing acts on the wrapped reader, and IsClosed reports that reader's state.
  ''' </summary>
  Public Sub Close() Implements IDataReader.Close
    m_DataReader.Close()
  End Sub

  ReadOnly Property Depth() As Integer Implements IDataReader.Depth
    Get
      Return m_DataReader.Depth
    End Get
  End Property

  ''' <summary>
  ''' Disposal is forwarded to the wrapped reader.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    m_DataReader.Dispose()
  End Sub

  Function GetDataTypeName(ByVal columnIndex As Integer) As String Implements IDataRecord.GetDataTypeName
    Return m_DataReader.GetDataTypeName(columnIndex)
  End Function

  ''' <summary>
  ''' Resolves the name through GetOrdinal before asking the inner reader for the type name.
  ''' </summary>
  Function GetDataTypeName(ByVal columnName As String) As String Implements IDCDataReader.GetDataTypeName
    Dim index As Integer = GetOrdinal(columnName)
    Return m_DataReader.GetDataTypeName(index)
  End Function

  Function GetFieldType(ByVal columnIndex As Integer) As Type Implements IDataRecord.GetFieldType
    Return m_DataReader.GetFieldType(columnIndex)
  End Function

  ''' <summary>
  ''' Resolves the name through GetOrdinal before asking the inner reader for the field type.
  ''' </summary>
  Function GetFieldType(ByVal columnName As String) As Type Implements IDCDataReader.GetFieldType
    Dim index As Integer = GetOrdinal(columnName)
    Return m_DataReader.GetFieldType(index)
  End Function

  ''' <summary>
  ''' Central name resolution for every by-name overload in this class: failures are logged and
  ''' turned into -1, the value the guarded typed getters treat as an absent column.
  ''' </summary>
  Function GetOrdinal(ByVal columnName As String) As Integer Implements IDataRecord.GetOrdinal
    Try
      Return m_DataReader.GetOrdinal(columnName)
    Catch Ex As Exception
      LogException(Ex)
      ' A valid ordinal is never negative, so -1 can serve as the not-found marker.
      Return -1
    End Try
  End Function

  Function GetName(ByVal columnIndex As Integer) As String Implements IDataRecord.GetName
    Return m_DataReader.GetName(columnIndex)
  End Function

  ''' <summary>
  ''' Private, yet exposed through IDataReader.GetSchemaTable.
  ''' </summary>
  Private Function GetSchemaTable() As DataTable Implements IDataReader.GetSchemaTable
    Return m_DataReader.GetSchemaTable()
  End Function

  ReadOnly Property IsClosed() As Boolean Implements IDataReader.IsClosed
    Get
      Return m_DataReader.IsClosed
    End Get
  End Property

  ReadOnly Property FieldCount() As Integer Implements IDataRecord.FieldCount
    Get
      Return m_DataReader.FieldCount
    End Get
  End Property

  ''' <summary>
  ''' Moves to the next result set; unlike Read, it does not log the SQL on failure.
  ''' </summary>
  Function NextResult() As Boolean Implements IDataReader.NextResult
    Return m_DataReader.NextResult()
  End Function

  ''' <summary>
  ''' The only row-advance call that logs: on failure the statement text is recorded under this
  ''' method's name, then the exception is rethrown.
  ''' </summary>
  Function Read() As Boolean Implements IDataReader.Read
    Try
      Return m_DataReader.Read()
    Catch Ex As Exception
      ' Written before rethrowing so the SQL text reaches the log even if the caller handles the
      ' exception.
      LogMessage("An error was generated processing the following statement: " & Environment.NewLine & m_strSqlStatement)
      ' Bare Throw keeps the original stack trace.
      Throw
    End Try
  End Function

  ReadOnly Property RecordsAffected() As Integer Implements IDataReader.RecordsAffected
    Get
      Return m_DataReader.RecordsAffected
    End Get
  End Property

#End Region

#Region "IDCDataReader Implementation"

  ''' <summary>
  ''' Advances the <see cref="IDCDataReader">IDCDataReader</see> to the next record.
  ''' </summary>
  ''' <returns>Returns true if there are more rows; otherwise returns false.</returns>
  ''' <remarks>This method is an adapter for the IDataReader.Read function.</remarks>
  <Obsolete("MoveNext() is obsolete. Use Read() instead."), EditorBrowsable(EditorBrowsableState.Never)> _
   Private Function MoveNext() As Boolean Implements IDCDataReader.MoveNext
    ' Delegates to Read, so failures also log the SQL statement.
    Return Read()
  End Function

  ''' <summary>
  ''' Returns underlying data as an object.
  ''' </summary>
  ''' <param name="index">The index or column name of the element to find.</param>
  ''' <returns>Returns the underlying data object specified by <paramref>index</paramref>.</returns>
  ''' <remarks>Empty fields are not nulled.</remarks>
  ''' <acknowledgments>This method is based on FieldValue() from the Upgrade Code Library dbo_utils.</acknowledgments>
  <Obsolete("FieldValue() is obsolete. Use the GetString()/GetInt32()/GetDateTime/etc. methods instead."), EditorBrowsable(EditorBrowsableState.Never)> _
  Private Function FieldValue(ByVal index As Object) As Object Implements IDCDataReader.FieldValue
    Dim column As Integer
    ' IsNumeric also accepts numeric strings, so "3" selects ordinal 3 rather than a column named
    ' "3".
    If IsNumeric(index) Then
      column = CInt(index)
    Else
      ' Any other value is converted to text and looked up by name; an unknown name gives -1 from
      ' GetOrdinal.
      column = GetOrdinal(index.ToString())
    End If

    ' DBNull comes back as DBNull.Value here, with no substitution.
    Return m_DataReader.GetValue(column)
  End Function

  ''' <summary>
  ''' Returns underlying data as either an empty string or an object.
  ''' </summary>
  ''' <param name="index">The index or column name of the element to find.</param>
  ''' <returns>Returns the underlying data object specified by <paramref>index</paramref>.</returns>
  ''' <remarks>Empty fields are nulled.</remarks>
  ''' <acknowledgments>This method is based on FieldValueNoNull() from the Upgrade Code Library dbo_utils.</acknowledgments>
  <Obsolete("FieldValueNoNull() is obsolete. Use the GetString()/GetInt32()/GetDateTime/etc. methods instead."), EditorBrowsable(EditorBrowsableState.Never)> _
  Private Function FieldValueNoNull(ByVal index As Object) As Object Implements IDCDataReader.FieldValueNoNull
    Dim column As Integer
    ' Same ordinal-or-name resolution as FieldValue.
    If IsNumeric(index) Then
      column = CInt(index)
    Else
      column = GetOrdinal(index.ToString())
    End If

    ' For a null field, the column's CLR type name, e.g. "Int32" or "String", is passed to
    ' DCEngine.DefaultCLRValue, and its result is returned.
    If m_DataReader.IsDBNull(column) Then
      Return DCEngine.DefaultCLRValue(m_DataReader.GetFieldType(column).Name)
    Else
      Return m_DataReader.GetValue(column)
    End If
  End Function

  ''' <summary>
  ''' Returns underlying data as either an empty string or an object.
  ''' </summary>
  ''' <param name="index">The index or column name of the element to find.</param>
  ''' <param name="valueIfNull">The value to assign if null.</param>
  ''' <returns>Returns the underlying data object specified by <paramref>index</paramref> or the value assigned to <paramref>valueIfNull</paramref> if null.</returns>
  ''' <remarks>
  ''' An example of <paramref>valueIfNull</paramref> would be when integers are expected but implemented as string fields in a database.  
  ''' Assign the value 0 (zero) to <paramref>valueIfNull</paramref> to help prevent conversion errors.
  ''' Empty fields are nulled.</remarks>
  ''' <acknowledgments>This method is based on FieldValueNoNull() from the Upgrade Code Library dbo_utils.</acknowledgments>
  <Obsolete("FieldValueNoNull() is obsolete. Use the GetString()/GetInt32()/GetDateTime/etc. methods instead."), EditorBrowsable(EditorBrowsableState.Never)> _
  Private Function FieldValueNoNull(ByVal index As Object, ByVal valueIfNull As Object) As Object Implements IDCDataReader.FieldValueNoNull
    Dim column As Integer
    ' Same ordinal-or-name resolution as FieldValue.
    If IsNumeric(index) Then
      column = CInt(index)
    Else
      column = GetOrdinal(index.ToString())
    End If

    ' The caller's fallback replaces DBNull; e.g. a null text column with valueIfNull 0 returns 0.
    If m_DataReader.IsDBNull(column) Then
      Return valueIfNull
    Else
      Return m_DataReader.GetValue(column)
    End If
  End Function

#End Region

#Region "Logging"
  ''' <summary>
  ''' NoInlining keeps this method as its own stack frame, so frame 1 of the new StackTrace is the
  ''' method that called LogMessage, such as Read.
  ''' </summary>
  <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
  Private Sub LogMessage(ByVal message As String)
    ' The caller's name is read from the stack so callers need not pass it.
    Dim Trace As New StackTrace()

    ' Log exception
    m_ErrorLog.Add(ERROR_SOURCE, Trace.GetFrame(1).GetMethod.Name, "0", message)
    Trace = Nothing
  End Sub

  <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
  Private Sub LogException(ByVal ex As Exception)
    ' Built from the exception, so its frames describe where the exception was thrown rather than
    ' where it was caught, and the recorded name comes from frame 1 of that trace.
    Dim Trace As New StackTrace(ex)

    ' Log exception
    m_ErrorLog.Add(ERROR_SOURCE, Trace.GetFrame(1).GetMethod.Name, "0", ex.Message)
    Trace = Nothing
  End Sub
#End Region

End Class
