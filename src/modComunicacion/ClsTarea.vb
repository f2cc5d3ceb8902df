Imports modEntities

Namespace Global.modComunicacion
    Public Class ClsTarea
        Public Property lst_TareaUsuario As New List(Of tarea)

        ''' <summary>
        ''' The user's tasks in progress, each with the line of the communication it came from and
        ''' that communication's lines in order.
        ''' </summary>
        Public Function BuscarTareasEnCurso(idUsuario As Integer) As List(Of tarea)
            Dim tareas As New List(Of tarea)
            ' Keyed by id, so every line of a communication points to the same comunicacion
            ' object, and each task can find its line by id.
            Dim comunicaciones As New Dictionary(Of Integer, comunicacion)
            Dim lineas As New Dictionary(Of Integer, comunicacion_linea)
            Using cn As New MySqlConnection(ConfigurationManager.ConnectionStrings("QualaVik").ConnectionString)
                cn.Open()
                ' Fetches every line of each communication that holds a task in progress for the
                ' user, not only the tasks' own lines, in id order.
                Dim cmd As New MySqlCommand("SELECT l.id, l.id_comunicacion, l.observaciones FROM comunicacion_linea l " &
                    "WHERE l.id_comunicacion IN (SELECT lt.id_comunicacion FROM tarea t JOIN comunicacion_linea lt ON lt.id = t.id_comunicacion_linea " &
                    "WHERE t.id_usuario = @idUsuario AND t.en_curso) ORDER BY l.id", cn)
                cmd.Parameters.AddWithValue("@idUsuario", idUsuario)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        If Not comunicaciones.ContainsKey(dr.GetInt32(1)) Then
                            comunicaciones.Add(dr.GetInt32(1), New comunicacion With {.id = dr.GetInt32(1)})
                        End If
                        Dim linea As New comunicacion_linea With {.id = dr.GetInt32(0), .observaciones = dr.GetString(2), .Comunicacion = comunicaciones(dr.GetInt32(1))}
                        linea.Comunicacion.lst_ComunicacionLinea.Add(linea)
                        lineas.Add(linea.id, linea)
                    End While
                End Using

                ' Reuses the command and its @idUsuario parameter; the first reader is already
                ' closed, since the connection can't open a second reader while one is open.
                cmd.CommandText = "SELECT id, descripcion, observaciones, id_comunicacion_linea FROM tarea WHERE id_usuario = @idUsuario AND en_curso ORDER BY id"
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        ' Each task's line was returned by the first query, because its
                        ' communication was selected under the same user and en_curso conditions.
                        tareas.Add(New tarea With {.id = dr.GetInt32(0), .descripcion = dr.GetString(1), .observaciones = dr.GetString(2), .Comunicacion_linea = lineas(dr.GetInt32(3))})
                    End While
                End Using
            End Using
            Return tareas
        End Function
    End Class
End Namespace
