<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class projectTifdialog
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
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

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(projectTifdialog))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.OutputWS = New System.Windows.Forms.TextBox()
        Me.referenceButton2 = New System.Windows.Forms.Button()
        Me.OKButton = New System.Windows.Forms.Button()
        Me.cnclButton = New System.Windows.Forms.Button()
        Me.hlpButton = New System.Windows.Forms.Button()
        Me.clipcheckbox = New System.Windows.Forms.CheckBox()
        Me.colorcheckbox = New System.Windows.Forms.CheckBox()
        Me.ImportZipButton = New System.Windows.Forms.Button()
        Me.InputZip = New System.Windows.Forms.TextBox()
        Me.DeleteButton = New System.Windows.Forms.Button()
        Me.ListViewzip = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader()
        Me.catalogchecbox = New System.Windows.Forms.CheckBox()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.OKButton2 = New System.Windows.Forms.Button()
        Me.DeletAllItem = New System.Windows.Forms.Button()
        Me.DeletItem = New System.Windows.Forms.Button()
        Me.MoveAllItem = New System.Windows.Forms.Button()
        Me.MoveItem = New System.Windows.Forms.Button()
        Me.referenceButton3 = New System.Windows.Forms.Button()
        Me.catalogchecbox2 = New System.Windows.Forms.CheckBox()
        Me.referenceButton4 = New System.Windows.Forms.Button()
        Me.clipcheckbox2 = New System.Windows.Forms.CheckBox()
        Me.colorcheckbox2 = New System.Windows.Forms.CheckBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.OutputWS2 = New System.Windows.Forms.TextBox()
        Me.OutIndex = New System.Windows.Forms.ListBox()
        Me.InIndex = New System.Windows.Forms.ListBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.InputData = New System.Windows.Forms.TextBox()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(14, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(57, 12)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "入力データ"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(13, 224)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(41, 12)
        Me.Label3.TabIndex = 10
        Me.Label3.Text = "出力先"
        '
        'OutputWS
        '
        Me.OutputWS.Location = New System.Drawing.Point(15, 244)
        Me.OutputWS.Name = "OutputWS"
        Me.OutputWS.Size = New System.Drawing.Size(382, 19)
        Me.OutputWS.TabIndex = 11
        '
        'referenceButton2
        '
        Me.referenceButton2.Location = New System.Drawing.Point(404, 241)
        Me.referenceButton2.Name = "referenceButton2"
        Me.referenceButton2.Size = New System.Drawing.Size(27, 24)
        Me.referenceButton2.TabIndex = 12
        Me.referenceButton2.Text = "..."
        Me.referenceButton2.UseVisualStyleBackColor = True
        '
        'OKButton
        '
        Me.OKButton.Location = New System.Drawing.Point(356, 366)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Size = New System.Drawing.Size(75, 23)
        Me.OKButton.TabIndex = 13
        Me.OKButton.Text = "OK"
        Me.OKButton.UseVisualStyleBackColor = True
        '
        'cnclButton
        '
        Me.cnclButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cnclButton.Location = New System.Drawing.Point(93, 439)
        Me.cnclButton.Name = "cnclButton"
        Me.cnclButton.Size = New System.Drawing.Size(75, 23)
        Me.cnclButton.TabIndex = 14
        Me.cnclButton.Text = "キャンセル"
        Me.cnclButton.UseVisualStyleBackColor = True
        '
        'hlpButton
        '
        Me.hlpButton.Location = New System.Drawing.Point(12, 439)
        Me.hlpButton.Name = "hlpButton"
        Me.hlpButton.Size = New System.Drawing.Size(75, 23)
        Me.hlpButton.TabIndex = 15
        Me.hlpButton.Text = "ヘルプ"
        Me.hlpButton.UseVisualStyleBackColor = True
        '
        'clipcheckbox
        '
        Me.clipcheckbox.AutoSize = True
        Me.clipcheckbox.Checked = True
        Me.clipcheckbox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.clipcheckbox.Location = New System.Drawing.Point(15, 304)
        Me.clipcheckbox.Name = "clipcheckbox"
        Me.clipcheckbox.Size = New System.Drawing.Size(153, 16)
        Me.clipcheckbox.TabIndex = 17
        Me.clipcheckbox.Text = "整飾を切り取る（オプション）"
        Me.clipcheckbox.UseVisualStyleBackColor = True
        '
        'colorcheckbox
        '
        Me.colorcheckbox.AutoSize = True
        Me.colorcheckbox.Location = New System.Drawing.Point(15, 333)
        Me.colorcheckbox.Name = "colorcheckbox"
        Me.colorcheckbox.Size = New System.Drawing.Size(201, 16)
        Me.colorcheckbox.TabIndex = 20
        Me.colorcheckbox.Text = "RGB をカラーマップに変換（オプション）"
        Me.colorcheckbox.UseVisualStyleBackColor = True
        '
        'ImportZipButton
        '
        Me.ImportZipButton.Location = New System.Drawing.Point(404, 24)
        Me.ImportZipButton.Name = "ImportZipButton"
        Me.ImportZipButton.Size = New System.Drawing.Size(27, 23)
        Me.ImportZipButton.TabIndex = 21
        Me.ImportZipButton.Text = "..."
        Me.ImportZipButton.UseVisualStyleBackColor = True
        '
        'InputZip
        '
        Me.InputZip.Location = New System.Drawing.Point(16, 28)
        Me.InputZip.Name = "InputZip"
        Me.InputZip.Size = New System.Drawing.Size(382, 19)
        Me.InputZip.TabIndex = 22
        '
        'DeleteButton
        '
        Me.DeleteButton.Image = CType(resources.GetObject("DeleteButton.Image"), System.Drawing.Image)
        Me.DeleteButton.Location = New System.Drawing.Point(404, 62)
        Me.DeleteButton.Name = "DeleteButton"
        Me.DeleteButton.Size = New System.Drawing.Size(27, 23)
        Me.DeleteButton.TabIndex = 24
        Me.DeleteButton.UseVisualStyleBackColor = True
        '
        'ListViewzip
        '
        Me.ListViewzip.AllowDrop = True
        Me.ListViewzip.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1})
        Me.ListViewzip.GridLines = True
        Me.ListViewzip.Location = New System.Drawing.Point(16, 62)
        Me.ListViewzip.Name = "ListViewzip"
        Me.ListViewzip.Size = New System.Drawing.Size(384, 143)
        Me.ListViewzip.TabIndex = 27
        Me.ListViewzip.UseCompatibleStateImageBehavior = False
        Me.ListViewzip.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "パス"
        Me.ColumnHeader1.Width = 400
        '
        'catalogchecbox
        '
        Me.catalogchecbox.AutoSize = True
        Me.catalogchecbox.Enabled = False
        Me.catalogchecbox.Location = New System.Drawing.Point(30, 269)
        Me.catalogchecbox.Name = "catalogchecbox"
        Me.catalogchecbox.Size = New System.Drawing.Size(186, 16)
        Me.catalogchecbox.TabIndex = 28
        Me.catalogchecbox.Text = "ラスター カタログを作成（オプション）"
        Me.catalogchecbox.UseVisualStyleBackColor = True
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Location = New System.Drawing.Point(12, 12)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(450, 421)
        Me.TabControl1.TabIndex = 29
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.Label1)
        Me.TabPage1.Controls.Add(Me.DeleteButton)
        Me.TabPage1.Controls.Add(Me.catalogchecbox)
        Me.TabPage1.Controls.Add(Me.OKButton)
        Me.TabPage1.Controls.Add(Me.ImportZipButton)
        Me.TabPage1.Controls.Add(Me.referenceButton2)
        Me.TabPage1.Controls.Add(Me.InputZip)
        Me.TabPage1.Controls.Add(Me.clipcheckbox)
        Me.TabPage1.Controls.Add(Me.colorcheckbox)
        Me.TabPage1.Controls.Add(Me.ListViewzip)
        Me.TabPage1.Controls.Add(Me.Label3)
        Me.TabPage1.Controls.Add(Me.OutputWS)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(442, 395)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "オンライン版"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.Label6)
        Me.TabPage2.Controls.Add(Me.Label5)
        Me.TabPage2.Controls.Add(Me.OKButton2)
        Me.TabPage2.Controls.Add(Me.DeletAllItem)
        Me.TabPage2.Controls.Add(Me.DeletItem)
        Me.TabPage2.Controls.Add(Me.MoveAllItem)
        Me.TabPage2.Controls.Add(Me.MoveItem)
        Me.TabPage2.Controls.Add(Me.referenceButton3)
        Me.TabPage2.Controls.Add(Me.catalogchecbox2)
        Me.TabPage2.Controls.Add(Me.referenceButton4)
        Me.TabPage2.Controls.Add(Me.clipcheckbox2)
        Me.TabPage2.Controls.Add(Me.colorcheckbox2)
        Me.TabPage2.Controls.Add(Me.Label4)
        Me.TabPage2.Controls.Add(Me.OutputWS2)
        Me.TabPage2.Controls.Add(Me.OutIndex)
        Me.TabPage2.Controls.Add(Me.InIndex)
        Me.TabPage2.Controls.Add(Me.Label2)
        Me.TabPage2.Controls.Add(Me.InputData)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(442, 395)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "DVD 版"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(232, 62)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(72, 12)
        Me.Label6.TabIndex = 42
        Me.Label6.Text = "変換する図郭"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(15, 62)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(87, 12)
        Me.Label5.TabIndex = 41
        Me.Label5.Text = "変換可能な図郭"
        '
        'OKButton2
        '
        Me.OKButton2.Location = New System.Drawing.Point(356, 366)
        Me.OKButton2.Name = "OKButton2"
        Me.OKButton2.Size = New System.Drawing.Size(75, 23)
        Me.OKButton2.TabIndex = 40
        Me.OKButton2.Text = "OK"
        Me.OKButton2.UseVisualStyleBackColor = True
        '
        'DeletAllItem
        '
        Me.DeletAllItem.Location = New System.Drawing.Point(192, 176)
        Me.DeletAllItem.Name = "DeletAllItem"
        Me.DeletAllItem.Size = New System.Drawing.Size(27, 23)
        Me.DeletAllItem.TabIndex = 39
        Me.DeletAllItem.Text = "<<"
        Me.DeletAllItem.UseVisualStyleBackColor = True
        '
        'DeletItem
        '
        Me.DeletItem.Location = New System.Drawing.Point(192, 147)
        Me.DeletItem.Name = "DeletItem"
        Me.DeletItem.Size = New System.Drawing.Size(27, 23)
        Me.DeletItem.TabIndex = 38
        Me.DeletItem.Text = "<"
        Me.DeletItem.UseVisualStyleBackColor = True
        '
        'MoveAllItem
        '
        Me.MoveAllItem.Location = New System.Drawing.Point(192, 108)
        Me.MoveAllItem.Name = "MoveAllItem"
        Me.MoveAllItem.Size = New System.Drawing.Size(27, 23)
        Me.MoveAllItem.TabIndex = 37
        Me.MoveAllItem.Text = ">>"
        Me.MoveAllItem.UseVisualStyleBackColor = True
        '
        'MoveItem
        '
        Me.MoveItem.Location = New System.Drawing.Point(192, 79)
        Me.MoveItem.Name = "MoveItem"
        Me.MoveItem.Size = New System.Drawing.Size(27, 23)
        Me.MoveItem.TabIndex = 36
        Me.MoveItem.Text = ">"
        Me.MoveItem.UseVisualStyleBackColor = True
        '
        'referenceButton3
        '
        Me.referenceButton3.Location = New System.Drawing.Point(404, 24)
        Me.referenceButton3.Name = "referenceButton3"
        Me.referenceButton3.Size = New System.Drawing.Size(27, 23)
        Me.referenceButton3.TabIndex = 35
        Me.referenceButton3.Text = "..."
        Me.referenceButton3.UseVisualStyleBackColor = True
        '
        'catalogchecbox2
        '
        Me.catalogchecbox2.AutoSize = True
        Me.catalogchecbox2.Enabled = False
        Me.catalogchecbox2.Location = New System.Drawing.Point(30, 269)
        Me.catalogchecbox2.Name = "catalogchecbox2"
        Me.catalogchecbox2.Size = New System.Drawing.Size(186, 16)
        Me.catalogchecbox2.TabIndex = 34
        Me.catalogchecbox2.Text = "ラスター カタログを作成（オプション）"
        Me.catalogchecbox2.UseVisualStyleBackColor = True
        '
        'referenceButton4
        '
        Me.referenceButton4.Location = New System.Drawing.Point(400, 244)
        Me.referenceButton4.Name = "referenceButton4"
        Me.referenceButton4.Size = New System.Drawing.Size(27, 24)
        Me.referenceButton4.TabIndex = 31
        Me.referenceButton4.Text = "..."
        Me.referenceButton4.UseVisualStyleBackColor = True
        '
        'clipcheckbox2
        '
        Me.clipcheckbox2.AutoSize = True
        Me.clipcheckbox2.Checked = True
        Me.clipcheckbox2.CheckState = System.Windows.Forms.CheckState.Checked
        Me.clipcheckbox2.Location = New System.Drawing.Point(15, 304)
        Me.clipcheckbox2.Name = "clipcheckbox2"
        Me.clipcheckbox2.Size = New System.Drawing.Size(153, 16)
        Me.clipcheckbox2.TabIndex = 32
        Me.clipcheckbox2.Text = "整飾を切り取る（オプション）"
        Me.clipcheckbox2.UseVisualStyleBackColor = True
        '
        'colorcheckbox2
        '
        Me.colorcheckbox2.AutoSize = True
        Me.colorcheckbox2.Location = New System.Drawing.Point(15, 333)
        Me.colorcheckbox2.Name = "colorcheckbox2"
        Me.colorcheckbox2.Size = New System.Drawing.Size(201, 16)
        Me.colorcheckbox2.TabIndex = 33
        Me.colorcheckbox2.Text = "RGB をカラーマップに変換（オプション）"
        Me.colorcheckbox2.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(13, 224)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(41, 12)
        Me.Label4.TabIndex = 29
        Me.Label4.Text = "出力先"
        '
        'OutputWS2
        '
        Me.OutputWS2.Location = New System.Drawing.Point(15, 244)
        Me.OutputWS2.Name = "OutputWS2"
        Me.OutputWS2.Size = New System.Drawing.Size(379, 19)
        Me.OutputWS2.TabIndex = 30
        '
        'OutIndex
        '
        Me.OutIndex.FormattingEnabled = True
        Me.OutIndex.ItemHeight = 12
        Me.OutIndex.Location = New System.Drawing.Point(234, 80)
        Me.OutIndex.Name = "OutIndex"
        Me.OutIndex.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.OutIndex.Size = New System.Drawing.Size(160, 136)
        Me.OutIndex.TabIndex = 4
        '
        'InIndex
        '
        Me.InIndex.FormattingEnabled = True
        Me.InIndex.ItemHeight = 12
        Me.InIndex.Location = New System.Drawing.Point(16, 80)
        Me.InIndex.Name = "InIndex"
        Me.InIndex.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.InIndex.Size = New System.Drawing.Size(167, 136)
        Me.InIndex.TabIndex = 3
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(14, 9)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(57, 12)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "入力データ"
        '
        'InputData
        '
        Me.InputData.Location = New System.Drawing.Point(16, 28)
        Me.InputData.Name = "InputData"
        Me.InputData.Size = New System.Drawing.Size(380, 19)
        Me.InputData.TabIndex = 0
        '
        'projectTifdialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoValidate = System.Windows.Forms.AutoValidate.EnablePreventFocusChange
        Me.ClientSize = New System.Drawing.Size(487, 474)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.hlpButton)
        Me.Controls.Add(Me.cnclButton)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "projectTifdialog"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "電子地形図25000 変換ツール"
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents OutputWS As System.Windows.Forms.TextBox
    Friend WithEvents referenceButton2 As System.Windows.Forms.Button
    Friend WithEvents OKButton As System.Windows.Forms.Button
    Friend WithEvents cnclButton As System.Windows.Forms.Button
    Friend WithEvents hlpButton As System.Windows.Forms.Button
    Friend WithEvents clipcheckbox As System.Windows.Forms.CheckBox
    Friend WithEvents colorcheckbox As System.Windows.Forms.CheckBox
    Friend WithEvents ImportZipButton As System.Windows.Forms.Button
    Friend WithEvents InputZip As System.Windows.Forms.TextBox
    Friend WithEvents DeleteButton As System.Windows.Forms.Button
    Friend WithEvents ListViewzip As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents catalogchecbox As System.Windows.Forms.CheckBox
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents referenceButton3 As System.Windows.Forms.Button
    Friend WithEvents catalogchecbox2 As System.Windows.Forms.CheckBox
    Friend WithEvents referenceButton4 As System.Windows.Forms.Button
    Friend WithEvents clipcheckbox2 As System.Windows.Forms.CheckBox
    Friend WithEvents colorcheckbox2 As System.Windows.Forms.CheckBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents OutputWS2 As System.Windows.Forms.TextBox
    Friend WithEvents OutIndex As System.Windows.Forms.ListBox
    Friend WithEvents InIndex As System.Windows.Forms.ListBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents InputData As System.Windows.Forms.TextBox
    Friend WithEvents DeletAllItem As System.Windows.Forms.Button
    Friend WithEvents DeletItem As System.Windows.Forms.Button
    Friend WithEvents MoveAllItem As System.Windows.Forms.Button
    Friend WithEvents MoveItem As System.Windows.Forms.Button
    Friend WithEvents OKButton2 As System.Windows.Forms.Button
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
End Class
