<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Form1
    Inherits System.Windows.Forms.Form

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

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.sts1 = New System.Windows.Forms.StatusStrip()
        Me.Panel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.Panel2 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.Panel3 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.Panel4 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.cmdTest = New System.Windows.Forms.Button()
        Me.cd1 = New System.Windows.Forms.OpenFileDialog()
        Me.lblPie = New System.Windows.Forms.Label()
        Me.picLogo = New System.Windows.Forms.PictureBox()
        Me.sts1.SuspendLayout()
        CType(Me.picLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'sts1
        '
        Me.sts1.BackColor = System.Drawing.SystemColors.Control
        Me.sts1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.sts1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Panel1, Me.Panel2, Me.Panel3, Me.Panel4})
        Me.sts1.Location = New System.Drawing.Point(0, 136)
        Me.sts1.Name = "sts1"
        Me.sts1.Size = New System.Drawing.Size(427, 25)
        Me.sts1.TabIndex = 0
        Me.sts1.Text = "StatusStrip1"
        '
        'Panel1
        '
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(226, 20)
        Me.Panel1.Spring = True
        Me.Panel1.Text = "drarotixExcelMiniGen For CoPrint"
        '
        'Panel2
        '
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(122, 20)
        Me.Panel2.Text = "www.printtool.example"
        '
        'Panel3
        '
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(64, 20)
        Me.Panel3.Text = "apiExcel"
        '
        'Panel4
        '
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(82, 20)
        Me.Panel4.Text = "www.vendor.example"
        '
        'cmdTest
        '
        Me.cmdTest.Location = New System.Drawing.Point(158, 70)
        Me.cmdTest.Name = "cmdTest"
        Me.cmdTest.Size = New System.Drawing.Size(75, 23)
        Me.cmdTest.TabIndex = 1
        Me.cmdTest.Text = "Test"
        Me.cmdTest.UseVisualStyleBackColor = True
        '
        'cd1
        '
        Me.cd1.FileName = "*.*"
        '
        'lblPie
        '
        Me.lblPie.AutoSize = True
        Me.lblPie.Location = New System.Drawing.Point(11, 119)
        Me.lblPie.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblPie.Name = "lblPie"
        Me.lblPie.Size = New System.Drawing.Size(54, 15)
        Me.lblPie.TabIndex = 2
        Me.lblPie.Text = "apiExcel"
        '
        'picLogo
        '
        Me.picLogo.Image = Global.dorsaNex.My.Resources.Resources.sample2
        Me.picLogo.Location = New System.Drawing.Point(14, 12)
        Me.picLogo.Name = "picLogo"
        Me.picLogo.Size = New System.Drawing.Size(219, 26)
        Me.picLogo.TabIndex = 3
        Me.picLogo.TabStop = False
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(427, 161)
        Me.Controls.Add(Me.picLogo)
        Me.Controls.Add(Me.lblPie)
        Me.Controls.Add(Me.cmdTest)
        Me.Controls.Add(Me.sts1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.Text = "drarotix AlmeTo"
        Me.sts1.ResumeLayout(False)
        Me.sts1.PerformLayout()
        CType(Me.picLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents sts1 As System.Windows.Forms.StatusStrip
    Friend WithEvents cmdTest As System.Windows.Forms.Button
    Friend WithEvents cd1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Panel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents Panel2 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents Panel3 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents Panel4 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblPie As System.Windows.Forms.Label
    Friend WithEvents picLogo As System.Windows.Forms.PictureBox
End Class
