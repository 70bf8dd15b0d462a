Imports System.Web.Services
Imports System.Web.Services.Protocols

Namespace Global.LvLnkDocumentManagement

    ''' <summary>
    ''' Cliente SOAP del servicio DocumentManagement; cada llamada envia la cabecera OTAuthentication
    ''' </summary>
    <WebServiceBinding([Namespace]:="urn:LvLnkDocumentManagement")>
    Public Class DocumentManagement
        Inherits SoapHttpClientProtocol

        ''' <summary>
        ''' All six methods send this header, so it must hold a token before any call is made.
        ''' Otherwise the request carries no credentials.
        ''' </summary>
        Public OTAuthenticationValue As OTAuthentication

        <SoapHeader("OTAuthenticationValue"), SoapDocumentMethod()>
        Public Function CreateDocumentContext(ByVal parentID As Long, ByVal name As String, ByVal comment As String, ByVal advancedVersionControl As Boolean, ByVal metadata As Metadata) As String
            ' The string returned is the context id that ContentService later sends in its
            ' contextID header. UploadContent then fills that context with the bytes.
            Return Invoke("CreateDocumentContext", New Object() {parentID, name, comment, advancedVersionControl, metadata})(0)
        End Function

        <SoapHeader("OTAuthenticationValue"), SoapDocumentMethod()>
        Public Function CreateFolder(ByVal parentID As Long, ByVal name As String, ByVal comment As String, ByVal metadata As Metadata) As Node
            Return Invoke("CreateFolder", New Object() {parentID, name, comment, metadata})(0)
        End Function

        <SoapHeader("OTAuthenticationValue"), SoapDocumentMethod()>
        Public Function GetNode(ByVal ID As Long) As Node
            ' Element 0 of Invoke's result is the deserialized Node. If the response has no result
            ' element, it is Nothing, which is how a missing ID shows up.
            Return Invoke("GetNode", New Object() {ID})(0)
        End Function

        <SoapHeader("OTAuthenticationValue"), SoapDocumentMethod()>
        Public Function GetNodeByName(ByVal parentID As Long, ByVal name As String) As Node
            Return Invoke("GetNodeByName", New Object() {parentID, name})(0)
        End Function

        <SoapHeader("OTAuthenticationValue"), SoapDocumentMethod()>
        Public Sub DeleteNode(ByVal ID As Long)
            ' This is a Sub, so Invoke's result array is discarded. A failure arrives only as a
            ' SOAP exception.
            Invoke("DeleteNode", New Object() {ID})
        End Sub

        <SoapHeader("OTAuthenticationValue"), SoapDocumentMethod()>
        Public Function GetVersionContents(ByVal ID As Long, ByVal versionNum As Long) As Attachment
            ' The id selects the document and versionNum the version within it.
            Return Invoke("GetVersionContents", New Object() {ID, versionNum})(0)
        End Function

    End Class

    Public Class OTAuthentication
        Inherits SoapHeader

        Public AuthenticationToken As String
    End Class

    ''' <summary>
    ''' Node maps only ID and ParentID. XmlSerializer ignores any other elements the response
    ''' carries.
    ''' </summary>
    Public Class Node
        Public ID As Long
        Public ParentID As Long
    End Class

    Public Class Attachment
        ''' <summary>
        ''' XmlSerializer carries a Byte() as base64 text in the XML.
        ''' </summary>
        Public Contents As Byte()
    End Class

    ''' <summary>
    ''' Metadata has no members, so an instance passed to CreateFolder or CreateDocumentContext
    ''' serializes with no content.
    ''' </summary>
    Public Class Metadata
    End Class

End Namespace
