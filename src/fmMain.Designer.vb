<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class fmMain
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.cmb_site = New System.Windows.Forms.ComboBox()
        Me.cmb_id = New System.Windows.Forms.ComboBox()
        Me.txt_id = New System.Windows.Forms.TextBox()
        Me.txt_pass = New System.Windows.Forms.TextBox()
        Me.btn_touroku = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'cmb_site
        '
        Me.cmb_site.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmb_site.Items.AddRange(New Object() {"ヤフー", "モバオク", "楽天", "amazon", "メルカリ"})
        Me.cmb_site.Location = New System.Drawing.Point(12, 12)
        Me.cmb_site.Name = "cmb_site"
        Me.cmb_site.Size = New System.Drawing.Size(260, 20)
        Me.cmb_site.TabIndex = 0
        '
        'cmb_id
        '
        Me.cmb_id.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmb_id.Location = New System.Drawing.Point(12, 40)
        Me.cmb_id.Name = "cmb_id"
        Me.cmb_id.Size = New System.Drawing.Size(260, 20)
        Me.cmb_id.TabIndex = 1
        '
        'txt_id
        '
        Me.txt_id.Location = New System.Drawing.Point(12, 76)
        Me.txt_id.Name = "txt_id"
        Me.txt_id.Size = New System.Drawing.Size(260, 19)
        Me.txt_id.TabIndex = 2
        '
        'txt_pass
        '
        Me.txt_pass.Location = New System.Drawing.Point(12, 104)
        Me.txt_pass.Name = "txt_pass"
        Me.txt_pass.PasswordChar = Global.Microsoft.VisualBasic.ChrW(9679)
        Me.txt_pass.Size = New System.Drawing.Size(260, 19)
        Me.txt_pass.TabIndex = 3
        '
        'btn_touroku
        '
        Me.btn_touroku.Location = New System.Drawing.Point(12, 132)
        Me.btn_touroku.Name = "btn_touroku"
        Me.btn_touroku.Size = New System.Drawing.Size(260, 26)
        Me.btn_touroku.TabIndex = 4
        Me.btn_touroku.Text = "ID登録"
        Me.btn_touroku.UseVisualStyleBackColor = True
        '
        'fmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(284, 170)
        Me.Controls.Add(Me.cmb_site)
        Me.Controls.Add(Me.cmb_id)
        Me.Controls.Add(Me.txt_id)
        Me.Controls.Add(Me.txt_pass)
        Me.Controls.Add(Me.btn_touroku)
        Me.Name = "fmMain"
        Me.Text = "CSretry"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents cmb_site As System.Windows.Forms.ComboBox
    Friend WithEvents cmb_id As System.Windows.Forms.ComboBox
    Friend WithEvents txt_id As System.Windows.Forms.TextBox
    Friend WithEvents txt_pass As System.Windows.Forms.TextBox
    Friend WithEvents btn_touroku As System.Windows.Forms.Button
End Class
