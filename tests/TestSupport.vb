Imports System.Reflection
Imports Mono.Data.Sqlite

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The SQL Server stand-in on 127.0.0.1\SQLExpress with a garribex_db made from stubs/garribex_db.sql,
''' and the TCMS folder whose tcmsdata holds its sa password.
''' </summary>
Public Class Database
    Implements IDisposable

    ''' <summary>
    ''' Holds ; and ', which the connection string builder has to quote for the login to succeed.
    ''' </summary>
    Public Const PASSWORD As String = "pa;ss'wd"
    ''' <summary>
    ''' A new folder for each fixture; it is both the TCMS folder and the server's database folder,
    ''' where garribex_db.db lives.
    ''' </summary>
    Public ReadOnly TcmsFolder As String = Path.Combine(Path.GetTempPath(), "selravel-" & Guid.NewGuid().ToString("N"))
    Public Shared ReadOnly ShiftJis As Text.Encoding = Text.Encoding.GetEncoding("Shift_JIS")
    Private mServer As SqlServerStandIn.TdsServer
    Private mConnection As SqliteConnection

    Public Sub New()
        Directory.CreateDirectory(TcmsFolder)
        ' Written as UTF-16 with CRLF; Export reads the password back from this file through
        ' Util.GetPassword.
        File.WriteAllText(Path.Combine(TcmsFolder, "tcmsdata"), PASSWORD & vbCrLf, Text.Encoding.Unicode)
        ' Port 0 lets the system pick a free TCP port; clients find it through the Browser answer
        ' on the fixed UDP port 1434, so only one such server can run on a machine at a time.
        mServer = New SqlServerStandIn.TdsServer(TcmsFolder, PASSWORD, "SQLExpress", 0)
        mServer.Start()
        ' The test's own connection to the same file the server opens at each login, so rows
        ' inserted here are read by later exports.
        mConnection = New SqliteConnection("Data Source=" & Path.Combine(TcmsFolder, "garribex_db.db"))
        mConnection.Open()
    End Sub

    ''' <summary>Drops every table and makes the schema anew, with no rows.</summary>
    Public Sub Reset()
        Dim tables As New List(Of String)
        ' Names are collected first and the tables are dropped only after the reader is closed,
        ' because the open reader keeps sqlite_master in use.
        Using reader = Command("SELECT name FROM sqlite_master WHERE type = 'table'").ExecuteReader()
            While reader.Read()
                tables.Add(reader.GetString(0))
            End While
        End Using
        For Each table In tables
            Command("DROP TABLE " & table).ExecuteNonQuery()
        Next
        Dim schema = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "garribex_db.sql")
        Command(File.ReadAllText(schema)).ExecuteNonQuery()
    End Sub

    ''' <summary>Inserts one row, its values passed as parameters.</summary>
    Public Sub Insert(table As String, columns As String, ParamArray values As Object())
        Dim names = Enumerable.Range(0, values.Length).Select(Function(i) "@p" & i).ToArray()
        ' Values go in as parameters @p0, @p1 and so on, so quotes in them need no escaping; table
        ' and column names are pasted in as given.
        Dim insertCommand = Command("INSERT INTO " & table & " (" & columns & ") VALUES (" & String.Join(", ", names) & ")")
        For i = 0 To values.Length - 1
            insertCommand.Parameters.AddWithValue(names(i), values(i))
        Next
        insertCommand.ExecuteNonQuery()
    End Sub

    Public Sub Execute(sql As String)
        Command(sql).ExecuteNonQuery()
    End Sub

    Private Function Command(sql As String) As SqliteCommand
        Return New SqliteCommand(sql, mConnection)
    End Function

    ''' <summary>A new output folder with the three subfolders that AllCsvExport makes.</summary>
    Public Shared Function NewOutputFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "selravel-out-" & Guid.NewGuid().ToString("N"))
        For Each name In {"顧客情報", "営業情報", "システム情報"}
            Directory.CreateDirectory(Path.Combine(folder, name))
        Next
        Return folder
    End Function

    ''' <summary>Exports one kind as AllCsvExport joins the parts, and returns the file's lines.</summary>
    Public Function Export(kind As String) As String()
        Dim output = NewOutputFolder()
        Dim cnn As New SelraVel.BaseQuery("garribex_db", "SQLExpress", New SelraVel.Util().GetPassword(TcmsFolder), "")
        cnn.Open()
        Try
            ' Runs the same class the program uses, against a throwaway output folder whose three
            ' subfolders already exist.
            Call New SelraVel.clsCreateCsvFile(output, cnn).CreateCsvFile(kind)
        Finally
            cnn.Close()
        End Try
        ' Single fails unless the kind produced exactly one CSV file.
        Return File.ReadAllLines(Directory.GetFiles(output, "*.csv", SearchOption.AllDirectories).Single(), ShiftJis)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        mConnection.Close()
        ' Stop releases UDP 1434 and the TCP listener, so a later run can bind them again.
        mServer.Stop()
    End Sub
End Class

''' <summary>
''' One Database is shared by every class in the database collection, and the assembly attribute
''' also turns off parallel runs.
''' </summary>
<CollectionDefinition("database")>
Public Class DatabaseCollection
    Implements ICollectionFixture(Of Database)
End Class

''' <summary>Runs Form1 as a person would, answering its dialogs with OK.</summary>
Public Module Ui
    Public Function ShowForm1() As SelraVel.Form1
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Dim form As New SelraVel.Form1()
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    ''' <summary>
    ''' Runs the action, presses OK on each dialog it opens, and returns the dialogs' messages once
    ''' count of them have been answered.
    ''' </summary>
    Public Function AnswerDialogs(action As Action, count As Integer) As List(Of String)
        Dim texts As New List(Of String)
        Dim answered As New List(Of Form)
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                ' The timer ticks every 100 ms even while a modal dialog runs its own loop; the
                ' answered list keeps a dialog that is still closing from being counted twice.
                For Each dialog In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal AndAlso Not answered.Contains(f)).ToList()
                    answered.Add(dialog)
                    Dim message = dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                    ' The message comes from a private msgbox_text field where the dialog has one,
                    ' and from its title otherwise.
                    texts.Add(If(message Is Nothing, dialog.Text, CStr(message.GetValue(dialog))))
                    Dim ok = dialog.Controls.OfType(Of Button)().FirstOrDefault(Function(b) b.Text = "OK")
                    ' Without an OK button, setting DialogResult closes the modal dialog.
                    If ok Is Nothing Then dialog.DialogResult = DialogResult.OK Else ok.PerformClick()
                Next
            End Sub
        timer.Start()
        action()
        Dim deadline = Now.AddSeconds(60)
        ' Waits at most 60 seconds; on timeout fewer texts come back, so the assertion shows which
        ' dialog never appeared.
        While texts.Count < count AndAlso Now < deadline
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
        timer.Stop()
        Application.DoEvents()
        Return texts
    End Function
End Module
