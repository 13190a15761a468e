''' <summary>
''' Applies one action to every application in the shared Apps collection: starts its thread, kills
''' it in kmForever mode, restarts it after logging a marked notice, or sets its MustCheck flag.
''' </summary>
Module AppManager
    Public Sub StartServers()
        For Each App In Apps
            App.ThreadStart()
        Next
    End Sub
    Public Sub ShutdownServers()
        For Each App In Apps
            App.SafeKill(CApplication.KillMode.kmForever)
        Next
    End Sub
    Public Sub RestartServers()
        OutLog(NewCData("ПЕРЕЗАПУСК ВСЕХ СЕРВЕРОВ", cfontMarked), TimeStamp())

        For Each App In Apps
            App.SafeRestart()
        Next
    End Sub
    Public Sub CheckAppsNow()
        For Each App In Apps
            App.MustCheck = True
        Next
    End Sub
End Module
