' The My.Application framework of this Windows Forms program: frmLogin is its start form.
Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.CRAlertsSetup.frmLogin
        End Sub
    End Class
End Namespace
