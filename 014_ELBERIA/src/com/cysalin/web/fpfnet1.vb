Option Strict Off
Option Explicit On

Namespace com.cysalin.web

    ''' <summary>
    ''' SOAP client of the network archive service (fpfnet1.asmx): the operations class.SQL calls,
    ''' synchronous. No WSDL is in the repo; the XML namespace is the ASMX default, tempuri.org.
    ''' Url starts from the setting ELBERIA_core_com_cysalin_web_fpfnet1; class.SQL sets it from
    ''' URL_Rete of the parameters before each call.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Web.Services.WebServiceBindingAttribute(Name:="fpfnet1Soap", [Namespace]:="http://tempuri.org/")>
    Partial Public Class fpfnet1
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' Url is read from the application setting once, when the instance is built. A later
        ''' change to the setting does not reach an existing instance, so any other address must be
        ''' assigned to Url after construction.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Me.Url = Global.ELBERIA.My.MySettings.Default.ELBERIA_core_com_cysalin_web_fpfnet1
        End Sub

        ''' <summary>
        ''' Document/literal, wrapped: the request is one element named after the operation in the
        ''' tempuri.org namespace, with one child per parameter named as the parameter. Names such
        ''' as tocken and tipoAccesso are therefore wire names and must stay as the service expects
        ''' them.
        ''' </summary>
        <SoapDocumentMethod("http://tempuri.org/GetTocken", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function GetTocken(ByVal tipoAccesso As String) As String
            ' Invoke gives back the out values as an object array whose item 0 is the return
            ' value; a SOAP fault from the service surfaces as a SoapException rather than as a
            ' returned string.
            Return CType(Me.Invoke("GetTocken", New Object() {tipoAccesso})(0), String)
        End Function

        ''' <summary>
        ''' GetTocken is the only operation here without a tocken argument; every other one takes it
        ''' first. The byte array comes back as base64 text in the response and is decoded by the
        ''' serializer before it is returned.
        ''' </summary>
        <SoapDocumentMethod("http://tempuri.org/LeggiSchema", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function LeggiSchema(ByVal tocken As String, ByVal mySQL As String, ByVal tableName As String, ByVal archivio_rete As String) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            Return CType(Me.Invoke("LeggiSchema", New Object() {tocken, mySQL, tableName, archivio_rete})(0), Byte())
        End Function

        <SoapDocumentMethod("http://tempuri.org/ApplicaCancellazioni", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function ApplicaCancellazioni(ByVal tocken As String, ByVal archivio_rete As String, ByVal myData As String) As String
            Return CType(Me.Invoke("ApplicaCancellazioni", New Object() {tocken, archivio_rete, myData})(0), String)
        End Function

        ''' <summary>
        ''' Same signature as ApplicaCancellazioni; only the operation name and SOAP action differ,
        ''' so the choice between the two decides which server operation receives the same three
        ''' strings.
        ''' </summary>
        <SoapDocumentMethod("http://tempuri.org/SELTAREN_ApplicaCancellazioni", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function SELTAREN_ApplicaCancellazioni(ByVal tocken As String, ByVal archivio_rete As String, ByVal myData As String) As String
            Return CType(Me.Invoke("SELTAREN_ApplicaCancellazioni", New Object() {tocken, archivio_rete, myData})(0), String)
        End Function

        ''' <summary>
        ''' The guid travels as a string rather than a Guid, and xml as base64Binary, so any byte
        ''' content passes through the envelope unchanged.
        ''' </summary>
        <SoapDocumentMethod("http://tempuri.org/AggiornaRecord", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function AggiornaRecord(ByVal tocken As String, ByVal tableName As String, ByVal archivio_rete As String, ByVal guid As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal xml() As Byte) As String
            Return CType(Me.Invoke("AggiornaRecord", New Object() {tocken, tableName, archivio_rete, guid, xml})(0), String)
        End Function

        <SoapDocumentMethod("http://tempuri.org/AggiornaRecordSet", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function AggiornaRecordSet(ByVal tocken As String, ByVal tableName As String, ByVal archivio_rete As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal xml() As Byte) As String
            Return CType(Me.Invoke("AggiornaRecordSet", New Object() {tocken, tableName, archivio_rete, xml})(0), String)
        End Function

        ''' <summary>
        ''' Same parameters as AggiornaRecordSet under a different action, as with the two deletion
        ''' operations.
        ''' </summary>
        <SoapDocumentMethod("http://tempuri.org/SELTAREN_AggiornaRecordSet", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function SELTAREN_AggiornaRecordSet(ByVal tocken As String, ByVal tableName As String, ByVal archivio_rete As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal xml() As Byte) As String
            Return CType(Me.Invoke("SELTAREN_AggiornaRecordSet", New Object() {tocken, tableName, archivio_rete, xml})(0), String)
        End Function

        ''' <summary>
        ''' The parameter order differs from LeggiSchema, where mySQL comes before tableName.
        ''' Wrapped parameters are matched by element name, so a caller that swaps positional
        ''' arguments sends each value under the wrong name, and the client reports no error.
        ''' </summary>
        <SoapDocumentMethod("http://tempuri.org/LeggiRecordSet", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function LeggiRecordSet(ByVal tocken As String, ByVal tableName As String, ByVal archivio_rete As String, ByVal mySQL As String) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            Return CType(Me.Invoke("LeggiRecordSet", New Object() {tocken, tableName, archivio_rete, mySQL})(0), Byte())
        End Function

        ''' <summary>
        ''' dimPage and numPage are serialized as xs:int elements after mySQL; the client does no
        ''' range check on them.
        ''' </summary>
        <SoapDocumentMethod("http://tempuri.org/LeggiPageRecordSet", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function LeggiPageRecordSet(ByVal tocken As String, ByVal tableName As String, ByVal archivio_rete As String, ByVal mySQL As String, ByVal dimPage As Integer, ByVal numPage As Integer) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            Return CType(Me.Invoke("LeggiPageRecordSet", New Object() {tocken, tableName, archivio_rete, mySQL, dimPage, numPage})(0), Byte())
        End Function

        ''' <summary>
        ''' Apart from GetTocken, this is the only operation that names no archive; it passes a user
        ''' code and a version string instead.
        ''' </summary>
        <SoapDocumentMethod("http://tempuri.org/UtentiRete", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function UtentiRete(ByVal tocken As String, ByVal codice_utente As String, ByVal versione As String) As String
            Return CType(Me.Invoke("UtentiRete", New Object() {tocken, codice_utente, versione})(0), String)
        End Function

        ''' <summary>
        ''' Unlike LeggiRecordSet and LeggiSchema, the SQL text here is a byte array sent as
        ''' base64Binary, so the caller picks its text encoding before the call.
        ''' </summary>
        <SoapDocumentMethod("http://tempuri.org/EseguiCommand", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function EseguiCommand(ByVal tocken As String, ByVal archivio_rete As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal mySQL() As Byte) As String
            Return CType(Me.Invoke("EseguiCommand", New Object() {tocken, archivio_rete, mySQL})(0), String)
        End Function

    End Class
End Namespace
