Namespace My
    Partial Friend Class MyApplication
        ''' <summary>
        ''' The updater's window: Form1 starts the work when it loads.
        ''' </summary>
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.UpdateXUserForLongPass.Form1
        End Sub
    End Class
End Namespace
