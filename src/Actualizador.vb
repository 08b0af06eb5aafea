Imports System.Windows.Forms
Imports System
Imports System.Net
Imports Ionic.Zip
Imports System.ComponentModel
Imports System.Threading
Imports System.IO
Imports System.Xml.Serialization
Imports System.Linq

Public Class Actualizador

    ''' <summary>
    ''' Set to True only when the outer handler in Actualizador_Shown catches an exception, so the
    ''' caller can tell that the update pass itself failed.
    ''' </summary>
    Friend [Error] As Boolean

    Dim _SoloComprueba As Boolean
    Dim _FicheroVersiones As String
    Private Shared Property manuallyLoadedAssemblies As New List(Of String)
    ''' <summary>
    ''' DescargaCompleta and ErrorDescarga are shared between DescargaFicheroHTTP and FinDescarga.
    ''' They are reset before each download, and FinDescarga sets exactly one of them to end the
    ''' wait loop.
    ''' </summary>
    Private DescargaCompleta As Boolean
    Private ErrorDescarga As Boolean

    Dim _UrlDescargaVersiones As String
    Dim _UrlDescargaArchivos As String
    Dim _DirectorioArchivos As String
    Dim _NombreProceso As String
    ''' <summary>
    ''' Holds the message passed to the constructor. It can be replaced with download error text,
    ''' the last caught exception message, or the marker "INSTANCIAS_ABIERTAS".
    ''' </summary>
    Friend _MensajeError As String

    ''' <summary>
    ''' Becomes True at the first listed file that is missing locally or whose hash differs. It
    ''' stays False when the list is empty or every file matches.
    ''' </summary>
    Friend ActualizacionesPendientes As Boolean

    ''' <summary>
    ''' Appends a timestamped line and scrolls to it. Refresh repaints at once, because
    ''' Actualizador_Shown runs its long work on the UI thread.
    ''' </summary>
    Private Sub AñadirInfo(mensaje As String)
        ListViewInformacion.Items.Add(Date.Now.ToString + " " + mensaje)
        ListViewInformacion.Items(ListViewInformacion.Items.Count - 1).EnsureVisible()
        ListViewInformacion.Refresh()
    End Sub

    ''' <summary>
    ''' Same as AñadirInfo, but the new line is shown in red.
    ''' </summary>
    Private Sub AñadirError(mensaje As String)
        ListViewInformacion.Items.Add(Date.Now.ToString + " " + mensaje)
        ListViewInformacion.Items(ListViewInformacion.Items.Count - 1).ForeColor = Color.Red
        ListViewInformacion.Items(ListViewInformacion.Items.Count - 1).EnsureVisible()
        ListViewInformacion.Refresh()
    End Sub

    ''' <summary>
    ''' Fits the Mensaje column to the list width and puts the process name in the title.
    ''' </summary>
    Private Sub Actualizador_Load(sender As Object, e As EventArgs) Handles Me.Load
        Mensaje.Width = ListViewInformacion.Width - 4
        Me.Text = "Actualizando " + _NombreProceso
    End Sub

    ''' <summary>
    ''' Runs the whole update pass once the form is visible: download the versions file, compare
    ''' hashes, wait for the target process to close, then download and unzip each changed file. The
    ''' form hides at the end whatever the outcome.
    ''' </summary>
    Private Sub Actualizador_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        AñadirInfo("Buscando Actualizaciones...")


        Dim lVersiones As Versiones = Nothing
        Dim intento As Integer = 0
        Try
            ' Removes any earlier copy, so the file deserialized below comes from this run's
            ' download.
            If System.IO.File.Exists(_FicheroVersiones) Then System.IO.File.Delete(_FicheroVersiones)

            Try
                Dim ultimoError As Exception = Nothing
                ' Tries the versions download up to three times, 5 s apart. With three failures,
                ' intento goes 1, 2, 3, the loop ends, and the last error is rethrown.
                Do
                    Try
                        DescargaFicheroHTTP(_UrlDescargaVersiones, _FicheroVersiones)
                        Exit Do
                    Catch ex As Exception
                        ultimoError = ex
                        intento = intento + 1
                        AñadirInfo("Buscando Actualizaciones. Intento " + intento.ToString() + " ...")
                        System.Threading.Thread.Sleep(5000)
                        Continue Do
                    End Try
                Loop Until intento > 2

                If intento > 2 Then
                    Throw New Exception("No se ha podido comprobar nuevas versiones. " + ultimoError.Message)
                End If

                lVersiones = DeserializaFichero(_FicheroVersiones, GetType(Versiones))
                For Each objversion In lVersiones.Archivos
                    Dim rutafichero As String = _DirectorioArchivos + objversion.NombreFichero

                    If System.IO.File.Exists(rutafichero) Then
                        ' Compares the SHA1 listed in the versions file with the SHA1 of the local
                        ' file's bytes; any difference marks an update.
                        ActualizacionesPendientes = (objversion.SHA1 <> SHA1(System.IO.File.ReadAllBytes(rutafichero)))
                    Else
                        ActualizacionesPendientes = True
                    End If
                    If ActualizacionesPendientes = True Then Exit For

                Next


                ' In check-only mode the pass stops here, with only ActualizacionesPendientes
                ' reported.
                If ActualizacionesPendientes = True And Not _SoloComprueba Then

                    '1. Verificamos si la aplicación está abierta. Si está abierta pedimos que la cierre.
                    Dim proceso() As Process
                    Dim contadorIntentoEsperaEjecutable As Integer
                    ' Polls once per second for processes with the target name. The counter
                    ' reaches 6 after about six seconds, and then the wait gives up while proceso
                    ' still holds the last result.
                    While True
                        proceso = Process.GetProcessesByName(_NombreProceso)
                        If proceso.Count = 0 Then Exit While
                        contadorIntentoEsperaEjecutable = contadorIntentoEsperaEjecutable + 1
                        System.Threading.Thread.Sleep(1000)

                        If contadorIntentoEsperaEjecutable > 5 Then
                            Exit While
                        End If
                    End While

                    If proceso.Length > 0 Then
                        MsgBox("Se ha detectado una actualización del programa. Salga de todas las instancias y vuelva a ejecutar el programa")
                        _MensajeError = "INSTANCIAS_ABIERTAS"
                        ' Leaves the inner Try, skipping every download, and continues to
                        ' "Lanzando aplicación".
                        Exit Try
                    End If
                    '2. Descargamos los ficheros.
                    For Each objversion In lVersiones.Archivos
                        ' Appends a timestamp query so each request URL differs from earlier ones.
                        Dim urlzip As String = _UrlDescargaArchivos + objversion.NombreFichero + ".zip?Fecha=" + Now.ToString("yyyyMMddhhmmss")
                        Dim rutafichero As String = _DirectorioArchivos + objversion.NombreFichero
                        Dim actfile As Boolean

                        ' Rechecks each file and downloads only those that are missing or whose
                        ' hash differs.
                        actfile = Not System.IO.File.Exists(rutafichero)
                        If actfile = False Then actfile = (objversion.SHA1 <> SHA1(System.IO.File.ReadAllBytes(rutafichero)))
                        If actfile = True Then
                            AñadirInfo("Descargando Actualización Archivo " + objversion.NombreFichero + " ...")
                            intento = 0
                            ' Each attempt deletes any old zip, downloads it, deletes the current
                            ' file and extracts into the file's directory. Failures raise intento
                            ' 0→1→2→3→4, and the fifth failure throws, so a file gets at most five
                            ' attempts, 1 s apart.
                            Do
                                Try
                                    Dim rutazip As String = rutafichero + ".zip"
                                    If System.IO.File.Exists(rutazip) Then System.IO.File.Delete(rutazip)
                                    DescargaFicheroHTTP(urlzip, rutazip)
                                    If System.IO.File.Exists(rutafichero) Then System.IO.File.Delete(rutafichero)
                                    AñadirInfo("Descomprimiendo Actualización Archivo " + objversion.NombreFichero + " ...")

                                    ExtraeDeZip(rutazip, System.IO.Path.GetDirectoryName(rutafichero))
                                    Exit Do
                                Catch ex As Exception
                                    If intento > 3 Then
                                        ' This propagates to the inner handler below, so the
                                        ' remaining files in the list are not processed.
                                        Throw New Exception("No se ha podido descargar el fichero " + objversion.NombreFichero, ex)
                                    Else
                                        intento = intento + 1
                                        AñadirInfo("Descargando " + objversion.NombreFichero + ". Intento " + intento.ToString() + " ...")
                                    End If
                                    System.Threading.Thread.Sleep(1000)
                                    Continue Do
                                End Try
                            Loop

                        End If
                    Next

                End If

            Catch ex As Exception
                ' Logs and records the message but still reaches "Lanzando aplicación"; only
                ' failures outside this block set Error.
                Comun.Anadelogtxt("Error en actualizador.shown.", ex, System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\GestionParlamento\Errores.log")
                _MensajeError = ex.Message
            End Try

            AñadirInfo("Lanzando aplicación ...")
        Catch ex As Exception
            MsgBox(ex.Message)
            Me.Error = True
        Finally
            ' Hides rather than closes the form, on both success and failure.
            Me.Hide()
        End Try
    End Sub

    Private Sub Actualizador_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        Mensaje.Width = ListViewInformacion.Width - 4
    End Sub

    ''' <summary>
    ''' Creates the destination folder if needed, then starts an asynchronous download. It pumps
    ''' window messages until FinDescarga signals the end, and throws with the error text
    ''' FinDescarga stored.
    ''' </summary>
    Public Sub DescargaFicheroHTTP(httpOrigen As String, RutaDestino As String)
        Try
            If Not System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(RutaDestino)) Then
                CreaEstructuraDirectorio(System.IO.Path.GetDirectoryName(RutaDestino))
            End If

            Using ClienteWeb As New WebClient
                ' These ServicePointManager settings are process-wide and stay in effect after
                ' this download.
                ServicePointManager.Expect100Continue = True
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Ssl3 Or SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12

                DescargaCompleta = False
                ErrorDescarga = False
                AddHandler ClienteWeb.DownloadProgressChanged, AddressOf ProgresoDescarga
                AddHandler ClienteWeb.DownloadFileCompleted, AddressOf FinDescarga

                ClienteWeb.DownloadFileAsync(New Uri(httpOrigen), RutaDestino)

                ' DoEvents lets the progress and completion events, raised on the UI thread, run
                ' while this method waits.
                Do Until DescargaCompleta Or ErrorDescarga
                    Application.DoEvents()
                Loop
                If ErrorDescarga Then
                    Throw New Exception(_MensajeError)
                End If
            End Using
        Catch ex As Exception
            ' Rewraps the error so callers see the same message with the original exception
            ' inside.
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    Private Sub ProgresoDescarga(sender As Object, e As System.Net.DownloadProgressChangedEventArgs)
        ' ProgressPercentage is already 0–100, matching the progress bar's range.
        ProgressBar.Value = e.ProgressPercentage
    End Sub

    Private Sub FinDescarga(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        If e.Error IsNot Nothing Then
            Anadelogtxt("Error en FinDescarga.", e.Error, System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\GestionParlamento\Errores.log")
            ' Combines the error message with the inner exception's message when one exists.
            ' DescargaFicheroHTTP then throws with this text.
            _MensajeError = e.Error.Message + ". En FinDescarga. " + If(e.Error.InnerException Is Nothing, "", e.Error.InnerException.Message)
            ErrorDescarga = True
        Else
            DescargaCompleta = True
        End If
    End Sub


    ''' <summary>
    ''' _DirectorioArchivos and _UrlDescargaArchivos are joined to file names by plain
    ''' concatenation, so they must already end with a separator.
    ''' </summary>
    Public Sub New(FicheroVersiones As String, DirectorioArchivos As String, UrlDescargaVersionesXML As String, UrlDescargaArchivos As String, NombreProceso As String, MensajeError As String, SoloComprueba As Boolean)
        _FicheroVersiones = FicheroVersiones
        _DirectorioArchivos = DirectorioArchivos
        _UrlDescargaVersiones = UrlDescargaVersionesXML
        _UrlDescargaArchivos = UrlDescargaArchivos
        _MensajeError = MensajeError
        _NombreProceso = NombreProceso
        _SoloComprueba = SoloComprueba

        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Converts extracted bytes into a percentage: 512 of 2048 bytes gives 512×100/2048 = 25.
    ''' </summary>
    Private Sub MyExtractProgress(ByVal sender As Object, ByVal e As ExtractProgressEventArgs)
        ' Only update the progress bar as each entry is extracted.
        ProgressBar.Value = CType(e.BytesTransferred * 100 / e.TotalBytesToTransfer, Int32)
    End Sub

End Class
