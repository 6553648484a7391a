' Stand-in for the ComponentSpace SAML library (commercial, not served here): the members the sign-in page calls, checking responses for real.
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Web
Imports System.Xml
Imports ComponentSpace.SAML2.Configuration

''' <summary>
''' Reads the posted SAMLResponse field and looks up the partner by name in the shared
''' Configuration, so SAMLController.Configuration and AddPartnerIdentityProvider must be set up
''' first. It then requires the issuer to match, and the response or its assertion to carry a
''' one-reference signature by the partner's certificate. Unless disabled, the audience must equal
''' the local name. NameID, RelayState and attributes come back through ByRef arguments.
''' </summary>
Public Class SAMLController
    Public Shared Property Configuration As SAMLConfiguration
End Class

Public Class SAMLServiceProvider

    Public Shared Sub ReceiveSSO(ByVal request As HttpRequest, ByVal isPassive As Boolean, ByVal partnerIdPName As String, ByRef relayState As String,
                                 ByRef userName As String, ByRef attributes As IDictionary(Of String, String), ByRef partnerName As String)
        Dim partner As PartnerIdentityProviderConfiguration = SAMLController.Configuration.PartnerIdentityProviders(partnerIdPName)
        Dim xmlDoc As New XmlDocument() With {.PreserveWhitespace = True, .XmlResolver = Nothing}
        xmlDoc.LoadXml(Text.Encoding.UTF8.GetString(Convert.FromBase64String(request.Form("SAMLResponse"))))
        Dim ns As New XmlNamespaceManager(xmlDoc.NameTable)
        ns.AddNamespace("saml", "urn:oasis:names:tc:SAML:2.0:assertion")
        ns.AddNamespace("samlp", "urn:oasis:names:tc:SAML:2.0:protocol")

        If xmlDoc.SelectSingleNode("/samlp:Response/saml:Issuer", ns)?.InnerText <> partner.Name Then Throw New Exception("The SAML response is not from " & partner.Name & ".")
        Dim nameId As XmlNode = xmlDoc.SelectSingleNode("/samlp:Response/saml:Assertion/saml:Subject/saml:NameID", ns)
        Dim assertion As XmlElement = nameId.ParentNode.ParentNode
        Dim certificate As New X509Certificate2(Convert.FromBase64String(partner.PartnerCertificateString))
        If Not IsSignedBy(xmlDoc.DocumentElement, certificate) AndAlso Not IsSignedBy(assertion, certificate) Then
            Throw New Exception("The SAML response's signature is missing or does not verify.")
        End If
        If Not partner.DisableAudienceRestrictionCheck AndAlso
            assertion.SelectSingleNode("saml:Conditions/saml:AudienceRestriction/saml:Audience", ns)?.InnerText <> SAMLController.Configuration.LocalServiceProviderConfiguration.Name Then
            Throw New Exception("The SAML assertion fails the audience restriction check.")
        End If

        userName = nameId.InnerText
        relayState = request.Form("RelayState")
        attributes = New Dictionary(Of String, String)
        For Each attribute As XmlElement In assertion.SelectNodes("saml:AttributeStatement/saml:Attribute", ns)
            attributes(attribute.GetAttribute("Name")) = attribute.InnerText
        Next
        partnerName = partner.Name
    End Sub

    ' The element's own signature, over that element alone.
    Private Shared Function IsSignedBy(ByVal element As XmlElement, ByVal certificate As X509Certificate2) As Boolean
        Dim signature As XmlElement = element("Signature", SignedXml.XmlDsigNamespaceUrl)
        If signature Is Nothing Then Return False
        Dim signatureCheck As New SignedXml(element)
        signatureCheck.LoadXml(signature)
        Return signatureCheck.SignedInfo.References.Count = 1 AndAlso
            CType(signatureCheck.SignedInfo.References(0), Reference).Uri = "#" & element.GetAttribute("ID") AndAlso
            signatureCheck.CheckSignature(certificate, True)
    End Function

End Class

Namespace Configuration
    Public Class SAMLConfiguration
        Public Property LocalServiceProviderConfiguration As LocalServiceProviderConfiguration
        Friend ReadOnly PartnerIdentityProviders As New Dictionary(Of String, PartnerIdentityProviderConfiguration)

        Public Sub AddPartnerIdentityProvider(ByVal partner As PartnerIdentityProviderConfiguration)
            PartnerIdentityProviders(partner.Name) = partner
        End Sub
    End Class

    Public Class LocalServiceProviderConfiguration
        Public Property Name As String
    End Class

    Public Class PartnerIdentityProviderConfiguration
        Public Property Name As String
        Public Property DisableAudienceRestrictionCheck As Boolean
        Public Property SingleSignOnServiceUrl As String
        Public Property PartnerCertificateString As String
        Public Property OverridePendingAuthnRequest As Boolean
    End Class
End Namespace
