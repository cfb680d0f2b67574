<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctrlZed
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.zedProjErrors = New ZedGraph.ZedGraphControl()
        Me.SuspendLayout()
        '
        'zedProjErrors
        '
        Me.zedProjErrors.Location = New System.Drawing.Point(0, 3)
        Me.zedProjErrors.Name = "zedProjErrors"
        Me.zedProjErrors.ScrollGrace = 0.0R
        Me.zedProjErrors.ScrollMaxX = 0.0R
        Me.zedProjErrors.ScrollMaxY = 0.0R
        Me.zedProjErrors.ScrollMaxY2 = 0.0R
        Me.zedProjErrors.ScrollMinX = 0.0R
        Me.zedProjErrors.ScrollMinY = 0.0R
        Me.zedProjErrors.ScrollMinY2 = 0.0R
        Me.zedProjErrors.Size = New System.Drawing.Size(372, 374)
        Me.zedProjErrors.TabIndex = 0
        '
        'ctrlZed
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.zedProjErrors)
        Me.Name = "ctrlZed"
        Me.Size = New System.Drawing.Size(405, 405)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents zedProjErrors As ZedGraph.ZedGraphControl

End Class
