Namespace My
    ' Startup: the arguments "debug" and "recovery" (any case) switch on CloudBase.ShowDebug and
    ' CloudBase.ModoRecovery before the main window opens.
    Partial Friend Class MyApplication
        Private Sub MyApplication_Startup(sender As Object, e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            For Each arg In e.CommandLine
                Select Case arg.ToLower
                    Case "debug" : CloudBase.ShowDebug = True
                    Case "recovery" : CloudBase.ModoRecovery = True
                End Select
            Next
        End Sub
    End Class
End Namespace
