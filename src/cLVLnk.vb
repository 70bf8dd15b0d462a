#Region "Imports"

Imports _Comunes
Imports LvLnkAuthentication
Imports LvLnkContentService
Imports LvLnkDocumentManagement

#End Region

''' <summary>
''' Referencia: revisar
''' WebService            URL                                                                                                     Clase
'''                                                                                                                               en
'''                                                                                                                       WebServices
''' Authentication    : http://docserver.example:6184/les-services-NAB/services/Authentication?wsdl                             LvLnkAuthentication
''' ContentService    : http://docserver.example:6184/les-services-NAB/services/ContentService?wsdl                             LvLnkContentService
''' DocumentManagement: http://docserver.example:6184/les-services-NAB/services/DocumentManagement?wsdl                         LvLnkDocumentManagement
''' SearchService     : http://docserver.example:6184/les-services-NAB/services/SearchService?wsdl                              --------------
''' </summary>
''' <remarks>REvisado: N</remarks>
Public Class cLvLnk

#Region "Propiedades"

    ''' <summary>
    ''' The messages built in BajarFicheroXId, BajarFicheroXNombre and BorrarXNombre start with this
    ''' text, so callers can recognise a missing node by testing MensajeError with StartsWith.
    ''' </summary>
    Public Const ErrorNodoNoExiste = "¬El Nodo no existe"
    Public Const ErrorFicheroNoExiste = "¬El Nodo no existe"
    ''' <summary>
    ''' pNode2File builds its message for a null Contents array starting with this exact text,
    ''' followed by the node id in brackets.
    ''' </summary>
    Public Const ErrorFicheroNull = "¬El fichero es no existe o es un fichero nulo"


    ''' <summary>
    ''' La url del servicio de autenticacion
    ''' </summary>
    ''' <remarks>REvisado: N</remarks>
    Public URLWebServiceAutenticacion As String = "http://docserver.example:6184/les-services-NAB/services/Authentication?wsdl"

    ''' <summary>
    ''' La URL del servicio de Contenidos
    ''' </summary>
    ''' <remarks>REvisado: N</remarks>
    Public URLWebServiceContentService As String = "http://docserver.example:6184/les-services-NAB/services/ContentService?wsdl"

    ''' <summary>
    ''' La URL del servicio de gestion de documentos
    ''' </summary>
    ''' <remarks>REvisado: N</remarks>
    Public URLWebServiceDocumentManagement As String = "http://docserver.example:6184/les-services-NAB/services/DocumentManagement?wsdl"

    ''' <summary>
    ''' La URL del servicio de busqueda
    ''' </summary>
    ''' <remarks>REvisado: N</remarks>
    Public URLWebServiceSearchService As String = "http://docserver.example:6184/les-services-NAB/services/SearchService?wsdl"

    ''' <summary>
    ''' El usuario del sistema
    ''' </summary>
    ''' <remarks>REvisado: N</remarks>
    Public Usuario As String = "DOCSERVICEUSER"

    ''' <summary>
    ''' el Password directo
    ''' </summary>
    ''' <remarks>REvisado: N</remarks>
    Public Password As String = ""

    ''' <summary>
    ''' El direcvetorio por defecto
    ''' </summary>
    ''' <remarks>REvisado: N</remarks>
    Public LvlnkDirectorio As String = "6568736"

    ''' <summary>
    ''' El token de autenticacion
    ''' </summary>
    ''' <remarks>REvisado: N</remarks>
    Protected pToken As String = ""

    ''' <summary>
    ''' El NodoId del ultimo Nodo utilizado
    ''' </summary>
    ''' <remarks>REvisado: N</remarks>
    Protected pNodeId As String = ""


    ''' <summary>
    ''' El NodoId del ultimo Nodo utilizado
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property NodoID() As String
        Get
            ' Only SubirFichero assigns pNodeId, so this is the id of the last upload; if
            ' UploadContent throws, the previous value stays.
            Return pNodeId
        End Get
    End Property


    ''' <summary>
    ''' El log de LvLnk
    ''' </summary>
    ''' <remarks></remarks>
    Protected plog As String = ""

    ''' <summary>
    ''' El Log que ha hecho el Sistema
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property Traza() As String
        Get
            Return plog
        End Get
    End Property

#End Region

#Region "auxlog()"

    ''' <summary>
    ''' Guarda una cadena en el log que mantiene el sistema
    ''' </summary>
    ''' <param name="Cadena"></param>
    ''' <remarks></remarks>
    Protected Sub auxlog(ByVal Cadena As String)
        ' The trace only grows: every call appends, nothing in this class empties plog, and Traza
        ' returns the whole accumulated text for the life of the object.
        plog += Cadena + vbCrLf
    End Sub

