''' <summary>
''' Checks that the check thread finds a window titled as in an ErrorWindow line of the conf, logs
''' it, and closes it.
''' </summary>
Public Class ErrorWindowTests
    <Fact>
    Public Sub AnErrorWindowIsClosedAndLogged()
        StartWindow()
        WriteConf("CheckInterval 200", "ErrorWindow ""Ошибка сервера""")
        LoadSettings()
        Dim Dialog As Form = Nothing
        OnWindow(Sub()
                     ' The form is made and shown on the window's thread, whose message loop keeps
                     ' it alive.
                     Dialog = New Form With {.Text = "Ошибка сервера"}
                     Dialog.Show()
                 End Sub)

        CheckSystemStart()
        Try
            Assert.True(ConsoleShows("Обнаружено окно: Ошибка сервера"))
            Dim Deadline As Date = Now.AddSeconds(5)
            Do While Not Dialog.IsDisposed And Now < Deadline
                Threading.Thread.Sleep(50)
            Loop
            Assert.True(Dialog.IsDisposed)
        Finally
            CheckSystemStop()
        End Try
    End Sub
End Class
