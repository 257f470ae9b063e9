Namespace Provider

    Friend NotInheritable Class ProviderFactory

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The web service and the Storm provider both reach the data service through a
        ''' DataServiceProvider. Returns Nothing, with the reason in errMsg, when neither is asked
        ''' for.
        ''' </summary>
        Friend Shared Function CreateProvider(ByVal useWebService As Boolean, ByVal useStormProvider As Boolean, ByRef errMsg As String) As IDataProvider
            If useWebService OrElse useStormProvider Then Return New DataServiceProvider
            errMsg = "No data provider is selected: set UseWebService, or an access or account token."
            Return Nothing
        End Function

    End Class

End Namespace
