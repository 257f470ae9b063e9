''' <summary>
''' Kinds of network errors.
''' </summary>
Public Enum NetworkErrorType As Integer
    NoErrors = 0
    General = 1
    Internet = 2
    Datacentre = 3
End Enum
