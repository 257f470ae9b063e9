Namespace Caching
Public Interface IDcCache

    ''' <summary>
    ''' Gets a value by key.
    ''' </summary>
    ''' <param name="key">The unique key to identify the value.</param>
    ''' <returns>If the value exists and is valid, it returns it counting
    ''' the object type stored.</returns>
    Function GetCacheValue(ByVal key As String) As Object

    ''' <summary>
    ''' Set a cacheitem with a specific key and value that needs to be cached.
    ''' An exception is thrown when the value parameter is set to nothing.
    ''' </summary>
    ''' <param name="key"> Unique key to identify the value.</param>
    ''' <param name="value"> Value. If the value is set to Nothing, an exception is thrown.</param>
    ''' <param name="cacheTime">Specifies the caching time.</param>
    Sub SetCacheValue(ByVal key As String, ByVal value As Object, ByVal cacheTime As TimeSpan)

End Interface
End Namespace
