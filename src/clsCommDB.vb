'   共通クラス（データベース接続・初期設定・メッセージ・ファイル書込み・ログ）
Namespace clsCommDB

    '   初期設定ファイル（INI\プログラムID.xml）の内容
    <Serialization.XmlRoot("初期設定")>
    Public Class clsXml初期設定
        ''' <summary>
        ''' XmlSerializer fills each public field from the child element of 初期設定 with the same name.
        ''' An element missing from the file leaves the field at its type default, so 0, Nothing or
        ''' False.
        ''' </summary>
        Public Xml会社, Xml店舗, Xml端末, Xml複数起動 As Integer
        Public Xml名称, Xml端末名称, Xmlオラクル As String
        Public Xml担当者 As Long
        Public XmlCSV_READ_PATH, XmlCSV_READ_PATHLast, XmlCSV_WRITE_PATH, XmlCSV_WRITE_PATHLast As String
        Public XmlCSV_READ_Last, XmlCSV_WRITE_Last As Integer
        Public XmlEXCEL_PATH, XmlPDF_PATH, XmlLOG_PATH, XmlLOG, Xmlプリンター As String
        Public Xml端末Level, Xml担当Level, XmlメンテMode, XmlSuperPassWord, XmlPrintNo As Integer
        Public Xml実行チェック As Boolean
        Public Xml検索, Xml処理店舗, Xml週開始曜日, Xml合計検証, Xml複数実行, Xml履歴実行 As Integer
        Public XmlMATE, Xml発仕分配, Xml伝票変更Pass, Xml伝票削除Pass, Xml下代表示 As Integer
    End Class

    ''' <summary>
    ''' Callers set mstrPATH and mstrPGMID, then call pfc共通開始. FncGET_MSG needs the connection it
    ''' opens and psbログ出力 needs the settings it loads, so neither works before it succeeds.
    ''' </summary>
    Public Class mclsCommDB
        Public mstrPATH As String                       '   起動パス
        Public mstrPGMID As String                      '   プログラムID
        Public Xml初期設定 As clsXml初期設定
        Public mcnnMate As OracleClient.OracleConnection
        Public mstrMsg_1 As String
        Public mintPrintSEQ_999 As Integer              '   文書管理連番

        '   ファイル書込みダイアログ（入力）
        Public mstrCSV_Write_Title, mstrCSV_Write_Path, mstrCSV_Write_Name, mstrCSV_Write_Filter, mstrCSV_Write_Filter_Chk As String
        '   ファイル書込みダイアログ（結果） 0:OK 1:キャンセル 2:同名ファイル削除不能 その他:ファイルエラー
        Public mstrCSV_Write_File_Name As String
        Public mintCSV_Write_Status As Integer

        '   機能      :   共通開始（初期設定読込み・データベース接続）
        '   返り値    :   True 成功 / False 失敗
        Public Function pfc共通開始() As Boolean
            Try
                ' With mstrPATH P and mstrPGMID DI0208 the settings come from P\INI\DI0208.xml,
                ' and that file's Xmlオラクル field becomes the connection string.
                Using srdINI As New StreamReader(mstrPATH & "\INI\" & mstrPGMID & ".xml")
                    Xml初期設定 = New Serialization.XmlSerializer(GetType(clsXml初期設定)).Deserialize(srdINI)
                End Using
                mcnnMate = New OracleClient.OracleConnection(Xml初期設定.Xmlオラクル)
                mcnnMate.Open()
                Return True
            Catch ex As Exception
                ' Any exception, such as a missing file, bad XML or a refused connection, only
                ' gives False. When Open fails, the settings are already loaded and mcnnMate holds
                ' an unopened connection.
                Return False
            End Try
        End Function

        '   機能      :   メッセージ取得（メッセージ番号 intFrom～intTo の最初を mstrMsg_1 へ）
        Public Function FncGET_MSG(ByVal intFrom As Integer, ByVal intTo As Integer) As Boolean
            ' BETWEEN includes both ends and ORDER BY NO makes the lowest number in the range win:
            ' with messages 120 and 150, FncGET_MSG(100, 199) puts the text of 120 in mstrMsg_1.
            ' With no match it returns False and mstrMsg_1 keeps its old text.
            Dim cmdSQL As New OracleClient.OracleCommand("SELECT MSG FROM MSG WHERE NO BETWEEN :p0 AND :p1 ORDER BY NO", mcnnMate)
            cmdSQL.Parameters.Add(New OracleClient.OracleParameter("p0", intFrom))
            cmdSQL.Parameters.Add(New OracleClient.OracleParameter("p1", intTo))
            Using drdMsg As OracleClient.OracleDataReader = cmdSQL.ExecuteReader
                If drdMsg.Read Then
                    mstrMsg_1 = drdMsg("MSG").ToString
                    Return True
                End If
            End Using
            Return False
        End Function

        '   機能      :   書込みファイル名取得ダイアログ
        Public Sub pfcCSV_Write_Main()
            Dim dlgSave As New SaveFileDialog
            dlgSave.Title = mstrCSV_Write_Title
            dlgSave.InitialDirectory = mstrCSV_Write_Path
            dlgSave.FileName = mstrCSV_Write_Name
            dlgSave.Filter = mstrCSV_Write_Filter
            ' Overwrite is not asked because an existing file of that name is deleted below
            ' anyway.
            dlgSave.OverwritePrompt = False
            If dlgSave.ShowDialog() <> DialogResult.OK Then
                mintCSV_Write_Status = 1
                Exit Sub
            End If
            mstrCSV_Write_File_Name = dlgSave.FileName
            ' Only the chosen name is upper-cased, so mstrCSV_Write_Filter_Chk must be given in
            ' upper case: with ".CSV", "list.csv" is kept and "list" becomes "list.CSV".
            If Not mstrCSV_Write_File_Name.ToUpper.EndsWith(mstrCSV_Write_Filter_Chk) Then mstrCSV_Write_File_Name &= mstrCSV_Write_Filter_Chk
            mstrCSV_Write_Path = Path.GetDirectoryName(mstrCSV_Write_File_Name)
            Try
                If File.Exists(mstrCSV_Write_File_Name) Then File.Delete(mstrCSV_Write_File_Name)
            Catch ex As Exception
                mintCSV_Write_Status = 2
                Exit Sub
            End Try
            Try
                ' The empty file is created and its handle closed at once, so pfcCSV_Write_Item
                ' can reopen it by name.
                File.Create(mstrCSV_Write_File_Name).Close()
                mintCSV_Write_Status = 0
            Catch ex As Exception
                mintCSV_Write_Status = 9
            End Try
        End Sub

        '   機能      :   ファイル一行書込み（blnAppend False:新規 True:追加、Shift_JIS）
        Public Function pfcCSV_Write_Item(ByVal strPGMID As String, ByVal blnAppend As Boolean, ByVal strDat As String) As Boolean
            Try
                ' Each call opens the file, writes one line and closes it. Pass blnAppend False
                ' for the first line to truncate, and True for the rest.
                Using swrCSV As New StreamWriter(mstrCSV_Write_File_Name, blnAppend, Encoding.GetEncoding("Shift_JIS"))
                    ' Trailing CR and LF are stripped so each call adds exactly one line break:
                    ' "a,b" & vbCrLf is written as "a,b" plus one new line.
                    swrCSV.WriteLine(strDat.TrimEnd(ControlChars.Cr, ControlChars.Lf))
                End Using
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        '   機能      :   ログ出力
        Public Sub psbログ出力(ByVal strText As String)
            ' There is no Try here: Xml初期設定 must already be loaded, and a bad log path throws to
            ' the caller. AppendAllText creates the file when it is missing.
            File.AppendAllText(Path.Combine(Xml初期設定.XmlLOG_PATH, Xml初期設定.XmlLOG), Format(Now, "yyyy/MM/dd HH:mm:ss") & " " & strText & vbCrLf)
        End Sub

        '   機能      :   エラーログ出力（プログラムIDと実行SQL）
        Public Sub psbログ出力ERR(ByVal strPGMID As String, ByVal strSQL As String)
            psbログ出力(strPGMID & " ERR " & strSQL)
        End Sub
    End Class
End Namespace
