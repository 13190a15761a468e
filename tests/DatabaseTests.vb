Public Class DatabaseTests
    <Fact>
    Public Sub AppUseMysqlConnectsAndAWrongPasswordStaysQuiet()
        StartWindow()
        WriteConf(StubApp("Realm", "realmd.conf"), "AppUseMysql 5")
        LoadSettings()
        Dim Login As CMysqlSession = Apps(0).LoginDb
        Assert.Equal(5, Login.MysqlPingTime)

        Login.CheckConnection()
        Assert.True(Login.Connected)
        Assert.True(ConsoleShows("[Realm] MySQL подключен: realmd"))
        Login.CloseConnection()

        OnWindow(Sub() MainWindow.txtConsole.Clear())
        Login.MysqlPassword = "wrong"
        Login.CheckConnection()
        Assert.False(Login.Connected)
        Assert.DoesNotContain("MySQL", ConsoleText())
    End Sub
End Class
