' Supervises one external server process per CApplication instance. Start launches the executable
' with its config path, waits for its main window, renames it and opens its log file. A worker
' thread from ThreadStart then loops through Check, SqlCheck and any kill request posted by
' SafeKill, so every Kill runs on that thread. CheckLog feeds Analyse with the start confirmation
' and error strings found in the log. A separate module thread closes any window whose title is
' listed in ErrWindows.
Imports System.Diagnostics.Process

Public Class CApplication

    Public Enum PingTypes As Short
        ptRealmd = 0
        ptMangosd = 1
    End Enum

    Public Enum KillMode As Short
        kmNone = 0
        kmOnce
        kmForever
    End Enum

    ''' <summary>
    ''' Milliseconds. Start uses one deadline from this value for both the window to appear and the
    ''' log file to be found.
    ''' </summary>
    Private Const AppWindowInitTime As Short = 10000

    Public Name As String

    Public FilePath As String
    Public WorkingDir As String
    Public ConfPath As String

    Public LogFile As String
    Public LogNum As Integer
    Public LogTimeStamp As Boolean

    ''' <summary>
    ''' Seconds allowed for StartConfirm to appear in the log; zero disables the start timeout in
    ''' Check.
    ''' </summary>
    Public StartTime As UInt16
    ''' <summary>
    ''' Zero means unlimited attempts, and StrAttempts then returns an empty suffix.
    ''' </summary>
    Public StartAttempts As Byte
    ''' <summary>
    ''' When empty, or when log control is off, Start calls SetStarted as soon as the window exists.
    ''' </summary>
    Public StartConfirm As String

    Public LoginConnectionString As String
    Public WorldConnectionString As String
    Public CharactersConnectionString As String

    ''' <summary>
    ''' Late-bound objects whose CheckConnection, Connected and CloseConnection are called; WorldDb
    ''' and CharactersDb are only checked by SqlCheck when LoginDb is set.
    ''' </summary>
    Public LoginDb As Object = Nothing
    Public WorldDb As Object = Nothing
    Public CharactersDb As Object = Nothing

    ''' <summary>
    ''' Minutes between scheduled restarts; zero disables them.
    ''' </summary>
    Public RestartInterval As Integer
    ''' <summary>
    ''' Hours of the allowed running window, applied in Check; equal values mean the server may
    ''' always run.
    ''' </summary>
    Public BeginHour As Byte
    Public EndHour As Byte
    
    Public Proc As Diagnostics.Process
    Public StartTickCount As Long
    Public StopTickCount As Long

    Public Active As Boolean
    Public LogError As Boolean
    Public AppStarted As Boolean
    Public StartAttempt As Byte
    Public ExecutingCommand As Boolean

    Public WindowHandle As Integer
    ''' <summary>
    ''' Unconsumed log tail carried between reads, so a match split across two reads is still found;
    ''' CheckLog caps it at 255 characters.
    ''' </summary>
    Public LogData As String

    Public Checking As Boolean

    ''' <summary>
    ''' True while a worker thread exists; cleared by a kmForever kill or a crash.
    ''' </summary>
    Private ThreadState As Boolean

    Private SqlOk As Boolean

    Private CAppThread As System.Threading.Thread
    Public MustCheck As Boolean
    ''' <summary>
    ''' Kill request handed from SafeKill to the worker thread; the worker resets it to kmNone when
    ''' done, which releases SafeKill.
    ''' </summary>
    Private MustKill As KillMode
    Private AsyncCompleted As Boolean = False
    Private AsyncState As IAsyncResult

    ''' <summary>
    ''' Reads only the bytes added to the log since the last call and searches the buffered text.
    ''' </summary>
    Private Sub CheckLog()
        Dim f As Integer
        Dim Str As String
        Dim FRest As Integer


        If LogNum = 0 Then Exit Sub

        f = Seek(LogNum)
        ' Seek returns the next 1-based position, so LOF 100 with position 101 leaves 0 bytes. A
        ' negative result means the file shrank, so reading restarts from byte 1.
        FRest = LOF(LogNum) - f + 1
        If FRest < 0 Then
            Seek(LogNum, 1)
            FRest = LOF(LogNum)
        End If
        If FRest = 0 Then Exit Sub
        Str = Space(FRest)
        ' FileGet fills the string with exactly FRest bytes.
        FileGet(LogNum, Str)

        Str = Str.Replace(Chr(13), "")
        Str = Str.Replace(Chr(10), "")

        LogData = LogData + Str

        ' f becomes the largest end position of any match. The buffer is cut there so the same
        ' text is not reported twice. Example: with "abcERRxyz" and "ERR" found at 4, f is 7 and
        ' "xyz" remains.
        f = 0

        If StartConfirm <> "" Then
            If FindInLog(LogData, StartConfirm, f) Then SetStarted()
        End If

        Dim LogString As String
        Dim j As Integer
        For j = 0 To LogStrings.Length - 1
            LogString = LogStrings(j)
            If FindInLog(LogData, LogString, f) Then
                OutLog(Target(Name), NewCData("Ошибка в лог-файле: " + LogString, cfontError))
                LogError = True
            End If
        Next

        If f <> 0 Then LogData = Mid(LogData, f)

        If Len(LogData) > 255 Then
            LogData = Right(LogData, 255)
        End If
    End Sub

    ''' <summary>
    ''' Case-insensitive search. MaxPos is only ever raised, and the function returns False when the
    ''' text is absent.
    ''' </summary>
    Private Function FindInLog(ByVal LData As String, ByVal Str As String, ByRef MaxPos As Integer) As Boolean
        Dim f As Integer
        f = InStr(LData, Str, CompareMethod.Text)
        If f > 0 Then
            f = f + Str.Length
            If MaxPos < f Then MaxPos = f
            Return True
        End If
    End Function

    ''' <summary>
    ''' Stops the process, gently first, and resets the run state. kmForever also ends the calling
    ''' thread, so it must only run on the worker thread.
    ''' </summary>
    Private Sub Kill(ByVal sKillMode As KillMode)
        If Started() Then

            OutLog(Target(Name), NewCData("Завершение", cfontWarning), TimeStamp())
            ' Closes every file opened with FileOpen, including the log.
            FileClose()

            If Not WindowHandle = 0 Then
                ' WM_CLOSE asks the server to shut down on its own and gives it
                ' AppCloseTime ms before the process is killed.
                PostMessage(WindowHandle, WM_CLOSE, 0, 0)
                Dim tTickCount As Long = TickCount64() + AppCloseTime
RespWait:
                If TickCount64() > tTickCount Then
                    OutLog(Target(Name), NewCData("Не отвечает, завершение процесса", cfontError), TimeStamp())
                Else
                    System.Threading.Thread.Sleep(ThreadWaitInterval)
                    ' The process exited by itself within AppCloseTime, so Proc.Kill is skipped.
                    If Started() Then GoTo RespWait
                    GoTo Ended
                End If
            End If

            ' Is there any better way?
            On Error Resume Next
            Proc.Kill()
            On Error GoTo 0

            ' Waits until the process is really gone before the flags are cleared.
            Do
                System.Threading.Thread.Sleep(ThreadWaitInterval)
            Loop Until Not Started()

        End If
Ended:
        LogError = False
        Active = False
        AppStarted = False
        If Not IsNothing(Proc) Then Proc.Close()
        If sKillMode = KillMode.kmForever Then
            OutLog(Target(Name), NewCData("Запуск запрещен", cfontMarked), TimeStamp())

            StartAttempt = 0

            ThreadState = False

            CloseSqlConnections()

            ' Reset before the abort so a SafeKill waiting on it returns.
            MustKill = KillMode.kmNone
            System.Threading.Thread.CurrentThread.Abort()
        End If
    End Sub

    Private Function Started() As Boolean
        If Not Active OrElse (Proc Is Nothing) OrElse Proc.HasExited Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Inserts "_year-MM-dd_HH-mm-ss" before the last dot of LogFile, with each field padded to two
    ''' digits, or appends it when no dot exists. The scan covers the whole path, so a dot in a
    ''' folder name counts when the file name has none.
    ''' </summary>
    Private Function GenerateLogFileName(ByVal D As Date) As String
        Dim Str As String
        Dim i As Integer
        Str = "_" & D.Year & "-" & Format(D.Month, "0#") & "-" & Format(D.Day, "0#") & "_" & Format(D.Hour, "0#") & "-" & Format(D.Minute, "0#") & "-" & Format(D.Second, "0#")
        For i = Me.LogFile.Length To 1 Step -1
            If Mid(Me.LogFile, i, 1) = "." Then Return Left(Me.LogFile, i - 1) + Str + Mid(Me.LogFile, i)
        Next
        Return Me.LogFile + Str
    End Function

    ''' <summary>
    ''' Launches the process and, on success, waits for its window and log. Any failure goes to
    ''' FailOutput, which kills it and may ban further starts.
    ''' </summary>
    Private Sub Start()
        Dim StartDate As Date
        Dim LogDate As Date
        Dim sLogFile As String

        If StartAttempts Then StartAttempt += 1
        OutLog(Target(Name), NewCData("Запуск" + StrAttempts(), cfontMarked), TimeStamp())

        If LogFile <> "" Then
            On Error Resume Next
            LogData = ""
            If LogNum > 0 Then FileClose(LogNum)
            ' Only reserves a file number; the file is opened once the server has created it.
            LogNum = FreeFile()
            ' Without timestamped logs, the old file is deleted so that only output from this run
            ' is read.
            If Not LogTimeStamp Then
                If My.Computer.FileSystem.FileExists(LogFile) Then
                    My.Computer.FileSystem.DeleteFile(LogFile)
                    If My.Computer.FileSystem.FileExists(LogFile) Then
                        OutLog(Target(Name), NewCData("Не удалось удалить старый лог-файл, контроль лога запрещен", cfontError))
                        LogNum = 0
                    End If
                End If
            End If
            On Error GoTo 0
        Else
            LogNum = 0
        End If


        StartDate = Now()

        Proc = New System.Diagnostics.Process
        Proc.StartInfo.FileName = FilePath
        Proc.StartInfo.WorkingDirectory = WorkingDir
        Proc.StartInfo.UseShellExecute = False
        ' The config path is quoted so that spaces in it survive.
        Proc.StartInfo.Arguments = "-c """ + ConfPath + """"

        If Proc.Start() Then

            Active = True

            Dim StartWaitTickCount As Long
            StartWaitTickCount = TickCount64() + AppWindowInitTime
            WindowHandle = 0
            Do

                If TickCount64() > StartWaitTickCount Then GoTo FailOutput
                If Not Started() Then GoTo FailOutput
                System.Threading.Thread.Sleep(ThreadWaitInterval)

                ' MainWindowHandle is cached by Process, so Refresh is needed to see the window
                ' once it appears.
                Proc.Refresh()
                WindowHandle = Proc.MainWindowHandle
            Loop While WindowHandle = 0

            ' Renames the server window to Name, with an explicit terminating null.
            SetWindowText(WindowHandle, Name & Chr(0))
            If MainWindow.Visible = False Then Hide()

            sLogFile = Me.LogFile

            If LogNum Then
                Do
                    If LogTimeStamp Then
                        ' The server stamps its log with its own start time, which can be later
                        ' than StartDate. Every second from StartDate up to now is tried.
                        LogDate = StartDate
                        Do
                            sLogFile = GenerateLogFileName(LogDate)
                            If My.Computer.FileSystem.FileExists(sLogFile) Then Exit Do
                            LogDate = LogDate.AddSeconds(1)
                        Loop Until LogDate > DateAndTime.Now()
                    End If

                    If My.Computer.FileSystem.FileExists(sLogFile) Then Exit Do

                    If TickCount64() > StartWaitTickCount Then
                        OutLog(Target(Name), NewCData("Сервер не создал лог-файл", cfontError))
                        GoTo FailOutput
                    End If

                    If Not Started() Then GoTo FailOutput

                    System.Threading.Thread.Sleep(ThreadWaitInterval)
                    ' A pending kill request wins. The worker handles it on its next loop pass,
                    ' and StartTickCount is not set.
                    If MustKill <> KillMode.kmNone Then Exit Sub
                Loop
                On Error Resume Next
                Err.Clear()
                ' Shared read access lets the server keep writing while CheckLog reads.
                FileOpen(LogNum, sLogFile, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
                If Err.Number Then
                    FileClose(LogNum)
                    OutLog(Target(Name), NewCData("Нет доступа к лог-файлу, контроль лога запрещен", cfontError))
                    LogNum = 0
                Else
                    OutLog(Target(Name), NewCData("Лог-файл: " + sLogFile, cfontNormal))
                End If
                On Error GoTo 0
            End If
            If (StartConfirm = "") Or (LogNum = 0) Then
                SetStarted()
            End If

            StartTickCount = TickCount64()
            ' Example: RestartInterval 120 gives a stop tick 7,200,000 ms after start.
            StopTickCount = StartTickCount + (RestartInterval * 60000)
            Exit Sub
        End If
' Reached on window or log timeout, early exit, or when Proc.Start returns False. Example: with
' StartAttempts 3, the third failure has StartAttempt 3 and becomes kmForever.
FailOutput:
        OutLog(Target(Name), NewCData("Запуск не удался" + StrAttempts(), cfontError))
        Dim KM As KillMode
        KM = KillMode.kmOnce
        If StartAttempt >= StartAttempts And StartAttempts <> 0 Then
            KM = KillMode.kmForever
        End If
        Kill(KM)
    End Sub

    ''' <summary>
    ''' False when the process is not running, an error string was logged, or the window is not
    ''' responding. LogError stays set until Kill clears it.
    ''' </summary>
    Private Function Analyse() As Boolean

        If Not Started() Then Return False

        CheckLog()
        If LogError Then Return False

        If Not Proc.Responding Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Runs on each worker tick. It enforces the hour window, restarts a failed server (also the
    ''' first start, since nothing is active yet), and applies the start timeout and the scheduled
    ''' restart.
    ''' </summary>
    Private Sub Check()
        Dim CRestartInterval As Boolean
        Dim CurrentHour, BH, EH As Short

        BH = BeginHour
        EH = EndHour

        If BH <> EH Then
            CurrentHour = Hour(TimeOfDay())
            ' Outside the window the server is stopped. Example: BeginHour 8 and EndHour 20 stop
            ' it when the hour is below 8 or at least 20. BeginHour 22 and EndHour 6 stop it from
            ' 6 to 21, so the window crosses midnight.
            If ((CurrentHour >= EH And CurrentHour < BH And EH < BH) Or ((CurrentHour < BH Or CurrentHour >= EH) And EH > BH)) = True Then
                If Active = True Then
                    OutLog(Target(Name), NewCData("Запланированное завершение", cfontMarked), TimeStamp())
                    Kill(KillMode.kmOnce)
                End If
                Exit Sub
            End If
        End If

        If Not Analyse() Then
            If Active Then
                OutLog(Target(Name), NewCData("СБОЙ СЕРВЕРА", cfontError), TimeStamp())
                ShowBalloon("Сбой сервера: " + Name)
                PlaySound(ServerCrashedSound)

            End If

            Kill(KillMode.kmOnce)

            ' A restart only happens while the databases answer; otherwise the next ping retries,
            ' and SqlCheck sets MustCheck when they recover.
            SqlCheck()
            If Not SqlOk Then Exit Sub
            Start()
        End If


        If Started() And (MustKill = KillMode.kmNone) Then

            ' Example: StartTime 60 aborts an unconfirmed start 60,000 ms after StartTickCount.
            If (StartTime > 0) And Not AppStarted And (TickCount64() > StartTickCount + (StartTime * 1000)) Then
                OutLog(Target(Name), NewCData("Запуск прерван по тайм-ауту" + StrAttempts(), cfontError))

                Dim KM As KillMode
                KM = KillMode.kmOnce
                If StartAttempt >= StartAttempts And StartAttempts <> 0 Then
                    KM = KillMode.kmForever
                End If

                Kill(KM)
                If StartAttempt >= StartAttempts Then
                    OutLog(Target(Name), NewCData("Запуск запрещен", cfontError))
                End If
                ShowBalloon("Запуск запрещен: " + Name)
            End If

            ' The restart interval only counts once the start has been confirmed.
            If AppStarted And (RestartInterval <> 0) Then
                CRestartInterval = TickCount64() >= StopTickCount
            Else
                CRestartInterval = False
            End If

            If CRestartInterval Then
                OutLog(Target(Name), NewCData("Запланированный перезапуск", cfontNormal), TimeStamp())
                PlaySound(ServerStartFailedSound)

                Kill(KillMode.kmOnce)
                ' The next loop pass runs Check at once, which finds nothing running and starts
                ' the server again.
                MustCheck = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs at most once per run. It resets the attempt counter, so later failures get the full
    ''' number of attempts again.
    ''' </summary>
    Private Sub SetStarted()
        If AppStarted Then Exit Sub
        AppStarted = True
        StartAttempt = 0


        OutLog(Target(Name), NewCData("СЕРВЕР ЗАПУЩЕН", cfontNormal), TimeStamp())
        ShowBalloon("Сервер запущен: " + Name)

        PlaySound(ServerStartedSound)
    End Sub

    Private Function StrAttempts() As String
        If StartAttempts Then
            Return " (попытка " & StartAttempt & " из " & StartAttempts & ")"
        End If
        Return ""
    End Function

    ''' <summary>
    ''' With no LoginDb, SqlOk is always True. A change from failed to OK sets MustCheck so a
    ''' waiting start happens promptly.
    ''' </summary>
    Private Sub SqlCheck()
        Dim BPrevSqlOk As Boolean
        BPrevSqlOk = SqlOk
        SqlOk = True
        If Not IsNothing(LoginDb) Then
            LoginDb.CheckConnection()
            If Not LoginDb.Connected() Then
                SqlOk = False
            End If
            If Not IsNothing(WorldDb) Then
                WorldDb.CheckConnection()
                If Not WorldDb.Connected() Then
                    SqlOk = False
                End If
            End If
            If Not IsNothing(CharactersDb) Then
                CharactersDb.CheckConnection()
                If Not CharactersDb.Connected() Then
                    SqlOk = False
                End If
            End If
        End If
        If SqlOk And Not BPrevSqlOk Then MustCheck = True
    End Sub

    Private Sub CloseSqlConnections()
        If Not IsNothing(LoginDb) Then
            LoginDb.CloseConnection()
        End If
        If Not IsNothing(WorldDb) Then
            WorldDb.CloseConnection()
        End If
        If Not IsNothing(CharactersDb) Then
            CharactersDb.CloseConnection()
        End If
    End Sub

    ''' <summary>
    ''' Two timers both start at zero, so Check and SqlCheck both run on the first pass. A failed
    ''' ping is retried after CheckInterval instead of PingInterval.
    ''' </summary>
    Private Sub CAppThreadProc()

        On Error GoTo Crashed

        Dim MustCheckTick As Long = 0
        Dim MustPingTick As Long = 0

        Do
            If TickCount64() >= MustCheckTick Or MustCheck Then
                MustCheck = False
                Check()
                MustCheckTick = TickCount64() + CheckInterval
            End If
            If TickCount64() >= MustPingTick Then
                SqlCheck()
                If SqlOk = True Then
                    MustPingTick = TickCount64() + PingInterval
                Else
                    MustPingTick = TickCount64() + CheckInterval
                End If
            End If
            ' Kill requests are executed here so that Kill, and any thread abort, happens on the
            ' worker thread.
            If MustKill <> KillMode.kmNone Then
                Kill(MustKill)
                MustKill = KillMode.kmNone
            End If
            System.Threading.Thread.Sleep(ThreadSleepInterval)
        Loop

Crashed:
        HandleCrash(Err, Err.GetException, "Сбой в CApplication: " + Name)
        Kill(KillMode.kmOnce)
        ' The thread ends here: SafeKill must not wait for it, and ThreadStart may create a new one.
        ThreadState = False
        MustKill = KillMode.kmNone

    End Sub

    ''' <summary>
    ''' Kills on the calling thread, unlike SafeRestart, which routes through the worker.
    ''' </summary>
    Private Sub Restart()
        If Active Then
            OutLog(Target(Name), NewCData("Перезапуск", cfontMarked), TimeStamp())
        End If

        Kill(KillMode.kmOnce)
        MustCheck = True
    End Sub

    Public Sub ThreadStart()

        ' Prevents a second worker thread. ThreadState is cleared by a kmForever kill or a crash.
        If ThreadState Then Exit Sub
        ' The flag is set before the thread exists, so a second call in between still exits.
        ThreadState = True

        CAppThread = New System.Threading.Thread(AddressOf CAppThreadProc)
        CAppThread.Start()

    End Sub

    Public Sub SafeRestart()

        If Active Then
            OutLog(Target(Name), NewCData("Перезапуск", cfontMarked), TimeStamp())
        End If

        SafeKill(KillMode.kmOnce)

        MustCheck = True

    End Sub

    ''' <summary>
    ''' WindowHandle is 0 until Start has found the window.
    ''' </summary>
    Public Sub Show()
        ShowWindow(WindowHandle, ShowWindowCmd.SW_SHOW)
    End Sub

    Public Sub Hide()
        ShowWindow(WindowHandle, ShowWindowCmd.SW_HIDE)
    End Sub

    ''' <summary>
    ''' Returns at once when no worker runs. It waits for any earlier request to finish, posts its
    ''' own, then pumps UI messages until the worker clears it.
    ''' </summary>
    Public Sub SafeKill(ByVal sKillMode As KillMode)

        If Not ThreadState Then Exit Sub

        Do Until MustKill = KillMode.kmNone
            My.Application.DoEvents()
        Loop

        MustKill = sKillMode
        Do Until MustKill = KillMode.kmNone
            My.Application.DoEvents()
        Loop

    End Sub

End Class

''' <summary>
''' Shared timing settings and a watcher thread that closes windows whose titles are listed in
''' ErrWindows.
''' </summary>
Module CommonCheckSystem

    Public PingInterval As Integer
    Public CheckInterval As Integer
    Public TimeBetweenPings As UInt16
    Public AppCloseTime As Integer

    Private CheckSystemThread As System.Threading.Thread

    ''' <summary>
    ''' Milliseconds, as My.Computer.Clock.TickCount, but 64-bit: it neither overflows nor wraps
    ''' to negative after 24.9 days of uptime.
    ''' </summary>
    Public Function TickCount64() As Long
        ' Example: a Frequency of 10,000,000 ticks per second gives a divisor of 10,000, so each
        ' result step is one millisecond.
        Return Stopwatch.GetTimestamp() \ (Stopwatch.Frequency \ 1000)
    End Function

    Private Sub CheckSystemThreadProc()

        On Error GoTo Crashed

        Dim MustCheckTick As Long

        Do
            If TickCount64() >= MustCheckTick Then
                CheckWindows()
                MustCheckTick = TickCount64() + CheckInterval
            End If
            System.Threading.Thread.Sleep(ThreadSleepInterval)
        Loop

Crashed:
        HandleCrash(Err, Err.GetException, "Сбой в CommonCheckSystem")

    End Sub

    ''' <summary>
    ''' Creates the watcher only once; CheckSystemStop aborts it and allows a new start.
    ''' </summary>
    Public Sub CheckSystemStart()

        If Not IsNothing(CheckSystemThread) Then Exit Sub

        CheckSystemThread = New System.Threading.Thread(AddressOf CheckSystemThreadProc)
        CheckSystemThread.Start()

    End Sub

    Public Sub CheckSystemStop()

        If Not IsNothing(CheckSystemThread) Then CheckSystemThread.Abort()
        CheckSystemThread = Nothing

    End Sub

    ''' <summary>
    ''' Matches each title exactly through FindWindow and asks each window found to close.
    ''' </summary>
    Private Sub CheckWindows()

        Dim hWnd As Integer
        Dim vStr As String

        For Each vStr In ErrWindows
            hWnd = FindWindow(Nothing, vStr)
            If hWnd Then
                OutLog(NewCData("Обнаружено окно: " + vStr, cfontWarning), TimeStamp())
                PostMessage(hWnd, WM_CLOSE, 0, 0)
            End If
        Next

    End Sub


End Module
