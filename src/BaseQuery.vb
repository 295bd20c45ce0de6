Imports System.Data.SqlClient

''' <summary>
''' データベースアクセスクラス
''' SQL Server (名前付きインスタンス) へ sa で接続し、SELECT 文の結果を DataSet へ格納します。
''' </summary>
Public Class BaseQuery
    Private mConnection As SqlConnection

    'コンストラクタ
    Public Sub New(databaseName As String, instanceName As String, password As String, serverName As String)
        'サーバー名の指定がない場合は既定のサーバーへ接続します
        If serverName = "" Then
            serverName = Definitions.SERVER_NAME
        End If

        Dim builder As New SqlConnectionStringBuilder()
        ' DataSource takes the form server\instance with no port, so SqlClient asks the SQL Server
        ' Browser on UDP 1434 for the instance's TCP port; an empty serverName gives
        ' Definitions.SERVER_NAME\instance.
        builder.DataSource = serverName & "\" & instanceName
        builder.InitialCatalog = databaseName
        builder.UserID = "sa"
        builder.Password = password
        ' Only the connection string is built here; a wrong password or an unreachable server
        ' first shows up as a SqlException from Open.
        mConnection = New SqlConnection(builder.ConnectionString)
    End Sub

    '接続を開きます
    Public Sub Open()
        mConnection.Open()
    End Sub

    '接続を閉じます
    Public Sub Close()
        mConnection.Close()
    End Sub

    'SELECT 文を実行し、結果を DataSet へ格納します
    Public Sub SelectSql(sql As String, ds As DataSet)
        Dim adapter As New SqlDataAdapter(sql, mConnection)
        ' Fill opens a closed connection itself and closes it again afterwards, but leaves a
        ' connection opened by Open as it is.
        adapter.Fill(ds)
    End Sub
End Class
