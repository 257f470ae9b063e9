''' <summary>
''' All the logging levels that the framework should be writing down.
''' </summary>
''' <remarks>
''' Using the Flags key word, enum values can be combined with the 'Or' operator.  Using the
''' 'And' operator, we can test later using the 'HasFlag' method whether a particular level bit
''' is enabled ... making the enabled level test simple using the 'AndAlso' operator instead of using
''' string search ('"Information" like "level"). 
''' </remarks>
<Flags()> Friend Enum EnabledLogLevels As Integer
    All = -1
    Off = 0
    Critical = LogLevel.Critical
    [Error] = Critical Or LogLevel.Error
    Warning = [Error] Or LogLevel.Warning
    Information = Warning Or LogLevel.Information
    Trace = Information Or LogLevel.Trace
End Enum
