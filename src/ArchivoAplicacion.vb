''' <summary>
''' One published file: its path relative to the origin folder, its SHA-1 and, for .exe and .dll
''' files only, its assembly version as "Major.Minor".
''' </summary>
Public Class ArchivoAplicacion
    Public Property NombreFichero As String
    Public Property SHA1 As String
    Public Property Version As String
End Class
