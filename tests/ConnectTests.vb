''' <summary>
''' Connecting to the SQL Server stand-in in the ways the engine offers.
''' </summary>
<Collection("SqlServer")>
Public Class ConnectTests
    Private ReadOnly m_sql As SqlServerFixture

    Public Sub New(ByVal sql As SqlServerFixture)
        m_sql = sql
    End Sub

    <Fact>
    Public Sub OpenConnection_WithAConnectionString_ConnectsUntilDisconnect()
        Using engine As DCEngine = m_sql.NewEngine()
            Assert.True(engine.OpenConnection())
            Assert.True(engine.IsConnected)
            Assert.Equal("STANDIN\SQL", engine.GetConnectedServerName())
            Assert.Equal("STANDIN", engine.GetServerNetworkName())
            engine.Disconnect()
            Assert.False(engine.IsConnected)
        End Using
    End Sub

    <Fact>
    Public Sub OpenConnection_WithConnectionInfo_KeepsACopy()
        Dim info As New ConnectionInfo With {.ConnectionString = m_sql.ConnectionString}
        Using engine As New DCEngine(info)
            Assert.True(engine.OpenConnection())
            ' ServerName is taken from the address in the connection string carried by the
            ' ConnectionInfo.
            Assert.Equal(m_sql.ServerAddress, engine.ServerName)
        End Using
        Using engine As New DCEngine
            Assert.True(engine.OpenConnection(info))
            ' Clearing the caller's ConnectionInfo after OpenConnection(info) leaves the engine's
            ' copy untouched, so the query still runs.
            info.ConnectionString = ""
            Assert.Equal(1, engine.GetValue("SELECT 1"))
        End Using
    End Sub

    ''' <summary>
    ''' An application id whose VDF file names the stand-in with this login.
    ''' </summary>
    Private Function NewVdfApp(ByVal user As String, ByVal password As String) As String
        ' Six hex characters from a GUID give each test its own application id and VDF file name.
        Dim appId As String = "VdfApp" & Guid.NewGuid().ToString("N").Substring(0, 6)
        Assert.True(VDFUtils.WriteConfig(appId, "|S=" & m_sql.ServerAddress & "|D=cinema|U=" & user & "|P=" & password & "|I=N|", appId & ".vdf"))
        Return appId
    End Function

    ''' <summary>
    ''' With UseAppPathAsRoot the VDF file and visDBEngine.ini are looked up in the application
    ''' folder, which is the current folder under Mono.
    ''' </summary>
    <Fact>
    Public Sub OpenConnection_WithAnAppId_ReadsItsVdfFileAndTheIniSettings()
        Dim appId As String = NewVdfApp("sa", SqlServerFixture.Password)
        Config.GetIniSetting("visDBEngine", "Database", "LoginTimeout", True, "15")
        ' The key was seeded just above, so this set overwrites an existing entry; 7 is what the
        ' engine is expected to pick up.
        Config.SetIniSetting("visDBEngine", "Database", "LoginTimeout", "7", True)
        Config.SetIniSetting("visDBEngine", "Database", "MaxConnectionPoolSize", "50", True)
        Try
            Using engine As New DCEngine With {.UseAppPathAsRoot = True}
                ' Opening by application id reads the login from the VDF file and the timeout and
                ' pool size from visDBEngine.ini, as the asserts on the connection string show.
                Assert.True(engine.OpenConnection(appId))
                Assert.Equal(7S, engine.LoginTimeout)
                Assert.Contains("Application Name=" & appId & ";", engine.ConnectionString)
                Assert.Contains("Max Pool Size=50;", engine.ConnectionString)
                Assert.Equal(1, engine.GetValue("SELECT 1"))
            End Using
        Finally
            IO.File.Delete(appId & ".vdf")
        End Try
    End Sub

    <Fact>
    Public Sub OpenConnection_WithArguments_OverridesTheVdfLogin()
        ' The VDF file holds a wrong login on purpose, so only the arguments can make this
        ' connection succeed.
        Dim appId As String = NewVdfApp("nobody", "wrong")
        Try
            Using engine As New DCEngine With {.UseAppPathAsRoot = True, .AppId = appId}
                ' The given sa login replaces the VDF's, while the empty arguments leave the
                ' server to come from the VDF; 1S is the success result of this overload.
                Assert.Equal(1S, engine.OpenConnection("sa", SqlServerFixture.Password, "", "", ""))
                Assert.Equal("sa", engine.UserID)
            End Using
        Finally
            IO.File.Delete(appId & ".vdf")
        End Try
    End Sub

    <Fact>
    Public Sub OpenConnection_WithAWrongLogin_FailsAndLogsIt()
        ' The fixture's password is swapped for a wrong one, so the server rejects the login.
        Using engine As New DCEngine With {.ConnectionString = m_sql.ConnectionString.Replace(SqlServerFixture.Password, "wrong")}
            Assert.False(engine.OpenConnection())
            Assert.False(engine.IsConnected)
            ' 18456 is SQL Server's login-failed error number, kept in DBErrorNumbers.
            Assert.Contains(18456, engine.DBErrorNumbers)
            Dim log As String() = engine.GetLogEntryList()
            Assert.Contains(log, Function(entry) entry.Contains("Login Failed"))
            ' The logged connection string masks the password, so the wrong password text never
            ' reaches the log.
            Assert.Contains(log, Function(entry) entry.Contains("Password=********") AndAlso Not entry.Contains("wrong"))
        End Using
    End Sub

    <Fact>
    Public Sub OpenConnection_ToAServerThatIsNotListening_Fails()
        ' Nothing listens on the free port, and Connect Timeout=1 keeps the failure quick.
        Using engine As New DCEngine With {.ConnectionString = "Server=127.0.0.1," & SqlServerFixture.FreePort() & ";Database=cinema;User Id=sa;Password=x;Connect Timeout=1;"}
            Assert.False(engine.OpenConnection())
            Assert.Equal(DBErrorType.GeneralError, engine.DBErrorType)
            Assert.Contains(engine.GetLogEntryList(), Function(entry) entry.Contains("Can't open connection"))
        End Using
    End Sub

End Class
