''' <summary>
''' Reads a server's key=value configuration file one byte at a time. It stores the log timestamp
''' flag and three database connection strings on the given CApplication. Section headers, lines
''' starting with #, blank lines and unknown keys are skipped. The log directory and file name are
''' combined with the application's WorkingDir, and the result is checked against every entry in
''' Apps so that no two servers share a log file. ProcessConnectionString splits a connection string
''' at each semicolon.
''' </summary>
Module MangosConfProcessor
    ''' <summary>
    ''' This holds the fields that ProcessConnectionString produces.
    ''' </summary>
    Public Structure ConnectionString
        Public Data() As String
    End Structure

    ''' <summary>
    ''' The error raised for a line without "=", or for a shared log file, reaches the caller.
    ''' </summary>
    Public Sub ProcessMangosConf(ByRef objApp As CApplication)
        ' Обрабатывает конфигурационный файл приложения

        Dim ConfFile As Integer
        Dim BufferString, Value, ConfLogFile, ConfLogsDir As String
        Dim EqualsPos As Integer
        Dim tempChar As Byte
        Dim App As CApplication

        ConfFile = FreeFile()
        ' The file is opened before the handler is set, so a failure to open goes straight to the
        ' caller without FileClose.
        FileOpen(ConfFile, objApp.ConfPath, OpenMode.Binary, OpenAccess.Read, OpenShare.LockWrite)
        ' An error while the file is open closes it before it goes on to the caller.
        On Error GoTo ConfError

        ConfLogsDir = ""
        ConfLogFile = ""

        Do While Not EOF(ConfFile)
            BufferString = ""
            tempChar = 0
            Do
                ' Only bytes 32–127 are kept, so tabs and non-ASCII bytes are dropped. Because
                ' tempChar starts at 0, the first pass appends nothing.
                If tempChar >= 32 And tempChar <= 127 Then BufferString &= Chr(tempChar)
                FileGet(ConfFile, tempChar)
            Loop While Not EOF(ConfFile) And tempChar <> 13 And tempChar <> 10
            ' This appends the last byte read. CR and LF are below 32, so they never enter the
            ' line, and a CRLF pair produces an empty line that is skipped below.
            If tempChar >= 32 And tempChar <= 127 Then BufferString &= Chr(tempChar)

            BufferString = Trim(BufferString)

            If Left(BufferString, 1) = "#" Or BufferString = "" Then Continue Do
            If Left$(BufferString, 1) = "[" And Right$(BufferString, 1) = "]" Then 'включение раздела
                Continue Do
            Else
                EqualsPos = InStr(BufferString, "=")
                ' One non-comment line without "=" stops the whole file from being read.
                If EqualsPos = 0 Then Err.Raise(-1, , "Ошибка в файле конфигурации: " & objApp.ConfPath)

                Value = Trim(Mid$(BufferString, EqualsPos + 1))
                ' Keys are lowercased, so "LogsDir = logs" matches "logsdir". Values keep their
                ' case.
                BufferString = LCase(Trim(Left$(BufferString, EqualsPos - 1)))

                If Left(Value, 1) = """" And Right(Value, 1) = """" Then Value = Mid(Value, 2, Value.Length - 2)
                ' A later duplicate key overwrites an earlier one.
                Select Case BufferString
                    Case "logsdir"
                        ConfLogsDir = Value
                    Case "logfile"
                        ConfLogFile = Value
                    Case "logtimestamp"
                        ' "1" or "True" gives True. Text that is not boolean raises, and the
                        ' handler closes the file and raises the error again.
                        objApp.LogTimeStamp = CBool(Value)
                    Case "logindatabaseinfo"
                        objApp.LoginConnectionString = Value
                    Case "worlddatabaseinfo"
                        objApp.WorldConnectionString = Value
                    Case "characterdatabaseinfo"
                        objApp.CharactersConnectionString = Value
                End Select
            End If

        Loop

        FileClose(ConfFile)
        ' This resets the handler once the file is closed, so the Err.Raise below goes directly to
        ' the caller.
        On Error GoTo 0

        ' Without LogFile, LogsDir is ignored and objApp.LogFile is left unchanged.
        If ConfLogFile <> "" Then
            ' For example, WorkingDir "srv", LogsDir "logs" and LogFile "world.log" give
            ' srv\logs\world.log.
            ConfLogsDir = My.Computer.FileSystem.CombinePath(objApp.WorkingDir, ConfLogsDir)
            ConfLogFile = My.Computer.FileSystem.CombinePath(ConfLogsDir, ConfLogFile)

            For Each App In Apps
                ' CompareMethod.Text ignores case, so paths that differ only in letter case count
                ' as the same file.
                If StrComp(App.LogFile, ConfLogFile, CompareMethod.Text) = 0 Then
                    Err.Raise(-1, , "Сервера не могут использовать один и тот же лог-файл")
                End If
            Next

            objApp.LogFile = ConfLogFile
        Else
            OutLog(Target(objApp.Name), NewCData("Настоятельно рекомендуется включить лог-файл!", cfontWarning))
        End If
        Exit Sub
ConfError:
        FileClose(ConfFile)
        ' This raises the error again with its original number, source and description, after the
        ' file is closed.
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Sub
    ' Обрабатывает строку подключения к БД, избавляя её от лишних пробелов
    Public Function ProcessConnectionString(ByVal Str As String) As ConnectionString
        Dim i, j As Integer
        Dim Temp As String

        ' The array starts with one empty slot, and each ";" adds another with ReDim Preserve.
        ' "a;b;" gives {"a","b",Nothing}.
        ProcessConnectionString.Data = New String(0) {}
        j = 0
        For i = 1 To Str.Length
            Temp = Mid(Str, i, 1)
            If Temp = ";" Then
                j += 1
                ReDim Preserve ProcessConnectionString.Data(j)
            Else
                ' &= treats a Nothing slot as an empty string.
                ProcessConnectionString.Data(j) &= Temp
            End If
        Next
    End Function
End Module
