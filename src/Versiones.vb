''' <summary>
''' The manifest of a release: one entry per published file, saved as XML beside the zips.
''' </summary>
Public Class Versiones
    Public Property Archivos As New List(Of ArchivoAplicacion)
End Class
