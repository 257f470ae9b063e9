''' <summary>
''' Kinds of database errors.
''' </summary>
Public Enum DBErrorType As Integer
    NoErrors = 0
    Deadlock = 1
    NetworkError = 2
    Timeout = 3
    DBConstraint = 4
    GeneralError = 5
    ProviderAccessTokenExpired = 6
End Enum
