' DI0208 の仕事ごとのテスト: プログラムを起動し、プリント範囲画面のボタンを押し、ダイアログに利用者のように答える
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class DI0208Tests
    Private Shared ReadOnly mstrBin As String = AppDomain.CurrentDomain.BaseDirectory
    Private Shared ReadOnly mstrWork As String = Path.Combine(Path.GetTempPath, "DI0208test")
    Private Shared ReadOnly mstrINI As String = Path.Combine(Application.StartupPath, "INI")
    Private Shared ReadOnly mstrIniText As String = File.ReadAllText(Path.Combine(mstrBin, "sql", "DI0208.xml"))
    Private Shared ReadOnly mqueUI As New Concurrent.BlockingCollection(Of Action)
    Private mstrAnswer As String = "OK"           ' 保存ダイアログへの答え
    Private mdocView As DataDynamics.ActiveReports.Document.Document

    Shared Sub New()
        Dim thdUI As New Threading.Thread(Sub()
                                              For Each a As Action In mqueUI.GetConsumingEnumerable
                                                  a()
                                              Next
                                          End Sub)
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
        File.WriteAllText(Path.Combine(mstrINI, "DI0208.xml"), mstrIniText.Replace("/tmp", mstrWork))
        File.Copy(Path.Combine(mstrBin, "INI", "MT0208_発注伝票.xml"), Path.Combine(mstrINI, "MT0208_発注伝票.xml"), True)
        gobjCommDB = Nothing
    End Sub

    Private Sub subSQL(ByVal strSQL As String)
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
                           Dim tmrAnswer As New Timer With {.Interval = 100}, tmrStep As New Timer With {.Interval = 100}
                           AddHandler tmrAnswer.Tick, AddressOf subAnswer
                           AddHandler tmrStep.Tick, Sub()
                                                        intTick += 1
                                                        If intTick > 600 Then exErr = New TimeoutException : blnClosed = True
                                                        If blnClosed Then Application.ExitThread() : Return
                                                        If blnBusy OrElse gFrmプリント範囲 Is Nothing OrElse Not gFrmプリント範囲.Visible Then Return
                                                        blnBusy = True
                                                        Try
                                                            If intStep < steps.Length Then steps(intStep)() Else If intStep = steps.Length Then fncPress(1)
                                                        Catch ex As Exception
                                                            exErr = ex
                                                            intStep = steps.Length - 1
                                                        End Try
                                                        intStep += 1
                                                        blnBusy = False
                                                    End Sub
                           Try
                               Dim frm As frmDI0208 = fncForm()
                               AddHandler frm.FormClosed, Sub() blnClosed = True
                               tmrAnswer.Start()
                               tmrStep.Start()
                               frm.Show()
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
        If exErr IsNot Nothing Then Throw New Exception("program run failed", exErr)
    End Sub

    ' 開いたダイアログに答える: プレビューは文書を控えて閉じ、保存ダイアログは mstrAnswer どおり、他は閉じる
    Private Sub subAnswer(ByVal sender As Object, ByVal e As EventArgs)
        For Each frm As Form In Application.OpenForms.Cast(Of Form).ToList
            If Not frm.Visible OrElse TypeOf frm Is frmDI0208 OrElse TypeOf frm Is frmTemplate Then Continue For
            If TypeOf frm Is frmView Then mdocView = CType(frm, frmView).Viewer1.Document
            Dim btn As IButtonControl = If(mstrAnswer = "OK", frm.AcceptButton, frm.CancelButton)
            If btn Is Nothing OrElse TypeOf frm Is frmView Then frm.Close() Else btn.PerformClick()
        Next
    End Sub

    Private Function fncPress(ByVal intKey As Integer) As String
        gFrmプリント範囲.CntFP.btnF(intKey).PerformClick()
        Return gFrmプリント範囲.CntFP.mcntFPstrMsg
    End Function

    Private Function fncCSV() As String()
        Return File.ReadAllLines(Path.Combine(mstrWork, "発注伝票_DI0208.csv"), Encoding.GetEncoding("Shift_JIS"))
    End Function

    Private Function fncLog() As String
        Return File.ReadAllText(Path.Combine(mstrWork, "DI0208.log"))
    End Function

    <Fact>
    Public Sub J1_J4_単独起動でプリント範囲画面が開きF1で両方閉じる()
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
        Assert.Equal(14, intShown)
        Assert.True(blnF5)
        Assert.False(blnF12)
        Assert.Empty(Application.OpenForms.Cast(Of Form))
    End Sub

    <Fact>
    Public Sub J2_設定かデータベースが無ければ共通開始は失敗する()
        Dim objCommDB As New clsCommDB.mclsCommDB With {.mstrPATH = Application.StartupPath, .mstrPGMID = "NONE"}
        Assert.False(objCommDB.pfc共通開始())
        File.Delete(Path.Combine(mstrWork, "DI0208.db"))
        objCommDB.mstrPGMID = gstrPGMID
        Assert.False(objCommDB.pfc共通開始())
    End Sub

    <Fact>
    Public Sub J3_呼び出し元の接続をそのまま使う()
        Dim objCommDB As New clsCommDB.mclsCommDB With {.mstrPATH = Application.StartupPath, .mstrPGMID = gstrPGMID}
        Assert.True(objCommDB.pfc共通開始())
        For Each fncForm As Func(Of frmDI0208) In {Function() New frmDI0208(objCommDB), Function() New frmDI0208(objCommDB, "")}
            gobjCommDB = Nothing
            subRun(fncForm)
            Assert.Same(objCommDB, gobjCommDB)
        Next
    End Sub
End Class
