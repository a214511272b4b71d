<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RDPConn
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RDPConn))
        Me.AxMsRdpClient6NotSafeForScripting1 = New AxMSTSCLib.AxMsRdpClient6NotSafeForScripting()
        CType(Me.AxMsRdpClient6NotSafeForScripting1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'AxMsRdpClient6NotSafeForScripting1
        '
        Me.AxMsRdpClient6NotSafeForScripting1.Enabled = True
        Me.AxMsRdpClient6NotSafeForScripting1.Location = New System.Drawing.Point(5, 5)
        Me.AxMsRdpClient6NotSafeForScripting1.Name = "AxMsRdpClient6NotSafeForScripting1"
        Me.AxMsRdpClient6NotSafeForScripting1.OcxState = CType(resources.GetObject("AxMsRdpClient6NotSafeForScripting1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.AxMsRdpClient6NotSafeForScripting1.Size = New System.Drawing.Size(640, 480)
        Me.AxMsRdpClient6NotSafeForScripting1.TabIndex = 0
        '
        'RDPConn
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(650, 491)
        Me.Controls.Add(Me.AxMsRdpClient6NotSafeForScripting1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "RDPConn"
        Me.ShowInTaskbar = False
        Me.Text = "RDP Connection"
        CType(Me.AxMsRdpClient6NotSafeForScripting1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents AxMsRdpClient6NotSafeForScripting1 As AxMSTSCLib.AxMsRdpClient6NotSafeForScripting
End Class
