<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DataProcessing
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DataProcessing))
        Me.AxKPortCtrl1 = New AxKPortLib.AxKPortCtrl()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.pnlCheck2 = New System.Windows.Forms.Panel()
        Me.pnlCheck1 = New System.Windows.Forms.Panel()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.PythonProgressBar = New System.Windows.Forms.ProgressBar()
        Me.TempWaveFileProgressBar = New System.Windows.Forms.ProgressBar()
        CType(Me.AxKPortCtrl1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'AxKPortCtrl1
        '
        Me.AxKPortCtrl1.Enabled = True
        Me.AxKPortCtrl1.Location = New System.Drawing.Point(325, 82)
        Me.AxKPortCtrl1.Name = "AxKPortCtrl1"
        Me.AxKPortCtrl1.OcxState = CType(resources.GetObject("AxKPortCtrl1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.AxKPortCtrl1.Size = New System.Drawing.Size(192, 192)
        Me.AxKPortCtrl1.TabIndex = 0
        Me.AxKPortCtrl1.Visible = False
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.Color.Red
        Me.Label4.Location = New System.Drawing.Point(54, 144)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(522, 16)
        Me.Label4.TabIndex = 54
        Me.Label4.Text = "PLEASE DO NOT CLOSE THE WINDOW OR INTERRUPT THIS PROCESS."
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.Color.Red
        Me.Label3.Location = New System.Drawing.Point(3, 166)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(621, 16)
        Me.Label3.TabIndex = 53
        Me.Label3.Text = "IT CAN TAKE UP TO 120 SECONDS TO COMPLETE PROCESSING THE SESSION DATA."
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(126, 185)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(349, 168)
        Me.PictureBox1.TabIndex = 52
        Me.PictureBox1.TabStop = False
        '
        'Panel1
        '
        Me.Panel1.BackgroundImage = CType(resources.GetObject("Panel1.BackgroundImage"), System.Drawing.Image)
        Me.Panel1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Panel1.Location = New System.Drawing.Point(1, 4)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(132, 40)
        Me.Panel1.TabIndex = 51
        '
        'pnlCheck2
        '
        Me.pnlCheck2.BackgroundImage = CType(resources.GetObject("pnlCheck2.BackgroundImage"), System.Drawing.Image)
        Me.pnlCheck2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlCheck2.Location = New System.Drawing.Point(547, 106)
        Me.pnlCheck2.Name = "pnlCheck2"
        Me.pnlCheck2.Size = New System.Drawing.Size(27, 30)
        Me.pnlCheck2.TabIndex = 50
        Me.pnlCheck2.Visible = False
        '
        'pnlCheck1
        '
        Me.pnlCheck1.BackgroundImage = CType(resources.GetObject("pnlCheck1.BackgroundImage"), System.Drawing.Image)
        Me.pnlCheck1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlCheck1.Location = New System.Drawing.Point(547, 64)
        Me.pnlCheck1.Name = "pnlCheck1"
        Me.pnlCheck1.Size = New System.Drawing.Size(27, 30)
        Me.pnlCheck1.TabIndex = 49
        Me.pnlCheck1.Visible = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(42, 94)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(120, 13)
        Me.Label2.TabIndex = 48
        Me.Label2.Text = "Creating Processed files"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(42, 52)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(94, 13)
        Me.Label1.TabIndex = 47
        Me.Label1.Text = "Creating Input files"
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus.Location = New System.Drawing.Point(224, 35)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(54, 17)
        Me.lblStatus.TabIndex = 46
        Me.lblStatus.Text = "Status"
        '
        'PythonProgressBar
        '
        Me.PythonProgressBar.ForeColor = System.Drawing.Color.YellowGreen
        Me.PythonProgressBar.Location = New System.Drawing.Point(42, 115)
        Me.PythonProgressBar.Name = "PythonProgressBar"
        Me.PythonProgressBar.Size = New System.Drawing.Size(502, 13)
        Me.PythonProgressBar.TabIndex = 45
        '
        'TempWaveFileProgressBar
        '
        Me.TempWaveFileProgressBar.ForeColor = System.Drawing.Color.Green
        Me.TempWaveFileProgressBar.Location = New System.Drawing.Point(42, 73)
        Me.TempWaveFileProgressBar.Name = "TempWaveFileProgressBar"
        Me.TempWaveFileProgressBar.Size = New System.Drawing.Size(502, 13)
        Me.TempWaveFileProgressBar.TabIndex = 44
        '
        'DataProcessing
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(625, 356)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.pnlCheck2)
        Me.Controls.Add(Me.pnlCheck1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.PythonProgressBar)
        Me.Controls.Add(Me.TempWaveFileProgressBar)
        Me.Controls.Add(Me.AxKPortCtrl1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DataProcessing"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Processing Data"
        CType(Me.AxKPortCtrl1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents AxKPortCtrl1 As AxKPortLib.AxKPortCtrl
    Friend WithEvents Label4 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents Panel1 As Panel
    Friend WithEvents pnlCheck2 As Panel
    Friend WithEvents pnlCheck1 As Panel
    Friend WithEvents Label2 As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents lblStatus As Label
    Friend WithEvents PythonProgressBar As ProgressBar
    Friend WithEvents TempWaveFileProgressBar As ProgressBar
End Class
