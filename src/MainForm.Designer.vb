<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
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
        Me.captureButton = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'captureButton
        '
        Me.captureButton.Location = New System.Drawing.Point(12, 12)
        Me.captureButton.Name = "captureButton"
        Me.captureButton.Size = New System.Drawing.Size(120, 32)
        Me.captureButton.TabIndex = 0
        Me.captureButton.Text = "Capture"
        AddHandler Me.captureButton.Click, AddressOf Me.CaptureButtonClick
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(144, 56)
        Me.Controls.Add(Me.captureButton)
        Me.Name = "MainForm"
        Me.Text = "ScreenOCR"
        Me.ResumeLayout(False)

    End Sub
    Private captureButton As System.Windows.Forms.Button
End Class
