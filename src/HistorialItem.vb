''' <summary>
''' Records one past run as strings only, including Simulacion and ExitCode, with no logic.
''' </summary>
Public Class HistorialItem
    Public Property Fecha As String
    Public Property Origen As String
    Public Property Destino As String
    Public Property Simulacion As String
    Public Property ExitCode As String
    Public Property Resumen As String
End Class
