<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.dtStart = New System.Windows.Forms.DateTimePicker()
        Me.Generate = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.lblName = New System.Windows.Forms.Label()
        Me.dtend = New System.Windows.Forms.DateTimePicker()
        Me.ckDaily = New System.Windows.Forms.CheckBox()
        Me.ckFRC = New System.Windows.Forms.CheckBox()
        Me.ckShrink = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(18, 27)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(32, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Start:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(219, 27)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(29, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "End:"
        '
        'dtStart
        '
        Me.dtStart.CustomFormat = "yyyy/MM/dd"
        Me.dtStart.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtStart.Location = New System.Drawing.Point(54, 24)
        Me.dtStart.Name = "dtStart"
        Me.dtStart.Size = New System.Drawing.Size(153, 20)
        Me.dtStart.TabIndex = 3
        '
        'Generate
        '
        Me.Generate.Location = New System.Drawing.Point(249, 62)
        Me.Generate.Name = "Generate"
        Me.Generate.Size = New System.Drawing.Size(75, 23)
        Me.Generate.TabIndex = 4
        Me.Generate.Text = "Generate"
        Me.Generate.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(330, 62)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 5
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'lblName
        '
        Me.lblName.AutoSize = True
        Me.lblName.Location = New System.Drawing.Point(105, 233)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(0, 13)
        Me.lblName.TabIndex = 6
        '
        'dtend
        '
        Me.dtend.CustomFormat = "yyyy/MM/dd"
        Me.dtend.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtend.Location = New System.Drawing.Point(252, 24)
        Me.dtend.Name = "dtend"
        Me.dtend.Size = New System.Drawing.Size(153, 20)
        Me.dtend.TabIndex = 7
        '
        'ckDaily
        '
        Me.ckDaily.AutoSize = True
        Me.ckDaily.Location = New System.Drawing.Point(78, 220)
        Me.ckDaily.Name = "ckDaily"
        Me.ckDaily.Size = New System.Drawing.Size(94, 17)
        Me.ckDaily.TabIndex = 8
        Me.ckDaily.Text = "Delete tblDaily"
        Me.ckDaily.UseVisualStyleBackColor = True
        Me.ckDaily.Visible = False
        '
        'ckFRC
        '
        Me.ckFRC.AutoSize = True
        Me.ckFRC.Location = New System.Drawing.Point(178, 224)
        Me.ckFRC.Name = "ckFRC"
        Me.ckFRC.Size = New System.Drawing.Size(86, 17)
        Me.ckFRC.TabIndex = 9
        Me.ckFRC.Text = "Delete tblFrc"
        Me.ckFRC.UseVisualStyleBackColor = True
        Me.ckFRC.Visible = False
        '
        'ckShrink
        '
        Me.ckShrink.AutoSize = True
        Me.ckShrink.Location = New System.Drawing.Point(54, 243)
        Me.ckShrink.Name = "ckShrink"
        Me.ckShrink.Size = New System.Drawing.Size(109, 17)
        Me.ckShrink.TabIndex = 10
        Me.ckShrink.Text = "Shrink Data Base"
        Me.ckShrink.UseVisualStyleBackColor = True
        Me.ckShrink.Visible = False
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(417, 97)
        Me.Controls.Add(Me.ckShrink)
        Me.Controls.Add(Me.ckFRC)
        Me.Controls.Add(Me.ckDaily)
        Me.Controls.Add(Me.dtend)
        Me.Controls.Add(Me.lblName)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.Generate)
        Me.Controls.Add(Me.dtStart)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.Text = "Correct tblDaily"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents dtStart As System.Windows.Forms.DateTimePicker
    Friend WithEvents Generate As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents dtend As System.Windows.Forms.DateTimePicker
    Friend WithEvents ckDaily As System.Windows.Forms.CheckBox
    Friend WithEvents ckFRC As System.Windows.Forms.CheckBox
    Friend WithEvents ckShrink As System.Windows.Forms.CheckBox

End Class
