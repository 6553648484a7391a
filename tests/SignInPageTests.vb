Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports Xunit

' The site as start.sh serves it on a free port of 127.0.0.1; the shipped settings file is put back at the end.
Public Class Site
    Implements IDisposable
    ''' <summary>
    ''' Four levels up from the test binary folder, taken as the folder holding start.sh and src.
    ''' </summary>
    Public ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../.."))
    Public ReadOnly SettingsFile As String = Path.Combine(Root, "src/App_Data/settings.xml")
    ''' <summary>
    ''' Read once when the fixture is built, before any test edits the file, so Configure and
    ''' Dispose can both start from it.
    ''' </summary>
    Public ReadOnly ShippedSettings As String = File.ReadAllText(SettingsFile)
    Public ReadOnly Url As String
    Private ReadOnly host As Process

    Public Sub New()
        ' Binding to port 0 lets the system pick a free port, which is then released and handed to
        ' start.sh.
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Url = "http://127.0.0.1:" & port & "/logins/saml/default.aspx"
        host = Process.Start("bash", {Path.Combine(Root, "start.sh"), port.ToString()})
        ' Polls every 500 ms for up to 60 s. Refused connections surface from Result as
        ' AggregateException and are ignored, and any status but 502 counts as ready.
        For attempt = 1 To 120
            Try
                If New HttpClient().GetAsync(Url).Result.StatusCode <> HttpStatusCode.BadGateway Then Exit For
            Catch ex As AggregateException
            End Try
            Threading.Thread.Sleep(500)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' kill sends SIGTERM to the bash process. Afterwards the settings file is rewritten so the
        ' tests' edits do not persist.
        Process.Start("kill", host.Id.ToString()).WaitForExit()
        host.WaitForExit()
        File.WriteAllText(SettingsFile, ShippedSettings)
    End Sub
End Class

''' <summary>
''' xUnit builds a new instance for each test but shares one Site across them, so each test gets a
''' fresh client against the same running site.
''' </summary>
Public Class SignInPageTests
    Implements IClassFixture(Of Site)
    Private Const Issuer As String = "https://idp.test", Audience As String = "https://sp.test"
    Private ReadOnly site As Site
    Private session As HttpClient

    Public Sub New(ByVal site As Site)
        Me.site = site
        NewSession()
    End Sub

    Private Sub NewSession()
        ' The handler keeps its own cookies, so one client stands for one server session and a new
        ' client starts another. Redirects are not followed, so Post can read Location.
        session = New HttpClient(New HttpClientHandler() With {.AllowAutoRedirect = False})
    End Sub

    ' The shipped settings, pointed at the IdP stand-in, with name/value pairs on top.
    Private Sub Configure(ByVal ParamArray pairs() As String)
        ' Each call starts from the shipped file, so nothing carries over from an earlier
        ' Configure. Defaults come first and later pairs overwrite them, and a name missing from
        ' the file makes Element return Nothing and this throw.
        Dim settings = XDocument.Parse(site.ShippedSettings)
        pairs = {"SAMLIDPIssuerURL", Issuer, "SAMLAudienceRestriction", Audience, "SAMLCertificate", IdentityProvider.Certificate().ExportCertificatePem()}.Concat(pairs).ToArray()
        For i = 0 To pairs.Length - 1 Step 2
            settings.Root.Element(pairs(i)).Value = pairs(i + 1)
        Next
        settings.Save(site.SettingsFile)
    End Sub

    Private Shared Function Signed(Optional ByVal audienceSent As String = Audience, Optional ByVal nameId As String = "jsmith") As String
        Return IdentityProvider.SignedResponse(nameId, Issuer, audienceSent)
    End Function

    ' Signed for jsmith, then altered to JSMITH: the same user, should the signature go unchecked.
    Private Shared Function Altered() As String
        ' The edit comes after signing, so the digest no longer matches, while the
        ' case-insensitive user lookup would still find jsmith.
        Dim xml As String = Text.Encoding.UTF8.GetString(Convert.FromBase64String(Signed()))
        Return Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(xml.Replace(">jsmith<", ">JSMITH<")))
    End Function

    ' Where the page redirects to, else its status; a GET when no response is given.
    Private Function Post(Optional ByVal samlResponse As String = Nothing, Optional ByVal query As String = "") As String
        Dim answer = If(samlResponse Is Nothing, session.GetAsync(site.Url).Result,
            session.PostAsync(site.Url & query, New FormUrlEncodedContent({KeyValuePair.Create("SAMLResponse", samlResponse)})).Result)
        ' Relative locations such as /default.aspx?a=1 come back as sent; with no Location, the
        ' numeric status is returned as text.
        Return If(answer.Headers.Location?.OriginalString, CInt(answer.StatusCode).ToString())
    End Function

    <Fact>
    Public Sub AllowedIPRangesGateTheClientAddress()
        Configure("AllowedIPRanges", "10.0.0.1,127.0.1.0-127.0.1.255", "DeniedIPAuthOption", "0")
        Assert.Equal("/error/blockedipaddress.aspx", Post(Signed(), "?a=1"))
        Configure("AllowedIPRanges", "10.0.0.1", "DeniedIPAuthOption", "5")
        Assert.Equal("/", Post(Signed(), "?a=1"))
        Configure("AllowedIPRanges", "10.0.0.1", "DeniedIPAuthOption", "19")
        Assert.Equal("/default.aspx?a=1", Post(Signed(), "?a=1"))
        NewSession()
        Configure("AllowedIPRanges", "10.0.0.1, 127.0.0.0-127.0.0.255", "DeniedIPAuthOption", "0")
        Assert.Equal("/default.aspx?a=1", Post(Signed(), "?a=1"))
    End Sub

    <Fact>
    Public Sub SignedResponseForKnownUserSignsIn()
        Configure()
        ' A bare GET on a new session goes to the error page, but after signing in the same cookie
        ' makes it return /.
        Assert.Equal("/error/samlerror.aspx", Post())
        Assert.Equal("/", Post(Signed()))
        Assert.Equal("/", Post())
        NewSession()
        ' JSmith matches the jsmith user despite case, and the query string is carried into the
        ' redirect.
        Assert.Equal("/default.aspx?a=1&b=2", Post(Signed(nameId:="JSmith"), "?a=1&b=2"))
    End Sub

    <Fact>
    Public Sub SecondFactorTakesOverWithoutSigningIn()
        Configure("PostSAMLAuthentication", "2")
        Assert.Equal("/logins/forms/duo.aspx?a=1", Post(Signed(), "?a=1"))
        Assert.Equal("/error/samlerror.aspx", Post())
        Configure("PostSAMLAuthentication", "10", "FormsBasedAuthentication", "False")
        Assert.Equal("/logins/yubikey.aspx?a=1", Post(Signed(), "?a=1"))
    End Sub

    <Fact>
    Public Sub RefusedResponsesGoToTheirErrorPages()
        Configure()
        Assert.Equal("/error/samlusernotfound.aspx", Post(Signed(nameId:="nobody")))
        Assert.Equal("/error/samlaudiencecheck.aspx", Post(Signed("https://elsewhere.test")))
        Dim log As String = Path.Combine(site.Root, "src/App_Data/debug.log")
        ' Counting lines first lets Single demand exactly one new log entry for the altered
        ' response.
        Dim logged As Integer = File.ReadAllLines(log).Length
        Assert.Equal("/error/samlerror.aspx", Post(Altered()))
        Assert.Contains("signature", File.ReadAllLines(log).Skip(logged).Single())
        Assert.Equal("/error/samlerror.aspx", Post())
        Configure("SAMLAudienceRestriction", "")
        Assert.Equal("/", Post(Signed("https://elsewhere.test")))
    End Sub

    <Fact>
    Public Sub LegacyPathSignsInWithCertificateOrThumbprint()
        Configure("SAMLLegacyCode", "True")
        Assert.Equal("/", Post(Signed()))
        NewSession()
        ' The thumbprint is lower-cased to show that the comparison ignores case.
        Configure("SAMLLegacyCode", "True", "SAMLCertType", "Thumbprint", "SAMLCertificate", IdentityProvider.Certificate().Thumbprint.ToLower())
        Assert.Equal("/", Post(Signed()))
    End Sub

    <Fact>
    Public Sub LegacyPathRefusesAlteredResponsesAndUnknownUsers()
        Configure("SAMLLegacyCode", "True")
        Assert.Equal("/error/samlerror.aspx", Post(Altered()))
        Assert.Equal("/error/samlusernotfound.aspx", Post(Signed(nameId:="nobody")))
        Configure()
        Assert.Equal("/error/samlerror.aspx", Post())
    End Sub
End Class
