' Collects string, date, encryption, registry-license, price and WinForms helpers into one
' instance class whose methods mostly stand alone. The registry methods read a per-user subkey,
' and Reg_to_Key fills missing values through GeneratePassword and unix_genzai before composing
' its key. The marker-based cutters (kiridasi and its variants, kouhou_kiridasi, URL_tyousei)
' locate text between delimiters and, on a missing marker or an exception, pass the input to
' kiridasi_error, which appends a Shift_JIS log under fmMain.exe_iti. The angouka and fukugouka
' pairs derive key and IV from a password in GenerateKeyFromPassword, so output decrypts only with
' the same password. kakaku_tyousei chains an arithmetic adjustment with keta_10, keta_100 and the
' digit-rounding helpers.
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Security.Cryptography
Imports System.Web
Imports System.Math
''' <summary>
''' The only shared member is the read-only passwordChars table; UnixEpoch is per instance. The
''' one-argument encryption overloads read fmMain.auto_angouka_key, and kiridasi_error writes under
''' fmMain.exe_iti, so those methods need that form's members to be set first.
''' </summary>
Public Class Ctl_Str
    '一般処理クラス Ctl_Str
    '自動暗号化キーのパスワードは fmMain.auto_angouka_keyを使用する
    ''' <summary>
    ''' 1970年1月1日（協定世界時）を示す定数
    ''' </summary>
    Public ReadOnly UnixEpoch As New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
#Region "ライセンス管理"
    #Region "独自形式のライセンスキーをレジストリから作る処理"
    ''' <summary>
    ''' Returns a key composed from the stored id and ins values, creating whichever is missing
    ''' before composing it. With no id, a notice box is shown and a new 12-character id from
    ''' GeneratePassword is written; with no ins, the current unix_genzai seconds are stored as
    ''' text.
    ''' </summary>
    Public Function Reg_to_Key() As String
        ' The notice text is built up in the return variable itself; the assignment at the end
        ' overwrites it, so the caller only ever receives the composed key.
        Reg_to_Key = ""
        Dim id As String
        Dim ins As String
        'レジストリキーを開く
        Dim regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Soft_CS\KEY\ID", False)
        ' When the subkey does not exist yet, id and ins stay Nothing, so both creation branches
        ' below run on a first start.
        If regkey IsNot Nothing Then
            'レジストリキーから値を取得する
            id = DirectCast(regkey.GetValue("id"), String)
            ins = DirectCast(regkey.GetValue("ins"), String)
        End If
        ' Comparing a String to Nothing with = is also true for an empty string in VB, so an empty
        ' stored id is treated as missing too.
        If id = Nothing Then
            '本製品を使用するには、「試用申込み」が必要です。
            Reg_to_Key &= "本製品を使用するには、「試用申込み」が必要です。" & vbCrLf
            Reg_to_Key &= "試用期間は7日です。　メールアドレスのみで登録できます。" & vbCrLf
            Reg_to_Key &= "起動後に「ライセンスキー」のタブをご確認ください。" & vbCrLf & vbCrLf
            Reg_to_Key &= "zipファイル同梱の「利用許諾契約」を必ずお読みください。" & vbCrLf
            Reg_to_Key &= "本ソフトウエアを使用する場合は、" & vbCrLf
            Reg_to_Key &= "「利用許諾契約」に同意したものとみなします。"
            MessageBox.Show(Reg_to_Key, "注意事項")
            ' The key opened above is read-only, so CreateSubKey is used to open or create it with
            ' write access before SetValue.
            regkey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("SOFTWARE\Soft_CS\KEY\ID")
            ' Twelve characters keep the final Substring(6, 4) within range, since that call needs
            ' at least 10 characters.
            id = GeneratePassword(12)
            'レジストリキーに値を設定する
            regkey.SetValue("id", id)
        End If
        If ins = Nothing Then
            regkey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("SOFTWARE\Soft_CS\KEY\ID")
            ' The install value is the local-clock seconds from unix_genzai, stored as decimal
            ' text.
            ins = unix_genzai.ToString
            regkey.SetValue("ins", ins)
        End If
        ' Takes id characters 1 to 4, ins from index 5 to the end, and id characters 6 to 9; with
        ' ins "1234567890" the middle part is "67890", so a 12-character id gives a 13-character
        ' key.
        Reg_to_Key = id.Substring(1, 4) & ins.Substring(5) & id.Substring(6, 4)
    End Function
    #End Region

    #Region "レジストリからidとinsを取り出す処理"
    ''' <summary>
    ''' Reads the same two values as Reg_to_Key but never creates them; it returns id followed by
    ''' ins, or "" when either is missing or empty.
    ''' </summary>
    Public Function Reg_and_ins() As String
        Dim id As String
        Dim ins As String
        Dim regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Soft_CS\KEY\ID", False)
        If regkey IsNot Nothing Then
            'レジストリキーから値を取得する
            id = DirectCast(regkey.GetValue("id"), String)
            ins = DirectCast(regkey.GetValue("ins"), String)
        End If
        If id = Nothing Then
            Reg_and_ins = ""
        ElseIf ins = Nothing Then
            Reg_and_ins = ""
        Else
            Reg_and_ins = id & ins
        End If

    End Function
    #End Region

    #Region "レジストリからキーの値を取り出す"
    ''' <summary>
    ''' Returns the stored "Lic" value; a missing subkey gives "", while a missing value makes
    ''' GetValue return Nothing, which is returned as is.
    ''' </summary>
    Public Function Reg_License() As String
        Reg_License = ""
        Dim id As String = ""
        Dim regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Soft_CS\KEY\ID", False)
        If regkey IsNot Nothing Then
            id = DirectCast(regkey.GetValue("Lic"), String)
        End If
        Reg_License = id
    End Function
    #End Region

#End Region

#Region "パスワードをランダムで生成"
    ''' <summary>
    ''' Twenty-one letters; GeneratePassword indexes into this table by a random remainder.
    ''' </summary>
    Private Shared ReadOnly passwordChars As String = "ABCDEGHIJKMPQRSTVWXYZ"
    ''' <summary>
    ''' Draws each character independently: four random bytes read as an unsigned 32-bit number,
    ''' taken modulo 21, pick a table entry. A length of 0 returns "".
    ''' </summary>
    Public Function GeneratePassword(ByVal length As Integer) As String
        Dim sb As New StringBuilder(length)
        Using rng As New RNGCryptoServiceProvider()
            ' An upper bound of 3 declares four bytes, exactly what ToUInt32 reads from offset 0.
            Dim buf(3) As Byte
            For i As Integer = 0 To length - 1
                rng.GetBytes(buf)
                ' Example: bytes that read as 100 give 100 Mod 21 = 16, which selects "V" from the
                ' table.
                Dim index As Integer = CInt(BitConverter.ToUInt32(buf, 0) Mod CUInt(passwordChars.Length))
                Dim c As Char = passwordChars(index)
                sb.Append(c)
            Next
        End Using
        Return sb.ToString()
    End Function
#End Region



#Region "UNIX時刻と日付の相互変換"

    ''' <summary>
    ''' DateTime.Subtract compares ticks without regard to Kind, so a local DateTime gives local
    ''' wall-clock seconds since the epoch; CType rounds to the nearest second and throws
    ''' OverflowException outside the Int32 range.
    ''' </summary>
    Public Function dt_to_unix (ByVal dateTime As DateTime) As Integer
        Return CType(dateTime.Subtract(UnixEpoch).TotalSeconds, Integer)
    End Function

    ''' <summary>
    ''' AddSeconds keeps the epoch's Utc Kind, so the value from dt_to_unix round-trips to the same
    ''' wall-clock time but tagged as UTC.
    ''' </summary>
    Public Function Unix_to_dt(ByVal unixTime As Integer) As DateTime
        Return UnixEpoch.AddSeconds(unixTime)
    End Function

    ''' <summary>
    ''' Same result as dt_to_unix(DateTime.Now): local clock time counted from the epoch.
    ''' </summary>
    Public Function unix_genzai () As Integer
        '現在の日時をUNIX時刻へ変換する
        Return CType(DateTime.Now.Subtract(UnixEpoch).TotalSeconds, Integer)
    End Function

    ''' <summary>
    ''' Normalises a date string by parsing and re-formatting it in the current culture; "now" gives
    ''' the present time, and unparsable or Nothing input gives "" because the exception is caught.
    ''' </summary>
    Public Function dtSTR_de_henkan (ByVal dtstr As String) As String
        '日付を変換するもの
        '文字列 -> 日付型 -> 文字列で取得

        If dtstr = "now" Then
            Return DateTime.Now.ToString
        End If

        Try
            Dim kekka As DateTime = DateTime.Parse(dtstr)
            Return kekka.ToString
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Bracketed Japanese weekday markers, the same ones youbi_henkan produces, become spaces so
    ''' DateTime.Parse can read strings such as "3/4（月）5:06"; a parse failure returns 0, the same
    ''' value as the epoch itself.
    ''' </summary>
    Public Function dtSTR_UNIX_henkan (ByVal dtstr As String) As Integer
        '日付を変換するもの
        '文字列 -> 日付型 -> UNIXタイムで取得

        dtstr = dtstr.Replace("（月）", " ")
        dtstr = dtstr.Replace("（火）", " ")
        dtstr = dtstr.Replace("（水）", " ")
        dtstr = dtstr.Replace("（木）", " ")
        dtstr = dtstr.Replace("（金）", " ")
        dtstr = dtstr.Replace("（土）", " ")
        dtstr = dtstr.Replace("（日）", " ")

        If dtstr = "now" Then
            Dim dt As DateTime = DateTime.Now
            Return dt_to_unix(dt)
        End If

        Try
            Dim dt As DateTime = DateTime.Parse(dtstr)
            Return dt_to_unix(dt)
        Catch ex As Exception
            Return 0
        End Try
    End Function
