Partial Module CommandSystem
    ''' <summary>
    ''' Runs one line from the queue: a "!" line is chat, anything else a command with its
    ''' parameters.
    ''' </summary>
    Private Sub MangoRestartCommand(ByVal CQ As CommandQuery)
        Dim Command As CommandProcessor.Command
        Dim App As CApplication

        If Trim(CQ.Cmd) = "" Then Exit Sub
        If Left(CQ.Cmd, 1) = "!" Then
            OutLog(NewCData(CQ.Sender & ": " & Mid(CQ.Cmd, 2), cfontChat), TimeStamp())
            PlaySound(ChatSound)
            Exit Sub
        End If

        OutLog(NewCData(CQ.Sender & "> " & CQ.Cmd, cfontEcho))
        ' A format error is reported and the thread goes on with the next line.
        On Error Resume Next
        Command = CommandProcessor.ProcessCommand(CQ.Cmd, False, True, False)
        If Err.Number Then
            OutLog(NewCData(Err.Description, cfontError))
            Exit Sub
        End If
        On Error GoTo 0

        ' SafeKill pumps the window's messages while it waits: the commands that stop servers run it
        ' on the window's thread, as Mono's window hangs when another thread pumps them.
        Select Case Command.CommandName
            Case "help"
                If Allowed(CQ, 0) Then ShowCommandList()
            Case "restartall"
                If Allowed(CQ, pRestartAll) Then MainWindow.Invoke(New MethodInvoker(AddressOf AppManager.RestartServers))
            Case "disableall"
                If Allowed(CQ, pDisableAll) Then MainWindow.Invoke(New MethodInvoker(AddressOf AppManager.ShutdownServers))
            Case "enableall"
                If Allowed(CQ, pEnableAll) Then AppManager.StartServers()
            Case "enable"
                App = AllowedServer(CQ, pEnable, Command)
                If Not IsNothing(App) Then App.ThreadStart()
            Case "disable"
                App = AllowedServer(CQ, pDisable, Command)
                If Not IsNothing(App) Then MainWindow.Invoke(New Action(Of CApplication.KillMode)(AddressOf App.SafeKill), CApplication.KillMode.kmForever)
            Case "restart"
                App = AllowedServer(CQ, pRestart, Command)
                If Not IsNothing(App) Then MainWindow.Invoke(New MethodInvoker(AddressOf App.SafeRestart))
            Case "fullrestart"
                If Not Allowed(CQ, pFullRestart) Then Exit Sub
                MainWindow.Invoke(New MethodInvoker(Sub() ShutdownAll(False, False, True)))
                InitGlobals()
                If LoadSettings() Then InitThreads()
            Case "quit"
                ' ShutdownAll first aborts this thread, so it runs on the window's thread.
                If Allowed(CQ, pQuit) Then MainWindow.BeginInvoke(New MethodInvoker(Sub() ShutdownAll(False)))
            Case Else
                OutLog(NewCData("Неизвестная команда: " & Command.CommandName & ". Список команд: Help", cfontError))
        End Select
    End Sub

    Private Function Allowed(ByVal CQ As CommandQuery, ByVal Privilege As Byte) As Boolean
        If CQ.AccessLevel >= Privilege Then Return True
        OutLog(NewCData("Недостаточно прав: нужен уровень " & Privilege & ", у вас " & CQ.AccessLevel, cfontError))
        Return False
    End Function

    ''' <summary>
    ''' The server that the command names, where the level allows the command; else Nothing.
    ''' </summary>
    Private Function AllowedServer(ByVal CQ As CommandQuery, ByVal Privilege As Byte, ByVal Command As CommandProcessor.Command) As CApplication
        If Not Allowed(CQ, Privilege) Then Return Nothing
        If IsNothing(Command.Params) Then
            OutLog(NewCData("Не указано имя сервера", cfontError))
            Return Nothing
        End If
        AllowedServer = CommandProcessor.FindServerByName(Command.Params(0))
        If IsNothing(AllowedServer) Then OutLog(NewCData("Сервер не найден: " & Command.Params(0), cfontError))
    End Function
End Module
