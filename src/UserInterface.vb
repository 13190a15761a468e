Module UserInterface
    ''' <summary>
    ''' A console font with its colour as an ARGB number, as MangoRestartGUI.conf stores it.
    ''' </summary>
    Public Structure CFont
        Dim objFont As Font
        Dim ArgbColor As Integer
    End Structure

    ''' <summary>
    ''' One piece of a console line and the font it is written in.
    ''' </summary>
    Public Structure CData
        Dim Text As String
        Dim Font As CFont
    End Structure

    Public cfontNormal, cfontWarning, cfontMarked, cfontError, cfontTimestamp, cfontEcho, cfontTarget, cfontChat As CFont
    Public ConsoleBackColor As Color
    Public InputBoxFont As CFont
    Public InputBoxBackColor As Color

    Public EnableBalloons As Boolean
    Public BalloonsTimeOut As Integer
    Public ServerCrashedSound, ServerStartedSound, ServerStartFailedSound, MangoRestartCrashedSound, ChatSound As String

    Private Delegate Sub deleg_OutLog(ByVal Data() As CData)
    Private Delegate Sub deleg_ShowBalloon(ByVal Text As String)

    Public Function NewCFont(ByVal FontName As String, ByVal ArgbColor As Integer, ByVal Size As Single) As CFont
        NewCFont.objFont = New Font(FontName, Size)
        NewCFont.ArgbColor = ArgbColor
    End Function

    Public Function NewCData(ByVal Text As String, ByVal Font As CFont) As CData
        NewCData.Text = Text
        NewCData.Font = Font
    End Function

    Public Function Target(ByVal Name As String) As CData
        Return NewCData("[" & Name & "] ", cfontTarget)
    End Function

    Public Function TimeStamp() As CData
        Return NewCData(" (" & Format(Now, "dd.MM.yyyy HH:mm:ss") & ")", cfontTimestamp)
    End Function

    Public Sub InitUserInterface()
        cfontNormal = NewCFont("Courier New", Color.Silver.ToArgb, 10)
        cfontWarning = NewCFont("Courier New", Color.Yellow.ToArgb, 10)
        cfontMarked = NewCFont("Courier New", Color.White.ToArgb, 10)
        cfontError = NewCFont("Courier New", Color.Red.ToArgb, 10)
        cfontTimestamp = NewCFont("Courier New", Color.Gray.ToArgb, 10)
        cfontEcho = NewCFont("Courier New", Color.Cyan.ToArgb, 10)
        cfontTarget = NewCFont("Courier New", Color.Lime.ToArgb, 10)
        cfontChat = NewCFont("Courier New", Color.Orange.ToArgb, 10)
        ConsoleBackColor = Color.Black
        InputBoxFont = NewCFont("Courier New", Color.White.ToArgb, 10)
        InputBoxBackColor = Color.Black
    End Sub

    ''' <summary>
    ''' Writes its parts as one console line; with no parts, an empty line. Other threads are
    ''' handed on to the window's thread.
    ''' </summary>
    Public Sub OutLog(ByVal ParamArray Data() As CData)
        If MainWindow.InvokeRequired Then
            MainWindow.Invoke(New deleg_OutLog(AddressOf OutLog), New Object() {Data})
            Exit Sub
        End If
        With MainWindow.txtConsole
            ' The whole line goes in first and its parts are coloured after: Mono's RichTextBox
            ' gives appended text the format of the text before it.
            Dim Start As Integer = .TextLength
            .AppendText(String.Concat(Data.Select(Function(Part) Part.Text)) & vbLf)
            For Each Part As CData In Data
                .Select(Start, Part.Text.Length)
                .SelectionFont = Part.Font.objFont
                .SelectionColor = Color.FromArgb(Part.Font.ArgbColor)
                Start += Part.Text.Length
            Next
            .Select(.TextLength, 0)
            .ScrollToCaret()
        End With
    End Sub

    Public Sub ShowBalloon(ByVal Text As String)
        If Not EnableBalloons Then Exit Sub
        If MainWindow.InvokeRequired Then
            MainWindow.Invoke(New deleg_ShowBalloon(AddressOf ShowBalloon), Text)
            Exit Sub
        End If
        MainWindow.NotifyIcon.ShowBalloonTip(BalloonsTimeOut, "MangoRestart", Text, ToolTipIcon.Info)
    End Sub

    Public Sub PlaySound(ByVal SoundFile As String)
        If SoundFile = "" Then Exit Sub
        My.Computer.Audio.Play(SoundFile)
    End Sub

    ''' <summary>
    ''' Shows the console windows of every server again.
    ''' </summary>
    Public Sub ShowWindows()
        For Each App As CApplication In Apps
            App.Show()
        Next
    End Sub
End Module
