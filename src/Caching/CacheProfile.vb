Namespace Caching

    ''' <summary>
    ''' Plain public fields with no checks. TimeToCache starts at TimeSpan.Zero and nothing here
    ''' ties it to UseCache, so callers set both; a negative span is accepted as is.
    ''' </summary>
    Public Class CacheProfile

        ' The question really is what does the user see?
        '   1. On/Off caching (if its on we could simply reset the timer)
        '   2. A cache is used and we only retrieve the data when the cache opires
        '   3. We have the option to retrieve the data fresh and reset the clock

        ' Typically with SmartCache() we are trying to yield a highly performant experience to the user
        ' with a measureable level of freshness. Such as a weather graphic. We can trouble shoot on sight.

        ' With Cache() we are simply storing rarely changing information to use that otherwise might
        ' not be available to us.

        ''' <summary>
        ''' True if the caach is to be use for this data request, false if it is ont to be used
        ''' </summary>
        ''' <remarks></remarks>
        Public UseCache As Boolean

        ''' <summary>
        ''' The lengtjh of time that data will remain in the cache before is considered stale
        ''' </summary>
        ''' <remarks></remarks>
        Public TimeToCache As System.TimeSpan

    End Class

End Namespace
