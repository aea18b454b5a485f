''' <summary>
''' Holds one queued job: the same Origen, Destino, Filtro, RutaLog, exclusion, Reintentos, Espera,
''' Hilos and switch settings that RobocopyPerfil stores, plus Estado, ExitCode and Resumen for the
''' job's outcome, all as strings. It is a plain property bag with no logic, so unset strings stay
''' Nothing and numbers zero; unlike RobocopyPerfil it has no DataContract attributes and no
''' UNCPasswordProtegida field.
''' </summary>
Public Class ColaTrabajoItem
    Public Property Origen As String
    Public Property Destino As String
    Public Property Filtro As String
    Public Property RutaLog As String
    Public Property ExcluirArchivos As String
    Public Property ExcluirCarpetas As String
    Public Property Reintentos As Integer
    Public Property Espera As Integer
    Public Property Hilos As Integer
    Public Property Subdirectorios As Boolean
    Public Property IncluyeVacios As Boolean
    Public Property ModoEspejo As Boolean
    Public Property Reiniciable As Boolean
    Public Property BackupMode As Boolean
    Public Property FFT As Boolean
    Public Property XO As Boolean
    Public Property XN As Boolean
    Public Property XC As Boolean
    Public Property XX As Boolean
    Public Property NP As Boolean
    Public Property TEE As Boolean
    Public Property GuardarLog As Boolean
    Public Property MultiHilo As Boolean
    Public Property CopiarSeguridad As Boolean
    Public Property FijarFechas As Boolean
    Public Property SinProgreso As Boolean
    Public Property UsarCredencialesUNC As Boolean
    Public Property UNCUsuario As String
    Public Property UNCPassword As String
    Public Property Estado As String
    Public Property ExitCode As String
    Public Property Resumen As String
End Class
