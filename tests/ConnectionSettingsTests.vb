''' <summary>
''' Connection settings and the strings built from them, without a server.
''' </summary>
Public Class ConnectionSettingsTests

    ''' <summary>
    ''' All four login settings are set and no connection is opened; the connect strings below are
    ''' built from these properties alone.
    ''' </summary>
    Private Shared Function NewEngine() As DCEngine
        Dim engine As New DCEngine
        engine.ServerName = "s1"
        engine.DatabaseName = "d1"
        engine.UserID = "u1"
        engine.Password = "p1"
        Return engine
    End Function

    <Fact>
    Public Sub CompatibleConnectStrings_CarryLoginOrIntegratedSecurity()
        Dim engine As DCEngine = NewEngine()
        ' The ADO string uses lower-case keys behind a fixed provider and driver prefix; the RDO
        ' string uses upper-case UID and PWD.
        Assert.Equal("provider=SQLOLEDB;driver={SQL Server};server=s1;database=d1;uid=u1;pwd=p1;", engine.ADOCompatibleConnectString)
        Assert.Equal("Server=s1;Database=d1;UID=u1;PWD=p1;", engine.RDOCompatibleConnectString)

        ' With integrated security on, the user and password are left out of both strings even
        ' though they are still set.
        engine.IntegratedSecurity = True
        Assert.Equal("provider=SQLOLEDB;driver={SQL Server};server=s1;database=d1;Integrated Security=SSPI;", engine.ADOCompatibleConnectString)
        Assert.Equal("Server=s1;Database=d1;Trusted_Connection=Yes;", engine.RDOCompatibleConnectString)
    End Sub

    <Fact>
    Public Sub GetConnectionStringForLog_MasksUserAndPassword()
        Dim info As New ConnectionInfo With {.ConnectionString = "Server=a;UID=bob;PWD=;Database=x"}
        ' The user becomes three stars and the password eight, even when it is empty, and a
        ' trailing semicolon is added.
        Assert.Equal("Server=a;UID=***;PWD=********;Database=x;", info.GetConnectionStringForLog())
    End Sub

    <Fact>
    Public Sub GetConnectionInfoAndClone_GiveCopies()
        Dim engine As DCEngine = NewEngine()

        Dim info As ConnectionInfo = engine.GetConnectionInfo()
        ' GetConnectionInfo hands out a copy, so changing it leaves the engine's server as s1.
        info.Server = "other"
        Assert.Equal("s1", engine.ServerName)

        ' Clone copies every setting into an independent engine; changing the copy's database
        ' leaves the original on d1.
        Dim copy As DCEngine = CType(engine.Clone(), DCEngine)
        copy.DatabaseName = "d2"
        Assert.Equal("s1", copy.ServerName)
        Assert.Equal("u1", copy.UserID)
        Assert.Equal("d1", engine.DatabaseName)

        copy.AccessToken = "token"
        info.WebServiceURL = "http://127.0.0.1:1/"
        ' The token set on the clone does not reach the original, and the URL set on the earlier
        ' copy does not reach the engine's provider endpoint.
        Assert.Equal("", engine.AccessToken)
        Assert.Equal("", engine.GetConnectionInfo().ProviderInfo.EndpointAddress)
    End Sub

    ''' <summary>
    ''' The connect strings that Config builds from an application's VDF data, whose password
    ''' holds the separator of the wrapped data.
    ''' </summary>
    <Fact>
    Public Sub VdfConnectStrings_CarryTheDatabaseAndPassword()
        Dim appId As String = "VdfStrings" & Guid.NewGuid().ToString("N").Substring(0, 6)
        ' The password holds a pipe, the separator of the wrapped data; the asserts below show it
        ' survives the write and read intact.
        Assert.True(VDFUtils.WriteConfig(appId, VDFUtils.WrapConfigData("s1", "d1", "u1", "p|1", False), appId & ".vdf"))
        Try
            ' Config.Invoke takes the method name and the application id in one object array and
            ' returns the built string.
            Assert.Equal("Server=s1;Database=d1;UID=u1;PWD=p|1;", Config.Invoke(New Object() {"GetRDOConnectString", appId}, True))
            Assert.Equal("Provider=SQLOLEDB;Server=s1;Database=d1;UID=u1;PWD=p|1;", Config.Invoke(New Object() {"GetADOConnectString", appId}, True))
        Finally
            IO.File.Delete(appId & ".vdf")
        End Try
    End Sub

End Class
