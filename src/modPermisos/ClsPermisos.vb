Imports modEntities

Namespace Global.modPermisos
    Public Class ClsPermisos
        ''' <summary>
        ''' Returns frm for the caller to show; read-only (its controls disabled) when soloLectura is
        ''' True or the session's user has no permission on the form, looked up by its Name.
        ''' </summary>
        Public Shared Function loadForm(frm As Form, soloLectura As Boolean) As Form
            Dim permitido As Boolean
            Using cn As New MySqlConnection(ConfigurationManager.ConnectionStrings("QualaVik").ConnectionString)
                cn.Open()
                Dim cmd As New MySqlCommand("SELECT COUNT(*) FROM permiso WHERE id_usuario = @idUsuario AND formulario = @formulario", cn)
                cmd.Parameters.AddWithValue("@idUsuario", ClsVariablesSesion.Instancia.Usuario.id)
                cmd.Parameters.AddWithValue("@formulario", frm.Name)
                permitido = CInt(cmd.ExecuteScalar()) > 0
            End Using
            For Each control As Control In frm.Controls
                control.Enabled = permitido And Not soloLectura
            Next
            Return frm
        End Function
    End Class
End Namespace
