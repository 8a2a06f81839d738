Namespace UserControls
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class DiagramViewer
    Inherits ScrollObservingUserControl

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso Not (components Is Nothing) Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        ' 
        ' DiagramViewer
        ' 
        Me.Name = "DiagramViewer"
        Me.Size = New System.Drawing.Size(464, 392)
        Me.BackColor = System.Drawing.SystemColors.Control
    End Sub
End Class
End Namespace