#End Region

#Region "暗号化・復号化"
    ''' <summary>
    ''' Key and IV are derived from the password on every call, so identical text and password
    ''' always give identical Base64 output. With RijndaelManaged defaults (256-bit key, 128-bit
    ''' block, CBC, PKCS7) a 5-byte UTF-8 input pads to 16 bytes and comes back as 24 Base64
    ''' characters.
    ''' </summary>
    Public Function angouka (ByVal sourceString As string ,ByVal password As String) As String
        'RijndaelManagedCSPオブジェクトを作成
        Dim rijndael As New System.Security.Cryptography.RijndaelManaged()

        '共有キーとIVを生成する
        Dim key As Byte()=Nothing
        Dim iv As Byte()=Nothing
        ' GenerateKeyFromPassword fills key and iv by reference: the key is the first 32 bytes of
        ' a PBKDF2 stream (fixed salt, 1000 iterations) and the IV the next 16, so both depend
        ' only on the password and must be set before CreateEncryptor.
        GenerateKeyFromPassword(password, rijndael.KeySize, key, rijndael.BlockSize, iv)
        rijndael.Key = key
        rijndael.IV = iv

        '文字列をバイト型配列に変換する
        Dim strBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(sourceString)

        '対称暗号化オブジェクトの作成
        Dim encryptor As System.Security.Cryptography.ICryptoTransform = rijndael.CreateEncryptor()
        '文字列を暗号化する
        Dim encBytes As Byte() = encryptor.TransformFinalBlock(strBytes, 0, strBytes.Length)
        'リソースを解放する
        encryptor.Dispose()

        'Base64で文字列に変更して結果を返す
        Return System.Convert.ToBase64String(encBytes)
    End Function
    ''' <summary>
    ''' Uses fmMain.auto_angouka_key as the password; the result can be read back by the
    ''' one-argument fukugouka, or by the two-argument one given that same string.
    ''' </summary>
    Public Function angouka (ByVal sourceString As string) As String
        'RijndaelManagedCSPオブジェクトを作成
        Dim rijndael As New System.Security.Cryptography.RijndaelManaged()

        '共有キーとIVを生成する
        Dim key As Byte()=Nothing
        Dim iv As Byte()=Nothing
        GenerateKeyFromPassword(fmMain.auto_angouka_key, rijndael.KeySize, key, rijndael.BlockSize, iv)
        rijndael.Key = key
        rijndael.IV = iv

        '文字列をバイト型配列に変換する
        Dim strBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(sourceString)

        '対称暗号化オブジェクトの作成
        Dim encryptor As System.Security.Cryptography.ICryptoTransform = rijndael.CreateEncryptor()
        '文字列を暗号化する
        Dim encBytes As Byte() = encryptor.TransformFinalBlock(strBytes, 0, strBytes.Length)
        'リソースを解放する
        encryptor.Dispose()

        'Base64で文字列に変更して結果を返す
        Return System.Convert.ToBase64String(encBytes)
    End Function

    ''' <summary>
    ''' Reverses angouka with the same derived key and IV. Returns Nothing instead of throwing when
    ''' the input is not valid Base64 or TransformFinalBlock fails, so callers must test for Nothing
    ''' before using the text.
    ''' </summary>
    Public Function fukugouka (ByVal sourceString As String, ByVal password As String) As String
        'RijndaelManagedCSPオブジェクトを作成
        Dim rijndael As New System.Security.Cryptography.RijndaelManaged()

        '共有キーとIVを生成する
        Dim key As Byte()=Nothing
        Dim iv As Byte()=Nothing
        GenerateKeyFromPassword(password, rijndael.KeySize, key, rijndael.BlockSize, iv)
        rijndael.Key = key
        rijndael.IV = iv

        '文字列をBase64で復元してからバイト型配列に変換する
        Dim strBytes As Byte()
        Try
            strBytes = System.Convert.FromBase64String(sourceString)

        Catch ex As Exception
            '変換に失敗したときは復号化もできない
            Return Nothing
        End Try
        '対称暗号化オブジェクトの作成
        Dim decryptor As System.Security.Cryptography.ICryptoTransform = rijndael.CreateDecryptor()
        'バイト型配列を復号化する
        '復号化に失敗すると例外CryptographicExceptionが発生
        Dim decBytes As Byte()
        Try
            ' The decryptor is disposed on both the failure path and the success path below.
            decBytes = decryptor.TransformFinalBlock(strBytes, 0, strBytes.Length)
        Catch ex As Exception
            decryptor.Dispose()
            Return Nothing
        End Try
        decryptor.Dispose()

        '文字列に変換して結果を返す
        Return System.Text.Encoding.UTF8.GetString(decBytes)
    End Function

    ''' <summary>
    ''' Mirror of the two-argument fukugouka using fmMain.auto_angouka_key, so it reads what the
    ''' one-argument angouka produced.
    ''' </summary>
    Public Function fukugouka (ByVal sourceString As String) As String
        'RijndaelManagedCSPオブジェクトを作成
        Dim rijndael As New System.Security.Cryptography.RijndaelManaged()

        '共有キーとIVを生成する
        Dim key As Byte()=Nothing
        Dim iv As Byte()=Nothing
        GenerateKeyFromPassword(fmMain.auto_angouka_key, rijndael.KeySize, key, rijndael.BlockSize, iv)
        rijndael.Key = key
        rijndael.IV = iv

        '文字列をBase64で復元してからバイト型配列に変換する
        Dim strBytes As Byte()
        Try
            strBytes = System.Convert.FromBase64String(sourceString)

        Catch ex As Exception
            '変換に失敗したときは復号化もできない
            Return Nothing
        End Try
        '対称暗号化オブジェクトの作成
        Dim decryptor As System.Security.Cryptography.ICryptoTransform = rijndael.CreateDecryptor()
        'バイト型配列を復号化する
        '復号化に失敗すると例外CryptographicExceptionが発生
        Dim decBytes As Byte()
        Try
            decBytes = decryptor.TransformFinalBlock(strBytes, 0, strBytes.Length)
        Catch ex As Exception
            decryptor.Dispose()
            Return Nothing
        End Try
        decryptor.Dispose()

        '文字列に変換して結果を返す
        Return System.Text.Encoding.UTF8.GetString(decBytes)
    End Function

    '秘密鍵を生成するメソッドの定義 
    'password:パスワード
    'keySize:共有キーのサイズ(bit)
    'key:作成された共有キーが返される
    'blockSize:IVのサイズ(bit)
    'iv:作成されたIVが返される
    Private Shared Sub GenerateKeyFromPassword(ByVal password As String, ByVal keySize As Integer, ByRef key As Byte(), ByVal blockSize As Integer, ByRef iv As Byte())
        'salt値をバイト型配列で用意する（8byte以上）
        Dim salt As Byte() = System.Text.Encoding.UTF8.GetBytes("saltは必ず8バイト以上")

        'Rfc2898DeriveBytesオブジェクトを作成する
        Dim deriveBytes As New System.Security.Cryptography.Rfc2898DeriveBytes(password, salt)

        'ハッシュを計算する回数を指定する（標準は1000）
        deriveBytes.IterationCount = 1000

        '共有キーを作成する
        key = deriveBytes.GetBytes(keySize \ 8)
        'IVを作成する
        iv = deriveBytes.GetBytes(blockSize \ 8)
    End Sub
#End Region

#Region "文字列が含まれているか"
    ''' <summary>
    ''' Returns False when either argument is empty or Nothing (VB treats Nothing = "" as true).
    ''' String.IndexOf(String) compares with the current culture and is case-sensitive.
    ''' </summary>
    Public Function gaitou_moji(ByVal taisyou As String, mojiretu As String) As Boolean
        '対象の文字列「taisyou」に、目当ての文字列「mojiretu」が含まれていればTrueを返す処理。
        If taisyou = "" Or mojiretu = "" Then
            '空の単語は認めない
            Return False
        End If

        '対象の文字列の中に、目当ての文字列が含まれているかを確認
        If taisyou.IndexOf(mojiretu) >= 0 Then
            '含まれていたら、「True」を返す
            Return True
        Else
            Return False
        End If
    End Function
#End Region

#Region "空欄を削除"

    ''' <summary>
    ''' Removes full-width and ASCII spaces anywhere in the text, then trims what remains at the
    ''' ends; Nothing input makes Replace throw, and the catch turns that into "".
    ''' </summary>
    Public Function kuuran_sakujyo(ByVal moto_moji As String) As String
        Dim henkango_txt As String
        henkango_txt = moto_moji
        Try
            henkango_txt = henkango_txt.Replace("　", "")
            henkango_txt = henkango_txt.Replace(" ", "")
            henkango_txt = henkango_txt.Replace("   ", "")
            henkango_txt = henkango_txt.Trim
            Return henkango_txt
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Order matters: tags are removed first so spaces inside attributes vanish with them, then
    ''' line breaks, then spaces. Example: "&lt;b&gt;A B&lt;/b&gt;" &amp; vbCrLf &amp; "C" becomes
    ''' "A B" + CRLF + "C", then "A BC", then "ABC".
    ''' </summary>
    Public Function tag_kai_kuu_sakujyo(ByVal moto_moji As String) As String
        Dim henkango_txt As String
        henkango_txt = moto_moji
        Try
            henkango_txt = Html_Tag_syoukyo(henkango_txt)
            henkango_txt = Kaigyou_delete(henkango_txt)
            henkango_txt = kuuran_sakujyo(henkango_txt)
            henkango_txt = henkango_txt.Trim
            Return henkango_txt
        Catch ex As Exception
            Return ""
        End Try
    End Function
