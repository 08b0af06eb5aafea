Imports System.IO
Imports Xunit

''' <summary>
''' Each test serves the release published into _Destino through ServidorHttp, runs Actualizador
''' through Actualiza, and then checks the local folder and the paths the server recorded.
''' </summary>
Public Class ActualizadorPruebas

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own fresh folders and its
    ''' own publication.
    ''' </summary>
    Private ReadOnly _Origen As String = CarpetaTemporal()
    Private ReadOnly _Destino As String = CarpetaTemporal()

    ''' <summary>
    ''' Each test starts with three files published from _Origen into _Destino.
    ''' </summary>
    Public Sub New()
        Escribe(_Origen, "a.txt", "igual")
        Escribe(_Origen, Path.Combine("sub", "b.txt"), "falta")
        Escribe(_Origen, "c.txt", "nuevo")
        ' The third folder takes the backup copies; none of the tests here looks at it.
        Publica(_Origen, _Destino, CarpetaTemporal())
    End Sub

    <Fact>
    Sub ComprobarSoloDiceSiHayActualizacionesSinDescargarlas()
        Using servidor As New ServidorHttp(_Destino)
            Dim vacia = CarpetaTemporal()
            ' Check mode is used on an empty folder.
            Assert.True(Actualiza(servidor.Url, vacia, True).ActualizacionesPendientes)
            ' The server sees only the manifest request, so checking downloads no zip.
            Assert.Equal({"Versiones.xml"}, servidor.Pedidos)
            ' The remote manifest is saved locally and is the only file left afterwards.
            Assert.Equal({vacia & "Versiones.xml"}, Directory.GetFiles(vacia, "*", SearchOption.AllDirectories))

            Dim igual = CarpetaTemporal()
            ' A copy of the origin tree makes every local hash match the manifest, so nothing is
            ' pending.
            CopiaDirectorio(_Origen, igual, True, True, Nothing, Nothing, 0, False, True)
            Assert.False(Actualiza(servidor.Url, igual, True).ActualizacionesPendientes)
        End Using
    End Sub

    <Fact>
    Sub ActualizarDescargaLoQueFaltaOCambioYDejaLoDemas()
        Dim local = CarpetaTemporal()
        Escribe(local, "a.txt", "igual")
        ' a.txt matches the release, c.txt differs and sub/b.txt is missing, which covers all
        ' three cases.
        Escribe(local, "c.txt", "viejo")
        Using servidor As New ServidorHttp(_Destino)
            Dim actualizador = Actualiza(servidor.Url, local, False)

            Assert.True(actualizador.ActualizacionesPendientes)
            Assert.Equal("", actualizador._MensajeError)
            For Each nombre In {"a.txt", Path.Combine("sub", "b.txt"), "c.txt"}
                Assert.Equal(File.ReadAllText(_Origen & nombre), File.ReadAllText(local & nombre))
            Next
            ' Only files whose content differs or is missing are fetched; a.txt has a matching
            ' hash and is never requested.
            Assert.Contains("c.txt.zip", servidor.Pedidos)
            Assert.DoesNotContain("a.txt.zip", servidor.Pedidos)
        End Using
    End Sub

    <Fact>
    Sub SinManifiestoDejaElMensajeYUnaLineaEnElLog()
        ' The log is shared across runs, so only the text appended after this length is checked.
        Dim antes = If(File.Exists(RutaLog), File.ReadAllText(RutaLog).Length, 0)

        ' The port is free and then released, so nothing answers and fetching the manifest fails.
        Dim actualizador = Actualiza("http://127.0.0.1:" & ServidorHttp.PuertoLibre() & "/", CarpetaTemporal(), True)

        Assert.StartsWith("No se ha podido comprobar nuevas versiones.", actualizador._MensajeError)
        ' The failure is reported through _MensajeError and the log, while Error stays False.
        Assert.False(actualizador.Error)
        Assert.Contains("Error en actualizador.shown.", File.ReadAllText(RutaLog).Substring(antes))
    End Sub

    <Fact>
    Sub DescargaFicheroHTTPCreaLaCarpetaYLanzaSiFalla()
        Using servidor As New ServidorHttp(_Origen)
            ' Empty paths are enough here because only the download method is used.
            Dim actualizador As New Actualizador("", "", "", "", "ProcesoQueNoExiste", "", True)
            ' The folder "nueva" does not exist yet; the download must create it.
            Dim carpeta = CarpetaTemporal() & "nueva" & Path.DirectorySeparatorChar
            actualizador.DescargaFicheroHTTP(servidor.Url & "a.txt", carpeta & "a.txt")
            Assert.Equal("igual", File.ReadAllText(carpeta & "a.txt"))
            Assert.ThrowsAny(Of Exception)(Sub() actualizador.DescargaFicheroHTTP(servidor.Url & "falta.txt", carpeta & "falta.txt"))
        End Using
    End Sub

    <Fact>
    Sub LaConfiguracionGuardadaSeLeeIgual()
        Dim ruta = CarpetaTemporal() & "Configuracion.xml"
        ' Round trip through the shared XML helpers.
        serializar(New ConfiguracionAplicacion With {.RutaAplicacion = "app", .RutaLanzador = "lanzador"}, ruta)

        Dim leida As ConfiguracionAplicacion = DeserializaFichero(ruta, GetType(ConfiguracionAplicacion))

        Assert.Equal("app", leida.RutaAplicacion)
        Assert.Equal("lanzador", leida.RutaLanzador)
    End Sub

End Class
