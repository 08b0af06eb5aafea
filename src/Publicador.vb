' Publishes a set of files into a destination folder as individual zip archives and rebuilds a
' versions manifest for them. When the form is first shown, it reads any existing manifest and
' compares the initial DLL's major.minor version with the one being published. It then copies the
' current destination into a backup folder and deletes it. Next it hashes, versions and compresses
' each file and serializes the new manifest. CopiaCorrecta reports the outcome after the form
' hides itself. A separate HTTP download helper blocks the caller while polling flags that its
' completion handler sets.
Imports Ionic.Zip
Imports System.Threading
Imports System.IO
Imports System.Net

Public Class Publicador

    ''' <summary>
    ''' Paths are built by plain concatenation, so the source, destination and backup directories
    ''' must end with a path separator. Each file to publish must start with _DirectorioOrigen,
    ''' because its manifest name is that prefix removed.
    ''' </summary>
    Private _DirectorioOrigen, _DirectorioDestino, _ArchivoVersionesXML, _DLLInicial, _DirectorioCopias As String
    Private Shared Property manuallyLoadedAssemblies As New List(Of String)
    ''' <summary>
    ''' Written only by FinDescarga and polled by DescargaFicheroHTTP; both are reset before each
    ''' download starts.
    ''' </summary>
    Dim DescargaCompleta, ErrorDescarga As Boolean
    Dim _UrlDescargaVersiones As String
    Dim _UrlDescargaArchivos As String
    Dim _DirectorioArchivos As String
    Dim MensajeError As String
    Public Shared RutaArchivos As String
    ''' <summary>
    ''' True only once the new manifest has been written; any exception reaching the outer handler
    ''' leaves it False.
    ''' </summary>
    Public CopiaCorrecta As Boolean

    ''' <summary>
    ''' Refresh forces a repaint because the publishing work in Shown runs on the UI thread without
    ''' returning to the message loop.
    ''' </summary>
    Private Sub AñadirInfo(ByVal mensaje As String)
        ListViewInformacion.Items.Add(DateTime.Now.ToString & " " & mensaje)
        ListViewInformacion.Items(ListViewInformacion.Items.Count - 1).EnsureVisible()
        ListViewInformacion.Refresh()
    End Sub

    ''' <summary>
    ''' Same as AñadirInfo but colours the new line red.
    ''' </summary>
    Private Sub AñadirError(ByVal mensaje As String)
        ListViewInformacion.Items.Add(DateTime.Now.ToString & " " & mensaje)
        ListViewInformacion.Items(ListViewInformacion.Items.Count - 1).ForeColor = Color.Red
        ListViewInformacion.Items(ListViewInformacion.Items.Count - 1).EnsureVisible()
        ListViewInformacion.Refresh()
    End Sub


    Private Sub Publicador_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Keeps the Mensaje control 4 pixels narrower than the list; SizeChanged repeats this.
        Mensaje.Width = ListViewInformacion.Width - 4
    End Sub

    Private Sub Publicador_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Dim Versiones As Versiones
        Dim UltimaVersionAplicacion As ArchivoAplicacion
        Dim VersionActual As String
        Try
            AñadirInfo("Comprobando Versiones...")
            If File.Exists(_ArchivoVersionesXML) Then
                Try
                    Versiones = DeserializaFichero(_ArchivoVersionesXML, GetType(Versiones))
                    ' First throws if the manifest has no entry for the initial DLL. Any exception
                    ' here but the same version shows a message, and publishing continues unless the
                    ' user cancels; the same version always stops it.
                    UltimaVersionAplicacion = (From x In Versiones.Archivos Where x.NombreFichero = _DLLInicial).First
                    VersionActual = ""
                    ' The version check runs only when the initial DLL is among the files being
                    ' published; otherwise VersionActual stays empty and the backup name has no
                    ' version.
                    If _FicherosAPublicar.Contains(_DirectorioOrigen & UltimaVersionAplicacion.NombreFichero) Then
                        Dim ensamblado As Reflection.Assembly = System.Reflection.Assembly.LoadFrom(_DirectorioOrigen & UltimaVersionAplicacion.NombreFichero)
                        VersionActual = ensamblado.GetName.Version.Major.ToString & "." & ensamblado.GetName.Version.Minor.ToString
                        If UltimaVersionAplicacion.Version = VersionActual Then
                            Throw New ApplicationException("La versión actual es la misma que la que intenta publicar")
                        End If
                    End If
                    ' With VersionActual "2.4" the backup folder is "Copia 2.4 " followed by a
                    ' 14-digit timestamp, so repeated backups of one version do not collide.
                    Dim NombreCopia As String = _DirectorioCopias & "Copia " & VersionActual & " " & Now.ToString("yyyyMMddHHmmss")
                    AñadirInfo("Creando Copia Versión Anterior " & NombreCopia)
                    CopiaDirectorio(_DirectorioDestino, NombreCopia, True, True, Nothing, Nothing, 0, False, True)
                    ' The whole destination is removed so files dropped from the list do not
                    ' remain published.
                    Directory.Delete(_DirectorioDestino, True)
                Catch ex As Exception When Not TypeOf ex Is ApplicationException
                    If MsgBox(ex.Message, MsgBoxStyle.OkCancel, "No se ha podido crear la copia de seguridad") = MsgBoxResult.Cancel Then Throw
                End Try

            End If
            ' The manifest is rebuilt from scratch, so it lists only the files in this run.
            Versiones = New Versiones
            For Each f In _FicherosAPublicar
                Dim ArchivoAplicacion As New ArchivoAplicacion
                ' The relative name can include subfolders, which is why the archive's directory
                ' may need creating below.
                ArchivoAplicacion.NombreFichero = f.Substring(_DirectorioOrigen.Length)
                Dim ContenidoFichero = File.ReadAllBytes(f)
                ArchivoAplicacion.SHA1 = SHA1(ContenidoFichero)
                If f.ToLower.EndsWith(".exe") Or f.ToLower.EndsWith(".dll") Then
                    ' The assembly is loaded from the bytes already read for hashing, so each file
                    ' is read once. Files other than .exe or .dll keep no version.
                    Dim ensamblado As System.Reflection.Assembly = System.Reflection.Assembly.Load(ContenidoFichero)
                    ArchivoAplicacion.Version = ensamblado.GetName.Version.Major.ToString & "." & ensamblado.GetName.Version.Minor.ToString
                End If
                Versiones.Archivos.Add(ArchivoAplicacion)
                Dim DirDestino As String = _DirectorioDestino & ArchivoAplicacion.NombreFichero & ".zip"
                If Not Directory.Exists(Path.GetDirectoryName(DirDestino)) Then
                    CreaEstructuraDirectorio(Path.GetDirectoryName(DirDestino))
                End If
                AñadirInfo("Comprimiendo " & ArchivoAplicacion.NombreFichero & "...")
                ComprimeFichero(f, _DirectorioDestino & ArchivoAplicacion.NombreFichero & ".zip")
            Next
            serializar(Versiones, _ArchivoVersionesXML)
            CopiaCorrecta = True
        Catch ex As Exception
            CopiaCorrecta = False
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "Error")
        Finally
            ' The form hides on both success and failure; callers decide what happened from
            ' CopiaCorrecta.
            Me.Hide()
        End Try
    End Sub

    Private Sub Publicador_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        Mensaje.Width = ListViewInformacion.Width - 4
    End Sub

    Public Sub DescargaFicheroHTTP(httpOrigen As String, RutaDestino As String)
        Try
            Using WebClientActualizador As New WebClient
                ' This changes the process-wide protocol setting, not just this client.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.SystemDefault
                AddHandler WebClientActualizador.DownloadProgressChanged, AddressOf ProgresoDescarga
                AddHandler WebClientActualizador.DownloadFileCompleted, AddressOf FinDescarga
                DescargaCompleta = False
                ErrorDescarga = False
                WebClientActualizador.DownloadFileAsync(New System.Uri(httpOrigen), RutaDestino)
                ' Blocks until FinDescarga sets one of the flags, checking every 300 ms; FinDescarga
                ' runs on the form's thread, so its pending messages are processed meanwhile.
                While Not (DescargaCompleta Or ErrorDescarga)
                    System.Windows.Forms.Application.DoEvents()
                    Thread.Sleep(300)
                End While
                If ErrorDescarga Then
                    ' Only the message of the original error survives; its exception type is lost.
                    Throw New Exception(MensajeError)
                End If
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Sub


    Private Sub ProgresoDescarga(sender As Object, e As System.Net.DownloadProgressChangedEventArgs)
        ' ProgressPercentage runs from 0 to 100.
        ProgressBar.Value = e.ProgressPercentage
    End Sub

    Private Sub FinDescarga(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        If e.Error Is Nothing Then
            DescargaCompleta = True
        Else
            MensajeError = e.Error.Message
            ErrorDescarga = True
        End If
    End Sub

    Private Property _FicherosAPublicar As List(Of String)

    ''' <summary>
    ''' Only stores settings; publishing starts in the Shown handler, so the form must be shown to
    ''' do any work.
    ''' </summary>
    Public Sub New(ByVal FicherosAPublicar As List(Of String), ByVal DirectorioOrigen As String, ByVal DirectorioDestino As String, ByVal ArchivoVersionesXML As String, ByVal DllInicial As String, ByVal DirectorioCopias As String)
        _DirectorioOrigen = DirectorioOrigen
        _DirectorioDestino = DirectorioDestino
        _ArchivoVersionesXML = ArchivoVersionesXML
        _DLLInicial = DllInicial
        _DirectorioCopias = DirectorioCopias
        _FicherosAPublicar = FicherosAPublicar
        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
    End Sub

End Class
