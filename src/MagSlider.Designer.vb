Partial Class MagSlider
    Inherits System.Windows.Forms.UserControl

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()

        '
        'MagSlider
        '
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.Name = "MagSlider"
        Me.Size = New System.Drawing.Size(150, 136)

    End Sub

End Class
