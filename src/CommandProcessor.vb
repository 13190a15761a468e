''' <summary>
''' Parses one console line into a command name and its parameters, splitting on spaces that are
''' outside double quotes. ProcessCommand can skip lines that start with "#". It can lowercase the
''' name and the parameters separately through StrLCase. It raises an error when quotes are
''' misplaced. FindServerByName looks up an entry of Apps by name, ignoring case.
''' </summary>
Module CommandProcessor
    Structure Command
        Dim CommandName As String
        Dim Params() As String
    End Structure

    ''' <summary>
    ''' Разделяет команду на команду и параметры.
    ''' </summary>
    ''' <param name="CmdString">Строка с командой для обработки</param>
    ''' <param name="EnableComments">Включены ли комментарии</param>
    ''' <returns>Структуру значений с именем комманды и ее параметрами</returns>
    ''' <remarks>Пропускает комментарии.</remarks>
    Function ProcessCommand(ByVal CmdString As String, ByVal EnableComments As Boolean, ByVal LCaseCommand As Boolean, ByVal LCaseParams As Boolean) As Command
        Dim Trimmed As String
        Dim CLetter As String
        Dim ILetter As Integer
        Dim InsideQuot As Boolean
        Dim PrevLetterIsQuot As Boolean
        Dim iSpace As Integer

        Trimmed = Trim(CmdString)
        ' Blank input and skipped comments return an empty Command whose name and Params are both
        ' Nothing.
        If Len(Trimmed) = 0 Then Exit Function 'проверка на пустую строку

        If Trimmed.Chars(0) = "#" And EnableComments Then Exit Function 'проверка на комментарий

        iSpace = InStr(Trimmed, " ")
        ' A line with no space has no parameters, so Params stays Nothing rather than an empty
        ' array.
        If iSpace = 0 Then
            ProcessCommand.CommandName = StrLCase(Trimmed, LCaseCommand)
            Exit Function
        End If

        ProcessCommand.CommandName = StrLCase(Left(Trimmed, iSpace - 1), LCaseCommand) 'берем имя
        ' Keeps the separating space, so the loop starts on a space while the first slot is still
        ' empty, and no slot is added.
        Trimmed = Mid(Trimmed, iSpace)
        ReDim ProcessCommand.Params(0)

        'проходимся по символам
        CLetter = ""
        InsideQuot = False
        ' For Restart "My Server" x the loop walks ' "My Server" x' and yields Params {"My
        ' Server", "x"}.
        For ILetter = 1 To Trimmed.Length
            ' Remembering whether the previous character was a quote lets a doubled quote inside
            ' quotes become one literal quote, so "a""b" gives a"b.
            PrevLetterIsQuot = (CLetter = """")
            CLetter = Mid(Trimmed, ILetter, 1)
            If CLetter = " " Then
                If Not InsideQuot Then
                    ' Runs of spaces add no empty entries, because a new slot opens only when the
                    ' current one already holds text.
                    If ProcessCommand.Params(ProcessCommand.Params.Length - 1) <> "" Then
                        ReDim Preserve ProcessCommand.Params(ProcessCommand.Params.Length)
                    End If
                    Continue For
                End If
            ElseIf CLetter = """" Then
                InsideQuot = Not (InsideQuot)
                ' A quote may open only at the start of a parameter, so ab"c" raises an error.
                If Not PrevLetterIsQuot And InsideQuot And ProcessCommand.Params(ProcessCommand.Params.Length - 1) <> "" Then
                    Err.Raise(-1, , "Ошибка в формате команды")
                End If
                ' Quote characters are dropped, except the second of a doubled pair, which is
                ' appended.
                If Not (PrevLetterIsQuot And InsideQuot) Then Continue For
            ElseIf Not InsideQuot And PrevLetterIsQuot Then
                Err.Raise(-1, , "Ошибка в формате команды")
            End If

            ProcessCommand.Params(ProcessCommand.Params.Length - 1) += StrLCase(CLetter, LCaseParams)
        Next
    End Function

    Function StrLCase(ByVal Str As String, ByVal UseLCase As Boolean) As String
        If UseLCase Then Return LCase(Str)
        Return Str
    End Function

    Function FindServerByName(ByVal Name As String) As CApplication
        For Each App As CApplication In Apps
            ' CompareMethod.Text ignores case; the first matching entry is returned, and Nothing
            ' means no entry matched.
            If StrComp(App.Name, Name, CompareMethod.Text) = 0 Then
                Return App
            End If
        Next
        Return Nothing
    End Function

End Module
