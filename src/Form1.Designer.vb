<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.ButtonInstall = New System.Windows.Forms.Button()
        Me.ButtonRestore = New System.Windows.Forms.Button()
        Me.Koniec = New System.Windows.Forms.Button()
        Me.WersjeGT = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'ButtonInstall
        '
        Me.ButtonInstall.Location = New System.Drawing.Point(44, 31)
        Me.ButtonInstall.Name = "ButtonInstall"
        Me.ButtonInstall.Size = New System.Drawing.Size(195, 29)
        Me.ButtonInstall.TabIndex = 0
        Me.ButtonInstall.Text = "Zainstaluj skrypty SQL"
        Me.ButtonInstall.UseVisualStyleBackColor = True
        '
        'ButtonRestore
        '
        Me.ButtonRestore.Location = New System.Drawing.Point(311, 31)
        Me.ButtonRestore.Name = "ButtonRestore"
        Me.ButtonRestore.Size = New System.Drawing.Size(201, 29)
        Me.ButtonRestore.TabIndex = 1
        Me.ButtonRestore.Text = "Przywróć skrypty SQL"
        Me.ButtonRestore.UseVisualStyleBackColor = True
        '
        'Koniec
        '
        Me.Koniec.Location = New System.Drawing.Point(237, 85)
        Me.Koniec.Name = "Koniec"
        Me.Koniec.Size = New System.Drawing.Size(75, 23)
        Me.Koniec.TabIndex = 2
        Me.Koniec.Text = "&Koniec"
        Me.Koniec.UseVisualStyleBackColor = True
        '
        'WersjeGT
        '
        Me.WersjeGT.AutoSize = True
        Me.WersjeGT.Location = New System.Drawing.Point(13, 108)
        Me.WersjeGT.Name = "WersjeGT"
        Me.WersjeGT.Size = New System.Drawing.Size(161, 13)
        Me.WersjeGT.TabIndex = 3
        Me.WersjeGT.Text = "Działa z wersjami GT 1.66 - 1.71"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(564, 125)
        Me.Controls.Add(Me.WersjeGT)
        Me.Controls.Add(Me.Koniec)
        Me.Controls.Add(Me.ButtonRestore)
        Me.Controls.Add(Me.ButtonInstall)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.Text = "Należności Magazyn GT"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ButtonInstall As System.Windows.Forms.Button
    Friend WithEvents ButtonRestore As System.Windows.Forms.Button
    Friend WithEvents Koniec As System.Windows.Forms.Button
    Friend WithEvents WersjeGT As System.Windows.Forms.Label

End Class