#End Region

#Region "数字がはいっているか"
    ''' <summary>
    ''' Full-width digits are narrowed before checking, so "１" counts as a digit. The loop bound and
    ''' Substring both use the narrowed string because narrowing can change the length (a voiced
    ''' katakana splits into two half-width characters).
    ''' </summary>
    Public Function suuji_ari(ByVal mojiretu As String) As Boolean
        '目当ての文字列「mojiretu」に、数字があればTrueを返す処理。
        Dim i As Integer
        For i = 0 To StrConv(mojiretu, VbStrConv.Narrow, 0).Length - 1
            Dim moji As String = StrConv(mojiretu, VbStrConv.Narrow, 0).Substring(i, 1)
            Select Case moji
                Case "1", "2", "3", "4", "5", "6", "7", "8", "9", "0"
                    Return True
            End Select
        Next
        Return False
    End Function

#End Region

#Region "テキスト読込み・改行とタグの変換"
    Public Function test_txt_yomikomi(ByVal pass As String) As String
        MsgBox("テスト用ファイル読込みを開始")
        Dim reader As New StreamReader("Q:\" & pass, System.Text.Encoding.GetEncoding("shift_jis"))
        Dim naiyou As String = reader.ReadToEnd()
        reader.Close()
        ' Quotes are removed before HtmlDecode, so quotes produced from entities like &quot;
        ' remain. The file is read from the Q: drive as Shift_JIS.
        Return HttpUtility.HtmlDecode(naiyou.Replace("""", ""))
    End Function

    ''' <summary>
    ''' The two lower- and mixed-case forms are first made "&lt;BR&gt;" so the last Replace catches
    ''' all three; other spellings such as "&lt;br/&gt;" stay. Example: "a&lt;br&gt;b&lt;Br&gt;c"
    ''' becomes "a", CRLF, "b", CRLF, "c".
    ''' </summary>
    Public Function BR_to_Kaigyou(ByVal moto As String) As String
        Return moto.Replace("<br>", "<BR>").Replace("<Br>", "<BR>").Replace("<BR>", vbCrLf)
    End Function

    ''' <summary>
    ''' CRLF pairs are replaced first so each pair becomes one tag, not two; lone CR and LF then
    ''' each become a tag. Example: "a" + CRLF + "b" + LF + "c" gives "a&lt;BR&gt;b&lt;BR&gt;c".
    ''' </summary>
    Public Function Kaigyou_to_BR(ByVal moto As String) As String
        Return moto.Replace(vbCrLf, "<BR>").Replace(vbCr, "<BR>").Replace(vbLf, "<BR>").Replace(vbCrLf, "<BR>")
    End Function

    ''' <summary>
    ''' Strips every line break using the same order as Kaigyou_to_BR; empty or Nothing input
    ''' returns "".
    ''' </summary>
    Public Function Kaigyou_delete(ByVal moto As String) As String
        If moto = "" Then
            Return ""
        End If
        Return moto.Replace(vbCrLf, "").Replace(vbCr, "").Replace(vbLf, "").Replace(vbCrLf, "")
    End Function

    ''' <summary>
    ''' The lazy ".*?" stops at the first "&gt;", so each tag is removed separately: "&lt;a
    ''' href=x&gt;link&lt;/a&gt;" leaves "link". Because "." does not match a newline, a tag split
    ''' across lines is kept.
    ''' </summary>
    Public Function Html_Tag_syoukyo(ByVal moto As String) As String
        If moto = "" Then
            Return ""
        End If
        Dim pattern As String = "<.*?>"
        Return Regex.Replace(moto, pattern, String.Empty)
    End Function

    ''' <summary>
    ''' Counts occurrences by how much shorter the trimmed text gets when all of them are removed.
    ''' Example: "abcabc" with "bc" goes from 6 to 2 characters, 4 / 2 = 2. An empty kensaku makes
    ''' String.Replace throw.
    ''' </summary>
    Public Function Moji_Count(ByVal moto_moji As String, ByVal kensaku As String) As Integer
        '対象の文字列に、検索文字列がいくつ含まれているかを数える
        Dim nokori As String = moto_moji.Trim()
        Dim moto_nagasa As Integer = nokori.Length
        Dim kensaku_nagasa As Integer = kensaku.Length
        nokori = nokori.Replace(kensaku, "")
        Dim kosuu As Integer = moto_nagasa - nokori.Length
        If kensaku_nagasa <> 1 Then
            ' The length difference is always a multiple of kensaku_nagasa, so the division is
            ' exact and CInt only changes the type.
            kosuu = CInt(kosuu / kensaku_nagasa)
        End If
        Return kosuu
    End Function
#End Region

