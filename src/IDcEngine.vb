Imports System.Runtime.InteropServices

''' <summary>
''' The main database object for all general data.
''' </summary>
''' <version>1.0.0</version>
Public Interface IDcEngine
    Inherits IDisposable

#Region "Public Methods"

#Region "Execute Functions"

    ''' <summary>
    ''' Execute an SQL statement but no return value is expected.  If 
    ''' a return value is expected, call ExecuteQueryFunction.
    ''' </summary>
    ''' <param name="sqlStatement">An SQL statement whose return
    ''' parameters are of no interest to the caller.  For example, UPDATE
    ''' table SET column1 = value WHERE condition.</param>
    ''' <returns>True if successful and False otherwise.</returns>
    Function Exec(ByVal sqlStatement As String) As Boolean

    ''' <summary>
    ''' Execute a DCParameterisedQuery statement
    ''' </summary>
    ''' <param name="parameterisedQuery">An DCParameterisedQuery object </param>
    ''' <returns>True if successful and False otherwise.</returns>
    Function Exec(ByVal parameterisedQuery As DCParameterisedQuery) As Boolean

    ''' <summary>
    ''' Executes a stored procedure.
    ''' </summary>
    Function ExecSp(ByVal storedProcedureName As String, ByRef parameters As IEnumerable(Of DCProcedureParam), _
                    <Out()> ByRef returnValue As Integer) As Boolean

    ''' <summary>
    ''' Returns a value according to a given SQL statement.  It returns the
    ''' value in its database type.  For example, if the value was a
    ''' database integer, the returned value will be converted to an Integer type.
    ''' If the value was a database string type, the returned value will be
    ''' converted to a System.String.
    ''' </summary>
    ''' <param name="sqlStatement">An SQL statement</param>
    ''' <param name="valueIfNull">The value to be returned if the
    ''' requested value resulted in a NULL or NOT FOUND value.</param>
    ''' <returns>If no errors, the value in the database type will be
    ''' returned, otherwise <paramref name="valueIfNull" /> is returned.</returns>
    Function GetValueNoNull(ByVal sqlStatement As String, ByVal valueIfNull As Object) As Object

    ''' <summary>
    ''' Returns a value according to a given DCParameterisedQuery object.  It returns the
    ''' value in its database type.  For example, if the value was a
    ''' database integer, the returned value will be converted to an Integer type.
    ''' If the value was a database string type, the returned value will be
    ''' converted to a System.String.
    ''' </summary>
    ''' <param name="parameterisedQuery">A DCParameterisedQuery statement </param>
    ''' <param name="valueIfNull">The value to be returned if the
    ''' requested value resulted in a NULL or NOT FOUND value.</param>
    ''' <returns>If no errors, the value in the database type will be
    ''' returned, otherwise <paramref name="valueIfNull" /> is returned.</returns>
    Function GetValueNoNull(ByVal parameterisedQuery As DCParameterisedQuery, ByVal valueIfNull As Object) As Object

    ''' <summary>
    ''' Returns a value according to a given table name, field name and an
    ''' SQL filter argument.  It returns
    ''' the value in its database type.  For example, if the value was a
    ''' database integer, the returned value will be converted to an Integer type.
    ''' If the value was a database string type, the returned value will be
    ''' converted to a System.String.
    ''' </summary>
    ''' <param name="tableName">Specifies the table name.</param>
    ''' <param name="fieldName">Specifies the field name.</param>
    ''' <param name="sqlFilter">Specifies the filter to be applied.</param>
    ''' <param name="valueIfNull">The value to be returned if the
    ''' requested value resulted in a NULL or NOT FOUND value.</param>
    ''' <returns>If no errors, the value in the database type will be
    ''' returned, otherwise <paramref name="valueIfNull" /> is returned.</returns>
    Function GetValueNoNull(ByVal tableName As String, ByVal fieldName As String, ByVal sqlFilter As String, ByVal valueIfNull As Object) As Object

#End Region

#Region "GetList Functions"

    ''' <summary>
    ''' Executes a Select statement.
    ''' </summary>
    ''' <param name="sqlStatement">A Select statement expected to 
    ''' return select columns in one or more records.</param>
    ''' <returns>True if the records were read successfully or False if there
    ''' was an error.</returns>
    Function GetList(ByVal sqlStatement As String, <Out()> ByRef dataList As IDcList) As Boolean

    ''' <summary>
    ''' Executes a Select statement.
    ''' </summary>
    ''' <param name="sqlStatement">A Select statement expected to 
    ''' return select columns in one or more records.</param>
    ''' <returns>True if the records were read successfully or False if there
    ''' was an error.</returns>
    Function GetList(ByVal sqlStatement As String, <Out()> ByRef dataList As IDcList, ByVal cacheProfile As Caching.CacheProfile) As Boolean

    ''' <summary>
    ''' Execute a DCParameterisedQuery statement
    ''' </summary>
    ''' <param name="parameterisedQuery">An DCParameterisedQuery object </param>
    ''' <returns>True if the records were read successfully or False if there
    ''' was an error.</returns>
    Function GetList(ByVal parameterisedQuery As DCParameterisedQuery, <Out()> ByRef dataList As IDcList) As Boolean

    ''' <summary>
    ''' Execute a DCParameterisedQuery statement
    ''' </summary>
    ''' <param name="parameterisedQuery">An DCParameterisedQuery object </param>
    ''' <returns>True if the records were read successfully or False if there
    ''' was an error.</returns>
    Function GetList(ByVal parameterisedQuery As DCParameterisedQuery, <Out()> ByRef dataList As IDcList, ByVal cacheProfile As Caching.CacheProfile) As Boolean

#End Region

#Region "Recordset Hooker"

    ''' <summary>
    ''' Opens an IDataReader that is returned.
    ''' </summary>
    Function OpenReader(ByVal sqlStatement As String) As IDCDataReader

    ''' <summary>
    ''' Opens an IDataReader that is returned.
    ''' </summary>
    ''' <param name="parameterisedQuery">The structure for DCParameterisedQuery.</param>
    Function OpenReader(ByVal parameterisedQuery As DCParameterisedQuery) As IDCDataReader

#End Region

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Specifies the application ID with which to query the Applications
    ''' table for application-specific switch values.
    ''' </summary>
    ''' <returns>Property values.</returns>
    Property AppId() As String

    ''' <summary>
    ''' Specifies the cache storage system in the current thread context.
    ''' </summary>
    Property Cache() As Caching.IDcCache

#End Region

#Region "Formatting Functions"

    ''' <summary>
    ''' Formats a value type so it can be used in an SQL statement.
    ''' </summary>
    ''' <param name="valueToFormat">A value to format.</param>
    ''' <returns>A formatted string.</returns>
    Function SqlServerStr(ByVal valueToFormat As Object) As String

#End Region
End Interface
