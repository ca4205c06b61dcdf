Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.DI0208.frmDI0208
            ' Mono では範囲画面の中で閉じられたメイン画面がメッセージループを終わらせないため
            AddHandler Me.MainForm.FormClosed, Sub() System.Windows.Forms.Application.ExitThread()
        End Sub
    End Class
End Namespace
