Imports Microsoft.Win32

''' <summary>Ctl_Str の仕事</summary>
Public Class StrTests
    ''' <summary>
    ''' A new instance per test, after Junbi has restored the registry values.
    ''' </summary>
    Private ReadOnly str As New Ctl_Str

    Public Sub New()
        Junbi()
    End Sub

    <Fact>
    Public Sub Reg_kara_key()
        Assert.Equal("BCDE67890HIJK", str.Reg_to_Key)
        ' Reg_and_ins is the id value followed by the ins value, as written by Junbi.
        Assert.Equal("ABCDEGHIJKMP1234567890", str.Reg_and_ins)
        Assert.Null(str.Reg_License)
        Registry.CurrentUser.CreateSubKey(REG_ID).SetValue("Lic", "LIC-1")
        Assert.Equal("LIC-1", str.Reg_License)
        ' Once the key is gone, both readers return "", whereas Reg_License returned Nothing
        ' earlier when only Lic was absent.
        Registry.CurrentUser.DeleteSubKey(REG_ID)
        Assert.Equal("", str.Reg_and_ins)
        Assert.Equal("", str.Reg_License)
        Dim pass As String = str.GeneratePassword(30)
        Assert.Equal(30, pass.Length)
        ' Every character comes from the fixed set checked here.
        Assert.True(pass.All(Function(c) "ABCDEGHIJKMPQRSTVWXYZ".Contains(c)))
    End Sub

    <Fact>
    Public Sub Unix_to_hiduke()
        Dim hi As New DateTime(2020, 1, 2, 3, 4, 5)
        ' No time-zone offset is applied: 2020-01-01 00:00 is 1577836800, plus one day (86400) and
        ' 3:04:05 (11045), gives 1577934245.
        Assert.Equal(1577934245, str.dt_to_unix(hi))
        Assert.Equal(hi, str.Unix_to_dt(1577934245))
        Assert.InRange(str.unix_genzai - str.dt_to_unix(DateTime.Now), -1, 1)
        Assert.Equal(hi.ToString, str.dtSTR_de_henkan("2020/01/02 03:04:05"))
        ' A weekday in full-width parentheses is accepted. Unreadable text gives "" and 0.
        Assert.Equal(1577934245, str.dtSTR_UNIX_henkan("2020/01/02（木） 03:04:05"))
        '読めない日付
        Assert.Equal("", str.dtSTR_de_henkan("あした"))
        Assert.Equal(0, str.dtSTR_UNIX_henkan("あした"))
    End Sub

    <Fact>
    Public Sub Angouka_fukugouka()
        Dim ango As String = str.angouka("ログインID", "pw1")
        Assert.NotEqual("ログインID", ango)
        Assert.Equal("ログインID", str.fukugouka(ango, "pw1"))
        ' A wrong password or input that is not base64 returns Nothing instead of throwing.
        Assert.Null(str.fukugouka(ango, "pw2"))
        Assert.Null(str.fukugouka("base64ではない", "pw1"))
        '一引数は fmMain.auto_angouka_key を使う
        Assert.Equal(str.angouka("abc", Main.auto_angouka_key), str.angouka("abc"))
        Assert.Equal("abc", str.fukugouka(str.angouka("abc")))
    End Sub

    <Fact>
    Public Sub Moji_seiri()
        Assert.True(str.gaitou_moji("abc", "b"))
        ' An empty search string returns False.
        Assert.False(str.gaitou_moji("abc", ""))
        Assert.Equal("ab", str.kuuran_sakujyo("　a b "))
        Assert.Equal("abc", str.tag_kai_kuu_sakujyo("<p>a b</p>" & vbCrLf & "<br>c"))
        Assert.True(str.suuji_ari("ガ1"))
        ' Full-width digits count as digits, while katakana does not.
        Assert.True(str.suuji_ari("価格１"))
        Assert.False(str.suuji_ari("ガギ"))
        ' Only <br> and <BR> are converted, so the mixed-case <bR> is left as is.
        Assert.Equal("a" & vbCrLf & "b" & vbCrLf & "c<bR>", str.BR_to_Kaigyou("a<br>b<BR>c<bR>"))
        ' Both CRLF and a lone LF become <BR>, and Kaigyou_delete also removes a lone CR.
        Assert.Equal("a<BR>b<BR>c", str.Kaigyou_to_BR("a" & vbCrLf & "b" & vbLf & "c"))
        Assert.Equal("abc", str.Kaigyou_delete("a" & vbCrLf & "b" & vbCr & "c"))
        ' Tags are removed only when they lie on one line, so a tag split by LF stays.
        Assert.Equal("x" & vbLf & "<b" & vbLf & ">", str.Html_Tag_syoukyo("<i>x</i>" & vbLf & "<b" & vbLf & ">"))
        Assert.Equal(3, str.Moji_Count("a,b,,c", ","))
        ' Matches are counted without overlap, so "aa" appears once in "aaa", and the empty field
        ' between commas still counts its comma.
        Assert.Equal(1, str.Moji_Count("aaa", "aa"))
    End Sub

    <Fact>
    Public Sub Test_file_yomikomi()
        'Q:\ は今のフォルダの「Q:」フォルダになる
        Dim moto As String = Directory.GetCurrentDirectory
        Directory.SetCurrentDirectory(Atarashii_folder())
        Try
            Directory.CreateDirectory("Q:")
            ' The file is written in Shift_JIS with quotes and &amp;. Reading it back shows a
            ' message, drops the quotes and turns &amp; into &.
            File.WriteAllText("Q:/a.txt", "価格""&amp;""", Text.Encoding.GetEncoding("shift_jis"))
            Dim naiyou As String = Nothing
            Assert.Equal({"テスト用ファイル読込みを開始"}, Msg(Sub() naiyou = str.test_txt_yomikomi("a.txt")))
            Assert.Equal("価格&", naiyou)
        Finally
            ' The current folder is restored even on failure, so later tests resolve paths as
            ' before.
            Directory.SetCurrentDirectory(moto)
        End Try
    End Sub

    <Fact>
    Public Sub Kiridasi()
        ' Text lies between the start and end markers; True drops the start marker, False keeps
        ' it, and an empty start marker starts at the beginning.
        Assert.Equal("0", str.kiridasi("1,2,3,カット0,5", "カット", ",", True, "t"))
        Assert.Equal("カット0", str.kiridasi("1,2,3,カット0,5", "カット", ",", False, "t"))
        Assert.Equal("1", str.kiridasi("1,2", "", ",", True, "t"))
        Assert.Equal("abcde", str.kiridasi_kouhounasi("[abcdef]", "[", "]", True, "t"))
        ' The _gyaku and kouhou forms take the last match, so "b" and "2" come back instead of "a"
        ' and "1".
        Assert.Equal("b", str.kiridasi_gyaku("<i>a</i><i>b</i>", "<i>", "</i>", True, "t"))
        Assert.Equal("<b>x</b>", str.kiridasi_gyaku("<b>x</b>", "<b>", "</b>", False, "t"))
        Assert.Equal("2", str.kouhou_kiridasi("a=1;b=2;", "=", ";", True, "t"))
        Assert.Equal("=2", str.kouhou_kiridasi("a=1;b=2;", "=", ";", False, "t"))
        Assert.Equal("<b>x</b>", str.kouhou_kiridasi_gyaku("<b>x</b>", "<b>", "</b>", False, "t"))
        ' An empty end marker returns everything after the start marker.
        Assert.Equal("x</b>", str.kouhou_kiridasi_gyaku("<b>x</b>", "<b>", "", True, "t"))
    End Sub

    <Fact>
    Public Sub Kiridasi_nai_moji_wa_log()
        Dim kekka As String = "-"
        Dim naiyou As String = Log(Sub() kekka = str.kiridasi("<a>x", "<a>", "</a>", True, "商品名"))
        ' A missing end marker gives Nothing and a log naming the given place, ending with the
        ' searched text.
        Assert.Null(kekka)
        Assert.Contains("[エラーの場所：商品名（後-該当無）]", naiyou)
        Assert.Contains("[ver:ヤフオク出品CS 1.0.0]", naiyou)
        Assert.EndsWith(vbCrLf & "<a>x", naiyou)
    End Sub

    <Fact>
    Public Sub URL_tyousei()
        Assert.Equal("http://a.jp/b?c=1", str.URL_tyousei("<a href=""http://a.jp/b?c=1"">商品</a>", False))
        ' The URL is taken from an href value or from bare text, up to the next space or quote.
        Assert.Equal("https://a.jp/", str.URL_tyousei("URL: https://a.jp/ です", False))
        Dim kekka As String = "-"
        Dim bun As List(Of String) = Nothing
        ' With no URL, the result is "" and an error is logged; with True, one message box is also
        ' shown.
        Dim naiyou As String = Log(Sub() bun = Msg(Sub() kekka = str.URL_tyousei("URLなし", True)))
        Assert.Equal("", kekka)
        Assert.StartsWith("URLの生成に失敗しました。", bun.Single)
        Assert.Contains("[エラーの場所：URL調整エラー]", naiyou)
    End Sub

    <Fact>
    Public Sub Hiduke_youbi()
        Dim ima As DateTime = DateTime.Now
        ' A month/day without a year may move back a year: run in February of year Y, 12/25
        ' becomes Y-1-12-25. The 1月5日 form always uses the current year.
        Dim nen As Integer = If(ima.Month <= 3, ima.Year - 1, ima.Year)
        Assert.Equal(nen & "-12-25 10:30", str.nitiji_henkan("12/25（金） 10:30"))
        Assert.Equal(ima.Year & "-01-05 08:00", str.nitiji_henkan("1月5日8時0分"))
        ' Values out of range return an error text instead of a date.
        Assert.Equal("日時変換エラー[13月40分]", str.nitiji_henkan("13/40"))
        Assert.Equal(ima.ToString("MM/dd"), str.gen_nitiji(False, False))
        Assert.Equal(ima.ToString("yyyy MM/dd HH:mm"), str.gen_nitiji(True, True))
        Assert.Equal("（日）", str.youbi_henkan("0"))
        Assert.Equal("（土）", str.youbi_henkan("6"))
        ' 0 through 6 map from （日） to （土）, and anything else gives Nothing.
        Assert.Null(str.youbi_henkan("7"))
    End Sub

    <Fact>
    Public Sub Yuubin_TEL()
        ' Full-width digits and dashes are normalized. A code followed by more digits, or no code
        ' at all, gives "".
        Assert.Equal("123-4567", str.yuubin_check("〒１２３－４５６７　東京都"))
        Assert.Equal("", str.yuubin_check("〒123-4567 1丁目2"))
        Assert.Equal("", str.yuubin_check("住所のみ"))
        Assert.Equal("03-1234-5678", str.TEL_check("TEL：03-1234-5678"))
        Assert.Equal("045-123-4567", str.TEL_check("045-123-4567 自宅"))
        Assert.Equal("090-1234-5678", str.TEL_check("０９０－１２３４－５６７８"))
        ' A number lacking its last group returns "".
        Assert.Equal("", str.TEL_check("03-1234"))
    End Sub

    <Fact>
    Public Sub Zei_kakaku()
        ' At 8% with truncation, True gives the tax 1234×0.08=98.72→98, and False gives the taxed
        ' price 1332.72→1332.
        Assert.Equal(98, str.SyouhiZei(1234, True))
        Assert.Equal(1332, str.SyouhiZei(1234, False))
        ' ％110 multiplies by 1.10: 1234→1357.4→1357. The rounding option then works at the named
        ' digit, so 1357 rounds to 1360 at the ones digit and to 1000 at the hundreds digit.
        Assert.Equal(1357, str.kakaku_tyousei("1234", "％", "110", ""))
        Assert.Equal(1360, str.kakaku_tyousei("1234", "％", "110", "1円の桁　四捨五入"))
        ' A non-numeric amount adds nothing, so 1354 rounds to 1350.
        Assert.Equal(1350, str.kakaku_tyousei("1354", "＋", "x", "1円の桁　四捨五入"))
        Assert.Equal(1360, str.kakaku_tyousei("1351", "＋", "0", "1円の桁　切り上げ"))
        Assert.Equal(1350, str.kakaku_tyousei("1359", "＋", "0", "1円の桁　切捨て"))
        Assert.Equal(1400, str.kakaku_tyousei("1300", "＋", "57", "10円の桁　切り上げ"))
        Assert.Equal(1400, str.kakaku_tyousei("1357", "＋", "0", "10円の桁　四捨五入"))
        Assert.Equal(1300, str.kakaku_tyousei("1357", "＋", "0", "10円の桁　切捨て"))
        Assert.Equal(1000, str.kakaku_tyousei("1457", "－", "100", "100円の桁　四捨五入"))
        Assert.Equal(2000, str.kakaku_tyousei("1357", "＋", "0", "100円の桁　切り上げ"))
        Assert.Equal(1000, str.kakaku_tyousei("1357", "＋", "0", "100円の桁　切捨て"))
        ' 100 minus 200 would be negative, and the result is 1.
        Assert.Equal(1, str.kakaku_tyousei("100", "－", "200", ""))
    End Sub

    ''' <summary>
    ''' Exposes the protected OnKeyPress, so Handled shows whether a key is blocked.
    ''' </summary>
    Private Class Tb
        Inherits TextBox
        Public Function Osu(ByVal c As Char) As Boolean
            Dim e As New KeyPressEventArgs(c)
            OnKeyPress(e)
            Return e.Handled
        End Function
    End Class

    <Fact>
    Public Sub Textbox_hojo()
        Dim tb As New Tb
        ' Key_suumi_nomi attaches a context menu, blocks letters and lets digits and Backspace
        ' through. The _2 form attaches no menu and blocks '-'.
        str.Key_suumi_nomi(tb)
        Assert.NotNull(tb.ContextMenu)
        Assert.True(tb.Osu("a"c))
        Assert.False(tb.Osu("7"c))
        Assert.False(tb.Osu(ControlChars.Back))
        Dim tb2 As New Tb
        str.Key_suumi_nomi_2(tb2)
        Assert.Null(tb2.ContextMenu)
        Assert.True(tb2.Osu("-"c))

        Dim lbl As New Label
        ' The label shows the count with 字 and turns red above the limit (4 > 3) and black at it;
        ' whitespace-only text counts as 0.
        str.textbox_mojisuu(New TextBox With {.Text = "abcd"}, 3, lbl)
        Assert.Equal("4字", lbl.Text)
        Assert.Equal(Color.Red, lbl.ForeColor)
        str.textbox_mojisuu(New TextBox With {.Text = "abc"}, 3, lbl)
        Assert.Equal(Color.Black, lbl.ForeColor)
        str.textbox_mojisuu(New TextBox With {.Text = " "}, 3, lbl)
        Assert.Equal("0字", lbl.Text)

        ' Each call toggles the mask, so a fresh box gets ● and the next call removes it.
        str.txtbox_mask_kaijyo(tb)
        Assert.Equal("●"c, tb.PasswordChar)
        str.txtbox_mask_kaijyo(tb)
        Assert.Equal(vbNullChar, tb.PasswordChar)
    End Sub

    <Fact>
    Public Sub Tenmetu()
        Dim pnl As New Panel
        Dim iro As New List(Of Color)
        ' Ticks sample the panel color every 400 ms, which works only because msg_box_tenmetu
        ' keeps messages flowing while it runs for 5.4 to 8 seconds and ends on LemonChiffon.
        Dim t As New Timer With {.Interval = 400}
        AddHandler t.Tick, Sub() iro.Add(pnl.BackColor)
        t.Start()
        Dim hajime As DateTime = DateTime.Now
        str.msg_box_tenmetu(pnl)
        t.Dispose()
        Assert.InRange((DateTime.Now - hajime).TotalSeconds, 5.4, 8)
        Assert.Equal(Color.LemonChiffon, pnl.BackColor)
        Assert.Contains(Color.HotPink, iro)
    End Sub
End Class
