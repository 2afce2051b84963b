''' <summary>Ctl_DGV の仕事：一覧画面と同じく Tヤフオク を読んだグリッドで</summary>
Public Class DGVTests
    ''' <summary>
    ''' These fields are rebuilt for each test, each time with a new file and the same four rows.
    ''' </summary>
    Private ReadOnly db As Ctl_DB
    Private ReadOnly dgv As DataGridView
    Private ReadOnly ctl As Ctl_DGV

    Public Sub New()
        Junbi()
        db = Atarashii_DB()
        Assert.True(db.UpdateData("INSERT INTO Tヤフオク(ヤフNo,チェック,出品状況) VALUES(1,1,'未出品'),(2,0,'出品中'),(3,0,NULL),(4,0,'落札者なし')"))
        ' チェック is the first selected column, so column index 0 is the check column in the cell
        ' coordinates below.
        dgv = Grid(db, "SELECT チェック,ヤフNo,URL,出品状況 FROM Tヤフオク")
        ctl = New Ctl_DGV
    End Sub

    Private Function Check_retu() As Object()
        Return dgv.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells("チェック").Value).ToArray
    End Function

    <Fact>
    Public Sub Sentaku_to_check_no_key()
        ' With no selection the result is Nothing. With full-row selection it is the selected
        ' rows' keys joined by commas, sorted here because their order is not fixed.
        Assert.Null(ctl.Sentaku_gyou(New DataGridView, "ヤフNo"))
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgv.ClearSelection()
        Assert.Null(ctl.Sentaku_gyou(dgv, "ヤフNo"))
        dgv.Rows(1).Selected = True
        dgv.Rows(3).Selected = True
        Assert.Equal({"2", "4"}, ctl.Sentaku_gyou(dgv, "ヤフNo").Split(","c).OrderBy(Function(s) s))
        ' check_to_No joins the keys of rows whose ☑ cell is True in grid order, so the checks on
        ' rows 0 and 2 give 1,3. The blank new row is ignored.
        Assert.Equal("1", ctl.check_to_No(dgv, "Tヤフオク"))
        dgv("チェック", 2).Value = True
        Assert.Equal("1,3", ctl.check_to_No(dgv, "Tヤフオク"))
        '新規行の☑は空のまま
        dgv.AllowUserToAddRows = True
        Assert.Equal("1,3", ctl.check_to_No(dgv, "Tヤフオク"))
        dgv.AllowUserToAddRows = False
        dgv("チェック", 0).Value = False
        dgv("チェック", 2).Value = False
        Assert.Equal({"チェックが入っていません。"}, Msg(Sub() Assert.Null(ctl.check_to_No(dgv, "Tヤフオク"))))
        dgv.Columns("チェック").HeaderText = "チェック"
        ' With the ☑ header renamed, the column is not found, and error 21 is shown with a Nothing
        ' result.
        Assert.StartsWith("チェック欄取得エラー21", Msg(Sub() Assert.Null(ctl.check_to_No(dgv, "Tヤフオク"))).Single)
    End Sub

    <Fact>
    Public Sub Gyou_sakujyo()
        ' The list may contain spaces and a non-numeric item; rows 1 and 3 are still deleted and
        ' the call returns True.
        Assert.True(ctl.gyou_sakujyo("Tヤフオク", "1, 3,O'K"))
        Assert.Equal({"2", "4"}, Retu(db, "SELECT ヤフNo FROM Tヤフオク"))
        Assert.StartsWith("主キー変換エラー", Msg(Sub() Assert.False(ctl.gyou_sakujyo("Tなし", "2"))).Single)
        ' An unknown table fails at the key lookup, while T商品マスタ, absent from the schema, fails
        ' later with error 37.
        Assert.Equal({"データベース更新エラー37 （管理者へお問い合わせください）"}, Msg(Sub() Assert.False(ctl.gyou_sakujyo("T商品マスタ", "2"))))
    End Sub

    <Fact>
    Public Sub Check_on_off_to_kazu()
        dgv.ClearSelection()
        dgv(0, 1).Selected = True
        ' Only a selected cell in the check column counts. Row 1 becomes True, and a selection
        ' elsewhere shows a message and changes nothing.
        ctl.check_on_off(dgv, True)
        Assert.Equal({True, True, False, False}, Check_retu)
        dgv.ClearSelection()
        dgv(1, 2).Selected = True
        Assert.StartsWith("チェックを入れるには、", Msg(Sub() ctl.check_on_off(dgv, True)).Single)
        Assert.Equal(2, ctl.check_suu(dgv))
        ctl.check_on_off_all(dgv, True)
        Assert.Equal(4, ctl.check_suu(dgv))
        'Booleanにならない行は数えない
        dgv("チェック", 3).Value = DBNull.Value
        ' check_suu counts only True values, so the DBNull in row 3 drops the count from 4 to 3.
        Assert.Equal(3, ctl.check_suu(dgv))
        ctl.check_on_off_all(dgv, False)
        Assert.Equal(0, ctl.check_suu(dgv))

        dgv.ClearSelection()
        dgv("URL", 0).Selected = True
        dgv("URL", 2).Selected = True
        dgv("チェック", 2).Selected = True
        ' Values go only into selected cells of the named column. The selected check cell in row 2
        ' is not written, and the URL cells in rows 1 and 3 stay empty.
        ctl.ti_dainyuu(dgv, "URL", "http://a.jp/")
        Assert.Equal({"http://a.jp/", "", "http://a.jp/", ""}, Retu_ti("URL"))
        ' The ☑ name reaches the check column, so only the selected row 2 becomes True. An unknown
        ' column name changes nothing.
        ctl.ti_dainyuu(dgv, "☑", "1")
        Assert.Equal({False, False, True, False}, Check_retu)
        ctl.ti_dainyuu(dgv, "なし", "x")
        Assert.Equal({"http://a.jp/", "", "http://a.jp/", ""}, Retu_ti("URL"))
    End Sub

    Private Function Retu_ti(ByVal mei As String) As String()
        Return dgv.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells(mei).Value.ToString).ToArray
    End Function

    Private Function Iro() As Color()
        Return dgv.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.DefaultCellStyle.BackColor).ToArray
    End Function

    <Fact>
    Public Sub Iroduke()
        ctl.iroduke(dgv)
        ' Row colors follow 出品状況: 未出品 Gold, 出品中 SkyBlue, NULL none, 落札者なし LightPink.
        Assert.Equal({Color.Gold, Color.SkyBlue, Color.Empty, Color.LightPink}, Iro)
        dgv("出品状況", 1).Value = "終了"
        dgv("出品状況", 3).Value = "販売取引"
        ' iroduke_mbok maps 終了 to LightPink and 販売取引 to LightGray, while row 0 stays Gold.
        ctl.iroduke_mbok(dgv)
        Assert.Equal({Color.Gold, Color.LightPink, Color.Empty, Color.LightGray}, Iro)
        '出品状況のないグリッドは色を付けない
        Dim nasi As DataGridView = Grid(db, "SELECT チェック,ヤフNo FROM Tヤフオク")
        ctl.iroduke(nasi)
        Assert.All(nasi.Rows.Cast(Of DataGridViewRow), Sub(r) Assert.Equal(Color.Empty, r.DefaultCellStyle.BackColor))
    End Sub

    <Fact>
    Public Sub Check_to_DB()
        Dim dt As New DataTable
        Assert.True(db.syutoku(dt, "SELECT チェック FROM Tヤフオク"))
        ' The values read from the table give True for the stored 1 and False for 0. The string
        ' "true" is True, while the Integer 1 and Nothing are False.
        Assert.True(ctl.DB_to_checked(dt.Rows(0)("チェック")))
        Assert.False(ctl.DB_to_checked(dt.Rows(1)("チェック")))
        Assert.True(ctl.DB_to_checked("true"))
        Assert.False(ctl.DB_to_checked(1))
        Assert.False(ctl.DB_to_checked(Nothing))
        ' CheckBox_to_DB and Checked_to_DB both store a check as 1 and no check as 0.
        Assert.Equal(1, ctl.CheckBox_to_DB(New CheckBox With {.Checked = True}))
        Assert.Equal(0, ctl.CheckBox_to_DB(New CheckBox))
        Assert.Equal(1, ctl.Checked_to_DB(True))
        Assert.Equal(0, ctl.Checked_to_DB(False))
    End Sub
End Class
