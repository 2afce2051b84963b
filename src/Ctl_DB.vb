Imports System.Data.SQLite
Imports System.Globalization
Imports System.IO


''' <summary>
''' Wraps a password-protected SQLite database for the forms of the program. Every query, update and
''' transaction builds its connection string by appending "Password=" plus DB_Password to the string
''' given to the constructor, so that string must end ready for another key, for example with ";".
''' Read helpers fill DataTables through SQLiteDataAdapter and write helpers run ExecuteNonQuery;
''' most failures go to db_error, which appends a text log, and the helper returns False or a
''' fallback number instead of throwing. Higher-level routines build on these: check_kakutei and
''' ID_touroku call syutoku and UpdateData, and merukari_DB_save joins UPDATE statements into one
''' string for DB_Transaction. DB_sinnki and DB_pass_henkou open without the password in the string
''' and set keys through the connection API instead.
''' </summary>
Public Class Ctl_DB
#Region "メソッド"
    Private _connectionstr As String
    Private _ctl_str As New Ctl_Str

    ''' <summary>
    ''' Derived once per instance from Ctl_Str output and shared by every connection the class
    ''' opens; VB runs field initializers in declaration order, so _ctl_str must stay declared above
    ''' this line or the call would hit Nothing.
    ''' </summary>
    Private DB_Password As String = _ctl_str.angouka(_ctl_str.Reg_to_Key & _ctl_str.Reg_to_Key, "ee5lMl2CWBoC")

    Public Sub New(ByVal connectionstr As String)
        _connectionstr = connectionstr
    End Sub

    '---- オーバーロード ------------------

    ''' <summary>
    ''' データテーブルを引数にする
    ''' </summary>
    ''' <param name="Data_Tabel">参照するデーターテーブル</param>
    ''' <param name="strSQL">SQLコマンド</param>
    ''' <returns></returns>
    Public Function syutoku(ByVal Data_Tabel As DataTable, ByVal strSQL As String) As Boolean
        ' The adapter opens and closes its own connection during Fill. Errors are logged and
        ' turned into False, so a caller that ignores the result just sees whatever rows the table
        ' holds.
        Dim da As SQLiteDataAdapter = New SQLiteDataAdapter(strSQL, _connectionstr & "Password=" & DB_Password & ";")
        Try
            da.Fill(Data_Tabel)
            Return True
        Catch ex As Exception
            db_error(ex.ToString, strSQL)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' データセットを引数にする場合
    ''' </summary>
    ''' <param name="ds">参照するデータセット</param>
    ''' <param name="strDataTable">テーブル名</param>
    ''' <param name="strSQL">SQLコマンド</param>
    ''' <returns></returns>
    Public Function syutoku(ByVal ds As DataSet, ByVal strDataTable As String, ByVal strSQL As String) As Boolean
        ' Same as the DataTable overload, but rows go into the named table of ds, which Fill
        ' creates when the DataSet does not yet have it.
        Dim da As SQLiteDataAdapter = New SQLiteDataAdapter(strSQL, _connectionstr & "Password=" & DB_Password & ";")
        Try
            da.Fill(ds, strDataTable)
            Return True
        Catch ex As Exception
            db_error(ex.ToString, strSQL)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' データテーブルを引数にし、DataAdapterも引数にする
    ''' </summary>
    ''' <param name="Data_Tabel">参照するデーターテーブル</param>
    ''' <param name="strSQL">SQLコマンド</param>
    ''' <returns></returns>
    Public Function syutoku(ByVal Data_Tabel As DataTable, ByRef da As SQLiteDataAdapter, strSQL As String) As Boolean
        ' da is handed back through ByRef so the caller can later push grid edits with da.Update;
        ' the command builder attached on the next line supplies the INSERT, UPDATE and DELETE
        ' commands for that, which needs the SELECT to include the table's primary key.
        da = New SQLiteDataAdapter(strSQL, _connectionstr & "Password=" & DB_Password & ";")
        Dim cb As New SQLiteCommandBuilder(da)
        Try
            da.Fill(Data_Tabel)
            Return True
        Catch ex As Exception
            db_error(ex.ToString, strSQL)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 更新クエリ(DBにデータを追加する場合）
    ''' </summary>
    ''' <param name="strSQL">更新クエリ</param>
    ''' <returns>正常終了：true,データ追記失敗:False </returns>
    Public Function UpdateData(ByVal strSQL As String) As Boolean
        ' A fresh connection per call; the Using blocks dispose it even when Return runs inside
        ' the Try.
        Using conn As New SQLiteConnection(_connectionstr & "Password=" & DB_Password & ";")
            Using comm As New SQLiteCommand(strSQL, conn)
                Try
                    conn.Open()
                    comm.ExecuteNonQuery()
                    Return True
                Catch ex As Exception
                    db_error(ex.ToString, strSQL)
                    Return False
                End Try
            End Using
        End Using
    End Function
    ''' <summary>
    ''' 更新クエリ(DBが既にデータがている場合 1列目がすでに主キー設定してある）
    ''' </summary>
    ''' <param name="strSQL">更新クエリ</param>
    ''' <returns>正常終了：true,データ追記失敗:False </returns>
    Public Function UpdateData(ByVal strSQL As String, ByVal ero_kaihi As Boolean) As Boolean
        ' When ero_kaihi is True every exception, including a failed Open, is reported as success
        ' and not logged, so for example an INSERT that collides with an existing first-column key
        ' still returns True.
        Using conn As New SQLiteConnection(_connectionstr & "Password=" & DB_Password & ";")
            Using comm As New SQLiteCommand(strSQL, conn)
                Try
                    conn.Open()
                    comm.ExecuteNonQuery()
                    Return True
                Catch ex As Exception
                    If ero_kaihi Then
                        Return True
                    End If
                    db_error(ex.ToString, strSQL)
                    Return False
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' DB初期化(パスワードのみ設定する）
    ''' </summary>
    Public Function DB_sinnki() As Boolean
        ' No password is in this connection string, so this only opens a file without a key;
        ' ChangePassword then keys it with DB_Password, after which only the password-bearing
        ' connection strings used elsewhere can open it. Failures here are not logged.
        Using conn As New SQLiteConnection(_connectionstr)
            Try
                'データベース開く
                conn.Open()
                Try
                    'パスワード設定
                    conn.ChangePassword(DB_Password)
                Catch ex As Exception
                    Return False
                End Try
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Using

    End Function

    ''' <summary>
    ''' DBのパスワードを変更する
    ''' 変更後のパスワードを引数にし、
    ''' 変更前のパスワードは引数にない場合。
    ''' </summary>
    ''' <returns></returns>
    Public Function DB_pass_henkou(ByVal new_pass As String) As Boolean
        ' Nothing also compares equal to "" in VB, so both an empty and a missing new password are
        ' rejected before the file is touched.
        If new_pass = "" Then
            Return False
        End If

        ' SetPassword supplies the current key (DB_Password) before Open, and ChangePassword
        ' re-keys the file to new_pass. DB_Password itself is not changed, so the other methods
        ' keep using the value derived at construction.
        Using conn As New SQLiteConnection(_connectionstr)
            'データベース開く前にDBにパスワード設定
            conn.SetPassword(DB_Password)
            Dim strErr As String
            Try
                'データベース開く
                conn.Open()
                Try
                    'パスワード設定
                    conn.ChangePassword(new_pass)
                Catch ex As Exception
                    strErr = ex.ToString
                    ' The second argument to db_error is only a fixed label here, not SQL; 114
                    ' marks a ChangePassword failure and 115 an Open failure.
                    db_error(strErr, "エラー箇所 114 DBパスワード変更SQL文無し")
                    Return False
                End Try
                Return True
            Catch ex As Exception
                strErr = ex.ToString
                db_error(strErr, "エラー箇所 115 DBパスワード変更SQL文無し")
                Return False
            End Try
        End Using
    End Function

    ''' <summary>
    ''' 変更前のパスワードと、変更後のパスワード二つを引数にする
    ''' </summary>
    ''' <param name="kyuu_pass"></param>
    ''' <param name="new_pass"></param>
    ''' <returns></returns>
    Public Function DB_pass_henkou(ByVal kyuu_pass As String, ByVal new_pass As String) As Boolean
        If new_pass = "" Then
            Return False
        End If

        ' Same flow as the one-argument overload, but the current key comes from kyuu_pass, so it
        ' can re-key a file whose password differs from DB_Password; labels 85 and 86 separate
        ' ChangePassword and Open failures.
        Using conn As New SQLiteConnection(_connectionstr)
            'データベース開く前にDBにパスワード設定
            conn.SetPassword(kyuu_pass)
            Dim strErr As String
            Try
                'データベース開く
                conn.Open()
                Try
                    'パスワード設定
                    conn.ChangePassword(new_pass)
                Catch ex As Exception
                    strErr = ex.ToString
                    db_error(strErr, "エラー箇所 85 DBパスワード変更SQL文無し")
                    Return False
                End Try
                Return True
            Catch ex As Exception
                strErr = ex.ToString
                db_error(strErr, "エラー箇所 86 DBパスワード変更SQL文無し")
                Return False
            End Try
        End Using
    End Function

    ''' <summary>
    ''' テーブルの最後のレコードの主キーを取得。
    ''' </summary>
    ''' <param name="table_mei">テーブル名</param>
    ''' <returns>int　主キーの値。エラーの場合は 0 を返す</returns>
    Public Function last_rec_no(ByVal table_mei As String) As Integer
        Dim Str_sql, err_str As String
        Dim dt As New DataTable
        'SQLite : ORDER BYとLIMITを組み合わせて使う！パラメータのサンプル
        Str_sql = "SELECT * FROM " & table_mei & " ORDER BY rowid DESC LIMIT 1;"
        Dim da As New SQLiteDataAdapter(Str_sql, _connectionstr & "Password=" & DB_Password & ";")
        Try
            da.Fill(dt)
        Catch ex As Exception
            err_str = ex.ToString
            db_error(err_str, "エラー箇所 117 主キーリターン箇所SQL文無し")
            'データベースとの接続に失敗しました
            MessageBox.Show("データベースエラー 117")
            Return 0
        End Try
        Dim no As Integer
        Try
            no = Int32.Parse(dt.Rows(0).Item(0).ToString)
        Catch ex As Exception
            err_str = ex.ToString
            db_error(err_str, "エラー箇所 118 主キーリターン箇所SQL文無し")
            MessageBox.Show("データベースエラー 118")
            Return 0
        End Try
        Return no
    End Function

    ''' <summary>
    ''' テーブルから、選択した列の中で最も大きな値を返す
    ''' </summary>
    ''' <param name="table_mei">テーブル名</param>
    ''' <param name="karamu">列名を指定</param>
    ''' <returns>On Error Return 1 </returns>
    Public Function max_int(ByVal table_mei As String, ByVal karamu As String) As Integer
        Dim Str_sql As String
        Dim dt As New DataTable
        ' MAX over an empty table still yields one row holding NULL; its ToString is not a number,
        ' so Parse fails and 1 is returned. A query error also returns 1, so a result of 1 can
        ' mean a real maximum of 1, an empty table or a failure.
        Str_sql = "SELECT MAX(" & karamu & ") FROM " & table_mei
        Dim da As New SQLiteDataAdapter(Str_sql, _connectionstr & "Password=" & DB_Password & ";")
        Try
            da.Fill(dt)
        Catch ex As Exception
            Return 1
        End Try
        Dim no As Integer
        Try
            no = Int32.Parse(dt.Rows(0).Item(0).ToString)
        Catch ex As Exception
            Return 1
        End Try
        Return no
    End Function

    ''' <summary>
    ''' 指定した対象の列を読み取り専用にする
    ''' </summary>
    ''' <param name="dgv">対象のグリッドビュー</param>
    ''' <param name="hedda_mei">カンマ区切りの列名一覧</param>
    Public Sub list_rerd_only(ByVal dgv As DataGridView, ByVal hedda_mei As String)
        Dim ctl_str As New Ctl_Str
        Try
            ' Columns are editable only when Ctl_Str.gaitou_moji accepts their header against the
            ' hedda_mei list, and every other column becomes read-only. Any exception is
            ' swallowed, so columns already processed keep their new setting.
            For retu_num As Integer = 0 To dgv.ColumnCount - 1
                Dim hed_moji As String = dgv.Columns.Item(retu_num).HeaderText
                If ctl_str.gaitou_moji(hedda_mei, hed_moji) Then
                    dgv.Columns.Item(retu_num).ReadOnly = False
                Else
                    dgv.Columns.Item(retu_num).ReadOnly = True
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' 発生したエラーログとSQL文をログファイルを作成し書き込む
    ''' </summary>
    ''' <param name="sql">エラーが発生したSQL文</param>
    ''' <param name="ex">エラーの内容</param>
    Private Sub db_error(ByRef ex As String, ByVal sql As String)
        Dim dt As DateTime = DateTime.Now '現在のエラー時刻取得
        Dim moji As String
        moji = "データベース接続時にエラーが発生しました。　ソフトウェア管理者へ問い合わせをする場合は、" & vbCrLf & _
               "このテキストファイルをメール添付で送ると、問題の解決が早くなります。" & vbCrLf & vbCrLf & vbCrLf & _
                ex
        ' The current culture formats the time; replacing "/" and ":" makes it usable as a file
        ' name, so a value shaped like yyyy/MM/dd H:mm:ss becomes yyyy_MM_dd H_mm_ss. Errors
        ' within the same second share one file because the writer appends.
        Dim err_str As String = dt.ToString
        err_str = err_str.Replace("/", "_")
        err_str = err_str.Replace(":", "_")
        'エラー時刻とバージョン取得
        moji = moji & vbCrLf & "[エラー時刻] " & err_str & "[ver:ヤフオク出品CS " & My.Settings.ver & "]" & vbCrLf
        moji = moji & "-------- SQL文 --------" & vbCrLf
        moji = moji & sql & vbCrLf
        moji = moji & "-----------------------"
        ' CreateDirectory does nothing when the folder already exists, so it is called on every
        ' log write.
        System.IO.Directory.CreateDirectory(fmMain.exe_iti & "\error_log\")     '指定されたディレクトリが存在しない場合は作成する
        Dim file_name As String = fmMain.exe_iti & "\error_log\" & err_str & ".txt" 'フォルダ名＋ファイル名

        ' The log is written as Shift_JIS text in append mode.
        Dim myS As New StreamWriter(file_name, True, System.Text.Encoding.GetEncoding("shift_jis"))
        myS.Write(moji)
        myS.Close()
    End Sub

    ''' <summary>
    ''' スタート画面にてサイト選択された際にその選択されたサイトに登録されているIDをDBより抽出してコンボに登録を行う
    ''' </summary>
    ''' <param name="cmb"></param>
    ''' <param name="site"></param>
    Public Sub DBID_to_cmb(ByRef cmb As ComboBox, ByVal site As Integer)
        Dim sql, site_str As String
        ' Site codes 1 to 4 and 6 each pick their own stored site name. Codes 5 and 8 reuse code
        ' 1's name: 5 first adds an "all IDs" entry, and 8 prefixes every account with "[I]". Code
        ' 7 returns without touching the combo.
        Select Case site
            Case 1
                site_str = "ヤフー"
            Case 2
                site_str = "モバオク"
            Case 3
                site_str = "楽天"
            Case 4
                site_str = "amazon"
            Case 5
                site_str = "ヤフー"
                cmb.Items.Add("すべてのIDを表示")
            Case 6
                site_str = "メルカリ"
            Case 8
                site_str = "ヤフー"
            Case 7
                Exit Sub
        End Select
        sql = "SELECT * FROM Tログイン情報 WHERE サイト名='" & site_str & "'"
        Dim dt As New DataTable
        syutoku(dt, sql)
        For i As Integer = 0 To dt.Rows.Count - 1
            If site = 8 Then
                cmb.Items.Add("[I]" & dt.Rows(i).Item("アカウント名").ToString)
            Else
                cmb.Items.Add(dt.Rows(i).Item("アカウント名").ToString)
            End If
        Next
        ' Setting SelectedIndex to 0 throws when the combo has no items, so the Catch adds a
        ' placeholder entry and selects it. Items are added to whatever the combo already holds,
        ' and it is not cleared first.
        Try
            cmb.SelectedIndex = 0
        Catch ex As Exception
            cmb.Items.Add("未登録")
            cmb.SelectedIndex = 0
        End Try
    End Sub

    ''' <summary>
    ''' グリッドビューの「☑」を見て、チェックが入っている行を抽出してDBに対し一括取消しをする
    ''' </summary>
    ''' <param name="dgv">対象となるデータグリッドビュー</param>
    ''' <param name="table_mei">対象のテーブル名</param>
    ''' <returns>True:成功 False:失敗</returns>
    Public Function check_kakutei(ByVal dgv As DataGridView, ByVal table_mei As String) As Boolean
        ' 9999 is the "not found" marker; if several headers read "☑", the last one wins.
        Dim check_col_index As Integer = 9999
        For chk As Integer = 0 To dgv.ColumnCount - 1
            If dgv.Columns(chk).HeaderCell.Value.ToString = "☑" Then
                check_col_index = chk
            End If
        Next
        If check_col_index = 9999 Then
            MessageBox.Show("チェック欄取得エラー11　（管理者へお問い合わせください）", "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        '主キー取得
        Dim key_mei As String = SyuKey_No(table_mei)
        If key_mei = Nothing Then 'エラー終了
            Return False
        End If

        Dim strWhere, kakutei_sql As String
        Dim gyou As Integer = dgv.RowCount
        'Where条件指定の抽出
        For ck As Integer = 0 To gyou - 1
            ' The ?. operator turns an empty cell into Nothing, which never equals "True". The
            ' keys of checked rows are joined with commas, so rows with keys 3 and 7 give "3,7"
            ' and later WHERE key IN (3,7); keys go in unquoted, so they must be numeric.
            If dgv(check_col_index, ck).Value?.ToString = "True" Then
                If strWhere = Nothing Then
                    strWhere = dgv(key_mei, ck).Value.ToString
                Else
                    strWhere = strWhere & "," & dgv(key_mei, ck).Value.ToString
                End If
            End If
        Next
        If strWhere = Nothing Then
            MessageBox.Show("チェックが入っていません。", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If
        ' One statement sets チェック to 1 on every checked row at once.
        kakutei_sql = "UPDATE " & table_mei & " SET チェック=1  WHERE " & key_mei & " IN (" & strWhere & ")"

        If Not UpdateData(kakutei_sql) Then
            MessageBox.Show("チェック欄取得エラー13 （管理者へお問い合わせください）", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' 主キーの設定ができていない場合にエラー表示するための関数
    ''' </summary>
    ''' <param name="table_mei"></param>
    ''' <returns></returns>
    Public Function SyuKey_No(ByVal table_mei As String) As String
        ' Maps each known table name to its key column name; any other name shows an error message
        ' and returns Nothing, which callers test for.
        Select Case table_mei
            Case "Tサイトログインマスタ"
                Return "アカウントNo"
            Case "T顧客マスタ"
                Return "顧客No"
            Case "T受注マスタ"
                Return "受注No"
            Case "T商品マスタ"
                Return "商品No"
            Case "T落札品マスタ"
                Return "落札No"
            Case "Tヤフオク再出品テーブル"
                Return "ヤフオク再No"
            Case "Tモバオク新規テーブル"
                Return "モバオク新規No"
            Case "Tメルカリ"
                Return "メルカリNo"
            Case "Tヤフオク"
                Return "ヤフNo"
            Case Else
                MessageBox.Show("主キー変換エラー　（管理者へお問い合わせください）" & vbCrLf & vbCrLf & "名前： " & table_mei, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return Nothing
        End Select
    End Function

#Region "DBの型変換系"
    ''' <summary>
    ''' BOOLの"True"を"1"に"False"を"0"に変換
    ''' </summary>
    ''' <param name="bol"></param>
    ''' <returns></returns>
    Public Function str_to_int(ByVal bol As String) As Integer
        ' The comparison ignores case, so "1", "True" and "TRUE" give 1 and any other text gives
        ' 0; a Nothing argument throws at ToUpper.
        Select Case bol.ToUpper
            Case "1", "TRUE"
                Return 1
            Case Else : Return 0
        End Select
    End Function

    ''' <summary>
    ''' BOOLのTrueを"1"に、Falseを"0"に変換
    ''' </summary>
    ''' <param name="bol"></param>
    ''' <returns></returns>
    Public Function TorF_to_int(ByVal bol As Boolean) As Integer
        If bol = True Then
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' 1をTrue 0をFalseに変化する
    ''' </summary>
    ''' <param name="bol"></param>
    ''' <returns></returns>
    Public Function int_to_TorF(ByVal bol As Integer) As Boolean
        ' Only exactly 1 maps to True; 2 or -1 map to False.
        If bol = 1 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' DBに日付をINSERT時にNnn/nn/nn nn:nn:nnの日付でINSERTできるよう
    ''' 対応文字が Nnn/nn/nn nn:nn:nnの場合と、0のままの両方に対応できるよう修正する
    ''' </summary>
    ''' <param name="vol"></param>
    ''' <returns></returns>
    Public Function dt_to_iso8601(ByVal vol As String) As String
        Try
            Dim s_time As New DateTime
            Dim rtn_str As String
            ' TryParse uses the current culture and its result is ignored: unparseable text leaves
            ' s_time at DateTime.MinValue, which formats as "0001-01-01 00:00:00", the same value
            ' the Catch returns when vol is Nothing.
            DateTime.TryParse(vol.ToString, s_time)
            rtn_str = s_time.ToString("yyyy-MM-dd HH:mm:ss")
            Return rtn_str
        Catch ex As Exception
            Return "0001-01-01 00:00:00"
        End Try
    End Function

    ''' <summary>
    ''' ID登録、すべての出品サイトN（ヤフオク、モバオク、楽天、アマゾン
    ''' サイト別に指定してID登録を行う
    ''' </summary>
    ''' <param name="id">DBに登録するID</param>
    ''' <param name="pass">DBに登録するパスワード</param>
    ''' <param name="site">登録するサイトのコード番号</param>
    ''' <returns>True:ID登録成功  False:IDの登録失敗</returns>
    Public Function ID_touroku(ByVal id As String, ByVal pass As String, ByVal site As Integer) As Boolean
        ' Both the ID and the password are passed through Ctl_Str.angouka before the empty checks;
        ' the plain ID is also stored as the account name, with single quotes doubled for the SQL
        ' literal.
        Dim id_ango As String = _ctl_str.angouka(id)
        Dim site_st As String
        If id = Nothing Then
            MessageBox.Show("IDが入力されていません")
            Return False
        End If
        Dim pass_ango As String = _ctl_str.angouka(pass)
        If pass = Nothing Then
            MessageBox.Show("パスワードが入力されていません")
            Return False
        End If
        Select Case site
            Case 1
                site_st = "ヤフー"
            Case 2
                site_st = "モバオク"
            Case 3
                site_st = "楽天"
            Case 4
                site_st = "amazon"
            Case 6
                site_st = "メルカリ"
        End Select
        Dim sql As String
        sql = "Select ログインNo,アカウント名 FROM Tログイン情報"
        ' An account counts as a duplicate when the same site name and account name already exist.
        sql = sql & " WHERE サイト名='" & site_st & "' AND アカウント名='" & Replace(id, "'", "''") & "'"
        Dim dt As New DataTable
        If Not syutoku(dt, sql) Then
            MessageBox.Show("データベースとの接続に失敗しました エラー75")
            Return False
        End If
        If dt.Rows.Count <> 0 Then
            MessageBox.Show("このアカウント名は、すでに登録されています。")
            Return False
        End If
        sql = ""
        Dim insert_sql As String = "INSERT INTO Tログイン情報(サイト名,アカウント名,ログインID,パスワード) values('" & site_st & "','" & Replace(id, "'", "''") & "','" & id_ango & "','" & pass_ango & "' )"

        ' A successful insert shows a note that the browser login feature picks up the new ID only
        ' after a restart.
        If UpdateData(insert_sql) Then
            MessageBox.Show("登録しました。" & vbCrLf &
                            vbCrLf &
                            "※　「ブラウザ」のログイン機能の箇所は、" & vbCrLf &
                            "ソフト再起動後に反映されます。", "完了", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return True
        Else
            MessageBox.Show("ID登録エラー")
            Return False
        End If
    End Function

    ''' <summary>
    ''' 複数のSQL文を同時に実行（トランザクション処理）
    ''' </summary>
    ''' <param name="sql">SQL一覧</param>
    ''' <returns>正常終了:True　失敗時:False</returns>
    Public Function DB_Transaction(ByVal sql As String) As Boolean
        'データベースへの接続
        '1.コネクションオブジェクトをインスタンス化
        Dim cn As New SQLiteConnection(_connectionstr & "Password=" & DB_Password & ";")
        '2.コマンドオブジェクトをインスタンス化
        Dim cm As New SQLiteCommand
        ' tran starts as Nothing, so if Open fails before BeginTransaction, the Rollback in the
        ' Catch throws; the inner empty Try absorbs that.
        Dim tran As SQLiteTransaction = Nothing
        Dim kekka As Boolean
        Try
            '4.コネクションオブジェクトから、Openする
            cn.Open()

            '2. トランザクションの開始
            tran = cn.BeginTransaction
            '2.コマンドオブジェクトに、コネクション、コマンド、パラメータ、トランザクションを結びつける
            cm.Connection = cn
            cm.Transaction = tran

            'DBへ問い合わせるSQL文を設定する
            cm.CommandText = sql
            ' The whole string runs as one command inside one transaction, so a batch of
            ' ";"-separated UPDATEs such as merukari_DB_save builds either all commits or is
            ' rolled back after the first failure.
            cm.ExecuteNonQuery()
        Catch ex As Exception
            db_error(ex.ToString, sql)
            Try
                tran.Rollback()
            Catch
            End Try
            cm.Dispose()
            cn.Close()
            Return False
        End Try

        ' Commit gets its own Try so a failure while committing is also logged and rolled back,
        ' and the result is carried in kekka so cleanup runs before returning.
        Try
            ' 3. コミット 
            tran.Commit()
            kekka = True
        Catch ex As Exception
            db_error(ex.ToString, sql)
            Try
                '4. ロールバック
                tran.Rollback()
            Catch
            End Try
            kekka = False
        End Try
        cm.Dispose()
        cn.Close()
        Return kekka
    End Function

#Region "DB一括保存"
    ''' <summary>
    ''' Compares each grid row with its record from the full table read and builds an UPDATE with
    ''' only the changed columns. dr is set only when the "No." column is reached, so that column
    ''' must come before all others. Headers must equal database column names, except "☑", which
    ''' maps to チェック. A missing key or a null cell throws out of the method, since nothing here
    ''' catches it.
    ''' </summary>
    Public Function merukari_DB_save(ByVal dgv As DataGridView, ByVal p_ber As ProgressBar) As Boolean
        If dgv.RowCount = 0 Then
            Return False
        End If
        Dim dt As New DataTable
        '全抽出
        syutoku(dt, "SELECT * FROM Tヤフオク")
        p_ber.Minimum = 0
        ' The maximum is RowCount - 1 because Value is set to the zero-based row index, so the
        ' last row fills the bar.
        p_ber.Maximum = dgv.RowCount - 1
        p_ber.Value = 0

        Dim sql_hensu As String  'SQL文
        Dim dr As DataRow 'レコードのオブジェクト

        For row As Integer = 0 To dgv.RowCount - 1
            Dim sql As String = Nothing  'SQL文
            Dim no As Integer = 0
            For retu As Integer = 0 To dgv.ColumnCount - 1
                Dim hed As String = dgv.Columns(retu).HeaderText
                Dim db_data, dgv_data As String
                dgv_data = dgv(retu, row).Value.ToString
                If hed = "No." Then
                    no = Integer.Parse(dgv_data)
                    ' Select filters the loaded table by key; (0) throws if the grid holds a key
                    ' that is not in the table.
                    dr = dt.Select("ヤフNo=" & no)(0)
                    Continue For
                End If
                If hed = "☑" Then
                    hed = "チェック"
                End If

                db_data = dr(hed).ToString

                ' The comparison is textual, so only cells whose string differs from the stored
                ' value are written.
                If dgv_data = db_data Then
                    Continue For
                End If
                '以下変更箇所
                Select Case hed
                    ' A blank numeric cell is skipped rather than written. Text that parses as an
                    ' invariant-culture number goes in unquoted, for example "1200" becomes
                    ' 価格=1200; "1,200" does not parse, since Float does not allow group
                    ' separators, so it is written as the quoted text '1,200'.
                    Case "価格", "価格控", "アクセス", "ウォッチ", "全国料金", "出品日INT"  '数値等の可能性があるもの
                        If dgv_data = "" Then
                            Continue For
                        End If
                        Dim suuchi As Decimal
                        If Decimal.TryParse(dgv_data, NumberStyles.Float, CultureInfo.InvariantCulture, suuchi) Then
                            sql = sql & hed & "=" & dgv_data.Trim & ","
                        Else
                            sql = sql & hed & "='" & Replace(dgv_data, "'", "''") & "',"
                        End If
                    ' Flag columns are written as 1 only for the text "True"; any other value,
                    ' including blank, becomes 0.
                    Case "チェック", "返品可", "値下可", "詳細未取得" 'Boolean関連'未取得でも真偽値TrueFalseの変換添付必要
                        If dgv_data = "True" Then
                            sql = sql & hed & "=1,"
                        Else
                            sql = sql & hed & "=0,"
                        End If
                    Case Else
                        sql = sql & hed & "='" & Replace(dgv_data, "'", "''") & "',"
                End Select
            Next
            p_ber.Value = row
            ' Drops the trailing comma, so "価格=1200,チェック=1," on row key 5 becomes "UPDATE Tヤフオク
            ' SET 価格=1200,チェック=1 WHERE ヤフNo=5;", which is appended to the batch.
            If sql <> "" Then
                sql = sql.Trim
                sql = sql.Substring(0, sql.Length - 1)
                sql = "UPDATE Tヤフオク SET " & sql & " WHERE ヤフNo=" & no & ";"
                sql_hensu = sql_hensu & sql
                p_ber.Update()
            End If
        Next
        ' Returning False when nothing changed makes "no changes" look the same to the caller as a
        ' failed save.
        If sql_hensu = "" Then
            Return False
        End If
        If Not DB_Transaction(sql_hensu) Then
            Return False
        End If
        Return True
    End Function
#End Region

#Region "DB存在確認"

    ''' <summary>
    ''' 渡したSQL文で、データが存在しているか「いる」か「いない]を返す
    ''' データがある場合は、True データがない場合は False
    ''' </summary>
    ''' <param name="sql">確認したいSQL文</param>
    ''' <returns></returns>
    Public Function DB_gaitou_ari(ByVal sql As String) As Boolean
        ' syutoku logs a failed query and leaves the table empty, so an error also reads as "no
        ' data" and returns False.
        Dim dt As New DataTable
        syutoku(dt, sql)
        If dt.Rows.Count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' ヤフオクDBに、渡したURLと同じURLが存在していないかを確認する
    ''' すでに同じURLが存在してる場合は、その主キー（ヤフNo)を返す
    ''' URLが存在しない場合は0を返す
    ''' </summary>
    Public Function yahoo_gaitou_ari_int(ByVal url As String) As Integer
        ' The URL is quoted with its single quotes doubled; the first matching key is returned,
        ' and a failed query behaves like "not found" and returns 0.
        Dim sql As String = "SELECT ヤフNo FROM Tヤフオク WHERE URL='" & Replace(url, "'", "''") & "'"
        Dim dt As New DataTable
        syutoku(dt, sql)
        If dt.Rows.Count = 0 Then
            Return 0
        Else
            Return Integer.Parse(dt.Rows(0).Item("ヤフNo").ToString)
        End If
    End Function

#End Region


#End Region

#End Region

End Class
