Imports System.Xml

Namespace Passwordstate
    Public Class Authenticate

        ''' <summary>
        ''' Matches the NameID against each user's UserName ignoring case, so "JSmith" finds
        ''' "jsmith". The first match stores that user's ID in the session, and no match returns
        ''' False.
        ''' </summary>
        Public Shared Function QueryUserAfterSAMLAuthentication(ByVal nameId As String) As Boolean
            For Each user As XmlElement In SystemSetting.LoadSettings().SelectNodes("/settings/users/user")
                If String.Equals(user.GetAttribute("UserName"), nameId, StringComparison.OrdinalIgnoreCase) Then
                    HttpContext.Current.Session("UserID") = user.GetAttribute("ID")
                    Return True
                End If
            Next
            Return False
        End Function

    End Class
End Namespace
