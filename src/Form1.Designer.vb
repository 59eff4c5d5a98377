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
        Me.BConnect = New System.Windows.Forms.Button()
        Me.BDisconnect = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'BConnect
        '
        Me.BConnect.Location = New System.Drawing.Point(13, 13)
        Me.BConnect.Name = "BConnect"
        Me.BConnect.Size = New System.Drawing.Size(75, 23)
        Me.BConnect.TabIndex = 2
        Me.BConnect.Text = "Connect"
        Me.BConnect.UseVisualStyleBackColor = True
        '
        'BDisconnect
        '
        Me.BDisconnect.Location = New System.Drawing.Point(116, 12)
        Me.BDisconnect.Name = "BDisconnect"
        Me.BDisconnect.Size = New System.Drawing.Size(75, 23)
        Me.BDisconnect.TabIndex = 3
        Me.BDisconnect.Text = "Disconnect"
        Me.BDisconnect.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(205, 44)
        Me.Controls.Add(Me.BDisconnect)
        Me.Controls.Add(Me.BConnect)
        Me.Name = "Form1"
        Me.Text = "BeEntLaden-01"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents BConnect As System.Windows.Forms.Button
    Friend WithEvents BDisconnect As System.Windows.Forms.Button

End Class
