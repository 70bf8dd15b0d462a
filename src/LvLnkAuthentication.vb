Imports System.Web.Services
Imports System.Web.Services.Protocols

Namespace Global.LvLnkAuthentication

    ''' <summary>
    ''' Cliente SOAP del servicio Authentication
    ''' </summary>
    <WebServiceBinding([Namespace]:="urn:LvLnkAuthentication")>
    Public Class Authentication
        Inherits SoapHttpClientProtocol

        ''' <summary>
        ''' Devuelve el token de autenticacion del usuario
        ''' </summary>
        <SoapDocumentMethod()>
        Public Function AuthenticateUser(ByVal userName As String, ByVal userPassword As String) As String
            Return Invoke("AuthenticateUser", New Object() {userName, userPassword})(0)
        End Function

    End Class

End Namespace
