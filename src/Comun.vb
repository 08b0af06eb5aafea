Imports Ionic.Zip
Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' Helpers shared by Publicador and Actualizador: log, hashes, XML files, folders and zips.
''' </summary>
Public Module Comun

    Public Sub Anadelogtxt(mensaje As String, ex As Exception, rutaLog As String)
        CreaEstructuraDirectorio(Path.GetDirectoryName(rutaLog))
        File.AppendAllText(rutaLog, Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & mensaje & " " & ex.ToString() & Environment.NewLine)
    End Sub

    ''' <summary>
    ''' The SHA-1 of the bytes in hexadecimal: what Publicador writes into the manifest and what
    ''' Actualizador compares each local file against.
    ''' </summary>
    Public Function SHA1(contenido As Byte()) As String
        Using algoritmo = System.Security.Cryptography.SHA1.Create()
            Return BitConverter.ToString(algoritmo.ComputeHash(contenido)).Replace("-", "")
        End Using
    End Function

    Public Function DeserializaFichero(ruta As String, tipo As Type) As Object
        Using lector As New FileStream(ruta, FileMode.Open, FileAccess.Read)
            Return New XmlSerializer(tipo).Deserialize(lector)
        End Using
    End Function

    Public Sub serializar(objeto As Object, ruta As String)
        Using escritor As New FileStream(ruta, FileMode.Create)
            Dim serializador As New XmlSerializer(objeto.GetType())
            serializador.Serialize(escritor, objeto)
        End Using
    End Sub

    Public Sub CreaEstructuraDirectorio(ruta As String)
        Directory.CreateDirectory(ruta)
    End Sub

    ''' <summary>
    ''' Copies the files of a folder, and of its subfolders when asked, into another. Filtro,
    ''' Excluidos and SoloMasRecientes have no behaviour yet: the one caller passes none.
    ''' </summary>
    Public Sub CopiaDirectorio(DirectorioOrigen As String, DirectorioDestino As String, IncluirSubdirectorios As Boolean, Sobrescribir As Boolean, Filtro As String, Excluidos As List(Of String), Nivel As Integer, SoloMasRecientes As Boolean, CrearDestino As Boolean)
        If CrearDestino Then CreaEstructuraDirectorio(DirectorioDestino)
        For Each fichero In Directory.GetFiles(DirectorioOrigen)
            File.Copy(fichero, Path.Combine(DirectorioDestino, Path.GetFileName(fichero)), Sobrescribir)
        Next
        If IncluirSubdirectorios Then
            For Each subdirectorio In Directory.GetDirectories(DirectorioOrigen)
                CopiaDirectorio(subdirectorio, Path.Combine(DirectorioDestino, Path.GetFileName(subdirectorio)), True, Sobrescribir, Filtro, Excluidos, Nivel + 1, SoloMasRecientes, CrearDestino)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes a zip that holds the one file at the archive's root under its own name.
    ''' </summary>
    Public Sub ComprimeFichero(fichero As String, rutaZip As String)
        Using zip As New ZipFile
            zip.AddFile(fichero, "")
            zip.Save(rutaZip)
        End Using
    End Sub

    Public Sub ExtraeDeZip(rutaZip As String, directorio As String)
        Using zip = ZipFile.Read(rutaZip)
            zip.ExtractAll(directorio, ExtractExistingFileAction.OverwriteSilently)
        End Using
    End Sub

End Module
