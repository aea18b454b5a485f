Imports System.ComponentModel

''' <summary>
''' One test for each job of shared/JOBS.md, through Form1 as the program makes it.
''' </summary>
Public Class TrabajosTests

    ''' <summary>
    ''' Walks the control tree depth-first, each parent before its children, so group boxes nested
    ''' in panels or splits are counted too.
    ''' </summary>
    Private Shared Iterator Function Controles(padre As Control) As IEnumerable(Of Control)
        For Each hijo As Control In padre.Controls
            Yield hijo
            For Each nieto As Control In Controles(hijo)
                Yield nieto
            Next
        Next
    End Function

    ''' <summary>
    ''' Returns the field as a plain Control, which is enough to read or set Text and Enabled on
    ''' text boxes, labels and buttons alike.
    ''' </summary>
    Private Shared Function Texto(f As Form1, nombre As String) As Control
        Return Campo(Of Control)(f, nombre)
    End Function

    ''' <summary>
    ''' Form1's private history list, read by reflection. New rows come first, so index 0 is the
    ''' latest run.
    ''' </summary>
    Private Shared Function Historial(f As Form1) As BindingList(Of HistorialItem)
        Return Campo(Of BindingList(Of HistorialItem))(f, "historial")
    End Function

    Private Shared Function Cola(f As Form1) As BindingList(Of ColaTrabajoItem)
        Return Campo(Of BindingList(Of ColaTrabajoItem))(f, "colaTrabajos")
    End Function

    ''' <summary>Points the screen at a source folder with two files and a destination to make.</summary>
    Private Shared Function Rutas(f As Form1) As String
        ' Two files, one of them in a subfolder, so a run with /S or /E reports Copied=2. The
        ' destination is only named, never created here.
        Escribir("src/a.txt")
        Escribir("src/sub/b.txt")
        Texto(f, "txtOrigen").Text = Path.Combine(Carpeta, "src")
        Texto(f, "txtDestino").Text = Path.Combine(Carpeta, "dst")
        Return Path.Combine(Carpeta, "dst")
    End Function

    <Fact>
    Public Sub Inicio_AbreConTituloGruposValoresPerfilesYTareas()
        Probar(Sub(f)
                   ' The window title must be set, not left as the class name.
                   Assert.NotEqual("Form1", f.Text)
                   ' Trailing spaces and a colon are trimmed from the title first, so "Title:"
                   ' still matches a label that starts "Title".
                   Assert.StartsWith(f.Text.TrimEnd(" "c, ":"c), Texto(f, "lblTitulo").Text)
                   ' Eight group boxes anywhere in the tree, found through Controles.
                   Assert.Equal(8, Controles(f).OfType(Of GroupBox)().Count())
                   Assert.Equal("C:\Origen", Texto(f, "txtOrigen").Text)
                   Assert.Equal("D:\Destino", Texto(f, "txtDestino").Text)
                   Assert.Equal("*.*", Texto(f, "txtFiltro").Text)
                   ' The default log path is robocopy.log next to the program, which Probar
                   ' deletes before and after each test.
                   Assert.Equal(Junto("robocopy.log"), Texto(f, "txtRutaLog").Text)
                   Assert.Equal(16D, Campo(Of NumericUpDown)(f, "nudHilos").Value)
                   Assert.True(Campo(Of CheckBox)(f, "chkIncluyeVacios").Checked)
                   Assert.Equal("Ready", Texto(f, "lblEstado").Text)
                   Assert.True(Directory.Exists(Junto("PerfilesRobocopy")))
                   ' A profile is listed by its file name without ".json", in both the profile and
                   ' the scheduler combos. Its empty JSON body is enough.
                   Assert.Equal({"nightly"}, Campo(Of ComboBox)(f, "cmbPerfiles").Items.Cast(Of String)())
                   Assert.Equal({"nightly"}, Campo(Of ComboBox)(f, "cmbPerfilProgramacion").Items.Cast(Of String)())
                   Dim tareas As DataGridView = Campo(Of DataGridView)(f, "dgvProgramador")
                   Assert.Equal(1, tareas.Rows.Count)
                   Assert.Equal("Backup", tareas.Rows(0).Cells("Nombre").Value)
                   ' A task of type "Never" has no next run and shows "-".
                   Assert.Equal("-", tareas.Rows(0).Cells("ProximaEjecucion").Value)
               End Sub,
               Sub()
                   Directory.CreateDirectory(Junto("PerfilesRobocopy"))
                   File.WriteAllText(Junto("PerfilesRobocopy/nightly.json"), "{}")
                   File.WriteAllText(Junto("programador.json"), "[{""Nombre"":""Backup"",""Perfil"":""nightly"",""Tipo"":""Never"",""Activa"":true}]")
               End Sub)
    End Sub

    <Fact>
    Public Sub Examinar_EligeCarpetasDeOrigenYDestino()
        Probar(Sub(f)
                   Dim origen As String = Directory.CreateDirectory(Path.Combine(Carpeta, "a")).FullName
                   Dim destino As String = Directory.CreateDirectory(Path.Combine(Carpeta, "b")).FullName
                   ' Responder writes the chosen path into the folder dialog and answers OK; the
                   ' matching text box takes that path.
                   Responder(f, "btnOrigen", origen)
                   Responder(f, "btnDestino", destino)
                   Assert.Equal(origen, Texto(f, "txtOrigen").Text)
                   Assert.Equal(destino, Texto(f, "txtDestino").Text)
               End Sub)
    End Sub

    <Fact>
    Public Sub Generar_EscribeElComandoYRechazaRutasEnBlanco()
        Probar(Sub(f)
                   Clic(f, "btnGuardarComando")
                   ' Built from the starting values: Reintentos 1, Espera 1 and Hilos 16 give /R:1
                   ' /W:1 /MT:16, and Include empty gives /S /E. There is no /L, since nothing is
                   ' simulated, and the command starts with "robocopy".
                   Assert.Equal("robocopy ""C:\Origen"" ""D:\Destino"" *.* /S /E /R:1 /W:1 /Z /TEE /MT:16 /DCOPY:T /LOG+:""" & Junto("robocopy.log") & """", Texto(f, "txtComando").Text)
                   Texto(f, "txtDestino").Text = " "
                   ' Throws(Of Exception) matches only the exact type, so the check is that a
                   ' plain Exception with this message escapes PerformClick.
                   Dim ex As Exception = Assert.Throws(Of Exception)(Sub() Clic(f, "btnGuardarComando"))
                   Assert.Equal("You must specify source and destination.", ex.Message)
               End Sub)
    End Sub

    <Fact>
    Public Sub Simular_ListaSinTocarElDiscoYRegistraLaSimulacion()
        Probar(Sub(f)
                   Dim destino As String = Rutas(f)
                   ' Correr returns once lblExitCode no longer ends in "running".
                   Correr(f, "btnSimular")
                   ' With /L the destination is never made, yet the run reports code 1 and
                   ' Copied=2, as a listing counts the files it would copy.
                   Assert.False(Directory.Exists(destino))
                   Assert.Contains(" /L", Texto(f, "txtComando").Text)
                   Assert.Contains("New File", Texto(f, "txtLog").Text)
                   Assert.Equal("ExitCode: 1", Texto(f, "lblExitCode").Text)
                   Assert.Equal("Successful copy: one or more files copied", Texto(f, "lblEstado").Text)
                   Assert.Equal("Summary: Copied=2 | Skipped=0 | Failed=0 | Extras=0", Texto(f, "lblResumen").Text)
                   Dim fila As HistorialItem = Historial(f).Single()
                   Assert.Equal("Yes", fila.Simulacion)
                   Assert.Equal("1", fila.ExitCode)
                   Assert.Equal("Copied=2 | Skipped=0 | Failed=0 | Extras=0", fila.Resumen)

                   ' A destination ending in a backslash stays one argument.
                   Texto(f, "txtDestino").Text = destino & "\"
                   Correr(f, "btnSimular")
                   Assert.Equal("ExitCode: 1", Texto(f, "lblExitCode").Text)
                   ' A blank source is reported as a failed run.
                   Texto(f, "txtOrigen").Text = " "
                   ' A blank source never starts robocopy; the run is still recorded, with code
                   ' 999.
                   Correr(f, "btnSimular")
                   Assert.Equal("Error", Texto(f, "lblEstado").Text)
                   ' History is newest first: the failed run on top, then the two simulations.
                   Assert.Equal({"999", "1", "1"}, Historial(f).Select(Function(h) h.ExitCode))
                   ' The validation message is stored as the failed row's summary.
                   Assert.Equal("You must specify source and destination.", Historial(f)(0).Resumen)
               End Sub)
    End Sub

    <Fact>
    Public Sub Copiar_CopiaConLasOpcionesDeLaPantalla()
        Probar(Sub(f)
                   Dim destino As String = Rutas(f)
                   Escribir("src/skip.tmp")
                   Escribir("src/temp/t.txt")
                   Directory.CreateDirectory(Path.Combine(Carpeta, "src/empty"))
                   ' The source old.txt is dated two days back, while dst/old.txt is written now.
                   ' It is therefore Older, and with /XO it is skipped.
                   File.SetLastWriteTime(Escribir("src/old.txt", "source"), DateTime.Now.AddDays(-2))
                   Escribir("dst/old.txt", "destination")
                   Escribir("dst/extra.txt")
                   ' Mirror mode gives /MIR, which creates empty folders such as src/empty and
                   ' deletes the destination's extra.txt.
                   Campo(Of CheckBox)(f, "chkModoEspejo").Checked = True
                   Campo(Of CheckBox)(f, "chkXO").Checked = True
                   Texto(f, "txtExcluirArchivos").Text = "*.tmp"
                   Texto(f, "txtExcluirCarpetas").Text = "temp"
                   Texto(f, "txtRutaLog").Text = Path.Combine(Carpeta, "copy.log")
                   Correr(f, "btnCopiar")
                   Assert.True(File.Exists(Path.Combine(destino, "a.txt")))
                   Assert.True(File.Exists(Path.Combine(destino, "sub/b.txt")))
                   Assert.True(Directory.Exists(Path.Combine(destino, "empty")))
                   Assert.Equal("destination", File.ReadAllText(Path.Combine(destino, "old.txt")))
                   Assert.False(File.Exists(Path.Combine(destino, "skip.tmp")))
                   Assert.False(Directory.Exists(Path.Combine(destino, "temp")))
                   Assert.False(File.Exists(Path.Combine(destino, "extra.txt")))
                   ' Traced: at the root, a.txt is copied and old.txt skipped; skip.tmp is
                   ' excluded by /XF and not counted. In sub, b.txt is copied, and the temp folder
                   ' is left out by /XD. That gives Total 3, Copied 2, Skipped 1 and Extras 1 for
                   ' extra.txt.
                   Dim fila As String = "   Files :         3         2         1         0         0         1"
                   Assert.Contains(fila, File.ReadAllText(Path.Combine(Carpeta, "copy.log")))
                   ' The same row reaches the screen as well as the log file, since the default
                   ' /TEE writes to the console alongside /LOG+.
                   Assert.Contains(fila, Texto(f, "txtLog").Text)
                   ' Code 3 is bit 1 (files copied) plus bit 2 (extras found).
                   Assert.Equal("ExitCode: 3", Texto(f, "lblExitCode").Text)
                   Assert.Equal("Copied + extras detected", Texto(f, "lblEstado").Text)
                   Assert.Equal("Summary: Copied=2 | Skipped=1 | Failed=0 | Extras=1", Texto(f, "lblResumen").Text)
                   Assert.Equal("No", Historial(f).Single().Simulacion)
                   Assert.Equal("3", Historial(f).Single().ExitCode)
               End Sub)
    End Sub

    <Fact>
    Public Sub Cancelar_MataLaCopiaYDetieneLaCola()
        Probar(Sub(f)
                   Rutas(f)
                   ' robocopy blocks on a named pipe until it is killed.
                   Process.Start("mkfifo", Path.Combine(Carpeta, "src/pipe")).WaitForExit()
                   ' Two identical jobs, so the test can see that a Cancel stops the whole queue,
                   ' not only the current job.
                   Clic(f, "btnAñadirCola")
                   Clic(f, "btnAñadirCola")
                   Clic(f, "btnEjecutarCola")
                   ' Once the pipe's line is in the log, the copy is blocked on it, and only then
                   ' is Cancel clicked.
                   Esperar(Function() Texto(f, "txtLog").Text.Contains("pipe"))
                   Clic(f, "btnCancelar")
                   Esperar(Function() Not Campo(Of Boolean)(f, "colaEnProceso"))
                   Assert.True(Campo(Of Process)(f, "roboProcess").HasExited)
                   Assert.Equal("Cancelled by user", Texto(f, "lblEstado").Text)
                   ' One history row only: the killed job is recorded as -1, and the second job
                   ' never starts.
                   Assert.Equal("-1", Historial(f).Single().ExitCode)
                   Assert.Equal({"Cancelled", "Pending"}, Cola(f).Select(Function(t) t.Estado))

                   ' The Cancel stops nothing of the next queue run.
                   File.Delete(Path.Combine(Carpeta, "src/pipe"))
                   Clic(f, "btnEjecutarCola")
                   Esperar(Function() Not Campo(Of Boolean)(f, "colaEnProceso"))
                   Assert.Equal({"Completed", "Completed"}, Cola(f).Select(Function(t) t.Estado))

                   ' A task that comes due while a copy runs waits for it, and Cancel stops the copy.
                   Dim lenta As String = Directory.CreateDirectory(Path.Combine(Carpeta, "slow")).FullName
                   Process.Start("mkfifo", Path.Combine(lenta, "pipe")).WaitForExit()
                   Texto(f, "txtOrigen").Text = lenta
                   Clic(f, "btnCopiar")
                   Esperar(Function() Texto(f, "txtLog").Text.Contains("pipe"))
                   ' A due Once task for profile "p", which the preparation step saved.
                   Campo(Of BindingList(Of TareaProgramada))(f, "tareasProgramadas").Add(New TareaProgramada With {.Perfil = "p", .Tipo = "Once", .FechaHora = DateTime.Now.AddHours(-1), .Activa = True})
                   ' The tick comes while the btnCopiar run is blocked on the pipe.
                   Llamar(f, "programadorTimer_Tick", Nothing, EventArgs.Empty)
                   Clic(f, "btnCancelar")
                   Esperar(Function() Not Campo(Of Boolean)(f, "programadorEnEjecucion"))
                   ' Newest first: the task's run with code 0, since its destination already holds
                   ' what the queue copied, then the cancelled copy with -1. The task ran only
                   ' after the Cancel.
                   Assert.Equal({"0", "-1"}, Historial(f).Take(2).Select(Function(h) h.ExitCode))
               End Sub,
               Sub() PerfilDeCopia("p"))
    End Sub

    <Fact>
    Public Sub LimpiarLog_VaciaElLogYElResumen()
        Probar(Sub(f)
                   ' AppendLog is called directly to put a line in the log without a run.
                   Llamar(f, "AppendLog", "line")
                   Texto(f, "lblResumen").Text = "Summary: Copied=1"
                   Clic(f, "btnLimpiarLog")
                   Assert.Equal("", Texto(f, "txtLog").Text)
                   Assert.Equal("Summary: -", Texto(f, "lblResumen").Text)
               End Sub)
    End Sub

    <Fact>
    Public Sub ExportarBat_GuardaElComando()
        Probar(Sub(f)
                   Dim bat As String = Path.Combine(Carpeta, "copy.bat")
                   Clic(f, "btnGuardarComando")
                   ' Two windows are awaited: the save dialog, whose title is vistos(0), then the
                   ' confirmation message.
                   Dim vistos As List(Of String) = Responder(f, "btnExportarBat", bat, 2)
                   Assert.Equal("BAT saved successfully.", vistos(1))
                   ' The file is "@echo off", a new line and the command, with nothing after it.
                   Assert.Equal("@echo off" & Environment.NewLine & Texto(f, "txtComando").Text, File.ReadAllText(bat))
               End Sub)
    End Sub

    <Fact>
    Public Sub ValidarRutas_DiceSiExisten()
        Probar(Sub(f)
                   Texto(f, "txtOrigen").Text = Carpeta
                   Texto(f, "txtDestino").Text = Path.Combine(Carpeta, "none")
                   ' Each line of the message ends with a new line, the last one too.
                   Assert.Equal("Source exists: True" & Environment.NewLine & "Destination exists: False" & Environment.NewLine, Responder(f, "btnProbarRutas").Single())
               End Sub)
    End Sub

    <Fact>
    Public Sub Perfiles_GuardaCargaYBorra()
        Probar(Sub(f)
                   Dim nudHilos As NumericUpDown = Campo(Of NumericUpDown)(f, "nudHilos")
                   Dim espejo As CheckBox = Campo(Of CheckBox)(f, "chkModoEspejo")
                   ' Saving with no name only shows a message.
                   Assert.Equal("Enter a profile name.", Responder(f, "btnGuardarPerfil").Single())
                   Texto(f, "txtNombrePerfil").Text = "daily"
                   Texto(f, "txtOrigen").Text = "/data"
                   Texto(f, "txtUNCPassword").Text = "secret"
                   nudHilos.Value = 8
                   espejo.Checked = True
                   Assert.Equal("Profile saved successfully.", Responder(f, "btnGuardarPerfil").Single())
                   ' The UNC password typed in is not written to the profile's JSON.
                   Assert.DoesNotContain("secret", File.ReadAllText(Junto("PerfilesRobocopy/daily.json")))
                   Assert.Equal("daily", Campo(Of ComboBox)(f, "cmbPerfiles").SelectedItem)
                   Assert.Equal({"daily"}, Campo(Of ComboBox)(f, "cmbPerfilProgramacion").Items.Cast(Of String)())

                   Texto(f, "txtOrigen").Text = "/other"
                   Texto(f, "txtUNCPassword").Text = ""
                   nudHilos.Value = 4
                   espejo.Checked = False
                   ' Every box changed after saving returns to its saved value on load.
                   Assert.Equal("Profile loaded successfully.", Responder(f, "btnCargarPerfil").Single())
                   Assert.Equal("/data", Texto(f, "txtOrigen").Text)
                   ' The password comes back on load, even though the JSON holds no "secret".
                   Assert.Equal("secret", Texto(f, "txtUNCPassword").Text)
                   Assert.Equal(8D, nudHilos.Value)
                   Assert.True(espejo.Checked)

                   ' Deletes the selected profile's file and empties both combos.
                   Assert.Equal("Profile deleted.", Responder(f, "btnEliminarPerfil").Single())
                   Assert.False(File.Exists(Junto("PerfilesRobocopy/daily.json")))
                   Assert.Empty(Campo(Of ComboBox)(f, "cmbPerfiles").Items)
                   Assert.Empty(Campo(Of ComboBox)(f, "cmbPerfilProgramacion").Items)
               End Sub)
    End Sub

    <Fact>
    Public Sub Cola_AñadeQuitaEjecutaSaltaCompletadosYLimpia()
        Probar(Sub(f)
                   Rutas(f)
                   Clic(f, "btnAñadirCola")
                   Clic(f, "btnAñadirCola")
                   Texto(f, "txtOrigen").Text = Path.Combine(Carpeta, "missing")
                   ' A third job with a missing source, so it fails with code 16, the stub's
                   ' answer when the source folder does not exist.
                   Clic(f, "btnAñadirCola")
                   Dim grid As DataGridView = Campo(Of DataGridView)(f, "dgvCola")
                   grid.CurrentCell = grid.Rows(1).Cells("Origen")
                   ' Removes the second valid job (row 1), leaving one valid job and the missing
                   ' one.
                   Clic(f, "btnQuitarCola")
                   Assert.Equal(2, Cola(f).Count)

                   Clic(f, "btnEjecutarCola")
                   ' A job added while the queue runs waits for the next run.
                   Clic(f, "btnAñadirCola")
                   Esperar(Function() Not Campo(Of Boolean)(f, "colaEnProceso"))
                   Assert.Equal({"Completed", "Error", "Pending"}, Cola(f).Select(Function(t) t.Estado))
                   Assert.Equal({"1", "16", "-"}, Cola(f).Select(Function(t) t.ExitCode))
                   Assert.Equal("Copied=2 | Skipped=0 | Failed=0 | Extras=0", Cola(f)(0).Resumen)
                   ' Completed rows are green and failed rows red.
                   Assert.Equal(Color.FromArgb(240, 253, 244), grid.Rows(0).DefaultCellStyle.BackColor)
                   Assert.Equal(Color.FromArgb(254, 242, 242), grid.Rows(1).DefaultCellStyle.BackColor)

                   ' The completed job is skipped; the failed one runs again.
                   Clic(f, "btnEjecutarCola")
                   Esperar(Function() Not Campo(Of Boolean)(f, "colaEnProceso"))
                   ' Traced, newest first: the second run reruns the failed job (16) and then the
                   ' job added during the first run (16, from the missing source). These sit above
                   ' the first run's 16 and 1.
                   Assert.Equal({"16", "16", "16", "1"}, Historial(f).Select(Function(h) h.ExitCode))

                   Clic(f, "btnLimpiarCola")
                   Assert.Empty(Cola(f))
               End Sub)
    End Sub

    <Fact>
    Public Sub UNC_ConectaDesconectaYConectaAntesDeCopiar()
        Probar(Sub(f)
                   ' Clears any connections the net stub recorded earlier; Responder answers the
                   ' message.
                   Responder(f, "btnDesconectarUNC")
                   Texto(f, "txtOrigen").Text = "\\srv\data\2024"
                   Texto(f, "txtDestino").Text = "\\nas\backup"
                   Texto(f, "txtUNCUsuario").Text = "ana"
                   Texto(f, "txtUNCPassword").Text = "secret"
                   ' Both roots are connected, \\srv\data cut from the source's deeper path and
                   ' \\nas\backup as given.
                   Assert.Equal("UNC connection process started. Check the log.", Responder(f, "btnConectarUNC").Single())
                   Dim log As String = Texto(f, "txtLog").Text
                   Assert.Contains("Connecting UNC: \\srv\data", log)
                   Assert.Contains("Connecting UNC: \\nas\backup", log)
                   Assert.Contains("The command completed successfully.", log)

                   Assert.Equal("UNC sessions deleted. Check the log.", Responder(f, "btnDesconectarUNC").Single())
                   ' The net stub names each recorded connection as it deletes it.
                   Assert.Contains("\\nas\backup was deleted successfully.", Texto(f, "txtLog").Text)

                   ' With this box checked, btnCopiar connects before the copy starts.
                   Campo(Of CheckBox)(f, "chkUsarCredencialesUNC").Checked = True
                   Correr(f, "btnCopiar")
                   Assert.Contains("Connecting UNC: \\srv\data", Texto(f, "txtLog").Text)
                   Assert.Contains("The command completed successfully.", Texto(f, "txtLog").Text)

                   ' A queued job connects with its own user, whatever the boxes hold when it runs.
                   Texto(f, "txtUNCUsuario").Text = "luis"
                   ' The job keeps the user "luis" from when it was added, not the empty boxes at
                   ' run time.
                   Clic(f, "btnAñadirCola")
                   Texto(f, "txtUNCUsuario").Text = ""
                   Texto(f, "txtUNCPassword").Text = ""
                   Clic(f, "btnEjecutarCola")
                   Esperar(Function() Not Campo(Of Boolean)(f, "colaEnProceso"))
                   Assert.Contains("Connecting UNC: \\srv\data", Texto(f, "txtLog").Text)
                   ' The net stub keeps its record file in its own folder, found on PATH.
                   Dim net As String = Environment.GetEnvironmentVariable("PATH").Split(Path.PathSeparator).First(Function(d) File.Exists(Path.Combine(d, "net.exe")))
                   ' The record line holds the share and user only, so "luis" proves the job's own
                   ' user was used.
                   Assert.Contains("\\srv\data luis", File.ReadAllText(Path.Combine(net, "net-connections.txt")))
               End Sub)
    End Sub

    <Fact>
    Public Sub Log_SeMaximizaYSeRestaura()
        Probar(Sub(f)
                   Dim split As SplitContainer = Campo(Of SplitContainer)(f, "splitCentral")
                   Clic(f, "btnToggleLog")
                   Assert.Equal("Restore log", Texto(f, "btnToggleLog").Text)
                   ' Maximizing the log moves the splitter to 8; restoring moves it back to 85 or
                   ' more.
                   Assert.Equal(8, split.SplitterDistance)
                   Clic(f, "btnToggleLog")
                   Assert.Equal("Maximize log", Texto(f, "btnToggleLog").Text)
                   Assert.True(split.SplitterDistance >= 85)
               End Sub)
    End Sub

    <Fact>
    Public Sub Programador_AñadeEditaActivaEjecutaYBorraTareas()
        Probar(Sub(f)
                   Dim perfiles As ComboBox = Campo(Of ComboBox)(f, "cmbPerfilProgramacion")
                   Dim grid As DataGridView = Campo(Of DataGridView)(f, "dgvProgramador")
                   Dim tareas As BindingList(Of TareaProgramada) = Campo(Of BindingList(Of TareaProgramada))(f, "tareasProgramadas")
                   perfiles.SelectedIndex = -1
                   ' With no profile selected, adding a task only shows a message.
                   Assert.Equal("Select a profile.", Responder(f, "btnAñadirTarea").Single())

                   perfiles.SelectedIndex = 0
                   Texto(f, "txtNombreTarea").Text = "Night"
                   Campo(Of ComboBox)(f, "cmbTipoProgramacion").SelectedItem = "Daily"
                   Clic(f, "btnAñadirTarea")
                   Assert.Equal("Daily", tareas.Single().Tipo)
                   ' A Daily task gets a real next run, not "-".
                   Assert.NotEqual("-", grid.Rows(0).Cells("ProximaEjecucion").Value)
                   ' Adding a task saves programador.json at once.
                   Assert.Contains("""Night""", File.ReadAllText(Junto("programador.json")))

                   grid.CurrentCell = grid.Rows(0).Cells("Nombre")
                   ' The double-click handler is called directly; it loads the task into the edit
                   ' boxes.
                   Llamar(f, "dgvProgramador_CellDoubleClick", grid, New DataGridViewCellEventArgs(0, 0))
                   Assert.Equal("Night", Texto(f, "txtNombreTarea").Text)
                   Texto(f, "txtNombreTarea").Text = "Morning"
                   Clic(f, "btnGuardarCambiosTarea")
                   Assert.Equal("Morning", tareas.Single().Nombre)
                   Assert.Contains("""Morning""", File.ReadAllText(Junto("programador.json")))

                   Llamar(f, "dgvProgramador_CellDoubleClick", grid, New DataGridViewCellEventArgs(0, 0))
                   Texto(f, "txtNombreTarea").Text = "Evening"
                   ' Cancelling the edit discards the typed name and enables adding again.
                   Clic(f, "btnCancelarEdicionTarea")
                   Assert.Equal("Morning", tareas.Single().Nombre)
                   Assert.True(Texto(f, "btnAñadirTarea").Enabled)

                   Clic(f, "btnActivarDesactivarTarea")
                   Assert.False(tareas.Single().Activa)
                   ' The toggle is saved at once, with Activa false.
                   Assert.Contains("""Activa"":false", File.ReadAllText(Junto("programador.json")))

                   ' The manual run goes ahead even though the task is inactive, and the profile's
                   ' copy gives code 1.
                   Clic(f, "btnEjecutarTarea")
                   Esperar(Function() tareas.Single().UltimaEjecucion.HasValue)
                   Assert.Equal("1", Historial(f).Single().ExitCode)

                   Clic(f, "btnEliminarTarea")
                   Assert.Empty(tareas)
                   ' An empty list is saved as "[]", not by deleting the file.
                   Assert.Equal("[]", File.ReadAllText(Junto("programador.json")))

                   ' An edit open while an earlier task is deleted is saved into its own task.
                   For Each nombre As String In {"A", "B", "C"}
                       Texto(f, "txtNombreTarea").Text = nombre
                       Clic(f, "btnAñadirTarea")
                   Next
                   grid.CurrentCell = grid.Rows(1).Cells("Nombre")
                   Llamar(f, "dgvProgramador_CellDoubleClick", grid, New DataGridViewCellEventArgs(0, 1))
                   grid.CurrentCell = grid.Rows(0).Cells("Nombre")
                   Clic(f, "btnEliminarTarea")
                   Texto(f, "txtNombreTarea").Text = "B2"
                   ' B is opened for editing at row 1, then A at row 0 is deleted, so row 1 now
                   ' holds C. The saved name goes to B, so the edit follows the task, not the row.
                   Clic(f, "btnGuardarCambiosTarea")
                   Assert.Equal({"B2", "C"}, tareas.Select(Function(t) t.Nombre))
               End Sub,
               Sub() PerfilDeCopia("daily"))
    End Sub

    <Fact>
    Public Sub Historial_AñadeArribaYColoreaPorCodigo()
        Probar(Sub(f)
                   Rutas(f)
                   Correr(f, "btnSimular")
                   Texto(f, "txtOrigen").Text = Path.Combine(Carpeta, "missing")
                   Correr(f, "btnSimular")
                   ' Newest first: the missing source's 16 on top of the simulation's 1.
                   Assert.Equal({"16", "1"}, Historial(f).Select(Function(h) h.ExitCode))
                   Dim grid As DataGridView = Campo(Of DataGridView)(f, "dgvHistorial")
                   ' The grid is repainted and messages pumped so that row colors are applied
                   ' before they are read.
                   grid.Refresh()
                   Application.DoEvents()
                   ' Code 16 is red and code 1 is green.
                   Assert.Equal(Color.FromArgb(254, 242, 242), grid.Rows(0).DefaultCellStyle.BackColor)
                   Assert.Equal(Color.FromArgb(240, 253, 244), grid.Rows(1).DefaultCellStyle.BackColor)
               End Sub)
    End Sub

End Class
