' Sends exceptions that reach the application unhandled to HandleCrash, labelled as a main-thread
' failure.
Namespace My
    Partial Friend Class MyApplication
        Private Sub MyApplication_UnhandledException(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
            HandleCrash(Err, e.Exception, "Сбой в основном потоке")
        End Sub
    End Class
End Namespace
