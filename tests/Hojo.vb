Imports System.Reflection
Imports Microsoft.Win32

''' <summary>
''' テスト用の補助（試用の案内の後から始める・メッセージボックスを閉じる・DBを作る）
''' </summary>
Public Module Hojo
    ''' <summary>
    ''' The HKCU key that Junbi fills and that the tests delete or extend.
    ''' </summary>
    Public Const REG_ID As String = "SOFTWARE\Soft_CS\KEY\ID"

    ''' <summary>初回起動が残す id と ins を書く（試用の案内の後から始める）</summary>
    Public Sub Junbi()
        ' CreateSubKey opens the key if it exists, so the values are overwritten each time.
        Dim regkey = Registry.CurrentUser.CreateSubKey(REG_ID)
        regkey.SetValue("id", "ABCDEGHIJKMP")
        regkey.SetValue("ins", "1234567890")
    End Sub

    ''' <summary>sousa の間に出たメッセージボックスの本文を集めて閉じる</summary>
    Public Function Msg(ByVal sousa As Action) As List(Of String)
        Dim bun As New List(Of String)
        ' The tick is handled on the UI thread while the modal box runs its message loop. Any open
        ' form with a private msgbox_text field has that text recorded in order and is then
        ' closed, which lets sousa continue.
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
                                   Dim fi = f.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                   If fi IsNot Nothing Then
                                       bun.Add(CStr(fi.GetValue(f)))
                                       f.Close()
                                   End If
                               Next
                           End Sub
        t.Start()
        Try
            sousa()
        Finally
            ' Disposing in Finally stops the timer even when sousa throws, so it cannot close
            ' boxes in later tests.
            t.Dispose()
        End Try
        Return bun
    End Function

    Public ReadOnly Property Main As fmMain
        Get
            ' This is the My.Forms default instance. Setting it to Nothing makes the next access
            ' create a new form.
            Return CSretry.My.MyProject.Forms.fmMain
        End Get
    End Property

    Public ReadOnly Property Con_str As String
        Get
            Return CSretry.My.MySettings.Default.db_con_str
        End Get
    End Property

    ''' <summary>db_con_str の |DataDirectory| を新しい一時フォルダにする</summary>
    Public Function Atarashii_folder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath, Path.GetRandomFileName)
        Directory.CreateDirectory(folder)
        ' The connection string resolves |DataDirectory| through this AppDomain value, so each
        ' call points Con_str at a new, empty location.
        AppDomain.CurrentDomain.SetData("DataDirectory", folder)
        Return folder
    End Function

    ''' <summary>fmMain と同じように新しいDBを作る（DB_sinnki とスキーマファイル）</summary>
    Public Function Atarashii_DB() As Ctl_DB
        Atarashii_folder()
        Dim db As New Ctl_DB(Con_str)
        ' In a new folder the first DB_sinnki returns True, unlike the False seen on an existing
        ' file.
        Assert.True(db.DB_sinnki())
        Assert.True(db.DB_Transaction(File.ReadAllText(Path.Combine(Main.exe_iti, "schema.sql"))))
        Return db
    End Function

    ''' <summary>プログラムと同じく My.Forms の fmMain を新しく開く</summary>
    Public Function Kidou() As fmMain
        Atarashii_folder()
        CSretry.My.MyProject.Forms.fmMain = Nothing
        Main.Show()
        Return Main
    End Function

    ''' <summary>exe_iti\error_log を空にし、sousa の後に書かれたログを読む</summary>
    Public Function Log(ByVal sousa As Action) As String
        Dim folder As String = Path.Combine(Main.exe_iti, "error_log")
        ' The folder is deleted first so only logs written by sousa are read. If sousa writes
        ' none, the result is "".
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        sousa()
        Dim kaki As New List(Of String)
        If Not Directory.Exists(folder) Then Return ""
        For Each f In Directory.GetFiles(folder)
            ' Log files are read as Shift_JIS, and several files are joined with CRLF.
            kaki.Add(File.ReadAllText(f, Text.Encoding.GetEncoding("shift_jis")))
        Next
        Return String.Join(vbCrLf, kaki)
    End Function

    ''' <summary>db_con_str のDBが pass で開けるか（Nothing はパスワードなし）</summary>
    Public Function Hirakeru(ByVal pass As String) As Boolean
        ' Nothing leaves the password out of the connection string. The count query forces a read,
        ' and any exception from opening or reading gives False.
        Using conn As New SQLiteConnection(Con_str & If(pass Is Nothing, "", "Password=" & pass & ";"))
            Try
                conn.Open()
                Using cm As New SQLiteCommand("SELECT COUNT(*) FROM sqlite_master", conn)
                    cm.ExecuteScalar()
                End Using
                Return True
            Catch
                Return False
            End Try
        End Using
    End Function

    ''' <summary>一覧画面と同じく Tヤフオク を読んだ表のグリッド（チェック列は☑、新規行なし）</summary>
    Public Function Grid(ByVal db As Ctl_DB, ByVal sql As String) As DataGridView
        Dim dt As New DataTable
        Assert.True(db.syutoku(dt, sql))
        ' The BindingContext lets the grid create rows from DataSource without being placed on a
        ' form. No new row is shown, matching the list screen.
        Dim dgv As New DataGridView With {.AllowUserToAddRows = False, .BindingContext = New BindingContext}
        dgv.DataSource = dt
        ' Ctl_DB and Ctl_DGV find the check column by this header, as the renaming tests show.
        dgv.Columns("チェック").HeaderText = "☑"
        Return dgv
    End Function

    ''' <summary>sql の1列目を文字列の並びで返す</summary>
    Public Function Retu(ByVal db As Ctl_DB, ByVal sql As String) As String()
        Dim dt As New DataTable
        Assert.True(db.syutoku(dt, sql))
        ' Values come back through ToString, so NULL becomes "" and Boolean cells become True or
        ' False.
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString).ToArray
    End Function

    Public Function Items(ByVal cmb As ComboBox) As String()
        Return cmb.Items.Cast(Of Object).Select(Function(o) o.ToString).ToArray
    End Function
End Module
