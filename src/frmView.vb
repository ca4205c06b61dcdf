'   帳票プレビュー画面
Public Class frmView
End Class
