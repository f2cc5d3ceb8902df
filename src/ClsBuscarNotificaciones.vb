' Keeps a main-menu entry that lists the current user's in-progress tasks, and rebuilds its
' drop-down only when that set of tasks changes. CrearMenuNotificaciones adds the entry, builds
' the items, then starts a timer and a background thread. The timer, the thread and Refrescar all
' go through ThreadTask, which runs CrearItemsNotificaciones on the menu owner's thread. Each
' rebuild reloads tasks into ClsTareas.lst_TareaUsuario and compares them by id with the snapshot
' held in lstTareas. CrearMenuNotificaciones must run first, because every refresh path uses
' tsiNotificaciones.
Imports modComunicacion
Imports modEntities
Imports modPermisos

Public Class ClsBuscarNotificaciones
    ''' <summary>
    ''' Creates one shared instance on the first read; assigning Nothing makes the next read create
    ''' a fresh instance.
    ''' </summary>
    Public Shared Property Instancia() As ClsBuscarNotificaciones
        Get
            If _Instancia Is Nothing Then
                _Instancia = New ClsBuscarNotificaciones
            End If
            Return _Instancia
        End Get
        Set(value As ClsBuscarNotificaciones)
            _Instancia = value
        End Set
    End Property
    Dim ClsTareas As New ClsTarea
    Private Shared _Instancia As ClsBuscarNotificaciones

    Private _session As ClsVariablesSesion
    Private _tope As Integer
    Private _diasNotificaciones As Integer
    ''' <summary>
    ''' Snapshot of the tasks last shown in the menu; HayNotificaciones compares fresh loads against
    ''' it.
    ''' </summary>
    Private _lstTareas As List(Of tarea)
    Friend WithEvents tsiNotificaciones As ToolStripMenuItem
    Friend WithEvents itemTarea As ToolStripMenuItem
    Friend WithEvents verMasItem As ToolStripMenuItem

    Public ReadOnly Property Session() As ClsVariablesSesion
        Get
            If _session Is Nothing Then
                _session = New ClsVariablesSesion
            End If
            Return _session
        End Get
    End Property

    Public Property tope() As Integer
        Get
            ' Zero means the value has not been loaded yet, so the parameter (default "15") is
            ' read on first use, and again whenever the value is set to 0.
            If _tope = 0 Then
                _tope = parametro.GetValor("Cantidad de Notificaciones", "15", "Cantidad de notificaciones que se muestran en el menu ""Notificaciones"".")
            End If
            Return _tope
        End Get
        Set(value As Integer)
            _tope = value
        End Set
    End Property

    Public Property diasNotificaciones() As Integer
        Get
            ' Same zero-means-unloaded rule as tope, with a default of "30".
            If _diasNotificaciones = 0 Then
                _diasNotificaciones = parametro.GetValor("Dias de Notificaciones", "30", "Cantidad de dias a partir de hoy para mostrar notificaciones")
            End If
            Return _diasNotificaciones
        End Get
        Set(value As Integer)
            _diasNotificaciones = value
        End Set
    End Property

