Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Serves a folder over HTTP on 127.0.0.1 and a free port, as the web server that hosts the
''' releases does, and records the path of every request. The query string is ignored.
''' </summary>
Public Class ServidorHttp
    Implements IDisposable

    Private ReadOnly _Oyente As New HttpListener
    Public ReadOnly Url As String
    Public ReadOnly Pedidos As New List(Of String)

    Public Sub New(directorio As String)
        ' Port 0 makes the system pick a free port.
        Url = "http://127.0.0.1:" & PuertoLibre() & "/"
        _Oyente.Prefixes.Add(Url)
        _Oyente.Start()
        ' A background thread does not keep the test process alive after the tests finish.
        Dim hilo As New Thread(Sub() Atiende(directorio)) With {.IsBackground = True}
        hilo.Start()
    End Sub

    Public Shared Function PuertoLibre() As Integer
        Dim socket As New TcpListener(IPAddress.Loopback, 0)
        socket.Start()
        Dim puerto = CType(socket.LocalEndpoint, IPEndPoint).Port
        socket.Stop()
        Return puerto
    End Function

    Private Sub Atiende(directorio As String)
        While _Oyente.IsListening
            Dim contexto As HttpListenerContext
            Try
                contexto = _Oyente.GetContext()
            Catch ex As Exception
                Return
            End Try
            ' The path is unescaped and its leading slash dropped, so "/sub/a.txt.zip" is recorded
            ' as "sub/a.txt.zip", the form the tests compare.
            Dim ruta = Uri.UnescapeDataString(contexto.Request.Url.AbsolutePath).TrimStart("/"c)
            ' Pedidos is written on this thread while the tests read it on theirs.
            SyncLock Pedidos
                Pedidos.Add(ruta)
            End SyncLock
            Dim fichero = Path.Combine(directorio, ruta)
            If File.Exists(fichero) Then
                Dim contenido = File.ReadAllBytes(fichero)
                ' The length is set before the body is written.
                contexto.Response.ContentLength64 = contenido.Length
                contexto.Response.OutputStream.Write(contenido, 0, contenido.Length)
            Else
                ' A missing file gets a 404, which the download tests expect to throw.
                contexto.Response.StatusCode = 404
            End If
            contexto.Response.Close()
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Oyente.Close()
    End Sub

End Class