#Region "前後切り出し"
    ''' <summary>
    ''' Each missing marker records a suffix for the log; if both are missing only the after-marker
    ''' suffix survives because it is assigned last. After logging through kiridasi_error, Nothing
    ''' is returned.
    ''' </summary>
    Public Function kiridasi(ByVal mojiretu As String, zenpou As String, kouhou As String, housiki As Boolean, dousamei As String) As String
        '対象の文字列「mojiretu」から、前後を指定することで、間の文字を切り出す処理。
        'zenpou＝目当ての文字の前に配置されている文字
        'kouhou＝目当ての文字の後に配置されている文字

        '（housiki = True 方式） これら前後の文字を抜き取った部分のみ返す
        '（housiki = False方式） これら前後の文字を含めて返す 

        Dim souhou_gaitou As String = ""
        '前後の文字が、そもそも対象文字列の中に存在しているかを確認し、存在しない場合はエラーログ作成に進む
        If zenpou <> "" Then
            If gaitou_moji(mojiretu, zenpou) Then
            Else
                souhou_gaitou = "（前-該当無）"
            End If
        End If
        If kouhou <> "" Then
            If gaitou_moji(mojiretu, kouhou) Then
            Else
                souhou_gaitou = "（後-該当無）"
            End If

        End If
        If souhou_gaitou <> "" Then
            kiridasi_error(mojiretu, zenpou, kouhou, housiki, dousamei & souhou_gaitou)
            Return Nothing
        End If

        Dim zenpou_no_tokoro As Integer
        Dim kouhou_no_tokoro As Integer
        Dim nagasa As Integer
        ' Also true for an empty zenpou; the result is the text before the first kouhou, and this
        ' branch sits outside the Try, so its exceptions reach the caller without a log entry.
        If zenpou = Nothing Then
            '前方文字がない場合は、対象文字列の0文字めから
            kouhou_no_tokoro = mojiretu.IndexOf(kouhou)
            kiridasi = mojiretu.Substring(0, kouhou_no_tokoro)
        Else
            Try
                If housiki = True Then
                    '「1,2,3,カット0,５～７を取り出してください」という指令だったときに使用
                    '「1,2,3」を取り出す場合は、0文字めから２文字めまで（※後半の区切りは２文字までという指令）
                    zenpou_no_tokoro = mojiretu.IndexOf(zenpou) + zenpou.Length
                    ' Searching from the end of zenpou skips an earlier kouhou. Example:
                    ' "a;[x]b;c" with "[x]" and ";" starts at 5, finds ";" at 6, and returns "b".
                    kouhou_no_tokoro = mojiretu.IndexOf(kouhou, zenpou_no_tokoro)
                    ' IndexOf with an empty kouhou returns the start index, so the end is replaced
                    ' by the length to take everything after zenpou.
                    If kouhou = Nothing Then
                        '後方文字がない場合は、対象文字列の末端まで
                        kouhou_no_tokoro = mojiretu.Length
                    End If

                    nagasa = kouhou_no_tokoro - zenpou_no_tokoro
                Else
                    '「1,2,3,カット0,５～７を取り出してください」という指令だったときに使用
                    '「1,2,3」を取り出す場合は、0文字めから3文字めまで（※後半の区切りは3文字目までという指令）
                    zenpou_no_tokoro = mojiretu.IndexOf(zenpou)
                    kouhou_no_tokoro = mojiretu.IndexOf(kouhou, zenpou_no_tokoro + zenpou.Length)
                    If kouhou = Nothing Then
                        '後方文字がない場合は、対象文字列の末端まで
                        kouhou_no_tokoro = mojiretu.Length
                    End If

                    nagasa = kouhou_no_tokoro - zenpou_no_tokoro
                End If
                ' If kouhou occurs only before zenpou, IndexOf gives -1, the length goes negative,
                ' Substring throws, and the catch logs the input and returns Nothing.
                kiridasi = mojiretu.Substring(zenpou_no_tokoro, nagasa)
            Catch ex As Exception
                kiridasi_error(mojiretu, zenpou, kouhou, housiki, dousamei)
                Return Nothing
            End Try
        End If
    End Function
#End Region

#Region "前後切り出し_前方区切り文字なし"
    ''' <summary>
    ''' Follows kiridasi step by step and then removes kouhou.Length characters from the end of the
    ''' result; with an empty kouhou the result equals kiridasi's.
    ''' </summary>
    Public Function kiridasi_kouhounasi(ByVal mojiretu As String, zenpou As String, kouhou As String, housiki As Boolean, dousamei As String) As String
        '対象の文字列「mojiretu」から、前後を指定することで、間の文字を切り出す処理。
        'zenpou＝目当ての文字の前に配置されている文字
        'kouhou＝目当ての文字の後に配置されている文字

        '（housiki = True 方式） これら前後の文字を抜き取った部分のみ返す
        '（housiki = False方式） これら前後の文字を含めて返す

        Dim souhou_gaitou As String = ""
        '前後の文字が、そもそも対象文字列の中に存在しているかを確認し、存在しない場合はエラーログ作成に進む
        If zenpou <> "" Then
            If gaitou_moji(mojiretu, zenpou) Then
            Else
                souhou_gaitou = "（前-該当無）"
            End If
        End If
        If kouhou <> "" Then
            If gaitou_moji(mojiretu, kouhou) Then
            Else
                souhou_gaitou = "（後-該当無）"
            End If

        End If
        If souhou_gaitou <> "" Then
            kiridasi_error(mojiretu, zenpou, kouhou, housiki, dousamei & souhou_gaitou)
            Return Nothing
        End If

        Dim zenpou_no_tokoro As Integer
        Dim kouhou_no_tokoro As Integer
        Dim nagasa As Integer
        If zenpou = Nothing Then
            '前方文字がない場合は、対象文字列の0文字めから後方文字まで
            kouhou_no_tokoro = mojiretu.IndexOf(kouhou)
            ' Example: "abc;d" with no zenpou and ";" gives 3 - 1 = 2, returning "ab".
            kiridasi_kouhounasi = mojiretu.Substring(0, kouhou_no_tokoro - kouhou.Length)
        Else
            Try
                If housiki = True Then
                    '「1,2,3,カット0,５～７を取り出してください」という指令だったときに使用
                    '「1,2,3」を取り出す場合は、0文字めから２文字めまで（※後半の区切りは２文字までという指令）
                    zenpou_no_tokoro = mojiretu.IndexOf(zenpou) + zenpou.Length
                    kouhou_no_tokoro = mojiretu.IndexOf(kouhou, zenpou_no_tokoro)
                    If kouhou = Nothing Then
                        '後方文字がない場合は、対象文字列の末端まで
                        kouhou_no_tokoro = mojiretu.Length
                    End If

                    nagasa = kouhou_no_tokoro - zenpou_no_tokoro
                Else
                    '「1,2,3,カット0,５～７を取り出してください」という指令だったときに使用
                    '「1,2,3」を取り出す場合は、0文字めから3文字めまで（※後半の区切りは3文字目までという指令）
                    zenpou_no_tokoro = mojiretu.IndexOf(zenpou)
                    kouhou_no_tokoro = mojiretu.IndexOf(kouhou, zenpou_no_tokoro + zenpou.Length)
                    If kouhou = Nothing Then
                        '後方文字がない場合は、対象文字列の末端まで
                        kouhou_no_tokoro = mojiretu.Length
                    End If

                    nagasa = kouhou_no_tokoro - zenpou_no_tokoro
                End If
                ' Example: "[x]abc;d" with "[x]", ";" and housiki True gives length 3 - 1 = 2,
                ' returning "ab".
                kiridasi_kouhounasi = mojiretu.Substring(zenpou_no_tokoro, nagasa - kouhou.Length)
            Catch ex As Exception
                kiridasi_error(mojiretu, zenpou, kouhou, housiki, dousamei)
                Return Nothing
            End Try
        End If
    End Function
#End Region

#Region "前後切り出し文字逆"
    ''' <summary>
    ''' Works from the end of the text with LastIndexOf and does no presence check before cutting.
    ''' Without kouhou it returns from the last zenpou to the end; that branch is outside the Try,
    ''' so its exceptions reach the caller unlogged.
    ''' </summary>
    Public Function kiridasi_gyaku(ByVal mojiretu As String, ByRef zenpou As String, ByRef kouhou As String, housiki As Boolean, dousamei As String) As String
        '対象の文字列「mojiretu」から、前後を指定することで、間の文字を切り出す処理。
        'zenpou＝目当ての文字の前に配置されている文字
        'kouhou＝目当ての文字の後に配置されている文字

        '（housiki = True 方式） これら前後の文字を抜き取った部分のみ返す
        '（housiki = False方式） これら前後の文字を含めて返す 

        Dim zenpou_no_tokoro As Integer
        Dim kouhou_no_tokoro As Integer
        Dim nagasa As Integer
        If kouhou = Nothing Then
            If housiki = True Then
                ' Example: "a=1,b=2" with "=" gives 5 + 1 = 6 and returns "2"; with housiki False
                ' the start is 5 and "=2" is returned.
                zenpou_no_tokoro = mojiretu.LastIndexOf(zenpou) + zenpou.Length
                kouhou_no_tokoro = mojiretu.Length
                nagasa = kouhou_no_tokoro - zenpou_no_tokoro
                Return mojiretu.Substring(zenpou_no_tokoro, nagasa)
            Else
                zenpou_no_tokoro = mojiretu.LastIndexOf(zenpou)
                kouhou_no_tokoro = mojiretu.Length
                nagasa = kouhou_no_tokoro - zenpou_no_tokoro
                Return mojiretu.Substring(zenpou_no_tokoro, nagasa)
            End If
        Else
            gaitou_moji(mojiretu, kouhou)
            Try
                If housiki = True Then
                    ' The last kouhou is found first, and zenpou is then searched backwards from
                    ' there. Example: "<p>x</p><p>y</p>" with "<p>" and "</p>" finds "</p>" at 12
                    ' and "<p>" at 8, start 11, length 1, returning "y".
                    kouhou_no_tokoro = mojiretu.LastIndexOf(kouhou)
                    zenpou_no_tokoro = mojiretu.LastIndexOf(zenpou, kouhou_no_tokoro) + zenpou.Length
                    nagasa = kouhou_no_tokoro - zenpou_no_tokoro
                Else
                    kouhou_no_tokoro = mojiretu.LastIndexOf(kouhou) + kouhou.Length
                    zenpou_no_tokoro = mojiretu.LastIndexOf(zenpou, kouhou_no_tokoro)
                    nagasa = kouhou_no_tokoro - zenpou_no_tokoro
                End If
                Return mojiretu.Substring(zenpou_no_tokoro, nagasa)
            Catch ex As Exception
                kiridasi_error(mojiretu, zenpou, kouhou, housiki, dousamei)
                Return Nothing
            End Try
        End If
    End Function
