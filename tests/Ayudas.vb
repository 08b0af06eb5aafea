Imports System.IO

''' <summary>
''' What the tests share: temporary folders, and the two forms opened as a calling program does.
''' </summary>
Module Ayudas

    Public ReadOnly RutaLog As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\GestionParlamento\Errores.log"

    Function CarpetaTemporal() As String
        Dim ruta = Path.Combine(Path.GetTempPath(), "AutoActualizador" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(ruta)
        Return ruta
    End Function

    Sub Escribe(directorio As String, nombre As String, contenido As String)
        Directory.CreateDirectory(Path.GetDirectoryName(directorio & nombre))
        File.WriteAllText(directorio & nombre, contenido)
    End Sub

    Function Publica(origen As String, destino As String, copias As String, Optional ficheros As List(Of String) = Nothing) As Publicador
        If ficheros Is Nothing Then ficheros = Directory.GetFiles(origen, "*", SearchOption.AllDirectories).ToList()
        Dim publicador As New Publicador(ficheros, origen, destino, destino & "Versiones.xml", "AutoActualizador.dll", copias)
        publicador.ShowDialog()
        Return publicador
    End Function

    Function Actualiza(url As String, directorio As String, soloComprueba As Boolean) As Actualizador
        Dim actualizador As New Actualizador(directorio & "Versiones.xml", directorio, url & "Versiones.xml", url, "ProcesoQueNoExiste", "", soloComprueba)
        actualizador.ShowDialog()
        Return actualizador
    End Function

End Module
