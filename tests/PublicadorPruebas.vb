Imports System.IO
Imports System.Reflection
Imports Ionic.Zip
Imports System.Windows.Forms
Imports Xunit

Public Class PublicadorPruebas

    <Fact>
    Sub PublicaCadaFicheroEnUnZipYLosListaEnElManifiesto()
        Dim origen = CarpetaTemporal(), destino = CarpetaTemporal()
        ' The real assembly gives the initial DLL a genuine assembly version to record and
        ' compare.
        File.Copy(GetType(Publicador).Assembly.Location, origen & "AutoActualizador.dll")
        Escribe(origen, Path.Combine("sub", "a.txt"), "hola")

        Assert.True(Publica(origen, destino, CarpetaTemporal()).CopiaCorrecta)

        Dim versiones As Versiones = DeserializaFichero(destino & "Versiones.xml", GetType(Versiones))
        Dim dll = versiones.Archivos.Single(Function(a) a.NombreFichero = "AutoActualizador.dll")
        Assert.Equal(AssemblyName.GetAssemblyName(origen & "AutoActualizador.dll").Version.ToString(2), dll.Version)
        Dim texto = versiones.Archivos.Single(Function(a) a.NombreFichero = Path.Combine("sub", "a.txt"))
        ' A .txt file gets no version.
        Assert.True(String.IsNullOrEmpty(texto.Version))
        Using algoritmo = Security.Cryptography.SHA1.Create()
            ' The hash is recomputed in the same way as Comun.SHA1, as uppercase hex with no
            ' dashes.
            Assert.Equal(BitConverter.ToString(algoritmo.ComputeHash(File.ReadAllBytes(origen & texto.NombreFichero))).Replace("-", ""), texto.SHA1)
        End Using
        Assert.True(File.Exists(destino & "AutoActualizador.dll.zip"))
        ' The zip path mirrors the relative path plus ".zip", while the entry sits at the archive
        ' root without "sub".
        Using zip = ZipFile.Read(destino & Path.Combine("sub", "a.txt.zip"))
            Assert.Equal({"a.txt"}, zip.EntryFileNames)
        End Using
    End Sub

    <Fact>
    Sub PublicarSobreOtraVersionLaCopiaAntesDeBorrarla()
        Dim origen = CarpetaTemporal(), destino = CarpetaTemporal(), copias = CarpetaTemporal()
        File.Copy(GetType(Publicador).Assembly.Location, origen & "AutoActualizador.dll")
        Escribe(origen, Path.Combine("sub", "a.txt"), "hola")
        ' This first publication creates the release that the second one replaces.
        Publica(origen, destino, copias)

        ' Without the initial DLL in the list its version is not checked, so no message box opens.
        Assert.True(Publica(origen, destino, copias, New List(Of String) From {origen & Path.Combine("sub", "a.txt")}).CopiaCorrecta)

        ' Exactly one backup folder appears. It holds the whole previous release, including the
        ' DLL zip that the second list leaves out.
        Dim copia = Directory.GetDirectories(copias).Single()
        Assert.True(File.Exists(Path.Combine(copia, "Versiones.xml")))
        Assert.True(File.Exists(Path.Combine(copia, "AutoActualizador.dll.zip")))
        Assert.True(File.Exists(Path.Combine(copia, "sub", "a.txt.zip")))
        ' A file missing from the new list is removed from destino.
        Assert.False(File.Exists(destino & "AutoActualizador.dll.zip"))
    End Sub

    <Fact>
    Sub LaMismaVersionOUnaCopiaCanceladaDetienenLaPublicacion()
        Dim origen = CarpetaTemporal(), destino = CarpetaTemporal(), copias = CarpetaTemporal()
        File.Copy(GetType(Publicador).Assembly.Location, origen & "AutoActualizador.dll")
        Publica(origen, destino, copias)
        Dim publicador As Publicador = Nothing

        ' The same version again is refused even when the user accepts every message.
        Assert.Equal({"Error"}, Responde(DialogResult.OK, Sub() publicador = Publica(origen, destino, copias)))
        Assert.False(publicador.CopiaCorrecta)
        Assert.Empty(Directory.GetDirectories(copias))

        ' A manifest that can't be read stops the backup, and Cancel leaves the old release as it was.
        File.WriteAllText(destino & "Versiones.xml", "roto")
        ' Cancel on the box leaves destino untouched, as the next assertion checks.
        Responde(DialogResult.Cancel, Sub() publicador = Publica(origen, destino, copias))
        Assert.False(publicador.CopiaCorrecta)
        Assert.Equal("roto", File.ReadAllText(destino & "Versiones.xml"))
    End Sub

    <Fact>
    Sub DescargaFicheroHTTPEsperaCadaDescargaYLanzaSiFalla()
        Dim origen = CarpetaTemporal(), destino = CarpetaTemporal()
        Escribe(origen, "a.txt", "hola")
        Using servidor As New ServidorHttp(origen)
            ' An empty list and an empty initial DLL are enough, because only the download method
            ' is used.
            Dim publicador As New Publicador(New List(Of String), origen, destino, destino & "Versiones.xml", "", destino)
            publicador.DescargaFicheroHTTP(servidor.Url & "a.txt", destino & "a.txt")
            Assert.Equal("hola", File.ReadAllText(destino & "a.txt"))
            ' The server answers 404 for a missing file, and the download throws.
            Assert.ThrowsAny(Of Exception)(Sub() publicador.DescargaFicheroHTTP(servidor.Url & "falta.txt", destino & "falta.txt"))
        End Using
    End Sub

End Class
