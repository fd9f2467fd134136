<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Drives Form1 as a user does: shows it, clicks its buttons and closes the MsgBox that a click shows.
Public Module Ui

    Function Open() As Form1
        Dim form As New Form1
        ' Show raises the form's Load event before any test reads the grid or clicks a button.
        form.Show()
        Return form
    End Function

    ' The table that the grid lists.
    Function Listed(form As Form1) As DataTable
        Return CType(form.Controls("DataGrid1"), DataGrid).DataSource
    End Function

    Function Data(form As Form1) As DataSet
        Return Listed(form).DataSet
    End Function

    ' Clicks the button and returns the text of the MsgBox it shows, after closing it.
    Function Click(form As Form1, name As String) As String
        Dim text As String = Nothing
        ' A MsgBox runs its own modal loop inside PerformClick, so this Windows Forms timer ticks
        ' in that loop every 50 ms, reads the box's text and closes it, letting the click return.
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick,
            Sub()
                For Each box As Form In Application.OpenForms
                    If box.GetType().Name = "MessageBoxForm" Then
                        ' The box is found by type name and its text read from a non-public field;
                        ' if the field is absent, GetField returns Nothing and GetValue throws.
                        text = box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)
                        box.Close()
                        ' Leaving the loop right after Close keeps it from going on through
                        ' OpenForms once the collection has changed.
                        Exit For
                    End If
                Next
            End Sub
        timer.Start()
        Try
            ' An exception from the click handler leaves PerformClick and reaches the test, as the
            ' Assert.Throws tests expect, while Finally still disposes the timer.
            CType(form.Controls(name), Button).PerformClick()
        Finally
            timer.Dispose()
        End Try
        Return text
    End Function

    Function Enabled(form As Form1, name As String) As Boolean
        Return form.Controls(name).Enabled
    End Function

    ' Edits a title row as the grid does.
    Sub Edit(row As DataRow, title As String, price As Decimal)
        ' One BeginEdit and EndEdit pair commits both columns as one change, so the form logs a
        ' single row for it, as EditLogsNewAndOldValues expects.
        row.BeginEdit()
        row("title") = title
        row("price") = price
        row.EndEdit()
    End Sub

End Module

Public Class FormTests

    Const Xml = "<DataSet1 xmlns=""http://www.tempuri.org/DataSet1.xsd"">" &
        "<publishers><pub_id>0101</pub_id><pub_name>Harbor</pub_name></publishers>" &
        "<titles><title_id>HL1</title_id><title>Tides</title><pub_id>0101</pub_id><price>19.99</price></titles>" &
        "<update_log><title_id>HL1</title_id><title>Tides</title><org_title>Tide</org_title><price>19.99</price><org_price>9.5</org_price></update_log>" &
        "</DataSet1>"

    ' Opens the form on a pub.xml with one publisher, one title and one logged edit.
    Function OpenFile() As Form1
        File.WriteAllText("pub.xml", Xml)
        Dim form = Open()
        Click(form, "btnReadFile")
        Return form
    End Function

    <Fact>
    Sub StartBindsPublishersAndAddsTheLog()
        Dim form = Open()
        Dim ds = Data(form)
        Assert.Same(ds.Tables("publishers"), Listed(form))
        Dim relation = ds.Relations("出版物リスト")
        Assert.Same(ds.Tables("publishers").Columns("pub_id"), relation.ParentColumns(0))
        Assert.Same(ds.Tables("titles").Columns("pub_id"), relation.ChildColumns(0))
        Assert.NotNull(ds.Tables("update_log"))
        form.Close()
    End Sub

    <Fact>
    Sub ReadFileLoadsTablesAndLog()
        File.Delete("pub.xml")
        Dim form = Open()
        Assert.Throws(Of FileNotFoundException)(Sub() Click(form, "btnReadFile"))
        Assert.True(Enabled(form, "btnReadDB") And Enabled(form, "btnReadFile"))
        form.Close()
        form = OpenFile()
        Dim ds = Data(form)
        Assert.Equal("Harbor", ds.Tables("publishers").Rows(0)("pub_name"))
        Assert.Equal(19.99D, ds.Tables("titles").Rows(0)("price"))
        Assert.Equal("Tide", ds.Tables("update_log").Rows(0)("org_title"))
        ' The log keeps prices as Single, so they compare with F literals, while titles keep the
        ' Decimal 19.99D.
        Assert.Equal(9.5F, ds.Tables("update_log").Rows(0)("org_price"))
        Assert.False(Enabled(form, "btnReadDB") Or Enabled(form, "btnReadFile"))
        Assert.True(Enabled(form, "btnWriteFile"))
        form.Close()
    End Sub

    <Fact>
    Sub EditLogsNewAndOldValues()
        Dim form = OpenFile()
        Dim ds = Data(form)
        ' Clearing the row logged in pub.xml leaves only the one this edit adds, whose items run
        ' new title, old title, new price, old price.
        ds.Tables("update_log").Clear()
        Edit(ds.Tables("titles").Rows(0), "Tides II", 21.5D)
        Dim log = ds.Tables("update_log").Rows
        Assert.Equal(1, log.Count)
        Assert.Equal(New Object() {"HL1", "Tides II", "Tides", 21.5F, 19.99F}, log(0).ItemArray)
        Assert.True(Enabled(form, "btnSaveDB"))
        form.Close()
    End Sub

    <Fact>
    Sub WriteFileKeepsTheLog()
        Dim form = OpenFile()
        Edit(Data(form).Tables("titles").Rows(0), "Tides II", 21.5D)
        Assert.Equal("XMLファイルに作業状態を保存しました", Click(form, "btnWriteFile"))
        form.Close()
        form = Open()
        Click(form, "btnReadFile")
        Dim log = Data(form).Tables("update_log").Rows
        ' One row came from pub.xml and the edit added a second; both must come back, with the
        ' edited title in the second.
        Assert.Equal(2, log.Count)
        Assert.Equal("Tides II", log(1)("title"))
        Assert.Equal("Tides II", Data(form).Tables("titles").Rows(0)("title"))
        form.Close()
    End Sub

    <Fact>
    Sub ConvQuateDoublesEveryQuote()
        Dim form As New Form1
        Assert.Equal("O''Neil", form.ConvQuate("O'Neil"))
        ' Each quote is doubled on its own, so the adjacent pair becomes four quotes.
        Assert.Equal("''a''''b''", form.ConvQuate("'a''b'"))
    End Sub

End Class
