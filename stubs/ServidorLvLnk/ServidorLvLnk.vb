' Stand-in for the document server, which can't be had here: it serves, over HTTP with HttpListener,
' the three SOAP services that cLvLnk calls (Authentication, ContentService and DocumentManagement,
' at paths ending in /services/<name>), for one account, with its tokens, folders and documents
' kept in memory. An error is a SOAP fault (HTTP 500).
' Start: mono ServidorLvLnk.exe http://127.0.0.1:6184/ usuario password [id de la primera carpeta]
Imports System.Net

Public Class ServidorLvLnk

    Public Const PrimeraCarpetaPorDefecto As Long = 6568736
    Private Shared ReadOnly Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"

    Private Class Nodo
        Public ID As Long
        Public ParentID As Long
        Public Nombre As String
        Public Comentario As String
        Public EsCarpeta As Boolean
        Public Contenido As Byte()
    End Class

    Private ReadOnly Escucha As New HttpListener
    Private ReadOnly Usuario As String
    Private ReadOnly Password As String
    Private ReadOnly Nodos As New Dictionary(Of Long, Nodo)
    Private ReadOnly Contextos As New Dictionary(Of String, Nodo)
    Private ReadOnly Tokens As New HashSet(Of String)
    Private UltimoId As Long

    Public Sub New(ByVal Prefijo As String, ByVal Usuario As String, ByVal Password As String, Optional ByVal PrimeraCarpeta As Long = PrimeraCarpetaPorDefecto)
        Escucha.Prefixes.Add(Prefijo)
        Me.Usuario = Usuario
        Me.Password = Password
        UltimoId = PrimeraCarpeta
        Nodos(PrimeraCarpeta) = New Nodo With {.ID = PrimeraCarpeta, .EsCarpeta = True}
    End Sub

    Public Shared Sub Main(ByVal Args As String())
        Dim Servidor As New ServidorLvLnk(Args(0), Args(1), Args(2), If(Args.Length > 3, CLng(Args(3)), PrimeraCarpetaPorDefecto))
        Servidor.Iniciar()
        Console.WriteLine("ServidorLvLnk escuchando en " + Args(0))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Sub Iniciar()
        Escucha.Start()
        Dim Hilo As New Threading.Thread(AddressOf Atender) With {.IsBackground = True}
        Hilo.Start()
    End Sub

    Public Sub Parar()
        Escucha.Close()
    End Sub

    Private Sub Atender()
        Do
            Dim Ctx As HttpListenerContext
            Try
                Ctx = Escucha.GetContext()
            Catch
                Return
            End Try
            Dim Respuesta As XElement
            Try
                Respuesta = Responder(Ctx.Request.Url.AbsolutePath, XDocument.Load(Ctx.Request.InputStream).Root)
            Catch Ex As Exception
                Ctx.Response.StatusCode = 500
                Respuesta = New XElement(Soap + "Fault", New XElement("faultcode", "soap:Server"), New XElement("faultstring", Ex.Message))
            End Try
            Ctx.Response.ContentType = "text/xml; charset=utf-8"
            Dim Sobre As New XElement(Soap + "Envelope", New XAttribute(XNamespace.Xmlns + "soap", Soap), New XElement(Soap + "Body", Respuesta))
            Sobre.Save(Ctx.Response.OutputStream)
            Ctx.Response.Close()
        Loop
    End Sub

    ''' <summary>
    ''' Ejecuta la llamada del cuerpo del sobre SOAP y devuelve el elemento de respuesta
    ''' </summary>
    Private Function Responder(ByVal Ruta As String, ByVal Sobre As XElement) As XElement
        Dim Peticion As XElement = Sobre.Element(Soap + "Body").Elements.First
        Dim Ns As XNamespace = Peticion.Name.Namespace
        Dim Metodo As String = Peticion.Name.LocalName
        Dim Param = Function(Nombre As String) Peticion.Element(Ns + Nombre)
        Dim Cabecera = Function(Nombre As String) Sobre.Element(Soap + "Header")?.Descendants(Ns + Nombre).FirstOrDefault
        Dim Datos = Function(X As Nodo) If(X Is Nothing, Nothing, {New XElement(Ns + "ID", X.ID), New XElement(Ns + "ParentID", X.ParentID)})
        Dim Llamada As String = Ruta.Substring(Ruta.LastIndexOf("/services/") + 1) + "." + Metodo

        If Llamada <> "services/Authentication.AuthenticateUser" AndAlso Not Tokens.Contains(CStr(Cabecera("AuthenticationToken"))) Then
            Throw New Exception("Token no valido")
        End If

        Dim Resultado As Object = Nothing
        Dim N As Nodo = Nothing
        Select Case Llamada
            Case "services/Authentication.AuthenticateUser"
                If CStr(Param("userName")) <> Usuario OrElse CStr(Param("userPassword")) <> Password Then Throw New Exception("Usuario o password incorrectos")
                Resultado = Guid.NewGuid.ToString("N")
                Tokens.Add(Resultado)
            Case "services/DocumentManagement.CreateFolder"
                N = Crear(Param("parentID"), Param("name"), Param("comment"))
                N.EsCarpeta = True
                Nodos(N.ID) = N
                Resultado = Datos(N)
            Case "services/DocumentManagement.CreateDocumentContext"
                Resultado = Guid.NewGuid.ToString("N")
                Contextos(Resultado) = Crear(Param("parentID"), Param("name"), Param("comment"))
            Case "services/ContentService.UploadContent"
                Dim Contexto As String = CStr(Cabecera("contextID"))
                If Contexto Is Nothing OrElse Not Contextos.TryGetValue(Contexto, N) Then Throw New Exception("Contexto desconocido")
                Contextos.Remove(Contexto)
                N.Contenido = Convert.FromBase64String(CStr(Param("content")))
                Nodos(N.ID) = N
                Resultado = N.ID
            Case "services/DocumentManagement.GetNode"
                Nodos.TryGetValue(CLng(Param("ID")), N)
                Resultado = Datos(N)
            Case "services/DocumentManagement.GetNodeByName"
                Resultado = Datos(Nodos.Values.FirstOrDefault(Function(X) X.ParentID = CLng(Param("parentID")) AndAlso X.Nombre = CStr(Param("name"))))
            Case "services/DocumentManagement.DeleteNode"
                If Not Nodos.ContainsKey(CLng(Param("ID"))) Then Throw New Exception("El nodo no existe")
                Borrar(CLng(Param("ID")))
            Case "services/DocumentManagement.GetVersionContents"
                If Not Nodos.TryGetValue(CLng(Param("ID")), N) OrElse N.EsCarpeta OrElse CLng(Param("versionNum")) <> 1 Then Throw New Exception("La version no existe")
                Resultado = New XElement(Ns + "Contents", Convert.ToBase64String(N.Contenido))
            Case Else
                Throw New Exception("Metodo desconocido: " + Llamada)
        End Select

        Return New XElement(Ns + (Metodo + "Response"), If(Resultado Is Nothing, Nothing, New XElement(Ns + (Metodo + "Result"), Resultado)))
    End Function

    ''' <summary>
    ''' Un nodo nuevo bajo una carpeta existente
    ''' </summary>
    Private Function Crear(ByVal Padre As XElement, ByVal Nombre As XElement, ByVal Comentario As XElement) As Nodo
        Dim Carpeta As Nodo = Nothing
        If Not Nodos.TryGetValue(CLng(Padre), Carpeta) OrElse Not Carpeta.EsCarpeta Then Throw New Exception("La carpeta no existe")
        UltimoId += 1
        Return New Nodo With {.ID = UltimoId, .ParentID = Carpeta.ID, .Nombre = CStr(Nombre), .Comentario = CStr(Comentario)}
    End Function

    ''' <summary>
    ''' Borra el nodo y todo lo que contiene
    ''' </summary>
    Private Sub Borrar(ByVal Id As Long)
        For Each Hijo In Nodos.Values.Where(Function(X) X.ParentID = Id).ToList
            Borrar(Hijo.ID)
        Next
        Nodos.Remove(Id)
    End Sub

End Class
