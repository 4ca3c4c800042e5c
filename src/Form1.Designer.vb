Partial Class Form1
    Inherits System.Windows.Forms.Form

#Region " Windows フォーム デザイナで生成されたコード "

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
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
    Friend WithEvents lblPetitPetitDiary As System.Windows.Forms.Label
    Friend WithEvents llbPetitPetit As System.Windows.Forms.LinkLabel
    Friend WithEvents txtUrl As System.Windows.Forms.TextBox
    Friend WithEvents butCheck As System.Windows.Forms.Button
    Friend WithEvents cmbEncod As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtDebug As System.Windows.Forms.TextBox
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(Form1))
        Me.txtUrl = New System.Windows.Forms.TextBox
        Me.butCheck = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtDebug = New System.Windows.Forms.TextBox
        Me.cmbEncod = New System.Windows.Forms.ComboBox
        Me.llbPetitPetit = New System.Windows.Forms.LinkLabel
        Me.lblPetitPetitDiary = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'txtUrl
        '
        Me.txtUrl.Location = New System.Drawing.Point(59, 16)
        Me.txtUrl.Name = "txtUrl"
        Me.txtUrl.Size = New System.Drawing.Size(312, 19)
        Me.txtUrl.TabIndex = 0
        Me.txtUrl.Text = ""
        '
        'butCheck
        '
        Me.butCheck.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.butCheck.Location = New System.Drawing.Point(197, 42)
        Me.butCheck.Name = "butCheck"
        Me.butCheck.Size = New System.Drawing.Size(88, 23)
        Me.butCheck.TabIndex = 1
        Me.butCheck.Text = "チェック☆"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(11, 19)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(40, 16)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "URL : "
        '
        'txtDebug
        '
        Me.txtDebug.Font = New System.Drawing.Font("MS UI Gothic", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.txtDebug.Location = New System.Drawing.Point(8, 72)
        Me.txtDebug.Multiline = True
        Me.txtDebug.Name = "txtDebug"
        Me.txtDebug.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtDebug.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtDebug.Size = New System.Drawing.Size(464, 104)
        Me.txtDebug.TabIndex = 3
        Me.txtDebug.Text = ""
        Me.txtDebug.WordWrap = False
        '
        'cmbEncod
        '
        Me.cmbEncod.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbEncod.Items.AddRange(New Object() {"euc-jp", "shift-jis", "utf-8", "iso-2022-jp"})
        Me.cmbEncod.Location = New System.Drawing.Point(379, 16)
        Me.cmbEncod.Name = "cmbEncod"
        Me.cmbEncod.Size = New System.Drawing.Size(88, 20)
        Me.cmbEncod.TabIndex = 5
        '
        'llbPetitPetit
        '
        Me.llbPetitPetit.Location = New System.Drawing.Point(8, 184)
        Me.llbPetitPetit.Name = "llbPetitPetit"
        Me.llbPetitPetit.Size = New System.Drawing.Size(64, 16)
        Me.llbPetitPetit.TabIndex = 6
        Me.llbPetitPetit.TabStop = True
        Me.llbPetitPetit.Text = "Maple Diary"
        '
        'lblPetitPetitDiary
        '
        Me.lblPetitPetitDiary.Location = New System.Drawing.Point(72, 184)
        Me.lblPetitPetitDiary.Name = "lblPetitPetitDiary"
        Me.lblPetitPetitDiary.Size = New System.Drawing.Size(392, 16)
        Me.lblPetitPetitDiary.TabIndex = 7
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 12)
        Me.ClientSize = New System.Drawing.Size(480, 206)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblPetitPetitDiary, Me.llbPetitPetit, Me.cmbEncod, Me.txtDebug, Me.Label1, Me.butCheck, Me.txtUrl})
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "簡単 楽天アフィリエイトリンク切れチェック Ver.1.0.0"
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
