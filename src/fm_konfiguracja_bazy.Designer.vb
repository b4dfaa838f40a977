<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fm_konfiguracja_bazy
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lbl_Serwer = New System.Windows.Forms.Label()
        Me.tb_Serwer = New System.Windows.Forms.TextBox()
        Me.cb_WinAuth = New System.Windows.Forms.CheckBox()
        Me.lbl_Login = New System.Windows.Forms.Label()
        Me.tb_Login = New System.Windows.Forms.TextBox()
        Me.lbl_Haslo = New System.Windows.Forms.Label()
        Me.tb_Haslo = New System.Windows.Forms.TextBox()
        Me.bt_Polacz = New System.Windows.Forms.Button()
        Me.lb_Bazy = New System.Windows.Forms.ListBox()
        Me.bt_OK = New System.Windows.Forms.Button()
        Me.bt_Anuluj = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lbl_Serwer
        '
        Me.lbl_Serwer.AutoSize = True
        Me.lbl_Serwer.Location = New System.Drawing.Point(12, 15)
        Me.lbl_Serwer.Name = "lbl_Serwer"
        Me.lbl_Serwer.Text = "Serwer SQL:"
        '
        'tb_Serwer
        '
        Me.tb_Serwer.Location = New System.Drawing.Point(110, 12)
        Me.tb_Serwer.Name = "tb_Serwer"
        Me.tb_Serwer.Size = New System.Drawing.Size(250, 20)
        Me.tb_Serwer.TabIndex = 0
        '
        'cb_WinAuth
        '
        Me.cb_WinAuth.AutoSize = True
        Me.cb_WinAuth.Location = New System.Drawing.Point(110, 38)
        Me.cb_WinAuth.Name = "cb_WinAuth"
        Me.cb_WinAuth.TabIndex = 1
        Me.cb_WinAuth.Text = "Uwierzytelnianie Windows"
        '
        'lbl_Login
        '
        Me.lbl_Login.AutoSize = True
        Me.lbl_Login.Location = New System.Drawing.Point(12, 67)
        Me.lbl_Login.Name = "lbl_Login"
        Me.lbl_Login.Text = "Login:"
        '
        'tb_Login
        '
        Me.tb_Login.Location = New System.Drawing.Point(110, 64)
        Me.tb_Login.Name = "tb_Login"
        Me.tb_Login.Size = New System.Drawing.Size(250, 20)
        Me.tb_Login.TabIndex = 2
        '
        'lbl_Haslo
        '
        Me.lbl_Haslo.AutoSize = True
        Me.lbl_Haslo.Location = New System.Drawing.Point(12, 93)
        Me.lbl_Haslo.Name = "lbl_Haslo"
        Me.lbl_Haslo.Text = "Hasło:"
        '
        'tb_Haslo
        '
        Me.tb_Haslo.Location = New System.Drawing.Point(110, 90)
        Me.tb_Haslo.Name = "tb_Haslo"
        Me.tb_Haslo.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.tb_Haslo.Size = New System.Drawing.Size(250, 20)
        Me.tb_Haslo.TabIndex = 3
        '
        'bt_Polacz
        '
        Me.bt_Polacz.Location = New System.Drawing.Point(110, 116)
        Me.bt_Polacz.Name = "bt_Polacz"
        Me.bt_Polacz.Size = New System.Drawing.Size(250, 25)
        Me.bt_Polacz.TabIndex = 4
        Me.bt_Polacz.Text = "&Połącz i pokaż bazy GT"
        Me.bt_Polacz.UseVisualStyleBackColor = True
        '
        'lb_Bazy
        '
        Me.lb_Bazy.Location = New System.Drawing.Point(12, 150)
        Me.lb_Bazy.Name = "lb_Bazy"
        Me.lb_Bazy.Size = New System.Drawing.Size(348, 121)
        Me.lb_Bazy.TabIndex = 5
        '
        'bt_OK
        '
        Me.bt_OK.Location = New System.Drawing.Point(204, 282)
        Me.bt_OK.Name = "bt_OK"
        Me.bt_OK.Size = New System.Drawing.Size(75, 23)
        Me.bt_OK.TabIndex = 6
        Me.bt_OK.Text = "&OK"
        Me.bt_OK.UseVisualStyleBackColor = True
        '
        'bt_Anuluj
        '
        Me.bt_Anuluj.Location = New System.Drawing.Point(285, 282)
        Me.bt_Anuluj.Name = "bt_Anuluj"
        Me.bt_Anuluj.Size = New System.Drawing.Size(75, 23)
        Me.bt_Anuluj.TabIndex = 7
        Me.bt_Anuluj.Text = "&Anuluj"
        Me.bt_Anuluj.UseVisualStyleBackColor = True
        '
        'fm_konfiguracja_bazy
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.bt_Anuluj
        Me.ClientSize = New System.Drawing.Size(372, 317)
        Me.Controls.Add(Me.lbl_Serwer)
        Me.Controls.Add(Me.tb_Serwer)
        Me.Controls.Add(Me.cb_WinAuth)
        Me.Controls.Add(Me.lbl_Login)
        Me.Controls.Add(Me.tb_Login)
        Me.Controls.Add(Me.lbl_Haslo)
        Me.Controls.Add(Me.tb_Haslo)
        Me.Controls.Add(Me.bt_Polacz)
        Me.Controls.Add(Me.lb_Bazy)
        Me.Controls.Add(Me.bt_OK)
        Me.Controls.Add(Me.bt_Anuluj)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "fm_konfiguracja_bazy"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Konfiguracja bazy danych"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lbl_Serwer As System.Windows.Forms.Label
    Friend WithEvents tb_Serwer As System.Windows.Forms.TextBox
    Friend WithEvents cb_WinAuth As System.Windows.Forms.CheckBox
    Friend WithEvents lbl_Login As System.Windows.Forms.Label
    Friend WithEvents tb_Login As System.Windows.Forms.TextBox
    Friend WithEvents lbl_Haslo As System.Windows.Forms.Label
    Friend WithEvents tb_Haslo As System.Windows.Forms.TextBox
    Friend WithEvents bt_Polacz As System.Windows.Forms.Button
    Friend WithEvents lb_Bazy As System.Windows.Forms.ListBox
    Friend WithEvents bt_OK As System.Windows.Forms.Button
    Friend WithEvents bt_Anuluj As System.Windows.Forms.Button
End Class
