' Runs console commands on one background thread. Callers enqueue the command text with a sender
' name and an access level. The worker drains the queue in arrival order and hands each entry to
' MangoRestartCommand. CommandSystemStart must run before queued commands are processed, and
' CommandSystemStop aborts the worker so that a later start creates a fresh one. The module also
' prints the command list with the privilege levels held in the p* fields.
Partial Module CommandSystem
    Private CommandRunning As Boolean

    ''' <summary>
    ''' Holds one queued request: the raw command text, who sent it and the access level it was sent
    ''' with.
    ''' </summary>
    Private Structure CommandQuery
        Dim Cmd, Sender As String
        Dim AccessLevel As Byte
    End Structure

    ''' <summary>
    ''' Shared by PutCommandToQueue and the worker; items are taken from index 1, the oldest, so
    ''' commands run first in, first out.
    ''' </summary>
    Private CommandQueue As New Collection

    Private Const LocalName As String = "Локальная консоль"
    ''' <summary>
    ''' Default level for locally typed commands; it equals pQuit, the highest level listed.
    ''' </summary>
    Private Const LocalLevel As Byte = 255

    ''' <summary>
    ''' These levels are shown beside each command in ShowCommandList.
    ''' </summary>
    Private pRestartAll As Byte = 1
    Private pDisableAll As Byte = 1
    Private pEnableAll As Byte = 1
    Private pRestart As Byte = 1
    Private pDisable As Byte = 1
    Private pEnable As Byte = 1
    Private pFullRestart As Byte = 2
    Private pQuit As Byte = 255

    ''' <summary>
    ''' Milliseconds the worker sleeps between checks of an empty queue.
    ''' </summary>
    Private Const CommandCheckInterval As Integer = 50

    Private CommandSystemThread As Threading.Thread

    Private Sub CommandSystemThreadProc()
        ' Any error leaves the loop and ends the thread after HandleCrash, but the thread field
        ' stays set, so CommandSystemStart starts nothing new until CommandSystemStop clears it.
        On Error GoTo Err
        Dim CQ As CommandQuery
        While 1
            While CommandQueue.Count = 0
                Threading.Thread.Sleep(CommandCheckInterval)
            End While

            ' The Collection holds the structure as an Object, and it is converted back here. It
            ' is not thread-safe, so the window's thread adds under the same lock.
            SyncLock CommandQueue
                CQ = CommandQueue.Item(1)
                CommandQueue.Remove(1)
            End SyncLock

            ' Runs outside the lock, so new commands can be queued while this one executes.
            MangoRestartCommand(CQ)
        End While
Err:
        HandleCrash(Err, Err.GetException, "Сбой в CommandSystem")
    End Sub

    Public Sub CommandSystemStart()
        ' Keeps a single worker; a call while a thread is stored does nothing.
        If Not IsNothing(CommandSystemThread) Then Exit Sub

        CommandSystemThread = New Threading.Thread(AddressOf CommandSystemThreadProc)
        CommandSystemThread.Start()
    End Sub

    Public Sub CommandSystemStop()
        If Not IsNothing(CommandSystemThread) Then CommandSystemThread.Abort()
        ' Clearing the field lets CommandSystemStart create a new thread.
        CommandSystemThread = Nothing
    End Sub

    ''' <summary>
    ''' Callers that omit Sender and AccessLevel are treated as the local console with level 255.
    ''' </summary>
    Public Sub PutCommandToQueue(ByVal Command As String, Optional ByVal Sender As String = LocalName, Optional ByVal AccessLevel As Byte = LocalLevel)
        Dim CQ As CommandQuery
        CQ.Cmd = Command
        CQ.Sender = Sender
        CQ.AccessLevel = AccessLevel
        SyncLock CommandQueue
            CommandQueue.Add(CQ)
        End SyncLock
    End Sub

    Public Sub ShowCommandList()
        ' Blank lines before and after set the list apart in the log.
        OutLog()
        OutLog(NewCData("Консольные команды:", cfontMarked))
        OutLog(NewCData("! - комментарий, который позволяет администраторам общатся в консоли", cfontChat))
        ShowCommand("Help", 0, "Показать этот список команд")
        ShowCommand("RestartAll", pRestartAll, "Перезапустить все сервера")
        ShowCommand("DisableAll", pDisableAll, "Завершить все сервера")
        ShowCommand("EnableAll", pEnableAll, "Запустить все сервера")
        ShowCommand("Enable ""name""", pEnable, "Запустить сервер")
        ShowCommand("Disable ""name""", pDisable, "Завершить сервер")
        ShowCommand("Restart ""name""", pRestart, "Перезапустить сервер")
        ShowCommand("FullRestart", pFullRestart, "Перезапуск рестартера с перезагрузкой конфигурации")
        ShowCommand("Quit", pQuit, "Завершить все сервера и MangoRestart")
        OutLog()
    End Sub

    ''' <summary>
    ''' Writes one log line: the name in the warning font, then the description and its level in the
    ''' normal font.
    ''' </summary>
    Private Sub ShowCommand(ByVal CmdName As String, ByVal Privilege As Byte, Optional ByVal Description As String = "")
        OutLog(NewCData(CmdName, cfontWarning), _
               NewCData(" - " & Description & " (Уровень: " & Privilege & ")", cfontNormal))
    End Sub

End Module
