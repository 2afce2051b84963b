Imports Microsoft.Win32

''' <summary>スタート画面と Ctl_DB の仕事</summary>
Public Class DBTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so Junbi rewrites the registry values before
    ''' every test.
    ''' </summary>
    Public Sub New()
        Junbi()
    End Sub

    <Fact>
    Public Sub Kidou_de_DB_wo_tukuru()
        ' Removing the key brings back the first-start path. With False as the second argument, a
        ' missing key does not throw.
        Registry.CurrentUser.DeleteSubKeyTree(REG_ID, False)
        Dim f As fmMain = Nothing
        ' Kidou runs inside Msg so the single message box it raises is captured and closed; f is
        ' assigned from within the lambda.
        Assert.StartsWith("本製品を使用するには、「試用申込み」が必要です。", Msg(Sub() f = Kidou()).Single)
        Assert.True(f.Visible)
        ' The newly created file cannot be read without a password, so DB_sinnki has set one.
        Assert.False(Hirakeru(Nothing))
        ' The schema leaves exactly these two tables.
        Assert.Equal({"Tヤフオク", "Tログイン情報"}, Retu(New Ctl_DB(Con_str), "SELECT name FROM sqlite_master WHERE type='table' ORDER BY name"))
        f.Close()
    End Sub

    <Fact>
    Public Sub Site_no_ID_ichiran()
        Dim f As fmMain = Kidou()
        Dim db As New Ctl_DB(Con_str)
        ' Rows are inserted after the form opened, so the combo only shows them once a site change
        ' refills it.
        Assert.True(db.UpdateData("INSERT INTO Tログイン情報(サイト名,アカウント名) VALUES('ヤフー','taro'),('ヤフー','hanako')"))
        ' Index 4 maps to code 6, which has no rows and shows the placeholder. Index 0 maps to
        ' code 1 and lists both accounts in insertion order.
        f.cmb_site.SelectedIndex = 4
        Assert.Equal({"未登録"}, Items(f.cmb_id))
        f.cmb_site.SelectedIndex = 0
        Assert.Equal({"taro", "hanako"}, Items(f.cmb_id))
        f.Close()
        Dim cmb As New ComboBox
        ' Codes outside site_code give other layouts: 5 adds a leading entry before the accounts,
        ' 8 prefixes each account, and 7 adds nothing.
        db.DBID_to_cmb(cmb, 5)
        Assert.Equal({"すべてのIDを表示", "taro", "hanako"}, Items(cmb))
        ' The combo is cleared between calls, as ID_hyouji does, so each assertion sees one call's
        ' items.
        cmb.Items.Clear()
        db.DBID_to_cmb(cmb, 8)
        Assert.Equal({"[I]taro", "[I]hanako"}, Items(cmb))
        cmb.Items.Clear()
        db.DBID_to_cmb(cmb, 7)
        Assert.Empty(Items(cmb))
    End Sub

    <Fact>
    Public Sub ID_touroku_gamen()
        Dim f As fmMain = Kidou()
        ' Index 2 maps to code 3. After the success message, the new account appears in cmb_id.
        f.cmb_site.SelectedIndex = 2
        f.txt_id.Text = "taro"
        f.txt_pass.Text = "pw"
        Assert.StartsWith("登録しました。", Msg(AddressOf f.btn_touroku.PerformClick).Single)
        Assert.Equal({"taro"}, Items(f.cmb_id))
        Assert.Equal({"このアカウント名は、すでに登録されています。"}, Msg(AddressOf f.btn_touroku.PerformClick))
        f.txt_id.Text = ""
        Assert.Equal({"IDが入力されていません"}, Msg(AddressOf f.btn_touroku.PerformClick))
        f.txt_id.Text = "jiro"
        f.txt_pass.Text = ""
        Assert.Equal({"パスワードが入力されていません"}, Msg(AddressOf f.btn_touroku.PerformClick))
        f.cmb_site.SelectedIndex = 3
        Assert.Equal({"未登録"}, Items(f.cmb_id))
        '暗号化して保存する
        Dim str As New Ctl_Str
        Dim db As New Ctl_DB(Con_str)
        ' The site is stored by name, while the ID and password are stored encrypted and decrypt
        ' with the one-argument fukugouka.
        Assert.Equal({"楽天"}, Retu(db, "SELECT サイト名 FROM Tログイン情報"))
        Assert.Equal("taro", str.fukugouka(Retu(db, "SELECT ログインID FROM Tログイン情報").Single))
        Assert.Equal("pw", str.fukugouka(Retu(db, "SELECT パスワード FROM Tログイン情報").Single))
        '再起動しても残る
        f.Close()
        ' Clearing the My.Forms instance forces a new fmMain. No new folder is set, so it reopens
        ' the same file and the account is still listed.
        CSretry.My.MyProject.Forms.fmMain = Nothing
        Main.Show()
        Main.cmb_site.SelectedIndex = 2
        Assert.Equal({"taro"}, Items(Main.cmb_id))
        Main.Close()
    End Sub

    <Fact>
    Public Sub Syutoku()
        Dim db As Ctl_DB = Atarashii_DB()
        Assert.True(db.UpdateData("INSERT INTO Tヤフオク(ヤフNo,URL,価格) VALUES(1,'u1',100),(2,'u2',200)"))
        Dim dt As New DataTable
        ' syutoku has three forms: fill a DataTable, fill a named table in a DataSet, or fill a
        ' DataTable and return its adapter ByRef.
        Assert.True(db.syutoku(dt, "SELECT * FROM Tヤフオク"))
        Assert.Equal(2, dt.Rows.Count)
        Dim ds As New DataSet
        Assert.True(db.syutoku(ds, "ヤフ", "SELECT URL FROM Tヤフオク"))
        Assert.Equal("u1", ds.Tables("ヤフ").Rows(0)("URL"))
        '返された DataAdapter で編集を保存する
        Dim da As SQLiteDataAdapter = Nothing
        Dim dt2 As New DataTable
        ' The adapter handed back through da can write edits, so the second price goes from 200 to
        ' 250.
        Assert.True(db.syutoku(dt2, da, "SELECT * FROM Tヤフオク"))
        dt2.Rows(1)("価格") = 250
        da.Update(dt2)
        Assert.Equal({"100", "250"}, Retu(db, "SELECT 価格 FROM Tヤフオク"))
        '失敗するクエリはFalseでログを書く
        Dim naiyou As String = Log(Sub() Assert.False(db.syutoku(New DataTable, "SELECT * FROM Tなし")))
        Assert.Contains("-------- SQL文 --------" & vbCrLf & "SELECT * FROM Tなし", naiyou)
        Assert.False(db.syutoku(New DataSet, "x", "SELECT * FROM Tなし"))
        Assert.False(db.syutoku(New DataTable, da, "SELECT * FROM Tなし"))
    End Sub

    <Fact>
    Public Sub UpdateData()
        Dim db As Ctl_DB = Atarashii_DB()
        Dim sql As String = "INSERT INTO Tヤフオク(ヤフNo) VALUES(1)"
        Assert.True(db.UpdateData(sql))
        ' ヤフNo is the key, so the second insert is a duplicate. Without the flag or with False, it
        ' returns False and logs the SQL; with True, it returns True and writes no log.
        Assert.Contains(sql, Log(Sub() Assert.False(db.UpdateData(sql))))
        Assert.Contains(sql, Log(Sub() Assert.False(db.UpdateData(sql, False))))
        Assert.Equal("", Log(Sub() Assert.True(db.UpdateData(sql, True))))
    End Sub

    <Fact>
    Public Sub Transaction()
        Dim db As Ctl_DB = Atarashii_DB()
        Assert.True(db.DB_Transaction("INSERT INTO Tヤフオク(ヤフNo) VALUES(1);INSERT INTO Tヤフオク(ヤフNo) VALUES(2);"))
        ' All statements in one call share a transaction. The failing table reference rolls back
        ' the insert of 3, and the duplicate 5 rolls back the DELETE, so only 1 and 2 remain.
        Assert.False(db.DB_Transaction("INSERT INTO Tヤフオク(ヤフNo) VALUES(3);INSERT INTO Tなし VALUES(4);"))
        Assert.False(db.DB_Transaction("DELETE FROM Tヤフオク;INSERT INTO Tヤフオク(ヤフNo) VALUES(5);INSERT INTO Tヤフオク(ヤフNo) VALUES(5);"))
        Assert.Equal({"1", "2"}, Retu(db, "SELECT ヤフNo FROM Tヤフオク ORDER BY ヤフNo"))
    End Sub

    <Fact>
    Public Sub Password()
        Dim db As Ctl_DB = Atarashii_DB()
        ' Atarashii_DB already called DB_sinnki once, so a second call returns False and the data
        ' stays readable.
        Assert.False(db.DB_sinnki())
        Assert.True(db.syutoku(New DataTable, "SELECT * FROM Tヤフオク"))
        Assert.False(db.DB_pass_henkou(""))
        ' After the password changes, the file opens only with the new one, and this Ctl_DB, built
        ' with the old connection string, can no longer read.
        Assert.True(db.DB_pass_henkou("atarasii"))
        Assert.True(Hirakeru("atarasii"))
        Assert.False(Hirakeru(Nothing))
        Assert.False(db.syutoku(New DataTable, "SELECT * FROM Tヤフオク"))
        ' The two-argument form takes the current and new passwords. An empty new password, or a
        ' wrong current one (which is also logged), returns False.
        Assert.False(db.DB_pass_henkou("atarasii", ""))
        Assert.True(db.DB_pass_henkou("atarasii", "sanbanme"))
        Assert.True(Hirakeru("sanbanme"))
        Assert.False(Hirakeru("atarasii"))
        Assert.NotEqual("", Log(Sub() Assert.False(db.DB_pass_henkou("machigai", "x"))))
        Assert.False(db.DB_pass_henkou("x"))
    End Sub

    <Fact>
    Public Sub Saigo_to_saidai()
        Dim db As Ctl_DB = Atarashii_DB()
        ' On an empty table last_rec_no shows error 118 and returns 0, while max_int returns 1. A
        ' missing table gives 117 and 0 instead, and max_int again returns 1.
        Assert.Equal({"データベースエラー 118"}, Msg(Sub() Assert.Equal(0, db.last_rec_no("Tヤフオク"))))
        Assert.Equal(1, db.max_int("Tヤフオク", "価格"))
        Assert.True(db.UpdateData("INSERT INTO Tヤフオク(ヤフNo,価格) VALUES(7,300),(3,500)"))
        Assert.Equal(7, db.last_rec_no("Tヤフオク"))
        Assert.Equal(500, db.max_int("Tヤフオク", "価格"))
        Assert.Equal({"データベースエラー 117"}, Msg(Sub() Assert.Equal(0, db.last_rec_no("Tなし"))))
        Assert.Equal(1, db.max_int("Tなし", "価格"))
    End Sub

    <Fact>
    Public Sub Gaitou_ari()
        Dim db As Ctl_DB = Atarashii_DB()
        ' The doubled quote stores q='x'. yahoo_gaitou_ari_int takes the raw URL with its single
        ' quotes and returns the matching ヤフNo, or 0 when nothing matches.
        Assert.True(db.UpdateData("INSERT INTO Tヤフオク(ヤフNo,URL) VALUES(4,'http://a.jp/?q=''x''')"))
        Assert.True(db.DB_gaitou_ari("SELECT * FROM Tヤフオク WHERE ヤフNo=4"))
        Assert.False(db.DB_gaitou_ari("SELECT * FROM Tヤフオク WHERE ヤフNo=5"))
        Assert.Equal(4, db.yahoo_gaitou_ari_int("http://a.jp/?q='x'"))
        Assert.Equal(0, db.yahoo_gaitou_ari_int("http://b.jp/"))
    End Sub

    <Fact>
    Public Sub Yomitori_senyou()
        Dim dgv As New DataGridView
        For Each mei In {"No.", "価格", "URL", "出品状況"}
            dgv.Columns.Add(mei, mei)
        Next
        Call New Ctl_DB(Con_str).list_rerd_only(dgv, "価格,出品状況")
        ' The listed columns stay editable and every other column becomes read-only.
        Assert.Equal({True, False, True, False}, dgv.Columns.Cast(Of DataGridViewColumn).Select(Function(c) c.ReadOnly))
    End Sub

    <Fact>
    Public Sub Check_kakutei()
        Dim db As Ctl_DB = Atarashii_DB()
        Assert.True(db.UpdateData("INSERT INTO Tヤフオク(ヤフNo,チェック) VALUES(1,0),(2,0),(3,0)"))
        Dim dgv As DataGridView = Grid(db, "SELECT * FROM Tヤフオク")
        ' check_kakutei finds the check column by its ☑ header. Checked rows 0 and 2 are written
        ' back, and the blank new row is skipped.
        Assert.Equal({"チェックが入っていません。"}, Msg(Sub() Assert.False(db.check_kakutei(dgv, "Tヤフオク"))))
        dgv("チェック", 0).Value = True
        dgv("チェック", 2).Value = True
        '新規行の☑は空のまま
        dgv.AllowUserToAddRows = True
        Assert.True(db.check_kakutei(dgv, "Tヤフオク"))
        Assert.Equal({"True", "False", "True"}, Retu(db, "SELECT チェック FROM Tヤフオク"))
        dgv.Columns("チェック").HeaderText = "チェック"
        ' Once the header no longer reads ☑, the column is not found and error 11 is shown.
        Assert.Equal({"チェック欄取得エラー11　（管理者へお問い合わせください）"}, Msg(Sub() Assert.False(db.check_kakutei(dgv, "Tヤフオク"))))
        ' SyuKey_No returns the key column's name; for an unknown table it shows a message and
        ' returns Nothing.
        Assert.Equal("ヤフNo", db.SyuKey_No("Tヤフオク"))
        Assert.StartsWith("主キー変換エラー", Msg(Sub() Assert.Null(db.SyuKey_No("Tなし"))).Single)
    End Sub

    <Fact>
    Public Sub Ikkatu_hozon()
        Dim db As Ctl_DB = Atarashii_DB()
        Dim pb As New ProgressBar
        ' An empty grid returns False.
        Assert.False(db.merukari_DB_save(New DataGridView, pb))
        Assert.True(db.UpdateData("INSERT INTO Tヤフオク(ヤフNo,チェック,URL,価格,出品状況) VALUES(1,0,'u1',100,'出品中'),(2,1,'u2',NULL,'未出品')"))
        Dim dgv As DataGridView = Grid(db, "SELECT * FROM Tヤフオク")
        ' The key column is renamed to No. before the save reads the grid.
        dgv.Columns("ヤフNo").HeaderText = "No."
        '変更がなければ書かない
        Assert.False(db.merukari_DB_save(dgv, pb))
        dgv("価格", 0).Value = 150
        dgv("チェック", 0).Value = True
        dgv("URL", 1).Value = "u'2"
        ' Only edited cells change: the NULL price stays empty, the quote in u'2 is stored
        ' literally, and 出品状況 is left as it was.
        Assert.True(db.merukari_DB_save(dgv, pb))
        Assert.Equal(1, pb.Value)
        Assert.Equal({"150", ""}, Retu(db, "SELECT 価格 FROM Tヤフオク"))
        Assert.Equal({"True", "True"}, Retu(db, "SELECT チェック FROM Tヤフオク"))
        Assert.Equal({"u1", "u'2"}, Retu(db, "SELECT URL FROM Tヤフオク"))
        Assert.Equal({"出品中", "未出品"}, Retu(db, "SELECT 出品状況 FROM Tヤフオク"))
    End Sub

    <Fact>
    Public Sub Kata_henkan()
        Dim db As New Ctl_DB(Con_str)
        ' Only "true" or "1" give 1, and only 1 maps back to True.
        Assert.Equal(1, db.str_to_int("true"))
        Assert.Equal(1, db.str_to_int("1"))
        Assert.Equal(0, db.str_to_int("x"))
        Assert.Equal(1, db.TorF_to_int(True))
        Assert.Equal(0, db.TorF_to_int(False))
        Assert.True(db.int_to_TorF(1))
        Assert.False(db.int_to_TorF(2))
        Assert.Equal("2020-01-02 03:04:05", db.dt_to_iso8601("2020/01/02 3:04:05"))
        ' Text that does not parse as a date comes out as DateTime.MinValue in the same yyyy-MM-dd
        ' HH:mm:ss format.
        Assert.Equal("0001-01-01 00:00:00", db.dt_to_iso8601("0"))
    End Sub
End Class
