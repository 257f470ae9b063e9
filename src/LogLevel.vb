''' <summary>
''' Severity levels, each a distinct power of two from 1 to 16, so values can be combined bitwise.
''' </summary>
Friend Enum LogLevel As Integer
    Critical = 2 ^ 0
    [Error] = 2 ^ 1
    Warning = 2 ^ 2
    Information = 2 ^ 3
    Trace = 2 ^ 4
End Enum
