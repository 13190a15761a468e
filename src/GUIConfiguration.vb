''' <summary>
''' Saves and restores the main window's position, size and state, the console fonts and colours,
''' and the input box's font and colours, using a text file in the application directory.
''' SaveUserData writes each setting as a line with a name and its values, with font names and
''' colours in quotes. LoadUserConfig reads that file line by line through
''' CommandProcessor.ProcessCommand and assigns each recognised value to its global. ConvertColor
''' turns the hex colour text into the signed Integer that Color.FromArgb takes. If loading fails,
''' the code calls InitUserInterface instead.
''' </summary>
Module GUIConfiguration
    ''' <summary>
    ''' Both loading and saving resolve this name against My.Application.Info.DirectoryPath, so the
    ''' settings follow the executable's folder rather than the current directory.
    ''' </summary>
    Const UserConfigFile As String = "MangoRestartGUI.conf"
    ' Alpha-канал может принимать только значения 00 и FF (остальные запрещены)
    Const AlphaChannel As UInteger = &HFF000000UI

    ' Загружает пользовательские настройки из файла
    Public Sub LoadUserConfig()
        ' Any failure after this point, such as a missing parameter or a value that will not
        ' convert, jumps to the handler, which closes the file and calls InitUserInterface.
        On Error GoTo LoadUserConfig_Err

        Dim ConfigString, UserConfigPath As String
        Dim UserConfig, LastLine As Integer
        Dim Cmd As CommandProcessor.Command

        UserConfigPath = My.Computer.FileSystem.CombinePath(My.Application.Info.DirectoryPath, UserConfigFile)

        ' With no file, the current settings stay as they are and nothing is logged.
        If Not My.Computer.FileSystem.FileExists(UserConfigPath) Then Exit Sub
        UserConfig = FreeFile()
        FileOpen(UserConfig, UserConfigPath, OpenMode.Input, OpenAccess.Read, OpenShare.LockWrite)
        LastLine = 0

        Do While Not EOF(UserConfig)
            ConfigString = LineInput(UserConfig)
            ' A line whose command name matches none of the branches below is skipped.
            Cmd = CommandProcessor.ProcessCommand(ConfigString, True, True, False)
            If Cmd.CommandName = "windowleft" Then
                MainWindow.Left = Cmd.Params(0)
            ElseIf Cmd.CommandName = "windowtop" Then
                MainWindow.Top = Cmd.Params(0)
            ElseIf Cmd.CommandName = "windowwidth" Then
                MainWindow.Width = Cmd.Params(0)
            ElseIf Cmd.CommandName = "windowheight" Then
                MainWindow.Height = Cmd.Params(0)
            ElseIf Cmd.CommandName = "windowstate" Then
                ' The value is the numeric FormWindowState code that SaveUserData writes on its
                ' WindowState line.
                MainWindow.WindowState = CInt(Cmd.Params(0))
            ElseIf Cmd.CommandName = "cfontnormal" Then
                ' Font lines carry name, hex colour and size. CByte rounds the size, so a saved
                ' SizeInPoints of 9.75 loads as 10, and a size outside 0–255 raises and goes to
                ' the handler.
                cfontNormal = NewCFont(Cmd.Params(0), ConvertColor(Cmd.Params(1)), CByte(Cmd.Params(2)))
            ElseIf Cmd.CommandName = "cfontwarning" Then
                cfontWarning = NewCFont(Cmd.Params(0), ConvertColor(Cmd.Params(1)), CByte(Cmd.Params(2)))
            ElseIf Cmd.CommandName = "cfontmarked" Then
                cfontMarked = NewCFont(Cmd.Params(0), ConvertColor(Cmd.Params(1)), CByte(Cmd.Params(2)))
            ElseIf Cmd.CommandName = "cfonterror" Then
                cfontError = NewCFont(Cmd.Params(0), ConvertColor(Cmd.Params(1)), CByte(Cmd.Params(2)))
            ElseIf Cmd.CommandName = "cfonttimestamp" Then
                cfontTimestamp = NewCFont(Cmd.Params(0), ConvertColor(Cmd.Params(1)), CByte(Cmd.Params(2)))
            ElseIf Cmd.CommandName = "cfontecho" Then
                cfontEcho = NewCFont(Cmd.Params(0), ConvertColor(Cmd.Params(1)), CByte(Cmd.Params(2)))
            ElseIf Cmd.CommandName = "cfonttarget" Then
                cfontTarget = NewCFont(Cmd.Params(0), ConvertColor(Cmd.Params(1)), CByte(Cmd.Params(2)))
            ElseIf Cmd.CommandName = "cfontchat" Then
                cfontChat = NewCFont(Cmd.Params(0), ConvertColor(Cmd.Params(1)), CByte(Cmd.Params(2)))
            ElseIf Cmd.CommandName = "consolebackcolor" Then
                ConsoleBackColor = Color.FromArgb(ConvertColor(Cmd.Params(0)))
            ElseIf Cmd.CommandName = "txtinput" Then
                ' The parameter order is name, text colour, back colour, size. This matches the
                ' "txtInput FontName Color BackColor Size" line that SaveUserData writes.
                InputBoxBackColor = Color.FromArgb(ConvertColor(Cmd.Params(2)))
                InputBoxFont = NewCFont(Cmd.Params(0), ConvertColor(Cmd.Params(1)), CByte(Cmd.Params(3)))
            End If
        Loop

        FileClose(UserConfig)
        ' The second OutLog call, with no arguments, follows the success message.
        OutLog(NewCData("Настройки интерфейса загружены", cfontNormal))
        OutLog()
        Exit Sub
LoadUserConfig_Err:
        FileClose(UserConfig)
        ' A partly read file still counts as a failure, so the whole configuration falls back
        ' here.
        InitUserInterface()
    End Sub
    ' Принимает строку, которая должна содержать ARGB-код цвета в шестнадцатиричном формате,
    ' и возвращает его в десятичном 32-х битном формате
    Public Function ConvertColor(ByVal ColorStr As String) As Integer
        ' The "&H" prefix makes CUInt read the text as hexadecimal, with no sign to worry about,
        ' so "FF8000" gives &H00FF8000.
        Dim UintNumber As UInt32 = CUInt("&H" & ColorStr)
        Dim IntNumber As Integer

        ' The alpha byte is always forced to FF, so "00FF8000" also loads as opaque, giving
        ' &HFFFF8000.
        UintNumber = UintNumber Or AlphaChannel
        IntNumber = 0
        ' With alpha FF, every value is above Integer.MaxValue, so CInt would overflow. The four
        ' bytes are copied as they are, and &HFFFF8000 comes out as -32768.
        memcpy_uint_int(IntNumber, UintNumber, 4)

        Return IntNumber
    End Function
    ''' <summary>
    ''' OpenMode.Output truncates the file first, so every setting is written again in the format
    ''' LoadUserConfig reads.
    ''' </summary>
    Public Sub SaveUserData()
        On Error GoTo SaveUserData_Err
        Dim UserConfig As Integer
        Dim UserConfigPath As String
        Dim WinState As Short

        UserConfig = FreeFile()
        UserConfigPath = My.Computer.FileSystem.CombinePath(My.Application.Info.DirectoryPath, UserConfigFile)
        FileOpen(UserConfig, UserConfigPath, OpenMode.Output, OpenAccess.Write, OpenShare.LockWrite)

        ' Свойство WindowState в моей программе переключается в состояние Нормального окна,
        ' поэтому сохраняем его текущее состояние для последующего восстановления
        PrintLine(UserConfig, "# Состояние окна программы")
        ' After the switch to Normal, the bounds written next are the normal window's. When
        ' loading, WindowState comes after them in the file, so it is applied last.
        WinState = MainWindow.WindowState
        MainWindow.WindowState = FormWindowState.Normal
        PrintLine(UserConfig, "WindowLeft    " & MainWindow.Left)
        PrintLine(UserConfig, "WindowTop     " & MainWindow.Top)
        PrintLine(UserConfig, "WindowWidth   " & MainWindow.Width)
        PrintLine(UserConfig, "WindowHeight  " & MainWindow.Height)
        PrintLine(UserConfig, "WindowState   " & WinState)

        ' Сохраняем шрифты консоли
        PrintLine(UserConfig)
        PrintLine(UserConfig, "# Параметры консоли")
        PrintLine(UserConfig, "# cfont<Name> FontName Color Size")
        PrintLine(UserConfig, "# Color - шестнадцатиричное число в формате AARRGGBB")
        ' Quotes in the font name are doubled so the name stays one quoted field. Hex writes the
        ' colour with no "&H" and no leading zeros, and ConvertColor adds the prefix back when
        ' loading.
        PrintLine(UserConfig, "cfontNormal     """ & cfontNormal.objFont.Name.Replace("""", """""") & """  """ & Hex(cfontNormal.ArgbColor) & """  " & cfontNormal.objFont.SizeInPoints)
        PrintLine(UserConfig, "cfontMarked     """ & cfontMarked.objFont.Name.Replace("""", """""") & """  """ & Hex(cfontMarked.ArgbColor) & """  " & cfontMarked.objFont.SizeInPoints)
        PrintLine(UserConfig, "cfontWarning    """ & cfontWarning.objFont.Name.Replace("""", """""") & """  """ & Hex(cfontWarning.ArgbColor) & """  " & cfontWarning.objFont.SizeInPoints)
        PrintLine(UserConfig, "cfontError      """ & cfontError.objFont.Name.Replace("""", """""") & """  """ & Hex(cfontError.ArgbColor) & """  " & cfontError.objFont.SizeInPoints)
        PrintLine(UserConfig, "cfontChat       """ & cfontChat.objFont.Name.Replace("""", """""") & """  """ & Hex(cfontChat.ArgbColor) & """  " & cfontChat.objFont.SizeInPoints)
        PrintLine(UserConfig, "cfontTarget     """ & cfontTarget.objFont.Name.Replace("""", """""") & """  """ & Hex(cfontTarget.ArgbColor) & """  " & cfontTarget.objFont.SizeInPoints)
        PrintLine(UserConfig, "cfontTimestamp  """ & cfontTimestamp.objFont.Name.Replace("""", """""") & """  """ & Hex(cfontTimestamp.ArgbColor) & """  " & cfontTimestamp.objFont.SizeInPoints)
        PrintLine(UserConfig, "cfontEcho       """ & cfontEcho.objFont.Name.Replace("""", """""") & """  """ & Hex(cfontEcho.ArgbColor) & """  " & cfontEcho.objFont.SizeInPoints)

        ' Сохраняем цвета консоли
        PrintLine(UserConfig)
        PrintLine(UserConfig, "# Цвет фона")
        ' The alpha byte is written too, but ConvertColor sets it to FF again when loading.
        PrintLine(UserConfig, "ConsoleBackColor  """ & Hex(ConsoleBackColor.ToArgb) & """")

        ' Сохраняем шрифт поля ввода
        PrintLine(UserConfig)
        PrintLine(UserConfig, "# Шрифт и цвета поля ввода")
        PrintLine(UserConfig, "# txtInput FontName Color BackColor Size")
        PrintLine(UserConfig, "txtInput  """ & InputBoxFont.objFont.Name.Replace("""", """""") & """  """ & Hex(InputBoxFont.ArgbColor) & """  """ & Hex(InputBoxBackColor.ToArgb) & """  " & InputBoxFont.objFont.SizeInPoints)

        ' /Сохраняем шрифт поля ввода
        PrintLine(UserConfig)
        FileClose(UserConfig)
        OutLog(NewCData("Файл пользовательских настроек обновлён", cfontNormal))
        Exit Sub
SaveUserData_Err:
        ' The file has already been truncated and may now hold only some of the settings.
        FileClose(UserConfig)
        OutLog(NewCData("Не удалось сохранить пользовательские данные", cfontError))
    End Sub
End Module