#End Region

#Region "後方切り出し"
    ''' <summary>
    ''' Starts at the last zenpou and ends at the first kouhou after it; kouhou_no_tokoro is reused
    ''' here to hold a length, not a position.
    ''' </summary>
    Public Function kouhou_kiridasi(ByVal mojiretu As String, zenpou As String, kouhou As String, housiki As Boolean, dousamei As String) As String
        '対象の文字列「mojiretu」から、前方文字を指定することで、その文字列以降を切り出す処理。

        Dim souhou_gaitou As String = ""
        '前後の文字が、そもそも対象文字列の中に存在しているかを確認し、存在しない場合はエラーログ作成に進む
        If zenpou <> "" Then
            If gaitou_moji(mojiretu, zenpou) Then
            Else
                souhou_gaitou = "（前-該当無）"
            End If
        End If
        If kouhou <> "" Then
            If gaitou_moji(mojiretu, kouhou) Then
            Else
                souhou_gaitou = "（後-該当無）"
            End If

        End If
        If souhou_gaitou <> "" Then
            kiridasi_error(mojiretu, zenpou, kouhou, housiki, dousamei & souhou_gaitou)
            Return Nothing
        End If
        Dim zenpou_no_tokoro As Integer
        Dim kouhou_no_tokoro As Integer
        Try
            If housiki = True Then
                zenpou_no_tokoro = mojiretu.LastIndexOf(zenpou) + zenpou.Length
                ' Example: "a:1;b:2;" with ":" and ";" gives start 6, ";" at 7, length 1,
                ' returning "2"; with an empty kouhou, IndexOf returns the start itself, so the
                ' result is "".
                kouhou_no_tokoro = mojiretu.IndexOf(kouhou, zenpou_no_tokoro) - zenpou_no_tokoro
            Else
                '「1,2,3,カット0,５～７を取り出してください」という指令だったときに使用
                '「カット」を開始点としなければならない。
                '0文字めからにすると、「1,2,3,」の部分も含まれてしまうことになる
                zenpou_no_tokoro = mojiretu.LastIndexOf(zenpou)
                ' For the same input, the start is 5 and the length is 7 - 5 = 2, returning ":2".
                kouhou_no_tokoro = mojiretu.IndexOf(kouhou, zenpou_no_tokoro + zenpou.Length) - zenpou_no_tokoro
            End If
            Return mojiretu.Substring(zenpou_no_tokoro, kouhou_no_tokoro)
        Catch ex As Exception
            kiridasi_error(mojiretu, zenpou, kouhou, housiki, dousamei)
            Return Nothing
        End Try
    End Function


#End Region

