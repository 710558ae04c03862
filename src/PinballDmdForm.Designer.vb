<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class PinballDmdForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Me.DisplayBox = New System.Windows.Forms.PictureBox()
        CType(Me.DisplayBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'DisplayBox
        '
        Me.DisplayBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DisplayBox.Location = New System.Drawing.Point(0, 0)
        Me.DisplayBox.Margin = New System.Windows.Forms.Padding(6, 5, 6, 5)
        Me.DisplayBox.Name = "PictureBox1"
        Me.DisplayBox.Size = New System.Drawing.Size(711, 660)
        Me.DisplayBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.DisplayBox.TabIndex = 0
        Me.DisplayBox.TabStop = False
        '
        'DMD
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(10.0!, 25.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(711, 660)
        Me.Controls.Add(Me.DisplayBox)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Margin = New System.Windows.Forms.Padding(6, 5, 6, 5)
        Me.Name = "DMD"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.Text = "PinballX DMD"
        CType(Me.DisplayBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents DisplayBox As PictureBox
End Class
