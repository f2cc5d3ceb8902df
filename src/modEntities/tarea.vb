Namespace Global.modEntities
    Public Class tarea
        Public Property id As Integer
        Public Property descripcion As String
        Public Property observaciones As String
        ''' <summary>
        ''' The line of the communication that the task came from.
        ''' </summary>
        Public Property Comunicacion_linea As comunicacion_linea
    End Class
End Namespace
