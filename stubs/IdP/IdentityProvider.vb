' Stand-in for a SAML identity provider (a sign-in server, not rebuilt here): signs SAML responses with one self-signed
' certificate, kept in idp.pfx beside the program.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Xml

''' <summary>
''' Creates a self-signed RSA certificate in idp.pfx on first use and reloads it afterwards. It
''' builds a SAML Response whose assertion carries an enveloped signature from that key, placed
''' after the assertion's Issuer, and returns it base64-encoded. Main prints the certificate PEM,
''' its thumbprint, or such a response built from command-line arguments.
''' </summary>
Public Module IdentityProvider

    Public Function Certificate() As X509Certificate2
        Dim file As String = Path.Combine(AppContext.BaseDirectory, "idp.pfx")
        If Not IO.File.Exists(file) Then
            Using key As RSA = RSA.Create(2048)
                Dim request As New CertificateRequest("CN=Identity provider stand-in", key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
                IO.File.WriteAllBytes(file, request.CreateSelfSigned(Date.UtcNow.AddDays(-1), Date.UtcNow.AddYears(10)).Export(X509ContentType.Pfx))
            End Using
        End If
        Return X509CertificateLoader.LoadPkcs12FromFile(file, Nothing)
    End Function

    ' Base64 Response with a signed Assertion (RSA-SHA256, exclusive c14n, certificate in KeyInfo).
    Public Function SignedResponse(ByVal nameId As String, ByVal issuer As String, ByVal audience As String) As String
        Dim id As String = "_" & Guid.NewGuid().ToString("N")
        Dim issued As String = Date.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ")
        Dim response = <samlp:Response xmlns:samlp="urn:oasis:names:tc:SAML:2.0:protocol" xmlns:saml="urn:oasis:names:tc:SAML:2.0:assertion"
           ID=<%= "_r" & id %> Version="2.0" IssueInstant=<%= issued %>>
           <saml:Issuer><%= issuer %></saml:Issuer>
           <saml:Assertion ID=<%= id %> Version="2.0" IssueInstant=<%= issued %>>
               <saml:Issuer><%= issuer %></saml:Issuer>
               <saml:Subject><saml:NameID><%= nameId %></saml:NameID></saml:Subject>
               <saml:Conditions><saml:AudienceRestriction><saml:Audience><%= audience %></saml:Audience></saml:AudienceRestriction></saml:Conditions>
           </saml:Assertion>
       </samlp:Response>
        Dim xmlDoc As New XmlDocument() With {.PreserveWhitespace = True}
        xmlDoc.LoadXml(response.ToString())
        Dim assertion As XmlElement = xmlDoc.DocumentElement("Assertion", "urn:oasis:names:tc:SAML:2.0:assertion")

        Dim signingCertificate As X509Certificate2 = Certificate()
        Dim signature As New SignedXml(assertion) With {.SigningKey = signingCertificate.GetRSAPrivateKey()}
        signature.SignedInfo.CanonicalizationMethod = SignedXml.XmlDsigExcC14NTransformUrl
        signature.SignedInfo.SignatureMethod = SignedXml.XmlDsigRSASHA256Url
        Dim reference As New Reference("#" & id) With {.DigestMethod = SignedXml.XmlDsigSHA256Url}
        reference.AddTransform(New XmlDsigEnvelopedSignatureTransform())
        reference.AddTransform(New XmlDsigExcC14NTransform())
        signature.AddReference(reference)
        signature.KeyInfo.AddClause(New KeyInfoX509Data(signingCertificate))
        signature.ComputeSignature()
        assertion.InsertAfter(xmlDoc.ImportNode(signature.GetXml(), True), assertion("Issuer", "urn:oasis:names:tc:SAML:2.0:assertion"))
        Return Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(xmlDoc.OuterXml))
    End Function

    Sub Main(ByVal args() As String)
        Select Case args.FirstOrDefault()
            Case "cert" : Console.Write(Certificate().ExportCertificatePem())
            Case "thumbprint" : Console.WriteLine(Certificate().Thumbprint)
            Case "response" : Console.WriteLine(SignedResponse(args(1), args(2), args(3)))
            Case Else : Console.WriteLine("usage: cert | thumbprint | response NAMEID ISSUER AUDIENCE")
        End Select
    End Sub

End Module
