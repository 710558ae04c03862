<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
    Inherits System.Windows.Forms.Form


    Friend WithEvents InputTimer As System.Windows.Forms.Timer
    Friend WithEvents AudioEngine As System.Windows.Forms.Timer
    Friend WithEvents MainPicture As System.Windows.Forms.PictureBox
    Private components As System.ComponentModel.IContainer
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Me.InputTimer = New System.Windows.Forms.Timer(Me.components)
        Me.AudioEngine = New System.Windows.Forms.Timer(Me.components)
        Me.MainPicture = New System.Windows.Forms.PictureBox()
        DirectCast(Me.MainPicture, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'InputTimer
        '
        Me.InputTimer.Interval = 200
        '
        'AudioEngine
        '
        Me.AudioEngine.Interval = 130
        '
        'MainPicture
        '
        Me.MainPicture.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MainPicture.Location = New System.Drawing.Point(0, 0)
        Me.MainPicture.Name = "PictureBox1"
        Me.MainPicture.Size = New System.Drawing.Size(475, 617)
        Me.MainPicture.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.MainPicture.TabIndex = 0
        Me.MainPicture.TabStop = False
        Me.MainPicture.Visible = False
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Black
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.ClientSize = New System.Drawing.Size(475, 617)
        Me.Controls.Add(Me.MainPicture)
        Me.Name = "Main"
        Me.Text = "PinballX"
        CType(Me.MainPicture, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
