<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
        Me.btnOpen = New System.Windows.Forms.Button()
        Me.btnHorizon = New System.Windows.Forms.Button()
        Me.btnBSpline = New System.Windows.Forms.Button()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnGrid2Grid = New System.Windows.Forms.Button()
        Me.chkHorizonValue = New System.Windows.Forms.CheckBox()
        Me.dlgOpen = New System.Windows.Forms.OpenFileDialog()
        Me.dlgSave = New System.Windows.Forms.SaveFileDialog()
        Me.SuspendLayout()
        '
        'btnOpen
        '
        Me.btnOpen.Location = New System.Drawing.Point(16, 16)
        Me.btnOpen.Name = "btnOpen"
        Me.btnOpen.Size = New System.Drawing.Size(120, 23)
        Me.btnOpen.TabIndex = 0
        Me.btnOpen.Text = "Open…"
        Me.btnOpen.UseVisualStyleBackColor = True
        '
        'btnHorizon
        '
        Me.btnHorizon.Enabled = False
        Me.btnHorizon.Location = New System.Drawing.Point(16, 48)
        Me.btnHorizon.Name = "btnHorizon"
        Me.btnHorizon.Size = New System.Drawing.Size(120, 23)
        Me.btnHorizon.TabIndex = 1
        Me.btnHorizon.Text = "Horizon"
        Me.btnHorizon.UseVisualStyleBackColor = True
        '
        'btnBSpline
        '
        Me.btnBSpline.Enabled = False
        Me.btnBSpline.Location = New System.Drawing.Point(16, 80)
        Me.btnBSpline.Name = "btnBSpline"
        Me.btnBSpline.Size = New System.Drawing.Size(120, 23)
        Me.btnBSpline.TabIndex = 2
        Me.btnBSpline.Text = "B-spline"
        Me.btnBSpline.UseVisualStyleBackColor = True
        '
        'btnSave
        '
        Me.btnSave.Enabled = False
        Me.btnSave.Location = New System.Drawing.Point(16, 112)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(120, 23)
        Me.btnSave.TabIndex = 3
        Me.btnSave.Text = "Save…"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnGrid2Grid
        '
        Me.btnGrid2Grid.Enabled = False
        Me.btnGrid2Grid.Location = New System.Drawing.Point(16, 144)
        Me.btnGrid2Grid.Name = "btnGrid2Grid"
        Me.btnGrid2Grid.Size = New System.Drawing.Size(120, 23)
        Me.btnGrid2Grid.TabIndex = 4
        Me.btnGrid2Grid.Text = "Grid to grid"
        Me.btnGrid2Grid.UseVisualStyleBackColor = True
        '
        'chkHorizonValue
        '
        Me.chkHorizonValue.AutoSize = True
        Me.chkHorizonValue.Location = New System.Drawing.Point(16, 176)
        Me.chkHorizonValue.Name = "chkHorizonValue"
        Me.chkHorizonValue.Size = New System.Drawing.Size(130, 16)
        Me.chkHorizonValue.TabIndex = 5
        Me.chkHorizonValue.Text = "Show horizon check"
        Me.chkHorizonValue.UseVisualStyleBackColor = True
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(160, 208)
        Me.Controls.Add(Me.chkHorizonValue)
        Me.Controls.Add(Me.btnGrid2Grid)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.btnBSpline)
        Me.Controls.Add(Me.btnHorizon)
        Me.Controls.Add(Me.btnOpen)
        Me.Name = "frmMain"
        Me.Text = "Terramod BS"
        Me.ResumeLayout(False)
        Me.PerformLayout()

End Sub
    Friend WithEvents btnOpen As System.Windows.Forms.Button
    Friend WithEvents btnHorizon As System.Windows.Forms.Button
    Friend WithEvents btnBSpline As System.Windows.Forms.Button
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnGrid2Grid As System.Windows.Forms.Button
    Friend WithEvents chkHorizonValue As System.Windows.Forms.CheckBox
    Friend WithEvents dlgOpen As System.Windows.Forms.OpenFileDialog
    Friend WithEvents dlgSave As System.Windows.Forms.SaveFileDialog
End Class
