''' <summary>
''' One name and value pair of a VDF file, as VDFUtils writes and reads it.
''' </summary>
Friend Structure ConfigInfo
    Public Name As String
    Public Value As String
End Structure
