Imports System.Collections.Concurrent
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives Form1 as the program makes it: every test runs on one UI thread, on a Form1 that is
''' shown under Xvfb, with the profiles and programador.json next to the program cleared first.
''' </summary>
Public Module Pantalla

    Private ReadOnly pendientes As New BlockingCollection(Of Action)()
    Private hiloUI As Thread
    ''' <summary>A new, empty folder for each test's files.</summary>
    Public Carpeta As String

    Public Sub Probar(prueba As Action(Of Form1), Optional preparar As Action = Nothing)
        If hiloUI Is Nothing Then
            hiloUI = New Thread(Sub()
                                    For Each accion As Action In pendientes.GetConsumingEnumerable()
                                        accion()
                                    Next
                                End Sub) With {.IsBackground = True}
            hiloUI.SetApartmentState(ApartmentState.STA)
            hiloUI.Start()
        End If
        Dim fallo As ExceptionDispatchInfo = Nothing
        Dim hecho As New ManualResetEventSlim()
        pendientes.Add(Sub()
                           Carpeta = Path.Combine(Path.GetTempPath(), "telleren-" & Guid.NewGuid().ToString("N"))
                           Directory.CreateDirectory(Carpeta)
                           Limpiar()
                           Try
                               If preparar IsNot Nothing Then preparar()
                               Using f As New Form1()
                                   f.Show()
                                   ' What a window manager does for the maximized window; Xvfb has none.
                                   f.Bounds = Screen.PrimaryScreen.WorkingArea
                                   Application.DoEvents()
                                   Try
                                       prueba(f)
                                   Finally
                                       Campo(Of System.Windows.Forms.Timer)(f, "programadorTimer").Stop()
                                   End Try
                               End Using
                           Catch ex As Exception
                               fallo = ExceptionDispatchInfo.Capture(ex)
                           Finally
                               Directory.Delete(Carpeta, True)
                               Limpiar()
                               hecho.Set()
                           End Try
                       End Sub)
        hecho.Wait()
        If fallo IsNot Nothing Then fallo.Throw()
    End Sub

    ''' <summary>Removes what Form1 keeps next to the program.</summary>
    Private Sub Limpiar()
        If Directory.Exists(Junto("PerfilesRobocopy")) Then Directory.Delete(Junto("PerfilesRobocopy"), True)
        File.Delete(Junto("programador.json"))
        File.Delete(Junto("robocopy.log"))
    End Sub

    ''' <summary>A path next to the program, where Form1 keeps its profiles and tasks.</summary>
    Public Function Junto(nombre As String) As String
        Return Path.Combine(Application.StartupPath, nombre)
    End Function

    ''' <summary>Writes a file of the test's folder, with its folders.</summary>
    Public Function Escribir(ruta As String, Optional texto As String = "x") As String
        Dim completa As String = Path.Combine(Carpeta, ruta)
        Directory.CreateDirectory(Path.GetDirectoryName(completa))
        File.WriteAllText(completa, texto)
        Return completa
    End Function

    ''' <summary>Saves a profile that copies a folder of one file of the test's folder.</summary>
    Public Sub PerfilDeCopia(nombre As String)
        Escribir("src/a.txt")
        Directory.CreateDirectory(Junto("PerfilesRobocopy"))
        File.WriteAllText(Junto("PerfilesRobocopy/" & nombre & ".json"), "{""Origen"":""" & Path.Combine(Carpeta, "src") & """,""Destino"":""" & Path.Combine(Carpeta, "dst") & """}")
    End Sub

    Public Function Campo(Of T)(f As Form1, nombre As String) As T
        Return CType(GetType(Form1).GetField(nombre, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), T)
    End Function

    Public Function Llamar(f As Form1, nombre As String, ParamArray args As Object()) As Object
        Try
            Return GetType(Form1).GetMethod(nombre, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, args)
        Catch ex As TargetInvocationException
            ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
            Return Nothing
        End Try
    End Function

    Public Sub Clic(f As Form1, boton As String)
        Campo(Of Button)(f, boton).PerformClick()
    End Sub

    ''' <summary>
    ''' Pumps the UI thread until the condition holds, as the program's message loop would while
    ''' the run handlers await their process.
    ''' </summary>
    Public Sub Esperar(hecho As Func(Of Boolean), Optional segundos As Integer = 60)
        Dim limite As DateTime = DateTime.Now.AddSeconds(segundos)
        Do Until hecho()
            If DateTime.Now > limite Then Throw New TimeoutException("The screen did not reach the state awaited.")
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>Clicks a run button and waits until the run has set its exit code label.</summary>
    Public Sub Correr(f As Form1, boton As String)
        Clic(f, boton)
        Esperar(Function() Not Campo(Of Label)(f, "lblExitCode").Text.EndsWith("running"))
    End Sub

    ''' <summary>
    ''' Clicks, then answers with OK each message box or dialog that the click opens (a folder or
    ''' file dialog gets the given path first) until as many as asked for are answered, and returns
    ''' the messages' texts and the dialogs' titles.
    ''' </summary>
    Public Function Responder(f As Form1, boton As String, Optional ruta As String = Nothing, Optional ventanas As Integer = 1) As List(Of String)
        Dim vistos As New List(Of String)()
        Dim reloj As New System.Windows.Forms.Timer() With {.Interval = 50}
        AddHandler reloj.Tick, Sub()
                                   For Each ventana As Form In Application.OpenForms
                                       Dim texto As FieldInfo = ventana.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                       Dim dueño As FieldInfo = ventana.GetType().GetField("owner", BindingFlags.NonPublic Or BindingFlags.Instance)
                                       If texto IsNot Nothing Then
                                           vistos.Add(CStr(texto.GetValue(ventana)))
                                       ElseIf TypeOf dueño?.GetValue(ventana) Is FileDialog Then
                                           ' Mono's file dialog takes the name typed in its box when its button is clicked.
                                           Dim dialogo As Object = dueño.GetValue(ventana)
                                           CType(GetType(FileDialog).GetField("fileNameComboBox", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dialogo), Control).Text = ruta
                                           vistos.Add(ventana.Text)
                                           CType(GetType(FileDialog).GetField("openSaveButton", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dialogo), Button).PerformClick()
                                           Exit For
                                       ElseIf dueño IsNot Nothing Then
                                           CType(dueño.GetValue(ventana), FolderBrowserDialog).SelectedPath = ruta
                                           vistos.Add(ventana.Text)
                                       Else
                                           Continue For
                                       End If
                                       ventana.DialogResult = DialogResult.OK
                                       Exit For
                                   Next
                               End Sub
        reloj.Start()
        Clic(f, boton)
        Esperar(Function() vistos.Count >= ventanas)
        reloj.Dispose()
        Return vistos
    End Function

End Module
