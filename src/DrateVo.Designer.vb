<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DrateVo
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.components = New System.ComponentModel.Container()
        Me.cmdTakePicture = New System.Windows.Forms.Button()
        Me.picPhoto = New System.Windows.Forms.PictureBox()
        Me.picLiveView = New System.Windows.Forms.PictureBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.tmrliveData = New System.Windows.Forms.Timer(Me.components)
        CType(Me.picPhoto, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picLiveView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdTakePicture
        '
        Me.cmdTakePicture.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdTakePicture.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdTakePicture.Location = New System.Drawing.Point(218, 225)
        Me.cmdTakePicture.Name = "cmdTakePicture"
        Me.cmdTakePicture.Size = New System.Drawing.Size(164, 53)
        Me.cmdTakePicture.TabIndex = 0
        Me.cmdTakePicture.Text = "Take Picture"
        Me.cmdTakePicture.UseVisualStyleBackColor = True
        '
        'picPhoto
        '
        Me.picPhoto.BackColor = System.Drawing.SystemColors.ButtonHighlight
        Me.picPhoto.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picPhoto.Location = New System.Drawing.Point(304, 24)
        Me.picPhoto.Name = "picPhoto"
        Me.picPhoto.Size = New System.Drawing.Size(295, 195)
        Me.picPhoto.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picPhoto.TabIndex = 1
        Me.picPhoto.TabStop = False
        '
        'picLiveView
        '
        Me.picLiveView.BackColor = System.Drawing.SystemColors.ButtonHighlight
        Me.picLiveView.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picLiveView.Location = New System.Drawing.Point(3, 24)
        Me.picLiveView.Name = "picLiveView"
        Me.picLiveView.Size = New System.Drawing.Size(295, 195)
        Me.picLiveView.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picLiveView.TabIndex = 2
        Me.picLiveView.TabStop = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(3, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(80, 18)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Live View:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(304, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(53, 18)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Photo:"
        '
        'tmrliveData
        '
        Me.tmrliveData.Interval = 200
        '
        'InteropUserControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.picLiveView)
        Me.Controls.Add(Me.picPhoto)
        Me.Controls.Add(Me.cmdTakePicture)
        Me.Name = "InteropUserControl"
        Me.Size = New System.Drawing.Size(600, 278)
        CType(Me.picPhoto, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picLiveView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmdTakePicture As System.Windows.Forms.Button
    Friend WithEvents picPhoto As System.Windows.Forms.PictureBox
    Friend WithEvents picLiveView As System.Windows.Forms.PictureBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents tmrliveData As System.Windows.Forms.Timer

End Class
