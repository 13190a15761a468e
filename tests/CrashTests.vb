''' <summary>
''' Checks that HandleCrash writes a Crash_*.log dump holding the fault's description, the loaded
''' conf and the console's text, and reports the dump on the console.
''' </summary>
Public Class CrashTests
    <Fact>
    Public Sub HandleCrashWritesTheDumpWithConfAndConsole()
        StartWindow()
        ' Old dumps are deleted so that Single finds only the one this test writes.
        For Each OldDump As String In IO.Directory.GetFiles(ProgramDir, "Crash_*.log")
            IO.File.Delete(OldDump)
        Next
        WriteConf("CheckInterval 2500")
        LoadSettings()
        OutLog(NewCData("строка перед сбоем", cfontNormal))

        Try
            Throw New InvalidOperationException("проверочный сбой")
        Catch Ex As Exception
            HandleCrash(Err, Ex, "тест")
        End Try

        Assert.True(ConsoleShows("Креш-дамп успешно записан"))
        Dim Dump As String = IO.File.ReadAllText(IO.Directory.GetFiles(ProgramDir, "Crash_*.log").Single)
        Assert.Contains("Описание сбоя: проверочный сбой", Dump)
        Assert.Contains("CheckInterval 2500", Dump)
        Assert.Contains("строка перед сбоем", Dump)
    End Sub
End Class
