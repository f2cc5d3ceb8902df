Namespace Global.modWebServices.SlackApi
    ''' <summary>
    ''' The program's client of Slack's Web API; address, token and channel come from App.config.
    ''' </summary>
    Public Class Slack
        ''' <summary>
        ''' Posts through chat.postMessage a notice of an error that names the session's user, the
        ''' machine and the time; returns whether Slack answered ok.
        ''' </summary>
        Public Shared Function PostChatPostMessage() As Boolean
            Dim campos As New Specialized.NameValueCollection From {
                {"token", ConfigurationManager.AppSettings("SlackToken")},
                {"channel", ConfigurationManager.AppSettings("SlackCanal")},
                {"text", "Error en QualaVik. Usuario: " & modEntities.ClsVariablesSesion.Instancia.Usuario.usuario &
                    ", equipo: " & Environment.MachineName & ", fecha: " & DateTime.Now.ToString()}}
            Using cliente As New Net.WebClient
                Return RespuestaOk(cliente.UploadValues(ConfigurationManager.AppSettings("SlackUrl") & "chat.postMessage", campos))
            End Using
        End Function

        ''' <summary>
        ''' Uploads the capture saved at ruta through files.upload to the channel.
        ''' </summary>
        Public Shared Function PostFileUpload(carpeta As String, ruta As String, base64 As String, imagen As Image) As Boolean
            Dim direccion = ConfigurationManager.AppSettings("SlackUrl") & "files.upload?token=" & Uri.EscapeDataString(ConfigurationManager.AppSettings("SlackToken")) &
                "&channels=" & Uri.EscapeDataString(ConfigurationManager.AppSettings("SlackCanal"))
            Using cliente As New Net.WebClient
                Return RespuestaOk(cliente.UploadFile(direccion, ruta))
            End Using
        End Function

        Private Shared Function RespuestaOk(respuesta As Byte()) As Boolean
            Return Text.Encoding.UTF8.GetString(respuesta).Contains("""ok"":true")
        End Function
    End Class
End Namespace
