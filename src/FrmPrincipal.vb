''' <summary>
''' Main window of the program: it holds the menu strip that ClsBuscarNotificaciones fills with the
''' notifications menu when the form loads, and closing it ends the whole application, since the
''' login form was only hidden.
''' </summary>
Public Class FrmPrincipal
    Inherits Form

    Friend WithEvents MenuStrip1 As New MenuStrip

    Public Sub New()
        Name = "FrmPrincipal"
        Text = "QualaVik"
        ClientSize = New Size(800, 500)
        Controls.Add(MenuStrip1)
        MainMenuStrip = MenuStrip1
    End Sub

    Private Sub FrmPrincipal_Load(sender As Object, e As EventArgs) Handles Me.Load
        ClsBuscarNotificaciones.Instancia.CrearMenuNotificaciones(Me)
    End Sub

    Private Sub FrmPrincipal_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Application.Exit()
    End Sub
End Class
