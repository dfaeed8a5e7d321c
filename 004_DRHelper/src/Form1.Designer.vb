<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
    Friend WithEvents AxCExpressViewerControl1 As AxExpressViewerDll.AxCExpressViewerControl
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.AxCExpressViewerControl1 = New AxExpressViewerDll.AxCExpressViewerControl
        CType(Me.AxCExpressViewerControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'AxCExpressViewerControl1
        '
        Me.AxCExpressViewerControl1.Enabled = True
        Me.AxCExpressViewerControl1.Location = New System.Drawing.Point(3, 3)
        Me.AxCExpressViewerControl1.Name = "AxCExpressViewerControl1"
        Me.AxCExpressViewerControl1.OcxState = CType(resources.GetObject("AxCExpressViewerControl1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.AxCExpressViewerControl1.Size = New System.Drawing.Size(450, 325)
        Me.AxCExpressViewerControl1.TabIndex = 1
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(456, 332)
        Me.Controls.Add(Me.AxCExpressViewerControl1)
        Me.Name = "Form1"
        Me.Text = "Form1"
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        CType(Me.AxCExpressViewerControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
