' Builds one window in code that turns its fields into robocopy arguments, runs robocopy.exe and
' net.exe as child processes, and shows their output, exit code and summary. Runs from the
' buttons, the job queue and the scheduler all go through EjecutarRobocopyAsync, which takes
' settings from the controls when no job is passed and from a ColaTrabajoItem otherwise. Profiles
' are JSON files in a folder beside the executable, which the scheduler reloads into a job for
' each run. Scheduled tasks persist to their own JSON file, checked by a 30-second timer.
' InicializarUI must create the controls before InicializarValores and PrepararGrids wire and bind
' them.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Runtime.Serialization.Json

Public Class Form1

    ''' <summary>
    ''' Robocopy process of the run in progress or of the last run. EjecutarRobocopyAsync disposes
    ''' the old object and creates a new one for each run, and reads ExitCode from it after exit.
    ''' btnCancelar_Click kills it while it has not exited.
    ''' </summary>
    Private roboProcess As Process = Nothing
    ''' <summary>
    ''' Lets one robocopy run go at a time. A run from the screen, the queue or the scheduler that
    ''' starts while another is running waits for it, so roboProcess, cancelRequested and the log
    ''' always belong to the run in progress.
    ''' </summary>
    Private ejecucionRobocopy As New Threading.SemaphoreSlim(1, 1)
    ''' <summary>
    ''' Set by Cancel, and cleared at the start of each run and of each queue run.
    ''' EjecutarRobocopyAsync reads it after the process ends to record the run as cancelled. The
    ''' queue loop reads it before each job so it can stop early.
    ''' </summary>
    Private cancelRequested As Boolean = False
    ''' <summary>
    ''' True while btnEjecutarCola_Click is looping over the queue. A second click on Run queue then
    ''' returns at once instead of starting a parallel loop over the same jobs. The loop's Finally
    ''' clears it.
    ''' </summary>
    Private colaEnProceso As Boolean = False
    ''' <summary>
    ''' True while a timer tick is still awaiting scheduled copies. Ticks keep arriving every 30
    ''' seconds during a long copy. This flag makes those ticks return at once, so a due task is not
    ''' started a second time by an overlapping tick.
    ''' </summary>
    Private programadorEnEjecucion As Boolean = False

    Private txtOrigen As TextBox
    Private txtDestino As TextBox
    Private txtFiltro As TextBox
    Private txtRutaLog As TextBox
    Private txtLog As RichTextBox
    Private txtComando As TextBox
    Private txtNombrePerfil As TextBox
    Private txtExcluirArchivos As TextBox
    Private txtExcluirCarpetas As TextBox
    Private txtUNCUsuario As TextBox
    Private txtUNCPassword As TextBox
    ''' <summary>
    ''' Index in tareasProgramadas of the task loaded by a double click, or -1 when no edit is open.
    ''' Save changes writes the editor back to this position. Deleting a task shifts the index so it
    ''' keeps pointing at the same task.
    ''' </summary>
    Private indiceTareaEditando As Integer = -1
    Private btnGuardarCambiosTarea As Button
    Private btnCancelarEdicionTarea As Button


    Private btnOrigen As Button
    Private btnDestino As Button
    Private btnSimular As Button
    Private btnCopiar As Button
    Private btnCancelar As Button
    Private btnLimpiarLog As Button
    Private btnGuardarComando As Button
    Private btnExportarBat As Button
    Private btnProbarRutas As Button
    Private btnGuardarPerfil As Button
    Private btnCargarPerfil As Button
    Private btnEliminarPerfil As Button
    Private btnAñadirCola As Button
    Private btnEjecutarCola As Button
    Private btnQuitarCola As Button
    Private btnLimpiarCola As Button
    Private btnConectarUNC As Button
    Private btnDesconectarUNC As Button
    Private btnToggleLog As Button

    Private chkSubdirectorios As CheckBox
    Private chkIncluyeVacios As CheckBox
    Private chkModoEspejo As CheckBox
    Private chkReiniciable As CheckBox
    Private chkBackupMode As CheckBox
    Private chkFFT As CheckBox
    Private chkXO As CheckBox
    Private chkXN As CheckBox
    Private chkXC As CheckBox
    Private chkXX As CheckBox
    Private chkNP As CheckBox
    Private chkTEE As CheckBox
    Private chkLog As CheckBox
    Private chkMultiHilo As CheckBox
    Private chkCopiarSeguridad As CheckBox
    Private chkFijarFechas As CheckBox
    Private chkSinProgreso As CheckBox
    Private chkUsarCredencialesUNC As CheckBox

    Private nudReintentos As NumericUpDown
    Private nudEspera As NumericUpDown
    Private nudHilos As NumericUpDown

    Private lblEstado As Label
    Private lblExitCode As Label
    Private lblResumen As Label
    Private lblTitulo As Label

    Private progressBar As ProgressBar
    Private cmbPerfiles As ComboBox

    Private dgvHistorial As DataGridView
    Private dgvCola As DataGridView
    Private dgvProgramador As DataGridView

    Private cmbPerfilProgramacion As ComboBox
    Private cmbTipoProgramacion As ComboBox
    Private cmbDiaSemana As ComboBox
    Private dtpProgramacion As DateTimePicker
    Private nudIntervaloProgramacion As NumericUpDown
    Private txtNombreTarea As TextBox
    Private chkTareaActiva As CheckBox
    Private btnAñadirTarea As Button
    Private btnEliminarTarea As Button
    Private btnEjecutarTarea As Button
    Private btnActivarDesactivarTarea As Button
    Private ttAyuda As ToolTip
    Private splitPrincipal As SplitContainer
    Private splitCentral As SplitContainer
    Private splitInferiorDerecha As SplitContainer

    ''' <summary>
    ''' True while the action panel is shrunk to give the log more room. AlternarLog flips it, and
    ''' AjustarSplitCentral reads it on every resize to choose its target distance.
    ''' </summary>
    Private logMaximizado As Boolean = False
    ''' <summary>
    ''' A Windows Forms timer, so Tick runs on the UI thread and the handler can touch controls and
    ''' the bound task list without marshalling.
    ''' </summary>
    Private programadorTimer As Timer
    ''' <summary>
    ''' Splitter distance saved when the log is maximized. AlternarLog restores it when the log is
    ''' restored, raising it to at least 85.
    ''' </summary>
    Private splitCentralDistanciaAnterior As Integer = 90
    Private splitInferiorDerechaDistanciaUsuario As Integer = -1

    ''' <summary>
    ''' Folder under Application.StartupPath that holds one JSON file per profile. The file name
    ''' without its extension is the profile name listed in both profile combos and stored in each
    ''' scheduled task.
    ''' </summary>
    Private Const PERFIL_FOLDER As String = "PerfilesRobocopy"
    ''' <summary>
    ''' JSON file beside the executable that holds the whole list of scheduled tasks.
    ''' GuardarProgramador rewrites it in full after each change.
    ''' </summary>
    Private Const PROGRAMADOR_FILE As String = "programador.json"

    ''' <summary>
    ''' Data source of the history grid. AñadirHistorial inserts at index 0, so the newest run is
    ''' always the top row.
    ''' </summary>
    Private historial As New BindingList(Of HistorialItem)()
    ''' <summary>
    ''' Data source of the queue grid. Each item carries every setting of one run, so a job keeps
    ''' the values it had when it was added even if the screen changes later.
    ''' </summary>
    Private colaTrabajos As New BindingList(Of ColaTrabajoItem)()
    ''' <summary>
    ''' CargarProgramador replaces this with a new list and then rebinds the scheduler grid. Code
    ''' that keeps a reference to the old list would no longer see the grid's rows.
    ''' </summary>
    Private tareasProgramadas As New BindingList(Of TareaProgramada)()

    Private Sub FormEN_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = ":: Syvania RoboCopy Manager ULTRA v1.0 :: "
        Me.WindowState = FormWindowState.Maximized
        ' InicializarUI must come first because it creates every control field that the following
        ' calls fill, wire and bind. CargarListaPerfiles also creates the profile folder on first
        ' start through GetPerfilFolder.
        InicializarUI()
        InicializarValores()
        CargarListaPerfiles()
        PrepararGrids()
        CargarProgramador()
        ActualizarPerfilesProgramador()
    End Sub

    Private Sub FormEN_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Splitter distances are set here rather than in Load, because each Ajustar routine exits
        ' while its container has no handle or no size yet.
        AjustarSplitPrincipal()
        AjustarSplitCentral()
        AjustarSplitInferiorDerecha()
    End Sub

    Private Sub FormEN_Resize(sender As Object, e As EventArgs) Handles Me.Resize

        ' A minimized window reports a tiny client area, so adjusting then would squeeze the
        ' splitters. BeginInvoke also needs the window handle, hence the handle check.
        If Me.WindowState = FormWindowState.Minimized Then Exit Sub
        If Not Me.IsHandleCreated Then Exit Sub
        If Not Me.Visible Then Exit Sub

        If splitCentral IsNot Nothing Then
            ' BeginInvoke queues each adjustment until the current resize and layout pass has
            ' finished. The split containers then already report their new sizes when the
            ' distances are computed.
            BeginInvoke(CType(Sub() AjustarSplitCentral(), MethodInvoker))
        End If

        If splitInferiorDerecha IsNot Nothing Then
            BeginInvoke(CType(Sub() AjustarSplitInferiorDerecha(), MethodInvoker))
        End If

        If splitPrincipal IsNot Nothing Then
            BeginInvoke(CType(Sub() AjustarSplitPrincipal(), MethodInvoker))
        End If

    End Sub


    Private Sub InicializarUI()
        Me.BackColor = Color.FromArgb(245, 247, 250)
        Me.Font = New Font("Segoe UI", 9)

        Dim root As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 4,
            .BackColor = Me.BackColor
        }

        ' Fixed heights for the header (58), the settings zone (330) and the actions and log area
        ' (340). The queue, history and scheduler row takes whatever height remains.
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 58))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 330))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 340))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        root.Controls.Add(CrearCabecera(), 0, 0)
        root.Controls.Add(CrearZonaSuperior(), 0, 1)
        root.Controls.Add(CrearZonaCentral(), 0, 2)
        root.Controls.Add(CrearZonaInferior(), 0, 3)

        Me.Controls.Add(root)
    End Sub

    Private Function CrearCabecera() As Control
        ' Fixed header strip: the title and subtitle sit at absolute positions inside a padded
        ' panel that fills the 58-pixel first row.
        Dim pnl As New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.FromArgb(111, 66, 193),
            .Padding = New Padding(16, 10, 16, 10)
        }

        lblTitulo = New Label() With {
            .Text = ":: Syvania RoboCopy Manager ULTRA v1.0 by syvania.example :: @nordarex",
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI Semibold", 15, FontStyle.Bold),
            .AutoSize = True,
            .Location = New Point(12, 5)
        }

        Dim lblSub As New Label() With {
            .Text = "Copies, simulations, queue, profiles, UNC and scheduler in one graphical console with built-in help.",
            .ForeColor = Color.FromArgb(235, 228, 255),
            .Font = New Font("Segoe UI", 8.75),
            .AutoSize = True,
            .Location = New Point(14, 37)
        }

        pnl.Controls.Add(lblTitulo)
        pnl.Controls.Add(lblSub)
        Return pnl
    End Function

    Private Function CrearZonaSuperior() As Control
        Dim root As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .Padding = New Padding(12),
            .BackColor = Me.BackColor
        }

        ' Source and destination get 40 percent of the width, the options 35, and profiles with
        ' UNC 25.
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 40))
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 35))
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25))

        root.Controls.Add(CrearGrupoOrigenDestino(), 0, 0)
        root.Controls.Add(CrearGrupoOpciones(), 1, 0)
        root.Controls.Add(CrearGrupoPerfilesUNC(), 2, 0)

        Return root
    End Function

    Private Function CrearZonaCentral() As Control
        ' Panel1 holds the action buttons and status labels, and Panel2 holds the log.
        ' AjustarSplitCentral and AlternarLog move the boundary between them.
        splitCentral = New SplitContainer() With {
            .Dock = DockStyle.Fill,
            .Orientation = Orientation.Horizontal,
            .BackColor = Me.BackColor
        }
        splitCentral.Panel1.Padding = New Padding(12, 0, 12, 6)
        splitCentral.Panel2.Padding = New Padding(12, 6, 12, 6)

        splitCentral.Panel1.Controls.Add(CrearGrupoAccionesYEstado())
        splitCentral.Panel2.Controls.Add(CrearGrupoLog())
        Return splitCentral
    End Function

    Private Sub AjustarSplitCentral()
        If splitCentral Is Nothing Then Exit Sub
        If Not splitCentral.IsHandleCreated Then Exit Sub
        If splitCentral.Height <= 0 Then Exit Sub
        If splitCentral.Panel1Collapsed Then Exit Sub

        Dim panel1MinSize As Integer = 85
        Dim panel2MinSize As Integer = 220

        ' The minimums are zeroed first so the new distance is not validated against the minimums
        ' of the previous pass. They are restored once the distance is set.
        splitCentral.Panel1MinSize = 0
        splitCentral.Panel2MinSize = 0

        ' Largest first-panel size that still leaves 220 pixels for the log. Example: height 340
        ' and splitter width 4 give 340 - 220 - 4 = 116, so the target of 90 is kept. A height of
        ' 200 gives -24, which is raised to 85, and the distance becomes 85.
        Dim distanciaMaxima As Integer = splitCentral.Height - panel2MinSize - splitCentral.SplitterWidth
        If distanciaMaxima < panel1MinSize Then distanciaMaxima = panel1MinSize

        ' 8 pixels while the log is maximized, otherwise 90 pixels for the buttons and the status
        ' row.
        Dim distanciaDeseada As Integer = If(logMaximizado, 8, 90)

        Dim nuevaDistancia As Integer = Math.Max(panel1MinSize, Math.Min(distanciaDeseada, distanciaMaxima))

        splitCentral.SplitterDistance = nuevaDistancia
        splitCentral.Panel1MinSize = panel1MinSize
        splitCentral.Panel2MinSize = panel2MinSize
    End Sub

    Private Function CrearZonaInferior() As Control
        ' Vertical split: the queue sits on the left. The right side holds a second split with the
        ' history above the scheduler.
        splitPrincipal = New SplitContainer() With {
            .Dock = DockStyle.Fill,
            .Orientation = Orientation.Vertical,
            .BackColor = Me.BackColor
        }
        splitPrincipal.Panel1.Padding = New Padding(12, 6, 6, 12)
        splitPrincipal.Panel2.Padding = New Padding(6, 6, 12, 12)

        splitPrincipal.Panel1.Controls.Add(CrearGrupoCola())

        splitInferiorDerecha = New SplitContainer() With {
            .Dock = DockStyle.Fill,
            .Orientation = Orientation.Horizontal,
            .BackColor = Me.BackColor
        }
        splitInferiorDerecha.Panel1.Padding = New Padding(0, 0, 0, 6)
        splitInferiorDerecha.Panel2.Padding = New Padding(0, 6, 0, 0)

        splitInferiorDerecha.Panel1.Controls.Add(CrearGrupoHistorial())
        splitInferiorDerecha.Panel2.Controls.Add(CrearGrupoProgramador())

        splitPrincipal.Panel2.Controls.Add(splitInferiorDerecha)

        Return splitPrincipal
    End Function

    Private Sub AjustarSplitPrincipal()
        If splitPrincipal Is Nothing Then Exit Sub
        If Not splitPrincipal.IsHandleCreated Then Exit Sub
        If splitPrincipal.Width <= 0 Then Exit Sub

        ' Usable width without the splitter bar, and the splitter starts in the middle of it.
        ' Example: width 1204 with a 4-pixel bar gives 1200 and a distance of 600.
        Dim ancho As Integer = splitPrincipal.Width - splitPrincipal.SplitterWidth
        If ancho <= 0 Then Exit Sub

        Dim distanciaCentral As Integer = ancho \ 2

        ' Each side is kept at least 350 pixels wide. The right-hand rule is checked last, so it
        ' wins when both cannot fit. Example: a usable width of 600 first gives 350, then 600 -
        ' 350 = 250.
        splitPrincipal.Panel1MinSize = 350
        splitPrincipal.Panel2MinSize = 350

        If distanciaCentral < splitPrincipal.Panel1MinSize Then distanciaCentral = splitPrincipal.Panel1MinSize
        If ancho - distanciaCentral < splitPrincipal.Panel2MinSize Then
            distanciaCentral = ancho - splitPrincipal.Panel2MinSize
        End If

        If distanciaCentral > 0 Then
            splitPrincipal.SplitterDistance = distanciaCentral
        End If
    End Sub

    Private Sub AjustarSplitInferiorDerecha()
        If splitInferiorDerecha Is Nothing Then Exit Sub
        If Not splitInferiorDerecha.IsHandleCreated Then Exit Sub
        If splitInferiorDerecha.Height <= 0 Then Exit Sub

        ' Height left for both panels once the splitter bar is removed.
        Dim alto As Integer = splitInferiorDerecha.Height - splitInferiorDerecha.SplitterWidth
        If alto <= 0 Then Exit Sub

        Dim panel1MinSize As Integer = 70
        Dim panel2MinSize As Integer = 220

        ' Below 290 pixels both minimums cannot fit, and the distance is left as it is.
        If alto < panel1MinSize + panel2MinSize Then Exit Sub

        splitInferiorDerecha.Panel1MinSize = panel1MinSize
        splitInferiorDerecha.Panel2MinSize = panel2MinSize

        Dim distanciaHistorial As Integer = 100

        Dim minDistancia As Integer = splitInferiorDerecha.Panel1MinSize
        Dim maxDistancia As Integer = alto - splitInferiorDerecha.Panel2MinSize

        If maxDistancia < minDistancia Then Exit Sub

        ' Target of 100 pixels for the history, clamped to the allowed range. Example: height 404
        ' with a 4-pixel bar gives 400, a maximum of 180 and a distance of 100. Height 304 gives a
        ' maximum of 80, so the history gets 80.
        Dim nuevaDistancia As Integer = distanciaHistorial
        If nuevaDistancia < minDistancia Then nuevaDistancia = minDistancia
        If nuevaDistancia > maxDistancia Then nuevaDistancia = maxDistancia

        If nuevaDistancia < minDistancia Then Exit Sub
        If nuevaDistancia > maxDistancia Then Exit Sub

        splitInferiorDerecha.SplitterDistance = nuevaDistancia

    End Sub

    Private Sub splitInferiorDerecha_SplitterMoved(sender As Object, e As SplitterEventArgs)
        If splitInferiorDerecha Is Nothing Then Exit Sub
        splitInferiorDerechaDistanciaUsuario = splitInferiorDerecha.SplitterDistance
    End Sub

    Private Function CrearGrupoOrigenDestino() As Control
        Dim gb As GroupBox = CrearGroupBox("Source, destination and exclusions")

        Dim pnl As New Panel() With {
            .Dock = DockStyle.Fill
        }
        ' The table docks to the top with AutoSize inside a scrolling panel, so when the fixed
        ' 330-pixel row is too short the group scrolls instead of cutting off fields. The
        ' profiles, actions and scheduler groups use the same arrangement.
        pnl.AutoScroll = True
        pnl.BackColor = Color.White

        Dim main As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .ColumnCount = 1,
            .RowCount = 2,
            .Padding = New Padding(6)
        }

        main.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        main.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        Dim tbl As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .ColumnCount = 3,
            .RowCount = 7,
            .Padding = New Padding(10)
        }

        ' The label column is 125 pixels, the editors take the rest, and 110 pixels go to the
        ' browse and Generate buttons.
        tbl.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 125))
        tbl.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        tbl.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 110))

        txtOrigen = New TextBox() With {.Dock = DockStyle.Fill}
        txtDestino = New TextBox() With {.Dock = DockStyle.Fill}
        txtFiltro = New TextBox() With {.Dock = DockStyle.Fill}
        txtRutaLog = New TextBox() With {.Dock = DockStyle.Fill}
        txtExcluirArchivos = New TextBox() With {.Dock = DockStyle.Fill}
        txtExcluirCarpetas = New TextBox() With {.Dock = DockStyle.Fill}
        ' The only multiline editor, so AgregarFila gives its row 70 pixels instead of 38.
        txtComando = New TextBox() With {.Dock = DockStyle.Fill, .Multiline = True, .ScrollBars = ScrollBars.Vertical, .Height = 64}

        btnOrigen = CrearBoton("Browse")
        btnDestino = CrearBoton("Browse")

        btnGuardarComando = CrearBoton("Generate")

        ' Row numbers must run from 0 to 6 in this order, because AgregarFila appends a new row
        ' style on each call.
        AgregarFila(tbl, 0, "Source", txtOrigen, btnOrigen)
        AgregarFila(tbl, 1, "Destination", txtDestino, btnDestino)
        AgregarFila(tbl, 2, "Filter", txtFiltro, Nothing)
        AgregarFila(tbl, 3, "Log path", txtRutaLog, Nothing)
        AgregarFila(tbl, 4, "Exclude /XF", txtExcluirArchivos, Nothing)
        AgregarFila(tbl, 5, "Exclude /XD", txtExcluirCarpetas, Nothing)
        AgregarFila(tbl, 6, "Command", txtComando, btnGuardarComando)

        Dim lblPista As New Label() With {
            .Text = "XF: exclude files. XD: exclude folders. Use ; as separator. Example XF: *.tmp;*.bak   XD: temp;bin;obj",
            .Dock = DockStyle.Top,
            .ForeColor = Color.DimGray,
            .AutoSize = True,
            .MaximumSize = New Size(620, 0)
        }

        main.Controls.Add(tbl, 0, 0)
        main.Controls.Add(lblPista, 0, 1)
        pnl.Controls.Add(main)

        gb.Controls.Add(pnl)
        Return gb
    End Function

    Private Function CrearGrupoOpciones() As Control
        Dim gb As GroupBox = CrearGroupBox("Robocopy options")


        Dim root As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Padding = New Padding(10)
        }

        ' The numeric options get 88 pixels, the basic checkboxes 110, and the extra checkboxes
        ' the rest of the group's height.
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 88))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 110))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        Dim tblNum As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 6
        }
        tblNum.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 90))
        tblNum.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33))
        tblNum.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 70))
        tblNum.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33))
        tblNum.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 65))
        tblNum.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 34))

        ' Retries and wait accept 0 to 999999 and are always passed as /R and /W. Threads are
        ' limited to 1 to 128 and are passed only when Multithread is checked.
        nudReintentos = New NumericUpDown() With {.Dock = DockStyle.Fill, .Minimum = 0, .Maximum = 999999, .Value = 1}
        nudEspera = New NumericUpDown() With {.Dock = DockStyle.Fill, .Minimum = 0, .Maximum = 999999, .Value = 1}
        nudHilos = New NumericUpDown() With {.Dock = DockStyle.Fill, .Minimum = 1, .Maximum = 128, .Value = 16}

        tblNum.Controls.Add(CrearLabelCampo("Retries"), 0, 0)
        tblNum.Controls.Add(nudReintentos, 1, 0)
        tblNum.Controls.Add(CrearLabelCampo("Wait"), 2, 0)
        tblNum.Controls.Add(nudEspera, 3, 0)
        tblNum.Controls.Add(CrearLabelCampo("Threads"), 4, 0)
        tblNum.Controls.Add(nudHilos, 5, 0)

        Dim flowBasic As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .WrapContents = True
        }
        ' Wrapping flow panels lay the checkboxes out by the available width, and AutoScroll keeps
        ' any that do not fit reachable.
        flowBasic.AutoScroll = True
        With flowBasic

            chkSubdirectorios = CrearCheck("Subfolders /S")
            chkIncluyeVacios = CrearCheck("Include empty /E")
            chkModoEspejo = CrearCheck("Mirror /MIR")
            chkReiniciable = CrearCheck("Restartable /Z")
            chkMultiHilo = CrearCheck("Multithread /MT")
            chkTEE = CrearCheck("Display and log /TEE")
            chkLog = CrearCheck("Save log")
            chkSinProgreso = CrearCheck("Reduced output /NFL /NDL")
            .Controls.AddRange(New Control() {chkSubdirectorios, chkIncluyeVacios, chkModoEspejo, chkReiniciable, chkMultiHilo, chkTEE, chkLog, chkSinProgreso})

        End With

        Dim flowExtra As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .WrapContents = True
        }

        flowExtra.AutoScroll = True
        With flowExtra
            chkBackupMode = CrearCheck("Backup mode /B")
            chkFFT = CrearCheck("FAT compatibility /FFT")
            chkXO = CrearCheck("Exclude older /XO")
            chkXN = CrearCheck("Exclude newer /XN")
            chkXC = CrearCheck("Exclude changed /XC")
            chkXX = CrearCheck("Exclude extras /XX")
            chkNP = CrearCheck("No percentage /NP")
            chkCopiarSeguridad = CrearCheck("Security /COPY:DATSOU")
            chkFijarFechas = CrearCheck("Directory dates /DCOPY:T")

            .Controls.AddRange(New Control() {chkBackupMode, chkFFT, chkXO, chkXN, chkXC, chkXX, chkNP, chkCopiarSeguridad, chkFijarFechas})
        End With

        root.Controls.Add(tblNum, 0, 0)
        root.Controls.Add(flowBasic, 0, 1)
        root.Controls.Add(flowExtra, 0, 2)

        gb.Controls.Add(root)
        Return gb
    End Function

    Private Function CrearGrupoPerfilesUNC() As Control
        Dim gb As GroupBox = CrearGroupBox("Profiles and UNC access")

        Dim pnl As New Panel() With {
            .Dock = DockStyle.Fill
        }
        pnl.AutoScroll = True
        pnl.BackColor = Color.White

        Dim main As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .ColumnCount = 1,
            .RowCount = 2,
            .Padding = New Padding(10)
        }

        main.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        main.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        Dim tbl As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .ColumnCount = 2,
            .RowCount = 8
        }

        tbl.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 120))
        tbl.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        ' The typed name becomes the file name through GetPerfilPath, and loading a profile writes
        ' its name back here.
        txtNombrePerfil = New TextBox() With {.Dock = DockStyle.Top, .Margin = New Padding(3)}
        ' DropDownList limits the selection to names read from the profile folder, so a name with
        ' no file behind it cannot be chosen.
        cmbPerfiles = New ComboBox() With {.Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDownList, .Margin = New Padding(3)}
        txtUNCUsuario = New TextBox() With {.Dock = DockStyle.Top, .Margin = New Padding(3)}
        ' Masks the typed password on screen. Its text is still read as plain text by the queue,
        ' profile and UNC code.
        txtUNCPassword = New TextBox() With {.Dock = DockStyle.Top, .UseSystemPasswordChar = True, .Margin = New Padding(3)}

        btnGuardarPerfil = CrearBoton("Save profile")
        btnCargarPerfil = CrearBoton("Load profile")
        btnEliminarPerfil = CrearBoton("Delete profile")
        btnProbarRutas = CrearBoton("Validate paths")
        btnConectarUNC = CrearBoton("Connect UNC")
        btnDesconectarUNC = CrearBoton("Disconnect UNC")

        ' DebeUsarUNC reads this box for screen runs. It is also copied into profiles and jobs, so
        ' queued and scheduled runs use their own copy of the flag.
        chkUsarCredencialesUNC = CrearCheck("Use UNC credentials")
        chkUsarCredencialesUNC.Margin = New Padding(3, 6, 3, 3)

        tbl.Controls.Add(CrearLabelCampo("Name"), 0, 0)
        tbl.Controls.Add(txtNombrePerfil, 1, 0)
        tbl.Controls.Add(CrearLabelCampo("Profile"), 0, 1)
        tbl.Controls.Add(cmbPerfiles, 1, 1)
        tbl.Controls.Add(CrearLabelCampo("Actions"), 0, 2)
        Dim flowPerfil As New FlowLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .WrapContents = True,
            .Margin = New Padding(0)
        }

        flowPerfil.Controls.Add(btnGuardarPerfil)
        flowPerfil.Controls.Add(btnCargarPerfil)
        flowPerfil.Controls.Add(btnEliminarPerfil)
        tbl.Controls.Add(flowPerfil, 1, 2)

        tbl.Controls.Add(CrearLabelCampo("UNC user"), 0, 3)
        tbl.Controls.Add(txtUNCUsuario, 1, 3)
        tbl.Controls.Add(CrearLabelCampo("UNC password"), 0, 4)
        tbl.Controls.Add(txtUNCPassword, 1, 4)
        tbl.Controls.Add(CrearLabelCampo("Options"), 0, 5)
        tbl.Controls.Add(chkUsarCredencialesUNC, 1, 5)
        tbl.Controls.Add(CrearLabelCampo("Connection"), 0, 6)
        Dim flowUNC As New FlowLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .WrapContents = True,
            .Margin = New Padding(0)
        }
        flowUNC.Controls.Add(btnConectarUNC)
        flowUNC.Controls.Add(btnDesconectarUNC)
        tbl.Controls.Add(flowUNC, 1, 6)

        tbl.Controls.Add(CrearLabelCampo("Validation"), 0, 7)
        tbl.Controls.Add(btnProbarRutas, 1, 7)

        Dim lblInfoRed As New Label() With {
            .Text = "Tip: for shared paths use \\server\share and connect first if you are working with another user.",
            .Dock = DockStyle.Top,
            .ForeColor = Color.DimGray,
            .AutoSize = True,
            .MaximumSize = New Size(320, 0)
        }

        main.Controls.Add(tbl, 0, 0)
        main.Controls.Add(lblInfoRed, 0, 1)
        pnl.Controls.Add(main)

        gb.Controls.Add(pnl)
        Return gb
    End Function


    Private Function CrearGrupoAccionesYEstado() As Control
        Dim gb As GroupBox = CrearGroupBox("Actions and status")

        Dim pnl As New Panel() With {
            .Dock = DockStyle.Fill
        }
        pnl.AutoScroll = True
        pnl.BackColor = Color.White

        Dim main As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .ColumnCount = 1,
            .RowCount = 2,
            .Padding = New Padding(10)
        }

        main.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        ' Fixed 36-pixel row for the status labels and the progress bar. The bar switches to
        ' marquee style while a run is in progress.
        main.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))

        Dim flowButtons As New FlowLayoutPanel() With {
            .Dock = DockStyle.Top,
            .WrapContents = True,
            .AutoSize = True
        }

        btnSimular = CrearBotonAccion("Simulate")
        btnCopiar = CrearBotonPrincipal("Run copy")
        btnCancelar = CrearBotonPeligro("Cancel")
        btnLimpiarLog = CrearBoton("Clear log")
        btnExportarBat = CrearBoton("Export BAT")
        btnAñadirCola = CrearBoton("Add to queue")
        btnEjecutarCola = CrearBotonPrincipal("Run queue")
        btnQuitarCola = CrearBoton("Remove selection")
        btnLimpiarCola = CrearBoton("Clear queue")
        btnToggleLog = CrearBoton("Maximize log")

        flowButtons.Controls.AddRange(New Control() {btnSimular, btnCopiar, btnCancelar, btnLimpiarLog, btnExportarBat, btnAñadirCola, btnEjecutarCola, btnQuitarCola, btnLimpiarCola, btnToggleLog})

        Dim tblState As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 4
        }
        tblState.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25))
        tblState.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 15))
        tblState.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 30))
        tblState.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 30))

        lblEstado = New Label() With {.Text = "Ready", .ForeColor = Color.FromArgb(22, 101, 52), .Font = New Font("Segoe UI Semibold", 10), .Anchor = AnchorStyles.Left, .AutoSize = True}

        lblExitCode = New Label() With {.Text = "ExitCode: -", .Anchor = AnchorStyles.Left, .AutoSize = True}

        lblResumen = New Label() With {.Text = "Summary: -", .Anchor = AnchorStyles.Left, .AutoSize = True}

        progressBar = New ProgressBar() With {.Dock = DockStyle.Fill}

        tblState.Controls.Add(lblEstado, 0, 0)
        tblState.Controls.Add(lblExitCode, 1, 0)
        tblState.Controls.Add(lblResumen, 2, 0)
        tblState.Controls.Add(progressBar, 3, 0)

        main.Controls.Add(flowButtons, 0, 0)
        main.Controls.Add(tblState, 0, 1)
        pnl.Controls.Add(main)

        gb.Controls.Add(pnl)
        Return gb
    End Function

    Private Function CrearGrupoLog() As Control
        Dim gb As GroupBox = CrearGroupBox("Execution output and log")
        Dim pnl As New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.FromArgb(15, 23, 42),
            .Padding = New Padding(6)
        }

        ' Besides showing output, this box's text is what ParsearResumen reads after each run, so
        ' the "[HH:mm:ss] " prefix that AppendLog adds is part of what the summary parser expects.
        ' Word wrap is off so each row of robocopy's column layout stays on one line.
        txtLog = New RichTextBox() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.FromArgb(3, 7, 18),
            .ForeColor = Color.FromArgb(134, 239, 172),
            .Font = New Font("Consolas", 12, FontStyle.Bold),
            .ReadOnly = True,
            .WordWrap = False,
            .BorderStyle = BorderStyle.None,
            .ScrollBars = RichTextBoxScrollBars.Both,
            .DetectUrls = False
        }

        pnl.Controls.Add(txtLog)
        gb.Controls.Add(pnl)
        Return gb
    End Function

    Private Function CrearGrupoCola() As Control
        Dim gb As GroupBox = CrearGroupBox("Job queue")
        dgvCola = CrearGrid()
        gb.Controls.Add(dgvCola)
        Return gb
    End Function

    Private Function CrearGrupoHistorial() As Control
        Dim gb As GroupBox = CrearGroupBox("History")
        dgvHistorial = CrearGrid()
        gb.Controls.Add(dgvHistorial)
        Return gb
    End Function

    Private Function CrearGrupoProgramador() As Control
        Dim gb As GroupBox = CrearGroupBox("Copy scheduler")


        Dim pnl As New Panel() With {
            .Dock = DockStyle.Fill
        }
        pnl.AutoScroll = True
        pnl.BackColor = Color.White

        Dim main As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .ColumnCount = 1,
            .RowCount = 3,
            .Padding = New Padding(6)
        }

        ' The six 25-pixel rows of the form table fill the first 150-pixel row exactly. The
        ' buttons get 52 pixels and the task grid 220.
        main.RowStyles.Add(New RowStyle(SizeType.Absolute, 150))
        main.RowStyles.Add(New RowStyle(SizeType.Absolute, 52))
        main.RowStyles.Add(New RowStyle(SizeType.Absolute, 220))

        Dim tbl As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 6
        }
        tbl.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 95))
        tbl.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        For i As Integer = 0 To 5
            tbl.RowStyles.Add(New RowStyle(SizeType.Absolute, 25))
        Next

        txtNombreTarea = New TextBox() With {.Dock = DockStyle.Fill}
        ' ActualizarPerfilesProgramador fills this combo. A task stores only the chosen profile
        ' name, not the profile's contents.
        cmbPerfilProgramacion = New ComboBox() With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList}
        cmbTipoProgramacion = New ComboBox() With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList}
        cmbDiaSemana = New ComboBox() With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList}
        ' The same day, month, year, hour and minute format is used for every schedule type. Daily
        ' and Weekly use only the hour and minute of this value.
        dtpProgramacion = New DateTimePicker() With {.Dock = DockStyle.Fill, .Format = DateTimePickerFormat.Custom, .CustomFormat = "dd/MM/yyyy HH:mm"}
        ' 10080 minutes is seven days (7 x 24 x 60), the largest interval accepted.
        nudIntervaloProgramacion = New NumericUpDown() With {.Dock = DockStyle.Fill, .Minimum = 1, .Maximum = 10080, .Value = 60}
        chkTareaActiva = New CheckBox() With {.Text = "Active", .AutoSize = True, .Checked = True, .Margin = New Padding(8, 4, 0, 0)}

        tbl.Controls.Add(CrearLabelCampo("Name"), 0, 0)
        tbl.Controls.Add(txtNombreTarea, 1, 0)

        tbl.Controls.Add(CrearLabelCampo("Profile"), 0, 1)
        tbl.Controls.Add(cmbPerfilProgramacion, 1, 1)

        tbl.Controls.Add(CrearLabelCampo("Type"), 0, 2)
        tbl.Controls.Add(cmbTipoProgramacion, 1, 2)

        tbl.Controls.Add(CrearLabelCampo("Date"), 0, 3)
        tbl.Controls.Add(dtpProgramacion, 1, 3)

        tbl.Controls.Add(CrearLabelCampo("Interval"), 0, 4)
        tbl.Controls.Add(nudIntervaloProgramacion, 1, 4)

        Dim flowDiaActiva As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .WrapContents = False,
            .AutoSize = False,
            .Margin = New Padding(0)
        }
        flowDiaActiva.Controls.Add(cmbDiaSemana)
        flowDiaActiva.Controls.Add(chkTareaActiva)

        tbl.Controls.Add(CrearLabelCampo("Day"), 0, 5)
        tbl.Controls.Add(flowDiaActiva, 1, 5)

        Dim flowBotones As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .WrapContents = True,
            .FlowDirection = FlowDirection.LeftToRight,
            .Margin = New Padding(0, 4, 0, 4),
            .Padding = New Padding(0)
        }

        flowBotones.AutoScroll = True

        btnGuardarCambiosTarea = CrearBotonPrincipal("Save changes")
        btnCancelarEdicionTarea = CrearBoton("Cancel edit")
        btnAñadirTarea = CrearBotonPrincipal("Add task")
        btnEliminarTarea = CrearBoton("Delete")
        btnEjecutarTarea = CrearBotonAccion("Run now")
        btnActivarDesactivarTarea = CrearBoton("Enable / Disable")

        ' Both buttons stay disabled until a double click on a task row opens an edit.
        ' LimpiarEditorTarea disables them again.
        btnGuardarCambiosTarea.Enabled = False
        btnCancelarEdicionTarea.Enabled = False

        flowBotones.Controls.Add(btnAñadirTarea)
        flowBotones.Controls.Add(btnGuardarCambiosTarea)
        flowBotones.Controls.Add(btnCancelarEdicionTarea)
        flowBotones.Controls.Add(btnEliminarTarea)
        flowBotones.Controls.Add(btnEjecutarTarea)
        flowBotones.Controls.Add(btnActivarDesactivarTarea)
        dgvProgramador = CrearGrid()
        dgvProgramador.Dock = DockStyle.Fill
        ' Columns are generated from the TareaProgramada properties when CargarProgramador binds
        ' the list. AjustarGridProgramador then sizes them by property name and adds the computed
        ' next-run column.
        dgvProgramador.AutoGenerateColumns = True
        dgvProgramador.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        dgvProgramador.ColumnHeadersVisible = True
        dgvProgramador.Visible = True
        dgvProgramador.MinimumSize = New Size(0, 180)
        dgvProgramador.Height = 220

        main.Controls.Add(tbl, 0, 0)
        main.Controls.Add(flowBotones, 0, 1)
        main.Controls.Add(dgvProgramador, 0, 2)
        pnl.Controls.Add(main)

        gb.Controls.Add(pnl)
        Return gb
    End Function

    Private Function CrearGrid() As DataGridView
        ' Read-only with single full-row selection. The queue and scheduler buttons act on
        ' CurrentRow, so exactly one bound item is targeted at a time.
        Dim dgv As New DataGridView() With {
            .Dock = DockStyle.Fill,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .ReadOnly = True,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .BackgroundColor = Color.White,
            .BorderStyle = BorderStyle.FixedSingle,
            .RowHeadersVisible = False,
            .EnableHeadersVisualStyles = False,
            .MultiSelect = False,
            .AllowUserToResizeRows = False,
            .AllowUserToResizeColumns = True,
            .ScrollBars = ScrollBars.Both
        }
        ' These header colors take effect only because EnableHeadersVisualStyles is False above.
        ' With visual styles on, the system theme would draw the headers.
        dgv.ColumnHeadersDefaultCellStyle = New DataGridViewCellStyle() With {.BackColor = Color.FromArgb(226, 232, 240), .ForeColor = Color.FromArgb(15, 23, 42), .Font = New Font("Segoe UI Semibold", 9, FontStyle.Bold)}
        dgv.DefaultCellStyle = New DataGridViewCellStyle() With {.SelectionBackColor = Color.FromArgb(219, 234, 254), .SelectionForeColor = Color.Black, .Font = New Font("Segoe UI", 9)}
        dgv.AlternatingRowsDefaultCellStyle = New DataGridViewCellStyle() With {.BackColor = Color.FromArgb(248, 250, 252)}
        Return dgv
    End Function

    Private Function CrearGroupBox(texto As String) As GroupBox
        ' The two spaces on each side keep the caption from touching the frame line.
        Return New GroupBox() With {
            .Text = "  " & texto & "  ",
            .Dock = DockStyle.Fill,
            .Font = New Font("Segoe UI Semibold", 9.5, FontStyle.Bold),
            .BackColor = Color.White,
            .Padding = New Padding(8),
            .ForeColor = Color.FromArgb(30, 41, 59)
        }
    End Function

    Private Function CrearLabelCampo(texto As String) As Label
        Return New Label() With {.Text = texto, .AutoSize = True, .Anchor = AnchorStyles.Left, .Font = New Font("Segoe UI", 9)}
    End Function

    Private Function CrearCheck(texto As String) As CheckBox
        Return New CheckBox() With {.Text = texto, .AutoSize = True, .Margin = New Padding(8, 6, 8, 6)}
    End Function

    ''' <summary>
    ''' The four button factories differ only in colors and padding. FlatStyle.Flat is what lets
    ''' BackColor and FlatAppearance.BorderColor show as set.
    ''' </summary>
    Private Function CrearBoton(texto As String) As Button
        Dim btn As New Button() With {.Text = texto, .Height = 32, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .BackColor = Color.FromArgb(241, 245, 249), .FlatStyle = FlatStyle.Flat, .Margin = New Padding(6), .Padding = New Padding(10, 0, 10, 0)}
        btn.FlatAppearance.BorderColor = Color.FromArgb(203, 213, 225)
        Return btn
    End Function

    Private Function CrearBotonPrincipal(texto As String) As Button
        Dim btn As New Button() With {.Text = texto, .Height = 34, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .ForeColor = Color.White, .BackColor = Color.FromArgb(111, 66, 193), .FlatStyle = FlatStyle.Flat, .Margin = New Padding(6), .Padding = New Padding(12, 0, 12, 0)}
        btn.FlatAppearance.BorderColor = Color.FromArgb(88, 52, 153)
        Return btn
    End Function

    Private Function CrearBotonAccion(texto As String) As Button
        Dim btn As New Button() With {.Text = texto, .Height = 34, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .ForeColor = Color.White, .BackColor = Color.FromArgb(14, 116, 144), .FlatStyle = FlatStyle.Flat, .Margin = New Padding(6), .Padding = New Padding(12, 0, 12, 0)}
        btn.FlatAppearance.BorderColor = Color.FromArgb(8, 92, 118)
        Return btn
    End Function

    Private Function CrearBotonPeligro(texto As String) As Button
        Dim btn As New Button() With {.Text = texto, .Height = 34, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .ForeColor = Color.White, .BackColor = Color.FromArgb(220, 38, 38), .FlatStyle = FlatStyle.Flat, .Margin = New Padding(6), .Padding = New Padding(12, 0, 12, 0)}
        btn.FlatAppearance.BorderColor = Color.FromArgb(185, 28, 28)
        Return btn
    End Function

    Private Sub AgregarFila(t As TableLayoutPanel, row As Integer, titulo As String, editor As Control, boton As Control)
        ' Each call appends one row style, so the style index matches the row only if each row is
        ' added once, in order from 0. Multiline text boxes get 70 pixels and every other editor
        ' 38.
        t.RowStyles.Add(New RowStyle(SizeType.Absolute, If(TypeOf editor Is TextBox AndAlso CType(editor, TextBox).Multiline, 70, 38)))
        t.Controls.Add(CrearLabelCampo(titulo), 0, row)
        t.Controls.Add(editor, 1, row)
        If boton IsNot Nothing Then t.Controls.Add(boton, 2, row)
    End Sub

    Private Sub InicializarValores()
        ' Start-up defaults. With them, Generate builds arguments with /S /E /R:1 /W:1 /Z /TEE
        ' /MT:16 /DCOPY:T and a /LOG+ switch naming robocopy.log in the startup folder.
        txtOrigen.Text = "C:\Origen"
        txtDestino.Text = "D:\Destino"
        txtFiltro.Text = "*.*"
        txtRutaLog.Text = Path.Combine(Application.StartupPath, "robocopy.log")
        txtExcluirArchivos.Text = ""
        txtExcluirCarpetas.Text = ""
        txtUNCUsuario.Text = ""
        txtUNCPassword.Text = ""

        chkSubdirectorios.Checked = True
        chkIncluyeVacios.Checked = True
        chkModoEspejo.Checked = False
        chkReiniciable.Checked = True
        chkBackupMode.Checked = False
        chkFFT.Checked = False
        chkXO.Checked = False
        chkXN.Checked = False
        chkXC.Checked = False
        chkXX.Checked = False
        chkNP.Checked = False
        chkTEE.Checked = True
        chkLog.Checked = True
        chkMultiHilo.Checked = True
        chkCopiarSeguridad.Checked = False
        chkFijarFechas.Checked = True
        chkSinProgreso.Checked = False
        chkUsarCredencialesUNC.Checked = False

        ' Handlers are attached in code because the controls are created at run time and cannot
        ' use Handles clauses. None of them can fire before this point, so nothing runs during
        ' InicializarUI.
        AddHandler btnOrigen.Click, AddressOf btnOrigen_Click
        AddHandler btnDestino.Click, AddressOf btnDestino_Click
        AddHandler btnSimular.Click, AddressOf btnSimular_Click
        AddHandler btnCopiar.Click, AddressOf btnCopiar_Click
        AddHandler btnCancelar.Click, AddressOf btnCancelar_Click
        AddHandler btnLimpiarLog.Click, AddressOf btnLimpiarLog_Click
        AddHandler btnGuardarComando.Click, AddressOf btnGuardarComando_Click
        AddHandler btnExportarBat.Click, AddressOf btnExportarBat_Click
        AddHandler btnProbarRutas.Click, AddressOf btnProbarRutas_Click
        AddHandler btnGuardarPerfil.Click, AddressOf btnGuardarPerfil_Click
        AddHandler btnCargarPerfil.Click, AddressOf btnCargarPerfil_Click
        AddHandler btnEliminarPerfil.Click, AddressOf btnEliminarPerfil_Click
        AddHandler btnAñadirCola.Click, AddressOf btnAñadirCola_Click
        AddHandler btnEjecutarCola.Click, AddressOf btnEjecutarCola_Click
        AddHandler btnQuitarCola.Click, AddressOf btnQuitarCola_Click
        AddHandler btnLimpiarCola.Click, AddressOf btnLimpiarCola_Click
        AddHandler btnConectarUNC.Click, AddressOf btnConectarUNC_Click
        AddHandler btnDesconectarUNC.Click, AddressOf btnDesconectarUNC_Click
        AddHandler btnToggleLog.Click, Sub() AlternarLog()
        AddHandler btnGuardarCambiosTarea.Click, AddressOf btnGuardarCambiosTarea_Click
        AddHandler btnCancelarEdicionTarea.Click, AddressOf btnCancelarEdicionTarea_Click
        AddHandler dgvProgramador.CellDoubleClick, AddressOf dgvProgramador_CellDoubleClick
        If splitInferiorDerecha IsNot Nothing Then
            AddHandler splitInferiorDerecha.SplitterMoved, AddressOf splitInferiorDerecha_SplitterMoved
        End If

        cmbTipoProgramacion.Items.Clear()
        ' ObtenerProximaEjecucion and cmbTipoProgramacion_SelectedIndexChanged compare against
        ' these exact strings, and each task stores one of them in Tipo. Renaming one changes how
        ' saved tasks are scheduled.
        cmbTipoProgramacion.Items.AddRange(New Object() {"Once", "Daily", "Weekly", "Every X minutes"})
        cmbTipoProgramacion.SelectedIndex = 0

        cmbDiaSemana.Items.Clear()
        ' This order makes index 0 Monday and 6 Sunday, the numbering that ObtenerProximaEjecucion
        ' uses for DiaSemana.
        cmbDiaSemana.Items.AddRange(New Object() {"Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday", "Sunday"})
        cmbDiaSemana.SelectedIndex = 0

        AddHandler cmbTipoProgramacion.SelectedIndexChanged, AddressOf cmbTipoProgramacion_SelectedIndexChanged
        AddHandler btnAñadirTarea.Click, AddressOf btnAñadirTarea_Click
        AddHandler btnEliminarTarea.Click, AddressOf btnEliminarTarea_Click
        AddHandler btnEjecutarTarea.Click, AddressOf btnEjecutarTarea_Click
        AddHandler btnActivarDesactivarTarea.Click, AddressOf btnActivarDesactivarTarea_Click

        programadorTimer = New Timer()
        ' 30000 ms is 30 seconds. A task can therefore start up to about 30 seconds after its due
        ' time, and later if another run holds the robocopy semaphore.
        programadorTimer.Interval = 30000
        AddHandler programadorTimer.Tick, AddressOf programadorTimer_Tick
        programadorTimer.Start()

        ttAyuda = New ToolTip()
        ttAyuda.AutoPopDelay = 10000
        ttAyuda.InitialDelay = 300
        ttAyuda.ReshowDelay = 200
        ttAyuda.ShowAlways = True
        ' Balloon tips stay up for 10 seconds. ConfigurarToolTips needs ttAyuda to exist, so it is
        ' called after this setup.
        ttAyuda.IsBalloon = True

        ConfigurarToolTips()
    End Sub

    Private Sub btnGuardarCambiosTarea_Click(sender As Object, e As EventArgs)
        ' The index comes from an earlier double click, so it is checked again: tasks may have
        ' been deleted since then.
        If indiceTareaEditando < 0 Then Exit Sub
        If Not (indiceTareaEditando < tareasProgramadas.Count) Then Exit Sub
        If cmbPerfilProgramacion.SelectedItem Is Nothing Then
            MessageBox.Show("Select a profile.")
            Exit Sub
        End If

        ' The task object in the list is edited in place. The grid, the timer and later saves all
        ' see the new values without the item being replaced.
        Dim tarea As TareaProgramada = tareasProgramadas(indiceTareaEditando)
        tarea.Nombre = txtNombreTarea.Text.Trim()
        ' A blank name becomes "Task " followed by the current time in yyyyMMdd_HHmmss form, as
        ' when adding a task.
        If tarea.Nombre = "" Then tarea.Nombre = "Task " & DateTime.Now.ToString("yyyyMMdd_HHmmss")
        tarea.Perfil = cmbPerfilProgramacion.SelectedItem.ToString()
        ' The combo's display text is stored here, and ObtenerProximaEjecucion matches these exact
        ' strings.
        tarea.Tipo = cmbTipoProgramacion.Text
        tarea.FechaHora = dtpProgramacion.Value
        tarea.IntervaloMinutos = Convert.ToInt32(nudIntervaloProgramacion.Value)
        ' 0 is Monday and 6 is Sunday, the order of cmbDiaSemana.
        tarea.DiaSemana = cmbDiaSemana.SelectedIndex
        tarea.Activa = chkTareaActiva.Checked

        ' Refresh repaints the rows from the edited object. AjustarGridProgramador also recomputes
        ' the next-run cells, which are not stored in the task.
        AjustarGridProgramador()
        dgvProgramador.Refresh()
        ' Saved before the editor is cleared. LimpiarEditorTarea resets indiceTareaEditando to -1,
        ' so a second click on Save changes does nothing.
        GuardarProgramador()
        LimpiarEditorTarea()
    End Sub

    Private Sub btnCancelarEdicionTarea_Click(sender As Object, e As EventArgs)
        LimpiarEditorTarea()
    End Sub

    Private Sub LimpiarEditorTarea()
        indiceTareaEditando = -1
        txtNombreTarea.Text = ""
        If cmbPerfilProgramacion.Items.Count > 0 Then cmbPerfilProgramacion.SelectedIndex = 0
        If cmbTipoProgramacion.Items.Count > 0 Then cmbTipoProgramacion.SelectedIndex = 0
        ' Restores every editor field to the add-task defaults: first profile and type, Monday,
        ' active, 60 minutes and the current time.
        cmbDiaSemana.SelectedIndex = 0
        chkTareaActiva.Checked = True
        nudIntervaloProgramacion.Value = 60
        dtpProgramacion.Value = DateTime.Now
        btnGuardarCambiosTarea.Enabled = False
        btnCancelarEdicionTarea.Enabled = False
        btnAñadirTarea.Enabled = True
        ' Called directly so the date, interval and day controls get the enabled state of the
        ' restored type even when the combo's index did not change.
        cmbTipoProgramacion_SelectedIndexChanged(Nothing, EventArgs.Empty)
    End Sub

    Private Sub PrepararGrids()

        ' Binding generates one column per public property of the item types. The Ajustar calls
        ' below refer to those columns by property name, so renaming a property silently drops its
        ' width or its hiding.
        dgvHistorial.DataSource = historial
        dgvCola.DataSource = colaTrabajos

        AddHandler dgvHistorial.CellFormatting, AddressOf dgvHistorial_CellFormatting
        AddHandler dgvCola.CellFormatting, AddressOf dgvCola_CellFormatting

        AjustarGridHistorial()
        AjustarGridCola()

        If dgvProgramador IsNot Nothing Then
            AjustarGridProgramador()
        End If
    End Sub

    Private Sub ConfigurarToolTips()
        ttAyuda.SetToolTip(txtOrigen, "Source path from which Robocopy will copy files or folders.")
        ttAyuda.SetToolTip(txtDestino, "Destination path where the content will be copied.")
        ttAyuda.SetToolTip(txtFiltro, "File filter. Example: *.*  |  *.pdf  |  *.txt")
        ttAyuda.SetToolTip(txtRutaLog, "Log file where Robocopy will save its output.")
        ttAyuda.SetToolTip(txtExcluirArchivos, "File exclusion (/XF). Separate with ;  Example: *.tmp;*.bak;thumbs.db")
        ttAyuda.SetToolTip(txtExcluirCarpetas, "Folder exclusion (/XD). Separate with ;  Example: temp;bin;obj")
        ttAyuda.SetToolTip(txtComando, "The final Robocopy command is generated here.")
        ttAyuda.SetToolTip(btnGuardarComando, "Generates the Robocopy command based on the selected options.")
        ttAyuda.SetToolTip(btnOrigen, "Select the source folder.")
        ttAyuda.SetToolTip(btnDestino, "Select the destination folder.")
        ttAyuda.SetToolTip(chkSubdirectorios, "/S - Copies subdirectories, except empty ones.")
        ttAyuda.SetToolTip(chkIncluyeVacios, "/E - Copies subdirectories including empty ones.")
        ttAyuda.SetToolTip(chkModoEspejo, "/MIR - Mirrors content: copies and deletes in destination what no longer exists in source.")
        ttAyuda.SetToolTip(chkReiniciable, "/Z - Restartable mode, useful if the copy is interrupted.")
        ttAyuda.SetToolTip(chkMultiHilo, "/MT - Copies using multiple threads to speed up the process.")
        ttAyuda.SetToolTip(chkTEE, "/TEE - Displays output on screen and saves it to the log.")
        ttAyuda.SetToolTip(chkLog, "Enables writing to the log file.")
        ttAyuda.SetToolTip(chkSinProgreso, "/NFL /NDL - Reduces output by hiding listed files and directories.")
        ttAyuda.SetToolTip(chkBackupMode, "/B - Backup mode. Requires appropriate permissions.")
        ttAyuda.SetToolTip(chkFFT, "/FFT - FAT time compatibility.")
        ttAyuda.SetToolTip(chkXO, "/XO - Excludes older files.")
        ttAyuda.SetToolTip(chkXN, "/XN - Excludes newer files.")
        ttAyuda.SetToolTip(chkXC, "/XC - Excludes changed files.")
        ttAyuda.SetToolTip(chkXX, "/XX - Excludes extras in destination.")
        ttAyuda.SetToolTip(chkNP, "/NP - Does not display progress percentage.")
        ttAyuda.SetToolTip(chkCopiarSeguridad, "/COPY:DATSOU - Copies data, attributes, times, security, owner and auditing.")
        ttAyuda.SetToolTip(chkFijarFechas, "/DCOPY:T - Also copies directory timestamps.")
        ttAyuda.SetToolTip(chkUsarCredencialesUNC, "Uses UNC credentials to connect shared resources before copying.")
        ttAyuda.SetToolTip(nudReintentos, "/R - Number of retries if a file fails.")
        ttAyuda.SetToolTip(nudEspera, "/W - Seconds to wait between retries.")
        ttAyuda.SetToolTip(nudHilos, "/MT:n - Number of copy threads.")
        ttAyuda.SetToolTip(btnSimular, "Runs Robocopy with /L to simulate without actually copying.")
        ttAyuda.SetToolTip(btnCopiar, "Starts the real copy.")
        ttAyuda.SetToolTip(btnCancelar, "Attempts to stop the current copy.")
        ttAyuda.SetToolTip(btnExportarBat, "Exports the current command to a .BAT file.")
        ttAyuda.SetToolTip(btnAñadirCola, "Adds the current task to the queue.")
        ttAyuda.SetToolTip(btnEjecutarCola, "Runs all pending jobs sequentially.")
        ttAyuda.SetToolTip(btnQuitarCola, "Removes the selected job from the queue.")
        ttAyuda.SetToolTip(btnLimpiarCola, "Completely clears the queue.")
        ttAyuda.SetToolTip(btnGuardarPerfil, "Saves the current configuration to a JSON profile.")
        ttAyuda.SetToolTip(btnCargarPerfil, "Loads a saved profile.")
        ttAyuda.SetToolTip(btnEliminarPerfil, "Deletes the selected profile.")
        ttAyuda.SetToolTip(btnConectarUNC, "Manually connects UNC paths using the specified credentials.")
        ttAyuda.SetToolTip(btnDesconectarUNC, "Closes active UNC connections with net use * /delete /y.")
        ttAyuda.SetToolTip(btnProbarRutas, "Checks whether source and destination exist.")
        ttAyuda.SetToolTip(btnToggleLog, "Maximizes or restores the log area.")
        If btnAñadirTarea IsNot Nothing Then ttAyuda.SetToolTip(btnAñadirTarea, "Adds a scheduled task based on a profile.")
        If btnEliminarTarea IsNot Nothing Then ttAyuda.SetToolTip(btnEliminarTarea, "Deletes the selected task.")
        If btnEjecutarTarea IsNot Nothing Then ttAyuda.SetToolTip(btnEjecutarTarea, "Runs the selected task now.")
        If btnActivarDesactivarTarea IsNot Nothing Then ttAyuda.SetToolTip(btnActivarDesactivarTarea, "Enables or disables the selected task.")
        If cmbTipoProgramacion IsNot Nothing Then ttAyuda.SetToolTip(cmbTipoProgramacion, "Once, daily, weekly or every X minutes.")
        If cmbPerfilProgramacion IsNot Nothing Then ttAyuda.SetToolTip(cmbPerfilProgramacion, "Saved profile that will be executed.")
        If btnGuardarCambiosTarea IsNot Nothing Then ttAyuda.SetToolTip(btnGuardarCambiosTarea, "Saves changes to the selected task.")
        If btnCancelarEdicionTarea IsNot Nothing Then ttAyuda.SetToolTip(btnCancelarEdicionTarea, "Cancels the current edit.")
    End Sub

    Private Sub AjustarGridHistorial()
        ' Fill autosizing is switched off so the fixed widths below hold and the grid scrolls
        ' horizontally. Columns not listed keep their generated width.
        If dgvHistorial Is Nothing OrElse dgvHistorial.Columns.Count = 0 Then Exit Sub
        With dgvHistorial
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
            If .Columns.Contains("Fecha") Then .Columns("Fecha").Width = 115
            If .Columns.Contains("Origen") Then .Columns("Origen").Width = 110
            If .Columns.Contains("Destino") Then .Columns("Destino").Width = 110
            If .Columns.Contains("Simulacion") Then .Columns("Simulacion").Width = 55
            If .Columns.Contains("ExitCode") Then .Columns("ExitCode").Width = 50
            If .Columns.Contains("Resumen") Then .Columns("Resumen").Width = 120
        End With
    End Sub

    Private Sub AjustarGridCola()
        If dgvCola Is Nothing OrElse dgvCola.Columns.Count = 0 Then Exit Sub
        With dgvCola

            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None

            If .Columns.Contains("Origen") Then .Columns("Origen").Width = 90
            If .Columns.Contains("Destino") Then .Columns("Destino").Width = 90
            If .Columns.Contains("Filtro") Then .Columns("Filtro").Width = 45
            If .Columns.Contains("Estado") Then .Columns("Estado").Width = 65
            If .Columns.Contains("ExitCode") Then .Columns("ExitCode").Width = 50
            If .Columns.Contains("Resumen") Then .Columns("Resumen").Width = 120

            ' Every setting of a job is also a column. The ones listed here are hidden, including
            ' the UNC user and password, which leaves the source, destination, filter, state, exit
            ' code and summary sized above.
            If .Columns.Contains("RutaLog") Then .Columns("RutaLog").Visible = False
            If .Columns.Contains("ExcluirArchivos") Then .Columns("ExcluirArchivos").Visible = False
            If .Columns.Contains("ExcluirCarpetas") Then .Columns("ExcluirCarpetas").Visible = False
            If .Columns.Contains("Reintentos") Then .Columns("Reintentos").Visible = False
            If .Columns.Contains("Espera") Then .Columns("Espera").Visible = False
            If .Columns.Contains("Hilos") Then .Columns("Hilos").Visible = False
            If .Columns.Contains("Subdirectorios") Then .Columns("Subdirectorios").Visible = False
            If .Columns.Contains("IncluyeVacios") Then .Columns("IncluyeVacios").Visible = False
            If .Columns.Contains("ModoEspejo") Then .Columns("ModoEspejo").Visible = False
            If .Columns.Contains("Reiniciable") Then .Columns("Reiniciable").Visible = False
            If .Columns.Contains("BackupMode") Then .Columns("BackupMode").Visible = False
            If .Columns.Contains("FFT") Then .Columns("FFT").Visible = False
            If .Columns.Contains("XO") Then .Columns("XO").Visible = False
            If .Columns.Contains("XN") Then .Columns("XN").Visible = False
            If .Columns.Contains("XC") Then .Columns("XC").Visible = False
            If .Columns.Contains("XX") Then .Columns("XX").Visible = False
            If .Columns.Contains("NP") Then .Columns("NP").Visible = False
            If .Columns.Contains("TEE") Then .Columns("TEE").Visible = False
            If .Columns.Contains("GuardarLog") Then .Columns("GuardarLog").Visible = False
            If .Columns.Contains("MultiHilo") Then .Columns("MultiHilo").Visible = False
            If .Columns.Contains("CopiarSeguridad") Then .Columns("CopiarSeguridad").Visible = False
            If .Columns.Contains("FijarFechas") Then .Columns("FijarFechas").Visible = False
            If .Columns.Contains("SinProgreso") Then .Columns("SinProgreso").Visible = False
            If .Columns.Contains("UsarCredencialesUNC") Then .Columns("UsarCredencialesUNC").Visible = False
            If .Columns.Contains("UNCUsuario") Then .Columns("UNCUsuario").Visible = False
            If .Columns.Contains("UNCPassword") Then .Columns("UNCPassword").Visible = False

        End With
    End Sub
    Private Sub AjustarGridProgramador()
        If dgvProgramador Is Nothing OrElse dgvProgramador.Columns.Count = 0 Then Exit Sub
        With dgvProgramador
            ' Fixed widths by property name; a name with no matching column is skipped by the
            ' Contains checks.
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
            If .Columns.Contains("Nombre") Then .Columns("Nombre").Width = 95
            If .Columns.Contains("Perfil") Then .Columns("Perfil").Width = 75
            If .Columns.Contains("Tipo") Then .Columns("Tipo").Width = 70
            If .Columns.Contains("FechaHora") Then .Columns("FechaHora").Width = 105
            If .Columns.Contains("IntervaloMinutos") Then .Columns("IntervaloMinutos").Width = 65
            If .Columns.Contains("DiaSemana") Then .Columns("DiaSemana").Width = 60
            If .Columns.Contains("Activa") Then .Columns("Activa").Width = 50
            If .Columns.Contains("UltimaEjecucion") Then .Columns("UltimaEjecucion").Width = 105

            ' The next-run column is unbound and added only once, because its value is computed
            ' rather than stored in TareaProgramada. ActualizarColumnaProximaEjecucion fills its
            ' cells.
            If Not .Columns.Contains("ProximaEjecucion") Then
                Dim col As New DataGridViewTextBoxColumn()
                col.Name = "ProximaEjecucion"
                col.HeaderText = "Next run"
                col.Width = 120
                .Columns.Add(col)
            End If
        End With
        ActualizarColumnaProximaEjecucion()
    End Sub
    Private Sub ActualizarColumnaProximaEjecucion()
        If dgvProgramador Is Nothing Then Exit Sub
        If Not dgvProgramador.Columns.Contains("ProximaEjecucion") Then Exit Sub
        ' Unbound cell values are not kept in the task, so this loop runs after each task change
        ' and after each timer tick. A task whose Tipo matches no case gets DateTime.MinValue and
        ' shows "-".
        For Each row As DataGridViewRow In dgvProgramador.Rows
            If row.DataBoundItem Is Nothing Then Continue For
            Dim tarea As TareaProgramada = TryCast(row.DataBoundItem, TareaProgramada)
            If tarea IsNot Nothing Then
                Dim proxima As DateTime = ObtenerProximaEjecucion(tarea)
                If proxima = DateTime.MinValue Then
                    row.Cells("ProximaEjecucion").Value = "-"
                Else
                    ' Shown in the same day/month/year hour:minute form as the date picker.
                    row.Cells("ProximaEjecucion").Value = proxima.ToString("dd/MM/yyyy HH:mm")
                End If
            End If
        Next
    End Sub

    Private Sub dgvHistorial_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If dgvHistorial.Columns.Count = 0 Then Exit Sub
        If Not dgvHistorial.Columns.Contains("ExitCode") Then Exit Sub
        ' Header cells arrive with row index -1 and are skipped.
        If e.RowIndex < 0 Then Exit Sub

        Dim row As DataGridViewRow = dgvHistorial.Rows(e.RowIndex)
        Dim exitCodeValue As Object = row.Cells("ExitCode").Value
        If exitCodeValue Is Nothing Then Exit Sub

        Dim codigo As Integer
        ' Colors the whole row from its exit code. 8 or more gets the error tones, 1 to 7 the
        ' success tones, and 0 or the -1 written for a cancelled run gets plain white and black. A
        ' value that is not a number leaves the row style unchanged.
        If Integer.TryParse(exitCodeValue.ToString(), codigo) Then
            If codigo >= 8 Then
                row.DefaultCellStyle.BackColor = Color.FromArgb(254, 242, 242)
                row.DefaultCellStyle.ForeColor = Color.FromArgb(153, 27, 27)
            ElseIf codigo > 0 Then
                row.DefaultCellStyle.BackColor = Color.FromArgb(240, 253, 244)
                row.DefaultCellStyle.ForeColor = Color.FromArgb(22, 101, 52)
            Else
                row.DefaultCellStyle.BackColor = Color.White
                row.DefaultCellStyle.ForeColor = Color.Black
            End If
        End If
    End Sub

    Private Sub dgvCola_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If dgvCola.Columns.Count = 0 Then Exit Sub
        If Not dgvCola.Columns.Contains("Estado") Then Exit Sub
        If e.RowIndex < 0 Then Exit Sub

        Dim row As DataGridViewRow = dgvCola.Rows(e.RowIndex)
        Dim estadoValue As Object = row.Cells("Estado").Value
        If estadoValue Is Nothing Then Exit Sub

        ' Compared in upper case, and both the Spanish and the English state words match, so rows
        ' written with either keep their color. Pending and Cancelled rows fall to the plain case.
        Select Case estadoValue.ToString().ToUpperInvariant()
            Case "COMPLETADO", "COMPLETED"
                row.DefaultCellStyle.BackColor = Color.FromArgb(240, 253, 244)
                row.DefaultCellStyle.ForeColor = Color.FromArgb(22, 101, 52)
            Case "ERROR"
                row.DefaultCellStyle.BackColor = Color.FromArgb(254, 242, 242)
                row.DefaultCellStyle.ForeColor = Color.FromArgb(153, 27, 27)
            Case "EJECUTANDO", "RUNNING"
                row.DefaultCellStyle.BackColor = Color.FromArgb(245, 243, 255)
                row.DefaultCellStyle.ForeColor = Color.FromArgb(88, 52, 153)
            Case Else
                row.DefaultCellStyle.BackColor = Color.White
                row.DefaultCellStyle.ForeColor = Color.Black
        End Select
    End Sub

    Private Sub CargarListaPerfiles()
        cmbPerfiles.Items.Clear()
        ' GetPerfilFolder creates the folder when it is missing, so GetFiles does not fail on
        ' first start. Names are listed in the order GetFiles returns them, and the first one is
        ' selected.
        Dim archivos() As String = Directory.GetFiles(GetPerfilFolder(), "*.json")
        For Each archivo As String In archivos
            cmbPerfiles.Items.Add(Path.GetFileNameWithoutExtension(archivo))
        Next
        If cmbPerfiles.Items.Count > 0 Then cmbPerfiles.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Called after every profile save and delete, so the scheduler can only pick profiles whose
    ''' file exists at that moment.
    ''' </summary>
    Private Sub ActualizarPerfilesProgramador()
        If cmbPerfilProgramacion Is Nothing Then Exit Sub
        cmbPerfilProgramacion.Items.Clear()
        Dim archivos() As String = Directory.GetFiles(GetPerfilFolder(), "*.json")
        For Each archivo As String In archivos
            cmbPerfilProgramacion.Items.Add(Path.GetFileNameWithoutExtension(archivo))
        Next
        If cmbPerfilProgramacion.Items.Count > 0 Then cmbPerfilProgramacion.SelectedIndex = 0
    End Sub

    Private Sub cmbTipoProgramacion_SelectedIndexChanged(sender As Object, e As EventArgs)
        If cmbTipoProgramacion Is Nothing Then Exit Sub
        ' Only changes which inputs are enabled. Weekly enables the day and Every X minutes
        ' enables the interval, while the date stays enabled for all four types. The handler is
        ' also called directly with a Nothing sender.
        Dim tipo As String = cmbTipoProgramacion.Text
        dtpProgramacion.Enabled = True
        nudIntervaloProgramacion.Enabled = False
        cmbDiaSemana.Enabled = False
        Select Case tipo
            Case "Once"
                dtpProgramacion.CustomFormat = "dd/MM/yyyy HH:mm"
            Case "Daily"
                dtpProgramacion.CustomFormat = "dd/MM/yyyy HH:mm"
            Case "Weekly"
                dtpProgramacion.CustomFormat = "dd/MM/yyyy HH:mm"
                cmbDiaSemana.Enabled = True
            Case "Every X minutes"
                dtpProgramacion.CustomFormat = "dd/MM/yyyy HH:mm"
                nudIntervaloProgramacion.Enabled = True
        End Select
    End Sub

    Private Sub CargarProgramador()
        Try
            Dim rutaArchivo As String = Path.Combine(Application.StartupPath, PROGRAMADOR_FILE)
            ' A missing file starts an empty list. The Catch turns an unreadable or malformed file
            ' into an empty list too, without any message.
            If File.Exists(rutaArchivo) Then
                Using fs As New FileStream(rutaArchivo, FileMode.Open)
                    Dim ser As New DataContractJsonSerializer(GetType(List(Of TareaProgramada)))
                    Dim lista As List(Of TareaProgramada) = DirectCast(ser.ReadObject(fs), List(Of TareaProgramada))
                    tareasProgramadas = New BindingList(Of TareaProgramada)(lista)
                End Using
            Else
                tareasProgramadas = New BindingList(Of TareaProgramada)()
            End If
        Catch
            tareasProgramadas = New BindingList(Of TareaProgramada)()
        End Try
        If dgvProgramador IsNot Nothing Then
            ' The list object was replaced above, so the grid is detached and bound to the new
            ' list. A plain Refresh would keep showing the old one.
            dgvProgramador.DataSource = Nothing
            dgvProgramador.DataSource = tareasProgramadas
            AjustarGridProgramador()
            ActualizarColumnaProximaEjecucion()
            dgvProgramador.Refresh()
        End If
    End Sub

    Private Sub GuardarProgramador()
        Try
            Dim rutaArchivo As String = Path.Combine(Application.StartupPath, PROGRAMADOR_FILE)

            ' FileMode.Create truncates the file, and the whole list is written as a snapshot
            ' taken by ToList. A write failure reaches only the log.
            Using fs As New FileStream(rutaArchivo, FileMode.Create)
                Dim ser As New DataContractJsonSerializer(GetType(List(Of TareaProgramada)))
                ser.WriteObject(fs, tareasProgramadas.ToList())
            End Using
        Catch ex As Exception
            AppendLog("ERROR saving scheduler: " & ex.Message)
        End Try
    End Sub

    Private Sub btnAñadirTarea_Click(sender As Object, e As EventArgs)
        If cmbPerfilProgramacion.SelectedItem Is Nothing Then
            MessageBox.Show("Select a profile.")
            Exit Sub
        End If

        Dim nombreTarea As String = txtNombreTarea.Text.Trim()
        ' A blank name becomes "Task " followed by the current time in yyyyMMdd_HHmmss form.
        If nombreTarea = "" Then nombreTarea = "Task " & DateTime.Now.ToString("yyyyMMdd_HHmmss")

        ' With no recorded run, an Every X minutes task is first due at its FechaHora, and a
        ' Weekly task stays due on a passed slot until it runs.
        Dim tarea As New TareaProgramada() With {
            .Nombre = nombreTarea,
            .Perfil = cmbPerfilProgramacion.SelectedItem.ToString(),
            .Tipo = cmbTipoProgramacion.Text,
            .FechaHora = dtpProgramacion.Value,
            .IntervaloMinutos = Convert.ToInt32(nudIntervaloProgramacion.Value),
            .DiaSemana = cmbDiaSemana.SelectedIndex,
            .Activa = chkTareaActiva.Checked,
            .UltimaEjecucion = Nothing
        }
        ActualizarColumnaProximaEjecucion()
        tareasProgramadas.Add(tarea)
        GuardarProgramador()
        ' The new task's next-run cell is filled here, because AjustarGridProgramador ends by
        ' calling ActualizarColumnaProximaEjecucion after the Add.
        AjustarGridProgramador()
        dgvProgramador.Refresh()
        LimpiarEditorTarea()
    End Sub

    Private Sub dgvProgramador_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 Then Exit Sub
        If dgvProgramador.CurrentRow Is Nothing Then Exit Sub

        Dim tarea As TareaProgramada = TryCast(dgvProgramador.CurrentRow.DataBoundItem, TareaProgramada)
        If tarea Is Nothing Then Exit Sub

        ' The grid row index equals the task's position in tareasProgramadas. The grid is bound
        ' straight to the list, and a plain BindingList offers no sorting that could reorder the
        ' rows.
        indiceTareaEditando = e.RowIndex
        txtNombreTarea.Text = tarea.Nombre
        ' If the task's profile file was deleted, the combo keeps its current selection, and
        ' saving the edit stores that profile instead.
        If cmbPerfilProgramacion.Items.Contains(tarea.Perfil) Then
            cmbPerfilProgramacion.SelectedItem = tarea.Perfil
        End If
        cmbTipoProgramacion.Text = tarea.Tipo
        dtpProgramacion.Value = tarea.FechaHora
        ' Stored values are clamped into the editors' ranges, since the Value and SelectedIndex
        ' setters reject values outside them. Example: an interval of 0 read from the JSON shows
        ' as 1, and a day of 9 shows as Sunday.
        nudIntervaloProgramacion.Value = Math.Max(nudIntervaloProgramacion.Minimum, Math.Min(nudIntervaloProgramacion.Maximum, tarea.IntervaloMinutos))
        cmbDiaSemana.SelectedIndex = Math.Max(0, Math.Min(6, tarea.DiaSemana))
        chkTareaActiva.Checked = tarea.Activa
        ' Setting Text fires the type handler only when the index actually changes, so it is
        ' called directly to cover the unchanged case.
        cmbTipoProgramacion_SelectedIndexChanged(Nothing, EventArgs.Empty)

        btnGuardarCambiosTarea.Enabled = True
        btnCancelarEdicionTarea.Enabled = True
        ' Add is disabled while editing, so the editor's values go to the existing task rather
        ' than to a new one.
        btnAñadirTarea.Enabled = False
    End Sub
    Private Sub btnEliminarTarea_Click(sender As Object, e As EventArgs)

        If dgvProgramador Is Nothing OrElse dgvProgramador.CurrentRow Is Nothing Then Exit Sub

        Dim tarea As TareaProgramada = TryCast(dgvProgramador.CurrentRow.DataBoundItem, TareaProgramada)
        If tarea Is Nothing Then Exit Sub
        ' The position is taken before Remove, because afterwards IndexOf would return -1 and
        ' could not be compared with the editing index.
        Dim indice As Integer = tareasProgramadas.IndexOf(tarea)
        tareasProgramadas.Remove(tarea)
        ' An open edit keeps pointing at its own task: the index moves down when an earlier task
        ' goes, and deleting the task being edited ends the edit.
        If indice = indiceTareaEditando Then
            LimpiarEditorTarea()
        ElseIf indice < indiceTareaEditando Then
            indiceTareaEditando -= 1
        End If
        ' Saved and redrawn after the removal, so the file and the next-run cells match the list.
        GuardarProgramador()
        AjustarGridProgramador()
        ActualizarColumnaProximaEjecucion()
    End Sub

    Private Sub btnActivarDesactivarTarea_Click(sender As Object, e As EventArgs)

        If dgvProgramador Is Nothing OrElse dgvProgramador.CurrentRow Is Nothing Then Exit Sub

        Dim tarea As TareaProgramada = TryCast(dgvProgramador.CurrentRow.DataBoundItem, TareaProgramada)
        If tarea Is Nothing Then Exit Sub
        ' The timer skips inactive tasks, but their next-run cell is still computed and shown.
        tarea.Activa = Not tarea.Activa
        AjustarGridProgramador()
        dgvProgramador.Refresh()
        GuardarProgramador()
        ActualizarColumnaProximaEjecucion()
    End Sub

    Private Async Sub btnEjecutarTarea_Click(sender As Object, e As EventArgs)
        If dgvProgramador Is Nothing OrElse dgvProgramador.CurrentRow Is Nothing Then Exit Sub
        Dim tarea As TareaProgramada = TryCast(dgvProgramador.CurrentRow.DataBoundItem, TareaProgramada)
        If tarea Is Nothing Then Exit Sub
        ' Passing True marks the run as manual, so a Once task is not deactivated by it and stays
        ' under the timer's control.
        Await EjecutarTareaProgramadaAsync(tarea, True)
    End Sub

    Private Async Sub programadorTimer_Tick(sender As Object, e As EventArgs)
        If programadorEnEjecucion Then Exit Sub
        programadorEnEjecucion = True

        Try
            ' Walks a copy of the list, because each Await lets the user add or delete tasks in
            ' between. Due tasks run one after another in list order, each waiting for the
            ' previous copy to finish.
            For Each tarea As TareaProgramada In tareasProgramadas.ToList()
                If Not tarea.Activa Then Continue For
                Dim proxima As DateTime = ObtenerProximaEjecucion(tarea)
                ' MinValue marks an unknown type, which never runs. Example: an Every X minutes
                ' task with a 60-minute interval whose last run ended at 10:05 becomes due at
                ' 11:05 and starts on the first tick at or after that moment.
                If proxima <> DateTime.MinValue AndAlso DateTime.Now >= proxima Then
                    Await EjecutarTareaProgramadaAsync(tarea, False)
                End If
            Next
            ' Recomputed after the runs, because each recorded UltimaEjecucion moves the next run.
            ActualizarColumnaProximaEjecucion()

        Finally
            programadorEnEjecucion = False
        End Try
    End Sub

    Private Async Function EjecutarTareaProgramadaAsync(tarea As TareaProgramada, manual As Boolean) As Task
        Try
            ' The profile is reloaded from its file at every run, so later edits to a profile
            ' apply to every task that names it. The job built from it is not added to the queue
            ' grid.
            Dim path As String = GetPerfilPath(tarea.Perfil)
            If Not File.Exists(path) Then
                AppendLog("ERROR: Scheduled task profile does not exist: " & tarea.Perfil)
                Exit Function
            End If

            Dim perfil As RobocopyPerfil = CargarPerfil(path)
            Dim trabajo As ColaTrabajoItem = CrearTrabajoDesdePerfil(perfil)

            AppendLog("==== SCHEDULED TASK START: " & tarea.Nombre & " ====")
            ' EjecutarRobocopyAsync reports its own failures in the log and history and returns
            ' normally. The lines below therefore run whether the copy succeeded, failed or was
            ' cancelled.
            Await EjecutarRobocopyAsync(False, trabajo)
            AppendLog("==== SCHEDULED TASK END: " & tarea.Nombre & " ====")

            ' The recorded time is when the copy ended. Daily compares it with today's slot, and
            ' Every X minutes counts its interval from it. Example: a 60-minute task started at
            ' 10:00 that takes 5 minutes is next due at 11:05.
            tarea.UltimaEjecucion = DateTime.Now
            ' Only a timer-driven run ends a Once task. ObtenerProximaEjecucion keeps returning
            ' its FechaHora, so deactivation is what keeps the timer from running it on every
            ' later tick.
            If tarea.Tipo = "Once" AndAlso Not manual Then
                tarea.Activa = False
            End If
            AjustarGridProgramador()
            dgvProgramador.Refresh()
            GuardarProgramador()
            ActualizarColumnaProximaEjecucion()

        Catch ex As Exception
            AppendLog("ERROR scheduled task: " & ex.Message)
        End Try
    End Function

    Private Function ObtenerProximaEjecucion(tarea As TareaProgramada) As DateTime
        Dim ahora As DateTime = DateTime.Now
        Select Case tarea.Tipo

            ' The fixed date and time, whether or not the task has already run.
            Case "Once"
                Return tarea.FechaHora
            Case "Daily"
                ' Today's date at the task's hour and minute, which stays due once that moment is
                ' reached. Example: slot 02:30 gives today 02:30 at 01:00, and still today 02:30
                ' at 03:00 while no run is recorded today at or after it.
                Dim proxima As New DateTime(ahora.Year, ahora.Month, ahora.Day, tarea.FechaHora.Hour, tarea.FechaHora.Minute, 0)

                ' A run recorded today at or after today's slot yields tomorrow's slot.
                ' Example: slot 02:30 and last run today at 02:31 give tomorrow 02:30.
                If tarea.UltimaEjecucion.HasValue Then
                    Dim ultima As DateTime = tarea.UltimaEjecucion.Value
                    If ultima.Date = proxima.Date AndAlso ultima >= proxima Then
                        proxima = proxima.AddDays(1)
                    End If
                End If
                Return proxima

            Case "Weekly"
                Dim diaObjetivo As Integer = tarea.DiaSemana
                ' DayOfWeek counts Sunday as 0, and adding 6 modulo 7 shifts that to the Monday =
                ' 0 numbering of cmbDiaSemana. Example: Wednesday is 3, giving (3 + 6) mod 7 = 2,
                ' and Sunday gives 6.
                Dim diaActual As Integer = (CInt(ahora.DayOfWeek) + 6) Mod 7
                Dim diferencia As Integer = diaObjetivo - diaActual
                ' Days ahead to the target weekday, from 0 to 6. Example: Wednesday (2) aiming at
                ' Monday (0) gives -2, which becomes 5, the following Monday. Aiming at Friday (4)
                ' gives 2.
                If diferencia < 0 Then diferencia += 7
                Dim proxima As DateTime = ahora.Date.AddDays(diferencia)
                proxima = New DateTime(proxima.Year, proxima.Month, proxima.Day, tarea.FechaHora.Hour, tarea.FechaHora.Minute, 0)
                ' On the target weekday the slot stays due once passed, and moves a full week ahead
                ' only once a run at or after it is recorded.
                If proxima <= ahora AndAlso tarea.UltimaEjecucion.HasValue AndAlso tarea.UltimaEjecucion.Value >= proxima Then proxima = proxima.AddDays(7)
                Return proxima

            Case "Every X minutes"

                ' A task that never ran is due at its FechaHora, so one with a past date runs on
                ' the next tick. After that, each recorded run sets the next due time.
                If Not tarea.UltimaEjecucion.HasValue Then
                    Return tarea.FechaHora
                End If
                Return tarea.UltimaEjecucion.Value.AddMinutes(tarea.IntervaloMinutos)
            ' Any other Tipo string, including one from a hand-edited JSON file, yields MinValue:
            ' the task is never due and shows as "-".
            Case Else
                Return DateTime.MinValue
        End Select
    End Function

    Private Function CrearTrabajoDesdePerfil(perfil As RobocopyPerfil) As ColaTrabajoItem
        ' Every setting is copied, including the UNC user and the password that CargarPerfil
        ' unprotected. The job is not added to colaTrabajos, so its state and results exist only
        ' in this object and in the history.
        Return New ColaTrabajoItem() With {
            .Origen = perfil.Origen,
            .Destino = perfil.Destino,
            .Filtro = perfil.Filtro,
            .RutaLog = perfil.RutaLog,
            .ExcluirArchivos = perfil.ExcluirArchivos,
            .ExcluirCarpetas = perfil.ExcluirCarpetas,
            .Reintentos = perfil.Reintentos,
            .Espera = perfil.Espera,
            .Hilos = perfil.Hilos,
            .Subdirectorios = perfil.Subdirectorios,
            .IncluyeVacios = perfil.IncluyeVacios,
            .ModoEspejo = perfil.ModoEspejo,
            .Reiniciable = perfil.Reiniciable,
            .BackupMode = perfil.BackupMode,
            .FFT = perfil.FFT,
            .XO = perfil.XO,
            .XN = perfil.XN,
            .XC = perfil.XC,
            .XX = perfil.XX,
            .NP = perfil.NP,
            .TEE = perfil.TEE,
            .GuardarLog = perfil.GuardarLog,
            .MultiHilo = perfil.MultiHilo,
            .CopiarSeguridad = perfil.CopiarSeguridad,
            .FijarFechas = perfil.FijarFechas,
            .SinProgreso = perfil.SinProgreso,
            .UsarCredencialesUNC = perfil.UsarCredencialesUNC,
            .UNCUsuario = perfil.UNCUsuario,
            .UNCPassword = perfil.UNCPassword,
            .Estado = "Scheduled",
            .ExitCode = "-",
            .Resumen = "-"
        }
    End Function

    Private Sub AlternarLog()
        If splitCentral Is Nothing Then Exit Sub
        If splitCentral.Height <= 0 Then Exit Sub

        If Not logMaximizado Then

            ' The current distance is saved before collapsing, so restoring returns to the
            ' previous layout. The minimum drops to 0 because 8 is below the normal 85.
            splitCentralDistanciaAnterior = splitCentral.SplitterDistance
            splitCentral.Panel1MinSize = 0
            splitCentral.SplitterDistance = 8
            btnToggleLog.Text = "Restore log"
            logMaximizado = True
        Else
            splitCentral.Panel1MinSize = 85
            ' Restores the saved distance, never less than the 85-pixel minimum just set back.
            ' Example: a saved 90 comes back as 90.
            splitCentral.SplitterDistance = Math.Max(85, splitCentralDistanciaAnterior)
            btnToggleLog.Text = "Maximize log"
            logMaximizado = False
        End If
    End Sub

    Private Function GetPerfilFolder() As String
        Dim folder As String = Path.Combine(Application.StartupPath, PERFIL_FOLDER)
        ' Created on demand at every call, so each profile read or write can assume the folder
        ' exists.
        If Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)
        Return folder
    End Function

    Private Function GetPerfilPath(nombre As String) As String
        ' Surrounding spaces are trimmed and ".json" is appended. Example: "Nightly " maps to
        ' PerfilesRobocopy\Nightly.json under the startup folder.
        Return Path.Combine(GetPerfilFolder(), nombre.Trim() & ".json")
    End Function

    Private Sub btnOrigen_Click(sender As Object, e As EventArgs)
        Using dlg As New FolderBrowserDialog()
            ' The dialog opens at the current path only when that folder exists; otherwise it
            ' starts at its own default.
            If Directory.Exists(txtOrigen.Text) Then dlg.SelectedPath = txtOrigen.Text
            If dlg.ShowDialog() = DialogResult.OK Then txtOrigen.Text = dlg.SelectedPath
        End Using
    End Sub

    Private Sub btnDestino_Click(sender As Object, e As EventArgs)
        Using dlg As New FolderBrowserDialog()
            If Directory.Exists(txtDestino.Text) Then dlg.SelectedPath = txtDestino.Text
            If dlg.ShowDialog() = DialogResult.OK Then txtDestino.Text = dlg.SelectedPath
        End Using
    End Sub

    Private Sub btnCancelar_Click(sender As Object, e As EventArgs)
        ' The flag is set before Kill, so when the awaiting run sees the process end it records a
        ' cancellation instead of the exit code, and the queue loop stops before its next job.
        ' Errors from Kill, such as the process exiting in between, are ignored.
        cancelRequested = True
        Try
            If roboProcess IsNot Nothing AndAlso Not roboProcess.HasExited Then roboProcess.Kill()
        Catch
        End Try

        ' Shown at once; the run itself later replaces it with "Cancelled by user".
        lblEstado.Text = "Cancelled"
        lblEstado.ForeColor = Color.FromArgb(185, 28, 28)
    End Sub

    Private Sub btnLimpiarLog_Click(sender As Object, e As EventArgs)
        ' Clearing the log also removes the text that ParsearResumen reads, so the summary label
        ' is reset with it.
        txtLog.Clear()
        lblResumen.Text = "Summary: -"
    End Sub

    Private Sub btnGuardarComando_Click(sender As Object, e As EventArgs)
        ' Only shows the command built from the screen. Runs build their arguments again and
        ' overwrite this box, so editing it does not change what robocopy receives.
        txtComando.Text = ConstruirComando(False, Nothing)
    End Sub

    Private Function ConstruirArgumentos(simulacion As Boolean, trabajo As ColaTrabajoItem) As String
        ' Each value comes from the screen when trabajo is Nothing and from the job otherwise.
        ' Screen text is trimmed here. Job values were trimmed when the job was added, or come
        ' from the profile as it was saved.
        Dim origen As String = If(trabajo Is Nothing, txtOrigen.Text.Trim(), trabajo.Origen)
        Dim destino As String = If(trabajo Is Nothing, txtDestino.Text.Trim(), trabajo.Destino)
        Dim filtro As String = If(trabajo Is Nothing, txtFiltro.Text.Trim(), trabajo.Filtro)
        Dim excluirArchivos As String = If(trabajo Is Nothing, txtExcluirArchivos.Text, trabajo.ExcluirArchivos)
        Dim excluirCarpetas As String = If(trabajo Is Nothing, txtExcluirCarpetas.Text, trabajo.ExcluirCarpetas)

        If String.IsNullOrWhiteSpace(origen) OrElse String.IsNullOrWhiteSpace(destino) Then
            ' Raised before any argument is built; each caller reports it through its own Catch.
            Throw New Exception("You must specify source and destination.")
        End If

        Dim sb As New StringBuilder()
        ' Example with the start-up defaults: "C:\Origen" "D:\Destino" *.* /S /E /R:1 /W:1 /Z /TEE
        ' /MT:16 /DCOPY:T, then a /LOG+ switch naming robocopy.log in the startup folder.
        sb.Append(Quote(origen) & " " & Quote(destino))
        ' The filter is added unquoted, so several patterns separated by spaces, such as *.pdf
        ' *.txt, reach robocopy as separate file arguments. A blank filter becomes *.*.
        sb.Append(" " & If(String.IsNullOrWhiteSpace(filtro), "*.*", filtro))

        Dim modoEspejo As Boolean = If(trabajo Is Nothing, chkModoEspejo.Checked, trabajo.ModoEspejo)
        ' Mirror mode takes the place of /S and /E, which are left out whatever their boxes say.
        If modoEspejo Then
            sb.Append(" /MIR")
        Else
            If If(trabajo Is Nothing, chkSubdirectorios.Checked, trabajo.Subdirectorios) Then sb.Append(" /S")
            If If(trabajo Is Nothing, chkIncluyeVacios.Checked, trabajo.IncluyeVacios) Then sb.Append(" /E")
        End If

        ' Retries and wait are always written, even when they are 0.
        sb.Append(" /R:" & If(trabajo Is Nothing, nudReintentos.Value.ToString(), trabajo.Reintentos.ToString()))
        sb.Append(" /W:" & If(trabajo Is Nothing, nudEspera.Value.ToString(), trabajo.Espera.ToString()))

        If If(trabajo Is Nothing, chkReiniciable.Checked, trabajo.Reiniciable) Then sb.Append(" /Z")
        If If(trabajo Is Nothing, chkBackupMode.Checked, trabajo.BackupMode) Then sb.Append(" /B")
        If If(trabajo Is Nothing, chkFFT.Checked, trabajo.FFT) Then sb.Append(" /FFT")
        If If(trabajo Is Nothing, chkXO.Checked, trabajo.XO) Then sb.Append(" /XO")
        If If(trabajo Is Nothing, chkXN.Checked, trabajo.XN) Then sb.Append(" /XN")
        If If(trabajo Is Nothing, chkXC.Checked, trabajo.XC) Then sb.Append(" /XC")
        If If(trabajo Is Nothing, chkXX.Checked, trabajo.XX) Then sb.Append(" /XX")
        If If(trabajo Is Nothing, chkNP.Checked, trabajo.NP) Then sb.Append(" /NP")
        If If(trabajo Is Nothing, chkTEE.Checked, trabajo.TEE) Then sb.Append(" /TEE")
        ' The thread count is written only with Multithread on; otherwise the Threads box has no
        ' effect.
        If If(trabajo Is Nothing, chkMultiHilo.Checked, trabajo.MultiHilo) Then sb.Append(" /MT:" & If(trabajo Is Nothing, nudHilos.Value.ToString(), trabajo.Hilos.ToString()))
        If If(trabajo Is Nothing, chkCopiarSeguridad.Checked, trabajo.CopiarSeguridad) Then sb.Append(" /COPY:DATSOU")
        If If(trabajo Is Nothing, chkFijarFechas.Checked, trabajo.FijarFechas) Then sb.Append(" /DCOPY:T")
        If If(trabajo Is Nothing, chkSinProgreso.Checked, trabajo.SinProgreso) Then sb.Append(" /NFL /NDL")
        ' /L makes robocopy list what it would do without copying. Only the Simulate button passes
        ' True.
        If simulacion Then sb.Append(" /L")

        ' Exclusions follow the switches, and an empty list adds nothing.
        AñadirExclusiones(sb, excluirArchivos, excluirCarpetas)

        Dim guardarLog As Boolean = If(trabajo Is Nothing, chkLog.Checked, trabajo.GuardarLog)
        Dim rutaLog As String = If(trabajo Is Nothing, txtRutaLog.Text.Trim(), trabajo.RutaLog)

        ' /LOG+ appends to the log file instead of overwriting it. With Save log off or a blank
        ' path, no log switch is written.
        If guardarLog AndAlso Not String.IsNullOrWhiteSpace(rutaLog) Then
            sb.Append(" /LOG+:""" & rutaLog & """")
        End If

        Return sb.ToString()
    End Function

    Private Function ConstruirComando(simulacion As Boolean, trabajo As ColaTrabajoItem) As String
        ' "robocopy " is prepended only for display and the BAT export. The process itself starts
        ' robocopy.exe with ConstruirArgumentos directly.
        Return "robocopy " & ConstruirArgumentos(simulacion, trabajo)
    End Function

    Private Sub AñadirExclusiones(sb As StringBuilder, excluirArchivos As String, excluirCarpetas As String)
        Dim archivos As List(Of String) = ParseLista(excluirArchivos)
        Dim carpetas As List(Of String) = ParseLista(excluirCarpetas)

        ' /XF and /XD appear only when their lists have entries, and each item is quoted on its
        ' own. Example: "*.tmp; *.bak" gives /XF "*.tmp" "*.bak".
        If archivos.Count > 0 Then
            sb.Append(" /XF")
            For Each item In archivos
                sb.Append(" " & Quote(item))
            Next
        End If

        If carpetas.Count > 0 Then
            sb.Append(" /XD")
            For Each item In carpetas
                sb.Append(" " & Quote(item))
            Next
        End If
    End Sub

    Private Function ParseLista(texto As String) As List(Of String)
        Dim resultado As New List(Of String)()
        If String.IsNullOrWhiteSpace(texto) Then Return resultado

        ' A CR LF line break also separates items, and blank items are dropped. Example:
        ' "temp;;bin ;" gives temp and bin.
        Dim partes As String() = texto.Replace(Environment.NewLine, ";").Split(";"c)
        For Each parte In partes
            Dim limpio As String = parte.Trim()
            If limpio <> "" Then resultado.Add(limpio)
        Next

        Return resultado
    End Function

    Private Function DebeUsarUNC(trabajo As ColaTrabajoItem) As Boolean
        ' Same rule as every other setting: the checkbox for screen runs, the job's own flag for
        ' queued and scheduled runs.
        Return If(trabajo Is Nothing, chkUsarCredencialesUNC.Checked, trabajo.UsarCredencialesUNC)
    End Function

    Private Function ExtraerRaizUNC(ruta As String) As String
        Try
            ' Example: "\\server\share\dir" trims to "server\share\dir" and yields
            ' "\\server\share". "\\server" alone has one part and gives "". The Catch covers a
            ' Nothing path.
            Dim partes As String() = ruta.Trim("\"c).Split("\"c)
            If partes.Length >= 2 Then
                Return "\\" & partes(0) & "\" & partes(1)
            End If
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Removes embedded double quotes rather than escaping them, so the value always stays one
    ''' quoted argument. A password containing a quote is sent without that character. Backslashes
    ''' that end the value are doubled, so they cannot escape the closing quote: C:\ gives "C:\\".
    ''' </summary>
    Private Function Quote(valor As String) As String
        Dim limpio As String = valor.Replace("""", "")
        Return """" & limpio & New String("\"c, limpio.Length - limpio.TrimEnd("\"c).Length) & """"
    End Function

    Private Sub AñadirHistorial(simulacion As Boolean, code As Integer, resumen As String, origen As String, destino As String)
        ' History rows are inserted at the top, so index 0 is always the latest run. The date is
        ' year-first text, which also sorts correctly as text.
        historial.Insert(0, New HistorialItem() With {
            .Fecha = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"),
            .Origen = origen,
            .Destino = destino,
            .Simulacion = If(simulacion, "Yes", "No"),
            .ExitCode = code.ToString(),
            .Resumen = resumen
        })
        AjustarGridHistorial()
    End Sub

    Private Function ParsearResumen(log As String) As String
        Dim copiados As String = BuscarValorResumen(log, "Copied")
        Dim omitidos As String = BuscarValorResumen(log, "Skipped")
        Dim fallidos As String = BuscarValorResumen(log, "Failed")
        Dim extras As String = BuscarValorResumen(log, "Extras")

        ' The summary is reported as unparsed only when all four lookups find nothing. Otherwise
        ' ValorSeguro shows any single missing value as 0.
        If copiados = "" AndAlso omitidos = "" AndAlso fallidos = "" AndAlso extras = "" Then
            Return "The summary could not be parsed automatically"
        End If

        ' Example result for a run that copied 10 of 12 files: "Copied=10 | Skipped=2 | Failed=0 |
        ' Extras=0".
        Return "Copied=" & ValorSeguro(copiados) & " | Skipped=" & ValorSeguro(omitidos) & " | Failed=" & ValorSeguro(fallidos) & " | Extras=" & ValorSeguro(extras)
    End Function

    ''' <summary>
    ''' Returns the first word after the first colon of the first line starting with the key and ":"
    ''' or " :", ignoring case, once the "[HH:mm:ss]" that AppendLog adds is passed. Example:
    ''' "[10:00:00] Copied : 12 files" gives "12". Robocopy's own summary is a table instead: the
    ''' key's column of the "Total Copied Skipped Mismatch FAILED Extras" header is read in the
    ''' "Files :" row below it. No matching line gives "".
    ''' </summary>
    Private Function BuscarValorResumen(log As String, clave As String) As String
        Dim columna As Integer = -1
        Using sr As New StringReader(log)
            Dim linea As String = sr.ReadLine()
            Do While linea IsNot Nothing
                ' A line starting with "[" is cut after its first "]". If the line has no "]",
                ' IndexOf gives -1 and Substring(0) keeps the whole line.
                Dim t As String = If(linea.StartsWith("["), linea.Substring(linea.IndexOf("]") + 1), linea).Trim()
                If t.StartsWith(clave & " :", StringComparison.OrdinalIgnoreCase) OrElse t.StartsWith(clave & ":", StringComparison.OrdinalIgnoreCase) Then
                    Dim partes As String() = t.Split(":"c)
                    If partes.Length >= 2 Then
                        Return partes(1).Trim().Split(" "c)(0).Trim()
                    End If
                End If
                Dim palabras As String() = t.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                ' Header row example: "Total Copied Skipped Mismatch FAILED Extras" splits into
                ' six words, with Copied at index 1 and, ignoring case, Failed at index 4. Each
                ' later "Total" header replaces the column found before.
                If palabras.Length > 0 AndAlso palabras(0) = "Total" Then columna = Array.FindIndex(palabras, Function(p) p.Equals(clave, StringComparison.OrdinalIgnoreCase))
                ' The +2 skips "Files" and ":" in the row. Example: "Files : 12 10 2 0 0 0" with
                ' Copied at column 1 returns word 3, "10". The "Dirs :" row above it is passed
                ' over because its first word differs.
                If columna >= 0 AndAlso palabras.Length > columna + 2 AndAlso palabras(0) = "Files" AndAlso palabras(1) = ":" Then Return palabras(columna + 2)
                linea = sr.ReadLine()
            Loop
        End Using

        Return ""
    End Function

    Private Function ValorSeguro(valor As String) As String
        If valor = "" Then Return "0"
        Return valor
    End Function

    Private Sub LeerSalida(reader As StreamReader)
        ' Runs on a pool thread and blocks on each ReadLine until the process closes the stream.
        ' Every line goes through AppendLog, which marshals it to the UI thread.
        Do While Not reader.EndOfStream
            AppendLog(reader.ReadLine())
        Loop
    End Sub

    Private Delegate Sub AppendLogDelegate(texto As String)

    Private Sub AppendLog(texto As String)
        If txtLog.InvokeRequired Then
            ' Invoke waits for the UI thread to append the line, so each reader thread keeps its
            ' own lines in order. Lines from the two pipes interleave as they arrive.
            txtLog.Invoke(New AppendLogDelegate(AddressOf AppendLog), texto)
            Return
        End If

        ' BuscarValorResumen strips this "[HH:mm:ss] " prefix before matching.
        Dim linea As String = String.Format("[{0:HH:mm:ss}] {1}", DateTime.Now, texto)
        txtLog.AppendText(linea & Environment.NewLine)
        ' Moving the caret to the end and scrolling to it keeps the newest line in view.
        txtLog.SelectionStart = txtLog.TextLength
        txtLog.ScrollToCaret()
    End Sub

    Private Function InterpretarExitCode(code As Integer) As String
        ' Robocopy's exit code is a bit set: 1 means files copied, 2 extra files, 4 mismatches,
        ' and 8 or more failures. Example: 3 = 1 + 2, copied plus extras. Code 4 alone has no case
        ' and falls to "Finished with code 4".
        Select Case code
            Case 0 : Return "No changes: everything was already copied"
            Case 1 : Return "Successful copy: one or more files copied"
            Case 2 : Return "Extra files detected in destination"
            Case 3 : Return "Copied + extras detected"
            Case 5 : Return "Copied + differences detected"
            Case 6 : Return "Extras + differences detected"
            Case 7 : Return "Copied + extras + differences"
            Case Is >= 8 : Return "Robocopy error"
            Case Else : Return "Finished with code " & code.ToString()
        End Select
    End Function
    Private Sub btnExportarBat_Click(sender As Object, e As EventArgs)
        Using sfd As New SaveFileDialog()
            sfd.Filter = "BAT|*.bat"
            sfd.FileName = "robocopy_copy.bat"
            If sfd.ShowDialog() = DialogResult.OK Then
                ' The command comes from the screen settings. A blank source or destination makes
                ' ConstruirComando throw before the file is written.
                File.WriteAllText(sfd.FileName, "@echo off" & Environment.NewLine & ConstruirComando(False, Nothing), Encoding.Default)
                MessageBox.Show("BAT saved successfully.")
            End If
        End Using
    End Sub

    Private Sub btnProbarRutas_Click(sender As Object, e As EventArgs)
        Dim info As New StringBuilder()
        ' Checks the text as typed, untrimmed. Directory.Exists returns False for a missing
        ' folder, for a file path and for a share that cannot be reached.
        info.AppendLine("Source exists: " & Directory.Exists(txtOrigen.Text).ToString())
        info.AppendLine("Destination exists: " & Directory.Exists(txtDestino.Text).ToString())
        MessageBox.Show(info.ToString(), "Validation")
    End Sub

    Private Sub btnGuardarPerfil_Click(sender As Object, e As EventArgs)
        Try
            Dim nombre As String = txtNombrePerfil.Text.Trim()
            If nombre = "" Then
                MessageBox.Show("Enter a profile name.")
                Exit Sub
            End If

            ' GuardarPerfil clears UNCPassword only on this new object; the password box on screen
            ' keeps its text.
            Dim perfil As RobocopyPerfil = ObtenerPerfilDesdePantalla()
            GuardarPerfil(perfil, GetPerfilPath(nombre))
            CargarListaPerfiles()
            ' Both profile lists are reloaded from the folder, then the saved name is selected
            ' again in the main combo.
            cmbPerfiles.SelectedItem = nombre
            ActualizarPerfilesProgramador()
            MessageBox.Show("Profile saved successfully.")
        Catch ex As Exception
            MessageBox.Show("Error saving profile: " & ex.Message)
        End Try
    End Sub

    Private Sub btnCargarPerfil_Click(sender As Object, e As EventArgs)
        Try
            If cmbPerfiles.SelectedItem Is Nothing Then
                MessageBox.Show("Select a profile.")
                Exit Sub
            End If

            Dim nombre As String = cmbPerfiles.SelectedItem.ToString()
            Dim perfil As RobocopyPerfil = CargarPerfil(GetPerfilPath(nombre))
            ' A number outside a box's range makes the Value setter throw. The Catch reports it,
            ' and the fields set before that point keep their new values. A password that cannot
            ' be unprotected fails inside CargarPerfil, before any field changes.
            AplicarPerfilEnPantalla(perfil)
            txtNombrePerfil.Text = nombre
            MessageBox.Show("Profile loaded successfully.")
        Catch ex As Exception
            MessageBox.Show("Error loading profile: " & ex.Message)
        End Try
    End Sub

    Private Sub btnEliminarPerfil_Click(sender As Object, e As EventArgs)
        Try
            If cmbPerfiles.SelectedItem Is Nothing Then
                MessageBox.Show("Select a profile.")
                Exit Sub
            End If

            Dim nombre As String = cmbPerfiles.SelectedItem.ToString()
            Dim path As String = GetPerfilPath(nombre)
            ' Scheduled tasks that name this profile are left as they are. When one of them falls
            ' due, EjecutarTareaProgramadaAsync logs that the profile does not exist.
            If File.Exists(path) Then File.Delete(path)
            CargarListaPerfiles()
            ActualizarPerfilesProgramador()
            MessageBox.Show("Profile deleted.")
        Catch ex As Exception
            MessageBox.Show("Error deleting profile: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Captures every screen setting as typed, including the UNC user and password. This is the
    ''' content written to the profile JSON, where GuardarPerfil stores the password protected.
    ''' </summary>
    Private Function ObtenerPerfilDesdePantalla() As RobocopyPerfil
        Return New RobocopyPerfil() With {
            .Origen = txtOrigen.Text,
            .Destino = txtDestino.Text,
            .Filtro = txtFiltro.Text,
            .RutaLog = txtRutaLog.Text,
            .ExcluirArchivos = txtExcluirArchivos.Text,
            .ExcluirCarpetas = txtExcluirCarpetas.Text,
            .Reintentos = Convert.ToInt32(nudReintentos.Value),
            .Espera = Convert.ToInt32(nudEspera.Value),
            .Hilos = Convert.ToInt32(nudHilos.Value),
            .Subdirectorios = chkSubdirectorios.Checked,
            .IncluyeVacios = chkIncluyeVacios.Checked,
            .ModoEspejo = chkModoEspejo.Checked,
            .Reiniciable = chkReiniciable.Checked,
            .BackupMode = chkBackupMode.Checked,
            .FFT = chkFFT.Checked,
            .XO = chkXO.Checked,
            .XN = chkXN.Checked,
            .XC = chkXC.Checked,
            .XX = chkXX.Checked,
            .NP = chkNP.Checked,
            .TEE = chkTEE.Checked,
            .GuardarLog = chkLog.Checked,
            .MultiHilo = chkMultiHilo.Checked,
            .CopiarSeguridad = chkCopiarSeguridad.Checked,
            .FijarFechas = chkFijarFechas.Checked,
            .SinProgreso = chkSinProgreso.Checked,
            .UsarCredencialesUNC = chkUsarCredencialesUNC.Checked,
            .UNCUsuario = txtUNCUsuario.Text,
            .UNCPassword = txtUNCPassword.Text
        }
    End Function

    Private Sub AplicarPerfilEnPantalla(perfil As RobocopyPerfil)
        txtOrigen.Text = perfil.Origen
        txtDestino.Text = perfil.Destino
        txtFiltro.Text = perfil.Filtro
        txtRutaLog.Text = perfil.RutaLog
        txtExcluirArchivos.Text = perfil.ExcluirArchivos
        txtExcluirCarpetas.Text = perfil.ExcluirCarpetas
        nudReintentos.Value = perfil.Reintentos
        nudEspera.Value = perfil.Espera
        nudHilos.Value = perfil.Hilos
        chkSubdirectorios.Checked = perfil.Subdirectorios
        chkIncluyeVacios.Checked = perfil.IncluyeVacios
        chkModoEspejo.Checked = perfil.ModoEspejo
        chkReiniciable.Checked = perfil.Reiniciable
        chkBackupMode.Checked = perfil.BackupMode
        chkFFT.Checked = perfil.FFT
        chkXO.Checked = perfil.XO
        chkXN.Checked = perfil.XN
        chkXC.Checked = perfil.XC
        chkXX.Checked = perfil.XX
        chkNP.Checked = perfil.NP
        chkTEE.Checked = perfil.TEE
        chkLog.Checked = perfil.GuardarLog
        chkMultiHilo.Checked = perfil.MultiHilo
        chkCopiarSeguridad.Checked = perfil.CopiarSeguridad
        chkFijarFechas.Checked = perfil.FijarFechas
        chkSinProgreso.Checked = perfil.SinProgreso
        chkUsarCredencialesUNC.Checked = perfil.UsarCredencialesUNC
        txtUNCUsuario.Text = perfil.UNCUsuario
        txtUNCPassword.Text = perfil.UNCPassword
    End Sub

    ''' <summary>
    ''' The share password is written only protected for the current Windows user, never as typed.
    ''' </summary>
    Private Sub GuardarPerfil(perfil As RobocopyPerfil, path As String)
        ' Appending "" turns a Nothing password into an empty string before encoding.
        ' ProtectedData with CurrentUser scope ties the result to the Windows account that saved
        ' it, and Base64 makes it storable as JSON text.
        perfil.UNCPasswordProtegida = Convert.ToBase64String(ProtectedData.Protect(Encoding.UTF8.GetBytes(perfil.UNCPassword & ""), Nothing, DataProtectionScope.CurrentUser))
        perfil.UNCPassword = Nothing
        ' FileMode.Create truncates an existing file, so saving under an existing name replaces
        ' that profile without asking.
        Using fs As New FileStream(path, FileMode.Create)
            Dim serializer As New DataContractJsonSerializer(GetType(RobocopyPerfil))
            serializer.WriteObject(fs, perfil)
        End Using
    End Sub
    Private Function CargarPerfil(path As String) As RobocopyPerfil
        ' Unprotect fails for a different Windows user. Its exception reaches the caller, which
        ' reports it in a message box or, for a scheduled task, in the log.
        Using fs As New FileStream(path, FileMode.Open)
            Dim serializer As New DataContractJsonSerializer(GetType(RobocopyPerfil))
            Dim perfil As RobocopyPerfil = DirectCast(serializer.ReadObject(fs), RobocopyPerfil)
            ' A profile saved before the password was protected keeps it in UNCPassword.
            If perfil.UNCPasswordProtegida IsNot Nothing Then perfil.UNCPassword = Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(perfil.UNCPasswordProtegida), Nothing, DataProtectionScope.CurrentUser))
            Return perfil
        End Using
    End Function

    Private Sub btnAñadirCola_Click(sender As Object, e As EventArgs)
        ' The job is a snapshot of the screen at this moment. Text fields other than the
        ' exclusions and the password are trimmed, and the state starts as Pending.
        colaTrabajos.Add(New ColaTrabajoItem() With {
            .Origen = txtOrigen.Text.Trim(),
            .Destino = txtDestino.Text.Trim(),
            .Filtro = txtFiltro.Text.Trim(),
            .RutaLog = txtRutaLog.Text.Trim(),
            .ExcluirArchivos = txtExcluirArchivos.Text,
            .ExcluirCarpetas = txtExcluirCarpetas.Text,
            .Reintentos = Convert.ToInt32(nudReintentos.Value),
            .Espera = Convert.ToInt32(nudEspera.Value),
            .Hilos = Convert.ToInt32(nudHilos.Value),
            .Subdirectorios = chkSubdirectorios.Checked,
            .IncluyeVacios = chkIncluyeVacios.Checked,
            .ModoEspejo = chkModoEspejo.Checked,
            .Reiniciable = chkReiniciable.Checked,
            .BackupMode = chkBackupMode.Checked,
            .FFT = chkFFT.Checked,
            .XO = chkXO.Checked,
            .XN = chkXN.Checked,
            .XC = chkXC.Checked,
            .XX = chkXX.Checked,
            .NP = chkNP.Checked,
            .TEE = chkTEE.Checked,
            .GuardarLog = chkLog.Checked,
            .MultiHilo = chkMultiHilo.Checked,
            .CopiarSeguridad = chkCopiarSeguridad.Checked,
            .FijarFechas = chkFijarFechas.Checked,
            .SinProgreso = chkSinProgreso.Checked,
            .UsarCredencialesUNC = chkUsarCredencialesUNC.Checked,
            .UNCUsuario = txtUNCUsuario.Text.Trim(),
            .UNCPassword = txtUNCPassword.Text,
            .Estado = "Pending",
            .ExitCode = "-",
            .Resumen = "-"
        })
        AjustarGridCola()
    End Sub

    Private Sub btnQuitarCola_Click(sender As Object, e As EventArgs)
        If dgvCola.CurrentRow Is Nothing Then Exit Sub
        Dim trabajo As ColaTrabajoItem = TryCast(dgvCola.CurrentRow.DataBoundItem, ColaTrabajoItem)
        ' Removal changes only the list. A queue run already in progress walks its own snapshot
        ' and still processes a removed job.
        If trabajo IsNot Nothing Then colaTrabajos.Remove(trabajo)
        AjustarGridCola()
    End Sub

    Private Sub btnLimpiarCola_Click(sender As Object, e As EventArgs)
        colaTrabajos.Clear()
        AjustarGridCola()
    End Sub
    Private Async Sub btnEjecutarCola_Click(sender As Object, e As EventArgs)

        If colaEnProceso Then Exit Sub
        colaEnProceso = True
        ' A Cancel pressed before the queue starts stops nothing of it.
        cancelRequested = False
        Try
            ' Iterates over a copy of the list, as programadorTimer_Tick does. Jobs can be added,
            ' removed or cleared while a copy is being awaited.
            For Each trabajo As ColaTrabajoItem In colaTrabajos.ToList()
                If cancelRequested Then Exit For
                ' Jobs marked Completed in either language are skipped, so running the queue again
                ' reruns only the Pending, Error and Cancelled ones.
                If trabajo.Estado = "Completed" OrElse trabajo.Estado = "Completado" Then Continue For
                ' The state is set before the Await, so the grid shows which job is waiting or
                ' running.
                trabajo.Estado = "Running"
                dgvCola.Refresh()
                Await EjecutarRobocopyAsync(False, trabajo)
            Next
        Finally
            colaEnProceso = False
        End Try
    End Sub

    Private Async Sub btnConectarUNC_Click(sender As Object, e As EventArgs)
        ' Uses the screen's user and password whatever the Use UNC credentials box says.
        ' ConectarUNCAsync skips a path that is not UNC and a blank user, and the message appears
        ' either way.
        Await ConectarUNCAsync(txtOrigen.Text.Trim(), Nothing)
        Await ConectarUNCAsync(txtDestino.Text.Trim(), Nothing)
        MessageBox.Show("UNC connection process started. Check the log.")
    End Sub

    Private Async Sub btnDesconectarUNC_Click(sender As Object, e As EventArgs)
        ' net use * /delete /y removes every network connection of the current user's session
        ' without prompting, not only those made from this window.
        Await EjecutarCmdAsync("use * /delete /y")
        MessageBox.Show("UNC sessions deleted. Check the log.")
    End Sub
    Private Async Sub btnSimular_Click(sender As Object, e As EventArgs)
        ' True adds /L, and the history records this run with Yes in its simulation column.
        Await EjecutarRobocopyAsync(True, Nothing)
    End Sub

    Private Async Sub btnCopiar_Click(sender As Object, e As EventArgs)
        ' Nothing as the job makes every setting come from the controls.
        Await EjecutarRobocopyAsync(False, Nothing)
    End Sub

    Private Async Function EjecutarRobocopyAsync(simulacion As Boolean, trabajo As ColaTrabajoItem) As Task
        ' Waits for a run already in progress. The Finally below lets the next one go.
        Await ejecucionRobocopy.WaitAsync()
        ' Cleared only once the semaphore is held. A Cancel pressed while this call was waiting
        ' applied to the earlier run, so this one starts uncancelled.
        cancelRequested = False

        ' Used only for the labels and the history; ConstruirArgumentos reads its own copies of
        ' the paths.
        Dim origen As String = If(trabajo Is Nothing, txtOrigen.Text.Trim(), trabajo.Origen)
        Dim destino As String = If(trabajo Is Nothing, txtDestino.Text.Trim(), trabajo.Destino)

        ' The log is cleared at the start of each run so ParsearResumen reads only this run's
        ' lines, together with any net.exe output from the UNC connection below.
        txtLog.Clear()
        lblResumen.Text = "Summary: processing..."
        lblEstado.Text = If(simulacion, "Simulating...", "Copying...") & " " & origen & " -> " & destino
        lblEstado.ForeColor = Color.FromArgb(111, 66, 193)
        progressBar.Style = ProgressBarStyle.Marquee
        lblExitCode.Text = "ExitCode: running"

        Try
            ' A blank source or destination throws here, and the Catch below reports it.
            txtComando.Text = ConstruirComando(simulacion, trabajo)
            ' Connections are made before robocopy starts, using the same screen-or-job choice as
            ' the other settings.
            If DebeUsarUNC(trabajo) Then
                Await ConectarUNCAsync(origen, trabajo)
                Await ConectarUNCAsync(destino, trabajo)
            End If

            Dim psi As New ProcessStartInfo()
            psi.FileName = "robocopy.exe"
            ' Built a second time from the same inputs as the displayed command, so the two match.
            psi.Arguments = ConstruirArgumentos(simulacion, trabajo)
            psi.UseShellExecute = False
            psi.CreateNoWindow = True
            psi.RedirectStandardOutput = True
            psi.RedirectStandardError = True
            psi.StandardOutputEncoding = Encoding.Default
            psi.StandardErrorEncoding = Encoding.Default

            If roboProcess IsNot Nothing Then roboProcess.Dispose()
            roboProcess = New Process()
            roboProcess.StartInfo = psi
            roboProcess.EnableRaisingEvents = True
            roboProcess.Start()

            ' Both pipes are drained on separate tasks while the process runs. Reading only one of
            ' them could leave robocopy blocked on a full buffer of the other.
            Dim taskOut As Task = Task.Run(Sub()
                                               LeerSalida(roboProcess.StandardOutput)
                                           End Sub)

            Dim taskErr As Task = Task.Run(Sub()
                                               LeerSalida(roboProcess.StandardError)
                                           End Sub)

            ' Waiting for exit on a pool thread keeps the UI responsive.
            Dim taskWait As Task = Task.Run(Sub()
                                                roboProcess.WaitForExit()
                                            End Sub)
            ' WhenAll completes only when both pipes are drained and the process has exited, so
            ' the log holds all output before it is parsed. The method then resumes on the UI
            ' thread, so the labels below can be set directly.
            Await Task.WhenAll(taskOut, taskErr, taskWait)

            progressBar.Style = ProgressBarStyle.Continuous
            progressBar.Value = 0

            ' Checked before the exit code, because a killed process has no meaningful robocopy
            ' code. The history gets -1 and "Cancelled", which the history grid paints plain.
            If cancelRequested Then
                lblEstado.Text = "Cancelled by user"
                lblEstado.ForeColor = Color.FromArgb(185, 28, 28)
                lblExitCode.Text = "ExitCode: cancelled"
                AñadirHistorial(simulacion, -1, "Cancelled", origen, destino)
                If trabajo IsNot Nothing Then trabajo.Estado = "Cancelled"
                dgvCola.Refresh()
                AjustarGridHistorial()
                AjustarGridCola()
                Exit Function
            End If

            ' ExitCode can be read here because WaitForExit has already returned.
            Dim code As Integer = roboProcess.ExitCode
            ' The whole log text is parsed, timestamps included. BuscarValorResumen accepts both
            ' the "key : value" lines and robocopy's summary table.
            Dim resumen As String = ParsearResumen(txtLog.Text)

            lblExitCode.Text = "ExitCode: " & code.ToString()
            lblEstado.Text = InterpretarExitCode(code)
            ' Codes below 8 count as success for the label color and for the job state.
            lblEstado.ForeColor = If(code < 8, Color.FromArgb(22, 101, 52), Color.FromArgb(185, 28, 28))
            lblResumen.Text = "Summary: " & resumen

            AñadirHistorial(simulacion, code, resumen, origen, destino)

            If trabajo IsNot Nothing Then
                ' Queue and scheduled jobs get their state, code and summary written back.
                ' dgvCola.Refresh repaints only the jobs that are in colaTrabajos.
                trabajo.Estado = If(code < 8, "Completed", "Error")
                trabajo.ExitCode = code.ToString()
                trabajo.Resumen = resumen
                dgvCola.Refresh()
            End If


            AjustarGridHistorial()
            AjustarGridCola()

        Catch ex As Exception
            ' The progress bar stops its marquee on failure too, so it never keeps spinning after
            ' a run ends.
            progressBar.Style = ProgressBarStyle.Continuous
            lblEstado.Text = "Error"
            lblEstado.ForeColor = Color.FromArgb(185, 28, 28)
            lblExitCode.Text = "ExitCode: error"
            lblResumen.Text = "Summary: error"
            AppendLog("ERROR: " & ex.Message)

            ' 999 marks a failure to build the command, connect or start robocopy. It is at least 8,
            ' so the history grid paints it as an error.
            AñadirHistorial(simulacion, 999, ex.Message, origen, destino)

            If trabajo IsNot Nothing Then
                trabajo.Estado = "Error"
                trabajo.ExitCode = "999"
                trabajo.Resumen = ex.Message
                dgvCola.Refresh()
            End If

            AjustarGridHistorial()
            AjustarGridCola()
        Finally
            ' Released on every path, including the early Exit Function for a cancelled run, so
            ' the next waiting run can start.
            ejecucionRobocopy.Release()
        End Try
    End Function

    Private Async Function ConectarUNCAsync(ruta As String, trabajo As ColaTrabajoItem) As Task
        If String.IsNullOrWhiteSpace(ruta) Then Exit Function
        ' Only paths that start with \\ are connected; drive-letter paths return without running
        ' net.exe.
        If Not ruta.StartsWith("\\") Then Exit Function

        Dim raiz As String = ExtraerRaizUNC(ruta)
        If raiz = "" Then Exit Function

        ' User and password are read from the form's text boxes when trabajo is Nothing, else
        ' from the job, as DebeUsarUNC reads its flag.
        Dim usuario As String = If(trabajo Is Nothing, txtUNCUsuario.Text, trabajo.UNCUsuario & "").Trim()
        Dim password As String = If(trabajo Is Nothing, txtUNCPassword.Text, trabajo.UNCPassword & "")
        ' Without a user nothing is connected, even when Use UNC credentials is checked.
        If usuario = "" Then Exit Function

        AppendLog("Connecting UNC: " & raiz)
        Dim cmd As String = "use " & Quote(raiz) & " /user:" & Quote(usuario) & " " & Quote(password)
        Await EjecutarCmdAsync(cmd)
    End Function

    Private Async Function EjecutarCmdAsync(argumentos As String) As Task
        Dim psi As New ProcessStartInfo()
        ' Always runs net.exe, with the argument string passed as given.
        psi.FileName = "net.exe"
        psi.Arguments = argumentos
        psi.UseShellExecute = False
        psi.CreateNoWindow = True
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        psi.StandardOutputEncoding = Encoding.Default
        psi.StandardErrorEncoding = Encoding.Default

        Using p As New Process()
            p.StartInfo = psi
            p.Start()

            ' Standard output is read to the end before standard error is read.
            Dim stdOut As String = Await p.StandardOutput.ReadToEndAsync()
            Dim stdErr As String = Await p.StandardError.ReadToEndAsync()
            Await Task.Run(Sub() p.WaitForExit())

            ' Each non-empty stream is logged as one AppendLog entry, so only its first line
            ' carries the time prefix.
            If stdOut <> "" Then AppendLog(stdOut)
            If stdErr <> "" Then AppendLog(stdErr)
        End Using
    End Function

End Class
