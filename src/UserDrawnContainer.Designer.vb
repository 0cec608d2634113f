<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UserDrawnContainer
    Inherits UserDrawnSurface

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

    'InitializeComponent must be called to be able to reinitialize the form
    '   The following method was generated using Visual basic designer
    '   Don't modify it using the code editor
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'UserDrawnContainer
        '
        Me.Name = "UserDrawnContainer"
        Me.ResizeRedraw = True
        Me.Size = New System.Drawing.Size(201, 115)
        Me.ResumeLayout(False)

    End Sub

End Class
