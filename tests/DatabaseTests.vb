' Starts the SQL Server stand-in (stubs/SqlServer, built beforehand) on a fresh copy of pubs and
' stops it after the test.
Public Class StandIn
    Implements IDisposable

    ReadOnly Server As Process

    Public Sub New()
        ' Deleting the new temporary file leaves a free name, so the server finds no database and
        ' loads pubs.sql into a new one, giving each test fresh data.
        Dim db = Path.GetTempFileName()
        File.Delete(db)
        ' The path climbs from the test output folder to the folder that holds stubs, so the
        ' server project must be built in Debug before the tests run.
        Dim dll = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll")
        Server = Process.Start(New ProcessStartInfo("dotnet", """" & dll & """ """ & db & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' The server prints its first line only after the listener has started, so waiting for it
        ' keeps the first connection from being refused.
        Server.StandardOutput.ReadLine()
    End Sub

    Public Function Query(sql As String) As Object
        ' Clearing the pools makes each query open a new connection, so no pooled connection to an
        ' earlier, killed server process is reused.
        SqlConnection.ClearAllPools()
        Using connection As New SqlConnection("data source=localhost;initial catalog=pubs;user id=sa")
            connection.Open()
            Return New SqlCommand(sql, connection).ExecuteScalar()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        SqlConnection.ClearAllPools()
        ' The server's accept loop never ends, so it is killed; waiting for the exit frees port
        ' 1433 before the next test starts its own server.
        Server.Kill()
        Server.WaitForExit()
    End Sub

End Class

Public Class DatabaseTests

    Function Find(form As Form1, titleId As String) As DataRow
        Return Data(form).Tables("titles").Select("title_id='" & titleId & "'")(0)
    End Function

    Function OpenDB() As Form1
        Dim form = Open()
        Click(form, "btnReadDB")
        Return form
    End Function

    <Fact>
    Sub ReadDBFillsPublishersAndTitles()
        Dim form = Open()
        Assert.Throws(Of SqlException)(Sub() Click(form, "btnReadDB"))
        Assert.True(Enabled(form, "btnReadDB") And Enabled(form, "btnReadFile"))
        form.Close()
        SqlConnection.ClearAllPools()
        Using server As New StandIn
            form = OpenDB()
            Dim publishers = Listed(form)
            Assert.Equal(4, publishers.Rows.Count)
            ' Ordered by pub_id, the four publishers have 3, 2, 3 and 0 titles through the form's
            ' relation.
            Assert.Equal({3, 2, 3, 0}, publishers.Select("", "pub_id").Select(Function(p) p.GetChildRows("出版物リスト").Length))
            Assert.Equal(19.99D, CDec(Find(form, "HL1001")("price")))
            Assert.True(Enabled(form, "btnWriteFile"))
            Assert.False(Enabled(form, "btnReadDB") Or Enabled(form, "btnReadFile"))
            form.Close()
        End Using
    End Sub

    <Fact>
    Sub SaveDBWritesEveryLoggedChange()
        Using server As New StandIn
            Dim form = OpenDB()
            Edit(Find(form, "HL1001"), "Tides Again", 22.5D)
            Edit(Find(form, "HL1002"), "O'Neil's Light", 12.5D)
            Edit(Find(form, "HL1001"), "Tides Third", 23D)
            Edit(Find(form, "NM3003"), "Coastal Charts", 8.5D)
            ' The trigger is SQLite syntax passed through the server; it aborts every update of
            ' titles, so the first save throws and must still leave its changes for the second.
            server.Query("CREATE TRIGGER busy BEFORE UPDATE ON titles BEGIN SELECT RAISE(ABORT, 'titles are locked'); END")
            Assert.Throws(Of SqlException)(Sub() Click(form, "btnSaveDB"))
            server.Query("DROP TRIGGER busy")
            Assert.Equal("すべての変更をデータベースに反映しました。", Click(form, "btnSaveDB"))
            Assert.Equal(8.5D, CDec(server.Query("SELECT price FROM titles WHERE title_id='NM3003'")))
            Assert.Equal("Tides Third", server.Query("SELECT title FROM titles WHERE title_id='HL1001' AND price=23"))
            Assert.Equal("O'Neil's Light", server.Query("SELECT title FROM titles WHERE title_id='HL1002'"))
            Assert.Equal(0, Data(form).Tables("update_log").Rows.Count)
            Assert.False(Enabled(form, "btnSaveDB"))
            form.Close()
        End Using
    End Sub

    <Fact>
    Sub SaveDBReportsRowsChangedByAnotherUser()
        Using server As New StandIn
            Dim form = OpenDB()
            ' Changing KB2001 after the form read it makes the form's later update of that row
            ' match nothing, so one row fails while KB2002 is still saved.
            server.Query("UPDATE titles SET title='Taken' WHERE title_id='KB2001'")
            Edit(Find(form, "KB2001"), "Mine", 24.95D)
            Edit(Find(form, "KB2002"), "Birds at Dusk", 11D)
            Assert.Equal("1 件更新できませんでした。他のユーザーが変更した可能性があります。", Click(form, "btnSaveDB"))
            Assert.Equal("Taken", server.Query("SELECT title FROM titles WHERE title_id='KB2001'"))
            Assert.Equal("Birds at Dusk", server.Query("SELECT title FROM titles WHERE title_id='KB2002'"))
            form.Close()
        End Using
    End Sub

    <Fact>
    Sub EditsSavedToFileReachTheDatabase()
        Using server As New StandIn
            Dim form = OpenDB()
            Edit(Find(form, "NM3002"), "Rivers Redrawn", 3.49D)
            Click(form, "btnWriteFile")
            form.Close()
            ' A new form knows the edit only from the file, so the save shows that the log read
            ' back from XML drives the update.
            form = Open()
            Click(form, "btnReadFile")
            Click(form, "btnSaveDB")
            Assert.Equal("Rivers Redrawn", server.Query("SELECT title FROM titles WHERE title_id='NM3002' AND price=3.49"))
            form.Close()
        End Using
    End Sub

End Class
