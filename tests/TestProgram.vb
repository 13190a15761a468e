''' <summary>
''' The program's main window on a thread of its own with a message loop, as the program has it,
''' and the files beside the program that the tests write.
''' </summary>
Module TestProgram
    Private WindowThread As Threading.Thread

    Public ReadOnly Property ProgramDir As String
        Get
            Return My.Application.Info.DirectoryPath
        End Get
    End Property

    Public Sub StartWindow()
        If IsNothing(WindowThread) Then
            Dim Ready As New Threading.ManualResetEvent(False)
            WindowThread = New Threading.Thread(Sub()
                                                    MainWindow = MangoRestart.My.MyProject.Forms.frmMain
                                                    Dim Handle As IntPtr = MainWindow.Handle
                                                    Ready.Set()
                                                    Application.Run()
                                                End Sub)
            WindowThread.IsBackground = True
            WindowThread.Start()
            Ready.WaitOne()
        End If
        OnWindow(Sub() MainWindow.txtConsole.Clear())
        InitGlobals()
        InitUserInterface()
    End Sub

    Public Sub OnWindow(ByVal Action As MethodInvoker)
        MainWindow.Invoke(Action)
    End Sub

    Public Function ConsoleText() As String
        Dim Text As String = ""
        OnWindow(Sub() Text = MainWindow.txtConsole.Text)
        Return Text
    End Function

    ''' <summary>
    ''' Waits up to Seconds for the console to hold Text, and returns whether it does.
    ''' </summary>
    Public Function ConsoleShows(ByVal Text As String, Optional ByVal Seconds As Integer = 5) As Boolean
        Dim Deadline As Date = Now.AddSeconds(Seconds)
        Do Until ConsoleText().Contains(Text)
            If Now > Deadline Then Return False
            Threading.Thread.Sleep(50)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Writes MangoRestart.conf beside the program.
    ''' </summary>
    Public Sub WriteConf(ByVal ParamArray Lines() As String)
        IO.File.WriteAllLines(IO.Path.Combine(ProgramDir, "MangoRestart.conf"), Lines)
    End Sub

    ''' <summary>
    ''' An App line for stubs/server.sh with one of the confs beside it.
    ''' </summary>
    Public Function StubApp(ByVal Name As String, ByVal Conf As String) As String
        Return "App """ & Name & """ ""../../../../stubs/server.sh"" """ & Conf & """"
    End Function
End Module
