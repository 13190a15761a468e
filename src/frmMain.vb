''' <summary>
''' Sets up the main window on load and hands typed lines to the command queue. MainWindow is set
''' first, because OutLog and the other modules reach the window through it. The user config is
''' loaded before the console and input box take their colours, and the threads start only when
''' LoadSettings succeeds.
''' </summary>
Public Class frmMain
    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        MainWindow = Me
        Text = "MangoRestart " & VersionString
        NotifyIcon.Icon = Icon
        NotifyIcon.Visible = True
        InitGlobals()
        InitUserInterface()
        LoadUserConfig()
        txtConsole.BackColor = ConsoleBackColor
        txtInput.Font = InputBoxFont.objFont
        txtInput.ForeColor = Color.FromArgb(InputBoxFont.ArgbColor)
        txtInput.BackColor = InputBoxBackColor
        If LoadSettings() Then
            CommandSystemStart()
            InitThreads()
        End If
    End Sub

    ''' <summary>
    ''' The window stays open unless the question is answered Yes, which ends the program.
    ''' </summary>
    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' Closing is always cancelled here, so ShutdownAll alone decides whether the program ends.
        e.Cancel = True
        ShutdownAll(True)
    End Sub

    Private Sub txtInput_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles txtInput.KeyDown
        If e.KeyCode <> Keys.Enter Then Exit Sub
        ' This keeps the Enter key from reaching the text box as typed input.
        e.SuppressKeyPress = True
        PutCommandToQueue(txtInput.Text)
        txtInput.Clear()
    End Sub
End Class
