Imports System.ComponentModel

''' <summary>
''' The rules and error paths that the jobs rest on, each group through Form1's own members.
''' </summary>
Public Class ReglasTests

    ''' <summary>
    ''' Joins the lines of multi-line inputs, such as an exclusion list or a log, the way a text box
    ''' holds them.
    ''' </summary>
    Private Shared ReadOnly NL As String = Environment.NewLine

    <Fact>
    Public Sub ConstruirArgumentos_EscribeLosModificadoresEnSuOrden()
        Probar(Sub(f)
                   ' Every option is set, so one expected string fixes the place of every switch.
                   ' ExcluirArchivos "*.tmp; ;*.bak" expects /XF "*.tmp" "*.bak": the list is
                   ' split on ";", the blank item is dropped and each item is quoted.
                   ' ExcluirCarpetas is split on the new line instead.
                   Dim todo As New ColaTrabajoItem With {.Origen = "s", .Destino = "d", .Filtro = "*.txt", .RutaLog = "l.log", .ExcluirArchivos = "*.tmp; ;*.bak", .ExcluirCarpetas = "obj" & NL & "bin",
                       .Reintentos = 2, .Espera = 3, .Hilos = 4, .Subdirectorios = True, .IncluyeVacios = True, .Reiniciable = True, .BackupMode = True, .FFT = True, .XO = True, .XN = True, .XC = True,
                       .XX = True, .NP = True, .TEE = True, .GuardarLog = True, .MultiHilo = True, .CopiarSeguridad = True, .FijarFechas = True, .SinProgreso = True}
                   ' Hilos 4 is expected as /MT:4, and CopiarSeguridad and FijarFechas as
                   ' /COPY:DATSOU /DCOPY:T. The True argument (simulate) puts /L after /NFL /NDL,
                   ' and /LOG+ comes last.
                   Assert.Equal("""s"" ""d"" *.txt /S /E /R:2 /W:3 /Z /B /FFT /XO /XN /XC /XX /NP /TEE /MT:4 /COPY:DATSOU /DCOPY:T /NFL /NDL /L /XF ""*.tmp"" ""*.bak"" /XD ""obj"" ""bin"" /LOG+:""l.log""",
                                Llamar(f, "ConstruirArgumentos", True, todo))

                   ' Mirror in place of /S /E, a blank filter as *.*, /L only when simulating, no log without a path.
                   todo.ModoEspejo = True
                   todo.Filtro = " "
                   todo.RutaLog = " "
                   Dim espejo As String = CStr(Llamar(f, "ConstruirArgumentos", False, todo))
                   ' /MIR comes straight after the filter, so /S and /E are left out even though
                   ' Subdirectorios and IncluyeVacios are still True.
                   Assert.StartsWith("""s"" ""d"" *.* /MIR /R:2 /W:3 /Z", espejo)
                   Assert.DoesNotContain(" /L", espejo)

                   ' No log without "Save log", even with a path; no exclusion switch for empty lists.
                   Assert.Equal("""s"" ""d"" *.* /R:0 /W:0", Llamar(f, "ConstruirArgumentos", False, New ColaTrabajoItem With {.Origen = "s", .Destino = "d", .RutaLog = "l.log", .ExcluirArchivos = " ; "}))
               End Sub)
    End Sub

    ''' <summary>
    ''' Each input mimics robocopy lines after the log's "[hh:mm:ss]" prefix. In the table case, the
    ''' Files row "4 3 1 0 0 2" is read by column: Copied=3, Skipped=1, Failed=0 (from FAILED, not
    ''' from Mismatch) and Extras=2. The Dirs row above it is ignored.
    ''' </summary>
    <Fact>
    Public Sub ParsearResumen_LeeLasClavesTrasLaHoraDelLog()
        Probar(Sub(f)
                   ' With no Copied, Skipped, Failed or Extras key in the text, the fixed message
                   ' comes back instead of a summary.
                   Assert.Equal("The summary could not be parsed automatically", Llamar(f, "ParsearResumen", "[10:00:00] Started" & NL & "[10:00:01] Ended"))
                   ' Keys match regardless of case ("extras: 3"), and trailing words after the
                   ' number are ignored ("12 files"). The earlier Copied wins over the later 99,
                   ' and keys never found read 0.
                   Assert.Equal("Copied=12 | Skipped=0 | Failed=0 | Extras=3",
                                Llamar(f, "ParsearResumen", "[10:00:00] Files : *.*" & NL & "[10:00:00]    Copied : 12 files" & NL & "[10:00:00] extras: 3" & NL & "[10:00:01] Copied : 99"))
                   ' Robocopy's own table: the Files row, past the header's "Files : *.*" and the Dirs row.
                   Assert.Equal("Copied=3 | Skipped=1 | Failed=0 | Extras=2",
                                Llamar(f, "ParsearResumen", "[10:00:00]     Files : *.*" & NL & "[10:00:01]                Total    Copied   Skipped  Mismatch    FAILED    Extras" & NL &
                                       "[10:00:01]     Dirs :         2         1         1         0         0         0" & NL & "[10:00:01]    Files :         4         3         1         0         0         2"))
               End Sub)
    End Sub

    <Fact>
    Public Sub InterpretarExitCode_NombraCadaCodigo()
        Probar(Sub(f)
                   ' Codes 0 to 8, then 16, 999 and -1, in that order.
                   Dim textos As String() = Enumerable.Range(0, 9).Concat({16, 999, -1}).Select(Function(c) CStr(Llamar(f, "InterpretarExitCode", c))).ToArray()
                   ' Bits 1, 2 and 4 combine: 3 is copied plus extras, 5 is copied plus
                   ' differences, 7 is all three. Code 4 alone falls to the generic "Finished with
                   ' code" text, as -1 does. Codes 8, 16 and 999 all read as a robocopy error.
                   Assert.Equal({"No changes: everything was already copied", "Successful copy: one or more files copied", "Extra files detected in destination",
                                 "Copied + extras detected", "Finished with code 4", "Copied + differences detected", "Extras + differences detected",
                                 "Copied + extras + differences", "Robocopy error", "Robocopy error", "Robocopy error", "Finished with code -1"}, textos)
               End Sub)
    End Sub

    <Fact>
    Public Sub ObtenerProximaEjecucion_CalculaCadaTipo()
        Probar(Sub(f)
                   Dim proxima = Function(t As TareaProgramada) CDate(Llamar(f, "ObtenerProximaEjecucion", t))
                   ' Drops seconds and fractions. Recurring types are expected on the whole
                   ' minute, while Once returns FechaHora exactly.
                   Dim minuto = Function(d As DateTime) New DateTime(d.Year, d.Month, d.Day, d.Hour, d.Minute, 0)
                   Dim ahora As DateTime = DateTime.Now
                   Dim antes As DateTime = ahora.AddMinutes(-2)
                   Dim despues As DateTime = ahora.AddMinutes(2)
                   ' Turns DayOfWeek, where Sunday is 0, into a Monday-first index. Monday 1 gives
                   ' 0 and Sunday 0 gives 6, the scale DiaSemana is compared on.
                   Dim hoy As Integer = (CInt(ahora.DayOfWeek) + 6) Mod 7

                   ' A Once task returns its FechaHora unchanged, even two minutes in the past.
                   Assert.Equal(antes, proxima(New TareaProgramada With {.Tipo = "Once", .FechaHora = antes}))
                   ' A Daily task with no last run keeps its own slot, although that slot has
                   ' already passed. That is what makes a missed slot due at once.
                   Assert.Equal(minuto(antes), proxima(New TareaProgramada With {.Tipo = "Daily", .FechaHora = antes}))
                   ' After a run at ahora, the slot moves to the next day.
                   Assert.Equal(minuto(antes).AddDays(1), proxima(New TareaProgramada With {.Tipo = "Daily", .FechaHora = antes, .UltimaEjecucion = ahora}))
                   ' DiaSemana (hoy + 6) Mod 7 is yesterday's index, so the next one is six days
                   ' ahead. For example, today Wednesday is 2, DiaSemana is 1 (Tuesday), and the
                   ' result is today + 6 days at the task's time.
                   Assert.Equal(ahora.Date.AddDays(6) + minuto(antes).TimeOfDay, proxima(New TareaProgramada With {.Tipo = "Weekly", .DiaSemana = (hoy + 6) Mod 7, .FechaHora = antes}))
                   ' On its own weekday, with the time passed and no run, today's slot is still
                   ' returned.
                   Assert.Equal(ahora.Date + minuto(antes).TimeOfDay, proxima(New TareaProgramada With {.Tipo = "Weekly", .DiaSemana = hoy, .FechaHora = antes}))
                   ' On its own weekday, a run now pushes the slot a full week ahead.
                   Assert.Equal(ahora.Date.AddDays(7) + minuto(antes).TimeOfDay, proxima(New TareaProgramada With {.Tipo = "Weekly", .DiaSemana = hoy, .FechaHora = antes, .UltimaEjecucion = ahora}))
                   ' Every X minutes with no run starts at FechaHora.
                   Assert.Equal(despues, proxima(New TareaProgramada With {.Tipo = "Every X minutes", .FechaHora = despues, .IntervaloMinutos = 30}))
                   ' After a run, the result is the last run plus the interval: antes + 30
                   ' minutes, whatever FechaHora is.
                   Assert.Equal(antes.AddMinutes(30), proxima(New TareaProgramada With {.Tipo = "Every X minutes", .FechaHora = despues, .IntervaloMinutos = 30, .UltimaEjecucion = antes}))
                   ' Tipo is matched with its exact case; "daily" gives DateTime.MinValue.
                   Assert.Equal(DateTime.MinValue, proxima(New TareaProgramada With {.Tipo = "daily", .FechaHora = antes}))
               End Sub)
    End Sub

    <Fact>
    Public Sub ExtraerRaizUNC_GuardaServidorYRecurso()
        Probar(Sub(f)
                   ' Keeps only "\\server\share" and drops the folders below it.
                   Assert.Equal("\\srv\data", Llamar(f, "ExtraerRaizUNC", "\\srv\data\2024\q1"))
                   ' A server with no share, or a null path, gives an empty string.
                   Assert.Equal("", Llamar(f, "ExtraerRaizUNC", "\\srv"))
                   Assert.Equal("", Llamar(f, "ExtraerRaizUNC", CStr(Nothing)))
               End Sub)
    End Sub

    <Fact>
    Public Sub Temporizador_EjecutaLasTareasDebidas()
        Probar(Sub(f)
                   Dim tareas As BindingList(Of TareaProgramada) = Campo(Of BindingList(Of TareaProgramada))(f, "tareasProgramadas")
                   Dim vencida As New TareaProgramada With {.Nombre = "due", .Perfil = "p", .Tipo = "Once", .FechaHora = DateTime.Now.AddHours(-1), .Activa = True}
                   Dim futura As New TareaProgramada With {.Nombre = "later", .Perfil = "p", .Tipo = "Once", .FechaHora = DateTime.Now.AddHours(1), .Activa = True}
                   Dim huerfana As New TareaProgramada With {.Nombre = "orphan", .Perfil = "gone", .Tipo = "Once", .FechaHora = DateTime.Now.AddHours(-1), .Activa = True}
                   ' FechaHora Today is midnight, so with no last run today's slot has already
                   ' passed.
                   Dim diaria As New TareaProgramada With {.Nombre = "daily", .Perfil = "p", .Tipo = "Daily", .FechaHora = DateTime.Today, .Activa = True}
                   tareas.Add(vencida)
                   tareas.Add(futura)
                   tareas.Add(diaria)
                   tareas.Add(huerfana)
                   ' The Tick handler is called directly with a null sender, so the test does not
                   ' wait for programadorTimer, which Probar stops after each test.
                   Llamar(f, "programadorTimer_Tick", Nothing, EventArgs.Empty)
                   ' The runs end asynchronously; Esperar pumps messages until the scheduler's
                   ' busy flag clears.
                   Esperar(Function() Not Campo(Of Boolean)(f, "programadorEnEjecucion"))

                   ' An automatic Once run disables its task; a task whose profile is gone only logs.
                   Assert.True(vencida.UltimaEjecucion.HasValue)
                   Assert.False(vencida.Activa)
                   Assert.False(futura.UltimaEjecucion.HasValue)
                   Assert.False(huerfana.UltimaEjecucion.HasValue)
                   Assert.True(huerfana.Activa)
                   Assert.Contains("ERROR: Scheduled task profile does not exist: gone", Campo(Of RichTextBox)(f, "txtLog").Text)
                   ' A Daily task whose slot passed today runs, and stays active.
                   Assert.True(diaria.UltimaEjecucion.HasValue)
                   Assert.True(diaria.Activa)
                   ' Only the due Once task and the Daily task ran; the future task and the orphan
                   ' add no row.
                   Assert.Equal(2, Campo(Of BindingList(Of HistorialItem))(f, "historial").Count)

                   ' A manual Once run keeps its task active.
                   Dim grid As DataGridView = Campo(Of DataGridView)(f, "dgvProgramador")
                   ' Row 1 is futura, following the order of the Add calls.
                   grid.CurrentCell = grid.Rows(1).Cells("Nombre")
                   Clic(f, "btnEjecutarTarea")
                   ' The manual run also ends asynchronously, so the test waits for its time
                   ' stamp.
                   Esperar(Function() futura.UltimaEjecucion.HasValue)
                   Assert.True(futura.Activa)
               End Sub,
               Sub() PerfilDeCopia("p"))
    End Sub

    <Fact>
    Public Sub ArchivosDañados_CarganSinRomperLaPantalla()
        Probar(Sub(f)
                   ' A malformed programador.json loads as no tasks and stays as it was.
                   Assert.Empty(Campo(Of BindingList(Of TareaProgramada))(f, "tareasProgramadas"))
                   Assert.Equal("[{not json", File.ReadAllText(Junto("programador.json")))

                   ' A number out of range stops the load partway and is reported.
                   Assert.StartsWith("Error loading profile: ", Responder(f, "btnCargarPerfil").Single())
                   ' Origen is applied before the failing value, so the fields set before the
                   ' error keep the profile's values.
                   Assert.Equal("/from-profile", Campo(Of TextBox)(f, "txtOrigen").Text)
                   ' nudHilos keeps its starting 16, because the 500 from the profile is not
                   ' applied.
                   Assert.Equal(16D, Campo(Of NumericUpDown)(f, "nudHilos").Value)
               End Sub,
               Sub()
                   File.WriteAllText(Junto("programador.json"), "[{not json")
                   Directory.CreateDirectory(Junto("PerfilesRobocopy"))
                   ' Reintentos and Espera 1 load normally; Hilos 500 is the value meant to fail.
                   File.WriteAllText(Junto("PerfilesRobocopy/bad.json"), "{""Origen"":""/from-profile"",""Reintentos"":1,""Espera"":1,""Hilos"":500}")
               End Sub)
    End Sub

    <Fact>
    Public Sub Ejecutar_SinRobocopyRegistraElError999()
        Probar(Sub(f)
                   Dim ruta As String = Environment.GetEnvironmentVariable("PATH")
                   ' With PATH set to the empty test folder, no robocopy can be found and the
                   ' process cannot start.
                   Environment.SetEnvironmentVariable("PATH", Carpeta)
                   Try
                       Campo(Of TextBox)(f, "txtOrigen").Text = Carpeta
                       Clic(f, "btnAñadirCola")
                       Clic(f, "btnEjecutarCola")
                       Esperar(Function() Not Campo(Of Boolean)(f, "colaEnProceso"))
                   Finally
                       ' PATH is restored in Finally so that later tests still find the stub
                       ' programs, even if an assertion fails.
                       Environment.SetEnvironmentVariable("PATH", ruta)
                   End Try
                   Assert.Equal("Error", Campo(Of Label)(f, "lblEstado").Text)
                   ' A process that cannot start is recorded as code 999, both in the history row
                   ' and in the job itself.
                   Assert.Equal("999", Campo(Of BindingList(Of HistorialItem))(f, "historial").Single().ExitCode)
                   Dim trabajo As ColaTrabajoItem = Campo(Of BindingList(Of ColaTrabajoItem))(f, "colaTrabajos").Single()
                   Assert.Equal("Error", trabajo.Estado)
                   Assert.Equal("999", trabajo.ExitCode)
               End Sub)
    End Sub

End Class
