' Working replacement for Windows' robocopy.exe, which these machines lack. It copies for real
' with System.IO and reads its arguments as Form1.ConstruirArgumentos writes them:
' "SOURCE" "DEST" patterns... switches... Its summary is robocopy's table, whose Files row
' Form1.ParsearResumen reads, and its exit code the one Form1.InterpretarExitCode reads.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading

Module Program

    ''' <summary>
    ''' Any switch outside this list makes LeerArgumentos throw, and the run ends with code 16.
    ''' Robocopy itself accepts many more switches, such as /PURGE or /MOV.
    ''' </summary>
    Private ReadOnly conocidas As String() = {"S", "E", "MIR", "L", "XF", "XD", "XO", "XN", "XC", "XX", "FFT", "DCOPY", "R", "W", "Z", "B", "MT", "COPY", "NFL", "NDL", "NP", "LOG+", "TEE"}
    Private ReadOnly opciones As New HashSet(Of String)()
    Private ReadOnly patrones As New List(Of String)()
    Private ReadOnly excluirArchivos As New List(Of String)()
    Private ReadOnly excluirCarpetas As New List(Of String)()
    Private reintentos As Integer = 1000000
    Private espera As Integer = 30
    Private log As StreamWriter
    Private copiados, omitidos, desiguales, fallidos, extras As Integer
    Private codigo As Integer

    Function Main(args As String()) As Integer
        ' Mono splits a quoted "\\server\share" of the source or destination as a shell would, into
        ' \server\share, so the leading "\\" is put back.
        For i As Integer = 0 To Math.Min(args.Length, 2) - 1
            If args(i).StartsWith("\") Then args(i) = "\\" & args(i).TrimStart("\"c)
        Next
        Try
            LeerArgumentos(args)
        Catch ex As Exception
            Escribir("ERROR : Invalid parameter: " & ex.Message)
            Return 16
        End Try

        Try
            ' No banner and no Started or Ended lines are written, unlike robocopy's own output.
            ' The output begins straight at the dashes and the Source line.
            Escribir(New String("-"c, 78))
            Escribir("   Source : " & args(0))
            Escribir("     Dest : " & args(1))
            Escribir("    Files : " & String.Join(" ", patrones))
            Escribir("  Options : " & String.Join(" ", args.Skip(2).SkipWhile(Function(a) Not a.StartsWith("/"))))
            Escribir(New String("-"c, 78))
            If Not Directory.Exists(args(0)) Then
                Escribir("ERROR : The source folder does not exist: " & args(0))
                Return 16
            End If

            ProcesarCarpeta(args(0), args(1), True)

            Escribir(New String("-"c, 78))
            Escribir("               Total    Copied   Skipped  Mismatch    FAILED    Extras")
            ' Only the Files row is written; robocopy also prints Dirs, Bytes and Times rows.
            ' Extra folders are not counted in any column here; they only set bit 2 of the exit
            ' code.
            Escribir(String.Format("   Files :{0,10}{1,10}{2,10}{3,10}{4,10}{5,10}", copiados + omitidos + desiguales + fallidos, copiados, omitidos, desiguales, fallidos, extras))
            If copiados > 0 Then codigo = codigo Or 1
            If fallidos > 0 Then codigo = codigo Or 8
            Return codigo
        Finally
            If log IsNot Nothing Then log.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' A switch is "/" and a known name, optionally ":value"; anything else after the two paths is
    ''' a file pattern, or an item of the /XF or /XD list that it follows.
    ''' </summary>
    Private Sub LeerArgumentos(args As String())
        If args.Length < 2 Then Throw New ArgumentException("source and destination are required")
        Dim lista As List(Of String) = patrones
        For Each arg As String In args.Skip(2)
            Dim nombre As String = If(arg.StartsWith("/"), arg.Substring(1).Split(":"c)(0).ToUpperInvariant(), "")
            If Not conocidas.Contains(nombre) Then
                If lista Is Nothing OrElse (lista Is patrones AndAlso arg.StartsWith("/")) Then Throw New ArgumentException(arg)
                lista.Add(arg)
                Continue For
            End If
            Dim valor As String = If(arg.Contains(":"), arg.Substring(arg.IndexOf(":"c) + 1), "")
            lista = Nothing
            ' Only /XF, /XD, /R, /W and /LOG+ act through a value. /MT:n, /COPY:flags, /Z and /B
            ' are only recorded, so files are copied one at a time with File.Copy and a set last
            ' write time. Robocopy would use n threads, restartable or backup mode, and the parts
            ' that /COPY names.
            Select Case nombre
                Case "XF" : lista = excluirArchivos
                Case "XD" : lista = excluirCarpetas
                Case "R" : reintentos = Integer.Parse(valor)
                Case "W" : espera = Integer.Parse(valor)
                Case "LOG+" : log = New StreamWriter(valor, True)
            End Select
            opciones.Add(nombre)
        Next
        If patrones.Count = 0 Then patrones.Add("*.*")
    End Sub

    ''' <summary>
    ''' Writes a line to the log given by /LOG+, and to the console when there is no log or /TEE.
    ''' </summary>
    Private Sub Escribir(linea As String)
        If log Is Nothing OrElse opciones.Contains("TEE") Then Console.WriteLine(linea)
        If log IsNot Nothing Then log.WriteLine(linea)
    End Sub

    Private Sub Linea(tipo As String, tamaño As Long, ruta As String, sinLinea As String)
        If Not opciones.Contains(sinLinea) Then Escribir(String.Format(vbTab & "{0,-14}{1,12}" & vbTab & "{2}", tipo, tamaño, ruta))
    End Sub

    ''' <summary>
    ''' Wildcard match of a name, ignoring case; "*.*" matches every name.
    ''' </summary>
    Private Function Coincide(nombre As String, lista As List(Of String)) As Boolean
        Return lista.Any(Function(p) Regex.IsMatch(nombre, "^" & Regex.Escape(If(p = "*.*", "*", p)).Replace("\*", ".*").Replace("\?", ".") & "$", RegexOptions.IgnoreCase))
    End Function

    Private Function Nombres(rutas As String()) As IEnumerable(Of String)
        Return rutas.Select(Function(r) Path.GetFileName(r)).OrderBy(Function(n) n, StringComparer.Ordinal)
    End Function

    Private Sub ProcesarCarpeta(origen As String, destino As String, raiz As Boolean)
        Dim listar As Boolean = opciones.Contains("L")
        Dim espejo As Boolean = opciones.Contains("MIR")
        Dim vacias As Boolean = espejo OrElse opciones.Contains("E")
        Dim existe As Boolean = Directory.Exists(destino)
        Dim archivos As List(Of String) = Nombres(Directory.GetFiles(origen)).Where(Function(n) Coincide(n, patrones) AndAlso Not Coincide(n, excluirArchivos)).ToList()

        Linea(If(existe, "", "New Dir"), archivos.Count, destino, "NDL")
        If Not existe AndAlso Not listar AndAlso (raiz OrElse vacias) Then Directory.CreateDirectory(destino)

        For Each nombre As String In archivos
            Dim archivoOrigen As String = Path.Combine(origen, nombre)
            Dim archivoDestino As String = Path.Combine(destino, nombre)
            Dim tamaño As Long = New FileInfo(archivoOrigen).Length
            If Directory.Exists(archivoDestino) Then
                Linea("*Mismatch", tamaño, archivoOrigen, "NFL")
                desiguales += 1
                codigo = codigo Or 4
                Continue For
            End If

            Dim tipo As String = "New File"
            If File.Exists(archivoDestino) Then
                Dim diferencia As Double = (File.GetLastWriteTimeUtc(archivoOrigen) - File.GetLastWriteTimeUtc(archivoDestino)).TotalSeconds
                ' Times are set here to the microsecond, so 1 ms is the tolerance without /FFT.
                If Math.Abs(diferencia) <= If(opciones.Contains("FFT"), 2, 0.001) Then
                    tipo = If(tamaño = New FileInfo(archivoDestino).Length, "", "Changed")
                Else
                    tipo = If(diferencia > 0, "Newer", "Older")
                End If
            End If
            If tipo = "" OrElse (tipo = "Changed" AndAlso opciones.Contains("XC")) OrElse (tipo = "Newer" AndAlso opciones.Contains("XN")) OrElse (tipo = "Older" AndAlso opciones.Contains("XO")) Then
                omitidos += 1
                Continue For
            End If

            Linea(tipo, tamaño, archivoOrigen, "NFL")
            If listar OrElse CopiarArchivo(archivoOrigen, archivoDestino) Then
                copiados += 1
                If Not opciones.Contains("NP") Then Escribir("  100%")
            Else
                Linea("*FAILED File", tamaño, archivoOrigen, "")
                fallidos += 1
            End If
        Next

        Dim recursivo As Boolean = vacias OrElse opciones.Contains("S")
        If existe AndAlso Not opciones.Contains("XX") Then
            Dim enOrigen = Function(n As String) File.Exists(Path.Combine(origen, n)) OrElse Directory.Exists(Path.Combine(origen, n))
            For Each nombre As String In Nombres(Directory.GetFiles(destino)).Where(Function(n) Coincide(n, patrones) AndAlso Not Coincide(n, excluirArchivos) AndAlso Not enOrigen(n))
                Dim extra As String = Path.Combine(destino, nombre)
                extras += 1
                codigo = codigo Or 2
                Linea("*EXTRA File", New FileInfo(extra).Length, extra, "NFL")
                If espejo AndAlso Not listar Then File.Delete(extra)
            Next
            For Each nombre As String In Nombres(Directory.GetDirectories(destino)).Where(Function(n) recursivo AndAlso Not Coincide(n, excluirCarpetas) AndAlso Not enOrigen(n))
                Dim extra As String = Path.Combine(destino, nombre)
                codigo = codigo Or 2
                Linea("*EXTRA Dir", 0, extra, "NDL")
                If espejo AndAlso Not listar Then Directory.Delete(extra, True)
            Next
        End If

        If recursivo Then
            For Each nombre As String In Nombres(Directory.GetDirectories(origen))
                Dim carpetaOrigen As String = Path.Combine(origen, nombre)
                If Coincide(nombre, excluirCarpetas) OrElse excluirCarpetas.Contains(carpetaOrigen) Then Continue For
                If File.Exists(Path.Combine(destino, nombre)) Then
                    Linea("*Mismatch", 0, carpetaOrigen, "NDL")
                    codigo = codigo Or 4
                    Continue For
                End If
                ProcesarCarpeta(carpetaOrigen, Path.Combine(destino, nombre), False)
            Next
        End If

        If opciones.Contains("DCOPY") AndAlso Not listar AndAlso Directory.Exists(destino) Then
            Directory.SetLastWriteTimeUtc(destino, Directory.GetLastWriteTimeUtc(origen))
        End If
    End Sub

    ''' <summary>
    ''' Copies one file with its time, retrying /R times, /W seconds apart. /S without /E creates a
    ''' folder only here, when a file goes into it, so folders without files are left out.
    ''' </summary>
    Private Function CopiarArchivo(origen As String, destino As String) As Boolean
        For intento As Integer = 0 To reintentos
            Try
                Directory.CreateDirectory(Path.GetDirectoryName(destino))
                File.Copy(origen, destino, True)
                File.SetLastWriteTimeUtc(destino, File.GetLastWriteTimeUtc(origen))
                Return True
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                Escribir("ERROR : copying " & origen & " : " & ex.Message)
                If intento < reintentos Then
                    Escribir("Waiting " & espera & " seconds... Retrying...")
                    Thread.Sleep(espera * 1000)
                End If
            End Try
        Next
        Return False
    End Function

End Module
