<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

#Region "Windows フォーム デザイナで生成されたコード "

    'Form がコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。 
    'コード エディタを使って変更しないでください。
    Friend WithEvents btnWriteFile As System.Windows.Forms.Button
    Friend WithEvents SqlConnection1 As System.Data.SqlClient.SqlConnection
    Friend WithEvents SqlDataAdapter2 As System.Data.SqlClient.SqlDataAdapter
    Friend WithEvents SqlSelectCommand2 As System.Data.SqlClient.SqlCommand
    Friend WithEvents DataGrid1 As System.Windows.Forms.DataGrid
    Friend WithEvents SqlDataAdapter1 As System.Data.SqlClient.SqlDataAdapter
    Friend WithEvents SqlSelectCommand1 As System.Data.SqlClient.SqlCommand
    Friend WithEvents DataSet11 As WindowsApplication1.DataSet1
    Friend WithEvents btnReadFile As System.Windows.Forms.Button
    Friend WithEvents btnReadDB As System.Windows.Forms.Button
    Friend WithEvents btnSaveDB As System.Windows.Forms.Button
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection
        Me.SqlDataAdapter2 = New System.Data.SqlClient.SqlDataAdapter
        Me.SqlSelectCommand2 = New System.Data.SqlClient.SqlCommand
        Me.DataGrid1 = New System.Windows.Forms.DataGrid
        Me.btnWriteFile = New System.Windows.Forms.Button
        Me.btnReadFile = New System.Windows.Forms.Button
        Me.btnSaveDB = New System.Windows.Forms.Button
        Me.SqlDataAdapter1 = New System.Data.SqlClient.SqlDataAdapter
        Me.SqlSelectCommand1 = New System.Data.SqlClient.SqlCommand
        Me.btnReadDB = New System.Windows.Forms.Button
        Me.DataSet11 = New WindowsApplication1.DataSet1
        CType(Me.DataGrid1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataSet11, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'SqlConnection1
        '
        Me.SqlConnection1.ConnectionString = "data source=localhost;initial catalog=pubs;persist security info=False;user id=" & _
        "sa;workstation id=devpc.example;packet size=4096"
        '
        'SqlDataAdapter2
        '
        Me.SqlDataAdapter2.SelectCommand = Me.SqlSelectCommand2
        Me.SqlDataAdapter2.TableMappings.AddRange(New System.Data.Common.DataTableMapping() {New System.Data.Common.DataTableMapping("Table", "titles", New System.Data.Common.DataColumnMapping() {New System.Data.Common.DataColumnMapping("title_id", "title_id"), New System.Data.Common.DataColumnMapping("title", "title"), New System.Data.Common.DataColumnMapping("type", "type"), New System.Data.Common.DataColumnMapping("pub_id", "pub_id"), New System.Data.Common.DataColumnMapping("price", "price"), New System.Data.Common.DataColumnMapping("advance", "advance"), New System.Data.Common.DataColumnMapping("royalty", "royalty"), New System.Data.Common.DataColumnMapping("ytd_sales", "ytd_sales"), New System.Data.Common.DataColumnMapping("notes", "notes"), New System.Data.Common.DataColumnMapping("pubdate", "pubdate")})})
        '
        'SqlSelectCommand2
        '
        Me.SqlSelectCommand2.CommandText = "SELECT title_id, title, pub_id, price FROM titles"
        Me.SqlSelectCommand2.Connection = Me.SqlConnection1
        '
        'DataGrid1
        '
        Me.DataGrid1.DataMember = ""
        Me.DataGrid1.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.DataGrid1.Location = New System.Drawing.Point(16, 16)
        Me.DataGrid1.Name = "DataGrid1"
        Me.DataGrid1.Size = New System.Drawing.Size(368, 224)
        Me.DataGrid1.TabIndex = 0
        '
        'btnWriteFile
        '
        Me.btnWriteFile.Enabled = False
        Me.btnWriteFile.Location = New System.Drawing.Point(16, 248)
        Me.btnWriteFile.Name = "btnWriteFile"
        Me.btnWriteFile.Size = New System.Drawing.Size(184, 32)
        Me.btnWriteFile.TabIndex = 2
        Me.btnWriteFile.Text = "作業状態をXMLファイルに保存"
        '
        'btnReadFile
        '
        Me.btnReadFile.Location = New System.Drawing.Point(392, 64)
        Me.btnReadFile.Name = "btnReadFile"
        Me.btnReadFile.Size = New System.Drawing.Size(184, 32)
        Me.btnReadFile.TabIndex = 3
        Me.btnReadFile.Text = "作業状態をXMLファイルから読込み"
        '
        'btnSaveDB
        '
        Me.btnSaveDB.Enabled = False
        Me.btnSaveDB.Location = New System.Drawing.Point(200, 248)
        Me.btnSaveDB.Name = "btnSaveDB"
        Me.btnSaveDB.Size = New System.Drawing.Size(184, 32)
        Me.btnSaveDB.TabIndex = 5
        Me.btnSaveDB.Text = "すべての変更をデータベースに反映"
        '
        'SqlDataAdapter1
        '
        Me.SqlDataAdapter1.SelectCommand = Me.SqlSelectCommand1
        Me.SqlDataAdapter1.TableMappings.AddRange(New System.Data.Common.DataTableMapping() {New System.Data.Common.DataTableMapping("Table", "publishers", New System.Data.Common.DataColumnMapping() {New System.Data.Common.DataColumnMapping("pub_id", "pub_id"), New System.Data.Common.DataColumnMapping("pub_name", "pub_name"), New System.Data.Common.DataColumnMapping("city", "city"), New System.Data.Common.DataColumnMapping("state", "state"), New System.Data.Common.DataColumnMapping("country", "country")})})
        '
        'SqlSelectCommand1
        '
        Me.SqlSelectCommand1.CommandText = "SELECT pub_name, pub_id FROM publishers"
        Me.SqlSelectCommand1.Connection = Me.SqlConnection1
        '
        'btnReadDB
        '
        Me.btnReadDB.Location = New System.Drawing.Point(392, 24)
        Me.btnReadDB.Name = "btnReadDB"
        Me.btnReadDB.Size = New System.Drawing.Size(184, 32)
        Me.btnReadDB.TabIndex = 6
        Me.btnReadDB.Text = "データベースから読込"
        '
        'DataSet11
        '
        Me.DataSet11.DataSetName = "DataSet1"
        Me.DataSet11.Locale = New System.Globalization.CultureInfo("ja-JP")
        Me.DataSet11.Namespace = "http://www.tempuri.org/DataSet1.xsd"
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 12)
        Me.ClientSize = New System.Drawing.Size(584, 285)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.btnReadDB, Me.btnSaveDB, Me.btnReadFile, Me.btnWriteFile, Me.DataGrid1})
        Me.Name = "Form1"
        Me.Text = "Form1"
        CType(Me.DataGrid1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataSet11, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
