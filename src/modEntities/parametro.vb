Namespace Global.modEntities
    Public Class parametro
        ''' <summary>
        ''' Returns the value stored under nombre; when none is stored, stores porDefecto with its
        ''' descripcion and returns it.
        ''' </summary>
        Public Shared Function GetValor(nombre As String, porDefecto As String, descripcion As String) As String
            Using cn As New MySqlConnection(ConfigurationManager.ConnectionStrings("QualaVik").ConnectionString)
                cn.Open()
                Dim cmd As New MySqlCommand("SELECT valor FROM parametro WHERE nombre = @nombre", cn)
                cmd.Parameters.AddWithValue("@nombre", nombre)
                ' ExecuteScalar gives Nothing when no row matches; a stored NULL comes back as
                ' DBNull, whose ToString is an empty string.
                Dim valor = cmd.ExecuteScalar()
                If valor IsNot Nothing Then Return valor.ToString()

                ' The command keeps @nombre, so only the new value and description are added.
                ' Example: the first GetValor(n, "7", d) stores and returns "7"; after valor
                ' becomes "9", it returns "9".
                cmd.CommandText = "INSERT INTO parametro (nombre, valor, descripcion) VALUES (@nombre, @valor, @descripcion)"
                cmd.Parameters.AddWithValue("@valor", porDefecto)
                cmd.Parameters.AddWithValue("@descripcion", descripcion)
                cmd.ExecuteNonQuery()
                Return porDefecto
            End Using
        End Function
    End Class
End Namespace
