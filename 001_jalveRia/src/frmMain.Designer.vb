<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmMain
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
        Me.lblPie = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblPie
        '
        Me.lblPie.AutoSize = True
        Me.lblPie.Location = New System.Drawing.Point(11, 119)
        Me.lblPie.Name = "lblPie"
        Me.lblPie.Size = New System.Drawing.Size(50, 15)
        Me.lblPie.TabIndex = 0
        Me.lblPie.Text = "apiWord"
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(427, 161)
        Me.Controls.Add(Me.lblPie)
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.Text = "drarotix apiWord"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblPie As System.Windows.Forms.Label
End Class
