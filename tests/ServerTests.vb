Imports System.Reflection

''' <summary>
''' Tests CApplication in four ways: starting a stub server with its conf until its attempts run
''' out, reading its log for the start confirmation and error phrases, naming timestamped log files,
''' and reporting a crash while a database is down. Private members are reached by reflection. VB's
''' file functions are called for the program's assembly, whose open-file table the log checks read.
''' </summary>
Public Class ServerTests
    Public Sub New()
        StartWindow()
    End Sub

    <Fact>
    Public Sub AServerStartsWithItsConfAndIsRefusedAfterItsAttempts()
        ' In a folder whose name holds a space, the conf's path still reaches the server whole.
        Dim Folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(ProgramDir, "Realm server")).FullName
        For Each Name As String In {"server.sh", "realmd.conf"}
            IO.File.Copy(IO.Path.Combine(ProgramDir, "../../../../stubs", Name), IO.Path.Combine(Folder, Name), True)
        Next
        ' The test expects the stub never to log the confirmation, so the one attempt fails and
        ' any further start is refused.
        WriteConf("App ""Realm"" ""Realm server/server.sh"" ""realmd.conf""", "AppStartConfirm ""ready""", "AppStartAttempts 1")
        LoadSettings()
        Apps(0).ThreadStart()
        Assert.True(ConsoleShows("[Realm] Запуск (попытка 1 из 1)"))
        Assert.True(ConsoleShows("[Realm] Запуск не удался (попытка 1 из 1)", 15))
        Assert.True(ConsoleShows("[Realm] Запуск запрещен"))
        ' The stub writes its arguments to the log, so finding the whole ConfPath after -c shows
        ' the space did not split it.
        Assert.Contains("Server started: -c " & Apps(0).ConfPath, IO.File.ReadAllText(Apps(0).LogFile))
    End Sub

    Private Shared Function CallPrivate(ByVal App As CApplication, ByVal Name As String, ByVal ParamArray Args() As Object) As Object
        Return GetType(CApplication).GetMethod(Name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(App, Args)
    End Function

    Private Shared Sub VbFile(ByVal Name As String, ByVal ParamArray Args() As Object)
        ' The assembly goes first because these VB members take the caller's assembly; the types
        ' of all arguments then select the overload.
        Args = New Object() {GetType(CApplication).Assembly}.Concat(Args).ToArray
        GetType(FileSystem).GetMethod(Name, BindingFlags.NonPublic Or BindingFlags.Static, Nothing, Type.GetTypeArray(Args), Nothing).Invoke(Nothing, Args)
    End Sub

    <Fact>
    Public Sub CheckLogFindsTheConfirmationAndAnErrorPhrase()
        Dim LogPath As String = IO.Path.Combine(ProgramDir, "test.log")
        ' The log ends mid-word, so the first CheckLog must not take the partial "rea" as the
        ' confirmation; appending "dy" completes "ready".
        IO.File.WriteAllText(LogPath, "Loading..." & vbCrLf & "World rea")
        Dim App As New CApplication With {.Name = "World", .StartConfirm = "ready", .LogNum = FreeFile()}
        LogStrings = {"FATAL"}
        ' VB keeps open files per assembly: the log is opened in the program's table, as Start does.
        VbFile("vbIOOpenFile", App.LogNum, LogPath, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared, -1)
        Try
            CallPrivate(App, "CheckLog")
            Assert.False(App.AppStarted)
            IO.File.AppendAllText(LogPath, "dy" & vbCrLf)
            CallPrivate(App, "CheckLog")
            Assert.True(App.AppStarted)
            Assert.False(App.LogError)
            IO.File.AppendAllText(LogPath, "FATAL: out of memory" & vbCrLf)
            CallPrivate(App, "CheckLog")
            Assert.True(App.LogError)
            Assert.True(ConsoleShows("[World] Ошибка в лог-файле: FATAL"))
        Finally
            ' This frees the log's file number in the program's table for the other tests.
            VbFile("CloseAllFiles")
        End Try
    End Sub

    <Fact>
    Public Sub TheTimeStampGoesBeforeTheLastDot()
        Dim App As New CApplication With {.LogFile = "logs.d/Server.log"}
        ' The stamp goes in before the last dot, so the dot in logs.d is left alone; with no dot,
        ' the stamp is appended.
        Assert.Equal("logs.d/Server_2026-03-05_14-07-09.log", CallPrivate(App, "GenerateLogFileName", New Date(2026, 3, 5, 14, 7, 9)))
        App.LogFile = "Server"
        Assert.Equal("Server_2026-03-05_14-07-09", CallPrivate(App, "GenerateLogFileName", New Date(2026, 3, 5, 14, 7, 9)))
    End Sub

    <Fact>
    Public Sub ACrashIsReportedAndNothingStartsWhileADatabaseIsDown()
        WriteConf(StubApp("World", "mangosd.conf"), "AppUseMysql 5", "EnableBalloons 3000")
        LoadSettings()
        Dim App As CApplication = Apps(0)
        ' A missing characters database keeps SqlOk false while the login database still connects.
        App.CharactersDb.MysqlDbName = "nosuchdb"
        ' To Check, a process that has already exited while Active is set looks like a crashed
        ' server.
        App.Proc = Process.Start("true")
        App.Proc.WaitForExit()
        App.Active = True

        CallPrivate(App, "Check")
        Assert.True(ConsoleShows("[World] СБОЙ СЕРВЕРА"))
        Assert.NotEqual(0, FindWindow(Nothing, "Сбой сервера: World"))
        Assert.False(GetType(CApplication).GetField("SqlOk", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(App))
        Assert.True(App.LoginDb.Connected)
        ' No start is tried while a database is down.
        Assert.DoesNotContain("Запуск", ConsoleText())
        CallPrivate(App, "CloseSqlConnections")
    End Sub
End Class
