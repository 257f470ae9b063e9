Imports System.Collections.Specialized

Friend NotInheritable Class SharedStateUtils

#Region " Fields "

    Private Const VALUE_TRUE = "Y"
    Private Const VALUE_FALSE As String = "N"

    Private Shared _store As New StringDictionary
    Private Shared _lock As Object = New Object

#End Region

#Region " Constructor(s) "

    Private Sub New()
        ' Hidden constructor. Marking this class as noinstance is not entirely satisfiable.
        ' http://msdn.microsoft.com/en-us/library/ms229043.aspx
    End Sub

#End Region

#Region " Internal Methods "

    ''' <summary>
    ''' Returns a string value stored.
    ''' </summary>
    ''' <param name="key">The key of the value stored.</param>
    ''' <returns>A string - if value doesn't exist, it returns String.Empty.</returns>
    Friend Shared Function GetString(ByVal key As String) As String

        InitStore()

        If _store.ContainsKey(key) Then
            Return _store.Item(key)
        Else
            Return String.Empty
        End If

    End Function

    ''' <summary>
    ''' Stores a string value in a dictionary.
    ''' </summary>
    ''' <param name="key">The key of the value stored.</param>
    ''' <param name="value">The value to be stored.</param>
    Friend Shared Sub SetString(ByVal key As String, ByVal value As String)

        InitStore()

        ' Lock the dictionary in its current state.
        SyncLock _lock
            If _store.ContainsKey(key) Then
                ' Replace the value.
                _store.Item(key) = value
            Else
                ' New key, insert.
                _store.Add(key, value)
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Returns a boolean value stored.
    ''' </summary>
    ''' <param name="key">The key of the value stored.</param>
    ''' <returns>A boolean - if value doesn't exist, it returns boolean False.</returns>
    Friend Shared Function GetBool(ByVal key As String) As Boolean

        InitStore()

        If _store.ContainsKey(key) Then
            Return _store.Item(key) = VALUE_TRUE

            ' NOTE: The value might be VALUE_FALSE, if the value exists and it's set to VALUE_FALSE,
            '       we get the same result.
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Stores a boolean value in a dictionary.
    ''' </summary>
    ''' <param name="key">The key of the value stored.</param>
    ''' <param name="value">The value to be stored.</param>
    Friend Shared Sub SetBool(ByVal key As String, ByVal value As Boolean)

        InitStore()

        ' Lock the dictionary in its current state.
        SyncLock _lock
            If _store.ContainsKey(key) Then
                ' Replace the value.
                _store.Item(key) = If(value, VALUE_TRUE, VALUE_FALSE)
            Else
                ' New key, insert.
                _store.Add(key, If(value, VALUE_TRUE, VALUE_FALSE))
            End If
        End SyncLock

    End Sub

#End Region

#Region " Private Methods "

    Private Shared Sub InitStore()
        If _store Is Nothing Then
            ' Compare with current instance, if still the same, initialize
            ' if not someone has already write into the variable.
            Dim sd As StringDictionary = New StringDictionary()
            System.Threading.Interlocked.CompareExchange(_store, sd, Nothing)
        End If
    End Sub

#End Region

End Class
