Namespace Provider

    Friend NotInheritable Class ProviderFactory

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns Nothing, with the reason in errMsg, when no provider can be created.
        ''' </summary>
        Friend Shared Function CreateProvider(ByVal useWebService As Boolean, ByVal useStormProvider As Boolean, ByRef errMsg As String) As IDataProvider
            errMsg = "No data provider is available."
            Return Nothing
        End Function

    End Class

End Namespace
