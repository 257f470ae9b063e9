' Pairs a DataTable with a DCFields collection that holds a reference back to this row. The column
' count is read once, when the DataTable setter runs, and cached, so FieldCount is 0 before a
' table is set and ignores columns added later. The FieldValue helpers forward to the Fields
' indexer. Disposing the row disposes its table, once.
Option Explicit On

Public NotInheritable Class DCRow
    Implements IDisposable

    Private moTable As DataTable
    Private moFields As DCFields
    Private mnFieldCount As Int32 = 0
    Private m_blnIsDisposed As Boolean

    Friend Sub New()
        moFields = New DCFields()
        ' Gives the field collection a reference back to this row as soon as the row exists.
        moFields.ParentRow = Me
    End Sub

    Public Property DataTable() As DataTable
        Get
            Return moTable
        End Get
        Friend Set(ByVal Value As DataTable)
            moTable = Value
            ' A snapshot of the column count, not a live value.
            mnFieldCount = moTable.Columns.Count
        End Set
    End Property

    Public ReadOnly Property Fields() As DCFields
        Get
            Return moFields
        End Get
    End Property

    Public ReadOnly Property FieldCount() As Int32
        Get
            Return mnFieldCount
        End Get
    End Property

    ''' <summary>
    ''' Index is passed straight to the Fields indexer, so whatever keys that indexer accepts work
    ''' here and in both FieldValueNoNull overloads.
    ''' </summary>
    Public Function FieldValue(ByVal Index As Object) As Object
        Return Fields(Index).Value
    End Function

    Public Function FieldValueNoNull(ByVal Index As Object) As Object
        Return Fields(Index).ValueNoNull()
    End Function

    Public Function FieldValueNoNull(ByVal Index As Object, ByVal ValueIfNull As Object) As Object
        Return Fields(Index).ValueNoNull(ValueIfNull)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Public Sub Dispose(ByVal Disposing As Boolean)
        ' The flag makes repeated calls do nothing. A call with False only marks the row as
        ' disposed without dropping the table, and a later call with True will not drop it either.
        If Not m_blnIsDisposed Then
            If Disposing Then
                ' Disposing is TRUE, so dispose of all managed resources.
                DropResources()
            End If
            m_blnIsDisposed = True
        End If
    End Sub

    Private Sub DropResources()
        If Not moTable Is Nothing Then
            ' The table is disposed but the reference is kept, so the DataTable property still
            ' returns it after Dispose.
            moTable.Dispose()
        End If
    End Sub

End Class
