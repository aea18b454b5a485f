' Holds one scheduled task's settings as a data contract, so DataContractSerializer reads and
' writes its DataMember properties.
Imports System.Runtime.Serialization

<DataContract>
Public Class TareaProgramada
    <DataMember> Public Property Nombre As String
    <DataMember> Public Property Perfil As String
    <DataMember> Public Property Tipo As String
    <DataMember> Public Property FechaHora As DateTime
    <DataMember> Public Property IntervaloMinutos As Integer
    <DataMember> Public Property DiaSemana As Integer
    <DataMember> Public Property Activa As Boolean
    ''' <summary>
    ''' Nullable, so a task can be stored without any last-run time.
    ''' </summary>
    <DataMember> Public Property UltimaEjecucion As DateTime?
End Class
