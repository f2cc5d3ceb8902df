Namespace Global.modEntities
    Public Class comunicacion
        Public Property id As Integer
        ''' <summary>
        ''' All the lines of the communication, oldest first.
        ''' </summary>
        Public Property lst_ComunicacionLinea As New List(Of comunicacion_linea)
    End Class

    Public Class comunicacion_linea
        Public Property id As Integer
        Public Property observaciones As String
        Public Property Comunicacion As comunicacion
    End Class
End Namespace
