''' <summary>
''' Reads the settings file next to the executable line by line and stores each recognised setting
''' in shared state held by CommonCheckSystem, UserInterface and Main. Each line goes through
''' CommandProcessor.ProcessCommand and is dispatched on its command name. Application entries come
''' in blocks: an "app" line adds a new CApplication, and later app-specific lines change only the
''' most recently added one, so their order in the file matters. ConfigureMysqlSession builds
''' database sessions from connection strings that MangosConfProcessor reads for that application.
''' </summary>
Module Configuration

#Region "Constants"
    Public Const MaxLogStrLength As Short = 256
#End Region

#Region "Configuration variables"
    ''' <summary>
    ''' Resolved against the executable's directory, not the current working directory.
    ''' </summary>
    Private Const ConfigurationFile As String = "MangoRestart.conf"
    ''' <summary>
    ''' Holds the raw text of every line read, each followed by CRLF. It is cleared at the start of
    ''' each load, so after a failure it holds only the lines up to and including the bad one.
    ''' </summary>
    Public ConfigDump As String
#End Region

    ''' <summary>
    ''' Returns True once the whole file has been applied and False after logging an open or syntax
    ''' error. Settings from lines read before the error stay applied.
    ''' </summary>
    Public Function LoadSettings() As Boolean
        On Error GoTo FileOpenError
        Dim Command As CommandProcessor.Command
        Dim FileLine As String
        Dim FileNumber As Integer = FreeFile()
        Dim PathToFile As String = My.Computer.FileSystem.CombinePath(My.Application.Info.DirectoryPath, ConfigurationFile)
        FileOpen(FileNumber, PathToFile, OpenMode.Input, OpenAccess.Read, OpenShare.LockWrite)        'Открываем настроечный файл
        On Error GoTo FileSyntaxError

        Dim Line As Integer = 0 'Текущая строка файла

        ConfigDump = ""
        Do While EOF(FileNumber) = False
            FileLine = LineInput(FileNumber)
            ' A one-based counter of the line just read, shown by FileSyntaxError.
            Line += 1
            ConfigDump += FileLine + vbCrLf

            Command = CommandProcessor.ProcessCommand(FileLine, True, True, False)

            Select Case Command.CommandName

                Case "checkinterval"
                    CommonCheckSystem.CheckInterval = Command.Params(0)

                Case "pinginterval"
                    CommonCheckSystem.PingInterval = Command.Params(0)

                Case "timebetweenpings"
                    CommonCheckSystem.TimeBetweenPings = Command.Params(0)

                Case "appclosetime"
                    CommonCheckSystem.AppCloseTime = Command.Params(0)

                Case "enableballoons"
                    ' Any balloon timeout given turns balloons on. No command here turns them off.
                    UserInterface.EnableBalloons = True
                    UserInterface.BalloonsTimeOut = Command.Params(0)

                Case "servercrashedsound"
                    ' A blank value skips the line and leaves the previous sound setting as it
                    ' was. A non-blank name is resolved against the executable's directory and
                    ' must exist, or loading stops with an error. The same pattern repeats for the
                    ' other sound commands below.
                    If Trim(Command.Params(0)) = "" Then Continue Do
                    Dim ServerCrashedSound As String = My.Computer.FileSystem.CombinePath(My.Application.Info.DirectoryPath, Trim(Command.Params(0)))
                    If My.Computer.FileSystem.FileExists(ServerCrashedSound) = False Then Err.Raise(-1, , "Файл не существует")
                    UserInterface.ServerCrashedSound = ServerCrashedSound

                Case "serverstartedsound"
                    If Trim(Command.Params(0)) = "" Then Continue Do
                    Dim ServerStartedSound As String = My.Computer.FileSystem.CombinePath(My.Application.Info.DirectoryPath, Trim(Command.Params(0)))
                    If My.Computer.FileSystem.FileExists(ServerStartedSound) = False Then Err.Raise(-1, , "Файл не существует")
                    UserInterface.ServerStartedSound = ServerStartedSound

                Case "serverstartfailedsound"
                    If Trim(Command.Params(0)) = "" Then Continue Do
                    Dim ServerStartFailedSound As String = My.Computer.FileSystem.CombinePath(My.Application.Info.DirectoryPath, Trim(Command.Params(0)))
                    If My.Computer.FileSystem.FileExists(ServerStartFailedSound) = False Then Err.Raise(-1, , "Файл не существует")
                    UserInterface.ServerStartFailedSound = ServerStartFailedSound

                Case "mangorestartcrashedsound"
                    If Trim(Command.Params(0)) = "" Then Continue Do
                    Dim MangoRestartCrashedSound As String = My.Computer.FileSystem.CombinePath(My.Application.Info.DirectoryPath, Trim(Command.Params(0)))
                    If My.Computer.FileSystem.FileExists(MangoRestartCrashedSound) = False Then Err.Raise(-1, , "Файл не существует")
                    UserInterface.MangoRestartCrashedSound = MangoRestartCrashedSound

                Case "chatsound"
                    If Trim(Command.Params(0)) = "" Then Continue Do
                    Dim ChatSound As String = My.Computer.FileSystem.CombinePath(My.Application.Info.DirectoryPath, Trim(Command.Params(0)))
                    If My.Computer.FileSystem.FileExists(ChatSound) = False Then Err.Raise(-1, , "Файл не существует")
                    UserInterface.ChatSound = ChatSound

                Case "errorwindow"
                    ' Unlike the sound commands, a blank value here is an error, raised with no
                    ' description text.
                    If Trim(Command.Params(0)) = "" Then Err.Raise(-1)
                    ' Grows the array by one and fills the new last slot. For example, with Length
                    ' 2, ReDim Preserve (2) gives three elements and index 2 is set. The array
                    ' must already exist, because Length on Nothing throws and lands in the syntax
                    ' handler.
                    ReDim Preserve Main.ErrWindows(Main.ErrWindows.Length)
                    Main.ErrWindows(Main.ErrWindows.Length - 1) = Command.Params(0)

                Case "logerror"
                    If Trim(Command.Params(0)) = "" Then Err.Raise(-1, , "Некорректное значение параметра")
                    ' The pattern may be at most MaxLogStrLength (256) characters long.
                    If Command.Params(0).Length > MaxLogStrLength Then Err.Raise(-1, , "Значение параметра слишком длинное")
                    ReDim Preserve Main.LogStrings(Main.LogStrings.Length)
                    Main.LogStrings(Main.LogStrings.Length - 1) = Command.Params(0)

                Case "appusemysql"
                    ' This applies to the last "app" entry. Before any "app" line, index Length -
                    ' 1 is -1 and the access fails. The three connection strings come from
                    ' ProcessMangosConf at the "app" line, and Params(0) becomes the ping time for
                    ' each session.
                    With Main.Apps(Main.Apps.Length - 1)
                        ConfigureMysqlSession(.LoginConnectionString, .LoginDb, .Name, Command.Params(0))
                        ConfigureMysqlSession(.WorldConnectionString, .WorldDb, .Name, Command.Params(0))
                        ConfigureMysqlSession(.CharactersConnectionString, .CharactersDb, .Name, Command.Params(0))
                    End With

                Case "app"
                    ReDim Preserve Main.Apps(Main.Apps.Length)
                    Main.Apps(Main.Apps.Length - 1) = New CApplication
                    With Main.Apps(Main.Apps.Length - 1)
                        .Name = Command.Params(0)

                        ' The executable path is relative to this program's directory.
                        Dim FilePath As String = My.Computer.FileSystem.CombinePath(My.Application.Info.DirectoryPath, Trim(Command.Params(1)))
                        If My.Computer.FileSystem.FileExists(FilePath) = False Then Err.Raise(-1, , "Файл не существует")
                        .FilePath = FilePath

                        .WorkingDir = My.Computer.FileSystem.GetParentPath(FilePath)

                        ' The config file path is relative to the application's own directory, not
                        ' to this program's.
                        Dim FileName As String = My.Computer.FileSystem.CombinePath(.WorkingDir, Trim(Command.Params(2)))
                        If My.Computer.FileSystem.FileExists(FileName) = False Then Err.Raise(-1, , "Файл не существует")
                        .ConfPath = FileName
                    End With
                    ' Runs after all three paths are set and checked, so the file it gets is known
                    ' to exist.
                    MangosConfProcessor.ProcessMangosConf(Main.Apps(Main.Apps.Length - 1))

                Case "appstartconfirm"
                    If Trim(Command.Params(0)) = "" Then Err.Raise(-1, , "Некорректное значение параметра")
                    If Command.Params(0).Length > MaxLogStrLength Then Err.Raise(-1, , "Значение параметра слишком длинное")
                    Main.Apps(Main.Apps.Length - 1).StartConfirm = Command.Params(0)

                Case "appstarttimeout"
                    ' Needs AppStartConfirm earlier in the same app block. Otherwise the line is
                    ' rejected as out of order.
                    If Main.Apps(Main.Apps.Length - 1).StartConfirm = "" Then Err.Raise(-1, , "Сначала необходимо указать AppStartConfirm")
                    Main.Apps(Main.Apps.Length - 1).StartTime = Command.Params(0)

                Case "appstartattempts"
                    If Main.Apps(Main.Apps.Length - 1).StartConfirm = "" Then Err.Raise(-1, , "Сначала необходимо указать AppStartConfirm")
                    Main.Apps(Main.Apps.Length - 1).StartAttempts = Command.Params(0)

                Case "apptime"
                    Main.Apps(Main.Apps.Length - 1).BeginHour = Command.Params(0)
                    Main.Apps(Main.Apps.Length - 1).EndHour = Command.Params(1)

                Case "apprestartinterval"
                    Main.Apps(Main.Apps.Length - 1).RestartInterval = Command.Params(0)

                ' Lines whose parsed command name is empty are skipped without error.
                Case ""

                Case Else
                    Err.Raise(-1, , "Неизвестная команда: " + Command.CommandName)
            End Select
        Loop
        FileClose(FileNumber)

        ' Runs only after the whole file is read, so every application gets its warning, whatever
        ' order its lines were in.
        For Each obj As CApplication In Main.Apps
            If obj.StartConfirm = "" Then UserInterface.OutLog(UserInterface.Target(obj.Name), UserInterface.NewCData("Настоятельно рекомендуется указать AppStartConfirm!", UserInterface.cfontWarning))
        Next
        UserInterface.OutLog(UserInterface.NewCData("Файл конфигурации загружен", UserInterface.cfontNormal), UserInterface.TimeStamp)
        UserInterface.OutLog()
        Return True

' Reports the file name rather than the full path, then the runtime error text.
FileOpenError:
        FileClose(FileNumber)
        UserInterface.OutLog(UserInterface.NewCData("Не удалось открыть файл конфигурации:", UserInterface.cfontError))
        UserInterface.OutLog(UserInterface.NewCData(ConfigurationFile, UserInterface.cfontNormal))
        UserInterface.OutLog()
        UserInterface.OutLog(UserInterface.NewCData(Err.Description, UserInterface.cfontWarning))
        UserInterface.OutLog()
        Return False

FileSyntaxError:
        FileClose(FileNumber)
        ' Line and FileLine still hold the values for the line that failed, so the report points
        ' at it exactly.
        UserInterface.OutLog(UserInterface.NewCData("Ошибка в файле конфигурации, строка " & Line, UserInterface.cfontError))
        UserInterface.OutLog(UserInterface.NewCData(FileLine, UserInterface.cfontNormal))
        UserInterface.OutLog()
        UserInterface.OutLog(UserInterface.NewCData(Err.Description, UserInterface.cfontWarning))
        UserInterface.OutLog()
        Return False
    End Function

    ''' <summary>
    ''' An empty connection string leaves the caller's session as it was, so an app without a given
    ''' database keeps no session for it. Otherwise a new session replaces whatever the ByRef
    ''' argument held.
    ''' </summary>
    Private Sub ConfigureMysqlSession(ByVal ConnectStr As String, ByRef objMysqlSession As CMysqlSession, ByVal LogAppName As String, ByVal PingTime As Integer)
        If ConnectStr = "" Then
            Exit Sub
        End If
        With MangosConfProcessor.ProcessConnectionString(ConnectStr)
            objMysqlSession = New CMysqlSession

            objMysqlSession.LogAppName = LogAppName
            ' The parsed connection string fields are used by position: 0 host, 1 port, 2 user
            ' name, 3 password, 4 database name.
            objMysqlSession.MysqlHost = .Data(0)
            objMysqlSession.MysqlPort = .Data(1)
            objMysqlSession.MysqlUserName = .Data(2)
            objMysqlSession.MysqlPassword = .Data(3)
            objMysqlSession.MysqlDbName = .Data(4)
            objMysqlSession.MysqlPingTime = PingTime
        End With
    End Sub
End Module
