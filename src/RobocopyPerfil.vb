' Describes a copy-job profile for storage through the DataContract serializer, carrying the same
' settings as a queued job plus a protected form of the UNC password.
Imports System.Runtime.Serialization

''' <summary>
''' Because DataContract is opt-in, a property added without DataMember is left out of saved
''' profiles and reads back as Nothing, zero or False.
''' </summary>
<DataContract>
Public Class RobocopyPerfil
    <DataMember> Public Property Origen As String
    <DataMember> Public Property Destino As String
    <DataMember> Public Property Filtro As String
    <DataMember> Public Property RutaLog As String
    <DataMember> Public Property ExcluirArchivos As String
    <DataMember> Public Property ExcluirCarpetas As String
    ''' <summary>
    ''' No member sets IsRequired, so a field missing from a stored profile loads as its default,
    ''' for example 0 here.
    ''' </summary>
    <DataMember> Public Property Reintentos As Integer
    <DataMember> Public Property Espera As Integer
    <DataMember> Public Property Hilos As Integer
    <DataMember> Public Property Subdirectorios As Boolean
    <DataMember> Public Property IncluyeVacios As Boolean
    <DataMember> Public Property ModoEspejo As Boolean
    <DataMember> Public Property Reiniciable As Boolean
    <DataMember> Public Property BackupMode As Boolean
    <DataMember> Public Property FFT As Boolean
    <DataMember> Public Property XO As Boolean
    <DataMember> Public Property XN As Boolean
    <DataMember> Public Property XC As Boolean
    <DataMember> Public Property XX As Boolean
    <DataMember> Public Property NP As Boolean
    <DataMember> Public Property TEE As Boolean
    <DataMember> Public Property GuardarLog As Boolean
    <DataMember> Public Property MultiHilo As Boolean
    <DataMember> Public Property CopiarSeguridad As Boolean
    <DataMember> Public Property FijarFechas As Boolean
    <DataMember> Public Property SinProgreso As Boolean
    <DataMember> Public Property UsarCredencialesUNC As Boolean
    <DataMember> Public Property UNCUsuario As String
    ''' <summary>
    ''' Saved profiles leave UNCPassword empty and hold the password in UNCPasswordProtegida,
    ''' protected for the current Windows user. An older profile keeps it here as typed.
    ''' </summary>
    <DataMember> Public Property UNCPassword As String
    ''' <summary>
    ''' A profile lacking this member loads it as Nothing, the case in which UNCPassword carries the
    ''' value.
    ''' </summary>
    <DataMember> Public Property UNCPasswordProtegida As String
End Class
