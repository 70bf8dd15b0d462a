Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace Global.LvLnkContentService

    ''' <summary>
    ''' Cliente SOAP del servicio ContentService
    ''' </summary>
    <WebServiceBinding([Namespace]:="urn:LvLnkContentService")>
    Public Class ContentService
        Inherits SoapHttpClientProtocol

        ''' <summary>
        ''' UploadContent's SoapHeader attributes name this field and the next two, so Invoke puts
        ''' their current values into the request header. The caller fills them in before calling:
        ''' the token, the context id and the file attributes.
        ''' </summary>
        Public OTAuthenticationValue As OTAuthentication
        ''' <summary>
        ''' The type is the nested class [string] declared below, not System.String. The brackets
        ''' escape the keyword.
        ''' </summary>
        Public contextID As [string]
        Public fileAtts As FileAtts

        ''' <summary>
        ''' Sube el contenido al contexto de la cabecera contextID y devuelve el id del documento nuevo
        ''' </summary>
        <SoapHeader("OTAuthenticationValue"), SoapHeader("contextID"), SoapHeader("fileAtts"), SoapDocumentMethod()>
        Public Function UploadContent(ByVal content As Byte()) As String
            ' Invoke returns the out values as an array, and index 0 is the method result. It is
            ' handed back as String through late conversion.
            Return Invoke("UploadContent", New Object() {content})(0)
        End Function

    End Class

    Public Class OTAuthentication
        Inherits SoapHeader

        Public AuthenticationToken As String
    End Class

    ''' <summary>
    ''' XmlRoot renames the header element to contextID, and XmlText makes the strings in Text its
    ''' text content rather than child elements.
    ''' </summary>
    <XmlRoot("contextID")>
    Public Class [string]
        Inherits SoapHeader

        <XmlText()> Public Text() As String
    End Class

    ''' <summary>
    ''' XmlSerializer writes each public field as a child element of the fileAtts header.
    ''' </summary>
    Public Class FileAtts
        Inherits SoapHeader

        Public CreatedDate As Date
        Public ModifiedDate As Date
        Public FileSize As Long
        Public FileName As String
    End Class

End Namespace
