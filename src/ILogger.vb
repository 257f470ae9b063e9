Friend Interface ILogger
    Property Level() As EnabledLogLevels

    ''' <summary>
    ''' Writes out an Information entry to the Visual Studio Output window.
    ''' </summary>
    ''' <param name="message">The message string for the informaiton entry.</param>
    Sub Write(ByVal severity As LogLevel, ByVal message As String)

    ''' <summary>
    ''' Writes out a formatted Information entry to the Visual Studio Output window.
    ''' </summary>
    ''' <param name="message">The format string for the informaiton entry.</param>
    ''' <param name="messageParams">An object array for the formattable message.</param>
    Sub WriteFormatted(ByVal severity As LogLevel, ByVal message As String, ByVal ParamArray messageParams() As Object)

    ''' <summary>
    ''' Writes out a formatted Error entry to the Visual Studio Output window.
    ''' </summary>
    ''' <param name="message">The format string for the error entry.</param>
    ''' <param name="includeStackTrace">Specifies if we should log the stack trace or not.</param>
    Sub WriteException(ByVal severity As LogLevel, ByVal ex As Exception, ByVal message As String, Optional ByVal includeStackTrace As Boolean = True)

End Interface
