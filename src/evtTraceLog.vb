''' <summary>
''' Holds one trace entry: the message, method and category given to the constructor, which the
''' three read-only properties return unchanged. Command returns the message, and nothing changes
''' the values after construction.
''' </summary>
Public Class evtTraceLog
    Private m_strMessage As String = ""
    Private m_strMethod As String = ""
    Private m_strCategory As String = ""

    Public Sub New(ByVal strMessage As String, ByVal strMethod As String, ByVal strCategory As String)
        m_strMessage = strMessage
        m_strMethod = strMethod
        m_strCategory = strCategory
    End Sub

    Public ReadOnly Property Command() As String
        Get
            Return m_strMessage
        End Get
    End Property

    Public ReadOnly Property Method() As String
        Get
            Return m_strMethod
        End Get
    End Property

    Public ReadOnly Property Category() As String
        Get
            Return m_strCategory
        End Get
    End Property
End Class
