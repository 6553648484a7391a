Imports System.Xml

Namespace Passwordstate
    ' The settings and users live in App_Data/settings.xml, read afresh on every call.
    Public Class SystemSetting

        Public Shared Function LoadSettings() As XmlDocument
            Dim xmlDoc As New XmlDocument()
            xmlDoc.Load(HttpContext.Current.Server.MapPath("~/App_Data/settings.xml"))
            Return xmlDoc
        End Function

        Public Shared Sub QuerySystemSettings()
            CopyToSession("AllowedIPRanges", "DeniedIPAuthOption", "PostSAMLAuthentication", "FormsBasedAuthentication")
        End Sub

        Public Shared Sub QuerySAMLSessionVariables()
            CopyToSession("SAMLLegacyCode", "SAMLCertificate", "SAMLCertType", "SAMLIDPIssuerURL", "SAMLIDPTargetURL", "SAMLAudienceRestriction")
        End Sub

        ''' <summary>
        ''' Loads the file once per call and copies each named child of the root into the session as
        ''' its inner text; a name missing from the file makes this throw. The session keeps these
        ''' copies, so later edits to the file appear only after the next call.
        ''' </summary>
        Private Shared Sub CopyToSession(ByVal ParamArray names() As String)
            Dim xmlDoc As XmlDocument = LoadSettings()
            For Each name As String In names
                HttpContext.Current.Session(name) = xmlDoc.DocumentElement(name).InnerText
            Next
        End Sub

    End Class
End Namespace
