Imports modEntities

Public Class FrmAdmTareas
    Inherits Form

    Friend WithEvents lvTareas As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True}

    Public Sub New(tareaNotif As tarea)
        Me.New(New List(Of tarea) From {tareaNotif})
    End Sub

    ''' <summary>
    ''' Lists the tasks given: description, observations, and the last line of the task's
    ''' communication.
    ''' </summary>
    Public Sub New(tareas As List(Of tarea))
        ' Name is the key that ClsPermisos.loadForm looks up in table permiso, so changing it
        ' changes which permission rows apply to this form.
        Name = "FrmAdmTareas"
        Text = "Administración de tareas"
        ClientSize = New Size(700, 300)
        lvTareas.Columns.Add("Descripción", 200)
        lvTareas.Columns.Add("Observaciones", 200)
        lvTareas.Columns.Add("Ult. entrada", 280)
        For Each tareaActual In tareas
            ' Last() gives the newest entry only when the lines are in id order, as
            ' BuscarTareasEnCurso loads them; a communication with no lines makes Last() throw.
            ' Tag keeps the task itself on its row.
            lvTareas.Items.Add(New ListViewItem({tareaActual.descripcion, tareaActual.observaciones,
                tareaActual.Comunicacion_linea.Comunicacion.lst_ComunicacionLinea.Last().observaciones}) With {.Tag = tareaActual})
        Next
        Controls.Add(lvTareas)
    End Sub
End Class
