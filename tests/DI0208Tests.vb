' DI0208 の仕事ごとのテスト: プログラムを起動し、プリント範囲画面のボタンを押し、ダイアログに利用者のように答える
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class DI0208Tests
    Private Shared ReadOnly mstrBin As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' One fixed folder is shared by every test; this works only because the assembly attribute
    ''' above turns off parallel runs and the constructor wipes the folder before each test.
    ''' </summary>
    Private Shared ReadOnly mstrWork As String = Path.Combine(Path.GetTempPath, "DI0208test")
    Private Shared ReadOnly mstrINI As String = Path.Combine(Application.StartupPath, "INI")
    Private Shared ReadOnly mstrIniText As String = File.ReadAllText(Path.Combine(mstrBin, "sql", "DI0208.xml"))
    ''' <summary>
    ''' Work items for the single UI thread started in Shared Sub New; subRun posts one item and
    ''' blocks until it finishes, so all forms are created and pumped on that one thread.
    ''' </summary>
    Private Shared ReadOnly mqueUI As New Concurrent.BlockingCollection(Of Action)
    Private mstrAnswer As String = "OK"           ' 保存ダイアログへの答え
    ''' <summary>
    ''' Document of the last preview closed by subAnswer; tests read its pages after subRun returns.
    ''' </summary>
    Private mdocView As DataDynamics.ActiveReports.Document.Document

    Shared Sub New()
        Dim thdUI As New Threading.Thread(Sub()
                                              For Each a As Action In mqueUI.GetConsumingEnumerable
                                                  a()
                                              Next
                                          End Sub)
        ' A background thread does not keep the test host process alive once the tests end.
        thdUI.IsBackground = True
        thdUI.Start()
    End Sub

    ' テストごとに作業フォルダー、データベース、設定を作り直す
    Public Sub New()
        If Directory.Exists(mstrWork) Then Directory.Delete(mstrWork, True)
        Directory.CreateDirectory(mstrWork)
        subSQL(File.ReadAllText(Path.Combine(mstrBin, "sql", "schema.sql")) & File.ReadAllText(Path.Combine(mstrBin, "sql", "sample.sql")))
        ' 単独起動のプログラムは起動パス（テストではテストホストのフォルダー）の INI を読む
        Directory.CreateDirectory(mstrINI)
        ' The INI's /tmp paths are redirected to the work folder, which is where subSQL, fncCSV
        ' and fncLog later look for the database, CSV and log.
        File.WriteAllText(Path.Combine(mstrINI, "DI0208.xml"), mstrIniText.Replace("/tmp", mstrWork))
        File.Copy(Path.Combine(mstrBin, "INI", "MT0208_発注伝票.xml"), Path.Combine(mstrINI, "MT0208_発注伝票.xml"), True)
        ' Clears the shared DB object so a test's frmDI0208 never reuses the previous test's
        ' connection.
        gobjCommDB = Nothing
    End Sub

    Private Sub subSQL(ByVal strSQL As String)
        ' A separate connection is opened on each call, so a step can alter the database (for
        ' example DROP TABLE) while the program holds its own connection.
        Using cnn As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & mstrWork & "/DI0208.db")
            cnn.Open()
            Call New Mono.Data.Sqlite.SqliteCommand(strSQL, cnn).ExecuteNonQuery()
        End Using
    End Sub

    ' プログラムを起動し、プリント範囲画面が出たら手順を順に実行し、最後に F1 で閉じる
    Private Sub subRun(ByVal fncForm As Func(Of frmDI0208), ByVal ParamArray steps() As Action)
        Dim exErr As Exception = Nothing
        Using evtDone As New Threading.ManualResetEvent(False)
            mqueUI.Add(Sub()
                           Dim intStep As Integer = 0, intTick As Integer = 0, blnBusy As Boolean = False, blnClosed As Boolean = False
                           ' WinForms timers tick on the UI thread, so both handlers can touch
                           ' forms directly; 100 ms between ticks.
                           Dim tmrAnswer As New Timer With {.Interval = 100}, tmrStep As New Timer With {.Interval = 100}
                           AddHandler tmrAnswer.Tick, AddressOf subAnswer
                           AddHandler tmrStep.Tick, Sub()
                                                        intTick += 1
                                                        ' 600 ticks of 100 ms give about a minute before the
                                                        ' run is abandoned with a TimeoutException.
                                                        If intTick > 600 Then exErr = New TimeoutException : blnClosed = True
                                                        ' ExitThread ends the Application.Run loop below,
                                                        ' which lets the work item finish and signal
                                                        ' evtDone.
                                                        If blnClosed Then Application.ExitThread() : Return
                                                        ' blnBusy stops re-entry: a step that opens a modal
                                                        ' dialog runs a nested message loop in which this
                                                        ' timer keeps ticking, and the next step must wait
                                                        ' until subAnswer has closed that dialog.
                                                        If blnBusy OrElse gFrmプリント範囲 Is Nothing OrElse Not gFrmプリント範囲.Visible Then Return
                                                        blnBusy = True
                                                        Try
                                                            ' After the last step, F1 is pressed exactly once
                                                            ' (when intStep equals steps.Length); later ticks
                                                            ' only wait for FormClosed.
                                                            If intStep < steps.Length Then steps(intStep)() Else If intStep = steps.Length Then fncPress(1)
                                                        Catch ex As Exception
                                                            exErr = ex
                                                            ' On failure the remaining steps are skipped: with 3
                                                            ' steps and step 0 throwing, intStep becomes 2 and
                                                            ' then 3, so the next tick presses F1.
                                                            intStep = steps.Length - 1
                                                        End Try
                                                        intStep += 1
                                                        blnBusy = False
                                                    End Sub
                           Try
                               Dim frm As frmDI0208 = fncForm()
                               ' Closing sets blnClosed, and the next tick then exits the message
                               ' loop.
                               AddHandler frm.FormClosed, Sub() blnClosed = True
                               tmrAnswer.Start()
                               tmrStep.Start()
                               frm.Show()
                               ' The context has no main form, so closing frm does not stop the
                               ' loop by itself; only ExitThread does.
                               Application.Run(New ApplicationContext)
                           Catch ex As Exception
                               exErr = ex
                           End Try
                           tmrAnswer.Dispose()
                           tmrStep.Dispose()
                           evtDone.Set()
                       End Sub)
            evtDone.WaitOne()
        End Using
        ' The error from the UI thread is rethrown on the test thread, where the test framework
        ' can report it.
        If exErr IsNot Nothing Then Throw New Exception("program run failed", exErr)
    End Sub

    ' 開いたダイアログに答える: プレビューは文書を控えて閉じ、保存ダイアログは mstrAnswer どおり、他は閉じる
    Private Sub subAnswer(ByVal sender As Object, ByVal e As EventArgs)
        ' OpenForms is copied first because closing forms changes the collection during the loop.
        For Each frm As Form In Application.OpenForms.Cast(Of Form).ToList
            ' Hidden forms, the main form and frmTemplate forms are left alone; the steps and the
            ' final F1 deal with those.
            If Not frm.Visible OrElse TypeOf frm Is frmDI0208 OrElse TypeOf frm Is frmTemplate Then Continue For
            ' The preview's document is saved before the window closes so tests can inspect its
            ' pages afterwards.
            If TypeOf frm Is frmView Then mdocView = CType(frm, frmView).Viewer1.Document
            Dim btn As IButtonControl = If(mstrAnswer = "OK", frm.AcceptButton, frm.CancelButton)
            ' Previews, and dialogs without the chosen button, are closed directly instead of
            ' clicked.
            If btn Is Nothing OrElse TypeOf frm Is frmView Then frm.Close() Else btn.PerformClick()
        Next
    End Sub

    Private Function fncPress(ByVal intKey As Integer) As String
        gFrmプリント範囲.CntFP.btnF(intKey).PerformClick()
        ' Returns the message CntFP holds after the click, which tests compare with the expected
        ' texts.
        Return gFrmプリント範囲.CntFP.mcntFPstrMsg
    End Function

    Private Function fncCSV() As String()
        ' Read as Shift_JIS so that the half-width kana in the header compare equal to the
        ' assertions.
        Return File.ReadAllLines(Path.Combine(mstrWork, "発注伝票_DI0208.csv"), Encoding.GetEncoding("Shift_JIS"))
    End Function

    Private Function fncLog() As String
        Return File.ReadAllText(Path.Combine(mstrWork, "DI0208.log"))
    End Function

    <Fact>
    Public Sub 単独起動でプリント範囲画面が開きF1で両方閉じる()
        Dim strText As String = "", intShown As Integer, blnF12 As Boolean = True, blnF5 As Boolean
        subRun(Function() New frmDI0208,
               Sub()
                   With gFrmプリント範囲
                       strText = .Text
                       intShown = {.txt店舗From, .txt店舗To, .txt日付From, .txt日付To, .txt仕入先From, .txt仕入先To, .txt担当者From,
                                   .txt担当者To, .txt委託From, .txt委託To, .txtレポートFrom, .txtレポートTo, .txt年月日From, .txt年月日To}.Count(Function(t) t.Visible)
                       blnF5 = .CntFP.btnF(5).Enabled
                       blnF12 = .CntFP.btnF(12).Enabled
                   End With
               End Sub)
        Assert.Equal("DI0208 発注伝票", strText)
        ' All 14 range boxes, From and To for seven items, are expected to be visible.
        Assert.Equal(14, intShown)
        Assert.True(blnF5)
        Assert.False(blnF12)
        ' No form left open means the single F1 closed both the range screen and the main form.
        Assert.Empty(Application.OpenForms.Cast(Of Form))
    End Sub

    <Fact>
    Public Sub 設定かデータベースが無ければ共通開始は失敗する()
        Dim objCommDB As New clsCommDB.mclsCommDB With {.mstrPATH = Application.StartupPath, .mstrPGMID = "NONE"}
        ' A program ID with no INI makes the start fail.
        Assert.False(objCommDB.pfc共通開始())
        ' With the correct ID but the database file removed, opening the connection fails, so the
        ' start fails as well.
        File.Delete(Path.Combine(mstrWork, "DI0208.db"))
        objCommDB.mstrPGMID = gstrPGMID
        Assert.False(objCommDB.pfc共通開始())
    End Sub

    <Fact>
    Public Sub 呼び出し元の接続をそのまま使う()
        Dim objCommDB As New clsCommDB.mclsCommDB With {.mstrPATH = Application.StartupPath, .mstrPGMID = gstrPGMID}
        Assert.True(objCommDB.pfc共通開始())
        For Each fncForm As Func(Of frmDI0208) In {Function() New frmDI0208(objCommDB), Function() New frmDI0208(objCommDB, "")}
            gobjCommDB = Nothing
            subRun(fncForm)
            ' Each constructor given objCommDB is expected to keep that exact object as the shared
            ' one rather than building its own.
            Assert.Same(objCommDB, gobjCommDB)
        Next
    End Sub

    Private Shared Function fncTexts(ByVal objPage As DataDynamics.ActiveReports.Document.Page, ByVal strName As String) As String()
        ' Texts of every item with the given name on a page, in page order; an empty array when
        ' none exist.
        Return objPage.Items.Where(Function(c) c.Name = strName).Select(Function(c) c.Text).ToArray
    End Function

    <Fact>
    Public Sub 画面表示は店舗内の仕入先ごとにページを分けて集計する()
        ' F5 opens the preview, which subAnswer captures into mdocView and closes.
        subRun(Function() New frmDI0208, Sub() fncPress(5))
        Dim lstPages = mdocView.Pages
        ' Single throws unless each page carries exactly one supplier name.
        Assert.Equal({"山田食品", "佐藤商事", "鈴木物産", "鈴木物産", "山田食品", "佐藤商事"}, lstPages.Select(Function(p) fncTexts(p, "txtSIIRE_NM").Single))
        Assert.Equal({"本店", "本店", "本店", "本店", "駅前店", "駅前店"}, lstPages.Select(Function(p) fncTexts(p, "txtTENPO_NM").Single))
        ' 頁番号は 2 ページ以上の仕入先だけ
        Assert.Equal({"", "", "1", "2", "", ""}, lstPages.Select(Function(p) String.Join("", fncTexts(p, "txtPageNum"))))
        ' 行番号は仕入先見出しの後 1 から
        Assert.Equal({"1", "2"}, fncTexts(lstPages(0), "txtLINE"))
        Assert.Equal(Enumerable.Range(1, 10).Select(Function(i) i.ToString), fncTexts(lstPages(3), "txtLINE"))
        ' 同じ店舗・仕入先・商品は合計し、JAN 0 は部門が代わる。仕入先の数量合計は最後のページのフッター
        Assert.Contains("8", fncTexts(lstPages(0), "txtKOSU"))
        Assert.Contains("青果", fncTexts(lstPages(0), "txtJAN_NM"))
        Assert.Equal({"10"}, fncTexts(lstPages(0), "txtTKOSU"))
        Assert.Empty(fncTexts(lstPages(2), "txtTKOSU"))
        Assert.Equal({"820"}, fncTexts(lstPages(3), "txtTKOSU"))
        Assert.Equal({"株式会社サンプル商事"}, fncTexts(lstPages(4), "lblCompany"))
        Assert.Equal({"9999/99/99"}, fncTexts(lstPages(4), "txt発注日End"))
    End Sub

    <Fact>
    Public Sub 画面印刷は画面定義のプリンターへ出しログを書く()
        ' The files in this folder are counted before and after printing; a new file shows that
        ' the PDF printer named in the screen definition received the job.
        Dim strPDF As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")
        Directory.CreateDirectory(strPDF)
        Dim intBefore As Integer = Directory.GetFiles(strPDF).Length
        subRun(Function() New frmDI0208, Sub() fncPress(6))
        Assert.Contains("DI0208,発注伝票ＰＤＦ ,文書管理連番 :00000000,担当者 : 0", fncLog())
        ' Printing completes asynchronously, so the folder is polled for up to 60 × 500 ms, about
        ' 30 seconds.
        For i As Integer = 1 To 60
            If Directory.GetFiles(strPDF).Length > intBefore Then Exit For
            Threading.Thread.Sleep(500)
        Next
        Assert.True(Directory.GetFiles(strPDF).Length > intBefore)
        ' 未登録のプリンター名は通常使うプリンターに替わる
        Assert.Equal("PDF", fncCheckPrinter("PDF"))
        Assert.Equal(New Drawing.Printing.PrinterSettings().PrinterName, fncCheckPrinter("未登録プリンター"))
    End Sub

    Private Shared Sub subChattr(ByVal strFlag As String, ByVal strFile As String)
        ' chattr +i marks the file immutable, so the program cannot delete it; -i undoes this so
        ' later steps and cleanup can remove it.
        Diagnostics.Process.Start("chattr", strFlag & " """ & strFile & """").WaitForExit()
    End Sub

    ' 保存ダイアログの OK、キャンセル、削除できない同名ファイル、書けない名前（フォルダー）の順に押す
    Private Function fncDialogResults(ByVal intKey As Integer, ByVal strFile As String, ByVal subOK As Action) As List(Of String)
        Dim lstMsg As New List(Of String)
        subRun(Function() New frmDI0208,
               Sub()
                   lstMsg.Add(fncPress(intKey))
                   ' subOK runs right after the first press so it captures the file before the
                   ' later steps replace it.
                   subOK()
               End Sub,
               Sub()
                   mstrAnswer = "Cancel"
                   lstMsg.Add(fncPress(intKey))
                   mstrAnswer = "OK"
               End Sub,
               Sub()
                   subChattr("+i", strFile)
                   lstMsg.Add(fncPress(intKey))
                   subChattr("-i", strFile)
               End Sub,
               Sub()
                   File.Delete(strFile)
                   ' A folder with the file's name makes writing to that path fail, which drives
                   ' the file-error message.
                   Directory.CreateDirectory(strFile)
                   lstMsg.Add(fncPress(intKey))
               End Sub)
        Return lstMsg
    End Function

    <Fact>
    Public Sub ＰＤＦ書き出しは選んだファイルへ全ページを書く()
        Dim strFile As String = Path.Combine(mstrWork, "発注伝票_DI0208.PDF"), strPDF As String = ""
        ' ASCII decoding is enough to find the PDF header and page markers.
        Dim lstMsg = fncDialogResults(7, strFile, Sub() strPDF = File.ReadAllText(strFile, Encoding.ASCII))
        Assert.Equal({"ＰＤＦ書出し中です。", "キャンセルしました。", "同名のＰＤＦファイルが削除できません。", "ファイルエラーです。"}, lstMsg)
        Assert.StartsWith("%PDF", strPDF)
        ' Six page objects match the six preview pages checked in the display test.
        Assert.Equal(6, RegularExpressions.Regex.Matches(strPDF, "/Type\s*/Page\b").Count)
        Assert.Contains("文書管理連番", fncLog())
    End Sub

    <Fact>
    Public Sub ＣＳＶ書出しは見出しと抽出行を書く()
        Dim strFile As String = Path.Combine(mstrWork, "発注伝票_DI0208.csv"), strLines() As String = Nothing, strLast As String = ""
        Dim lstMsg = fncDialogResults(8, strFile, Sub()
                                                      strLines = fncCSV()
                                                      strLast = gstrIniCSV_WRITE_PATHLast
                                                  End Sub)
        Assert.Equal({"ＣＳＶ書出しが終了しました。", "キャンセルしました。", "同名のＣＳＶファイルが削除できません。", "ファイルエラーです。"}, lstMsg)
        Assert.Equal("発注伝票(DI0208)", strLines(0))
        Assert.Equal("区分ｺｰﾄﾞ,店舗ｺｰﾄﾞ,店舗名称,仕入先ｺｰﾄﾞ,仕入先名称,伝票日付,伝票番号,伝票行番号,商品ｺｰﾄﾞ,メーカー名称,商品名,数量,定価,備考", strLines(1))
        ' A title line and a header line, followed by 47 data rows, the same 47 the full default
        ' range gives in the range test.
        Assert.Equal(2 + 47, strLines.Length)
        Assert.Contains(",1,本店,10,山田食品,,,,4901,緑園乳業,緑茶 本店,8,140,,", strLines)
        Assert.Contains(",1,本店,20,佐藤商事,,,,4999, ,,6,0,,", strLines)
        ' The folder of the last write is remembered as the work folder.
        Assert.Equal(mstrWork, strLast)
        ' 書けないファイルへの一行書込みは False
        gobjCommDB.mstrCSV_Write_File_Name = Path.Combine(mstrWork, "無い", "x.csv")
        Assert.False(gobjCommDB.pfcCSV_Write_Item(gstrPGMID, False, "x"))
    End Sub

    <Fact>
    Public Sub 該当なしと抽出失敗は該当データなしを出す()
        Dim strNone As String = "", strFail As String = ""
        subRun(Function() New frmDI0208,
               Sub()
                   ' A store code outside every sample store yields no rows, so no CSV is written.
                   gFrmプリント範囲.txt店舗From.Text = "8000"
                   strNone = fncPress(8)
               End Sub,
               Sub()
                   ' Dropping the table makes the SELECT fail; the same no-data message is
                   ' expected, with the error recorded in the log.
                   subSQL("DROP TABLE HACYU")
                   strFail = fncPress(5)
               End Sub)
        Assert.Equal("該当データはありません。", strNone)
        Assert.Equal("該当データはありません。", strFail)
        Assert.False(File.Exists(Path.Combine(mstrWork, "発注伝票_DI0208.csv")))
        Assert.Contains("DI0208 ERR SELECT", fncLog())
    End Sub

    ' 範囲を一つ指定して F8 を押し、書き出された明細行を返す（範囲は元に戻す）
    Private Function fncRows(ByVal txtFrom As TextBox, ByVal txtTo As TextBox, ByVal strFrom As String, ByVal strTo As String) As String()
        ' The old values are restored so each later call in the same run starts from the default
        ' ranges.
        Dim strOld() As String = {txtFrom.Text, txtTo.Text}
        txtFrom.Text = strFrom
        txtTo.Text = strTo
        fncPress(8)
        txtFrom.Text = strOld(0)
        txtTo.Text = strOld(1)
        ' Skip(2) drops the title and header lines, leaving only the detail rows.
        Return fncCSV().Skip(2).ToArray
    End Function

    <Fact>
    Public Sub 範囲の指定と商品マスタの結合()
        Dim lstCount As New List(Of Integer), str駅前緑茶 As New List(Of String)
        subRun(Function() New frmDI0208,
               Sub()
                   With gFrmプリント範囲
                       ' Passing the current texts keeps the default full range, which yields
                       ' every row.
                       lstCount.Add(fncRows(.txt店舗From, .txt店舗To, .txt店舗From.Text, .txt店舗To.Text).Length)
                       lstCount.Add(fncRows(.txt店舗From, .txt店舗To, "2", "2").Length)
                       lstCount.Add(fncRows(.txt日付From, .txt日付To, "2026/12/01", "2026/12/02").Length)
                       lstCount.Add(fncRows(.txt仕入先From, .txt仕入先To, "20", "30").Length)
                       lstCount.Add(fncRows(.txt担当者From, .txt担当者To, "200", "200").Length)
                       lstCount.Add(fncRows(.txt委託From, .txt委託To, "1", "1").Length)
                       lstCount.Add(fncRows(.txtレポートFrom, .txtレポートTo, "1001", "1002").Length)
                       lstCount.Add(fncRows(.txt年月日From, .txt年月日To, "2026/12/17", "2026/12/17").Length)
                       ' 初期値の From と To が同じ項目は From との一致
                       .gudt項目Data(7).mlngInitTo = 0
                       lstCount.Add(fncRows(.txt仕入先From, .txt仕入先To, "20", "999999").Length)
                       .gudt項目Data(7).mlngInitTo = 999999
                       For Each intLock As Integer In {0, 1}
                           ' The two expected lines below show the effect: with 0 the 駅前店 row gets
                           ' no product name and price 0, with 1 it gets 緑茶 and 150.
                           .gintSyohnTenpoLock = intLock
                           str駅前緑茶.Add(fncRows(.txt店舗From, .txt店舗To, "2", "2").Single(Function(l) l.Contains(",山田食品,,,,4901,")))
                       Next
                   End With
               End Sub)
        ' One count per fncRows call, in call order; the first, 47, is the full default range.
        Assert.Equal({47, 4, 2, 43, 3, 2, 2, 40, 3}, lstCount)
        Assert.Equal({",2,駅前店,10,山田食品,,,,4901,緑園乳業,,10,0,,", ",2,駅前店,10,山田食品,,,,4901,緑園乳業,緑茶,10,150,,"}, str駅前緑茶)
    End Sub
End Class
