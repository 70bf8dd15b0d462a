' Ejemplo de uso de cLvLnk: sube un fichero a la carpeta por defecto y lo baja junto al original.
' Uso: mono Ejemplo.exe <URL base del servidor> <usuario> <password> <fichero>
Module Ejemplo

    Sub Main(ByVal Args As String())
        Dim Lnk As New LvLnk.cLvLnk
        Lnk.URLWebServiceAutenticacion = Args(0) + "/services/Authentication?wsdl"
        Lnk.URLWebServiceContentService = Args(0) + "/services/ContentService?wsdl"
        Lnk.URLWebServiceDocumentManagement = Args(0) + "/services/DocumentManagement?wsdl"
        Lnk.Usuario = Args(1)
        Lnk.Password = Args(2)

        Dim Ruta As String = Args(3)
        Dim Nombre As String = IO.Path.GetFileName(Ruta)
        Dim MensajeError As String = ""
        If Lnk.SubirFichero(Ruta, "", Nombre, "", MensajeError, IO.File.GetCreationTime(Ruta), IO.File.GetLastWriteTime(Ruta)) AndAlso
           Lnk.BajarFicheroXNombre(Ruta + ".bajado", "", Nombre, MensajeError) Then
            Console.WriteLine("NodoID: " + Lnk.NodoID)
            Console.WriteLine("Directorio: " + Lnk.DirectorioXIdDocumento(Lnk.NodoID, MensajeError))
            Console.WriteLine(Lnk.Traza)
        Else
            Console.WriteLine(MensajeError)
        End If
    End Sub

End Module
