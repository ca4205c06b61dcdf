'共通プリント範囲フォーム（画面定義XMLで項目・ファンクションキーを設定）
Public Class frmTemplate
    ''' <summary>
    ''' Indexed by item number (those in mint項目No, up to 20), not by screen row. Items the screen
    ''' XML lacks keep zero.
    ''' </summary>
    Public Structure udt項目Data
        Public mlngInitFrom As Long
        Public mlngInitTo As Long
    End Structure
    Public Structure udtSystmInfo
        Public mstrNM, mstrADDR1, mstrADDR2, mstrTEL, mstrFAX As String
    End Structure
    Public Class udt画面定義
        Public Xmlプリンター As String = ""
    End Class

    Public Event Frmプリント範囲_Out(ByVal e As Integer)

    Public mXml画面定義 As New udt画面定義
    Public gudt項目Data(20) As udt項目Data
    Public gudtSystmInfo As udtSystmInfo
    Public gintSyohnTenpoLock As Integer
    ''' <summary>
    ''' Run-time enable flags indexed by F key number. A caller can clear one and call
    ''' subFkey_Function to grey that key out.
    ''' </summary>
    Public Fkey(13) As Boolean
    '画面の行順の項目番号
    Private ReadOnly mint項目No() As Integer = {1, 3, 7, 11, 13, 14, 20}

    ''' <summary>
    ''' Queries through objCommDB.mcnnMate, so pfc共通開始 must have succeeded before this form is
    ''' built.
    ''' </summary>
    Public Sub New(ByVal objCommDB As clsCommDB.mclsCommDB, ByVal strPathINI As String)
        InitializeComponent()

        '画面定義読込み
        Dim xmlDoc As New XmlDocument
        xmlDoc.Load(strPathINI)
        Dim xmlRoot As XmlElement = xmlDoc.DocumentElement
        gHeaderTitle = xmlRoot("タイトル").InnerText
        CntHP.mcntHP_NAME(0) = gHeaderTitle
        mXml画面定義.Xmlプリンター = xmlRoot("プリンター").InnerText
        For i As Integer = 0 To 6
            Dim xmlItem As XmlElement = xmlRoot.SelectSingleNode("項目[@No='" & mint項目No(i) & "']")
            Dim txtFrom As TextBox = mtxt範囲(i * 2), txtTo As TextBox = mtxt範囲(i * 2 + 1)
            ' All three controls start hidden so a row with no 項目 element in the XML stays blank.
            txtFrom.Visible = False : txtTo.Visible = False : mlbl項目(i).Visible = False
            If xmlItem Is Nothing Then Continue For
            With gudt項目Data(mint項目No(i))
                ' 初期From and 初期To must be present and numeric, since GetAttribute gives an empty
                ' string for a missing attribute and CLng cannot convert it.
                .mlngInitFrom = CLng(xmlItem.GetAttribute("初期From"))
                .mlngInitTo = CLng(xmlItem.GetAttribute("初期To"))
                mlbl項目(i).Text = xmlItem.GetAttribute("名称")
                mlbl項目(i).Visible = True
                ' Only the exact value "1" shows a box. The label is shown for every defined item
                ' even when both boxes are hidden.
                txtFrom.Visible = xmlItem.GetAttribute("表示From") = "1"
                txtTo.Visible = xmlItem.GetAttribute("表示To") = "1"
                txtFrom.Text = fnc表示(.mlngInitFrom, xmlItem.GetAttribute("日付") = "1")
                txtTo.Text = fnc表示(.mlngInitTo, xmlItem.GetAttribute("日付") = "1")
            End With
        Next
        For Each xmlF As XmlElement In xmlRoot.SelectNodes("ファンクション")
            ' No must be 1 to 12, the only indexes for which CntFP creates buttons. The vbLf puts
            ' the name on a second line under "Fn".
            Dim intNo As Integer = CInt(xmlF.GetAttribute("No"))
            CntFP.btnF(intNo).Text = "F" & intNo & vbLf & xmlF.GetAttribute("名称")
            CntFP.mcntFPintF_FUNC(intNo) = xmlF.GetAttribute("有効") = "1"
        Next
        ' Clone gives Fkey its own array, so changing Fkey leaves the XML definition flags
        ' untouched.
        Fkey = CntFP.mcntFPintF_FUNC.Clone()

        'システム情報（会社名・住所・TEL・FAX）取得
        Dim strSQL As String = "SELECT NM, ADDR1, ADDR2, TEL, FAX, SYOHN_TENPO_LOCK FROM SYSTM WHERE KAISYA = :p0"
        Dim cmdSQL As New OracleClient.OracleCommand(strSQL, objCommDB.mcnnMate)
        cmdSQL.Parameters.Add(New OracleClient.OracleParameter("p0", objCommDB.Xml初期設定.Xml会社))
        Dim drdReader As OracleClient.OracleDataReader = cmdSQL.ExecuteReader
        ' With no SYSTM row for the company, the address fields stay Nothing and
        ' gintSyohnTenpoLock stays 0.
        If drdReader.Read Then
            With gudtSystmInfo
                .mstrNM = drdReader("NM").ToString
                .mstrADDR1 = drdReader("ADDR1").ToString
                .mstrADDR2 = drdReader("ADDR2").ToString
                .mstrTEL = drdReader("TEL").ToString
                .mstrFAX = drdReader("FAX").ToString
            End With
            gintSyohnTenpoLock = CInt(drdReader("SYOHN_TENPO_LOCK"))
        End If
        drdReader.Close()

        For i As Integer = 1 To 12
            ' Tag holds the button number set in CntFP. Clicks go through psbFkey押下 so they pass
            ' the same checks as the keyboard.
            AddHandler CntFP.btnF(i).Click, Sub(sender, e) psbFkey押下(sender.Tag)
        Next
        subFkey_Function()
    End Sub

    '日付項目は 0 / yyyy/MM/dd で表示
    Private Function fnc表示(ByVal lng値 As Long, ByVal bln日付 As Boolean) As String
        ' Example: a date item of 12345678 shows as 1234/56/78, zero shows as 0, and a non-date
        ' item shows the plain number.
        If bln日付 AndAlso lng値 <> 0 Then Return Format(lng値, "0000/00/00")
        Return lng値.ToString
    End Function

    'ファンクションボタンの表示・使用可否
    Public Sub subFkey_Function()
        For i As Integer = 1 To 12
            CntFP.btnF(i).Visible = CntFP.mcntFPintF_FUNC(i)
            ' A key defined in the XML stays visible but is disabled while its Fkey flag is False.
            CntFP.btnF(i).Enabled = CntFP.mcntFPintF_FUNC(i) And Fkey(i)
        Next
    End Sub

    '使用可能なファンクションなら呼出し元へ通知
    Public Sub psbFkey押下(ByVal intNo As Integer)
        If CntFP.mcntFPintF_FUNC(intNo) AndAlso Fkey(intNo) Then RaiseEvent Frmプリント範囲_Out(intNo)
    End Sub

    Private Sub frmTemplate_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode >= Keys.F1 AndAlso e.KeyCode <= Keys.F12 Then
            e.Handled = True
            ' Keys.F1 to Keys.F12 are consecutive values, so F1 gives 1 and F12 gives 12. Handled
            ' stops further handling of the key.
            psbFkey押下(e.KeyCode - Keys.F1 + 1)
        End If
    End Sub
