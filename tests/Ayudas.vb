Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' What the tests share: temporary folders, and the two forms opened as a calling program does.
''' </summary>
Module Ayudas

    ''' <summary>
    ''' The log that Comun.Anadelogtxt appends to; the test without a manifest reads it.
    ''' </summary>
    Public ReadOnly RutaLog As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\GestionParlamento\Errores.log"

    Function CarpetaTemporal() As String
        ' The "N" format of a new GUID gives a unique name. The trailing separator lets callers
        ' append file names directly, as Publicador and Actualizador expect of folder arguments.
        Dim ruta = Path.Combine(Path.GetTempPath(), "AutoActualizador" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(ruta)
        Return ruta
    End Function

    Sub Escribe(directorio As String, nombre As String, contenido As String)
        ' Creates any subfolder in the name first; for example, "sub\b.txt" creates "sub".
        Directory.CreateDirectory(Path.GetDirectoryName(directorio & nombre))
        File.WriteAllText(directorio & nombre, contenido)
    End Sub

    Function Publica(origen As String, destino As String, copias As String, Optional ficheros As List(Of String) = Nothing) As Publicador
        ' By default every file under origin is taken recursively, as Programa does.
        If ficheros Is Nothing Then ficheros = Directory.GetFiles(origen, "*", SearchOption.AllDirectories).ToList()
        ' "AutoActualizador.dll" is the initial DLL whose version Publicador checks.
        Dim publicador As New Publicador(ficheros, origen, destino, destino & "Versiones.xml", "AutoActualizador.dll", copias)
        publicador.ShowDialog()
        Return publicador
    End Function

    ''' <summary>
    ''' Runs accion and answers each message box that it opens with the given button, as a user would;
    ''' returns the titles of the boxes answered.
    ''' </summary>
    Function Responde(respuesta As DialogResult, accion As Action) As List(Of String)
        Dim titulos As New List(Of String)
        ' A Windows Forms timer ticks on the UI thread, so it keeps firing while accion blocks in
        ' a modal ShowDialog loop.
        Using reloj As New Timer With {.Interval = 200}
            AddHandler reloj.Tick, Sub()
                                       ' Publicador is left out so the form under test is not
                                       ' closed. ToList takes a snapshot, because setting
                                       ' DialogResult closes a form and changes OpenForms.
                                       For Each caja In Application.OpenForms.OfType(Of Form).Where(Function(f) Not TypeOf f Is Publicador).ToList()
                                           titulos.Add(caja.Text)
                                           caja.DialogResult = respuesta
                                       Next
                                   End Sub
            reloj.Start()
            accion()
        End Using
        Return titulos
    End Function

    Function Actualiza(url As String, directorio As String, soloComprueba As Boolean) As Actualizador
        ' The process name matches no running process.
        Dim actualizador As New Actualizador(directorio & "Versiones.xml", directorio, url & "Versiones.xml", url, "ProcesoQueNoExiste", "", soloComprueba)
        actualizador.ShowDialog()
        Return actualizador
    End Function

End Module
