' Ventana que se muestra mientras carga frmPrincipal
Public Class splashScreen
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Borderless, centered, 320x120 window whose single control is a label that fills it with
    ''' centered loading text.
    ''' </summary>
    Public Sub New()
        Me.FormBorderStyle = FormBorderStyle.None
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Size = New Size(320, 120)
        Me.Controls.Add(New Label With {.Text = "TachoDirect" & vbCrLf & "Cargando...", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter})
    End Sub

End Class
