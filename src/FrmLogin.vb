Imports modEntities

Public Class FrmLogin
    Inherits Form

    Friend WithEvents txtUsuario As New TextBox With {.Location = New Point(100, 20), .Width = 160}
    Friend WithEvents txtClave As New TextBox With {.Location = New Point(100, 50), .Width = 160, .UseSystemPasswordChar = True}
    Friend WithEvents btnIngresar As New Button With {.Location = New Point(185, 85), .Text = "Ingresar"}

    Public Sub New()
        Name = "FrmLogin"
        Text = "QualaVik - Ingreso"
        ClientSize = New Size(285, 125)
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        AcceptButton = btnIngresar
        Controls.AddRange({New Label With {.Text = "Usuario", .Location = New Point(20, 23), .AutoSize = True}, txtUsuario,
                           New Label With {.Text = "Contraseña", .Location = New Point(20, 53), .AutoSize = True}, txtClave, btnIngresar})
    End Sub

    ''' <summary>
    ''' Sets the session's user when table usuario holds the pair; otherwise returns why not.
    ''' </summary>
    Public Function Ingresar(nombre As String, clave As String) As String
        ' Blank input returns before any database call and leaves the session's user as it was;
        ' only the name is trimmed, so a password of spaces still reaches the query.
        If nombre.Trim() = "" Or clave = "" Then Return "Ingrese el usuario y la contraseña."
        Using cn As New MySqlConnection(ConfigurationManager.ConnectionStrings("QualaVik").ConnectionString)
            cn.Open()
            ' The database hashes the typed password with SHA-256 and compares it to the stored
            ' hash, and both values travel as parameters, not in the SQL text.
            Dim cmd As New MySqlCommand("SELECT id, usuario FROM usuario WHERE usuario = @usuario AND clave = SHA2(@clave, 256)", cn)
            cmd.Parameters.AddWithValue("@usuario", nombre.Trim())
            cmd.Parameters.AddWithValue("@clave", clave)
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then Return "Usuario o contraseña incorrectos."
                ' Only this path changes the session's user; a failed attempt keeps the previous
                ' one.
                ClsVariablesSesion.Instancia.Usuario = New usuario With {.id = dr.GetInt32(0), .usuario = dr.GetString(1)}
            End Using
        End Using
        ' An empty string means success; the caller treats any other text as the message to show.
        Return ""
    End Function

    Private Sub btnIngresar_Click(sender As Object, e As EventArgs) Handles btnIngresar.Click
        Dim mensaje = Ingresar(txtUsuario.Text, txtClave.Text)
        If mensaje <> "" Then
            MessageBox.Show(mensaje, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Else
            ' The login form is hidden, not closed, and FrmPrincipal's default instance is shown;
            ' closing that window ends the application.
            Hide()
            FrmPrincipal.Show()
        End If
    End Sub
End Class