#Region "後方切り出し文字逆"
    ''' <summary>
    ''' With only one marker given, the text from its last occurrence to the end is returned (after
    ''' the marker when housiki is True); with both, it cuts like kiridasi_gyaku's two-marker path.
    ''' </summary>
    Public Function kouhou_kiridasi_gyaku(ByVal mojiretu As String, ByRef zenpou As String, ByRef kouhou As String, housiki As Boolean, dousamei As String) As String
        '対象の文字列「mojiretu」から、前方文字を指定することで、その文字列以降を切り出す処理。

        Dim zenpou_no_tokoro As Integer
        Dim kouhou_no_tokoro As Integer
        If zenpou = "" Then
            Try
                If housiki = True Then
                    ' Example: "a/b/c" with kouhou "/" gives 3 + 1 = 4 and returns "c"; with
                    ' housiki False it returns "/c". A missing marker gives -1, so with housiki
                    ' True and a one-character marker the whole text is returned.
                    zenpou_no_tokoro = mojiretu.LastIndexOf(kouhou) + kouhou.Length
                Else
                    zenpou_no_tokoro = mojiretu.LastIndexOf(kouhou)
                End If
                Return mojiretu.Substring(zenpou_no_tokoro)
            Catch ex As Exception
                kiridasi_error(mojiretu, zenpou, kouhou, housiki, dousamei)
                Return Nothing
            End Try
        End If

        If kouhou = "" Then
            Try
                If housiki = True Then
                    zenpou_no_tokoro = mojiretu.LastIndexOf(zenpou) + zenpou.Length
                Else
                    zenpou_no_tokoro = mojiretu.LastIndexOf(zenpou)
                End If
                Return mojiretu.Substring(zenpou_no_tokoro)
            Catch ex As Exception
                kiridasi_error(mojiretu, zenpou, kouhou, housiki, dousamei)
                Return Nothing
            End Try
        End If

        ' With both markers present, the last kouhou is found first and zenpou is searched
        ' backwards from it, as in kiridasi_gyaku.
        Dim nagasa As Integer
        Try
            If housiki = True Then
                kouhou_no_tokoro = mojiretu.LastIndexOf(kouhou)
                zenpou_no_tokoro = mojiretu.LastIndexOf(zenpou, kouhou_no_tokoro) + zenpou.Length
                nagasa = kouhou_no_tokoro - zenpou_no_tokoro
            Else
                kouhou_no_tokoro = mojiretu.LastIndexOf(kouhou) + kouhou.Length
                zenpou_no_tokoro = mojiretu.LastIndexOf(zenpou, kouhou_no_tokoro)
                nagasa = kouhou_no_tokoro - zenpou_no_tokoro
            End If
            Return mojiretu.Substring(zenpou_no_tokoro, nagasa)
        Catch ex As Exception
            kiridasi_error(mojiretu, zenpou, kouhou, housiki, dousamei)
            Return Nothing
        End Try

    End Function
#End Region

#Region "kiridasiエラー 処理"
    ''' <summary>
    ''' Writes a log only when dousamei is non-empty; an empty or Nothing dousamei turns the call
    ''' into a no-op. The file holds an explanatory header, both markers, housiki as True or False,
    ''' the location, the version from My.Settings.ver and the full input text.
    ''' </summary>
    Public Sub kiridasi_error(ByVal mojiretu As String, ByRef zenpou As String, ByRef kouhou As String, housiki As Boolean, dousamei As String)
        'エラー発生処理
        If dousamei <> Nothing Then
            Dim error_nitiji As DateTime
            error_nitiji = DateTime.Now
            Dim error_str As String
            error_str = "文字列解析でエラーが発生しました。　ソフトウェア管理者へ問い合わせをする場合は、"
            error_str &= vbCrLf & "このテキストファイルをメール添付で送ると、問題の解決が早くなります。"
            error_str &= vbCrLf & vbCrLf & "注意！顧客情報を扱うページでのエラーでは個人情報が含まれる場合がございます。"
            error_str &= vbCrLf & "パスワード等の最重要事項は含まれる恐れはありません。" & vbCrLf
            error_str &= "[エラー日時：" & error_nitiji.ToString & "]" _
                                & " [解析文字-先頭：" & zenpou & "]" _
                                & " [解析文字-末尾：" & kouhou & "]" _
                                & " [解析方式：" & housiki & "]" _
                                & " [エラーの場所：" & dousamei & "]"
            error_str &= "[ver:ヤフオク出品CS " & My.Settings.ver & "]"
            error_str &= vbCrLf & "----- 以下、対象文字列 -----" & vbCrLf & mojiretu
            Dim file_mei As String
            ' The name comes from the current time's culture-dependent ToString with "/" and ":"
            ' replaced. Two errors in the same second share a name, and the second is appended.
            file_mei = error_nitiji.ToString()
            file_mei = file_mei.Replace("/", "_")
            file_mei = file_mei.Replace(":", "_")
            ' CreateDirectory does nothing when the folder already exists, so every call can run
            ' it before opening the file.
            IO.Directory.CreateDirectory(fmMain.exe_iti & "\error_log\")
            ' The True argument opens in append mode, and the text is written as Shift_JIS.
            Dim writer As New StreamWriter(fmMain.exe_iti & "\error_log\" & file_mei & ".txt", True, System.Text.Encoding.GetEncoding("shift_jis"))
            writer.Write(error_str)
            writer.Close()
        End If
    End Sub

#End Region

#Region "URL調整"
    ''' <summary>
    ''' Text without a lowercase "http" is logged (with a message box first when err is True) and ""
    ''' is returned. Otherwise double quotes are removed and the run from the first "http" to the
    ''' next space or "&gt;" is returned, or to the end if neither follows.
    ''' </summary>
    Public Function URL_tyousei(ByVal moto_URL As String, err As Boolean) As String
        If gaitou_moji(moto_URL, "http") Then

        Else
            If err Then
                MessageBox.Show("URLの生成に失敗しました。" & vbCrLf & "・URLを含まない文字列（エラーログ作成）", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                kiridasi_error(moto_URL, "", "", False, "URL調整エラー")
            Else
                kiridasi_error(moto_URL, "", "", False, "URL調整エラー")
            End If
            Return ""
        End If
        Dim no_quote As String
        no_quote = moto_URL.Replace("""", "")

        Dim syuusei_URL As String

        Dim first As Integer
        Dim j1 As Integer
        Dim j2 As Integer
        Dim zyougenti As Integer
        first = no_quote.IndexOf("http")
        ' Searching from first + 4 skips the "http" itself; the nearer of the space and the ">"
        ' ends the cut.
        j1 = no_quote.IndexOf(" ", first + 4)
        j2 = no_quote.IndexOf(">", first + 4)
        If j2 <> -1 AndAlso (j1 = -1 OrElse j1 > j2) Then
            j1 = j2
        End If
        If j1 = -1 Then
            j1 = no_quote.Length
        End If
        ' Example: "http" at 8 and the first ">" at 20 with no space before it give a length of
        ' 12, so 12 characters from position 8 are returned.
        zyougenti = j1 - first
        syuusei_URL = no_quote.Substring(first, zyougenti)
        syuusei_URL = syuusei_URL.Replace(">", "")

        '不要文字の削除
        Return syuusei_URL
    End Function
#End Region

#Region "パスワードマスク"
    ''' <summary>
    ''' Toggles masking: a null PasswordChar means no mask, so the first call sets "●" and the next
    ''' call clears it.
    ''' </summary>
    Public Sub txtbox_mask_kaijyo(txtbox As TextBox)
        'パスワードマスクの設定と解除を切り替える
        If txtbox.PasswordChar = vbNullChar Then
            txtbox.PasswordChar = "●"c
            Exit Sub
        End If

        txtbox.PasswordChar = vbNullChar


    End Sub
#End Region

#Region "日時変換"
    ''' <summary>
    ''' Turns a listing date into a sortable "yyyy-MM-dd HH:mm" string with an inferred year.
    ''' Weekday markers are dropped; text without "月" is rewritten, so "3/4 5:06" becomes
    ''' "3月4日5時06分", which DateTime.Parse must accept under the current culture.
    ''' </summary>
    Public Function nitiji_henkan(ByVal moto_nitiji As String) As String
        '不要な文字列を含む日時を、ソートする用の日時へ変換
        moto_nitiji = moto_nitiji.Replace("（月）", "")
        moto_nitiji = moto_nitiji.Replace("（火）", "")
        moto_nitiji = moto_nitiji.Replace("（水）", "")
        moto_nitiji = moto_nitiji.Replace("（木）", "")
        moto_nitiji = moto_nitiji.Replace("（金）", "")
        moto_nitiji = moto_nitiji.Replace("（土）", "")
        moto_nitiji = moto_nitiji.Replace("（日）", "")

        '当該の日付をDataTime型に変換できない場合、変換を試みる。

        Try
            moto_nitiji = moto_nitiji.Trim
            If gaitou_moji(moto_nitiji, "月") Then
                '「月」を含む場合は、以降の変換を行わず、そのまま整形する
            Else
                moto_nitiji = moto_nitiji.Replace("/", "月")
                moto_nitiji = moto_nitiji.Replace(" ", "日")
                moto_nitiji = moto_nitiji.Replace(":", "時")
                moto_nitiji += "分"
            End If

            moto_nitiji = moto_nitiji.Trim

            ' Only month, day and time of the parsed value are used; the year Parse assumes is
            ' discarded and inferred below.
            Dim kekka As DateTime = DateTime.Parse(moto_nitiji)
            Dim now As DateTime = DateTime.Now
            Dim now_y As Integer = now.Year
            Dim now_m As Integer = now.Month
            Dim kekka_m As Integer = kekka.Month
            ' A month from October to December seen between January and March is taken as last
            ' year. Example: month 11 parsed in February gives the previous year's number.
            If kekka_m = 10 Or kekka_m = 11 Or kekka_m = 12 Then
                If now_m = 1 Or now_m = 2 Or now_m = 3 Then
                    now_y -= 1
                End If
            End If
            Return now_y.ToString & "-" & kekka.ToString("MM-dd HH:mm")
        Catch ex As Exception
            ' On failure the marker text includes the string as rewritten, not the original input.
            Return "日時変換エラー[" & moto_nitiji & "]"
        End Try
    End Function
#End Region

#Region "基準になる日時"
    ''' <summary>
    ''' Builds "MM/dd", adding " HH:mm" when fun is True and a leading "yyyy " when nen is True. The
    ''' "/" in a custom format is the current culture's date separator.
    ''' </summary>
    Public Function gen_nitiji(nen As Boolean, fun As Boolean) As String
        Dim dateNow As DateTime = DateTime.Now


        Dim kekka As String
        If fun Then
            kekka = dateNow.ToString("MM/dd HH:mm")
        Else
            kekka = dateNow.ToString("MM/dd")
        End If

        If nen Then
            Return dateNow.ToString("yyyy") & " " & kekka
        End If
        Return kekka
    End Function

#End Region

#Region "郵便番号チェック"
    ''' <summary>
    ''' Normalises to half-width and drops spaces and hyphens, then from the first digit keeps the
    ''' first seven characters and separately collects every later digit. Exactly seven digits are
    ''' required, formatted as "123-4567".
    ''' </summary>
    Public Function yuubin_check(ByVal itigyou As String) As String

        itigyou = itigyou.Trim
        Dim yuubin As String = Nothing
        Dim suuji As String = Nothing
        Dim suuji_start As Boolean = False
        itigyou = StrConv(itigyou, VbStrConv.Narrow, 0)
        itigyou = itigyou.Replace(" ", "")
        itigyou = itigyou.Replace("-", "")
        itigyou = itigyou.Trim
        For j As Integer = 0 To itigyou.Length - 1
            Dim moji As String
            moji = itigyou.Substring(j, 1)
            If suuji_start = False Then
                Select Case moji
                    Case "1", "2", "3", "4", "5", "6", "7", "8", "9", "0"
                        yuubin = moji
                        suuji = moji
                        suuji_start = True
                    Case Else
                End Select
            Else
                ' Any character is appended, not only digits, so "12A45678" has seven digits yet
                ' yuubin "12A4567"; the Integer.Parse check below rejects that case.
                If yuubin.Length < 7 Then
                    yuubin &= moji

                End If
                Select Case moji
                    Case "1", "2", "3", "4", "5", "6", "7", "8", "9", "0"
                        suuji &= moji

                    Case Else
                        '末尾はいろいろくるはず
                End Select
            End If
        Next


        If yuubin = Nothing Then
            Return ""
        End If
        ' Extra digits after the code also fail here: "123-4567 Apt 8" collects eight digits and
        ' returns "".
        If suuji.Length <> 7 Then
            Return ""
        End If

        Try
            Dim kakunin As Integer = Integer.Parse(yuubin)
        Catch ex As Exception
            yuubin = Nothing
        End Try
        If yuubin = Nothing Then
            Return ""
        End If
        yuubin = yuubin.Substring(0, 3) & "-" & yuubin.Substring(3)
        Return yuubin
    End Function
#End Region

#Region "TEL"
    ''' <summary>
    ''' Same scan as yuubin_check, but two candidates are kept, and the 11-character one is used
    ''' when it is fully numeric, otherwise the 10-character one. Dashes are inserted by length and
    ''' prefix.
    ''' </summary>
    Public Function TEL_check(ByVal itigyou As String) As String

        itigyou = itigyou.Trim
        Dim tel As String = Nothing
        Dim tel_2 As String = Nothing
        Dim suuji As String = Nothing
        Dim kekka As String
        Dim suuji_start As Boolean = False
        itigyou = StrConv(itigyou, VbStrConv.Narrow, 0)
        itigyou = itigyou.Replace(" ", "")
        itigyou = itigyou.Replace("-", "")
        itigyou = itigyou.Trim
        For j As Integer = 0 To itigyou.Length - 1
            Dim moji As String
            moji = itigyou.Substring(j, 1)
            If suuji_start = False Then
                Select Case moji
                    Case "1", "2", "3", "4", "5", "6", "7", "8", "9", "0"
                        tel = moji
                        tel_2 = moji
                        suuji = moji
                        suuji_start = True
                    Case Else
                End Select
            Else
                ' Two candidates are built from the first digit on: tel keeps 10 characters and
                ' tel_2 keeps 11. suuji counts every later digit and must come to 10 or 11.
                If tel.Length < 10 Then
                    tel &= moji

                End If
                If tel_2.Length < 11 Then
                    tel_2 &= moji
                End If

                Select Case moji
                    Case "1", "2", "3", "4", "5", "6", "7", "8", "9", "0"
                        suuji &= moji

                    Case Else
                        '末尾は全部はいってくるはず
                End Select
            End If
        Next


        If tel = Nothing Then
            Return ""
        End If
        If Not suuji.Length = 10 And Not suuji.Length = 11 Then
            '10か11文字に収まるはず
            Return ""
        End If


        ' Example: ten digits followed by a letter give an 11-character tel_2 ending in that
        ' letter; ULong.Parse fails, kekka stays Nothing and tel is tried next.
        If tel_2.Length = 11 Then
            Try
                Dim kakunin As ULong = ULong.Parse(tel_2)
                kekka = tel_2
            Catch ex As Exception
                kekka = Nothing
            End Try
        End If

        If kekka = Nothing Then
            Try
                Dim kakunin As ULong = ULong.Parse(tel)
                kekka = tel
            Catch ex As Exception
                kekka = Nothing
            End Try
        End If

        If kekka = Nothing Then
            Return ""
        End If

        If kekka.Length = 10 Then

            ' Ten digits starting with "03" or "06" split 2-4-4, e.g. "0312345678" becomes
            ' "03-1234-5678"; other ten-digit numbers split 3-3-4.
            If kekka.StartsWith("03") = True Or kekka.StartsWith("06") = True Then
                kekka = kekka.Substring(0, 2) & "-" & kekka.Substring(2, 4) & "-" & kekka.Substring(6, 4)
            Else
                kekka = kekka.Substring(0, 3) & "-" & kekka.Substring(3, 3) & "-" & kekka.Substring(6, 4)
            End If
        Else
            ' Eleven digits split 3-4-4, e.g. "09012345678" becomes "090-1234-5678".
            kekka = kekka.Substring(0, 3) & "-" & kekka.Substring(3, 4) & "-" & kekka.Substring(7, 4)
        End If

        Return kekka
    End Function
#End Region

#Region "消費税計算"
    ''' <summary>
    ''' With the selector fixed at 0 the tax is Floor(moto * 0.08). Example: 1234 gives 98.72,
    ''' floored to 98; modori True returns 98, False returns 1234 + 98 = 1332.
    ''' </summary>
    Public Function SyouhiZei(ByVal moto_int As Integer, modori As Boolean) As Integer
        Dim zei_ritu As Double = 0.08
        Dim moto As Integer = moto_int
        Dim kekka As Integer
        Select Case 0
            Case 0  '小数点以下は切り捨て 
                kekka = Floor(moto * zei_ritu)
            Case 1  '小数点以下は切り上げ 
                kekka = Ceiling(moto * zei_ritu)
            Case 2  '小数点以下で四捨五入 
                Dim bunkatu1 As Double = moto * zei_ritu
                kekka = bunkatu1.ToString("C")   '文字列に変換することで四捨五入される
        End Select
        If Not modori Then
            kekka = moto_int + kekka
        End If
        Return kekka
    End Function
#End Region

#Region "価格調整"
    ''' <summary>
    ''' Applies "＋", "－" or "％" (full-width) with tyousei, then the rounding named by syori. A
    ''' non-numeric moto_kakaku throws to the caller, while a non-numeric tyousei_ti counts as 0.
    ''' </summary>
    Public Function kakaku_tyousei(ByVal moto_kakaku As String, ByVal kigou As String, ByVal tyousei_ti As String, syori As String) As Integer
        '価格に対して、何かしらの数値の足されたり引かれたり掛けられたり処理なマンとする。

        'もとになる価格
        Dim moto As Integer = Integer.Parse(moto_kakaku)

        '処理する数値
        Dim tyousei As Integer
        Try
            tyousei = Integer.Parse(tyousei_ti)
        Catch ex As Exception
            tyousei = 0
        End Try


        'もとになる価格に足したり引いたり足したりするところ
        If kigou = "＋" Then
            moto += tyousei
        ElseIf kigou = "－" Then
            moto -= tyousei
        ElseIf kigou = "％" Then
            moto *= tyousei
            ' "/" yields a Double that is rounded when stored back into the Integer. Example: 1234
            ' at 110 gives 135740 / 100 = 1357.4, stored as 1357.
            moto /= 100
        End If

        '細かい桁の変換------------------------------------------------------↓
        Select Case syori

            Case "1円の桁　四捨五入"
                moto = sisya(moto)
            Case "1円の桁　切り上げ"
                moto = kiri_age(moto)
            Case "1円の桁　切捨て"
                moto = kiri_sute(moto)

            Case "10円の桁　四捨五入"
                ' Drops the ones digit, rounds the tens, then scales back. Example: 1357 becomes
                ' 135, then 140, then 1400.
                moto = keta_10(moto)
                moto = sisya(moto)
                moto *= 10
            Case "10円の桁　切り上げ"
                moto = keta_10(moto)
                moto = kiri_age(moto)
                moto *= 10
            Case "10円の桁　切捨て"
                moto = keta_10(moto)
                moto = kiri_sute(moto)
                moto *= 10

            Case "100円の桁　四捨五入"
                moto = keta_100(moto)
                moto = sisya(moto)
                moto *= 100
            Case "100円の桁　切り上げ"
                moto = keta_100(moto)
                moto = kiri_age(moto)
                moto *= 100
            Case "100円の桁　切捨て"
                moto = keta_100(moto)
                moto = kiri_sute(moto)
                moto *= 100

        End Select
        '細かい桁の変換------------------------------------------------------↑

        If moto <= 0 Then
            ' Any result at or below zero becomes 1, so the function never returns less than 1.
            moto = 1
        End If

        Return moto
    End Function
#Region "細かい桁を四捨五入"
    ''' <summary>
    ''' Rounds to a multiple of ten from the last decimal digit: 1 to 4 round down, 5 to 9 round up,
    ''' and only one branch can match. Example: 1234 gives 1230, 1235 gives 1240.
    ''' </summary>
    Private Function sisya(moto As Integer) As Integer
        Dim mojiretu As String = moto.ToString
        sisya = moto
        If mojiretu.EndsWith("1") Then
            sisya -= 1
        End If
        If mojiretu.EndsWith("2") Then
            sisya -= 2
        End If
        If mojiretu.EndsWith("3") Then
            sisya -= 3
        End If
        If mojiretu.EndsWith("4") Then
            sisya -= 4
        End If

        If mojiretu.EndsWith("5") Then
            sisya += 5
        End If
        If mojiretu.EndsWith("6") Then
            sisya += 4
        End If
        If mojiretu.EndsWith("7") Then
            sisya += 3
        End If
        If mojiretu.EndsWith("8") Then
            sisya += 2
        End If
        If mojiretu.EndsWith("9") Then
            sisya += 1
        End If

    End Function
#End Region

#Region "細かい桁を切り上げ"
    ''' <summary>
    ''' Raises to the next multiple of ten unless the value already ends in 0. Example: 1231 gives
    ''' 1240.
    ''' </summary>
    Private Function kiri_age(moto As Integer) As Integer
        Dim mojiretu As String = moto.ToString
        kiri_age = moto
        If mojiretu.EndsWith("1") Then
            kiri_age += 9
        End If
        If mojiretu.EndsWith("2") Then
            kiri_age += 8
        End If
        If mojiretu.EndsWith("3") Then
            kiri_age += 7
        End If
        If mojiretu.EndsWith("4") Then
            kiri_age += 6
        End If

        If mojiretu.EndsWith("5") Then
            kiri_age += 5
        End If
        If mojiretu.EndsWith("6") Then
            kiri_age += 4
        End If
        If mojiretu.EndsWith("7") Then
            kiri_age += 3
        End If
        If mojiretu.EndsWith("8") Then
            kiri_age += 2
        End If
        If mojiretu.EndsWith("9") Then
            kiri_age += 1
        End If

    End Function
#End Region

#Region "細かい桁を切捨て"
    ''' <summary>
    ''' Subtracts the last digit. Example: 1239 gives 1230.
    ''' </summary>
    Private Function kiri_sute(moto As Integer) As Integer
        Dim mojiretu As String = moto.ToString
        kiri_sute = moto
        If mojiretu.EndsWith("1") Then
            kiri_sute -= 1
        End If
        If mojiretu.EndsWith("2") Then
            kiri_sute -= 2
        End If
        If mojiretu.EndsWith("3") Then
            kiri_sute -= 3
        End If
        If mojiretu.EndsWith("4") Then
            kiri_sute -= 4
        End If

        If mojiretu.EndsWith("5") Then
            kiri_sute -= 5
        End If
        If mojiretu.EndsWith("6") Then
            kiri_sute -= 6
        End If
        If mojiretu.EndsWith("7") Then
            kiri_sute -= 7
        End If
        If mojiretu.EndsWith("8") Then
            kiri_sute -= 8
        End If
        If mojiretu.EndsWith("9") Then
            kiri_sute -= 9
        End If

    End Function
#End Region

#Region "1の位を削る"
    ''' <summary>
    ''' Drops the last digit via text. A one-digit value leaves "", and Integer.Parse throws to the
    ''' caller.
    ''' </summary>
    Private Function keta_10(moto As Integer) As Integer
        'まず変換
        Dim mt As String = moto.ToString
        '文字列の末端一文字を切り取る
        mt = mt.Substring(0, mt.Length - 1)

        Return Integer.Parse(mt)

    End Function
#End Region

#Region "10の位をけず"
    ''' <summary>
    ''' Drops the last two digits via text; values under 100 leave "" or "-" and Integer.Parse
    ''' throws.
    ''' </summary>
    Private Function keta_100(moto As Integer) As Integer
        'まず変換
        Dim mt As String = moto.ToString
        '文字列の末端二文字を切り取る
        mt = mt.Substring(0, mt.Length - 2)

        Return Integer.Parse(mt)

    End Function
#End Region

#End Region


#Region "文字入力を制限"
    ''' <summary>
    ''' Disables the IME, replaces the right-click menu with an empty one, and attaches the digit
    ''' filter. Key_suumi_nomi_2 keeps the default menu.
    ''' </summary>
    Public Sub Key_suumi_nomi(tbox As TextBox)
        '数値の0～9とBackspace（文字の削除）の入力だけを許可する
        tbox.ImeMode = ImeMode.Disable
        tbox.ContextMenu = New ContextMenu
        AddHandler tbox.KeyPress, AddressOf tbox_KeyPress
    End Sub
    Public Sub Key_suumi_nomi_2(tbox As TextBox)
        '数値の0～9とBackspace（文字の削除）の入力だけを許可する
        tbox.ImeMode = ImeMode.Disable
        AddHandler tbox.KeyPress, AddressOf tbox_KeyPress
    End Sub

    ''' <summary>
    ''' Characters are compared by code point, so anything outside "0" to "9" except Backspace is
    ''' swallowed, including full-width digits and "-".
    ''' </summary>
    Private Sub tbox_KeyPress(sender As Object, e As KeyPressEventArgs)
        '入力された文字が0～9でないときは、イベントをキャンセルする
        If e.KeyChar < "0"c OrElse "9"c < e.KeyChar Then
            'Backspaceキーが押されたときは何もしない
            If e.KeyChar <> ControlChars.Back Then
                e.Handled = True
            End If
        End If
    End Sub

#End Region

#Region "文字数をカウント"
    ''' <summary>
    ''' Whitespace-only text shows "0字" and leaves the colour unchanged; otherwise the full length,
    ''' spaces included, is shown. Example: a limit of 10 with 12 characters gives "12字" in red.
    ''' </summary>
    Public Sub textbox_mojisuu(txt_box As TextBox, jisuu As Integer, lbl_ji As Label)
        '文字数をラベルに表示し、上限の文字数を超えたら赤くする
        If txt_box.Text.Trim = "" Then
            lbl_ji.Text = "0字"
            Exit Sub
        End If

        Dim moji_suu As Integer = txt_box.Text.Length
        lbl_ji.Text = moji_suu.ToString & "字"
        If moji_suu > jisuu Then
            lbl_ji.ForeColor = Color.Red
        Else
            lbl_ji.ForeColor = Color.Black
        End If
    End Sub
#End Region

#Region "曜日変換"
    ''' <summary>
    ''' Maps "0" to "6" Sunday-first, as DayOfWeek numbers do, into the bracketed markers that
    ''' dtSTR_UNIX_henkan and nitiji_henkan strip; any other input returns Nothing.
    ''' </summary>
    Public Function youbi_henkan(ByVal str As String) As String
        '数字で入ってきた曜日を形に変える
        Select Case str
            Case "0"
                Return "（日）"
            Case "1"
                Return "（月）"
            Case "2"
                Return "（火）"
            Case "3"
                Return "（水）"
            Case "4"
                Return "（木）"
            Case "5"
                Return "（金）"
            Case "6"
                Return "（土）"
        End Select

    End Function
#End Region

#Region "Msgboxてんめつ"
    Public Sub msg_box_tenmetu(pnl As Panel)
        Dim n As Integer = 0
        ' Runs for n = 0 to 10, eleven steps of about 500 ms each, alternating colours, and ends
        ' on LemonChiffon because n = 10 is even.
        Do Until n > 10
            SleepDoEvents(500)
            Select Case n Mod 2
                Case 0
                    pnl.BackColor = Color.LemonChiffon
                Case Else
                    pnl.BackColor = Color.HotPink
            End Select
            n += 1
        Loop
    End Sub
    ''' <summary>
    ''' Sleeps in 100 ms slices and pumps messages between them, so the form keeps repainting; the
    ''' wait is rounded up to a multiple of 100 (250 gives three slices), and 0 or less does not
    ''' wait.
    ''' </summary>
    Sub SleepDoEvents(ByVal mSec As Long)
        Dim i As Long
        For i = 0 To mSec - 1 Step 100
            'スレッドを100ミリ秒スリープ
            System.Threading.Thread.Sleep(100)
            'たまっているイベントを処理する
            Application.DoEvents()
        Next i
    End Sub
#End Region

End Class
