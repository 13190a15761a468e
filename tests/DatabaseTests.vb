''' <summary>
''' Tests CMysqlSession against a MySQL server. AppUseMysql sets the ping time, a good login
''' connects and is logged, and a wrong password fails without console output. A listener that never
''' answers is given up within the ping time.
''' </summary>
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

        ' The console is cleared so that the check below sees only what the failed connect writes.
        OnWindow(Sub() MainWindow.txtConsole.Clear())
        Login.MysqlPassword = "wrong"
        Login.CheckConnection()
        Assert.False(Login.Connected)
        Assert.DoesNotContain("MySQL", ConsoleText())
        ' The handle of a failed connect is closed, so the next attempt is given the same one.
        Dim Handle As Reflection.FieldInfo = GetType(CMysqlSession).GetField("MysqlHandle", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Dim FirstHandle As Integer = Handle.GetValue(Login)
        Login.CheckConnection()
        Assert.Equal(FirstHandle, CInt(Handle.GetValue(Login)))
    End Sub

    <Fact>
    Public Sub AServerThatNeverAnswersIsGivenUpAfterThePingTime()
        StartWindow()
        ' Port 0 lets the system choose a free port; the listener takes connections but never
        ' sends anything.
        Dim Silent As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Silent.Start()
        Dim Login As New CMysqlSession With {.LogAppName = "Realm", .MysqlHost = "127.0.0.1", .MysqlPort = CType(Silent.LocalEndpoint, Net.IPEndPoint).Port, .MysqlUserName = "mango", .MysqlPassword = "mango", .MysqlDbName = "realmd", .MysqlPingTime = 1}
        Dim Check As New Threading.Thread(AddressOf Login.CheckConnection) With {.IsBackground = True}
        Check.Start()
        ' The ten-second Join bounds the wait, so a hang fails the test instead of blocking it.
        Assert.True(Check.Join(10000))
        Assert.False(Login.Connected)
        Silent.Stop()
    End Sub
End Class
