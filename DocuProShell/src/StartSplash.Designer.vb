<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class StartSplash
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Required designer variable.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Clean up any resources being used.
    ''' </summary>
    ''' <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(StartSplash))
        Me.StatusLabel = New System.Windows.Forms.Label()
        Me.LastUpdateLabel = New System.Windows.Forms.Label()
        Me.StartDelayTimer = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'StatusLabel
        '
        Me.StatusLabel.AutoSize = True
        Me.StatusLabel.BackColor = System.Drawing.Color.White
        Me.StatusLabel.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.StatusLabel.ForeColor = System.Drawing.Color.FromArgb(CType(CType(68, Byte), Integer), CType(CType(85, Byte), Integer), CType(CType(154, Byte), Integer))
        Me.StatusLabel.Location = New System.Drawing.Point(56, 154)
        Me.StatusLabel.Name = "StatusLabel"
        Me.StatusLabel.Size = New System.Drawing.Size(167, 17)
        Me.StatusLabel.TabIndex = 0
        Me.StatusLabel.Text = "Checking for updates..."
        '
        'LastUpdateLabel
        '
        Me.LastUpdateLabel.BackColor = System.Drawing.Color.White
        Me.LastUpdateLabel.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LastUpdateLabel.ForeColor = System.Drawing.Color.FromArgb(CType(CType(68, Byte), Integer), CType(CType(85, Byte), Integer), CType(CType(154, Byte), Integer))
        Me.LastUpdateLabel.Location = New System.Drawing.Point(56, 133)
        Me.LastUpdateLabel.Name = "LastUpdateLabel"
        Me.LastUpdateLabel.Size = New System.Drawing.Size(370, 17)
        Me.LastUpdateLabel.TabIndex = 1
        Me.LastUpdateLabel.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'StartDelayTimer
        '
        Me.StartDelayTimer.Enabled = True
        Me.StartDelayTimer.Interval = 5000
        '
        'StartSplash
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImage = My.Resources.Resources.RoundedCorners
        Me.ClientSize = New System.Drawing.Size(438, 193)
        Me.ControlBox = False
        Me.Controls.Add(Me.LastUpdateLabel)
        Me.Controls.Add(Me.StatusLabel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "StartSplash"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents StatusLabel As System.Windows.Forms.Label
    Friend WithEvents LastUpdateLabel As System.Windows.Forms.Label
    Friend WithEvents StartDelayTimer As System.Windows.Forms.Timer
End Class
