Namespace DbConverter
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DbConverter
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

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DbConverter))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Btn53to6 = New System.Windows.Forms.Button()
        Me.Btn6to53 = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.File53 = New System.Windows.Forms.TextBox()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.File60 = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Pgb1 = New System.Windows.Forms.ProgressBar()
        Me.Lbl0Per = New System.Windows.Forms.Label()
        Me.Lbl100Per = New System.Windows.Forms.Label()
        Me.ExitProgram = New System.Windows.Forms.Button()
        Me.PgbValue = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.lblVersion = New System.Windows.Forms.Label()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label1.Location = New System.Drawing.Point(28, 26)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(345, 16)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Ver.5.3⇔Ver.6のデータベースの変換を行います。"
        '
        'Btn53to6
        '
        Me.Btn53to6.Font = New System.Drawing.Font("MS UI Gothic", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Btn53to6.Location = New System.Drawing.Point(85, 199)
        Me.Btn53to6.Name = "Btn53to6"
        Me.Btn53to6.Size = New System.Drawing.Size(190, 57)
        Me.Btn53to6.TabIndex = 1
        Me.Btn53to6.Text = "Ver.5.3　→　Ver.6 変換"
        Me.Btn53to6.UseVisualStyleBackColor = True
        '
        'Btn6to53
        '
        Me.Btn6to53.Font = New System.Drawing.Font("MS UI Gothic", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Btn6to53.Location = New System.Drawing.Point(335, 199)
        Me.Btn6to53.Name = "Btn6to53"
        Me.Btn6to53.Size = New System.Drawing.Size(190, 57)
        Me.Btn6to53.TabIndex = 2
        Me.Btn6to53.Text = "Ver.6　→　Ver.5.3 変換"
        Me.Btn6to53.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(19, 97)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(92, 12)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Ver.5.3 MDB指定"
        '
        'File53
        '
        Me.File53.Location = New System.Drawing.Point(117, 93)
        Me.File53.Name = "File53"
        Me.File53.Size = New System.Drawing.Size(408, 19)
        Me.File53.TabIndex = 4
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(539, 67)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(50, 20)
        Me.Button3.TabIndex = 5
        Me.Button3.Text = "参照"
        Me.Button3.UseVisualStyleBackColor = True
        Me.Button3.Visible = False
        '
        'Button4
        '
        Me.Button4.Location = New System.Drawing.Point(539, 131)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(50, 19)
        Me.Button4.TabIndex = 8
        Me.Button4.Text = "参照"
        Me.Button4.UseVisualStyleBackColor = True
        '
        'File60
        '
        Me.File60.Location = New System.Drawing.Point(119, 132)
        Me.File60.Name = "File60"
        Me.File60.Size = New System.Drawing.Size(406, 19)
        Me.File60.TabIndex = 7
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(19, 136)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(94, 12)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "Ver.6 フォルダ指定"
        '
        'Pgb1
        '
        Me.Pgb1.Location = New System.Drawing.Point(87, 303)
        Me.Pgb1.Name = "Pgb1"
        Me.Pgb1.Size = New System.Drawing.Size(502, 19)
        Me.Pgb1.TabIndex = 9
        '
        'Lbl0Per
        '
        Me.Lbl0Per.AutoSize = True
        Me.Lbl0Per.Location = New System.Drawing.Point(87, 285)
        Me.Lbl0Per.Name = "Lbl0Per"
        Me.Lbl0Per.Size = New System.Drawing.Size(17, 12)
        Me.Lbl0Per.TabIndex = 10
        Me.Lbl0Per.Text = "0%"
        '
        'Lbl100Per
        '
        Me.Lbl100Per.AutoSize = True
        Me.Lbl100Per.Location = New System.Drawing.Point(560, 285)
        Me.Lbl100Per.Name = "Lbl100Per"
        Me.Lbl100Per.Size = New System.Drawing.Size(29, 12)
        Me.Lbl100Per.TabIndex = 11
        Me.Lbl100Per.Text = "100%"
        '
        'ExitProgram
        '
        Me.ExitProgram.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.ExitProgram.Location = New System.Drawing.Point(479, 370)
        Me.ExitProgram.Name = "ExitProgram"
        Me.ExitProgram.Size = New System.Drawing.Size(110, 42)
        Me.ExitProgram.TabIndex = 12
        Me.ExitProgram.Text = "終了"
        Me.ExitProgram.UseVisualStyleBackColor = True
        '
        'PgbValue
        '
        Me.PgbValue.AutoSize = True
        Me.PgbValue.Location = New System.Drawing.Point(288, 283)
        Me.PgbValue.Name = "PgbValue"
        Me.PgbValue.Size = New System.Drawing.Size(0, 12)
        Me.PgbValue.TabIndex = 13
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(539, 93)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(50, 20)
        Me.Button1.TabIndex = 14
        Me.Button1.Text = "選択"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(410, 12)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(179, 48)
        Me.PictureBox1.TabIndex = 15
        Me.PictureBox1.TabStop = False
        '
        'lblVersion
        '
        Me.lblVersion.AutoSize = True
        Me.lblVersion.Location = New System.Drawing.Point(12, 403)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(25, 12)
        Me.lblVersion.TabIndex = 16
        Me.lblVersion.Text = "Ver."
        '
        'DbConverter
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(607, 424)
        Me.Controls.Add(Me.lblVersion)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.PgbValue)
        Me.Controls.Add(Me.ExitProgram)
        Me.Controls.Add(Me.Lbl100Per)
        Me.Controls.Add(Me.Lbl0Per)
        Me.Controls.Add(Me.Pgb1)
        Me.Controls.Add(Me.Button4)
        Me.Controls.Add(Me.File60)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.File53)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Btn6to53)
        Me.Controls.Add(Me.Btn53to6)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "DbConverter"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "SEIKO競泳リザルトシステム　データベースコンバータ"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Btn53to6 As System.Windows.Forms.Button
    Friend WithEvents Btn6to53 As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents File53 As System.Windows.Forms.TextBox
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents File60 As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Pgb1 As System.Windows.Forms.ProgressBar
    Friend WithEvents Lbl0Per As System.Windows.Forms.Label
    Friend WithEvents Lbl100Per As System.Windows.Forms.Label
    Friend WithEvents ExitProgram As System.Windows.Forms.Button
    Friend WithEvents PgbValue As System.Windows.Forms.Label
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents lblVersion As System.Windows.Forms.Label

End Class
End Namespace
