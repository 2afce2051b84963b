''' <summary>
''' Helper methods for DataGridView forms: they gather values from selected or checked rows into
''' comma-separated strings, convert between grid check values and the 1/0 integers used for the
''' database, delete rows by key, set the check column, and color rows by listing status. The
''' strings built by Sentaku_gyou and check_to_No are the form gyou_sakujyo takes, which In_list
''' turns into an IN list. Key column names come from SyuKey_No on the shared db object, and deletes
''' go through its UpdateData.
''' </summary>
Public Class Ctl_DGV

    Dim db As Ctl_DB = New Ctl_DB(My.Settings.db_con_str)
    Dim _ctl_str As Ctl_Str = New Ctl_Str

    ''' <summary>
    ''' Joins the syu_key column value of each selected row with commas, in the order SelectedRows
    ''' yields them. Returns Nothing for an empty grid or when no row is selected.
    ''' </summary>
    Public Function Sentaku_gyou(ByVal dgv As DataGridView, ByVal syu_key As String) As String
        '選択行の、指定カラムのをカンマ区切りにして返す

        Dim re_moji As String = Nothing

        If dgv.RowCount = 0 Then
            Return Nothing

        End If

        'セレクトされた行ごとループ
        For Each R As DataGridViewRow In dgv.SelectedRows
            If re_moji = Nothing Then
                re_moji = dgv.Item(syu_key, R.Index).Value.ToString
            Else
                re_moji = re_moji & "," & dgv.Item(syu_key, R.Index).Value.ToString
            End If
        Next

        If re_moji = Nothing Then
            Return Nothing
        Else
            Return re_moji
        End If


    End Function

    Public Function check_to_No(ByVal dgv As DataGridView, ByVal table_mei As String) As String
        'DataGridシリアルNo列のチェックが入った行No（種別key）をカンマ区切りにして返す

        Dim check_col_index As Integer = 99999
        Dim key As String
        Dim re_moji As String

        ' The check column is the one whose header is ☑. 99999 stays as the marker when none is
        ' found, and if several columns match, the last one wins.
        For ii As Integer = 0 To dgv.ColumnCount - 1
            If dgv.Columns(ii).HeaderCell.Value.ToString = "☑" Then
                check_col_index = ii
            End If
        Next

        If check_col_index = 99999 Then
            MessageBox.Show("チェック欄取得エラー21　（管理者へお問い合わせください）", "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End If

        'テーブルの種別key
        key = db.SyuKey_No(table_mei)
        If key = Nothing Then
            Return Nothing
        End If

        '行ループ
        For ii As Integer = 0 To dgv.RowCount - 1
            'チェック列がtrue?
            If dgv(check_col_index, ii).Value?.ToString = "True" Then
                ' A row gets here only when its check cell reads "True"; empty cells are skipped
                ' by Value?.ToString. For example, with rows 0 and 2 checked and keys 15 and 18,
                ' the result is "15,18".
                If re_moji = Nothing Then
                    re_moji = dgv(key, ii).Value.ToString
                Else
                    re_moji = re_moji & "," & dgv(key, ii).Value.ToString
                End If

            End If
        Next

        ' When no row is checked, the user is warned and the caller gets Nothing rather than an
        ' empty string.
        If re_moji = Nothing Then
            MessageBox.Show("チェックが入っていません。", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return Nothing
        End If

        Return re_moji

    End Function

    ''' <summary>
    ''' Only text that upper-cases to "TRUE" counts as checked. A Boolean True passes, but a stored
    ''' 1 becomes "1" and returns False.
    ''' </summary>
    Public Function DB_to_checked(ByVal ob As Object) As Boolean
        '数字・文字をチェックの入っている・いないに変換して返す

        Dim re_moji As String

        'ブール値を文字列に変換
        Try
            ' A Nothing argument throws here and is reported as False.
            re_moji = ob.ToString
        Catch ex As Exception
            Return False
        End Try

        re_moji = re_moji.ToUpper

        If re_moji = "TRUE" Then
            Return True
        End If

        Return False

    End Function

    Public Function CheckBox_to_DB(ByVal cbx As CheckBox) As Integer
        'ウィンドウのチェックボックスの状態を文字列にしてDB格納時にしようする文字列を返す

        If cbx.Checked = True Then
            Return 1
        Else
            Return 0
        End If

    End Function

    Public Function Checked_to_DB(ByVal check As Boolean) As Integer
        'データグリッドビューのチェックボックス(true or false)をDB格納用の文字列（1 or 0）にして返す

        If check = True Then
            Return 1
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Each comma-separated entry of sakujyo_No becomes one IN value matched against the table's
    ''' key column. Returns False when no key name is found, or after an error message when the
    ''' update fails.
    ''' </summary>
    Public Function gyou_sakujyo(ByVal table_mei As String, ByVal sakujyo_No As String) As Boolean
        'データグリッドビューの行を削除する

        'テーブルの種別key
        Dim key As String = db.SyuKey_No(table_mei)
        If key = Nothing Then
            Return False
        End If

        Dim sql As String

        sql = "DELETE FROM " & table_mei & "  WHERE " & key & " IN(" & In_list(sakujyo_No) & ")"

        'DB更新
        If db.UpdateData(sql) = False Then
            MessageBox.Show("データベース更新エラー37 （管理者へお問い合わせください）", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' For example, "12, ab'c" becomes "12,'ab''c'": parts are trimmed, and whole numbers are
    ''' written back as parsed, so " 007" becomes 7. Other parts are quoted, with inner quotes
    ''' doubled.
    ''' </summary>
    Private Function In_list(ByVal csv As String) As String
        'カンマ区切りの値をIN句用のリテラル列にする（整数はそのまま、それ以外は引用符で囲む）
        Dim parts As String() = If(csv, "").Split(","c)
        For i As Integer = 0 To parts.Length - 1
            Dim v As String = parts(i).Trim()
            Dim n As Long
            If Long.TryParse(v, n) Then
                parts(i) = n.ToString()
            Else
                parts(i) = "'" & v.Replace("'", "''") & "'"
            End If
        Next
        Return String.Join(",", parts)
    End Function

    Public Function check_suu(ByVal dgv As DataGridView) As Integer
        'チェックの数を返す

        Dim count As Integer = 0

        Try
            For i As Integer = 0 To (dgv.RowCount - 1)
                ' A cell that cannot convert to Boolean, such as DBNull, throws and is not
                ' counted, and the loop goes on with the next row.
                Try
                    'チェック列がtrue?
                    If CType(dgv("チェック", i).Value, Boolean) = True Then
                        count += 1
                    End If
                Catch
                    Continue For
                End Try
            Next
        Catch
            ' Reached only when something outside the row loop fails, for example when dgv is
            ' Nothing.
            MessageBox.Show("DGVカウントエラー")
            Return 0
        End Try

        Return count

    End Function

    Public Sub check_on_off(ByVal dgv As DataGridView, ByVal check As Boolean)
        'チェックの入れ入れ、外し

        Dim kanryou As Boolean = False

        ' Only selected cells in column index 0 set the check value, and they write to the "チェック"
        ' column of their row. If no such cell is selected, the user is told to select whole rows.
        For Each C As DataGridViewCell In dgv.SelectedCells
            '選択されたcellの列がチェック欄のとき
            If C.ColumnIndex = 0 Then
                dgv("チェック", C.RowIndex).Value = check
                kanryou = True
            End If
        Next

        If kanryou = False Then
            MessageBox.Show("チェックを入れるには、リストの行全体を指定する必要があります。" & vbCrLf & _
                            "リスト一番左の灰色の部分をクリックすると、行全体が選択できます。" & vbCrLf & _
                            "また、ShiftキーやCtrlキーを使い、複数に対して設定することも可能です。", "確認", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

    End Sub

    Public Sub check_on_off_all(ByVal dgv As DataGridView, ByVal check As Boolean)
        'チェック全てON全てOFF

        For i As Integer = 0 To (dgv.RowCount - 1)
            dgv("チェック", i).Value = check
        Next

    End Sub

    Public Sub ti_dainyuu(ByVal dgv As DataGridView, ByVal syu_key As String, ByVal moji As String)

        Dim col_no As Integer

        ' If no header matches, col_no ends equal to ColumnCount, so no selected cell matches and
        ' nothing is written.
        For col_no = 0 To dgv.ColumnCount - 1
            '列名＝syu_key
            If dgv.Columns(col_no).HeaderText = syu_key Then
                Exit For
            End If
        Next

        '選択されたセルごとループ
        For Each C As DataGridViewCell In dgv.SelectedCells
            '選択されたセルの列が列名＝syu_keyのとき
            If C.ColumnIndex = col_no Then

                ' For the check column, "1" sets True and any other text sets False. Other columns
                ' get the text as it is.
                If syu_key = "チェック" Or syu_key = "☑" Then
                    If moji = "1" Then
                        dgv("チェック", C.RowIndex).Value = True
                    Else
                        dgv("チェック", C.RowIndex).Value = False
                    End If
                Else
                    dgv(col_no, C.RowIndex).Value = moji
                End If

            End If

        Next

    End Sub

    Public Sub iroduke(ByVal dgv As DataGridView)
        ' Rows are colored by their 出品状況 text, and other statuses keep their current color. Any
        ' exception, such as a null status, stops the loop silently, and rows colored before it
        ' keep their colors.
        Try
            For i As Integer = 0 To (dgv.RowCount - 1)
                Select Case dgv("出品状況", i).Value.ToString
                    Case "未出品"
                        dgv.Rows(i).DefaultCellStyle.BackColor = Color.Gold
                    Case "出品中"
                        dgv.Rows(i).DefaultCellStyle.BackColor = Color.SkyBlue
                    Case "公開停止中"
                        dgv.Rows(i).DefaultCellStyle.BackColor = Color.Violet
                    Case "落札者あり"
                        dgv.Rows(i).DefaultCellStyle.BackColor = Color.LightGray
                    Case "落札者なし"
                        dgv.Rows(i).DefaultCellStyle.BackColor = Color.LightPink
                End Select
            Next
        Catch
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Same scheme as iroduke for the first three statuses. 販売取引 and 終了 take the gray and pink used
    ''' there for the two 落札 statuses.
    ''' </summary>
    Public Sub iroduke_mbok(ByVal dgv As DataGridView)
        Try
            For i As Integer = 0 To (dgv.RowCount - 1)
                Select Case dgv("出品状況", i).Value.ToString
                    Case "未出品"
                        dgv.Rows(i).DefaultCellStyle.BackColor = Color.Gold
                    Case "出品中"
                        dgv.Rows(i).DefaultCellStyle.BackColor = Color.SkyBlue
                    Case "公開停止中"
                        dgv.Rows(i).DefaultCellStyle.BackColor = Color.Violet
                    Case "販売取引"
                        dgv.Rows(i).DefaultCellStyle.BackColor = Color.LightGray
                    Case "終了"
                        dgv.Rows(i).DefaultCellStyle.BackColor = Color.LightPink
                End Select
            Next
        Catch
            Return
        End Try
    End Sub

End Class
