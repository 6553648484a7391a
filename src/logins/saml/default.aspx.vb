Imports ComponentSpace.SAML2
Imports System.Xml
Imports System.Xml.Xsl
Imports System.Security.Cryptography.Xml
Imports System.Xml.Schema
Imports System.Web.Configuration

Partial Class logins_saml_default
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Holds the decoded SAMLResponse that LoadXml parses; GetNameID reads from it, so LoadXml must
    ''' run first in the same request or GetNameID has nothing to query.
    ''' </summary>
    Public xmlDoc As XmlDocument

    ''' <summary>
    ''' Runs only on the first request to the page, not on postbacks. It checks the IP allowance
    ''' first, reloads system settings, then either sends an already authenticated session onward or
    ''' processes the SAML response. The path depends on the SAMLLegacyCode session value, which
    ''' QuerySAMLSessionVariables fills.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'Aditional check on Denied IP Addresses
        If Not Page.IsPostBack Then

            Passwordstate.SystemSetting.QuerySystemSettings()

            CheckAllowedIPRangesAlternateAuthenticationOptions()
            ' A session that is already signed in skips SAML entirely. Any query string is
            ' forwarded to /default.aspx so the user's original target is kept.
            If Session("Authenticated") = True Then
                If Request.QueryString.ToString() = "" Then
                    Response.Redirect("/", False)
                Else
                    Response.Redirect("/default.aspx?" & Request.QueryString.ToString(), False)
                End If
            Else
                Passwordstate.SystemSetting.QuerySAMLSessionVariables()

                ' Only the exact string "False" selects the library-based handler. Any other
                ' value, including a missing setting, takes the legacy path.
                If Session("SAMLLegacyCode") = "False" Then
                    ProcessSAMLAuthentication()
                Else
                    ProcessLegacySAMLAuthentication()
                End If
            End If


        End If
    End Sub

    ''' <summary>
    ''' Decides from the client IP and the DeniedIPAuthOption setting whether this login may
    ''' continue, and records the result in Session("IPAddressValid") for later pages.
    ''' </summary>
    Public Sub CheckAllowedIPRangesAlternateAuthenticationOptions()

        Dim IPAddressOption As Object = HttpContext.Current.Session("DeniedIPAuthOption")

        If Not Passwordstate.Common.IsIpAddressValid(Passwordstate.Common.GetIPAddress()) Then
            HttpContext.Current.Session("IPAddressValid") = "False"

            ' For a denied IP, option "0" goes to the blocked page, and "19" still marks the
            ' address valid because that option resolves the source from the allowed ranges
            ' itself. Any other option sends the user to the site root. Redirect with True ends
            ' the request, so Page_Load does not go on to SAML processing.
            If IPAddressOption = "0" Then
                HttpContext.Current.Response.Redirect("/error/blockedipaddress.aspx", True)
            ElseIf IPAddressOption = "19" Then ' encrypted forms login - this also uses the Allowed IP Ranges for determining authentication source
                HttpContext.Current.Session("IPAddressValid") = "True"
            Else
                HttpContext.Current.Response.Redirect("/", True)
            End If
        Else
            HttpContext.Current.Session("IPAddressValid") = "True"
        End If
    End Sub

    ''' <summary>
    ''' Builds a one-partner ComponentSpace configuration from the SAML session settings, lets the
    ''' library receive and validate the posted response, and maps the returned NameID to a local
    ''' user. It then either completes login or hands off to a second factor. Any exception clears
    ''' the SAML session values and leads to an error page.
    ''' </summary>
    Public Sub ProcessSAMLAuthentication()
        Try

            Dim SAMLCertificate As String = Session("SAMLCertificate")
            ' Removes PEM armour so only the base64 body reaches PartnerCertificateString. For
            ' example, "-----BEGIN CERTIFICATE-----ABC=-----END CERTIFICATE-----" becomes "ABC=".
            ' The stripped value is written back to the session so the configuration below reads
            ' it.
            SAMLCertificate = SAMLCertificate.Replace("-", "") _
            .Replace("BEGIN CERTIFICATE", "") _
            .Replace("END CERTIFICATE", "")
            Session("SAMLCertificate") = SAMLCertificate

            Dim disableAudienceRestrictionCheck As Boolean = True
            ' An empty SAMLAudienceRestriction turns the audience check off. When it is set, the
            ' same value becomes the local service provider name that the audience is checked
            ' against.
            If Not Session("SAMLAudienceRestriction") = "" Then
                disableAudienceRestrictionCheck = False
            End If

            Dim isPassive As Boolean = False
            Dim relayState As String = Nothing
            Dim userName As String = Nothing
            Dim authenticationParams As IDictionary(Of String, String) = Nothing
            Dim partnerIdPName As String = Nothing

            Dim samlConfiguration As ComponentSpace.SAML2.Configuration.SAMLConfiguration = New ComponentSpace.SAML2.Configuration.SAMLConfiguration() With {
                .LocalServiceProviderConfiguration = New ComponentSpace.SAML2.Configuration.LocalServiceProviderConfiguration() With {
                    .Name = Session("SAMLAudienceRestriction")
                    }
                }
            samlConfiguration.AddPartnerIdentityProvider(New ComponentSpace.SAML2.Configuration.PartnerIdentityProviderConfiguration() With {
                    .Name = Session("SAMLIDPIssuerURL"),
                    .DisableAudienceRestrictionCheck = disableAudienceRestrictionCheck,
                    .SingleSignOnServiceUrl = Session("SAMLIDPTargetURL"),
                    .PartnerCertificateString = Session("SAMLCertificate"),
                    .OverridePendingAuthnRequest = True
                })
            ' The configuration is assigned on SAMLController before ReceiveSSO, because
            ' ReceiveSSO uses it to find the partner and its certificate.
            SAMLController.Configuration = samlConfiguration

            ' ReceiveSSO reads the posted response from Request and fills userName and the other
            ' ByRef outputs. A response it rejects raises an exception that the Catch below
            ' handles.
            SAMLServiceProvider.ReceiveSSO(Request, isPassive, Session("SAMLIDPIssuerURL"), relayState, userName, authenticationParams, partnerIdPName)

            ' Decodes the raw SAMLResponse form field from base64 to UTF-8 text and parses it into
            ' xmlDoc. Invalid base64 or XML also ends in the Catch.
            LoadXml(New System.Text.UTF8Encoding().GetString(System.Convert.FromBase64String(Request.Form("SAMLResponse"))))
            Session("ReturnedSAMLNameID") = userName

            ' The NameID must match a local user. Otherwise the user gets the "SAML user not
            ' found" page and no session flags are set.
            If Passwordstate.Authenticate.QueryUserAfterSAMLAuthentication(Session("ReturnedSAMLNameID")) Then

                ' Settings are queried again after the user lookup because PostSAMLAuthentication,
                ' read next, decides whether a second factor is required.
                Passwordstate.SystemSetting.QuerySystemSettings()

                ' "0" means no further factor. The session is marked authenticated, the failure
                ' count is reset, and the temporary SAML values are dropped so they do not linger
                ' in the session.
                If Session("PostSAMLAuthentication") = "0" Then
                    Session("Authenticated") = True
                    Session("LoginFailureCount") = 0

                    Session.Remove("SAMLCertificate")
                    Session.Remove("SAMLIDPTargetURL")
                    Session.Remove("SAMLIDPIssuerURL")
                    Session.Remove("SAMLCertType")
                    Session.Remove("SAMLAudienceRestriction")
                    Session.Remove("ReturnedSAMLNameID")

                    ' Redirects here pass False, so no ThreadAbortException is raised inside the
                    ' Try and the Catch is not entered.
                    If Request.QueryString.ToString() = "" Then
                        Response.Redirect("/", False)
                    Else
                        Response.Redirect("/default.aspx?" & Request.QueryString.ToString(), False)
                    End If
                Else
                    ProcessAdditionalSAMLAuthenticationOption()
                End If
            Else
                Response.Redirect("/error/samlusernotfound.aspx", False)
            End If
        Catch ex As System.Exception

            ' The same SAML values are cleared on failure, so a retry starts from freshly loaded
            ' settings in Page_Load.
            Session.Remove("SAMLCertificate")
            Session.Remove("SAMLIDPTargetURL")
            Session.Remove("SAMLIDPIssuerURL")
            Session.Remove("SAMLCertType")
            Session.Remove("SAMLAudienceRestriction")
            Session.Remove("ReturnedSAMLNameID")

            ' Audience failures are recognised only by the words "audience restriction" in the
            ' exception message, compared case-insensitively, and get their own error page. Every
            ' other error stores its message and stack trace in the session, is logged, and goes
            ' to the generic SAML error page.
            If ex.Message.ToLower().Contains("audience restriction") Then
                Response.Redirect("/error/samlaudiencecheck.aspx", True)
            Else
                HttpContext.Current.Session("ErrorCode") = ex.Message
                HttpContext.Current.Session("stacktrace") = ex.StackTrace

                Passwordstate.Common.AddDebugInfoData("General Error", "Error Code = " & ex.Message & ", StackTrace = " & ex.StackTrace, "Error")
                Response.Redirect("/error/samlerror.aspx", False)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Validates the posted response with the in-app Passwordstate.Saml.Response parser instead of
    ''' ComponentSpace, using Session("SAMLCertType"). The login and second-factor steps that follow
    ''' mirror ProcessSAMLAuthentication, without a Try block.
    ''' </summary>
    Public Sub ProcessLegacySAMLAuthentication()
        Passwordstate.SystemSetting.QuerySAMLSessionVariables()

        Dim SAMLAccountSettings As New Passwordstate.Saml.AccountSettings
        Dim objXmlResponse As New Passwordstate.Saml.Response(SAMLAccountSettings)
        objXmlResponse.LoadXmlFromBase64(Request.Form("SAMLResponse"))

        If objXmlResponse.IsValid(Session("SAMLCertType")) Then
            Session("ReturnedSAMLNameID") = objXmlResponse.GetNameID()

            If Not Passwordstate.Authenticate.QueryUserAfterSAMLAuthentication(Session("ReturnedSAMLNameID")) Then
                ' Redirect with True ends the request here, so an unknown user never reaches the
                ' settings query or the authentication flags below.
                HttpContext.Current.Response.Redirect("/error/samlusernotfound.aspx", True)
            End If

            Passwordstate.SystemSetting.QuerySystemSettings()

            If Session("PostSAMLAuthentication") = "0" Then
                Session("Authenticated") = True
                Session("LoginFailureCount") = 0

                Session.Remove("SAMLCertificate")
                Session.Remove("SAMLIDPTargetURL")
                Session.Remove("SAMLIDPIssuerURL")
                Session.Remove("SAMLCertType")
                Session.Remove("SAMLAudienceRestriction")
                Session.Remove("ReturnedSAMLNameID")

                If Request.QueryString.ToString() = "" Then
                    Response.Redirect("/", False)
                Else
                    Response.Redirect("/default.aspx?" & Request.QueryString.ToString(), False)
                End If
            Else
                ProcessAdditionalSAMLAuthenticationOption()
            End If
        Else
            HttpContext.Current.Response.Redirect("/error/samlerror.aspx", True)
        End If
    End Sub

    ''' <summary>
    ''' Maps the PostSAMLAuthentication value to a second-factor page and its
    ''' AuthenticateUsingOption code. For example, "2" sets code "14" and goes to duo.aspx.
    ''' Forms-based sites use the /logins/forms/ pages and mark InitialFormsAuthOkay; others use
    ''' /logins/ and mark InitialADAuthOkay.
    ''' </summary>
    Public Sub ProcessAdditionalSAMLAuthenticationOption()
        Dim AdditionalAuthOption As String = ""

        AdditionalAuthOption = Session("PostSAMLAuthentication")

        If HttpContext.Current.Session("FormsBasedAuthentication") = True Then
            ' InitialFormsAuthOkay is stored as the Boolean True, while the other branch stores
            ' InitialADAuthOkay as the string "True". Code that reads these flags must compare
            ' them the same way.
            Session("InitialFormsAuthOkay") = True

            ' The string setting is compared against integer cases through Visual Basic's implicit
            ' conversion, so "3" matches Case 3. Values outside 1 to 10 match no case, so no
            ' redirect happens and the page simply renders.
            Select Case AdditionalAuthOption
                Case 1
                    Session("AuthenticateUsingOption") = "12"
                    ' The current query string is appended so the second-factor page can return
                    ' the user to their original destination. An empty query string leaves a
                    ' trailing "?".
                    HttpContext.Current.Response.Redirect("/logins/forms/authanvil.aspx?" & HttpContext.Current.Request.QueryString.ToString(), False)
                Case 2
                    Session("AuthenticateUsingOption") = "14"
                    HttpContext.Current.Response.Redirect("/logins/forms/duo.aspx?" & HttpContext.Current.Request.QueryString.ToString(), False)
                Case 3
                    Session("AuthenticateUsingOption") = "10"
                    HttpContext.Current.Response.Redirect("/logins/forms/temppincode.aspx?" & HttpContext.Current.Request.QueryString.ToString(), False)
                Case 4
                    Session("AuthenticateUsingOption") = "5"
                    HttpContext.Current.Response.Redirect("/logins/forms/google.aspx?" & HttpContext.Current.Request.QueryString.ToString(), False)
                Case 5
                    Session("AuthenticateUsingOption") = "18"
                    HttpContext.Current.Response.Redirect("/logins/forms/otp.aspx?" & HttpContext.Current.Request.QueryString.ToString(), False)
                Case 6
                    Session("AuthenticateUsingOption") = "21"
                    HttpContext.Current.Response.Redirect("/logins/forms/radius.aspx?" & HttpContext.Current.Request.QueryString.ToString(), False)
                Case 7
                    Session("AuthenticateUsingOption") = "6"
                    HttpContext.Current.Response.Redirect("/logins/forms/securid.aspx?" & HttpContext.Current.Request.QueryString.ToString(), False)
                Case 8
                    Session("AuthenticateUsingOption") = "16"
                    HttpContext.Current.Response.Redirect("/logins/forms/safenet.aspx?" & HttpContext.Current.Request.QueryString.ToString(), False)
                Case 9
                    Session("AuthenticateUsingOption") = "7"
                    HttpContext.Current.Response.Redirect("/logins/forms/scramble.aspx?" & HttpContext.Current.Request.QueryString.ToString(), False)
                Case 10
                    Session("AuthenticateUsingOption") = "23"
                    HttpContext.Current.Response.Redirect("/logins/forms/yubikey.aspx?" & HttpContext.Current.Request.QueryString.ToString(), False)
            End Select
        Else
            Session("InitialADAuthOkay") = "True"

            Select Case AdditionalAuthOption
                Case 1
                    Session("AuthenticateUsingOption") = "12"
                    HttpContext.Current.Response.Redirect("/logins/authanvil.aspx?" & HttpContext.Current.Request.QueryString.ToString(), False)
                Case 2
                    Session("AuthenticateUsingOption") = "14"
                    HttpContext.Current.Response.Redirect("/logins/duo.aspx?" & HttpContext.Current.Request.QueryString.ToString(), False)
                Case 3
                    Session("AuthenticateUsingOption") = "10"
                    HttpContext.Current.Response.Redirect("/logins/temppincode.aspx?" & HttpContext.Current.Request.QueryString.ToString(), False)
                Case 4
                    Session("AuthenticateUsingOption") = "5"
                    HttpContext.Current.Response.Redirect("/logins/google.aspx?" & HttpContext.Current.Request.QueryString.ToString(), False)
                Case 5
                    Session("AuthenticateUsingOption") = "18"
                    HttpContext.Current.Response.Redirect("/logins/otp.aspx?" & HttpContext.Current.Request.QueryString.ToString(), False)
                Case 6
                    Session("AuthenticateUsingOption") = "21"
                    HttpContext.Current.Response.Redirect("/logins/radius.aspx?" & HttpContext.Current.Request.QueryString.ToString(), False)
                Case 7
                    Session("AuthenticateUsingOption") = "6"
                    HttpContext.Current.Response.Redirect("/logins/securid.aspx?" & HttpContext.Current.Request.QueryString.ToString(), False)
                Case 8
                    Session("AuthenticateUsingOption") = "16"
                    HttpContext.Current.Response.Redirect("/logins/safenet.aspx?" & HttpContext.Current.Request.QueryString.ToString(), False)
                Case 9
                    Session("AuthenticateUsingOption") = "7"
                    HttpContext.Current.Response.Redirect("/logins/scramble.aspx?" & HttpContext.Current.Request.QueryString.ToString(), False)
                Case 10
                    Session("AuthenticateUsingOption") = "23"
                    HttpContext.Current.Response.Redirect("/logins/yubikey.aspx?" & HttpContext.Current.Request.QueryString.ToString(), False)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Parses the given text into a new xmlDoc, replacing any earlier one. Whitespace is preserved
    ''' so the text stays exactly as received, and the resolver is cleared so the parser does not
    ''' fetch external resources referenced by the document.
    ''' </summary>
    Public Sub LoadXml(ByVal xml As String)
        xmlDoc = New XmlDocument()
        xmlDoc.PreserveWhitespace = True
        xmlDoc.XmlResolver = Nothing
        xmlDoc.LoadXml(xml)
    End Sub

    ''' <summary>
    ''' Registers the XML-DSig, SAML assertion and protocol prefixes, then selects the NameID of the
    ''' first assertion's subject directly under the Response root. Because the path is absolute, a
    ''' NameID found anywhere else is not returned.
    ''' </summary>
    Public Function GetNameID() As String
        Dim ns = New XmlNamespaceManager(xmlDoc.NameTable)
        ns.AddNamespace("ds", SignedXml.XmlDsigNamespaceUrl)
        ns.AddNamespace("saml", "urn:oasis:names:tc:SAML:2.0:assertion")
        ns.AddNamespace("samlp", "urn:oasis:names:tc:SAML:2.0:protocol")

        Dim NameID As XmlNode = xmlDoc.SelectSingleNode("/samlp:Response/saml:Assertion/saml:Subject/saml:NameID", ns)

        Return NameID.InnerText
    End Function

End Class
