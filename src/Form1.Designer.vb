<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form は Dispose をオーバーライドして、コンポーネントの一覧をクリーンアップします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.pb_all_export = New System.Windows.Forms.ProgressBar()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btn_csv_output = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.btn_set_out_path = New System.Windows.Forms.Button()
        Me.txt_csv_output_path = New System.Windows.Forms.TextBox()
        Me.SaveFolderForCsvOutput = New System.Windows.Forms.FolderBrowserDialog()
        Me.BtnEnd = New System.Windows.Forms.Button()
        Me.BackgroundWorkerExportAll = New System.ComponentModel.BackgroundWorker()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.txt_garribex_path = New System.Windows.Forms.TextBox()
        Me.btn_set_garribex_path = New System.Windows.Forms.Button()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.txtInstance = New System.Windows.Forms.TextBox()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.SaveFolderForGarribex = New System.Windows.Forms.FolderBrowserDialog()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'pb_all_export
        '
        Me.pb_all_export.Location = New System.Drawing.Point(16, 172)
        Me.pb_all_export.Name = "pb_all_export"
        Me.pb_all_export.Size = New System.Drawing.Size(510, 23)
        Me.pb_all_export.TabIndex = 38
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label1.Location = New System.Drawing.Point(13, 12)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(269, 16)
        Me.Label1.TabIndex = 31
        Me.Label1.Text = "１．出力先フォルダを指定してください。"
        '
        'btn_csv_output
        '
        Me.btn_csv_output.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.btn_csv_output.Location = New System.Drawing.Point(535, 172)
        Me.btn_csv_output.Name = "btn_csv_output"
        Me.btn_csv_output.Size = New System.Drawing.Size(137, 23)
        Me.btn_csv_output.TabIndex = 37
        Me.btn_csv_output.Text = "出力"
        Me.btn_csv_output.UseVisualStyleBackColor = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.Firebrick
        Me.Label2.Location = New System.Drawing.Point(37, 37)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(545, 12)
        Me.Label2.TabIndex = 32
        Me.Label2.Text = "指定したフォルダの下に日付（ＹＹＹＹＭＭＤＤ）のフォルダが作成され、そのフォルダにファイルを出力します。"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label4.Location = New System.Drawing.Point(13, 146)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(366, 16)
        Me.Label4.TabIndex = 36
        Me.Label4.Text = "２．出力を開始する場合は、[出力]を押してください。"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(37, 103)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(82, 12)
        Me.Label3.TabIndex = 33
        Me.Label3.Text = "出力先フォルダ："
        '
        'btn_set_out_path
        '
        Me.btn_set_out_path.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.btn_set_out_path.Location = New System.Drawing.Point(37, 69)
        Me.btn_set_out_path.Name = "btn_set_out_path"
        Me.btn_set_out_path.Size = New System.Drawing.Size(179, 23)
        Me.btn_set_out_path.TabIndex = 34
        Me.btn_set_out_path.Text = "出力先指定"
        Me.btn_set_out_path.UseVisualStyleBackColor = False
        '
        'txt_csv_output_path
        '
        Me.txt_csv_output_path.Location = New System.Drawing.Point(123, 96)
        Me.txt_csv_output_path.Name = "txt_csv_output_path"
        Me.txt_csv_output_path.ReadOnly = True
        Me.txt_csv_output_path.Size = New System.Drawing.Size(549, 19)
        Me.txt_csv_output_path.TabIndex = 35
        '
        'BtnEnd
        '
        Me.BtnEnd.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.BtnEnd.Location = New System.Drawing.Point(575, 260)
        Me.BtnEnd.Name = "BtnEnd"
        Me.BtnEnd.Size = New System.Drawing.Size(137, 38)
        Me.BtnEnd.TabIndex = 39
        Me.BtnEnd.Text = "終了"
        Me.BtnEnd.UseVisualStyleBackColor = False
        '
        'BackgroundWorkerExportAll
        '
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Location = New System.Drawing.Point(12, 12)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(704, 242)
        Me.TabControl1.TabIndex = 40
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.Panel1)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(696, 216)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "CSVファイルへエクスポート"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.FromArgb(CType(CType(187, Byte), Integer), CType(CType(226, Byte), Integer), CType(CType(246, Byte), Integer))
        Me.Panel1.Controls.Add(Me.pb_all_export)
        Me.Panel1.Controls.Add(Me.txt_csv_output_path)
        Me.Panel1.Controls.Add(Me.btn_set_out_path)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.Label3)
        Me.Panel1.Controls.Add(Me.btn_csv_output)
        Me.Panel1.Controls.Add(Me.Label4)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(3, 3)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(690, 210)
        Me.Panel1.TabIndex = 0
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.Panel2)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(696, 216)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "設定関係"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'Panel2
        '
        Me.Panel2.BackColor = System.Drawing.Color.FromArgb(CType(CType(187, Byte), Integer), CType(CType(226, Byte), Integer), CType(CType(246, Byte), Integer))
        Me.Panel2.Controls.Add(Me.txt_garribex_path)
        Me.Panel2.Controls.Add(Me.btn_set_garribex_path)
        Me.Panel2.Controls.Add(Me.Label5)
        Me.Panel2.Controls.Add(Me.Label21)
        Me.Panel2.Controls.Add(Me.Label22)
        Me.Panel2.Controls.Add(Me.Label23)
        Me.Panel2.Controls.Add(Me.txtInstance)
        Me.Panel2.Controls.Add(Me.Label24)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel2.Location = New System.Drawing.Point(3, 3)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(690, 210)
        Me.Panel2.TabIndex = 0
        '
        'txt_garribex_path
        '
        Me.txt_garribex_path.Location = New System.Drawing.Point(95, 139)
        Me.txt_garribex_path.Name = "txt_garribex_path"
        Me.txt_garribex_path.ReadOnly = True
        Me.txt_garribex_path.Size = New System.Drawing.Size(549, 19)
        Me.txt_garribex_path.TabIndex = 38
        Me.txt_garribex_path.Text = "C:\GARRIBEX"
        '
        'btn_set_garribex_path
        '
        Me.btn_set_garribex_path.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.btn_set_garribex_path.Location = New System.Drawing.Point(24, 112)
        Me.btn_set_garribex_path.Name = "btn_set_garribex_path"
        Me.btn_set_garribex_path.Size = New System.Drawing.Size(179, 23)
        Me.btn_set_garribex_path.TabIndex = 37
        Me.btn_set_garribex_path.Text = "TCMSフォルダ指定"
        Me.btn_set_garribex_path.UseVisualStyleBackColor = False
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(22, 142)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(77, 12)
        Me.Label5.TabIndex = 36
        Me.Label5.Text = "TCMSフォルダ："
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label21.Location = New System.Drawing.Point(14, 14)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(76, 16)
        Me.Label21.TabIndex = 14
        Me.Label21.Text = "設定関係"
        '
        'Label22
        '
        Me.Label22.AutoSize = True
        Me.Label22.Location = New System.Drawing.Point(17, 43)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(338, 12)
        Me.Label22.TabIndex = 15
        Me.Label22.Text = "このページの設定は、不具合等が発生した場合、使用するページです。"
        '
        'Label23
        '
        Me.Label23.AutoSize = True
        Me.Label23.Location = New System.Drawing.Point(17, 62)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(226, 12)
        Me.Label23.TabIndex = 16
        Me.Label23.Text = "特に指示がない場合は、変更しないでください。"
        '
        'txtInstance
        '
        Me.txtInstance.Location = New System.Drawing.Point(95, 87)
        Me.txtInstance.Name = "txtInstance"
        Me.txtInstance.Size = New System.Drawing.Size(243, 19)
        Me.txtInstance.TabIndex = 18
        Me.txtInstance.Text = "SQLExpress"
        '
        'Label24
        '
        Me.Label24.AutoSize = True
        Me.Label24.Location = New System.Drawing.Point(22, 90)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(76, 12)
        Me.Label24.TabIndex = 17
        Me.Label24.Text = "インスタンス名："
        '
        'SaveFolderForGarribex
        '
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(726, 314)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.BtnEnd)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Form1"
        Me.Text = "お客様情報管理ソフト-エクスポートツール"
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pb_all_export As System.Windows.Forms.ProgressBar
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btn_csv_output As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents btn_set_out_path As System.Windows.Forms.Button
    Friend WithEvents txt_csv_output_path As System.Windows.Forms.TextBox
    Friend WithEvents SaveFolderForCsvOutput As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents BtnEnd As System.Windows.Forms.Button
    Friend WithEvents BackgroundWorkerExportAll As System.ComponentModel.BackgroundWorker
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents txtInstance As System.Windows.Forms.TextBox
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents txt_garribex_path As System.Windows.Forms.TextBox
    Friend WithEvents btn_set_garribex_path As System.Windows.Forms.Button
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents SaveFolderForGarribex As System.Windows.Forms.FolderBrowserDialog

End Class
