''' <summary>
''' Settings in INI files through Config and the config provider it picks, which reach the
''' kernel32 stand-in.
''' </summary>
Public Class ConfigIniTests
    Implements IDisposable

    ''' <summary>
    ''' A GUID suffix gives each test instance its own app name and so its own INI file, which
    ''' Dispose deletes.
    ''' </summary>
    Private ReadOnly m_appName As String = "IniTest" & Guid.NewGuid().ToString("N")

    Private ReadOnly Property IniFile As String
        Get
            ' Tests read this path directly to check what Config wrote under the config folder.
            Return IO.Path.Combine(Config.GetCalrevelConfigPath(), m_appName & ".ini")
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.File.Delete(IniFile)
    End Sub

    <Fact>
    Public Sub GetIniSetting_SeedsAMissingKeysDefaultIntoTheFile()
        ' The key is missing, so the default is returned and also written into the file.
        Assert.Equal("15", Config.GetIniSetting(m_appName, "Database", "LoginTimeout", "15"))
        Assert.Contains("LoginTimeout=15", IO.File.ReadAllText(IniFile))
        ' The key now exists, so the stored 15 wins over the new default of 99.
        Assert.Equal("15", Config.GetIniSetting(m_appName, "Database", "LoginTimeout", "99"))
    End Sub

    <Fact>
    Public Sub SetIniSetting_RoundTripsValuesOfAnyLength()
        ' This 253-character value checks that a read gives back the whole stored value.
        Dim longValue As String = New String("x"c, 250) & "end"
        ' Seeding the key first makes the set below overwrite an existing entry rather than add
        ' one.
        Config.GetIniSetting(m_appName, "Database", "Driver", "{SQL Server}")
        Assert.True(Config.SetIniSetting(m_appName, "Database", "Driver", "Other"))
        Assert.True(Config.SetIniSetting(m_appName, "Paths", "Long", longValue))

        ' Section and key lookups ignore case: "database" and "DRIVER" find the entry written as
        ' Database and Driver.
        Assert.Equal("Other", Config.GetIniSetting(m_appName, "database", "DRIVER", ""))
        Assert.Equal(longValue, Config.GetIniSetting(m_appName, "Paths", "Long", ""))
    End Sub

    <Fact>
    Public Sub GetIniSection_ListsTheSectionsEntries()
        Config.GetIniSetting(m_appName, "Switches", "A", "1")
        Config.GetIniSetting(m_appName, "Other", "X", "0")
        Config.SetIniSetting(m_appName, "Switches", "B", "2")

        ' The section comes back as key=value pairs in file order, each ended by a null character,
        ' with keys from other sections left out.
        Assert.Equal("A=1" & ChrW(0) & "B=2" & ChrW(0), Config.GetIniSection("Switches", IniFile))
    End Sub

    ''' <summary>
    ''' The config provider that reads INI files itself, without kernel32.
    ''' </summary>
    <Fact>
    Public Sub CompactFxProvider_ReadsDefaultsAndUpdatesARepeatedSection()
        Dim provider As New ConfigCompactFx
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), m_appName & ".ini")
        ' The file does not exist yet, so the default is returned.
        Assert.Equal("15", provider.GetIniSetting("", "Database", "LoginTimeout", "15", file))

        IO.File.WriteAllText(file, String.Join(Environment.NewLine, {"[Database]", "Driver=x", "[Paths]", "Log=y", "[Database]", "LoginTimeout=7", ""}))
        Try
            ' Unlike the kernel32 route, a missing key here only returns its default; the file
            ' compared below shows nothing was added to it.
            Assert.Equal("30", provider.GetIniSetting("", "Database", "QueryTimeout", "30", file))
            Assert.True(provider.SetIniSetting("", "Database", "LoginTimeout", "9", file))
            ' Only the LoginTimeout line in the second Database block changes; every other line,
            ' including the first Database block, stays as written.
            Assert.Equal(String.Join(Environment.NewLine, {"[Database]", "Driver=x", "[Paths]", "Log=y", "[Database]", "LoginTimeout=9", ""}), IO.File.ReadAllText(file))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    ''' <summary>
    ''' A config provider whose install location in the registry names a folder that is gone.
    ''' </summary>
    Private Class RemovedInstallConfig
        Inherits ConfigBase

        ''' <summary>
        ''' The key argument is ignored; the returned HKCU test key's InstallLocation names a random
        ''' temp folder that is never created.
        ''' </summary>
        Protected Overrides Function OpenRegKey(ByVal key As String) As Microsoft.Win32.RegistryKey
            Dim regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\CalrevelDataTests")
            regKey.SetValue("InstallLocation", IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N")))
            Return regKey
        End Function
    End Class

    <Fact>
    Public Sub InstallPathFromRegistry_IsEmptyWhenItsFolderIsGone()
        Try
            ' That folder does not exist, so the install path comes back empty.
            Assert.Equal("", New RemovedInstallConfig().GetCalrevelInstallPathFromReg())
        Finally
            ' Passing False lets the cleanup run even if the key was never created.
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\CalrevelDataTests", False)
        End Try
    End Sub

    <Fact>
    Public Sub OpenConnection_TakesQueryTimeoutFromVisDBEngineIni()
        ' Seeding the key first makes sure it exists, and the Finally block restores 30 so other
        ' tests see the usual value.
        Config.GetIniSetting("visDBEngine", "Database", "QueryTimeout", "30")
        Assert.True(Config.SetIniSetting("visDBEngine", "Database", "QueryTimeout", "17"))
        Try
            Dim engine As New DCEngine With {.ConnectionString = "Server=127.0.0.1," & SqlServerFixture.FreePort() & ";Database=none;User Id=u;Password=p;Connect Timeout=1;"}
            ' Nothing listens on the free port, so the connection fails, but the asserts show
            ' QueryTimeout was already read from the INI file.
            Assert.False(engine.OpenConnection())
            Assert.Equal(17S, engine.QueryTimeout)
        Finally
            Config.SetIniSetting("visDBEngine", "Database", "QueryTimeout", "30")
        End Try
    End Sub

End Class
