Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.Munchhausen_Game.MainForm
        End Sub
    End Class
End Namespace
