''' <summary>
''' Checks that LoadSettings fills the globals and the app from the conf, and that an unknown key
''' makes it fail, naming the line's number and text.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub LoadSettingsReadsTheConfAndReportsALineInError()
        StartWindow()
        WriteConf("CheckInterval 3000", "LogError ""FATAL""", StubApp("Realm", "realmd.conf"), "AppStartConfirm ""ready""", "AppRestartInterval 60")
        Assert.True(LoadSettings())
        Assert.Equal(3000, CheckInterval)
        Assert.Equal({"FATAL"}, LogStrings)
        Assert.Equal("Realm", Apps(0).Name)
        Assert.EndsWith("Realmd.log", Apps(0).LogFile)
        Assert.Equal(60, Apps(0).RestartInterval)
        Assert.Contains("Файл конфигурации загружен", ConsoleText())

        ' InitGlobals clears what the first conf set before the faulty conf is read.
        InitGlobals()
        WriteConf("CheckInterval 3000", "Nonsense 1")
        Assert.False(LoadSettings())
        Assert.Contains("Ошибка в файле конфигурации, строка 2" & vbLf & "Nonsense 1", ConsoleText())
    End Sub
End Class
