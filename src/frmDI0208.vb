''' <summary>
''' Runs a print-range dialog for grouped order lines and sends the result to preview, printer, PDF
''' or CSV. On load it makes sure the shared database object exists and copies its XML initial
''' settings into globals. It then builds a frmTemplate dialog and shows it modally from Shown,
''' closing itself when the dialog returns. The dialog raises Frmプリント範囲_Out with a function key
''' number, and the handler fills a DataTable through GetPrintData, MakeSQL and GetToDataTable.
''' MakeSQL and fncSQLParam add to mlstSQLParam while the SQL text is built, and GetToDataTable
''' attaches and clears those parameters, so MakeSQL must run just before GetToDataTable.
''' </summary>
Public Class frmDI0208
    ''' <summary>
    ''' Points to the same instance as gFrmプリント範囲 so that the Handles clauses for Load, Shown and
    ''' Frmプリント範囲_Out fire; it is assigned in frmDI0208_Load, before Shown calls ShowDialog.
    ''' </summary>
    Private WithEvents mFrmプリント範囲 As frmTemplate

    ''' <summary>
    ''' Parameters waiting for the next query. Their names are p0, p1 and so on, taken from the list
    ''' count, so their order matches the placeholders in the SQL text. MakeSQL clears the list at
    ''' its start and GetToDataTable clears it after copying it into the command.
    ''' </summary>
    Private mlstSQLParam As New List(Of OracleClient.OracleParameter)

    Public Sub New()
        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        'Formが透明にならない様に
        If (My.Computer.Info.OSFullName.IndexOf("XP") > 0) Or (My.Computer.Info.OSFullName.IndexOf("2003") > 0) Then
            Application.EnableVisualStyles()
        End If

    End Sub

    ''' <summary>
    ''' strArg is not used; this only runs the parameterless constructor.
    ''' </summary>
    Public Sub New(ByVal strArg As String)
        Call Me.New()

    End Sub

    '   引数付コンストラクタ（引数 = データベース格納配列）
    Public Sub New(ByVal objCommDB As clsCommDB.mclsCommDB)   '   詳細プログラム呼び出し元からの引数付のコンストラクタ

        '   機能      :   詳細プログラム呼び出し元からの引数付のコンストラクタ
        '   返り値    :   なし

        Call Me.New()           '   コンストラクタ呼び出し
        ' Storing the caller's object in the global makes frmDI0208_Load skip creating a new
        ' object and skip pfc共通開始.
        gobjCommDB = objCommDB
    End Sub

    '   引数付コンストラクタ（引数 = データベース格納配列,前画面格納配列）
    Public Sub New(ByVal objCommDB As clsCommDB.mclsCommDB, ByVal strArg As String)   '   詳細プログラム呼び出し元からの引数付のコンストラクタ

        '   機能      :   詳細プログラム呼び出し元からの引数付のコンストラクタ
        '   返り値    :   なし

        Call Me.New()           '   コンストラクタ呼び出し
        ' Same as the single-argument overload; strArg is not used.
        gobjCommDB = objCommDB
    End Sub

    Private Sub frmDI0208_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '   機能      :   フォームロード時の処理
        '   返り値    :   なし
        Dim strMsg As String = ""
        Dim strPathINI As String
        ' The path to the screen definition file, relative to the executable folder, passed to the
        ' frmTemplate constructor below.
        strPathINI = Application.StartupPath & "\INI\MT0208_発注伝票.xml"

        'データベース接続確立およびオブジェクトインスタンス生成
        If gobjCommDB Is Nothing Then
            ' Reached only when no caller supplied an object; if pfc共通開始 returns False, the
            ' message is shown and End stops the whole process.
            gobjCommDB = New clsCommDB.mclsCommDB
            gobjCommDB.mstrPATH = Application.StartupPath
            gobjCommDB.mstrPGMID = gstrPGMID
            If gobjCommDB.pfc共通開始() = False Then
                strMsg = "プログラム開始できませんでした。強制終了いたします。"
                MessageBox.Show(strMsg, "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End
            End If
        Else
            '起動先が変わっても、保持してるINIを読み込む場合に必要
            gobjCommDB.mstrPATH = Application.StartupPath
            gobjCommDB.mstrPGMID = gstrPGMID
        End If

        '初期設定処理
        With gobjCommDB
            ' Each XML setting is copied into a global. In this file, gintIni会社, glngIni担当者,
            ' gstrIniPDF_PATH, gintIniCSV_WRITE_Last and the two CSV write paths are read later.
            gintIni会社 = .Xml初期設定.Xml会社                          'INIファイルデータ()
            gintIni店舗 = .Xml初期設定.Xml店舗                          'INIファイルデータ()
            gstrIni名称 = .Xml初期設定.Xml名称                          'INIファイルデータ()
            gintIni端末 = .Xml初期設定.Xml端末                          'INIファイルデータ()
            gstrIni端末名称 = .Xml初期設定.Xml端末名称                  'INIファイルデータ()
            glngIni担当者 = .Xml初期設定.Xml担当者                      'INIファイルデータ()
            gintIni複数起動 = .Xml初期設定.Xml複数起動                      'INIファイルデータ()
            gstrIniオラクル = .Xml初期設定.Xmlオラクル                  'INIファイルデータ()
            gstrIniCSV_READ_PATH = .Xml初期設定.XmlCSV_READ_PATH                'INIファイルデータ()
            gstrIniCSV_READ_PATHLast = .Xml初期設定.XmlCSV_READ_PATHLast       'INIファイルデータ()
            gintIniCSV_READ_Last = .Xml初期設定.XmlCSV_READ_Last               'INIファイルデータ()
            gstrIniCSV_WRITE_PATH = .Xml初期設定.XmlCSV_WRITE_PATH          'INIファイルデータ()
            gstrIniCSV_WRITE_PATHLast = .Xml初期設定.XmlCSV_WRITE_PATHLast 'INIファイルデータ()
            gintIniCSV_WRITE_Last = .Xml初期設定.XmlCSV_WRITE_Last         'INIファイルデータ()
            gstrIniEXCEL_PATH = .Xml初期設定.XmlEXCEL_PATH      'INIファイルデータ()
            gstrIniPDF_PATH = .Xml初期設定.XmlPDF_PATH                      'INIファイルデータ()
            gstrIniLOG_PATH = .Xml初期設定.XmlLOG_PATH     'INIファイルデータ()
            gstrIniLOG = .Xml初期設定.XmlLOG                                'INIファイルデータ()
            gintIni端末Level = .Xml初期設定.Xml端末Level         'INIファイルデータ()
            gintIni担当Level = .Xml初期設定.Xml担当Level                    'INIファイルデータ()
            gintIniメンテMode = .Xml初期設定.XmlメンテMode                    'INIファイルデータ()
            gblnIni実行chk = .Xml初期設定.Xml実行チェック               'INIファイルデータ()
            gintIniSuperPassWord = .Xml初期設定.XmlSuperPassWord                'INIファイルデータ()
            gintIniPrintNo = .Xml初期設定.XmlPrintNo                        'INIファイルデータ()

            gintIni検索 = .Xml初期設定.Xml検索                              'INIファイルデータ()
            gintIni処理店舗 = .Xml初期設定.Xml処理店舗                      'INIファイルデータ()

            gintIni週開始曜日 = .Xml初期設定.Xml週開始曜日

            gstrIniプリンター = .Xml初期設定.Xmlプリンター

            gintIni合計検証 = .Xml初期設定.Xml合計検証                    'INIファイルデータ()

            gintIni複数実行 = .Xml初期設定.Xml複数実行

            '90->103では変更不要
            gintIni履歴実行 = .Xml初期設定.Xml履歴実行

            '410->420
            gintIniMATE = .Xml初期設定.XmlMATE

            gintIni発仕分配 = .Xml初期設定.Xml発仕分配

            gintIni伝票変更Pass = .Xml初期設定.Xml伝票変更Pass
            gintIni伝票削除Pass = .Xml初期設定.Xml伝票削除Pass
            gintIni下代表示 = .Xml初期設定.Xml下代表示


        End With

        '--------------------------------------------------------------------
        'プリントタイトル設定
        '--------------------------------------------------------------------
        gFrmプリント範囲 = New frmTemplate(gobjCommDB, strPathINI)

        ' Assigning the WithEvents field here hooks the handlers before ShowDialog, so
        ' mFrmプリント範囲_Load can set the function keys when the dialog first loads.
        mFrmプリント範囲 = gFrmプリント範囲
        With mFrmプリント範囲
            .CntHP.mcntHP_NAME(1) = gstrName '-----新バージョンからネーム追加
            .CntHP.mcntHP_NAME(2) = gstrVER
            ' The window title is the program id, one space, then entry 0 of mcntHP_NAME with its
            ' half-width spaces removed.
            .Text = gstrPGMID & " " & Replace(.CntHP.mcntHP_NAME(0), " ", "")
        End With
    End Sub

    Private Sub frmDI0208_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown

        '   機能      :   フォームが表示された後に開始する処理
        '   返り値    :   なし

        '　画面を呼ぶ
        gFrmプリント範囲.ShowDialog()  ' 1-----プリント範囲フォーム;
        ' ShowDialog blocks until the print-range dialog closes, then this form closes as well;
        ' Case 1 of the Out handler closes both.
        Me.Close()                      ' 2-----ロゴフォーム;

    End Sub


    ''' <summary>
    ''' Shows message 26 and sets up the shared save dialog through the mstrCSV_Write_* fields. It
    ''' then reads the status from pfcCSV_Write_Main. Status 0 writes the header, column row and
    ''' detail rows in that order; 1 is cancel, 2 is a same-name file that could not be deleted, and
    ''' any other value is a file error, each with its own message.
    ''' </summary>
    Private Sub subＣＳＶ書出処理(ByRef dtbTable As DataTable)
        Dim intFile As Integer

        With gobjCommDB
            If .FncGET_MSG(26, 26) Then gFrmプリント範囲.CntFP.mcntFPstrMsg = .mstrMsg_1       'MSG取得
        End With
        gFrmプリント範囲.CntFP.cntsubFP_Disp(5)

        '       CSVファイル出力処理
        gobjCommDB.mstrCSV_Write_Title = Replace(Replace(gHeaderTitle, "　", ""), " ", "") & "ＣＳＶ書出し"           ' CSV 書込みダイアログタイトル設定
        '       CSVファイル出力処理
        If gintIniCSV_WRITE_Last = 1 Then
            ' When CSV_WRITE_Last is 1 the dialog opens in the last folder used; otherwise it
            ' opens in the configured default folder.
            gobjCommDB.mstrCSV_Write_Path = gstrIniCSV_WRITE_PATHLast                  ' CSV 書込みダイアログパス設定
        Else
            gobjCommDB.mstrCSV_Write_Path = gstrIniCSV_WRITE_PATH                  ' CSV 書込みダイアログパス設定
        End If
        ' CSV 書込みダイアログファイル名設定
        gobjCommDB.mstrCSV_Write_Name = Replace(Replace(gHeaderTitle, "　", ""), " ", "") & "_" & gstrPGMID & ".csv"
        gobjCommDB.mstrCSV_Write_Filter = "CSVファイル(*.csv)|*.CSV"         ' CSV 書込みダイアログフィルター名
        gobjCommDB.mstrCSV_Write_Filter_Chk = ".CSV"                        ' CSV 書込みダイアログフィルター
        gobjCommDB.pfcCSV_Write_Main()                                      ' CSV ファイルへの書込み

        ' The status is read only after pfcCSV_Write_Main returns, because that call fills it.
        intFile = gobjCommDB.mintCSV_Write_Status

        Select Case intFile
            Case 0  ' 0:   ＯＫ
                ' The detail rows are written only when the header succeeds. A failed write has
                ' already shown its own message box, so nothing more is shown here.
                If fncCSV_Write_Head() Then
                    If fncCSV_Write_Item(dtbTable) Then
                        With gobjCommDB
                            If .FncGET_MSG(27, 27) Then gFrmプリント範囲.CntFP.mcntFPstrMsg = .mstrMsg_1       'MSG取得
                        End With
                        gFrmプリント範囲.CntFP.cntsubFP_Disp(5)

                        ' The folder is remembered only after every row was written, so the Last
                        ' branch above uses it on the next export.
                        gstrIniCSV_WRITE_PATHLast = gobjCommDB.mstrCSV_Write_Path           ' 書込みフォルダを取得するための変数(INI)
                    End If
                End If


            Case 1  ' 1:   キャンセル
                With gobjCommDB
                    If .FncGET_MSG(21, 21) Then gFrmプリント範囲.CntFP.mcntFPstrMsg = .mstrMsg_1      'MSG取得
                End With
                gFrmプリント範囲.CntFP.cntsubFP_Disp(5)

            Case 2  ' 2:   ファイル同名削除不能
                With gobjCommDB
                    If .FncGET_MSG(22, 22) Then gFrmプリント範囲.CntFP.mcntFPstrMsg = .mstrMsg_1      'MSG取得
                End With
                gFrmプリント範囲.CntFP.cntsubFP_Disp(5)

            Case Else  ' ファイルエラー（ファイル読み込み不能含む）
                With gobjCommDB
                    If .FncGET_MSG(20, 20) Then gFrmプリント範囲.CntFP.mcntFPstrMsg = .mstrMsg_1      'MSG取得
                End With
                gFrmプリント範囲.CntFP.cntsubFP_Disp(5)
        End Select
    End Sub

    ' name    :fncCSV_Write_Head() As Boolean
    'ﾀｲﾄﾙ書込処理
    Private Function fncCSV_Write_Head() As Boolean
        Dim strDat As String

        ' Removes full-width and half-width spaces from the header title and adds the program id
        ' and CRLF. Example: a title "A B" with id "P1" gives "AB(P1)" plus CRLF. This first write
        ' passes False; every later write in this file passes True.
        strDat = Replace(Replace(gHeaderTitle, "　", ""), " ", "") & "(" & gstrPGMID & ")" & vbCrLf   'ﾀｲﾄﾙ書込み
        If gobjCommDB.pfcCSV_Write_Item(gstrPGMID, False, strDat) Then
            If fncCSV_Write_Title() = True Then
                Return True
            Else
                Return False
            End If
        Else
            With gobjCommDB
                If .FncGET_MSG(20, 20) Then MsgBox(.mstrMsg_1)      'MSG取得
            End With
            Return False
        End If
    End Function

    ' name    :fncCSV_Write_Title() As Boolean
    ' goal    : 項目名の書込み
    Private Function fncCSV_Write_Title() As Boolean
        Dim strDat As String

        strDat = ""

        ' The column row lists 14 names. fncCSV_Write_Item must write its fields in the same order
        ' and count, or the columns shift.
        strDat = strDat & "区分ｺｰﾄﾞ,店舗ｺｰﾄﾞ,店舗名称"                                                          '項目書込み
        strDat = strDat & ",仕入先ｺｰﾄﾞ,仕入先名称,伝票日付,伝票番号,伝票行番号"
        strDat = strDat & ",商品ｺｰﾄﾞ,メーカー名称,商品名,数量,定価,備考"

        If gobjCommDB.pfcCSV_Write_Item(gstrPGMID, True, strDat) Then
            Return True
        Else
            With gobjCommDB
                If .FncGET_MSG(20, 20) Then MsgBox(.mstrMsg_1)      'MSG取得
            End With
            Return False
        End If
    End Function

    ' name    :fncCSV_Write_Item() As Boolean
    ' goal    :明細部の書込み
    Private Function fncCSV_Write_Item(ByRef dtbTable As DataTable) As Boolean
        Dim dtrRow As DataRow
        Dim strDat As String
        ' The result stays True unless a write fails. An empty table writes nothing and returns
        ' True.
        fncCSV_Write_Item = True

        ' The progress maximum is the row count, and each row moves the bar by one. Example: 250
        ' rows step the bar from 1 to 250.
        gFrmプリント範囲.CntFP.mcntFPintPbar(0) = dtbTable.Rows.Count       ' プログレスバーの表示単位を設定します
        gFrmプリント範囲.CntFP.mcntFPintPbar(1) = 0                         ' プログレスバーの設定位置をクリアします

        ' Every field, including the last, is followed by a comma. The query returns no 区分, 伝票日付,
        ' 伝票番号, 伝票行番号 or 備考, so those fields stay empty.
        For Each dtrRow In dtbTable.Rows

            gFrmプリント範囲.CntFP.mcntFPintPbar(1) += 1                    ' プログレスバーの位置を更新します
            gFrmプリント範囲.CntFP.cntsubFP_Disp(6)                           ' プログレスバーを描き直します

            strDat = ""
            strDat = strDat & ","    '区分ｺｰﾄﾞ
            ' Values are read by the column aliases of MakeSQL's outer SELECT; a renamed alias
            ' there makes this lookup throw.
            strDat = strDat & dtrRow("TENPO").ToString & ","    '店舗ｺｰﾄﾞ
            strDat = strDat & dtrRow("TENPO_NM").ToString & ","    '店舗名称
            strDat = strDat & dtrRow("SIIRE").ToString & ","    '仕入先ｺｰﾄﾞ
            strDat = strDat & dtrRow("SIIRE_NM").ToString & ","    '仕入先名称
            strDat = strDat & ","    '伝票日付
            strDat = strDat & ","    '伝票番号
            strDat = strDat & ","    '伝票行番号
            strDat = strDat & dtrRow("JAN").ToString & ","    '商品ｺｰﾄﾞ
            strDat = strDat & dtrRow("MAKER_NM").ToString & ","    'メーカー名称
            strDat = strDat & dtrRow("JAN_NM").ToString & ","  '商品名
            ' KOSU is the quantity summed over each store, supplier and product group, and UKINS
            ' is the largest B.TEIKA in that group.
            strDat = strDat & dtrRow("KOSU").ToString & ","    '数量
            strDat = strDat & dtrRow("UKINS").ToString & ","    '定価
            strDat = strDat & ","    '備考

            '     csvファイル書込み

            If gobjCommDB.pfcCSV_Write_Item(gstrPGMID, True, strDat) Then

            Else
                With gobjCommDB
                    If .FncGET_MSG(20, 20) Then MsgBox(.mstrMsg_1)      'MSG取得
                End With
                fncCSV_Write_Item = False
                ' Stops at the first failed row; rows already written stay in the file.
                Exit Function
            End If
        Next
    End Function

    ''' <summary>
    ''' Runs when the dialog loads, not when this form loads. It enables keys 1, 3, 5, 6, 7, 8 and
    ''' 13 and disables 12, both on CntFP and on Fkey. These numbers match the cases in
    ''' gFrmプリント範囲_Out.
    ''' </summary>
    Private Sub mFrmプリント範囲_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mFrmプリント範囲.Load
        With mFrmプリント範囲.CntFP
            '       印刷範囲指定画面  業務処理ボタン情報の設定
            .mcntFPintF_FUNC(1) = True      '閉じる
            .mcntFPintF_FUNC(3) = True      '条件書出し
            .mcntFPintF_FUNC(5) = True      '画面表示
            .mcntFPintF_FUNC(6) = True      '画面印刷
            .mcntFPintF_FUNC(7) = True      'ＰＤＦ書き出し
            .mcntFPintF_FUNC(8) = True          'ＣＳＶ書出し
            .mcntFPintF_FUNC(12) = False        'デバック用
            .mcntFPintF_FUNC(13) = True         '条件書出し
        End With

        With mFrmプリント範囲
            .Fkey(1) = True
            .Fkey(3) = True
            .Fkey(5) = True
            .Fkey(6) = True
            .Fkey(7) = True
            .Fkey(8) = True
            .Fkey(12) = False
            .Fkey(13) = True
        End With

    End Sub

    Private Sub mFrmプリント範囲_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mFrmプリント範囲.Shown
    End Sub

    ''' <summary>
    ''' e is the function key number. Whatever case runs, the code after the Select resets the
    ''' cursor and enables key 3 again, undoing the wait state that GetPrintData sets.
    ''' </summary>
    Public Sub gFrmプリント範囲_Out(ByVal e As Integer) Handles mFrmプリント範囲.Frmプリント範囲_Out

        ' A new table is made for each event, so one export never reuses rows from another.
        Dim dtbTable As New DataTable
        Dim intStatus As Integer

        Select Case e
            Case 1         '   閉じる
                gFrmプリント範囲.Close()      '印刷画面を閉じる
                Me.Close()        'Logo画面を閉じる
            ' Does nothing itself, but still reaches the cursor and key reset below.
            Case 3       '   条件書出し
            Case 5         '   画面表示
                ' Both 0 (no rows) and -1 (query error) skip the report; GetPrintData has already
                ' shown message 15 for them.
                If GetPrintData(dtbTable) > 0 Then
                    With gFrmプリント範囲.CntFP
                        .mcntFPstrMsg = "印刷レイアウト作成中　・・・　"
                        .cntsubFP_Disp(5)
                        ' Sets the bar to 30 of 100 while the report layout is built.
                        .mcntFPintPbar(0) = 100
                        .mcntFPintPbar(1) = 30
                        .cntsubFP_Disp(6)
                        .Refresh()
                    End With
                    Dim rpReportView As New rptHacyuDI

                    rpReportView.DataSource = dtbTable

                    ' The viewer gets the report's document before Run, and Run then fills that
                    ' document with pages.
                    frmView.Viewer1.Document = rpReportView.Document

                    rpReportView.Run()

                    frmView.ShowDialog()
                    ' After the preview closes, the message and bar are cleared.
                    With gFrmプリント範囲.CntFP
                        .mcntFPstrMsg = ""
                        .cntsubFP_Disp(5)
                        .mcntFPintPbar(1) = 0
                        .cntsubFP_Disp(6)
                        .Refresh()
                    End With
                End If
            Case 6         '   画面印刷
                If GetPrintData(dtbTable) > 0 Then
                    Dim rpReport As New rptHacyuDI

                    rpReport.DataSource = dtbTable

                    'プリンター名が取得できていなかった場合
                    '共通関数でチェックを行い、該当のプリンター名を設定
                    Dim strSetPrint As String
                    ' The printer name comes from the dialog's screen definition, trimmed, and is
                    ' checked by fncCheckPrinter before it is set on the document.
                    strSetPrint = Trim(gFrmプリント範囲.mXml画面定義.Xmlプリンター)    'マスターのプリンタ

                    rpReport.Document.Printer.PrinterName = fncCheckPrinter(strSetPrint)

                    rpReport.Run(True)  '直接プリンターへ出力する場合True
                    ' Print is called only after Run(True) has finished building the document.
                    rpReport.Document.Print(False, False, True)

                    ' The log line holds the program id, the header title without spaces, the
                    ' sequence number padded to 8 digits and the staff number. Example: sequence
                    ' 42 prints as 00000042, and staff 7 prints as 7 with the "####0" format.
                    gobjCommDB.psbログ出力(gstrPGMID & "," & Replace(Replace(gHeaderTitle, "　", ""), " ", "") & "ＰＤＦ ,文書管理連番 :" & Format(gobjCommDB.mintPrintSEQ_999, "00000000") & ",担当者 : " & Format(glngIni担当者, "####0"))
                End If
            Case 7         '   ＰＤＦ書き出し
                If GetPrintData(dtbTable) > 0 Then
                    ' fncPDFFile_Out only picks the file name through the shared save dialog; the
                    ' report is built and exported only when it returns status 0.
                    intStatus = fncPDFFile_Out()
                    If intStatus = 0 Then
                        Dim rpReportpdf As New rptHacyuDI

                        rpReportpdf.DataSource = dtbTable

                        rpReportpdf.Run()

                        ' The target path is the name chosen in the shared save dialog inside
                        ' fncPDFFile_Out.
                        PdfExport1.Export(rpReportpdf.Document, gobjCommDB.mstrCSV_Write_File_Name)

                        ' Uses the same log format as screen printing.
                        gobjCommDB.psbログ出力(gstrPGMID & "," & Replace(Replace(gHeaderTitle, "　", ""), " ", "") & "ＰＤＦ ,文書管理連番 :" & Format(gobjCommDB.mintPrintSEQ_999, "00000000") & ",担当者 : " & Format(glngIni担当者, "####0"))
                    End If
                End If
            Case 8         '   ＣＳＶ書出処理
                If GetPrintData(dtbTable) > 0 Then
                    ' dtbTable holds the grouped rows from MakeSQL, which the CSV writer reads by
                    ' alias.
                    subＣＳＶ書出処理(dtbTable)
                End If
            Case 12      '   DEBUG
                ' Shows the raw query result in a grid dialog when key 12 reaches this handler.
                If GetPrintData(dtbTable) > 0 Then
                    frmDebug.DataGridView1.DataSource = dtbTable
                    frmDebug.ShowDialog()
                End If
        End Select

        ' Runs after every case, including close and Case 3.
        With gFrmプリント範囲
            .Cursor = Cursors.Default
            .Fkey(3) = True
            .subFkey_Function()
        End With

    End Sub


    '   機能      :   印刷データ取得
    '   返り値    :   取得件数
    '   機能説明  :   SQLを作成し、印刷データを取得する
    '   流れ      :   ・SQL作成
    '               ・データ取得
    Private Function GetPrintData(ByRef dtbTable As DataTable) As Integer

        Dim strsql As String
        Dim intHit As Integer

        ' MakeSQL also fills mlstSQLParam, so it must run right before GetToDataTable uses those
        ' parameters.
        strsql = MakeSQL()                      '実行SQL設定

        With gFrmプリント範囲.CntFP
            .mcntFPstrMsg = "データの抽出中です　・・・　"
            .cntsubFP_Disp(5)
            .mcntFPintPbar(0) = 100
            .mcntFPintPbar(1) = 10
            .Refresh()
        End With

        ' Shows a wait cursor and disables key 3 during the query; the Out handler restores both
        ' afterwards.
        With gFrmプリント範囲
            .Cursor = Cursors.WaitCursor
            .Fkey(3) = False
            .subFkey_Function()
        End With

        ' Returns the row count, or -1 when the query threw.
        intHit = GetToDataTable(strsql, dtbTable)

        ' The no-rows case and the error case are handled alike with message 15. On success the
        ' wait cursor stays until the Out handler resets it.
        If intHit <= 0 Then
            With gobjCommDB
                If .FncGET_MSG(15, 15) Then gFrmプリント範囲.CntFP.mcntFPstrMsg = .mstrMsg_1     ' 該当データはありません。
            End With
            gFrmプリント範囲.CntFP.cntsubFP_Disp(5)
            gFrmプリント範囲.CntFP.mcntFPintPbar(1) = 0
            gFrmプリント範囲.CntFP.cntsubFP_Disp(6)
            gFrmプリント範囲.Cursor = Cursors.Default
        End If

        GetPrintData = intHit


    End Function

    '   機能      :   データテーブル取得
    '   返り値    :   取得件数
    '   機能説明  :   SQLを元にデータを取得する
    '   流れ      :   ・SQLを元にデータ取得
    Public Function GetToDataTable(ByVal strSQL As String, ByRef dtbTable As DataTable) As Integer
        Dim cmdSQL As OracleClient.OracleCommand
        Dim drdDataReader As OracleClient.OracleDataReader
        Dim intDataCount As Integer = 0

        drdDataReader = Nothing

        cmdSQL = New OracleClient.OracleCommand

        ' Clear removes rows but keeps any columns, so Load fills a table that starts with no
        ' rows.
        dtbTable.Clear()                            '   テーブル初期化

        Try
            With cmdSQL
                .CommandText = strSQL               '   ＳＱＬ設定
                .Connection = gobjCommDB.mcnnMate        '   コネクション設定
                ' Parameters are attached in list order, p0 first. The list is then cleared so the
                ' next query starts empty; MakeSQL clears it again at its start.
                For Each prmSQL As OracleClient.OracleParameter In mlstSQLParam
                    .Parameters.Add(prmSQL)         '   パラメータ設定
                Next
            End With
            mlstSQLParam.Clear()

            drdDataReader = cmdSQL.ExecuteReader
            ' OverwriteChanges replaces the values of rows with a matching primary key; the query
            ' rows are otherwise added as new rows.
            dtbTable.Load(drdDataReader, LoadOption.OverwriteChanges)

            intDataCount = dtbTable.Rows.Count
        Catch ex As Exception                       '   エラーの場合
            ' Any exception logs the SQL text and returns -1; rows loaded before the failure may
            ' remain in the table.
            gobjCommDB.psbログ出力ERR(gstrPGMID, strSQL)
            intDataCount = -1
        End Try

        ' The reader is closed only if ExecuteReader returned one and it is still open.
        If drdDataReader IsNot Nothing AndAlso drdDataReader.IsClosed = False Then
            drdDataReader.Close()
        End If

        Return intDataCount
    End Function

    '   機能       :   SQLパラメータ追加
    '   返り値     :   SQL内のパラメータ名
    Private Function fncSQLParam(ByVal strValue As String) As String
        ' The name comes from the current count. Example: on an empty list, "12" is stored as p0
        ' and ":p0" is returned, and the next call returns ":p1". Values are bound as strings.
        Dim strName As String = "p" & mlstSQLParam.Count.ToString
        mlstSQLParam.Add(New OracleClient.OracleParameter(strName, strValue))
        Return ":" & strName
    End Function

    '   機能       :   SQL作成
    '   返り値     :   strSQL     -     SQL文
    '   機能説明   :   SQL文を作成する
    '   流れ       :   SQLを作成する
    Private Function MakeSQL() As String
        Dim strSQL1 As String = ""
        Dim str開始 As String
        Dim str終了 As String
        Dim strSQL2 As String

        ' Clearing first makes numbering restart at p0 for each query.
        mlstSQLParam.Clear()

        With gFrmプリント範囲


            ' The inner query returns one row per order line. DECODE uses the department code and
            ' department name when A.JAN is 0, and the product code and product name otherwise.
            ' NVL turns missing numbers into 0 and missing names into a single space.
            strSQL1 = strSQL1 & " SELECT "
            strSQL1 = strSQL1 & "   NVL(A.TENPO ,0 ) AS TENPO "        '店舗ｺｰﾄﾞ
            strSQL1 = strSQL1 & "  ,NVL(A.SIIRE ,0 ) AS SIIRE "        '仕入先ｺｰﾄﾞ
            strSQL1 = strSQL1 & "  ,NVL(A.KOSU  ,0 ) AS KOSU  "        '数量
            strSQL1 = strSQL1 & "  ,NVL(B.TEIKA ,0 ) AS UKINS "             '定価単価
            strSQL1 = strSQL1 & "  ,DECODE(A.JAN, 0, A.BUMON, A.JAN) AS JAN "
            strSQL1 = strSQL1 & "  ,DECODE(A.JAN, 0, E.NM, B.NM)     AS JAN_NM "
            strSQL1 = strSQL1 & "  ,NVL(C.NM    ,' ') AS TENPO_NM "   '店舗名称
            strSQL1 = strSQL1 & "  ,NVL(D.NM   , ' ') AS SIIRE_NM "    '仕入先名称
            strSQL1 = strSQL1 & "  ,NVL(F.NM   ,' ' ) AS MAKER_NM "        'メーカー名称
            strSQL1 = strSQL1 & " FROM HACYU A, SYOHN B, TENPO C, SIIRE D, BUMON E, MAKER F "
            strSQL1 = strSQL1 & " WHERE "

            '----- 条件部追加
            strSQL1 = strSQL1 & "       A.KAISYA = " & gintIni会社.ToString
            strSQL1 = strSQL1 & "   AND A.KUBN = 1 "

            '店舗
            str開始 = .gudt項目Data(1).mlngInitFrom.ToString
            str終了 = .gudt項目Data(1).mlngInitTo.ToString
            If (.txt店舗From.Visible = True And .txt店舗To.Visible = False) Or _
               (.txt店舗From.Visible = True And .txt店舗To.Visible = True And str開始 = str終了) Then
                strSQL1 = strSQL1 & "  AND A.TENPO = " & fncSQLParam(.txt店舗From.Text)
            ElseIf .txt店舗From.Visible = True And .txt店舗To.Visible = True And _
               (.txt店舗From.Text <> str開始 Or .txt店舗To.Text <> str終了) Then
                strSQL1 = strSQL1 & " AND A.TENPO BETWEEN " & fncSQLParam(.txt店舗From.Text) & " AND " & fncSQLParam(.txt店舗To.Text)
            End If

            '日付
            str開始 = .gudt項目Data(3).mlngInitFrom.ToString
            str終了 = .gudt項目Data(3).mlngInitTo.ToString
            ' Date ranges compare the text with the literals "0" and "9999/99/99" instead of the
            ' initial values. Slashes are stripped, so yyyy/mm/dd text is bound as yyyymmdd.
            If (.txt日付From.Visible = True And .txt日付To.Visible = False) Or _
               (.txt日付From.Visible = True And .txt日付To.Visible = True And str開始 = str終了) Then
                strSQL1 = strSQL1 & "  AND A.S_DATE = " & fncSQLParam(Replace(.txt日付From.Text, "/", ""))
            ElseIf .txt日付From.Visible = True And .txt日付To.Visible = True And _
               (.txt日付From.Text <> "0" Or .txt日付To.Text <> "9999/99/99") Then
                strSQL1 = strSQL1 & " AND A.S_DATE BETWEEN " & fncSQLParam(Replace(.txt日付From.Text, "/", "")) & " AND " & fncSQLParam(Replace(.txt日付To.Text, "/", ""))
            End If

            '仕入先
            str開始 = .gudt項目Data(7).mlngInitFrom.ToString
            ' Same pattern as the store range, for the supplier.
            str終了 = .gudt項目Data(7).mlngInitTo.ToString
            If (.txt仕入先From.Visible = True And .txt仕入先To.Visible = False) Or _
               (.txt仕入先From.Visible = True And .txt仕入先To.Visible = True And str開始 = str終了) Then
                strSQL1 = strSQL1 & "  AND A.SIIRE = " & fncSQLParam(.txt仕入先From.Text)
            ElseIf .txt仕入先From.Visible = True And .txt仕入先To.Visible = True And _
               (.txt仕入先From.Text <> str開始 Or .txt仕入先To.Text <> str終了) Then
                strSQL1 = strSQL1 & " AND A.SIIRE BETWEEN " & fncSQLParam(.txt仕入先From.Text) & " AND " & fncSQLParam(.txt仕入先To.Text)
            End If

            '委託
            str開始 = .gudt項目Data(13).mlngInitFrom.ToString
            ' Same pattern, applied to A.TOKUBAI.
            str終了 = .gudt項目Data(13).mlngInitTo.ToString
            If (.txt委託From.Visible = True And .txt委託To.Visible = False) Or _
               (.txt委託From.Visible = True And .txt委託To.Visible = True And str開始 = str終了) Then
                strSQL1 = strSQL1 & "  AND A.TOKUBAI = " & fncSQLParam(.txt委託From.Text)
            ElseIf .txt委託From.Visible = True And .txt委託To.Visible = True And _
               (.txt委託From.Text <> str開始 Or .txt委託To.Text <> str終了) Then
                strSQL1 = strSQL1 & " AND A.TOKUBAI BETWEEN " & fncSQLParam(.txt委託From.Text) & " AND " & fncSQLParam(.txt委託To.Text)
            End If

            '担当者
            str開始 = .gudt項目Data(11).mlngInitFrom.ToString
            ' Same pattern, applied to A.TANTO.
            str終了 = .gudt項目Data(11).mlngInitTo.ToString
            If (.txt担当者From.Visible = True And .txt担当者To.Visible = False) Or _
               (.txt担当者From.Visible = True And .txt担当者To.Visible = True And str開始 = str終了) Then
                strSQL1 = strSQL1 & "  AND A.TANTO = " & fncSQLParam(.txt担当者From.Text)
            ElseIf .txt担当者From.Visible = True And .txt担当者To.Visible = True And _
               (.txt担当者From.Text <> str開始 Or .txt担当者To.Text <> str終了) Then
                strSQL1 = strSQL1 & " AND A.TANTO BETWEEN " & fncSQLParam(.txt担当者From.Text) & " AND " & fncSQLParam(.txt担当者To.Text)
            End If

            'レポート 伝票レポートではなくhacyu.DENP(発仕)で選択させる
            str開始 = .gudt項目Data(14).mlngInitFrom.ToString
            ' Same pattern, applied to A.DENP.
            str終了 = .gudt項目Data(14).mlngInitTo.ToString
            If (.txtレポートFrom.Visible = True And .txtレポートTo.Visible = False) Or _
                (.txtレポートFrom.Visible = True And .txtレポートTo.Visible = True And str開始 = str終了) Then
                strSQL1 = strSQL1 & "  AND A.DENP = " & fncSQLParam(.txtレポートFrom.Text)
            ElseIf .txtレポートFrom.Visible = True And .txtレポートTo.Visible = True And _
                (.txtレポートFrom.Text <> str開始 Or .txtレポートTo.Text <> str終了) Then
                strSQL1 = strSQL1 & " AND A.DENP BETWEEN " & fncSQLParam(.txtレポートFrom.Text) & " AND " & fncSQLParam(.txtレポートTo.Text)
            End If

            '発注日付 
            str開始 = .gudt項目Data(20).mlngInitFrom.ToString
            str終了 = .gudt項目Data(20).mlngInitTo.ToString
            ' Same literal-based test as the S_DATE range, applied to A.NDATE.
            If (.txt年月日From.Visible = True And .txt年月日To.Visible = False) Or _
               (.txt年月日From.Visible = True And .txt年月日To.Visible = True And str開始 = str終了) Then
                strSQL1 = strSQL1 & "  AND A.NDATE = " & fncSQLParam(Replace(.txt年月日From.Text, "/", ""))
            ElseIf .txt年月日From.Visible = True And .txt年月日To.Visible = True And _
               (.txt年月日From.Text <> "0" Or .txt年月日To.Text <> "9999/99/99") Then
                strSQL1 = strSQL1 & " AND A.NDATE BETWEEN " & fncSQLParam(Replace(.txt年月日From.Text, "/", "")) & " AND " & fncSQLParam(Replace(.txt年月日To.Text, "/", ""))
            End If

            ' Keeps only lines whose DELDATE is 0 or 99999999; any other value excludes the line.
            strSQL1 = strSQL1 & "  AND (A.DELDATE = 0 OR A.DELDATE = 99999999)"

            ' The (+) marks Oracle outer joins, so an order line is kept even when a master row is
            ' missing; the NVL defaults above then supply values.
            strSQL1 = strSQL1 & "  AND A.KAISYA = B.KAISYA(+)"

            ' When the lock flag is 1, product master rows are matched under store 0 instead of
            ' the line's own store.
            If .gintSyohnTenpoLock = 1 Then
                strSQL1 = strSQL1 & "  AND 0 = B.TENPO(+)"
            Else
                strSQL1 = strSQL1 & "  AND A.TENPO  = B.TENPO(+)"
            End If

            strSQL1 = strSQL1 & "  AND A.JAN    = B.CD(+)"
            strSQL1 = strSQL1 & "  AND A.KAISYA = C.KAISYA(+)"
            strSQL1 = strSQL1 & "  AND A.TENPO = C.CD(+)"
            strSQL1 = strSQL1 & "  AND A.KAISYA = D.KAISYA(+)"
            strSQL1 = strSQL1 & "  AND A.SIIRE = D.CD(+)"
            strSQL1 = strSQL1 & "  AND A.KAISYA = E.KAISYA(+)"
            strSQL1 = strSQL1 & "  AND A.BUMON  = E.CD(+)"
            strSQL1 = strSQL1 & "  AND A.KAISYA = F.KAISYA(+)"
            strSQL1 = strSQL1 & "  AND A.MAKER  = F.CD(+)"

        End With

        strSQL2 = ""
        ' The outer query groups by store, supplier and product code, sums quantity and takes MAX
        ' of the price and of each name. Rows are ordered only by store and supplier, so the
        ' product order inside a supplier is not fixed.
        strSQL2 = strSQL2 & "SELECT "
        strSQL2 = strSQL2 & " Z.TENPO      AS TENPO"
        strSQL2 = strSQL2 & ",Z.SIIRE      AS SIIRE"
        strSQL2 = strSQL2 & ",Z.JAN        AS JAN  "
        strSQL2 = strSQL2 & ",MAX(Z.UKINS) AS UKINS"
        strSQL2 = strSQL2 & ",SUM(Z.KOSU ) AS KOSU "

        strSQL2 = strSQL2 & ",MAX(Z.TENPO_NM)  AS TENPO_NM "
        strSQL2 = strSQL2 & ",MAX(Z.SIIRE_NM)  AS SIIRE_NM "
        strSQL2 = strSQL2 & ",MAX(Z.JAN_NM)    AS JAN_NM "
        strSQL2 = strSQL2 & ",MAX(Z.MAKER_NM)  AS MAKER_NM "

        strSQL2 = strSQL2 & " FROM (" & strSQL1 & " ) Z"
        strSQL2 = strSQL2 & " GROUP BY Z.TENPO, Z.SIIRE, Z.JAN "
        strSQL2 = strSQL2 & " ORDER BY TENPO, SIIRE "

        Return strSQL2

    End Function

    ' 機能      :   ＰＤＦファイル出力処理
    '
    ' 返り値    :   INTEGER
    '
    Private Function fncPDFFile_Out() As Integer

        Dim intFile As Integer

        '       PDFファイル出力処理
        gobjCommDB.mstrCSV_Write_Title = Replace(Replace(gHeaderTitle, "　", ""), " ", "") & "ＰＤＦ書出し"           ' PDF 書込みダイアログタイトル設定
        ' The PDF dialog always opens in the configured PDF folder; unlike CSV, there is no
        ' last-folder option.
        gobjCommDB.mstrCSV_Write_Path = gstrIniPDF_PATH                  ' PDF 書込みダイアログパス設定
        gobjCommDB.mstrCSV_Write_Name = Replace(Replace(gHeaderTitle, "　", ""), " ", "") & "_" & gstrPGMID & ".PDF"     ' PDF 書込みダイアログファイル名設定
        gobjCommDB.mstrCSV_Write_Filter = "PDFファイル(*.pdf)|*.PDF"         ' PDF 書込みダイアログフィルター名
        gobjCommDB.mstrCSV_Write_Filter_Chk = ".PDF"                        ' PDF 書込みダイアログフィルター
        ' Only asks for a file name. The chosen name is later read from mstrCSV_Write_File_Name by
        ' the Case 7 export.
        gobjCommDB.pfcCSV_Write_Main()                                      ' PDF ファイル名の取得

        intFile = gobjCommDB.mintCSV_Write_Status

        ' Status 0 shows message 29, 1 shows 21, 2 shows 23 (CSV uses 22 for this status), and any
        ' other value shows 20. The caller exports only on 0.
        Select Case intFile
            Case 0  ' 0:   ＯＫ
                With gobjCommDB
                    If .FncGET_MSG(29, 29) Then gFrmプリント範囲.CntFP.mcntFPstrMsg = .mstrMsg_1       'MSG取得
                End With
                gFrmプリント範囲.CntFP.cntsubFP_Disp(5)

            Case 1  ' 1:   キャンセル
                With gobjCommDB
                    If .FncGET_MSG(21, 21) Then gFrmプリント範囲.CntFP.mcntFPstrMsg = .mstrMsg_1      'MSG取得
                End With
                gFrmプリント範囲.CntFP.cntsubFP_Disp(5)

            Case 2  ' 2:   ファイル同名削除不能
                With gobjCommDB
                    If .FncGET_MSG(23, 23) Then gFrmプリント範囲.CntFP.mcntFPstrMsg = .mstrMsg_1      'MSG取得
                End With
                gFrmプリント範囲.CntFP.cntsubFP_Disp(5)

            Case Else  ' ファイルエラー（ファイル読み込み不能含む）
                With gobjCommDB
                    If .FncGET_MSG(20, 20) Then gFrmプリント範囲.CntFP.mcntFPstrMsg = .mstrMsg_1      'MSG取得
                End With
                gFrmプリント範囲.CntFP.cntsubFP_Disp(5)
        End Select
        Return intFile
    End Function

End Class
