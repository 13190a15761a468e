''' <summary>
''' Reports a fatal error from any thread by moving the work onto the main window's UI thread. On
''' that thread it logs the failure, writes a crash dump, plays a sound and shuts the servers down
''' without quitting the process. The dump is a text file next to the executable. It holds the
''' version, the times, the exception details, the configuration dump and the whole console log.
''' Every step runs under On Error Resume Next, so one failing step does not stop the ones after it.
''' </summary>
Module ExceptionHandler
    Private Delegate Sub deleg_HandleCrash(ByVal Crash As ErrObject, ByVal Except As Exception, ByVal AdditionalInfo As String)
    Public Sub HandleCrash(ByVal Crash As ErrObject, ByVal Except As Exception, ByVal AdditionalInfo As String)
        ' Under Mono a thread stopped by Abort reaches its On Error handler too: a stop, not a crash.
        If TypeOf Except Is Threading.ThreadAbortException Then Exit Sub
        Dim deleg As New deleg_HandleCrash(AddressOf Safe_HandleCrash)
        ' BeginInvoke queues the handler on the thread that owns MainWindow and returns at once,
        ' so the crashing thread does not wait for the shutdown.
        MainWindow.BeginInvoke(deleg, Crash, Except, AdditionalInfo)
    End Sub
    Private Sub Safe_HandleCrash(ByVal Crash As ErrObject, ByVal Except As Exception, ByVal AdditionalInfo As String)
        ' This handler must not raise again, so any failing step is skipped.
        On Error Resume Next
        Call OutLog()
        Call OutLog(NewCData("СБОЙ MANGORESTART!!!", cfontError), TimeStamp)
        Call ShowBalloon("СБОЙ MANGORESTART!!!")
        Call OutLog()
        Call WriteCrashDump(Crash, Except, AdditionalInfo)
        Call PlaySound(MangoRestartCrashedSound)
        ' Arguments: no confirmation prompt, Quit is False so the process keeps running, and the
        ' GUI config is saved.
        Call ShutdownAll(False, False, True)
        Call OutLog()
    End Sub
    Private Sub WriteCrashDump(ByVal Crash As ErrObject, ByVal Except As Exception, ByVal AdditionalInfo As String)
        On Error Resume Next
        ' The name is built from local time down to the second. Two crashes in the same second
        ' therefore share one file, and Append mode keeps both dumps.
        Dim CrashDumpFileName As String = GenerateCrashDumpFileName(My.Computer.Clock.LocalTime)
        Dim path As String = My.Computer.FileSystem.CombinePath(My.Application.Info.DirectoryPath, CrashDumpFileName)
        Dim Handle As Integer = FreeFile()
        Call FileOpen(Handle, path, OpenMode.Append, OpenAccess.Write, OpenShare.LockWrite)
        ' Under Resume Next, a failed open only shows up in Err.Number, and without a handle
        ' nothing else can be written.
        If Err.Number <> 0 Then
            Call OutLog(NewCData("Не удалось записать креш-дамп: " & path, cfontError))
            Call Err.Clear()
            Exit Sub
        End If
        Call PrintLine(Handle, "************************************")
        Call PrintLine(Handle, "**     Креш-дамп MangoRestart     **")
        Call PrintLine(Handle, "************************************")
        Call PrintLine(Handle)
        Call PrintLine(Handle, "Версия: " & VersionString)
        Call PrintLine(Handle)
        Call PrintLine(Handle, "Время GMT: " & My.Computer.Clock.GmtTime)
        Call PrintLine(Handle, "Локальное время: " & My.Computer.Clock.LocalTime)
        Call PrintLine(Handle)
        If Crash.Number <> 0 Then Call PrintLine(Handle, "Номер ошибки: " & Crash.Number)
        Call PrintLine(Handle, "Описание сбоя: " & Except.Message)
        Call PrintLine(Handle)
        Call PrintLine(Handle, "Содержимое стека:")
        Call PrintLine(Handle, Except.StackTrace)
        Call PrintLine(Handle)
        ' If TargetSite is Nothing, this line fails and is skipped, but Err.Number stays set for
        ' the check after FileClose.
        Call PrintLine(Handle, "Место сбоя: " & Except.TargetSite.Module.Name)
        Call PrintLine(Handle, "Источник сбоя: " & Except.Source)
        If AdditionalInfo <> "" Then
            Call PrintLine(Handle)
            Call PrintLine(Handle, "Дополнительная информация: " & AdditionalInfo)
        End If
        Call PrintLine(Handle)
        Call PrintLine(Handle, "*******************************")
        Call PrintLine(Handle, "**     Файл конфигурации     **")
        Call PrintLine(Handle, "*******************************")
        Call PrintLine(Handle)
        Call PrintLine(Handle, ConfigDump)
        Call PrintLine(Handle)
        Call PrintLine(Handle, "*****************")
        Call PrintLine(Handle, "**     Лог     **")
        Call PrintLine(Handle, "*****************")
        Call PrintLine(Handle)
        ' Lines that end in a bare LF in the console text become CR LF in the file.
        Call PrintLine(Handle, frmMain.txtConsole.Text.Replace(vbLf, vbCrLf))
        Call FileClose(Handle)
        ' Err is not cleared after the open, so a nonzero value here means some write or the close
        ' failed.
        If Err.Number = 0 Then
            Call OutLog(NewCData("Креш-дамп успешно записан: " & path, cfontWarning))
            Call OutLog(NewCData("Пожалуйста, опишите найденный баг и выложите креш-дамп по адресу:", cfontNormal))
            Call OutLog(NewCData(SupportAddress, cfontNormal))
        Else
            Call OutLog(NewCData("Не удалось правильно записать креш-дамп", cfontWarning))
            Call OutLog(NewCData("Возможно файл """ & path & """ поврежден", cfontWarning))
        End If
        Call OutLog()
    End Sub
    Private Function GenerateCrashDumpFileName(ByVal Time As Date) As String
        ' The "0#" format pads to two digits, so day 5, month 3, 14:07:09 gives
        ' "Crash_05.03.<year>_14-07-09.log". The year is appended as is.
        Return "Crash_" & Format(Time.Day, "0#") & "." & Format(Time.Month, "0#") & "." & Time.Year & "_" & Format(Time.Hour, "0#") & "-" & Format(Time.Minute, "0#") & "-" & Format(Time.Second, "0#") & ".log"
    End Function
End Module
