<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TorraNor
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TorraNor))
        Me.Avsluta = New System.Windows.Forms.Button()
        Me.labelClosing = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'Avsluta
        '
        Me.Avsluta.Location = New System.Drawing.Point(27, 29)
        Me.Avsluta.Name = "Avsluta"
        Me.Avsluta.Size = New System.Drawing.Size(192, 29)
        Me.Avsluta.TabIndex = 0
        Me.Avsluta.Text = "&Avsluta"
        Me.Avsluta.UseVisualStyleBackColor = True
        '
        'labelClosing
        '
        Me.labelClosing.AutoSize = True
        Me.labelClosing.Location = New System.Drawing.Point(12, 37)
        Me.labelClosing.Name = "labelClosing"
        Me.labelClosing.Size = New System.Drawing.Size(236, 13)
        Me.labelClosing.TabIndex = 1
        Me.labelClosing.Text = "Anslutningar stängs, programmet avslutas strax..."
        Me.labelClosing.Visible = False
        '
        'TorraNor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(259, 86)
        Me.Controls.Add(Me.labelClosing)
        Me.Controls.Add(Me.Avsluta)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "TorraNor"
        Me.Text = "TorraNor 1.72"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Avsluta As System.Windows.Forms.Button
    Public WithEvents labelClosing As System.Windows.Forms.Label

End Class
