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

        Public Property Usuario As usuario

        Public ReadOnly Property FechaHora() As DateTime
            Get
                Return DateTime.Now
            End Get
        End Property
    End Class
End Namespace
