' Exports database tables to CSV files from a Windows Forms window, running the export on a
' BackgroundWorker so the UI stays responsive. The user picks an output folder and a second folder
' whose path is passed to Util.GetPassword, then starts the export. The click handler validates
' the folder, disables the buttons and starts the worker, whose DoWork runs AllCsvExport.
' AllCsvExport writes 17 CSV files and reports progress after each one. ProgressChanged moves the
' bar and re-enables the buttons at 100. RunWorkerCompleted shows the outcome and restores the
' close box and the end button.
Imports System.IO

Public Class Form1

    Private Sub btn_set_out_path_Click(sender As Object, e As EventArgs) Handles btn_set_out_path.Click

        ' If the folder dialog is cancelled, the text box keeps its previous value.
        With SaveFolderForCsvOutput

            'ルートフォルダを指定する
            'MyComputerのみ指定可
            .RootFolder = Environment.SpecialFolder.MyComputer

            'ダイアログを表示する
            If .ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                txt_csv_output_path.Text = .SelectedPath
            End If
        End With

    End Sub

    Private Sub btn_csv_output_Click(sender As Object, e As EventArgs) Handles btn_csv_output.Click

        Dim strCsvSavePath As String = txt_csv_output_path.Text
        '入力チェック

        If strCsvSavePath = "" Then
            MsgBox("出力先フォルダを指定してください。", vbExclamation, "お客様情報管理ソフト-エクスポートツール")
            Return
        End If

        If IO.Directory.Exists(strCsvSavePath) = False Then
            MsgBox("指定された出力先フォルダが存在しません。", vbExclamation, "お客様情報管理ソフト-エクスポートツール")
            Return
        End If

        ' Both export buttons are disabled before the worker starts, so the export cannot be
        ' started again while it runs; RunWorkerAsync would throw if the worker were already busy.
        Me.Cursor = Cursors.WaitCursor
        Call LockForCsvExport(False)             '各種操作ロック

        Me.ControlBox = False   'フォーム上の閉じるボタン使用不可にする
        BtnEnd.Enabled = False  '終了ボタン使用不可
        BackgroundWorkerExportAll.RunWorkerAsync() '非同期処理の開始

    End Sub

    ''' <summary>
    ''' End stops the application at once, which is why this button is disabled for the whole
    ''' export.
    ''' </summary>
    Private Sub BtnEnd_Click(sender As Object, e As EventArgs) Handles BtnEnd.Click
        End
    End Sub

    Private Sub BackgroundWorkerExportAll_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorkerExportAll.DoWork

        ' WorkerReportsProgress must be True before AllCsvExport first calls ReportProgress,
        ' otherwise that call throws.
        Dim worker As System.ComponentModel.BackgroundWorker =
                CType(sender, System.ComponentModel.BackgroundWorker)
        '進行状況を通知するときは必要
        worker.WorkerReportsProgress = True

        'キャンセルすることはないが念のため設定しておく
        worker.WorkerSupportsCancellation = True

        ' The returned 0 is stored but RunWorkerCompleted never reads e.Result.
        e.Result = AllCsvExport(worker)
    End Sub


    ''' <summary>
    ''' This handler runs on the UI thread, so it may touch controls. Both the success path and the
    ''' catch path of AllCsvExport report 100, and that is the only place the export buttons and
    ''' cursor are restored.
    ''' </summary>
    Private Sub BackgroundWorkerExportAll_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BackgroundWorkerExportAll.ProgressChanged

        'ProgressBarの値を変更する
        Me.pb_all_export.Value = e.ProgressPercentage

        '100%になったら
        If e.ProgressPercentage = 100 Then
            'カーソルを元に戻す
            Me.Cursor = Cursors.Default
            '各種操作ロック解除
            LockForCsvExport(True)
        End If
    End Sub

    Private Sub BackgroundWorkerExportAll_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorkerExportAll.RunWorkerCompleted

        ' Every failure of AllCsvExport reaches this branch.
        If e.Error IsNot Nothing Then
            Dim rt As MsgBoxResult
            ' The raw exception text is shown first, then the fixed failure message.
            MessageBox.Show(e.Error.Message)
            rt = MsgBox("CSVファイルへエクスポートが完了できませんでした。",
                        vbInformation, "お客様情報管理ソフト-エクスポートツール")
            If (rt = MsgBoxResult.Ok) Then

                'プログレスバーの初期化
                Me.pb_all_export.Value = 0

            End If
        Else
            ' The full bar stays visible until the dialog is closed, and is then reset to 0.
            Me.pb_all_export.Value = 100
            Dim rt As MsgBoxResult
            rt = MsgBox("CSVファイルへエクスポートが完了しました。",
                        vbInformation, "お客様情報管理ソフト-エクスポートツール")
            If (rt = MsgBoxResult.Ok) Then

                'プログレスバーの初期化
                Me.pb_all_export.Value = 0

            End If
        End If
        '各種操作ロック解除用
        Me.ControlBox = True
        BtnEnd.Enabled = True

    End Sub

    ''' <summary>
    ''' IsEnabled is written straight to Enabled, so True enables the buttons and False disables them.
    ''' </summary>
    Private Function LockForCsvExport(ByVal IsEnabled As Boolean) As Boolean

        btn_set_out_path.Enabled = IsEnabled    '出力先指定ボタン

        btn_csv_output.Enabled = IsEnabled      '出力ボタン


        ' Callers ignore this value.
        Return True
    End Function

    ''' <summary>
    ''' Runs on the worker thread, so the text boxes are read through Invoke. A failure reports 100
    ''' and is passed on to e.Error; the return value is always 0.
    ''' </summary>
    Private Function AllCsvExport(ByRef worker As System.ComponentModel.BackgroundWorker) As Integer

        ' Must equal the number of CreateCsvFile calls below (17); it sets the progress step size.
        Dim CsvFileCount As Integer = 17

        Dim clsUtil As New Util
        ' Invoke is needed because this runs off the UI thread. Each run writes into a subfolder
        ' named by today's date, for example 20240105, so a second run on the same day reuses that
        ' folder.
        Dim OutputPath As String = Path.Combine(CStr(Invoke(New Func(Of String)(Function() txt_csv_output_path.Text))), Now.ToString("yyyyMMdd"))
        Dim cnn As BaseQuery = Nothing

        Try
            ' The password comes from Util.GetPassword given the folder chosen with
            ' btn_set_garribex_path; cnn stays Nothing if this constructor throws.
            cnn = New BaseQuery("garribex_db",
                                CStr(Invoke(New Func(Of String)(Function() txtInstance.Text))),
                                clsUtil.GetPassword(CStr(Invoke(New Func(Of String)(Function() txt_garribex_path.Text)))),
                                "")

            ' Each folder is created only when absent, so existing folders and their contents are
            ' kept.
            If IO.Directory.Exists(OutputPath) = False Then

                'フォルダの作成
                IO.Directory.CreateDirectory(OutputPath)
            End If

            '顧客情報、営業情報、システム情報フォルダ作成
            If IO.Directory.Exists(Path.Combine(OutputPath, "顧客情報")) = False Then
                IO.Directory.CreateDirectory(Path.Combine(OutputPath, "顧客情報"))
            End If

            If IO.Directory.Exists(Path.Combine(OutputPath, "営業情報")) = False Then
                IO.Directory.CreateDirectory(Path.Combine(OutputPath, "営業情報"))
            End If

            If IO.Directory.Exists(Path.Combine(OutputPath, "システム情報")) = False Then
                IO.Directory.CreateDirectory(Path.Combine(OutputPath, "システム情報"))
            End If

            ' Integer division: 100 \ 17 = 5, so the reports below run 5, 10, … 85.
            Dim addValue As Integer = 100 \ CsvFileCount

            Dim value As Integer = addValue

            ' clsCsv is given the connection before it is opened; Open must happen before the
            ' first CreateCsvFile call.
            Dim clsCsv As New clsCreateCsvFile(OutputPath, cnn)

            cnn.Open()

            ' Each export call is followed by a progress report and a step increase; a failure in
            ' any call skips the remaining files.
            clsCsv.CreateCsvFile(clsCreateCsvFile.cProcType.PROC_TYPE_TBL_CUSTOMER)             ' お客様情報
            worker.ReportProgress(value)                    'プログレスバーの進捗
            value = value + addValue

            clsCsv.CreateCsvFile(clsCreateCsvFile.cProcType.PROC_TYPE_TBL_CUSTOMER_FAMILY)      '家族
            worker.ReportProgress(value)                    'プログレスバーの進捗
            value = value + addValue

            clsCsv.CreateCsvFile(clsCreateCsvFile.cProcType.PROC_TYPE_TBL_CUSTOMER_PET)         '愛ペット
            worker.ReportProgress(value)                    'プログレスバーの進捗
            value = value + addValue

            clsCsv.CreateCsvFile(clsCreateCsvFile.cProcType.PROC_TYPE_TBL_INTRODUCER)           '紹介者
            worker.ReportProgress(value)                    'プログレスバーの進捗
            value = value + addValue

            clsCsv.CreateCsvFile(clsCreateCsvFile.cProcType.PROC_TYPE_TBL_CUSTOMER_HISTORY)     '施工履歴
            worker.ReportProgress(value)                    'プログレスバーの進捗
            value = value + addValue

            clsCsv.CreateCsvFile(clsCreateCsvFile.cProcType.PROC_TYPE_TBL_HOUSE)                '物件
            worker.ReportProgress(value)                    'プログレスバーの進捗
            value = value + addValue

            clsCsv.CreateCsvFile(clsCreateCsvFile.cProcType.PROC_TYPE_TBL_DIAGNOSIS)            '診断
            worker.ReportProgress(value)                    'プログレスバーの進捗
            value = value + addValue

            clsCsv.CreateCsvFile(clsCreateCsvFile.cProcType.PROC_TYPE_TBL_BUSINESS)             '営業
            worker.ReportProgress(value)                    'プログレスバーの進捗
            value = value + addValue

            clsCsv.CreateCsvFile(clsCreateCsvFile.cProcType.PROC_TYPE_TBL_SUBCONTRACTOR)        '下請登録
            worker.ReportProgress(value)                    'プログレスバーの進捗
            value = value + addValue

            clsCsv.CreateCsvFile(clsCreateCsvFile.cProcType.PROC_TYPE_TBL_APPLIANCE)            '施設・機器
            worker.ReportProgress(value)                    'プログレスバーの進捗
            value = value + addValue

            clsCsv.CreateCsvFile(clsCreateCsvFile.cProcType.PROC_TYPE_TBL_MST_GROUP)            'グループマスター
            worker.ReportProgress(value)                    'プログレスバーの進捗
            value = value + addValue

            clsCsv.CreateCsvFile(clsCreateCsvFile.cProcType.PROC_TYPE_TBL_MST_PERSON)           '担当者マスター
            worker.ReportProgress(value)                    'プログレスバーの進捗
            value = value + addValue

            clsCsv.CreateCsvFile(clsCreateCsvFile.cProcType.PROC_TYPE_TBL_MST_RANK)             'ランクマスター
            worker.ReportProgress(value)                    'プログレスバーの進捗
            value = value + addValue

            clsCsv.CreateCsvFile(clsCreateCsvFile.cProcType.PROC_TYPE_TBL_MST_SUBCONTRACTOR)    '協力会社マスタ
            worker.ReportProgress(value)                    'プログレスバーの進捗
            value = value + addValue

            clsCsv.CreateCsvFile(clsCreateCsvFile.cProcType.PROC_TYPE_TBL_MST_PRODUCT)          '施工商品マスター
            worker.ReportProgress(value)                    'プログレスバーの進捗
            value = value + addValue

            clsCsv.CreateCsvFile(clsCreateCsvFile.cProcType.PROC_TYPE_TBL_NAME)                 'お名前マスター
            worker.ReportProgress(value)                    'プログレスバーの進捗
            value = value + addValue

            clsCsv.CreateCsvFile(clsCreateCsvFile.cProcType.PROC_TYPE_TBL_MEMO)                 'メモマスター
            worker.ReportProgress(value)                    'プログレスバーの進捗
            value = value + addValue

            ' Jumps from 85 to 100, filling the rounding gap and unlocking the buttons via
            ' ProgressChanged.
            worker.ReportProgress(100)                      'プログレスバーの進捗

        Catch ex As Exception
            ' Reporting 100 before rethrowing makes ProgressChanged unlock the buttons. Throw
            ' keeps the original exception, which then reaches RunWorkerCompleted as e.Error.
            worker.ReportProgress(100)                      'プログレスバーの進捗
            Throw
        Finally
            ' Runs on both success and failure; the Nothing check covers a failed constructor.
            If cnn IsNot Nothing Then cnn.Close()

        End Try

        Return 0
    End Function

    Private Sub btn_set_garribex_path_Click(sender As Object, e As EventArgs) Handles btn_set_garribex_path.Click

        ' Same dialog pattern as the output folder; the chosen path is later read by AllCsvExport
        ' for GetPassword.
        With SaveFolderForGarribex

            'ルートフォルダを指定する
            'MyComputerのみ指定可
            .RootFolder = Environment.SpecialFolder.MyComputer

            'ダイアログを表示する
            If .ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                txt_garribex_path.Text = .SelectedPath
            End If
        End With

    End Sub
End Class
