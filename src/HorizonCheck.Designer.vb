<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class HorizonCheck
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.lblRes = New System.Windows.Forms.Label()
        Me.lblQj = New System.Windows.Forms.Label()
        Me.lblQjRes = New System.Windows.Forms.Label()
        Me.lblQdav = New System.Windows.Forms.Label()
        Me.lblQdrn = New System.Windows.Forms.Label()
        Me.lblNddt = New System.Windows.Forms.Label()
        Me.lblQhav = New System.Windows.Forms.Label()
        Me.lblQhrn = New System.Windows.Forms.Label()
        Me.lblNhdt = New System.Windows.Forms.Label()
        Me.lblQj2 = New System.Windows.Forms.Label()
        Me.lblQj1 = New System.Windows.Forms.Label()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(16, 17)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(22, 12)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Qj1"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(16, 29)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(22, 12)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Qj2"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(16, 54)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(29, 12)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Nhdt"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(16, 66)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(29, 12)
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "Qhrn"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(16, 78)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(31, 12)
        Me.Label5.TabIndex = 4
        Me.Label5.Text = "Qhav"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(16, 105)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(29, 12)
        Me.Label6.TabIndex = 5
        Me.Label6.Text = "Nddt"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(16, 117)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(29, 12)
        Me.Label7.TabIndex = 6
        Me.Label7.Text = "Qdrn"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(16, 129)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(31, 12)
        Me.Label8.TabIndex = 7
        Me.Label8.Text = "Qdav"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(16, 152)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(50, 12)
        Me.Label9.TabIndex = 8
        Me.Label9.Text = "Qj + Res"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(16, 164)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(16, 12)
        Me.Label10.TabIndex = 9
        Me.Label10.Text = "Qj"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(16, 176)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(25, 12)
        Me.Label11.TabIndex = 10
        Me.Label11.Text = "Res"
        '
        'lblRes
        '
        Me.lblRes.AutoSize = True
        Me.lblRes.Location = New System.Drawing.Point(98, 176)
        Me.lblRes.Name = "lblRes"
        Me.lblRes.Size = New System.Drawing.Size(44, 12)
        Me.lblRes.TabIndex = 21
        Me.lblRes.Text = "Label12"
        '
        'lblQj
        '
        Me.lblQj.AutoSize = True
        Me.lblQj.Location = New System.Drawing.Point(98, 164)
        Me.lblQj.Name = "lblQj"
        Me.lblQj.Size = New System.Drawing.Size(44, 12)
        Me.lblQj.TabIndex = 20
        Me.lblQj.Text = "Label13"
        '
        'lblQjRes
        '
        Me.lblQjRes.AutoSize = True
        Me.lblQjRes.Location = New System.Drawing.Point(98, 152)
        Me.lblQjRes.Name = "lblQjRes"
        Me.lblQjRes.Size = New System.Drawing.Size(44, 12)
        Me.lblQjRes.TabIndex = 19
        Me.lblQjRes.Text = "Label14"
        '
        'lblQdav
        '
        Me.lblQdav.AutoSize = True
        Me.lblQdav.Location = New System.Drawing.Point(98, 129)
        Me.lblQdav.Name = "lblQdav"
        Me.lblQdav.Size = New System.Drawing.Size(44, 12)
        Me.lblQdav.TabIndex = 18
        Me.lblQdav.Text = "Label15"
        '
        'lblQdrn
        '
        Me.lblQdrn.AutoSize = True
        Me.lblQdrn.Location = New System.Drawing.Point(98, 117)
        Me.lblQdrn.Name = "lblQdrn"
        Me.lblQdrn.Size = New System.Drawing.Size(44, 12)
        Me.lblQdrn.TabIndex = 17
        Me.lblQdrn.Text = "Label16"
        '
        'lblNddt
        '
        Me.lblNddt.AutoSize = True
        Me.lblNddt.Location = New System.Drawing.Point(98, 105)
        Me.lblNddt.Name = "lblNddt"
        Me.lblNddt.Size = New System.Drawing.Size(44, 12)
        Me.lblNddt.TabIndex = 16
        Me.lblNddt.Text = "Label17"
        '
        'lblQhav
        '
        Me.lblQhav.AutoSize = True
        Me.lblQhav.Location = New System.Drawing.Point(98, 78)
        Me.lblQhav.Name = "lblQhav"
        Me.lblQhav.Size = New System.Drawing.Size(44, 12)
        Me.lblQhav.TabIndex = 15
        Me.lblQhav.Text = "Label18"
        '
        'lblQhrn
        '
        Me.lblQhrn.AutoSize = True
        Me.lblQhrn.Location = New System.Drawing.Point(98, 66)
        Me.lblQhrn.Name = "lblQhrn"
        Me.lblQhrn.Size = New System.Drawing.Size(44, 12)
        Me.lblQhrn.TabIndex = 14
        Me.lblQhrn.Text = "Label19"
        '
        'lblNhdt
        '
        Me.lblNhdt.AutoSize = True
        Me.lblNhdt.Location = New System.Drawing.Point(98, 54)
        Me.lblNhdt.Name = "lblNhdt"
        Me.lblNhdt.Size = New System.Drawing.Size(44, 12)
        Me.lblNhdt.TabIndex = 13
        Me.lblNhdt.Text = "Label20"
        '
        'lblQj2
        '
        Me.lblQj2.AutoSize = True
        Me.lblQj2.Location = New System.Drawing.Point(98, 29)
        Me.lblQj2.Name = "lblQj2"
        Me.lblQj2.Size = New System.Drawing.Size(44, 12)
        Me.lblQj2.TabIndex = 12
        Me.lblQj2.Text = "Label21"
        '
        'lblQj1
        '
        Me.lblQj1.AutoSize = True
        Me.lblQj1.Location = New System.Drawing.Point(98, 17)
        Me.lblQj1.Name = "lblQj1"
        Me.lblQj1.Size = New System.Drawing.Size(44, 12)
        Me.lblQj1.TabIndex = 11
        Me.lblQj1.Text = "Label22"
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(18, 213)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(73, 23)
        Me.btnOK.TabIndex = 22
        Me.btnOK.Text = "Close"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'HorizonCheck
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(243, 248)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.lblRes)
        Me.Controls.Add(Me.lblQj)
        Me.Controls.Add(Me.lblQjRes)
        Me.Controls.Add(Me.lblQdav)
        Me.Controls.Add(Me.lblQdrn)
        Me.Controls.Add(Me.lblNddt)
        Me.Controls.Add(Me.lblQhav)
        Me.Controls.Add(Me.lblQhrn)
        Me.Controls.Add(Me.lblNhdt)
        Me.Controls.Add(Me.lblQj2)
        Me.Controls.Add(Me.lblQj1)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Name = "HorizonCheck"
        Me.Text = "HorizonCheck"
        Me.ResumeLayout(False)
        Me.PerformLayout()

End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents lblRes As System.Windows.Forms.Label
    Friend WithEvents lblQj As System.Windows.Forms.Label
    Friend WithEvents lblQjRes As System.Windows.Forms.Label
    Friend WithEvents lblQdav As System.Windows.Forms.Label
    Friend WithEvents lblQdrn As System.Windows.Forms.Label
    Friend WithEvents lblNddt As System.Windows.Forms.Label
    Friend WithEvents lblQhav As System.Windows.Forms.Label
    Friend WithEvents lblQhrn As System.Windows.Forms.Label
    Friend WithEvents lblNhdt As System.Windows.Forms.Label
    Friend WithEvents lblQj2 As System.Windows.Forms.Label
    Friend WithEvents lblQj1 As System.Windows.Forms.Label
    Friend WithEvents btnOK As System.Windows.Forms.Button
End Class
