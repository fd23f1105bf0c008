' Shows a splash form at startup and holds it for five seconds before closing and disposing it.
Imports System.Threading

Namespace My

    Partial Friend Class MyApplication
        Private _splash As frmSplash

        Private Sub MyApplication_Startup(sender As Object, e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
            _splash = New frmSplash()
            _splash.Show()
            _splash.Refresh()
            Application.DoEvents()
            ' Blocks the startup thread, so startup goes no further during the pause.
            Thread.Sleep(5000)
            _splash.Close()
            _splash.Dispose()
            _splash = Nothing
        End Sub
    End Class

End Namespace
