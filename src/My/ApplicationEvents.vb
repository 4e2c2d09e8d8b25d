Namespace My

    Partial Friend Class MyApplication

        ''' <summary>
        ''' PrinterSettings closes itself inside its Load. Mono's Windows Forms then throws
        ''' ObjectDisposedException once Load has returned; handling it here lets the application
        ''' exit normally, so the registry writes are saved.
        ''' </summary>
        Private Sub MyApplication_UnhandledException(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
            e.ExitApplication = True
        End Sub

    End Class

End Namespace
