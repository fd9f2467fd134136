' Lets a user edit publishers and their titles in a grid, loaded either from the database through
' two adapters or from pub.xml, and saves the working state back to that file. Edits to title rows
' are caught as they happen and copied into an in-memory update_log table that holds the new and
' prior title and price. Saving to the database replays that log as parameterized UPDATE
' statements, counts the rows that no longer matched, then empties the log. The Load handler must
' run first, because it creates update_log and the relation that the rest relies on.
Imports System.Data.SqlClient

Public Class Form1

    Public Sub New()
        MyBase.New()

        'この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        'InitializeComponent() 呼び出しの後で初期化処理を追加します。

    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim LogTable As DataTable

        ' 更新ログ用データテーブルの定義
        LogTable = DataSet11.Tables.Add("update_log")

        LogTable.Columns.Add("title_id", Type.GetType("System.String"))
        LogTable.Columns.Add("title", Type.GetType("System.String"))
        LogTable.Columns.Add("org_title", Type.GetType("System.String"))
        LogTable.Columns.Add("price", Type.GetType("System.Single"))
        LogTable.Columns.Add("org_price", Type.GetType("System.Single"))

        ' 出版社情報への入力を行うためのデータをバインド
        Dim dr As DataRelation = New DataRelation( _
        "出版物リスト", _
        DataSet11.Tables("publishers").Columns("pub_id"), _
        DataSet11.Tables("titles").Columns("pub_id"))

        ' Linking titles to publishers by pub_id lets the grid, bound to publishers below,
        ' navigate from each publisher to its titles.
        DataSet11.Relations.Add(dr)

        DataGrid1.DataSource = DataSet11.publishers

        AddHandler DataSet11.Tables("titles").RowChanging, AddressOf Me.dsTitles_RowChanging

    End Sub

    Private Sub btnReadDB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReadDB.Click

        SqlDataAdapter1.Fill(DataSet11)
        SqlDataAdapter2.Fill(DataSet11)

        btnWriteFile.Enabled = True
        btnReadFile.Enabled = False
        btnReadDB.Enabled = False

    End Sub

    Private Sub btnReadFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReadFile.Click

        DataSet11.ReadXml("pub.xml")

        btnWriteFile.Enabled = True
        btnReadDB.Enabled = False
        btnReadFile.Enabled = False

    End Sub

    Private Sub btnWriteFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWriteFile.Click

        DataSet11.WriteXml("pub.xml")
        MsgBox("XMLファイルに作業状態を保存しました")

    End Sub

    ''' <summary>
    ''' Raised before a change to a titles row is committed. While the edit is pending, plain
    ''' indexing returns the proposed new value and DataRowVersion.Current still returns the value
    ''' from before it, so one log row holds both sides. Editing the same row twice logs two rows,
    ''' and the second's originals are the first's new values, so the log must be replayed in order.
    ''' </summary>
    Private Sub dsTitles_RowChanging(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)

        ' Set for every row action, so rows being added to titles also enable saving even though
        ' only changes are logged.
        btnSaveDB.Enabled = True

        ' 行が更新された場合
        If e.Action = DataRowAction.Change Then

            ' 更新ログ書込み
            Dim LogRow As DataRow = DataSet11.Tables("update_log").NewRow()

            LogRow("title_id") = e.Row("title_id")
            LogRow("title") = e.Row("title")
            LogRow("org_title") = e.Row("title", DataRowVersion.Current)
            LogRow("price") = e.Row("price")
            LogRow("org_price") = e.Row("price", DataRowVersion.Current)

            DataSet11.Tables("update_log").Rows.Add(LogRow)

        End If
    End Sub

    ''' <summary>
    ''' Each log entry opens and closes SqlConnection1 on its own, and conflicts are reported as a
    ''' count rather than as exceptions. For example, with three entries where one finds its title
    ''' or price already altered, cCount is 0 once and the message reports one failure.
    ''' </summary>
    Private Sub btnSaveDB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveDB.Click
        Dim i As Integer, MyMsg As String
        Dim FailCount As Integer  ' 書き込み関連変数
        Dim StrSQL As String, uCom As SqlCommand, cCount As Integer

        FailCount = 0  ' 更新できなかった件数の初期化

        ' アップデートログに登録されている数だけLoopする
        For i = 0 To DataSet11.Tables("update_log").Rows.Count - 1

            ' 更新用SQL文構築
            StrSQL = "UPDATE titles SET title=@title, price=@price FROM titles "

            ' The update only matches if title and price still equal the values read before the
            ' edit, a null price matching a null. A row changed by another user meanwhile matches
            ' nothing, and ExecuteNonQuery returns 0.
            StrSQL += "WHERE title_id=@title_id and title=@org_title and (price=@org_price or (price is null and @org_price is null))"

            Debug.Write(StrSQL)

            ' コマンドオブジェクトセット
            uCom = New SqlCommand(StrSQL, Me.SqlConnection1)
            uCom.Parameters.AddWithValue("@title", DataSet11.Tables("update_log").Rows(i)("title"))
            uCom.Parameters.AddWithValue("@price", DataSet11.Tables("update_log").Rows(i)("price"))
            uCom.Parameters.AddWithValue("@title_id", DataSet11.Tables("update_log").Rows(i)("title_id"))
            uCom.Parameters.AddWithValue("@org_title", DataSet11.Tables("update_log").Rows(i)("org_title"))
            uCom.Parameters.AddWithValue("@org_price", DataSet11.Tables("update_log").Rows(i)("org_price"))

            uCom.Connection.Open()
            Try
                cCount = uCom.ExecuteNonQuery
            Finally
                uCom.Connection.Close()
            End Try

            ' 更新できなかった件数
            If cCount = 0 Then
                FailCount += 1
            End If

        Next

        ' 更新ログのクリア
        DataSet11.Tables("update_log").Clear()
        MyMsg = "すべての変更をデータベースに反映しました。"

        If FailCount > 0 Then
            MyMsg = FailCount & " 件更新できませんでした。他のユーザーが変更した可能性があります。"
        End If

        MsgBox(MyMsg)

        btnSaveDB.Enabled = False
    End Sub
    ''' <summary>
    ''' Doubles each single quote. For a'b, InStr gives 2; the left two characters a' plus another
    ''' quote plus b give a''b. The search then resumes at position 4, past both quotes, so the
    ''' added quote is not found again and the loop ends.
    ''' </summary>
    Function ConvQuate(ByVal inbuff As String)

        Dim outbuff As String
        Dim scnt As Integer

        outbuff = inbuff

        ' ' → ''
        scnt = InStr(outbuff, "'")

        Do Until scnt = 0
            outbuff = Strings.Left(outbuff, scnt) + "'" + _
                Strings.Right(outbuff, Len(outbuff) - scnt)
            scnt = InStr(scnt + 2, outbuff, "'")
        Loop

        ConvQuate = outbuff

    End Function

End Class
