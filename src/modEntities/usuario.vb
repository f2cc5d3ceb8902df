Namespace Global.modEntities
    ''' <summary>
    ''' The logged-in user: id and name of a row of table usuario.
    ''' </summary>
    Public Class usuario
        Public Property id As Integer
        Public Property usuario As String
    End Class
End Namespace
