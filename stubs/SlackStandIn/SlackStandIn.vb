' Stand-in for Slack's Web API, which can't be reached here. It answers chat.postMessage and
' files.upload on a local address as Slack does, refuses a call without token or channel, and keeps
' what it receives in a folder: the messages in mensajes.txt, each uploaded file under its name.
' Run: mono SlackStandIn.exe [prefix, http://127.0.0.1:8099/api/] [folder, slack-recibido]
Public Module SlackStandIn
    Sub Main(args As String())
        Dim prefijo = If(args.Length > 0, args(0), "http://127.0.0.1:8099/api/")
        Dim carpeta = If(args.Length > 1, args(1), "slack-recibido")
        Iniciar(prefijo, carpeta)
        Console.WriteLine("Slack stand-in on " & prefijo & ", keeping what it receives in " & IO.Path.GetFullPath(carpeta))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Function Iniciar(prefijo As String, carpeta As String) As HttpListener
        IO.Directory.CreateDirectory(carpeta)
        Dim listener As New HttpListener
        listener.Prefixes.Add(prefijo)
        listener.Start()
        Dim hilo As New Threading.Thread(
            Sub()
                While listener.IsListening
                    Atender(listener.GetContext(), carpeta)
                End While
            End Sub) With {.IsBackground = True}
        hilo.Start()
        Return listener
    End Function

    ' The fields of a form-urlencoded text. System.Web's parser isn't used: under Mono, loading it
    ' swaps the configuration of the process that hosts the stand-in.
    Private Function LeerCampos(texto As String) As Specialized.NameValueCollection
        Dim campos As New Specialized.NameValueCollection
        For Each par In texto.Split({"&"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim partes = (par & "=").Split("="c)
            campos(Uri.UnescapeDataString(partes(0).Replace("+", " "))) = Uri.UnescapeDataString(partes(1).Replace("+", " "))
        Next
        Return campos
    End Function

    Private Sub Atender(contexto As HttpListenerContext, carpeta As String)
        ' Latin-1 maps every byte to one character, so an uploaded file survives the string handling.
        Dim latin1 = Encoding.GetEncoding(28591)
        Dim cuerpo = New IO.StreamReader(contexto.Request.InputStream, latin1).ReadToEnd()
        Dim campos = LeerCampos(contexto.Request.Url.Query.TrimStart("?"c))
        Dim nombreArchivo As String = Nothing, archivo As String = Nothing
        Dim tipo = If(contexto.Request.ContentType, "")
        If tipo.StartsWith("multipart/form-data") Then
            Dim limite = "--" & tipo.Substring(tipo.IndexOf("boundary=") + 9).Trim(""""c)
            For Each parte In cuerpo.Split({limite}, StringSplitOptions.None)
                Dim finCabecera = parte.IndexOf(vbCrLf & vbCrLf)
                If finCabecera < 0 Then Continue For
                Dim cabecera = parte.Substring(0, finCabecera)
                Dim contenido = parte.Substring(finCabecera + 4, parte.Length - finCabecera - 6)
                Dim nombre = Regex.Match(cabecera, "filename=""([^""]*)""")
                If nombre.Success Then
                    nombreArchivo = IO.Path.GetFileName(nombre.Groups(1).Value.Replace("\", "/"))
                    archivo = contenido
                Else
                    campos(Regex.Match(cabecera, " name=""([^""]*)""").Groups(1).Value) = Encoding.UTF8.GetString(latin1.GetBytes(contenido))
                End If
            Next
        Else
            campos.Add(LeerCampos(Encoding.UTF8.GetString(latin1.GetBytes(cuerpo))))
        End If

        Dim metodo = contexto.Request.Url.Segments.Last()
        Dim canal = If(metodo = "files.upload", campos("channels"), campos("channel"))
        Dim respuesta As String
        If String.IsNullOrEmpty(campos("token")) Then
            respuesta = "{""ok"":false,""error"":""not_authed""}"
        ElseIf String.IsNullOrEmpty(canal) Then
            respuesta = "{""ok"":false,""error"":""channel_not_found""}"
        ElseIf metodo = "chat.postMessage" Then
            IO.File.AppendAllText(IO.Path.Combine(carpeta, "mensajes.txt"), canal & ": " & campos("text") & vbLf)
            respuesta = "{""ok"":true,""channel"":""" & canal & """}"
        ElseIf metodo = "files.upload" AndAlso archivo IsNot Nothing Then
            IO.File.WriteAllBytes(IO.Path.Combine(carpeta, nombreArchivo), latin1.GetBytes(archivo))
            respuesta = "{""ok"":true,""file"":{""name"":""" & nombreArchivo & """}}"
        Else
            respuesta = "{""ok"":false,""error"":""unknown_method""}"
        End If
        Dim datos = Encoding.UTF8.GetBytes(respuesta)
        contexto.Response.ContentType = "application/json; charset=utf-8"
        contexto.Response.OutputStream.Write(datos, 0, datos.Length)
        contexto.Response.Close()
    End Sub
End Module
