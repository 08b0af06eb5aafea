''' <summary>
''' Serializable holder for two paths, the application's and its launcher's.
''' </summary>
<Serializable> _
Public Class ConfiguracionAplicacion
    Public Property RutaAplicacion As String
    Public Property RutaLanzador As String
End Class
