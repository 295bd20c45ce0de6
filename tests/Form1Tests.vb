''' <summary>The program's jobs through Form1, as a person uses it.</summary>
<Collection("database")>
Public Class Form1Tests
    Private ReadOnly mDatabase As Database

    Public Sub New(database As Database)
        mDatabase = database
        ' Each test gets its own instance, so the tables are emptied before every test.
        mDatabase.Reset()
    End Sub

    <Fact>
    Public Sub StartOpensForm1WithItsTwoTabs()
        Using form = ShowForm1()
            Assert.True(form.Visible)
            Assert.Equal({"CSVファイルへエクスポート", "設定関係"}, form.TabControl1.TabPages.Cast(Of TabPage)().Select(Function(page) page.Text))
        End Using
    End Sub

    <Fact>
    Public Sub SettingsButtonsPutThePickedFoldersInTheirBoxes()
        Dim output = Database.NewOutputFolder()
        Using form = ShowForm1()
            form.SaveFolderForCsvOutput.SelectedPath = output
            ' The folder dialog is answered with OK like any modal window, so the SelectedPath set
            ' beforehand becomes the pick.
            AnswerDialogs(AddressOf form.btn_set_out_path.PerformClick, 1)
            form.TabControl1.SelectedIndex = 1
            form.SaveFolderForGarribex.SelectedPath = mDatabase.TcmsFolder
            AnswerDialogs(AddressOf form.btn_set_garribex_path.PerformClick, 1)
            Assert.Equal(output, form.txt_csv_output_path.Text)
            Assert.Equal(mDatabase.TcmsFolder, form.txt_garribex_path.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ExportWritesTheSeventeenFilesAndSaysSo()
        mDatabase.Insert("TBL_CUSTOMER", "CUSTOMER_CD, NAME", 1, "山田 太郎")
        Dim output = Database.NewOutputFolder()
        Using form = ShowForm1()
            form.txt_csv_output_path.Text = output
            form.txt_garribex_path.Text = mDatabase.TcmsFolder
            form.txtInstance.Text = "SQLExpress"
            ' Exactly one dialog, the completion message, is expected; txtInstance names the
            ' instance the test server serves.
            Assert.Equal({"CSVファイルへエクスポートが完了しました。"}, AnswerDialogs(AddressOf form.btn_csv_output.PerformClick, 1))
            ' Afterwards the progress bar is back at 0 and both buttons are enabled.
            Assert.Equal(0, form.pb_all_export.Value)
            Assert.True(form.btn_csv_output.Enabled AndAlso form.BtnEnd.Enabled)
        End Using

        Dim day = Path.Combine(output, Now.ToString("yyyyMMdd"))
        ' Files land in a folder named by today's yyyyMMdd under the output folder: 7 + 4 + 6 = 17
        ' CSV files across the three subfolders.
        Assert.Equal({7, 4, 6}, {"顧客情報", "営業情報", "システム情報"}.Select(Function(folder) Directory.GetFiles(Path.Combine(day, folder), "*.csv").Length))
        ' Single fails unless exactly one customer file exists; the one inserted customer gives
        ' one data line after the header, read back as Shift_JIS.
        Dim customers = File.ReadAllLines(Directory.GetFiles(day, "顧客データ_*.csv", SearchOption.AllDirectories).Single(), Database.ShiftJis)
        Assert.Equal(2, customers.Length)
        Assert.StartsWith("""顧客コード"",""氏名"",", customers(0))
        Assert.StartsWith("""1"",""山田 太郎"",", customers(1))
    End Sub

    <Fact>
    Public Sub ExportStopsOnABlankOrRemovedOutputFolder()
        Using form = ShowForm1()
            Assert.Equal({"出力先フォルダを指定してください。"}, AnswerDialogs(AddressOf form.btn_csv_output.PerformClick, 1))
            ' A fresh GUID makes a path that cannot exist, which gives the second message instead
            ' of the blank-path one.
            form.txt_csv_output_path.Text = Path.Combine(Path.GetTempPath(), "selravel-removed-" & Guid.NewGuid().ToString("N"))
            Assert.Equal({"指定された出力先フォルダが存在しません。"}, AnswerDialogs(AddressOf form.btn_csv_output.PerformClick, 1))
            Assert.True(form.btn_csv_output.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub ExportWithoutThePasswordFileSaysItCouldNotFinish()
        Using form = ShowForm1()
            form.txt_csv_output_path.Text = Database.NewOutputFolder()
            ' A new empty folder as the TCMS folder has no tcmsdata file, so the password message
            ' comes first and the failure message second.
            form.txt_garribex_path.Text = Database.NewOutputFolder()
            Assert.Equal({"パスワードがありません。", "CSVファイルへエクスポートが完了できませんでした。"},
                         AnswerDialogs(AddressOf form.btn_csv_output.PerformClick, 2))
            Assert.True(form.BtnEnd.Enabled AndAlso form.btn_csv_output.Enabled AndAlso form.btn_set_out_path.Enabled)
            Assert.Same(Cursors.Default, form.Cursor)
        End Using
    End Sub

    <Fact>
    Public Sub AFailingQueryIsShownAndItsSqlLogged()
        ' Dropping TBL_MEMO makes the query that joins it fail in SQLite, and the server passes
        ' that message on to the first dialog.
        mDatabase.Execute("DROP TABLE TBL_MEMO")
        Dim output = Database.NewOutputFolder()
        Using form = ShowForm1()
            form.txt_csv_output_path.Text = output
            form.txt_garribex_path.Text = mDatabase.TcmsFolder
            Dim messages = AnswerDialogs(AddressOf form.btn_csv_output.PerformClick, 2)
            Assert.Contains("no such table: TBL_MEMO", messages(0))
            Assert.Equal("CSVファイルへエクスポートが完了できませんでした。", messages(1))
            Assert.True(form.btn_csv_output.Enabled)
        End Using
        ' DateString is MM-dd-yyyy, so the log file is named month, day, year, while its folder is
        ' named year, month, day.
        Dim log = Path.Combine(output, Now.ToString("yyyyMMdd"), DateString.Replace("-", "") & ".txt")
        Assert.Contains("FROM TBL_BUSINESS AS A INNER JOIN TBL_MEMO AS B", File.ReadAllText(log))
    End Sub

    <Fact>
    Public Sub EndClosesTheProgram()
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SelraVel.exe") & """") With {.UseShellExecute = False}
        ' Windows already visible before the start are left out, so only the new program's windows
        ' are searched for the one named 終了, polling every 500 ms for up to 30 seconds.
        Dim before = Xdotool("search --onlyvisible --name .").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Using program = Process.Start(start)
            Dim button As String = Nothing
            Dim deadline = Now.AddSeconds(30)
            While button Is Nothing AndAlso Now < deadline
                Threading.Thread.Sleep(500)
                button = Xdotool("search --onlyvisible --name .").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Except(before).
                    FirstOrDefault(Function(window) Xdotool("getwindowname " & window).Trim() = "終了")
            End While
            ' Clicks 20 by 10 pixels inside that window, then expects the process to exit within
            ' 30 seconds.
            Xdotool("mousemove --window " & button & " 20 10 click 1")
            Assert.True(program.WaitForExit(30000))
        End Using
    End Sub

    Private Function Xdotool(arguments As String) As String
        Dim start As New ProcessStartInfo("xdotool", arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using tool = Process.Start(start)
            ' Output is read to the end before waiting, so a full pipe cannot keep the tool from
            ' exiting.
            Dim text = tool.StandardOutput.ReadToEnd()
            tool.WaitForExit()
            Return text
        End Using
    End Function
End Class
