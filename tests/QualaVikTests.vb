' Runs against the MariaDB database of db/qualavik.sql and, for forms, an X display. Each test
' makes its own user, so the tests don't depend on what the database holds.
Public Class QualaVikTests
    Private Shared Function Ejecutar(sql As String, ParamArray valores() As Object) As Integer
        Using cn As New MySqlConnection(ConfigurationManager.ConnectionStrings("QualaVik").ConnectionString)
            cn.Open()
            Dim cmd As New MySqlCommand(sql, cn)
            For i = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, valores(i))
            Next
            cmd.ExecuteNonQuery()
            Return CInt(cmd.LastInsertedId)
        End Using
    End Function

    ' A new user, with the password "secreta", set as the session's user.
    Private Shared Function NuevoUsuario() As usuario
        ' Twelve random hex digits keep each test's user apart from those of earlier runs.
        Dim nombre = "prueba" & Guid.NewGuid().ToString("N").Substring(0, 12)
        ' Stored hashed the same way FrmLogin.Ingresar compares it.
        Dim id = Ejecutar("INSERT INTO usuario (usuario, clave) VALUES (@p0, SHA2('secreta', 256))", nombre)
        ' Setting the session's user stands in for a login; ClsPermisos.loadForm reads this id.
        ClsVariablesSesion.Instancia.Usuario = New usuario With {.id = id, .usuario = nombre}
        Return ClsVariablesSesion.Instancia.Usuario
    End Function

    ' A task in progress that comes from the last of the lines given, in a new communication.
    Private Shared Function NuevaTarea(idUsuario As Integer, descripcion As String, observaciones As String, ParamArray lineas() As String) As Integer
        ' A new communication per task, so no two tasks share lines.
        Dim idComunicacion = Ejecutar("INSERT INTO comunicacion (asunto) VALUES ('prueba')")
        Dim idLinea As Integer
        ' Lines are inserted in order, so the task's line is its communication's last; every
        ' caller passes at least one line, as idLinea would otherwise stay 0.
        For Each linea In lineas
            idLinea = Ejecutar("INSERT INTO comunicacion_linea (id_comunicacion, observaciones) VALUES (@p0, @p1)", idComunicacion, linea)
        Next
        ' en_curso is left to the table's default; the tests count these tasks as in progress.
        Return Ejecutar("INSERT INTO tarea (id_usuario, id_comunicacion_linea, descripcion, observaciones) VALUES (@p0, @p1, @p2, @p3)",
                        idUsuario, idLinea, descripcion, observaciones)
    End Function

    ' The main window as the login opens it, with a new ClsBuscarNotificaciones, once the thread
    ' that the menu starts has run.
    Private Shared Function AbrirPrincipal() As ToolStripMenuItem
        ClsBuscarNotificaciones.Instancia = New ClsBuscarNotificaciones
        Dim frm As New FrmPrincipal
        frm.Show()
        ' The thread hands its rebuild to this thread, so messages are pumped until it ends.
        Dim trd = CType(GetType(ClsBuscarNotificaciones).GetField("trd", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(ClsBuscarNotificaciones.Instancia), Threading.Thread)
        ' DoEvents runs the rebuild handed over from the thread; without this loop the menu could
        ' be read before it is built.
        Do While trd.IsAlive
            Application.DoEvents()
        Loop
        Return CType(frm.MainMenuStrip.Items("tsiNotificaciones"), ToolStripMenuItem)
    End Function

    Private Shared Function Textos(menu As ToolStripMenuItem) As String()
        Return menu.DropDownItems.Cast(Of ToolStripItem).Select(Function(item) item.Text).ToArray()
    End Function

    <Fact>
    Public Sub Ingresar_SoloConElParDeLaTablaUsuario()
        Dim nombre = NuevoUsuario().usuario
        ' Cleared so that the check below shows the failed attempts set no user.
        ClsVariablesSesion.Instancia.Usuario = Nothing
        Dim frm As New FrmLogin
        Assert.NotEqual("", frm.Ingresar("", "secreta"))
        Assert.NotEqual("", frm.Ingresar(nombre, ""))
        Assert.NotEqual("", frm.Ingresar(nombre, "otra"))
        Assert.Null(ClsVariablesSesion.Instancia.Usuario)
        Assert.Equal("", frm.Ingresar(nombre, "secreta"))
        Assert.Equal(nombre, ClsVariablesSesion.Instancia.Usuario.usuario)
    End Sub

    <Fact>
    Public Sub MenuNotificaciones_MuestraLasTareasEnCursoHastaElTope()
        Dim id = NuevoUsuario().id
        Dim menu = AbrirPrincipal()
        ' No tasks yet, so the menu stays hidden.
        Assert.False(menu.Visible)

        NuevaTarea(id, "Primera", "", "Inicio", "Ultima linea")
        ' The expected texts show the choice per task: the last line's text when it has one, else
        ' the observations, else the description.
        NuevaTarea(id, "Segunda", "Obs segunda", "")
        Dim terminada = NuevaTarea(id, "Tercera", "", "")
        NuevaTarea(id, "Cerrada", "", "")
        ' The closed task is left out, so three of the four count.
        Ejecutar("UPDATE tarea SET en_curso = FALSE WHERE descripcion = 'Cerrada' AND id_usuario = @p0", id)
        ClsBuscarNotificaciones.Instancia.Refrescar()
        Assert.True(menu.Visible)
        Assert.Equal("3 Notificaciones", menu.Text)
        Assert.Equal({"Ult. entrada: Ultima linea", "Obs segunda", "Tercera", "Ver más..."}, Textos(menu))
        ' New notifications colour the menu; clicking it restores the default colour.
        Assert.Equal(Color.Salmon, menu.BackColor)
        menu.PerformClick()
        Assert.Equal(Form.DefaultBackColor, menu.BackColor)

        ' With tope 3 the drop-down holds three items, two tasks and Ver más..., while the title
        ' still counts all four tasks.
        ClsBuscarNotificaciones.Instancia.tope = 3
        NuevaTarea(id, "Cuarta", "", "")
        ClsBuscarNotificaciones.Instancia.Refrescar()
        Assert.Equal("4 Notificaciones", menu.Text)
        Assert.Equal({"Ult. entrada: Ultima linea", "Obs segunda", "Ver más..."}, Textos(menu))

        Ejecutar("UPDATE tarea SET en_curso = FALSE WHERE id_usuario = @p0", id)
        ClsBuscarNotificaciones.Instancia.Refrescar()
        Assert.False(menu.Visible)
    End Sub

    <Fact>
    Public Sub HayNotificaciones_SoloCuandoCambianLasTareas()
        Dim id = NuevoUsuario().id
        Dim primera = NuevaTarea(id, "Primera", "", "")
        ' A separate instance that has seen nothing yet: the first call reports the task, the
        ' second finds nothing new.
        Dim notif As New ClsBuscarNotificaciones
        Assert.True(notif.HayNotificaciones())
        Assert.False(notif.HayNotificaciones())
        ' Same count, another task.
        Ejecutar("UPDATE tarea SET en_curso = FALSE WHERE id = @p0", primera)
        NuevaTarea(id, "Segunda", "", "")
        Assert.True(notif.HayNotificaciones())
        Assert.False(notif.HayNotificaciones())
    End Sub

    <Fact>
    Public Sub GetValor_GuardaElValorPorDefectoYLuegoLeeElGuardado()
        ' A unique name, so the first call finds no row and stores the default.
        Dim nombre = "Parametro de prueba " & Guid.NewGuid().ToString("N")
        Assert.Equal("7", parametro.GetValor(nombre, "7", "Para la prueba"))
        Ejecutar("UPDATE parametro SET valor = '9' WHERE nombre = @p0", nombre)
        Assert.Equal("9", parametro.GetValor(nombre, "7", "Para la prueba"))
    End Sub

    Private Shared Function TareasAbiertas() As String()
        ' The form opened last; each row's Text is its first column, the description.
        Dim frm = Application.OpenForms.OfType(Of FrmAdmTareas)().Last()
        Return frm.Controls.OfType(Of ListView)().Single().Items.Cast(Of ListViewItem).Select(Function(item) item.Text).ToArray()
    End Function

    <Fact>
    Public Sub ClickEnNotificacion_AbreLaTareaYVerMasTodas()
        Dim id = NuevoUsuario().id
        ' Permission on FrmAdmTareas for this user, matched against the form's Name.
        Ejecutar("INSERT INTO permiso (id_usuario, formulario) VALUES (@p0, 'FrmAdmTareas')", id)
        NuevaTarea(id, "Primera", "", "")
        NuevaTarea(id, "Segunda", "", "")
        Dim menu = AbrirPrincipal()
        ' The second item is Segunda's notification, which opens a form holding that task alone.
        menu.DropDownItems(1).PerformClick()
        Assert.Equal({"Segunda"}, TareasAbiertas())
        menu.DropDownItems("VerMasNotificaciones").PerformClick()
        Assert.Equal({"Primera", "Segunda"}, TareasAbiertas())
    End Sub

    <Fact>
    Public Sub LoadForm_SoloLecturaSinPermiso()
        Dim id = NuevoUsuario().id
        Dim ninguna As New List(Of tarea)
        ' Controls(0) is lvTareas, the form's only control: disabled without a permission row,
        ' enabled with one, and disabled again when soloLectura is True.
        Assert.False(modPermisos.ClsPermisos.loadForm(New FrmAdmTareas(ninguna), False).Controls(0).Enabled)
        Ejecutar("INSERT INTO permiso (id_usuario, formulario) VALUES (@p0, 'FrmAdmTareas')", id)
        Assert.True(modPermisos.ClsPermisos.loadForm(New FrmAdmTareas(ninguna), False).Controls(0).Enabled)
        Assert.False(modPermisos.ClsPermisos.loadForm(New FrmAdmTareas(ninguna), True).Controls(0).Enabled)
    End Sub

    <Fact>
    Public Sub ErrorNoManejado_PublicaEnSlackConCapturaYLaBorra()
        Dim recibido = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        SlackStandIn.Iniciar(ConfigurationManager.AppSettings("SlackUrl"), recibido)
        Dim tipo = GetType(FrmLogin).Assembly.GetType("QualaVik.My.MyApplication")
        ' ShowDebugOutput is a private instance method of the application class, reached by
        ' reflection.
        Dim app = Activator.CreateInstance(tipo)
        Dim showDebugOutput = tipo.GetMethod("ShowDebugOutput", BindingFlags.NonPublic Or BindingFlags.Instance)
        ' Before login, in a new session.
        GetType(ClsVariablesSesion).GetField("_Instancia", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
        ' The fresh session's user has an empty name, so the message reads "Usuario: ,".
        showDebugOutput.Invoke(app, {New Exception("antes del ingreso")})
        Assert.Contains("Usuario: ,", IO.File.ReadAllText(IO.Path.Combine(recibido, "mensajes.txt")))

        Dim nombre = NuevoUsuario().usuario
        showDebugOutput.Invoke(app, {New Exception("prueba")})
        Assert.Contains("Usuario: " & nombre, IO.File.ReadAllText(IO.Path.Combine(recibido, "mensajes.txt")))
        ' The upload is one .jpg whose name starts with the user's name and whose size matches the
        ' primary screen.
        Using captura As New Bitmap(IO.Directory.GetFiles(recibido, nombre & "*.jpg").Single())
            Assert.Equal(Screen.PrimaryScreen.Bounds.Size, captura.Size)
        End Using
        Dim carpetaCapturas = New Devices.ServerComputer().FileSystem.SpecialDirectories.CurrentUserApplicationData
        ' No file naming the user remains beside the application data folder, so the capture saved
        ' for the upload is deleted afterwards.
        Assert.Empty(IO.Directory.GetFiles(IO.Path.GetDirectoryName(carpetaCapturas), "*" & nombre & "*"))
    End Sub

    <Fact>
    Public Sub BitmapToBase64String_DaLaImagenEnElFormato()
        Dim imagen As New Bitmap(3, 2)
        ' One red pixel in a 3 by 2 image; PNG is lossless, so the pixel must come back exactly
        ' after the round trip through base64.
        imagen.SetPixel(1, 1, Color.Red)
        Dim base64 = modFunciones.FuncUtiles.BitmapToBase64String(imagen, Imaging.ImageFormat.Png)
        Using leida As New Bitmap(New IO.MemoryStream(Convert.FromBase64String(base64)))
            Assert.Equal(imagen.Size, leida.Size)
            Assert.Equal(Color.Red.ToArgb(), leida.GetPixel(1, 1).ToArgb())
        End Using
    End Sub
End Class
