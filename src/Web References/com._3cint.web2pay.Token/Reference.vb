'------------------------------------------------------------------------------
' Web reference: SOAP client proxy of the SIX Card token web service (live).
' Its Url comes from My.Settings.ElriRia_com__3cint_web2pay_Token_Token.
'------------------------------------------------------------------------------
Namespace com._3cint.web2pay.Token

    <Global.System.ComponentModel.DesignerCategoryAttribute("code"),
     Global.System.Web.Services.WebServiceBindingAttribute(Name:="TokenSoap", [Namespace]:="urn:web2pay:token")>
    Partial Public Class Token
        Inherits Global.System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' Each instance is a synchronous SOAP client with its own endpoint, and constructing one
        ''' sends nothing over the network.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            ' The address is read from application settings when the instance is built. Changing
            ' the setting redirects new proxies without a rebuild, and assigning Url on an
            ' instance afterwards redirects that instance alone.
            Me.Url = Global.ElriRia.My.MySettings.Default.ElriRia_com__3cint_web2pay_Token_Token
        End Sub

        ''' <summary>
        ''' Document/literal with wrapped parameters means the request body is one
        ''' CreateTokenCardRead element in urn:web2pay:token, with a child named exactly after each
        ''' parameter, so renaming a parameter changes what the server receives. The attribute's
        ''' first string goes out as the SOAPAction header.
        ''' </summary>
        <Global.System.Web.Services.Protocols.SoapDocumentMethodAttribute("urn:web2pay:token/CreateTokenCardRead", RequestNamespace:="urn:web2pay:token", ResponseNamespace:="urn:web2pay:token", Use:=Global.System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=Global.System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
        Public Function CreateTokenCardRead(ByVal merchantId As String, ByVal password As String, ByVal reserved3 As String, ByVal reserved4 As String, ByVal trackData As String, ByVal reserved6 As String, ByVal reserved7 As String, ByVal reserved8 As String, ByVal reserved9 As String, ByVal reserved10 As String, ByVal reserved11 As String, ByVal referenceNumber As String, ByVal ticket As String, ByVal deviceId As String, ByVal storeToken As Boolean, ByVal additionalFields As String) As Web2PayResultToken
            ' Invoke pairs this array with the declared parameters by position, so its order must
            ' follow the signature. A SOAP fault from the server is thrown from here as a
            ' SoapException, and a transport failure as a WebException.
            Dim results() As Object = Me.Invoke("CreateTokenCardRead", New Object() {merchantId, password, reserved3, reserved4, trackData, reserved6, reserved7, reserved8, reserved9, reserved10, reserved11, referenceNumber, ticket, deviceId, storeToken, additionalFields})
            ' results(0) is the return value read from the CreateTokenCardReadResult element. It
            ' is Nothing when the response lacks that element, so check it before reading
            ' ReturnCode.
            Return CType(results(0), Web2PayResultToken)
        End Function

        ''' <summary>
        ''' The card goes out as separate cardNumber and expiryDate elements instead of track data.
        ''' A string passed as Nothing is left out of the request, while an empty string sends an
        ''' empty element.
        ''' </summary>
        <Global.System.Web.Services.Protocols.SoapDocumentMethodAttribute("urn:web2pay:token/CreateToken", RequestNamespace:="urn:web2pay:token", ResponseNamespace:="urn:web2pay:token", Use:=Global.System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=Global.System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
        Public Function CreateToken(ByVal merchantId As String, ByVal password As String, ByVal reserved3 As String, ByVal reserved4 As String, ByVal cardNumber As String, ByVal expiryDate As String, ByVal reserved7 As String, ByVal reserved8 As String, ByVal reserved9 As String, ByVal reserved10 As String, ByVal reserved11 As String, ByVal reserved12 As String, ByVal reserved13 As String, ByVal reserved14 As String, ByVal referenceNumber As String, ByVal ticket As String, ByVal deviceId As String, ByVal storeToken As Boolean, ByVal additionalFields As String) As Web2PayResultToken
            Dim results() As Object = Me.Invoke("CreateToken", New Object() {merchantId, password, reserved3, reserved4, cardNumber, expiryDate, reserved7, reserved8, reserved9, reserved10, reserved11, reserved12, reserved13, reserved14, referenceNumber, ticket, deviceId, storeToken, additionalFields})
            Return CType(results(0), Web2PayResultToken)
        End Function

        ''' <summary>
        ''' Only five values are sent, none of them card data, and there is no storeToken, ticket or
        ''' deviceId.
        ''' </summary>
        <Global.System.Web.Services.Protocols.SoapDocumentMethodAttribute("urn:web2pay:token/GetToken", RequestNamespace:="urn:web2pay:token", ResponseNamespace:="urn:web2pay:token", Use:=Global.System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=Global.System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
        Public Function GetToken(ByVal merchantId As String, ByVal password As String, ByVal reserved3 As String, ByVal referenceNumber As String, ByVal additionalFields As String) As Web2PayResultToken
            Dim results() As Object = Me.Invoke("GetToken", New Object() {merchantId, password, reserved3, referenceNumber, additionalFields})
            Return CType(results(0), Web2PayResultToken)
        End Function

        ''' <summary>
        ''' This call takes nineteen values like CreateToken, but the token to act on goes third as
        ''' tokenNo and no card number is sent.
        ''' </summary>
        <Global.System.Web.Services.Protocols.SoapDocumentMethodAttribute("urn:web2pay:token/ManageToken", RequestNamespace:="urn:web2pay:token", ResponseNamespace:="urn:web2pay:token", Use:=Global.System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=Global.System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
        Public Function ManageToken(ByVal merchantId As String, ByVal password As String, ByVal tokenNo As String, ByVal expiryDate As String, ByVal reserved5 As String, ByVal reserved6 As String, ByVal reserved7 As String, ByVal reserved8 As String, ByVal reserved9 As String, ByVal reserved10 As String, ByVal reserved11 As String, ByVal reserved12 As String, ByVal reserved13 As String, ByVal reserved14 As String, ByVal referenceNumber As String, ByVal ticket As String, ByVal deviceId As String, ByVal storeToken As Boolean, ByVal additionalFields As String) As Web2PayResultToken
            Dim results() As Object = Me.Invoke("ManageToken", New Object() {merchantId, password, tokenNo, expiryDate, reserved5, reserved6, reserved7, reserved8, reserved9, reserved10, reserved11, reserved12, reserved13, reserved14, referenceNumber, ticket, deviceId, storeToken, additionalFields})
            Return CType(results(0), Web2PayResultToken)
        End Function
    End Class

    <Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:web2pay:token")>
    Partial Public Class Web2PayResultToken
        ''' <summary>
        ''' Public fields are filled from child elements of the same names in urn:web2pay:token, and
        ''' unknown elements are ignored, so a renamed field would silently keep its default. A
        ''' missing ReturnCode leaves 0, which cannot be told apart from a returned 0.
        ''' </summary>
        Public ReturnCode As Integer
        ''' <summary>
        ''' ReturnText and TokenNo stay Nothing when the reply omits them, so test for Nothing as
        ''' well as for an empty string.
        ''' </summary>
        Public ReturnText As String
        Public TokenNo As String
    End Class
End Namespace
