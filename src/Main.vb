''' <summary>
''' Holds the program-wide state: the managed application list, error window titles, log lines,
''' timing constants and the main window. It also declares the Win32 calls used to find, show,
''' retitle and close other windows. InitGlobals resets that state to defaults before the
''' configuration is loaded. InitThreads then starts one worker per CApplication, and ShutdownAll
''' tears everything down in a fixed order.
''' </summary>
Module Main
    ''' <summary>
    ''' Message id posted through PostMessage to ask a window to close.
    ''' </summary>
    Public Const WM_CLOSE As UShort = &H10S
    Public Const SupportAddress As String = "http://support.example/showthread.php?t=1"
    Public VersionString As String = My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build
    Public MainWindow As frmMain
    Public Apps As CApplication() = {}
    Public ErrWindows As String() = {}
    Public LogStrings As String() = {}
    Public Const ThreadSleepInterval As Integer = 100
    Public Const ThreadWaitInterval As Integer = 20
    ''' <summary>
    ''' The ANSI entry point is bound, so both strings are marshalled as single-byte LPStr.
    ''' </summary>
    Declare Function FindWindow Lib "user32" Alias "FindWindowA" (<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpClassName As String, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpWindowName As String) As Integer
    Declare Function PostMessage Lib "user32" Alias "PostMessageA" (ByVal hWnd As Integer, ByVal Msg As UShort, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Declare Function ShowWindow Lib "user32" Alias "ShowWindow" (ByVal hWnd As Integer, ByVal nCmdShow As Short) As Integer
    Declare Function SetWindowText Lib "user32" Alias "SetWindowTextA" (ByVal hWnd As Integer, ByVal Text As String) As Integer
    ''' <summary>
    ''' Copies Length bytes from a UInteger into an Integer, which reinterprets the same bits as
    ''' signed.
    ''' </summary>
    Declare Sub memcpy_uint_int Lib "kernel32" Alias "RtlMoveMemory" (ByRef Destination As Integer, ByRef Source As UInteger, ByVal Length As Integer)
    ''' <summary>
    ''' The nCmdShow values of ShowWindow that CApplication uses.
    ''' </summary>
    Public Enum ShowWindowCmd As Short
        SW_HIDE = 0
        SW_SHOW = 5
    End Enum
    Public Sub Wait(ByVal Mil As Integer)
        ' TickCount is in milliseconds. The loop keeps pumping UI messages, so the window stays
        ' responsive during the wait.
        Dim end_time As Integer = My.Computer.Clock.TickCount + Mil
        Do
            My.Application.DoEvents()
        Loop Until My.Computer.Clock.TickCount >= end_time
    End Sub
    Public Sub ShutdownAll(ByVal Confirm As Boolean, Optional ByVal Quit As Boolean = True, Optional ByVal SaveGUIConfig As Boolean = True)
        If Confirm Then
            If MsgBoxResult.No = MsgBox("Вы действительно хотите завершить все сервера и MangoRestart?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.Critical) Then Exit Sub
        End If
        ' The stop command is issued only when the process will exit. The checks and server
        ' shutdown below run in both cases.
        If Quit Then CommandSystemStop()
        Call ShowWindows()
        Call CheckSystemStop()
        Call ShutdownServers()
        If SaveGUIConfig Then Call SaveUserData()
        If Quit Then
            ' End terminates the process immediately after the main window is disposed.
            Call MainWindow.Dispose()
            End
        End If
    End Sub
    Public Sub InitThreads()
        Call CheckSystemStart()
        Dim cApp As CApplication
        For Each cApp In Apps
            cApp.ThreadStart()
        Next
    End Sub
    Public Sub InitGlobals()
        ' Resizing to zero empties the lists while keeping them non-Nothing, so loops over them do
        ' nothing.
        Call Array.Resize(Apps, 0)
        Call Array.Resize(LogStrings, 0)
        Call Array.Resize(ErrWindows, 0)
        ServerCrashedSound = ""
        ServerStartedSound = ""
        ServerStartFailedSound = ""
        MangoRestartCrashedSound = ""
        ChatSound = ""
        EnableBalloons = False
        BalloonsTimeOut = 0
        ' These are default values that the loaded configuration may override.
        PingInterval = 20000
        CheckInterval = 2000
        TimeBetweenPings = 1000
        AppCloseTime = 5000
    End Sub

End Module
