Imports System.IO
Imports AutoActualizador

''' <summary>
''' Does the part of the program that calls the library: publishes a folder, or checks and updates
''' a local folder from a published one over HTTP. Folder arguments end with a separator.
''' </summary>
Module Programa

    <STAThread>
    Function Main(args As String()) As Integer
        Select Case If(args.Length > 0, args(0), "")
            Case "publica"
                Dim origen = args(1), destino = args(2)
                Dim ficheros = Directory.GetFiles(origen, "*", SearchOption.AllDirectories).ToList()
                Dim publicador As New Publicador(ficheros, origen, destino, destino & "Versiones.xml", args(4), args(3))
                publicador.ShowDialog()
                Console.WriteLine("CopiaCorrecta " & publicador.CopiaCorrecta)
            Case "comprueba", "actualiza"
                Dim url = args(1), directorio = args(2)
                Dim actualizador As New Actualizador(directorio & "Versiones.xml", directorio, url & "Versiones.xml", url, args(3), "", args(0) = "comprueba")
                actualizador.ShowDialog()
                Console.WriteLine("ActualizacionesPendientes " & actualizador.ActualizacionesPendientes)
                Console.WriteLine("Error " & actualizador.Error)
                Console.WriteLine("_MensajeError " & actualizador._MensajeError)
            Case Else
                Console.WriteLine("Uso: Ejemplo publica <origen> <destino> <copias> <dllInicial>")
                Console.WriteLine("     Ejemplo comprueba|actualiza <url> <directorio> <proceso>")
                Return 1
        End Select
        Return 0
    End Function

End Module
