''' <summary>
''' Drives the command thread through PutCommandToQueue and reads its answers from the console: the
''' help text, chat, the format, unknown-command, server-name and privilege errors, a burst of
''' queued lines, and disabling a server. The constructor starts the shared window and the command
''' system before each test.
''' </summary>
Public Class CommandTests
    Public Sub New()
        StartWindow()
        CommandSystemStart()
    End Sub

    <Fact>
    Public Sub HelpListsTheCommands()
        PutCommandToQueue("Help")
        Assert.True(ConsoleShows("FullRestart - Перезапуск рестартера с перезагрузкой конфигурации (Уровень: 2)"))
    End Sub

    <Fact>
    Public Sub ChatAndFaultyLinesAreReported()
        PutCommandToQueue("!привет", "Админ")
        Assert.True(ConsoleShows("Админ: привет"))
        Assert.DoesNotContain("Админ>", ConsoleText())

        ' The stray quote makes ProcessCommand raise an error, so only the format error is shown
        ' and the thread goes on.
        PutCommandToQueue("Restart ab""c")
        Assert.True(ConsoleShows("Ошибка в формате команды"))
        PutCommandToQueue("Reboot")
        Assert.True(ConsoleShows("Неизвестная команда: reboot"))
        PutCommandToQueue("Restart ""nosuch""")
        Assert.True(ConsoleShows("Сервер не найден: nosuch"))
        ' The third argument is the sender's level, and 0 is below the level that RestartAll
        ' needs.
        PutCommandToQueue("RestartAll", "Гость", 0)
        Assert.True(ConsoleShows("Недостаточно прав: нужен уровень 1, у вас 0"))
    End Sub

    <Fact>
    Public Sub LinesQueuedWhileTheWorkerTakesThemAreAllRun()
        ' Empty lines are queued for a second while the worker is taking them; the last line must
        ' still run, with no crash.
        Dim Deadline As Date = Now.AddSeconds(1)
        Do While Now < Deadline
            PutCommandToQueue("")
        Loop
        PutCommandToQueue("!последняя строка")
        Assert.True(ConsoleShows("последняя строка"))
        Assert.DoesNotContain("СБОЙ", ConsoleText())
    End Sub

    <Fact>
    Public Sub DisableEndsTheWorkerOfAKnownServer()
        ' A database that refuses the login keeps the worker from starting the server.
        WriteConf(StubApp("World", "mangosd.conf"), "AppUseMysql 5")
        LoadSettings()
        Apps(0).LoginDb.MysqlPassword = "wrong"
        Apps(0).ThreadStart()
        PutCommandToQueue("Disable ""world""")
        Assert.True(ConsoleShows("[World] Запуск запрещен"))
    End Sub
End Class
