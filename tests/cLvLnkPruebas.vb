Imports LvLnk
Imports Xunit

''' <summary>
''' Cada prueba usa cLvLnk contra el ServidorLvLnk de stubs/, arrancado en un puerto libre de loopback
''' </summary>
Public Class cLvLnkPruebas
    Implements IDisposable

    ''' <summary>
    ''' cLvLnk con el token a la vista, para comprobar que la traza no lo muestra
    ''' </summary>
    Private Class cLvLnkConToken
        Inherits cLvLnk
        ''' <summary>
        ''' This exposes the pToken that cLvLnk keeps after authenticating, so the Traza test can
        ''' check that the token never appears in the trace.
        ''' </summary>
        Public ReadOnly Property Token As String
            Get
                Return pToken
            End Get
        End Property
    End Class

    ''' <summary>
    ''' xUnit builds a new class instance for each Fact, so every test gets its own server, port,
    ''' temporary folder and cLvLnk.
    ''' </summary>
    Private ReadOnly Servidor As ServidorLvLnk.ServidorLvLnk
    Private ReadOnly Lnk As New cLvLnkConToken
    ''' <summary>
    ''' The GUID keeps the folder unique per test. Dispose deletes it recursively.
    ''' </summary>
    Private ReadOnly Carpeta As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString("N"))
    Private MensajeError As String = ""
    ''' <summary>
    ''' The array includes 0 and 255, the ends of the byte range. Equality after a download shows
    ''' the bytes came back unchanged through base64.
    ''' </summary>
    Private ReadOnly Bytes As Byte() = {1, 2, 3, 0, 255}

    Public Sub New()
        ' Port 0 lets the OS choose a free port. The listener is stopped only to release that port
        ' for the HttpListener prefix.
        Dim Libre As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Libre.Start()
        Dim Url As String = "http://127.0.0.1:" & CType(Libre.LocalEndpoint, Net.IPEndPoint).Port & "/"
        Libre.Stop()
        ' The credentials match Lnk.Usuario and Lnk.Password below. Without a fourth argument, the
        ' server's root folder is PrimeraCarpetaPorDefecto.
        Servidor = New ServidorLvLnk.ServidorLvLnk(Url, "usuario", "secreto")
        Servidor.Iniciar()
        ' The server keeps only the text from the last "/services/" of AbsolutePath, and the query
        ' string is not part of it. For example,
        ' ".../les-services-NAB/services/Authentication?wsdl" becomes "services/Authentication".
        Lnk.URLWebServiceAutenticacion = Url + "les-services-NAB/services/Authentication?wsdl"
        Lnk.URLWebServiceContentService = Url + "les-services-NAB/services/ContentService?wsdl"
        Lnk.URLWebServiceDocumentManagement = Url + "les-services-NAB/services/DocumentManagement?wsdl"
        Lnk.Usuario = "usuario"
        Lnk.Password = "secreto"
        IO.Directory.CreateDirectory(Carpeta)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the listener makes GetContext throw, which ends the server's background thread.
        Servidor.Parar()
        IO.Directory.Delete(Carpeta, True)
    End Sub

    ''' <summary>
    ''' This uploads Bytes from memory and fails the test with MensajeError if the upload fails. It
    ''' returns the new document's id, which SubirFichero leaves in NodoID.
    ''' </summary>
    Private Function Subir(ByVal Nombre As String, Optional ByVal Directorio As String = "") As String
        Assert.True(Lnk.SubirFichero(Bytes, Directorio, Nombre, "comentario", MensajeError, Now, Now), MensajeError)
        Return Lnk.NodoID
    End Function

    <Fact>
    Public Sub EsValido_ExigeLasUrlYElUsuarioPeroNoElPassword()
        ' A fresh cLvLnk is already valid, so its defaults fill the URLs and user. Emptying one
        ' URL or the user makes it invalid, while Password is never set here.
        Dim L As New cLvLnk
        Assert.True(L.EsValido)
        L.URLWebServiceContentService = ""
        Assert.False(L.EsValido)
        L = New cLvLnk With {.Usuario = ""}
        Assert.False(L.EsValido)
    End Sub

    <Fact>
    Public Sub SubirFichero_DesdeRutaYDesdeBytes()
        Dim Ruta As String = IO.Path.Combine(Carpeta, "local.txt")
        IO.File.WriteAllBytes(Ruta, Bytes)
        Assert.True(Lnk.SubirFichero(Ruta, "", "de ruta", "", MensajeError, Now, Now), MensajeError)
        Dim DeRuta As String = Lnk.NodoID
        Assert.NotEqual("", DeRuta)
        Assert.NotEqual(DeRuta, Subir("de bytes"))
        ' Un fichero de más de 2 GB (disperso) no se sube, y queda libre
        Using Grande As New IO.FileStream(Ruta, IO.FileMode.Create)
            ' Integer.MaxValue + 1L is 2,147,483,648 bytes. The Long literal keeps the sum from
            ' overflowing Integer.
            Grande.SetLength(Integer.MaxValue + 1L)
        End Using
        Assert.False(Lnk.SubirFichero(Ruta, "", "grande", "", MensajeError, Now, Now))
        ' Opening with FileShare.None throws if SubirFichero left a handle open on the file.
        IO.File.Open(Ruta, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None).Close()
    End Sub

    <Fact>
    Public Sub BajarFicheroXId_EscribeLosBytesSubidos()
        Dim Ruta As String = IO.Path.Combine(Carpeta, "bajado")
        Assert.True(Lnk.BajarFicheroXId(Ruta, Subir("doc"), MensajeError), MensajeError)
        Assert.Equal(Bytes, IO.File.ReadAllBytes(Ruta))
    End Sub

    <Fact>
    Public Sub BajarFicheroXNombre_EscribeLosBytesSubidos()
        Subir("doc")
        Dim Ruta As String = IO.Path.Combine(Carpeta, "bajado")
        ' An empty directory in Subir stores the document under LvlnkDirectorio, so the lookup
        ' uses that folder id.
        Assert.True(Lnk.BajarFicheroXNombre(Ruta, Lnk.LvlnkDirectorio, "doc", MensajeError), MensajeError)
        Assert.Equal(Bytes, IO.File.ReadAllBytes(Ruta))
    End Sub

    <Fact>
    Public Sub ExisteXId_EncuentraElDocumentoSubido()
        Assert.True(Lnk.ExisteXId(Subir("doc"), MensajeError), MensajeError)
    End Sub

    <Fact>
    Public Sub ExisteXNombre_SoloParaElNombreSubido()
        Subir("doc")
        Assert.True(Lnk.ExisteXNombre("doc", Lnk.LvlnkDirectorio, MensajeError), MensajeError)
        ' Only "doc" was uploaded, so a different name gives False.
        Assert.False(Lnk.ExisteXNombre("otro", Lnk.LvlnkDirectorio, MensajeError))
    End Sub

    <Fact>
    Public Sub IdNodoXNombre_DevuelveElIdDelDocumento()
        Dim Id As String = Subir("doc")
        Assert.Equal(Id, Lnk.IdNodoXNombre("doc", Lnk.LvlnkDirectorio, MensajeError))
    End Sub

    <Fact>
    Public Sub DirectorioXIdDocumento_DevuelveLaCarpeta()
        ' DirectorioXIdDocumento returns the document's ParentID as a string, which equals
        ' LvlnkDirectorio for an upload with an empty directory.
        Assert.Equal(Lnk.LvlnkDirectorio, Lnk.DirectorioXIdDocumento(Subir("doc"), MensajeError))
    End Sub

    <Fact>
    Public Sub CrearDirectorio_CreaUnaCarpetaQueAdmiteDocumentos()
        Dim Nueva As String = Lnk.CrearDirectorio("nueva", MensajeError)
        Assert.NotEqual("", Nueva)
        ' The server's Crear accepts only a folder as parent. A successful upload into Nueva shows
        ' CreateFolder made a real folder and returned its id.
        Assert.Equal(Nueva, Lnk.DirectorioXIdDocumento(Subir("doc", Nueva), MensajeError))
    End Sub

    <Fact>
    Public Sub BorrarXNombre_QuitaElDocumento()
        Subir("doc")
        Assert.True(Lnk.BorrarXNombre("doc", Lnk.LvlnkDirectorio, MensajeError), MensajeError)
        Assert.False(Lnk.ExisteXNombre("doc", Lnk.LvlnkDirectorio, MensajeError))
    End Sub

    <Fact>
    Public Sub BorrarXId_QuitaElDocumento()
        Dim Id As String = Subir("doc")
        Assert.True(Lnk.BorrarXId(Id, MensajeError), MensajeError)
        ' After BorrarXId, GetNode finds nothing, so ExisteXId is False.
        Assert.False(Lnk.ExisteXId(Id, MensajeError))
    End Sub

    <Fact>
    Public Sub Traza_RecogeLasLlamadasSinPasswordNiToken()
        Lnk.ExisteXId(Subir("doc"), MensajeError)
        ' Traza logs each call with the node id, for example "GetNode(<id>)" for the ExisteXId
        ' call.
        Assert.Contains("UploadContent OK. NodoId=" + Lnk.NodoID, Lnk.Traza)
        Assert.Contains("GetNode(" + Lnk.NodoID + ")", Lnk.Traza)
        Assert.DoesNotContain("secreto", Lnk.Traza)
        Assert.DoesNotContain(Lnk.Token, Lnk.Traza)
    End Sub

    <Fact>
    Public Sub PasswordErroneo_FallaConElMensajeDeAutenticar()
        Lnk.Password = "malo"
        ' The server rejects the password with a fault. The error reaches MensajeError prefixed by
        ' the authentication step.
        Assert.False(Lnk.ExisteXId(1, MensajeError))
        Assert.StartsWith("Autenticar-->cLvLnk.pAutenticar Exception:", MensajeError)
    End Sub

    <Fact>
    Public Sub DocumentoInexistente_DaErrorNodoNoExisteOFalseSinMensaje()
        Dim Ruta As String = IO.Path.Combine(Carpeta, "bajado")
        ' The server's ids start at 6568736 and only grow, so id 42 never exists.
        Assert.False(Lnk.BajarFicheroXId(Ruta, 42, MensajeError))
        Assert.StartsWith(cLvLnk.ErrorNodoNoExiste, MensajeError)
        MensajeError = ""
        Assert.False(Lnk.BajarFicheroXNombre(Ruta, "", "no esta", MensajeError))
        Assert.StartsWith(cLvLnk.ErrorNodoNoExiste, MensajeError)
        MensajeError = ""
        Assert.False(Lnk.BorrarXNombre("no esta", "", MensajeError))
        Assert.StartsWith(cLvLnk.ErrorNodoNoExiste, MensajeError)
        ' The text is preset to show that ExisteXId reports a missing node as False without
        ' touching MensajeError.
        MensajeError = "previo"
        Assert.False(Lnk.ExisteXId(42, MensajeError))
        Assert.Equal("previo", MensajeError)
    End Sub

    <Fact>
    Public Sub DirectorioVacioONoNumerico_UsaLvlnkDirectorio()
        Subir("vacio", "")
        ' "carpeta" is not numeric, so the document goes to LvlnkDirectorio. A lookup with the
        ' non-numeric "x" therefore finds it there.
        Subir("texto", "carpeta")
        Assert.True(Lnk.ExisteXNombre("vacio", Lnk.LvlnkDirectorio, MensajeError))
        Assert.True(Lnk.ExisteXNombre("texto", "x", MensajeError))
    End Sub

    <Fact>
    Public Sub Bajar_SobreUnFicheroMasLargoDejaSoloLosBytesNuevos()
        Dim Ruta As String = IO.Path.Combine(Carpeta, "bajado")
        ' A 100-byte file already exists. Reading back exactly the 5 uploaded bytes shows the
        ' download replaces the file rather than overwriting its start.
        IO.File.WriteAllBytes(Ruta, New Byte(99) {})
        Assert.True(Lnk.BajarFicheroXId(Ruta, Subir("doc"), MensajeError), MensajeError)
        Assert.Equal(Bytes, IO.File.ReadAllBytes(Ruta))
    End Sub

    <Fact>
    Public Sub TrasAutenticarse_ReutilizaElToken()
        Dim Id As String = Subir("doc")
        ' The second call reuses the token from the upload. Traza records that with the token
        ' masked as ***.
        Lnk.ExisteXId(Id, MensajeError)
        Assert.Contains("Autenticar-->(Ya Autenticado. token=***)", Lnk.Traza)
    End Sub

End Class
