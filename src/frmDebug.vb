'   DEBUG用 抽出データ表示画面
Public Class frmDebug
End Class
