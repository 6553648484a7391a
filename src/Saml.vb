Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Text.RegularExpressions
Imports System.Xml

Namespace Passwordstate.Saml
    Public Class AccountSettings
        ''' <summary>
        ''' Read from the session when the object is created, so it holds whatever
        ''' QuerySAMLSessionVariables last copied to SAMLCertificate.
        ''' </summary>
        Public Certificate As String = HttpContext.Current.Session("SAMLCertificate")
    End Class

    Public Class Response
        Private ReadOnly accountSettings As AccountSettings
        Private xmlDoc As XmlDocument

        Public Sub New(ByVal accountSettings As AccountSettings)
            Me.accountSettings = accountSettings
        End Sub

        ''' <summary>
        ''' Must run before any other member, since they all read xmlDoc. Whitespace is kept because
        ''' signature digests cover the exact text, and a null resolver stops external entities and
        ''' DTDs from being fetched.
        ''' </summary>
        Public Sub LoadXmlFromBase64(ByVal response As String)
            xmlDoc = New XmlDocument()
            xmlDoc.PreserveWhitespace = True
            xmlDoc.XmlResolver = Nothing
            xmlDoc.LoadXml(New Text.UTF8Encoding().GetString(Convert.FromBase64String(response)))
        End Sub

        Private Function NameIDNode() As XmlNode
            Dim ns = New XmlNamespaceManager(xmlDoc.NameTable)
            ns.AddNamespace("saml", "urn:oasis:names:tc:SAML:2.0:assertion")
            ns.AddNamespace("samlp", "urn:oasis:names:tc:SAML:2.0:protocol")
            ' Returns Nothing unless the root is a samlp:Response holding an Assertion with a
            ' Subject/NameID; with several, the first in document order wins.
            Return xmlDoc.SelectSingleNode("/samlp:Response/saml:Assertion/saml:Subject/saml:NameID", ns)
        End Function

        Public Function GetNameID() As String
            ' Throws when there is no NameID, so it belongs after IsValid has returned True.
            Return NameIDNode().InnerText
        End Function

        ' The Response's own signature, or that of the Assertion holding the NameID, verified with the IdP's certificate.
        Public Function IsValid(ByVal certType As String) As Boolean
            Dim nameId As XmlNode = NameIDNode()
            If nameId Is Nothing Then Return False
            ' Tries the root Response first, then the Assertion (the NameID's grandparent). Only a
            ' Signature that is a direct child of that element counts.
            For Each signed As XmlElement In {xmlDoc.DocumentElement, nameId.ParentNode.ParentNode}
                Dim signature As XmlElement = signed("Signature", SignedXml.XmlDsigNamespaceUrl)
                If signature Is Nothing Then Continue For
                Dim signatureCheck As New SignedXml(signed)
                signatureCheck.LoadXml(signature)
                ' Skips signatures whose single reference does not point at this element's own ID,
                ' so a signature over another element cannot vouch for this one.
                If signatureCheck.SignedInfo.References.Count <> 1 OrElse signatureCheck.SignedInfo.References(0).Uri <> "#" & signed.GetAttribute("ID") Then Continue For

                Dim certificate As X509Certificate2
                If certType = "Thumbprint" Then
                    certificate = signatureCheck.KeyInfo.OfType(Of KeyInfoX509Data)().SelectMany(Function(data) data.Certificates.Cast(Of X509Certificate2)()).FirstOrDefault()
                    ' Takes the first certificate embedded in KeyInfo and accepts it only if its
                    ' thumbprint equals the setting, ignoring case and spaces.
                    If certificate Is Nothing OrElse String.Compare(certificate.Thumbprint, accountSettings.Certificate.Replace(" ", ""), True) <> 0 Then Continue For
                Else
                    ' Strips the PEM header and footer; FromBase64String skips the remaining line
                    ' breaks.
                    certificate = New X509Certificate2(Convert.FromBase64String(Regex.Replace(accountSettings.Certificate, "-----[A-Z ]+-----", "")))
                End If
                ' True checks only the signature against the certificate's key, not its chain or
                ' dates.
                If signatureCheck.CheckSignature(certificate, True) Then Return True
            Next
            Return False
        End Function

    End Class
End Namespace
