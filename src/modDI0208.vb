'   DI0208 共通変数・共通関数
Public Module modDI0208
    Public gobjCommDB As clsCommDB.mclsCommDB          '   データベース接続・共通処理
    Public gFrmプリント範囲 As frmTemplate              '   プリント範囲フォーム
    Public gstrPGMID As String = "DI0208"
    Public gstrName As String = "発注伝票"
    Public gstrVER As String = "Ver 1.00"
    ''' <summary>
    ''' Set by frmTemplate's constructor from the screen XML タイトル element, which also puts it on the
    ''' header's first line.
    ''' </summary>
    Public gHeaderTitle As String                       '   画面定義のタイトル

    '   INIファイルデータ
    Public gintIni会社, gintIni店舗, gintIni端末, gintIni複数起動 As Integer
    Public gstrIni名称, gstrIni端末名称, gstrIniオラクル As String
    Public glngIni担当者 As Long
    Public gstrIniCSV_READ_PATH, gstrIniCSV_READ_PATHLast, gstrIniCSV_WRITE_PATH, gstrIniCSV_WRITE_PATHLast As String
    Public gintIniCSV_READ_Last, gintIniCSV_WRITE_Last As Integer
    Public gstrIniEXCEL_PATH, gstrIniPDF_PATH, gstrIniLOG_PATH, gstrIniLOG, gstrIniプリンター As String
    Public gintIni端末Level, gintIni担当Level, gintIniメンテMode, gintIniSuperPassWord, gintIniPrintNo As Integer
    Public gblnIni実行chk As Boolean
    Public gintIni検索, gintIni処理店舗, gintIni週開始曜日, gintIni合計検証, gintIni複数実行, gintIni履歴実行 As Integer
    Public gintIniMATE, gintIni発仕分配, gintIni伝票変更Pass, gintIni伝票削除Pass, gintIni下代表示 As Integer

    '   機能      :   プリンター名チェック
    '   返り値    :   インストール済みならその名前、なければ通常使うプリンター名
    Public Function fncCheckPrinter(ByVal strName As String) As String
        ' The name must match an installed printer exactly. Otherwise a fresh PrinterSettings
        ' supplies the default printer's name, so a setting naming a printer absent here falls
        ' back to the default.
        For Each strPrinter As String In Printing.PrinterSettings.InstalledPrinters
            If strPrinter = strName Then Return strName
        Next
        Return New Printing.PrinterSettings().PrinterName
    End Function
End Module