End Class

'ヘッダー：(0)タイトル (1)プログラム名 (2)バージョン
Public Class CntHP
    Inherits Panel
    Public mcntHP_NAME(2) As String

    Public Sub New()
        Dock = DockStyle.Top : Height = 70 : BackColor = Color.LightSteelBlue
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Using fnt As New Font(Font.FontFamily, 18, FontStyle.Bold)
            e.Graphics.DrawString(mcntHP_NAME(0), fnt, Brushes.Black, 12, 10)
        End Using
        e.Graphics.DrawString(mcntHP_NAME(1) & "  " & mcntHP_NAME(2), Font, Brushes.Black, 14, 48)
    End Sub
End Class

'フッター：メッセージ、プログレスバー、F1～F12
Public Class CntFP
    Inherits Panel
    Public mcntFPstrMsg As String = ""
    Public mcntFPintPbar(1) As Integer
    Public mcntFPintF_FUNC(13) As Boolean
    Public btnF(12) As Button
    Private lblMsg As New Label, pbrBar As New ProgressBar

    Public Sub New()
        Dock = DockStyle.Bottom : Height = 78
        lblMsg.SetBounds(6, 6, 420, 18) : pbrBar.SetBounds(430, 4, 204, 18)
        Controls.Add(lblMsg) : Controls.Add(pbrBar)
        For i As Integer = 1 To 12
            btnF(i) = New Button With {.Tag = i, .Text = "F" & i}
            ' Buttons are 51 wide on a 53 step, so F1 starts at x 4, F2 at 57 and F12 at 587.
            btnF(i).SetBounds(i * 53 - 49, 28, 51, 46)
            Controls.Add(btnF(i))
        Next
    End Sub

    '5:メッセージ表示 6:プログレスバー表示
    Public Sub cntsubFP_Disp(ByVal intNo As Integer)
        Select Case intNo
            Case 5 : lblMsg.Text = mcntFPstrMsg
            Case 6
                ' Maximum is set first because a Value outside the range would throw. A negative
                ' maximum becomes 0 and the value is clamped, so 150 of 100 shows full.
                pbrBar.Maximum = Math.Max(mcntFPintPbar(0), 0)
                pbrBar.Value = Math.Min(Math.Max(mcntFPintPbar(1), 0), pbrBar.Maximum)
        End Select
    End Sub
End Class