#Region "Creacion de TareaNotificaciones"

    Private Function MismasTareas(t1 As tarea, t2 As tarea) As Boolean
        If t1.id = t2.id Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns True when the counts differ or a newly loaded id is missing from the snapshot; for
    ''' example, snapshot {1,2} and new {2,3} have equal counts, but 3 is not found, so the result
    ''' is True. When it returns True, the snapshot is replaced with the new list.
    ''' </summary>
    Public Function HayNotificaciones() As Boolean
        Dim notif As Boolean = False
        CargarNotificaciones()
        If lstTareas.Count <> ClsTareas.lst_TareaUsuario.Count Then
            notif = True
        End If
        If Not notif Then
            For Each itemNuevo In ClsTareas.lst_TareaUsuario
                Dim existeTarea = lstTareas.Find(Function(x) MismasTareas(x, itemNuevo))
                If existeTarea Is Nothing Then
                    notif = True
                    Exit For
                End If
            Next
        End If

        If notif Then
            lstTareas.Clear()
            lstTareas.AddRange(ClsTareas.lst_TareaUsuario)
        End If
        Return notif
    End Function

    ''' <summary>
    ''' The form must already have a MainMenuStrip, since the entry is added to it.
    ''' </summary>
    Public Sub CrearMenuNotificaciones(ByRef frm As Form)
        tsiNotificaciones = New ToolStripMenuItem
        tsiNotificaciones.Name = "tsiNotificaciones"
        frm.MainMenuStrip.Items.Add(tsiNotificaciones)
        tsiNotificaciones.Image = My.Resources.Resources.notificaciones
        CrearItemsNotificaciones()
        IniciarHiloTimer()
    End Sub

    Dim i As Integer
    Dim margen As Integer
    Private Sub CrearItemsNotificaciones()
        ' VB's Or evaluates both sides, so the reload in HayNotificaciones happens on every call.
        ' An empty drop-down forces the first build even when nothing changed.
        If (HayNotificaciones()) Or (tsiNotificaciones.DropDownItems.Count = 0) Then
            tsiNotificaciones.DropDownItems.Clear()
            i = 0
            margen = 0

            ' With any tasks present, one slot of tope is reserved for "Ver más...". With tope 15
            ' and 20 tasks, i stops at 14, so the menu shows 14 tasks plus the link.
            If ClsTareas.lst_TareaUsuario.Count > 0 Then margen += 1

            tsiNotificaciones.Text = ClsTareas.lst_TareaUsuario.Count.ToString().Trim() + " Notificaciones"


            ' The highlight stays until the entry is clicked (see tsiNotificaciones_Click).
            tsiNotificaciones.BackColor = Color.Salmon

            For Each tareaActual In ClsTareas.lst_TareaUsuario
                If i < (tope - margen) Then
                    i += 1
                    itemTarea = New ToolStripMenuItem
                    itemTarea.Name = ("Notif" + i.ToString().Trim())
                    itemTarea.Size = New System.Drawing.Size(152, 22)
                    ' The label prefers the last communication line's observaciones, then the
                    ' task's observaciones, then its descripcion.
                    Dim ultimaEntrada As String = tareaActual.Comunicacion_linea.Comunicacion.lst_ComunicacionLinea.Last().observaciones
                    If ultimaEntrada <> "" Then
                        itemTarea.Text = "Ult. entrada: " + ultimaEntrada

                    Else
                        If tareaActual.observaciones <> "" Then
                            itemTarea.Text = tareaActual.observaciones
                        Else
                            itemTarea.Text = tareaActual.descripcion
                        End If
                    End If
                    ' The task travels in Tag so the click handler can open it.
                    itemTarea.Tag = tareaActual
                    AddHandler itemTarea.Click, AddressOf itemTarea_Click
                    tsiNotificaciones.DropDownItems.Add(itemTarea)
                End If
            Next

            verMasItem = New ToolStripMenuItem
            verMasItem.Name = ("VerMasNotificaciones")
            verMasItem.Size = New System.Drawing.Size(152, 22)
            verMasItem.Text = "Ver más..."
            AddHandler verMasItem.Click, AddressOf verMas_Click
            tsiNotificaciones.DropDownItems.Add(verMasItem)

        End If


        ' Visibility is re-evaluated on every call, even when the items were not rebuilt.
        If ClsTareas.lst_TareaUsuario.Count = 0 Then
            tsiNotificaciones.Visible = False

        Else
            tsiNotificaciones.Visible = True
        End If

    End Sub

    Public Sub tsiNotificaciones_Click(sender As Object, e As EventArgs) Handles tsiNotificaciones.Click
        If (tsiNotificaciones.BackColor <> Form.DefaultBackColor) Then
            tsiNotificaciones.BackColor = Form.DefaultBackColor
        End If
    End Sub
    Private Sub itemTarea_Click(sender As Object, e As EventArgs)
        ' Late-bound read of the task stored in Tag by CrearItemsNotificaciones.
        Dim tareaNotif As tarea = sender.tag
        Dim frm As New FrmAdmTareas(tareaNotif)
        ClsPermisos.loadForm(frm, False).Show()
    End Sub

    Private Sub verMas_Click(sender As Object, e As EventArgs)

        ' Opens the form with the whole loaded list, not only the tasks that fit in the menu.
        If ClsTareas.lst_TareaUsuario.Count > 0 Then margen += 1
        '' si tiene permisos
        ClsPermisos.loadForm(New FrmAdmTareas(ClsTareas.lst_TareaUsuario), False).Show()

    End Sub

    Public Sub CargarTareas()
        ' Replaces the shared list with the session user's in-progress tasks.
        ClsTareas.lst_TareaUsuario = ClsTareas.BuscarTareasEnCurso(ClsVariablesSesion.Instancia.Usuario.id)
    End Sub

    Public Property lstTareas() As List(Of tarea)
        Get
            If _lstTareas Is Nothing Then
                _lstTareas = New List(Of tarea)
            End If
            Return _lstTareas
        End Get
        Set(value As List(Of tarea))
            _lstTareas = value
        End Set
    End Property

#End Region

    Private Sub CargarNotificaciones()
        CargarTareas()

    End Sub

    Friend WithEvents tmrNotificaciones As Timer
    Private separador As ToolStripSeparator
    Dim trd As Threading.Thread

    Private Sub IniciarHiloTimer()
        tmrNotificaciones = New Timer
        ' The interval is in milliseconds: 10,000,000 ms is about 2 hours 46 minutes between
        ' ticks.
        tmrNotificaciones.Interval = 10000000
        My.Application.DoEvents()
        tmrNotificaciones.Start()

        ' Any earlier thread is aborted before a new one is created, so this instance keeps at
        ' most one ThreadTask thread.
        If trd Is Nothing Then
            trd = New Threading.Thread(AddressOf Me.ThreadTask)
        Else
            trd.Abort()
            trd = New Threading.Thread(AddressOf Me.ThreadTask)
        End If

        ' A background thread does not keep the process alive at exit.
        trd.IsBackground = True
        trd.Start()
    End Sub

    Private Sub ThreadTask()
        ' The menu belongs to the UI thread, so the rebuild runs there.
        If tsiNotificaciones.Owner.InvokeRequired Then
            tsiNotificaciones.Owner.Invoke(New MethodInvoker(AddressOf CrearItemsNotificaciones))
        Else
            CrearItemsNotificaciones()
        End If
    End Sub

    Private Sub tmrNotificaciones_Tick(sender As Object, e As EventArgs) Handles tmrNotificaciones.Tick
        ThreadTask()
    End Sub

    ''' <summary>
    ''' On-demand refresh through the same path as a timer tick.
    ''' </summary>
    Public Sub Refrescar()
        tmrNotificaciones_Tick(Nothing, Nothing)
    End Sub

End Class
