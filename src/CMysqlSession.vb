''' <summary>
''' Keeps one MySQL connection open through direct calls into the native libmySQL client library,
''' holding the raw connection handle in a private field. CheckConnection is the entry point for
''' callers: it opens the connection when it is down, pings it when it is up, and reconnects once if
''' the ping fails. Connected records the outcome, and MysqlChecking stops overlapping checks.
''' Connection settings are public fields that must be set before the first check, and an empty
''' MysqlHost disables checking entirely.
''' </summary>
Public Class CMysqlSession
    Public LogAppName As String

    Public MysqlHost As String
    Public MysqlPort As UShort
    Public MysqlPingTime As UShort
    Public MysqlChecking As Boolean
    Public MysqlUserName As String
    Public MysqlPassword As String
    Public MysqlDbName As String
    Private MysqlHandle As Integer
    Public Connected As Boolean

    Private Const MYSQL_OPT_CONNECT_TIMEOUT As Integer = 0
    Private Const MYSQL_OPT_COMPRESS As Integer = 1
    Private Declare Sub mysql_close Lib "libmySQL" (ByVal hMYSQL As Integer)
    Private Declare Function mysql_init Lib "libmySQL" (ByVal hMYSQL As Integer) As Integer
    ''' <summary>
    ''' lArg is passed ByRef, so the library receives a pointer to the option value.
    ''' </summary>
    Private Declare Function mysql_options Lib "libmySQL" (ByVal hMYSQL As Integer, ByVal lOption As Integer, ByRef lArg As Integer) As Integer
    Private Declare Function mysql_ping Lib "libmySQL" (ByVal hMYSQL As Integer) As Integer
    Private Declare Function mysql_real_connect Lib "libmySQL" (ByVal hMYSQL As Integer, ByVal sHostName As String, ByVal sUserName As String, ByVal sPassword As String, ByVal sDbName As String, ByVal lPortNum As Integer, ByVal sSocketName As String, ByVal lFlags As Integer) As Integer

    Private Sub ConfigureMysql()
        Call mysql_options(MysqlHandle, MYSQL_OPT_COMPRESS, 0)
        ' MysqlPingTime also serves as the connect timeout for each connection attempt.
        Call mysql_options(MysqlHandle, MYSQL_OPT_CONNECT_TIMEOUT, MysqlPingTime)
    End Sub
    Private Function InitMysql() As Boolean

        ' Passing a zero handle makes mysql_init allocate a new connection structure instead of
        ' reusing an existing one.
        MysqlHandle = 0
        MysqlHandle = mysql_init(MysqlHandle)
        Call ConfigureMysql()
        ' mysql_real_connect returns zero on failure. An empty socket name and zero flags mean a
        ' plain TCP connection to MysqlHost:MysqlPort.
        If mysql_real_connect(MysqlHandle, MysqlHost, MysqlUserName, MysqlPassword, MysqlDbName, MysqlPort, "", 0) = 0 Then Return False Else Return True

    End Function
    Private Function PingMysql() As Boolean

        ' mysql_ping returns zero when the server still answers.
        If mysql_ping(MysqlHandle) = 0 Then Return True Else Return False

    End Function
    Public Sub CloseConnection()

        If Not Connected Then Exit Sub
        Call mysql_close(MysqlHandle)
        Call OutLog(Target(LogAppName), NewCData("MySQL отключен: " & MysqlDbName, cfontWarning))
        Connected = False

    End Sub
    Public Sub CheckConnection()

        If MysqlHost = "" Then Exit Sub
        ' A nested call, such as one re-entered through DoEvents, pumps messages until the running
        ' check clears the flag and then returns without checking again.
        If MysqlChecking Then
            Do While MysqlChecking
                My.Application.DoEvents()
            Loop
            Exit Sub
        Else
            MysqlChecking = True
            If Connected Then
                If Not PingMysql() Then
                    ' The dead handle is released before InitMysql replaces it. A successful
                    ' reconnect keeps Connected True and writes no log entry.
                    Call mysql_close(MysqlHandle)
                    If Not InitMysql() Then
                        Call OutLog(Target(LogAppName), NewCData("MySQL-подключение потеряно: " & MysqlDbName, cfontError))
                        Call mysql_close(MysqlHandle)
                        Connected = False
                    End If
                End If
            Else
                If InitMysql() Then
                    Connected = True
                    Call OutLog(Target(LogAppName), NewCData("MySQL подключен: " & MysqlDbName, cfontWarning))
                    ' CheckAppsNow runs only on the transition from disconnected to connected.
                    Call CheckAppsNow()
                Else
                    ' A failed connect still holds the handle that mysql_init allocated.
                    Call mysql_close(MysqlHandle)
                End If
            End If
            MysqlChecking = False
        End If


    End Sub

End Class