#End Region

#Region "EsValido"

    ''' <summary>
    ''' Devuelve el estado del objeto
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property EsValido() As Boolean
        Get
            ' Password is not part of the check, so an object with an empty password still counts
            ' as valid.
            Return Not (cUtilCadena.IsNull(URLWebServiceAutenticacion) Or cUtilCadena.IsNull(URLWebServiceContentService) Or cUtilCadena.IsNull(URLWebServiceDocumentManagement) Or cUtilCadena.IsNull(URLWebServiceSearchService) Or cUtilCadena.IsNull(Usuario) Or cUtilCadena.IsNull(LvlnkDirectorio))

        End Get
    End Property

#End Region

#Region "Autenticar"

    ''' <summary>
    ''' Autentica el sistema
    ''' </summary>
    ''' <param name="MensajeError"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function pAutenticar(ByRef MensajeError As String) As Boolean
        Try
            auxlog("Autenticar")
            'Comprobacion de si ya se ha autenticado
            If Not cUtilCadena.IsNull(pToken) Then
                auxlog("Autenticar-->(Ya Autenticado. token=***)")
                Return True
            End If

            ' MensajeError is cleared only when a new sign-in happens; on the cached-token path
            ' the caller's previous value is left untouched.
            MensajeError = ""

            'Para hacer la autenticacion necesitamos un cliente del servicio
            auxlog("Autenticar-->Dim L As New LvLnkAuthentication.Authentication()")
            Dim L As New LvLnkAuthentication.Authentication()
            auxlog("Autenticar-->L.Url = " + URLWebServiceAutenticacion)
            L.Url = URLWebServiceAutenticacion

            ' The password and the token are written as *** so Traza can be shown without carrying
            ' the credentials.
            auxlog("Autenticar-->pToken = L.AuthenticateUser(""" + Usuario + """,""***"")")
            ' The token is stored before it is checked, so whatever the service returns is what
            ' the next call sees in the cached-token test.
            pToken = L.AuthenticateUser(Usuario, Password)
            auxlog("Autenticar-->(AuthenticateUser OK. Token=***)")
            Return Not cUtilCadena.IsNull(pToken)
        Catch Ex As Exception
            auxlog("Autenticar-->cLvLnk.pAutenticar Exception:" + Ex.Message)
            MensajeError = "Autenticar-->cLvLnk.pAutenticar Exception:" + Ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "Subir Fichero"

    ''' <summary>
    ''' Sube un ficero al sistema LvLnk
    ''' </summary>
    ''' <param name="Ruta">La ruta local del fichero</param>
    ''' <param name="Directorio">El directorio del contenedor</param>
    ''' <param name="Nombre">El nombre que se va a poner al fichero</param>
    ''' <param name="Comentario">El comentario asociado al fichero</param>
    ''' <param name="MensajeError">Mensaje devuelto en caso de error</param>
    ''' <param name="CreatedDate">Fecha asociada al fichero</param>
    ''' <param name="ModifiedDate">Fecha asociada al fichero</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function SubirFichero(ByVal Ruta As String, ByVal Directorio As String, ByVal Nombre As String, ByVal Comentario As String, ByRef MensajeError As String, ByVal CreatedDate As Date, ByVal ModifiedDate As Date) As Boolean
        Try
            auxlog("SubirFichero X ruta :" + Ruta)

            Dim F As New IO.FileInfo(Ruta)
            Using oFs As New System.IO.FileStream(F.FullName, IO.FileMode.Open, IO.FileAccess.Read)
                ' VB bounds are inclusive, so a 10-byte file gives Buffer(9) with indices 0 to 9, and
                ' an empty file gives Buffer(-1), an empty array. CInt throws for files over
                ' Integer.MaxValue bytes, which the Catch turns into False.
                Dim Buffer(CInt(oFs.Length) - 1) As Byte
                oFs.Read(Buffer, 0, CInt(oFs.Length))
                oFs.Close()

                ' Authentication and folder resolution happen in the byte overload, so this overload
                ' only turns the path into bytes.
                Return SubirFichero(Buffer, Directorio, Nombre, Comentario, MensajeError, CreatedDate, ModifiedDate)
            End Using

        Catch Ex As Exception
            auxlog("cLvLnk.SubirFichero Exception:" + Ex.Message)
            MensajeError = "cLvLnk.SubirFichero Exception:" + Ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sube un ficero al sistema LvLnk
    ''' </summary>
    ''' <param name="Buffer">El contenido del fichero</param>
    ''' <param name="Directorio">El directorio del contenedor</param>
    ''' <param name="Nombre">El nombre que se va a poner al fichero</param>
    ''' <param name="Comentario">El comentario asociado al fichero</param>
    ''' <param name="MensajeError">Mensaje devuelto en caso de error</param>
    ''' <param name="CreatedDate">Fecha asociada al fichero</param>
    ''' <param name="ModifiedDate">Fecha asociada al fichero</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function SubirFichero(ByVal Buffer As Byte(), ByVal Directorio As String, ByVal Nombre As String, ByVal Comentario As String, ByRef MensajeError As String, ByVal CreatedDate As Date, ByVal ModifiedDate As Date) As Boolean
        Try
            auxlog("----------------------------------------------------")
            auxlog("SubirFichero")
            auxlog("----------------------------------------------------")
            auxlog("SubirFichero-->SubirFichero->pAutenticar")
            ' Authentication must come before pGetDocumentManagement, because the proxy is built
            ' with whatever pToken holds at that moment.
            If Not pAutenticar(MensajeError) Then Return False

            auxlog("SubirFichero-->Dim DocMan As LvLnkDocumentManagement.DocumentManagement = pGetDocumentManagement()")
            Dim DocMan As LvLnkDocumentManagement.DocumentManagement = pGetDocumentManagement()

            auxlog("SubirFichero-->Dim ContServ As New LvLnkContentService.ContentService()")
            Dim ContServ As New LvLnkContentService.ContentService()

            auxlog("SubirFichero-->Dim Auth2 As New LvLnkContentService.OTAuthentication()")
            ' Each proxy has its own OTAuthentication type, so the same token is wrapped again
            ' here for ContentService.
            ContServ.Url = URLWebServiceContentService
            auxlog("SubirFichero--> ContServ.Url =" + URLWebServiceContentService)

            Dim Auth2 As New LvLnkContentService.OTAuthentication()

            auxlog("SubirFichero-->Auth2.AuthenticationToken = Me.pToken")
            Auth2.AuthenticationToken = Me.pToken
            auxlog("SubirFichero-->ContServ.OTAuthenticationValue = Auth2")
            ContServ.OTAuthenticationValue = Auth2


            'Por defecto el nodo base es el de configuracion
            Dim NodoBaseId As Integer = 0
            'Validacion del Nodo base
            'Se valida el que nos pasan
            If Not cUtilCadena.IsNull(Directorio) Then
                If IsNumeric(Directorio) Then NodoBaseId = Val(Directorio)
            End If
            'Si no valido, se valida el de configuracion.
            If NodoBaseId = 0 AndAlso IsNumeric(LvlnkDirectorio) Then
                NodoBaseId = Val(LvlnkDirectorio)
            End If

            auxlog("SubirFichero-->'Creando el document context")
            auxlog("SubirFichero-->Dim contexId As String = DocMan.CreateDocumentContext(" + NodoBaseId.ToString + "," + Nombre + "," + Comentario + ")")
            ' The context id created here is what UploadContent later receives through the
            ' contextID header, so it must exist before the upload.
            Dim contexId As String = DocMan.CreateDocumentContext(NodoBaseId, Nombre, Comentario, False, Nothing)
            auxlog("SubirFichero-->(valor del contexId=" + contexId + ")")


            ' ctx2(1) declares two elements; only index 0 is filled, and index 1 stays Nothing
            ' when the array goes into Text.
            Dim ctx2(1) As String
            ctx2(0) = contexId
            auxlog("SubirFichero-->ContServ.contextID = New LvLnkContentService.string()")
            ' The brackets are needed because the proxy's generated type is named string, a VB
            ' keyword.
            ContServ.contextID = New LvLnkContentService.[string]
            auxlog("SubirFichero-->ContServ.contextID.Text = [" + contexId + "]")
            ContServ.contextID.Text = ctx2

            auxlog("SubirFichero-->'Añadiendo los Atributos del fichero")
            auxlog("SubirFichero-->Dim Fatts As New FileAtts()")
            Dim FAtts As New LvLnkContentService.FileAtts


            ' The trace shows only the day, but FAtts receives the full Date, time included.
            auxlog("SubirFichero-->Fatts.CreatedDate=" + CreatedDate.ToString("dd/MM/yyyy"))
            FAtts.CreatedDate = CreatedDate
            auxlog("SubirFichero-->Fatts.ModifiedDate=" + ModifiedDate.ToString("dd/MM/yyyy"))
            FAtts.ModifiedDate = ModifiedDate
            auxlog("SubirFichero-->Fatts.FileSize=" + Buffer.Length.ToString)
            ' FileSize is taken from the same buffer that is uploaded, so the declared size always
            ' matches the bytes sent.
            FAtts.FileSize = Buffer.Length
            auxlog("SubirFichero-->Fatts.FileName=" + Nombre)
            FAtts.FileName = Nombre


            auxlog("SubirFichero-->ContServ.fileAtts = Fatts")
            ContServ.fileAtts = FAtts

            auxlog("UploadContent(" + Nombre + " bytes=" + Buffer.Length.ToString + ")")

            Me.pNodeId = ContServ.UploadContent(Buffer)

            auxlog("UploadContent OK. NodoId=" + Me.pNodeId)
            ' An empty node id returns False without setting MensajeError; only exceptions fill
            ' it.
            Return Not cUtilCadena.IsNull(Me.pNodeId)
        Catch Ex As Exception
            auxlog("cLvLnk.SubirFichero Exception:" + Ex.Message)
            MensajeError = "cLvLnk.SubirFichero Exception:" + Ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "Bajar Fichero"

    ''' <summary>
    ''' Recupera un fichero por su id de Lvlnk
    ''' </summary>
    ''' <param name="Ruta">La ruta donde se va a dejar en fichero</param>
    ''' <param name="IdLvlnk">La Id que tiene el fichero en el Live Link</param>
    ''' <param name="MensajeError">Mensaje de error (en caso de fallo)</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function BajarFicheroXId(ByVal Ruta As String, ByVal IdLvlnk As Integer, ByRef MensajeError As String) As Boolean
        Try
            auxlog("BajarFicheroXId")
            If Not pAutenticar(MensajeError) Then Return False

            Dim DocMan As LvLnkDocumentManagement.DocumentManagement = pGetDocumentManagement()

            auxlog("GetNode(" & IdLvlnk & ")")
            ' A missing id shows up as Nothing here rather than as an exception, so it is reported
            ' as a missing node and not through the Catch.
            Dim Nod As LvLnkDocumentManagement.Node = DocMan.GetNode(IdLvlnk)
            If Nod Is Nothing Then
                auxlog("No Existe el nodo =" & IdLvlnk)
                MensajeError = ErrorNodoNoExiste + " (" & IdLvlnk & ")"
                Return False
            End If
            auxlog("GetNode OK")

            ' pNode2File has no Try of its own, so its file and service errors are reported by
            ' this method's Catch.
            Return pNode2File(Ruta, DocMan, Nod, MensajeError)

        Catch Ex As Exception
            auxlog("cLvLnk.BajarFicheroXId Exception:" + Ex.Message)
            MensajeError = "cLvLnk.BajarFicheroXId Exception:" + Ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Recupera un fichero por su nombre y Directorio
    ''' </summary>
    ''' <param name="Ruta">La ruta donde se va a dejar en fichero</param>
    ''' <param name="MensajeError">Mensaje de error (en caso de fallo)</param>
    ''' <param name="Directorio">La Id del directorio que contiene al fichero</param>
    ''' <param name="Nombre">El nombre del fichero</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function BajarFicheroXNombre(ByVal Ruta As String, ByVal Directorio As String, ByVal Nombre As String, ByRef MensajeError As String) As Boolean
        Try
            auxlog("BajarFicheroXNombre")
            If Not pAutenticar(MensajeError) Then Return False

            Dim DocMan As LvLnkDocumentManagement.DocumentManagement = pGetDocumentManagement()

            Dim NodoBaseId As Integer = 0
            'Validacion del Nodo base
            'Se valida el que nos pasan
            If Not cUtilCadena.IsNull(Directorio) Then
                If IsNumeric(Directorio) Then NodoBaseId = Val(Directorio)
            End If
            'Si no valido, se valida el de configuracion.
            If NodoBaseId = 0 AndAlso IsNumeric(LvlnkDirectorio) Then
                NodoBaseId = Val(LvlnkDirectorio)
            End If

            auxlog("GetNodeByName(" & NodoBaseId & "," & Nombre & ")")
            Dim Nod As LvLnkDocumentManagement.Node = DocMan.GetNodeByName(NodoBaseId, Nombre)
            If Nod Is Nothing Then
                auxlog("No Existe el nodo")
                MensajeError = ErrorNodoNoExiste + " (" + Nombre + ")"
                Return False
            End If
            auxlog("GetNodeByName OK. NodoId=" & Nod.ID)

            Return pNode2File(Ruta, DocMan, Nod, MensajeError)
        Catch Ex As Exception
            auxlog("cLvLnk.BajarFicheroXNombre Exception:" + Ex.Message)
            MensajeError = "cLvLnk.BajarFicheroXNombre Exception:" + Ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Funcion generica para crear DocumentManagement
    ''' </summary>
    ''' <returns>Un objeto Document management</returns>
    ''' <remarks></remarks>
    Protected Function pGetDocumentManagement() As LvLnkDocumentManagement.DocumentManagement
        ' The new proxy is built with the current pToken, so callers must have run pAutenticar
        ' first.
        Try
            auxlog("GetDocumentManagement")
            auxlog("GetDocumentManagement-->Dim DocMan As New LvLnkDocumentManagement.DocumentManagement()")
            Dim DocMan As New LvLnkDocumentManagement.DocumentManagement()
            auxlog("GetDocumentManagement-->DocMan.Url = " + URLWebServiceDocumentManagement)
            DocMan.Url = URLWebServiceDocumentManagement
            auxlog("GetDocumentManagement-->Dim Auth As New LvLnkDocumentManagement.OTAuthentication()")
            Dim Auth As New LvLnkDocumentManagement.OTAuthentication
            auxlog("GetDocumentManagement-->Auth.AuthenticationToken = ***")
            Auth.AuthenticationToken = pToken
            auxlog("GetDocumentManagement-->DocMan.OTAuthenticationValue = Auth ")
            DocMan.OTAuthenticationValue = Auth
            Return DocMan
        Catch Ex As Exception
            auxlog("cLvLnk.pGetDocumentManagement Exception:" + Ex.Message)
            ' The exception is logged and passed on, so the calling method's Catch is what turns
            ' it into MensajeError.
            Throw Ex
        End Try
    End Function



    ''' <summary>
    ''' Se encarga de convertirse un Nodo en un Fchero (Buffer)
    ''' </summary>
    ''' <param name="DocMan"></param>
    ''' <param name="N"></param>
    ''' <param name="Ruta">La ruta donde se va a dejar en fichero</param>
    ''' <param name="MensajeError">Mensaje de error (en caso de fallo)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function pNode2File(ByVal Ruta As String, ByRef DocMan As LvLnkDocumentManagement.DocumentManagement, ByRef N As LvLnkDocumentManagement.Node, ByRef MensajeError As String) As Boolean
        auxlog("pNode2File")
        auxlog("GetVersionContents(" & N.ID & ",1)")
        ' Version number 1 is requested on every download; no other version is fetched.
        Dim attch As LvLnkDocumentManagement.Attachment = DocMan.GetVersionContents(N.ID, 1)
        If attch Is Nothing Then
            MensajeError = "Error al crear el Attachment"
            auxlog(MensajeError)
            Return False
        End If
        auxlog("GetVersionContents OK")

        ' An empty array is not Nothing, so a zero-length document passes this check and writes a
        ' 0-byte file.
        Dim Buffer() As Byte = attch.Contents
        If Buffer Is Nothing Then
            MensajeError = ErrorFicheroNull + " (" & N.ID & ")"
            auxlog(MensajeError)
            Return False
        End If

        ' OpenWrite does not truncate an existing file. Without the delete, writing 60 bytes over
        ' a 100-byte file would leave the last 40 old bytes in place.
        If IO.File.Exists(Ruta) Then IO.File.Delete(Ruta)

        Dim Fs As System.IO.FileStream
        auxlog("OpenWrite(" + Ruta + ")")
        Fs = System.IO.File.OpenWrite(Ruta)
        Try
            Fs.Write(Buffer, 0, Buffer.Length)
        Finally
            Fs.Close()
        End Try
        auxlog("OpenWrite OK.")

        Return True
    End Function

#End Region

#Region "Borrar"

    ''' <summary>
    ''' Funcion generica para Borrar un documento
    ''' </summary>
    ''' <param name="Nombre">El nombre del documento a borrar</param>
    ''' <param name="Directorio">Nodo donde localizar al Documento</param>
    ''' <param name="MensajeError">Mensaje de error (en caso de fallo)</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function BorrarXNombre(ByVal Nombre As String, ByVal Directorio As String, ByRef MensajeError As String) As Boolean
        Try
            auxlog("BorrarXNombre")
            If Not pAutenticar(MensajeError) Then Return False

            Dim DocMan As LvLnkDocumentManagement.DocumentManagement = pGetDocumentManagement()

            Dim NodoBaseId As Integer = 0
            'Validacion del Nodo base
            'Se valida el que nos pasan
            If Not cUtilCadena.IsNull(Directorio) Then
                If IsNumeric(Directorio) Then NodoBaseId = Val(Directorio)
            End If
            'Si no valido, se valida el de configuracion.
            If NodoBaseId = 0 AndAlso IsNumeric(LvlnkDirectorio) Then
                NodoBaseId = Val(LvlnkDirectorio)
            End If

            auxlog("GetNodeByName(" & NodoBaseId & "," & Nombre & ")")
            Dim Nod As LvLnkDocumentManagement.Node = DocMan.GetNodeByName(NodoBaseId, Nombre)
            ' This not-found path sets MensajeError but adds nothing to the trace.
            If Nod Is Nothing Then
                MensajeError = ErrorNodoNoExiste + " (" + Nombre + ")"
                Return False
            End If
            auxlog("GetNodeByName OK")

            auxlog("DeleteNode(" & Nod.ID & ")")
            DocMan.DeleteNode(Nod.ID)
            auxlog("DeleteNode OK")

            Return True
        Catch Ex As Exception
            auxlog("cLvLnk.BorrarXNombre Exception:" + Ex.Message)
            MensajeError = "cLvLnk.BorrarXNombre Exception:" + Ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Borra un documento por su id
    ''' </summary>
    ''' <param name="IdLvlnk">La IdLvlnk del Documento a buscar</param>
    ''' <param name="MensajeError">Mensaje de error (en caso de fallo)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BorrarXId(ByVal IdLvlnk As Integer, ByRef MensajeError As String) As Boolean
        Try
            auxlog("BorrarXId")
            If Not pAutenticar(MensajeError) Then Return False

            Dim DocMan As LvLnkDocumentManagement.DocumentManagement = pGetDocumentManagement()

            auxlog("DeleteNode(" & IdLvlnk & ")")
            ' No lookup comes before the delete, so what happens to a missing id depends on
            ' DeleteNode; only an exception turns into False.
            DocMan.DeleteNode(IdLvlnk)
            auxlog("DeleteNode Ok")

            Return True
        Catch Ex As Exception
            auxlog("cLvLnk.BorrarXId Exception:" + Ex.Message)
            MensajeError = "cLvLnk.BorrarXId Exception:" + Ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "ExisteXId"

    ''' <summary>
    ''' Funcion generica para saber si existe un Nombre de Documento, en Lvlnk
    ''' </summary>
    ''' <param name="IdLvlnk">El id del Documento a buscar</param>
    ''' <param name="MensajeError">Mensaje de error (en caso de fallo)</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function ExisteXId(ByVal IdLvlnk As Integer, ByRef MensajeError As String) As Boolean
        Try
            auxlog("ExisteXId")
            If Not pAutenticar(MensajeError) Then Return False

            Dim DocMan As LvLnkDocumentManagement.DocumentManagement = pGetDocumentManagement()

            auxlog("GetNode(" & IdLvlnk & ")")
            Dim Nod As LvLnkDocumentManagement.Node = DocMan.GetNode(IdLvlnk)
            ' A missing node returns False without touching MensajeError, while errors also return
            ' False but fill it in. Callers can only tell the two apart by that message.
            If Nod Is Nothing Then
                auxlog("El nodo no existe")
                Return False
            End If
            auxlog("GetNode OK IdNode=" & Nod.ID & ")")
            Return True
        Catch Ex As Exception
            auxlog("cLvLnk.ExisteXId Exception:" + Ex.Message)
            MensajeError = "cLvLnk.ExisteXId Exception:" + Ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "ExisteXNombre"

    ''' <summary>
    ''' Funcion generica para saber si existe un Nombre de Documento, en Lvlnk
    ''' </summary>
    ''' <param name="Nombre">El Nombre del Documento a buscar</param>
    ''' <param name="Directorio">Nodo donde localizar al Documento</param>
    ''' <param name="MensajeError">Mensaje de error (en caso de fallo)</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function ExisteXNombre(ByVal Nombre As String, ByVal Directorio As String, ByRef MensajeError As String) As Boolean
        Try
            auxlog("ExisteXNombre")
            If Not pAutenticar(MensajeError) Then Return False

            Dim DocMan As LvLnkDocumentManagement.DocumentManagement = pGetDocumentManagement()

            Dim NodoBaseId As Integer = 0
            'Validacion del Nodo base
            'Se valida el que nos pasan
            If Not cUtilCadena.IsNull(Directorio) Then
                If IsNumeric(Directorio) Then NodoBaseId = Val(Directorio)
            End If
            'Si no valido, se valida el de configuracion.
            If NodoBaseId = 0 AndAlso IsNumeric(LvlnkDirectorio) Then
                NodoBaseId = Val(LvlnkDirectorio)
            End If

            auxlog("GetNodeByName(" + NodoBaseId.ToString + "," + Nombre + ")")
            Dim Nod As LvLnkDocumentManagement.Node = DocMan.GetNodeByName(NodoBaseId, Nombre)

            ' As in ExisteXId, a missing document and a failed call both give False; only the
            ' failure sets MensajeError.
            If Nod Is Nothing Then
                auxlog("El nodo no existe")
                Return False
            End If
            auxlog("GetNodeByName OK. NodeId=" & Nod.ID)
            Return True
        Catch Ex As Exception
            auxlog("cLvLnk.ExisteXNombre Exception:" + Ex.Message)
            MensajeError = "cLvLnk.ExisteXNombre Exception:" + Ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "CrearDirectorio"

    ''' <summary>
    ''' Crea un Nodo en el directorio por defecto del repositorio
    ''' </summary>
    ''' <param name="Nombre">El nombre del directorio</param>
    ''' <param name="MensajeError">Mensaje de error (en caso de fallo)</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Function CrearDirectorio(ByVal Nombre As String, ByRef MensajeError As String) As String
        Try
            auxlog("CrearDirectorio")
            If Not pAutenticar(MensajeError) Then Return ""

            Dim DocMan As LvLnkDocumentManagement.DocumentManagement = pGetDocumentManagement()

            auxlog("CreateFolder(" + LvlnkDirectorio + "," + Nombre + ",,nothing)")
            ' The folder is always created under LvlnkDirectorio; unlike the other methods, there
            ' is no Directorio argument.
            Dim Nod As LvLnkDocumentManagement.Node = DocMan.CreateFolder(LvlnkDirectorio, Nombre, "", Nothing)

            ' An empty string is the only failure signal to the caller, both here and in the
            ' Catch; MensajeError is set only by the Catch.
            If Nod Is Nothing Then
                auxlog("Error al crear el directorio")
                Return ""
            End If
            auxlog("CreateFolder OK NodoId=" + Nod.ID.ToString)
            Return Nod.ID.ToString
        Catch Ex As Exception
            auxlog("cLvLnk.CrearDirectorio Exception:" + Ex.Message)
            MensajeError = "cLvLnk.CrearDirectorio Exception:" + Ex.Message
            Return ""
        End Try
    End Function

#End Region

#Region "DirectorioXIdDocumento"

    ''' <summary>
    ''' Devuelve el Directorio donde se encuentra un documento
    ''' </summary>
    ''' <param name="IdLvlnk">Id del documento</param>
    ''' <param name="MensajeError">Mensaje de error (en caso de fallo)</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Function DirectorioXIdDocumento(ByVal IdLvlnk As Integer, ByRef MensajeError As String) As String
        Try
            auxlog("DirectorioXIdDocumento")
            If Not pAutenticar(MensajeError) Then Return ""

            Dim DocMan As LvLnkDocumentManagement.DocumentManagement = pGetDocumentManagement()
            auxlog("GetNode(" + IdLvlnk.ToString + ")")
            Dim Nod As LvLnkDocumentManagement.Node = DocMan.GetNode(IdLvlnk)

            ' "" covers both a missing document and a failed call; a filled MensajeError marks the
            ' failure.
            If Nod Is Nothing Then
                auxlog("El documento no existe")
                Return ""
            End If
            auxlog("GetNode Ok. ParentId=" + Nod.ParentID.ToString)
            Return Nod.ParentID.ToString
        Catch Ex As Exception
            auxlog("cLvLnk.DirectorioXId Exception:" + Ex.Message)
            MensajeError = "cLvLnk.DirectorioXId Exception:" + Ex.Message
            Return ""
        End Try
    End Function

#End Region

#Region "IdNodoXNombre"

    ''' <summary>
    ''' Devuelve el IdNodo de un documento dado su nombre
    ''' </summary>
    ''' <param name="Nombre">El nombre del documento</param>
    ''' <param name="Directorio">Nodo donde localizar al Documento</param>
    ''' <param name="MensajeError">Mensaje de error (en caso de fallo)</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Function IdNodoXNombre(ByVal Nombre As String, ByVal Directorio As String, ByRef MensajeError As String) As String
        Try
            auxlog("IdNodoXNombre")
            If Not pAutenticar(MensajeError) Then Return ""

            Dim NodoBaseId As Integer = 0
            'Validacion del Nodo base
            'Se valida el que nos pasan
            If Not cUtilCadena.IsNull(Directorio) Then
                ' The same two-step fallback as in SubirFichero: a numeric, non-zero Directorio
                ' wins, otherwise LvlnkDirectorio is used.
                If IsNumeric(Directorio) Then NodoBaseId = Val(Directorio)
            End If
            'Si no valido, se valida el de configuracion.
            If NodoBaseId = 0 AndAlso IsNumeric(LvlnkDirectorio) Then
                NodoBaseId = Val(LvlnkDirectorio)
            End If

            Dim DocMan As LvLnkDocumentManagement.DocumentManagement = pGetDocumentManagement()
            auxlog("GetNodeByName(" + NodoBaseId.ToString + "," + Nombre + ")")
            Dim Nod As LvLnkDocumentManagement.Node = DocMan.GetNodeByName(NodoBaseId, Nombre)
            If Nod Is Nothing Then
                auxlog("El documento no existe")
                Return ""
            End If
            auxlog("GetNodeByName OK NodeId=" & Nod.ID)
            ' The numeric ID is converted implicitly to the String result; "" is kept for not
            ' found or error.
            Return Nod.ID
        Catch Ex As Exception
            auxlog("cLvLnk.IdNodoXNombre Exception:" + Ex.Message)
            MensajeError = "cLvLnk.IdNodoXNombre Exception:" + Ex.Message
            Return ""
        End Try
    End Function

#End Region

End Class
