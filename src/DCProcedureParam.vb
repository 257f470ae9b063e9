' Holds one named query parameter and keeps its value and a null flag in step. Setting Value to
' Nothing or DBNull stores DBNull.Value and sets the flag, while any other value clears the flag.
' Setting ValueIsDBNull to True forces DBNull.Value, but setting it to False leaves the stored
' value alone. Value is Nothing only on a parameter made with the empty constructor whose Value
' was never set.
Option Explicit On
Option Strict On

Public Class DCProcedureParam

    Private m_strName As String = ""
    Private m_objValue As Object = Nothing
    Private m_blnValueIsDBNull As Boolean = False

    Public Sub New()

    End Sub

    Public Sub New(ByVal Name As String, ByVal Value As Object)
        ' Goes through the property setters, so a Nothing value is normalised to DBNull.Value here
        ' as well.
        Me.Name = Name
        Me.Value = Value
    End Sub

    Public Property Name As String
        Get
            Return m_strName
        End Get
        Set(value As String)
            m_strName = value
        End Set
    End Property

    Public Property Value As Object
        Get
            Return m_objValue
        End Get
        Set(value As Object)
            If value Is Nothing OrElse IsDBNull(value) Then
                m_blnValueIsDBNull = True
                m_objValue = DBNull.Value
            Else
                m_blnValueIsDBNull = False
                m_objValue = value
            End If
        End Set
    End Property

    Public Property ValueIsDBNull As Boolean
        Get
            Return m_blnValueIsDBNull
        End Get
        Set(value As Boolean)
            ' For example, Value = 5 followed by ValueIsDBNull = True stores DBNull.Value. Setting
            ' the flag back to False leaves DBNull.Value in place with the flag False; the 5 does
            ' not return.
            m_blnValueIsDBNull = value
            If value Then
                m_objValue = DBNull.Value
            End If
        End Set
    End Property

End Class
