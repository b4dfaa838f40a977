<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GT_Login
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
        Me.lbl_Uzytkownik = New System.Windows.Forms.Label()
        Me.cb_Uzytkownik = New System.Windows.Forms.ComboBox()
        Me.lbl_Haslo = New System.Windows.Forms.Label()
        Me.tb_Haslo = New System.Windows.Forms.TextBox()
        Me.bt_OK = New System.Windows.Forms.Button()
        Me.bt_Anuluj = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lbl_Uzytkownik
        '
        Me.lbl_Uzytkownik.AutoSize = True
        Me.lbl_Uzytkownik.Location = New System.Drawing.Point(12, 15)
        Me.lbl_Uzytkownik.Name = "lbl_Uzytkownik"
        Me.lbl_Uzytkownik.Text = "Użytkownik:"
        '
        'cb_Uzytkownik
        '
        Me.cb_Uzytkownik.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cb_Uzytkownik.Location = New System.Drawing.Point(90, 12)
        Me.cb_Uzytkownik.Name = "cb_Uzytkownik"
        Me.cb_Uzytkownik.Size = New System.Drawing.Size(220, 21)
        Me.cb_Uzytkownik.TabIndex = 0
        '
        'lbl_Haslo
        '
        Me.lbl_Haslo.AutoSize = True
        Me.lbl_Haslo.Location = New System.Drawing.Point(12, 45)
        Me.lbl_Haslo.Name = "lbl_Haslo"
        Me.lbl_Haslo.Text = "Hasło:"
        '
        'tb_Haslo
        '
        Me.tb_Haslo.Location = New System.Drawing.Point(90, 42)
        Me.tb_Haslo.Name = "tb_Haslo"
        Me.tb_Haslo.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.tb_Haslo.Size = New System.Drawing.Size(220, 20)
        Me.tb_Haslo.TabIndex = 1
        '
        'bt_OK
        '
        Me.bt_OK.Location = New System.Drawing.Point(154, 75)
        Me.bt_OK.Name = "bt_OK"
        Me.bt_OK.Size = New System.Drawing.Size(75, 23)
        Me.bt_OK.TabIndex = 2
        Me.bt_OK.Text = "&OK"
        Me.bt_OK.UseVisualStyleBackColor = True
        '
        'bt_Anuluj
        '
        Me.bt_Anuluj.Location = New System.Drawing.Point(235, 75)
        Me.bt_Anuluj.Name = "bt_Anuluj"
        Me.bt_Anuluj.Size = New System.Drawing.Size(75, 23)
        Me.bt_Anuluj.TabIndex = 3
        Me.bt_Anuluj.Text = "&Anuluj"
        Me.bt_Anuluj.UseVisualStyleBackColor = True
        '
        'GT_Login
        '
        Me.AcceptButton = Me.bt_OK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.bt_Anuluj
        Me.ClientSize = New System.Drawing.Size(322, 110)
        Me.Controls.Add(Me.lbl_Uzytkownik)
        Me.Controls.Add(Me.cb_Uzytkownik)
        Me.Controls.Add(Me.lbl_Haslo)
        Me.Controls.Add(Me.tb_Haslo)
        Me.Controls.Add(Me.bt_OK)
        Me.Controls.Add(Me.bt_Anuluj)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "GT_Login"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Logowanie użytkownika GT"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lbl_Uzytkownik As System.Windows.Forms.Label
    Friend WithEvents cb_Uzytkownik As System.Windows.Forms.ComboBox
    Friend WithEvents lbl_Haslo As System.Windows.Forms.Label
    Friend WithEvents tb_Haslo As System.Windows.Forms.TextBox
    Friend WithEvents bt_OK As System.Windows.Forms.Button
    Friend WithEvents bt_Anuluj As System.Windows.Forms.Button
End Class
