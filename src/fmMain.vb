''' <summary>
''' Prepares the database when the form loads and keeps the ID combo in step with the selected site.
''' Load calls DB_sinnki and then runs schema.sql from exe_iti. Each site change or successful
''' ID_touroku refills cmb_id. The combo index is turned into a numeric code through site_code
''' before it reaches Ctl_DB.
''' </summary>
Public Class fmMain
    'exeの場所（error_log\ とスキーマファイルの置き場所）
    Public exe_iti As String = IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
    '一引数の angouka・fukugouka のパスワード（変えると登録済みのIDが復号できなくなる）
    Public auto_angouka_key As String = "CSretry_auto_angouka"

    Dim db As Ctl_DB = New Ctl_DB(My.Settings.db_con_str)
    'サイトコンボの並び順のサイトコード（ヤフー, モバオク, 楽天, amazon, メルカリ）
    Dim site_code() As Integer = {1, 2, 3, 4, 6}

    Private Sub fmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        '初回はDBにパスワードを設定してテーブルを作る（2回目以降のDB_sinnkiはFalseで、データはそのまま）
        db.DB_sinnki()
        db.DB_Transaction(IO.File.ReadAllText(exe_iti & "\schema.sql"))
        ' Setting the index raises SelectedIndexChanged, which fills cmb_id the first time.
        cmb_site.SelectedIndex = 0
    End Sub

    Private Sub cmb_site_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmb_site.SelectedIndexChanged
        ID_hyouji()
    End Sub

    Private Sub btn_touroku_Click(sender As Object, e As EventArgs) Handles btn_touroku.Click
        If db.ID_touroku(txt_id.Text, txt_pass.Text, site_code(cmb_site.SelectedIndex)) Then
            ID_hyouji()
        End If
    End Sub

    Private Sub ID_hyouji()
        cmb_id.Items.Clear()
        ' The index maps through site_code, so index 0..4 becomes 1, 2, 3, 4, 6; for example,
        ' index 4 sends 6.
        db.DBID_to_cmb(cmb_id, site_code(cmb_site.SelectedIndex))
    End Sub
End Class
