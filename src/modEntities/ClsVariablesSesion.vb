Namespace Global.modEntities
    Public Class ClsVariablesSesion
        Private Shared _Instancia As ClsVariablesSesion

        Public Shared ReadOnly Property Instancia() As ClsVariablesSesion
            Get
                If _Instancia Is Nothing Then
                    _Instancia = New ClsVariablesSesion
                End If
                Return _Instancia
            End Get
        End Property

        ' Before login the session has a user with no name, so an error there is reported too.
        Public Property Usuario As New usuario With {.usuario = ""}

        Public ReadOnly Property FechaHora() As DateTime
            Get
                Return DateTime.Now
            End Get
        End Property
    End Class
End Namespace
